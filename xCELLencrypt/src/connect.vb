Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports System.Resources
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Forms


''' <summary>
''' Adds cell-level encryption to Excel as a COM add-in with a custom ribbon. Excel calls
''' OnConnection, then GetCustomUI for the ribbon XML. FSStoolsInitialize receives the IRibbonUI and
''' sets the flags that myGetEnabled reports for the password box and the two buttons. The password
''' typed into the ribbon is kept in a SecureString. It is wiped by a five-minute timer that each
''' encrypt or decrypt restarts, when any workbook closes, and when the settings form switches to
''' key-file mode. myEncrypt and myDecrypt check the credentials, widen the selection through
''' myDataSelector, and pass each non-empty cell's formula through clsSymmetricEncr, storing
''' ciphertext as Base64 text.
''' </summary>
Public Class connect

    Implements Extensibility.IDTExtensibility2
    Implements IRibbonExtensibility

    ''' <summary>
    ''' Declared WithEvents so Excel's WorkbookBeforeClose reaches myWkbkClose; the COM reference is
    ''' released in OnDisconnection.
    ''' </summary>
    Private WithEvents applicationObject As Excel.Application
    Private addInInstance As Object

    ' Secure string to hold the Encryption password
    Private g_strPassPhrase As New System.Security.SecureString
    Private g_Ribbon As Microsoft.Office.Core.IRibbonUI
    ''' <summary>
    ''' The three flags are read only through myGetEnabled, so after changing one the matching
    ''' control must be invalidated or the ribbon keeps its old state.
    ''' </summary>
    Public bPassPEnabled As Boolean
    Public bEncEnabled As Boolean
    Public bDecEnabled As Boolean

    ' Encryption Password timeout
    Private WithEvents myTimer As New System.Timers.Timer

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    ''' <summary>
    ''' Errors are ignored so that this can run both from the host and again from OnDisconnection
    ''' without stopping the shutdown.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
        On Error Resume Next
        g_strPassPhrase.Dispose()
        myTimer.Dispose()

    End Sub

    ''' <summary>
    ''' Any exception during the cast or initialize() is routed by the bracketed code in its
    ''' message; an exception without "[1" or "[2" is swallowed and the add-in stays connected.
    ''' </summary>
    Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Try
            Me.applicationObject = CType(Application, Excel.Application)
            Me.addInInstance = AddInInst
            initialize()
            ' When the add-in is loaded after Excel has started, the host does not raise
            ' OnStartupComplete, so it is called here.
            If ConnectMode <> Extensibility.ext_ConnectMode.ext_cm_Startup Then
                Me.OnStartupComplete(custom)
            End If
        Catch ex As Exception
            ' Messages with "[1" show a critical box and disconnect; messages with "[2" show the
            ' message, then Form1 modally, then disconnect.
            If ex.Message.Contains("[1") Then
                MsgBox(ex.Message & vbNewLine & vbNewLine & "If the problem persists, please re-install the application.", MsgBoxStyle.Critical, "xCELLencrypt")
                OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_UserClosed, custom)
            ElseIf ex.Message.Contains("[2") Then
                Dim msgForm As New Form1
                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "xCELLencrypt")
                msgForm.ShowDialog()
                OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_UserClosed, custom)
            End If
        End Try
    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        On Error Resume Next

        ' On host shutdown Excel has already called OnBeginShutdown, so it is only called here for
        ' other removal modes.
        If RemoveMode <> Extensibility.ext_DisconnectMode.ext_dm_HostShutdown Then
            Me.OnBeginShutdown(custom)
        End If

        ' Releasing the runtime callable wrapper and forcing a collection drops the add-in's hold
        ' on the Excel process.
        Marshal.ReleaseComObject(Me.applicationObject)
        Me.applicationObject = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
        On Error Resume Next

    End Sub


    ''' <summary>
    ''' Version is a string such as "16.0", which CInt turns into 16, so the ribbon resource is
    ''' returned. A version below 12 or a value that cannot be converted gives Nothing, and no
    ''' custom ribbon is shown.
    ''' </summary>
    Private Function IRibbonExtensibility_GetCustomUI(ByVal RibbonID As String) As String Implements Microsoft.Office.Core.IRibbonExtensibility.GetCustomUI
        Try
            If CInt(applicationObject.Version.ToString) >= 12 Then
                Return My.Resources.ribbon
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The password box is enabled only when EncWithKey is 0 (password mode), while both buttons
    ''' are always enabled here; the three invalidations make the ribbon call myGetEnabled again.
    ''' </summary>
    Public Sub FSStoolsInitialize(ByVal ribbon As Microsoft.Office.Core.IRibbonUI)
        g_Ribbon = ribbon
        If g_Settings("EncWithKey") = 0 Then
            bPassPEnabled = True
        Else
            bPassPEnabled = False
        End If
        bEncEnabled = True
        bDecEnabled = True
        g_Ribbon.InvalidateControl("passPhrase")
        g_Ribbon.InvalidateControl("btnEncrypt")
        g_Ribbon.InvalidateControl("btnDecrypt")
    End Sub

    ''' <summary>
    ''' After the settings dialog closes, the mode is read again. Leaving password mode clears the
    ''' stored password so that it cannot be used later without being typed again.
    ''' </summary>
    Public Sub myFormLauncher(ByVal control As IRibbonControl)
        Dim myForm As New Form1
        myForm.ShowDialog()
        If g_Settings("EncWithKey") = 0 Then
            bPassPEnabled = True
            g_Ribbon.InvalidateControl("passPhrase")
        Else
            bPassPEnabled = False
            g_strPassPhrase.Clear()
            g_Ribbon.InvalidateControl("passPhrase")
        End If
    End Sub

    ''' <summary>
    ''' "********" is the mask returned by passPhrase_getText, so receiving it means the user did
    ''' not retype anything and the stored password is kept. Any other text replaces the password
    ''' completely.
    ''' </summary>
    Public Sub myPassPhrase(ByVal control As IRibbonControl, ByVal text As String)
        Dim byteHandle As GCHandle
        If text <> "********" Then
            ' clear the secured password
            g_strPassPhrase.Clear()
            ' The UTF-8 bytes are pinned so the collector cannot move the array, and the bytes are
            ' zeroed after they are decoded back into characters for the SecureString.
            byteHandle = GCHandle.Alloc(System.Text.Encoding.UTF8.GetBytes(text), GCHandleType.Pinned)

            Try
                Dim iCnt As Integer = 0
                For Each chrPass As Char In System.Text.Encoding.UTF8.GetChars(byteHandle.Target)
                    g_strPassPhrase.AppendChar(chrPass)
                    ' Overwrites position iCnt of the local text with "0" as each character is
                    ' appended, so "abc" becomes "0bc", "00c", then "000".
                    text = text.Remove(iCnt, 1)
                    text = text.Insert(iCnt, "0")
                    iCnt = iCnt + 1
                Next
                Array.Clear(byteHandle.Target, 0, byteHandle.Target.length)
            Catch ex As Exception

            Finally
                ' The pin is released on every path, and the local text ends as the mask.
                byteHandle.Free()
                text = "********"

            End Try

        Else
            text = "********"
        End If
    End Sub

    ''' <summary>
    ''' A non-zero Length converts to True, so any stored password shows as the same eight-asterisk
    ''' mask that myPassPhrase recognises; otherwise the box is empty.
    ''' </summary>
    Public Function passPhrase_getText(ByVal control As Microsoft.Office.Core.IRibbonControl) As String
        If g_strPassPhrase.Length Then
            Return "********"
        Else
            passPhrase_getText = String.Empty
        End If
    End Function

    ''' <summary>
    ''' A control Id not listed here falls through and returns the default False.
    ''' </summary>
    Public Function myGetEnabled(ByVal control As IRibbonControl) As Boolean
        ' called when g_Ribbon.InvalidateControl("btnEncrypt") or g_Ribbon.InvalidateControl("btnDecrypt") is called
        Select Case control.Id
            Case "passPhrase"
                Return bPassPEnabled
            Case "btnEncrypt"
                Return bEncEnabled
            Case "btnDecrypt"
                Return bDecEnabled
        End Select

    End Function

    ''' <summary>
    ''' Fires once after the interval set in myEncrypt or myDecrypt (300000 ms, five minutes) and
    ''' disables itself. A failed ribbon invalidation, for example before the ribbon has loaded, is
    ''' ignored.
    ''' </summary>
    Private Sub myTimer_tick() Handles myTimer.Elapsed
        myTimer.Enabled = False
        g_strPassPhrase.Clear()
        Try
            g_Ribbon.InvalidateControl("passPhrase")

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Closing any workbook stops the timer and wipes the password, not only the workbook that was
    ''' encrypted.
    ''' </summary>
    Private Sub myWkbkClose() Handles applicationObject.WorkbookBeforeClose
        myTimer.Enabled = False
        g_strPassPhrase.Clear()
        Try
            g_Ribbon.InvalidateControl("passPhrase")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Excel rejects a change to Interactive while a cell is being edited, so an exception from the
    ''' toggle means edit mode. When Interactive is already False, the test is skipped and False is
    ''' returned.
    ''' </summary>
    Public Function IsEditing() As Boolean
        ' Excel test for editing mode
        If applicationObject.Interactive = False Then Return False
        Try
            applicationObject.Interactive = False
            applicationObject.Interactive = True
        Catch
            Return True
            '... if an exception is raised, we are editing
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Any license type other than "Trial" passes at once. A trial passes while TryCnt is below
    ''' LicRestrict, and each pass uses up one try.
    ''' </summary>
    Private Function myLicChecker() As Boolean
        If Not g_Settings("LicType").Equals("Trial") Then
            Return True
        End If

        If CInt(g_Settings("TryCnt")) < CInt(g_Settings("LicRestrict")) Then
            Try
                ' The count is incremented and padded to two digits below 10, so 4 becomes 5 and
                ' is stored as "05"; at 10 and above no padding is added.
                g_Settings.Item("TryCnt") += 1
                If CInt(g_Settings("TryCnt")) < 10 Then
                    g_Settings("TryCnt") = "0" & g_Settings("TryCnt").ToString
                End If

                ' The settings are saved, then g_Settings is replaced by the reloaded file, and
                ' the trial limit is added again from license.xml. Any failure shows the message
                ' and returns False, which blocks encryption.
                saveSettingsFile(g_SetFold & "\user.dat")
                g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
                Dim dictLicense As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")
                If dictLicense("LicenseType").Equals("Trial") Then
                    g_Settings.Add("LicRestrict", dictLicense("TrialRestriction"))
                End If
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "xCELLencrypt")
                Return False
            End Try
            Return True
        Else
            ' Once tries run out, all three controls are disabled before the expiry message and
            ' the license form are shown.
            bPassPEnabled = False
            bEncEnabled = False
            bDecEnabled = False
            g_Ribbon.InvalidateControl("passPhrase")
            g_Ribbon.InvalidateControl("btnEncrypt")
            g_Ribbon.InvalidateControl("btnDecrypt")
            Dim myForm As New Form1
            MsgBox("Your xCELLencrypt trial period has expired." & vbNewLine & vbNewLine & "Please purchase a license to continue use or uninstall the application. [202]", MsgBoxStyle.OkOnly, "xCELLencrypt")
            myForm.ShowDialog()
            Return False
        End If
    End Function


    ''' <summary>
    ''' Widens whole-row, whole-column or whole-sheet selections to the cells that hold data, so the
    ''' encrypt and decrypt loops do not walk about a million empty cells.
    ''' </summary>
    Private Sub myDataSelector()
        Dim firstrow As Long, lastrow As Long
        Dim firstcolumn As Long, lastcolumn As Long
        Dim topRow As Long, bottomRow As Long
        Dim leftColumn As Long, rightColumn As Long

        ' A single cell in edit mode is committed with Ctrl+Enter so that its typed value is part
        ' of the selection. With several cells selected the method returns and leaves the
        ' selection unchanged.
        If IsEditing() Then
            If applicationObject.Selection.count = 1 Then
                SendKeys.SendWait("^{Enter}")
            Else
                MsgBox("xCELLencrypt cannot encrypt a large selection where you have a cell in edit mode.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                Exit Sub
            End If
        End If

        ' When the whole sheet is selected, the used range is selected instead.
        If applicationObject.Selection.rows.count = applicationObject.ActiveSheet.rows.count And _
            applicationObject.Selection.columns.count = applicationObject.ActiveSheet.columns.count Then
            applicationObject.ActiveSheet.usedrange.select()
            Exit Sub
        Else
            If applicationObject.Selection.rows.count = applicationObject.ActiveSheet.rows.count Then
                With applicationObject
                    For x As Object = 0 To .Selection.Columns.Count - 1
                        ' For each column, End(xlDown) from row 1 finds the first filled cell and
                        ' End(xlUp) from the last row finds the last one. With data in B3:B10,
                        ' topRow is 3 and bottomRow is 10, and the span across columns is the
                        ' smallest top to the largest bottom.
                        topRow = .Range(.Cells(1, .Selection.Column + x), .Cells(.Rows.Count, .Selection.Column + x)).End(Excel.XlDirection.xlDown).Row
                        bottomRow = .Cells(.Rows.Count, .Selection.Column + x).End(Excel.XlDirection.xlUp).Row
                        If topRow < firstrow Or firstrow = 0 Then firstrow = topRow
                        If bottomRow > lastrow Or lastrow = 1 Then lastrow = bottomRow
                        Try
                            ' A filled row 1 forces the start to row 1. An empty cell's Value is
                            ' Nothing, so ToString throws and the exception is ignored.
                            If .Cells(1, .Selection.column + x).value.ToString <> String.Empty Then firstrow = 1
                        Catch ex As Exception

                        End Try
                    Next
                    If .Selection.Column = 1 Then firstrow = 1
                    .Range(.Cells(firstrow, .Selection.Column), .Cells(lastrow, .Selection.Column + .Selection.Columns.Count - 1)).Select()
                End With
            ElseIf applicationObject.Selection.columns.count = applicationObject.ActiveSheet.columns.count Then
                With applicationObject
                    For x As Object = 0 To .Selection.Rows.Count - 1
                        ' Mirrors the column case for whole selected rows, using xlToRight and
                        ' xlToLeft to find the first and last used columns.
                        leftColumn = .Range(.Cells(.Selection.Row + x, 1), .Cells(.Selection.Row + x, .Columns.Count)).End(Excel.XlDirection.xlToRight).Column
                        rightColumn = .Cells(.Selection.Row + x, .Columns.Count).End(Excel.XlDirection.xlToLeft).Column
                        If leftColumn < firstcolumn Or firstcolumn = 0 Then firstcolumn = leftColumn
                        If rightColumn > lastcolumn Or lastcolumn = 1 Then lastcolumn = rightColumn
                        Try
                            If .Cells(.Selection.row + x, 1).value.ToString <> String.Empty Then firstcolumn = 1
                        Catch ex As Exception

                        End Try
                    Next
                    If .Selection.row = 1 Then firstcolumn = 1
                    .Range(.Cells(.Selection.Row, firstcolumn), .Cells(.Selection.Row + .Selection.Rows.Count - 1, lastcolumn)).Select()
                End With
            End If
        End If


    End Sub

    Public Sub myEncrypt(Optional ByVal control As IRibbonControl = Nothing)
        ' Check license status
        If myLicChecker() = False Then
            Exit Sub
        End If

        ' Check for Password/Key
        If g_Settings("EncWithKey") = 0 And g_strPassPhrase.Length <= 0 Then
            MsgBox("You must enter a Password to Encrypt data.", MsgBoxStyle.OkOnly, "xCELLencrypt")
            Exit Sub
        ElseIf g_Settings("EncWithKey") = 0 Then
            Try
                g_Ribbon.InvalidateControl("passPhrase")
            Catch ex As Exception

            End Try
            myTimer.Interval = 300000
            myTimer.Enabled = True
        ElseIf g_Settings("EncWithKey") = 1 Or g_Settings("EncWithKey") = 2 Then
            If IO.File.Exists(g_Settings("EncKeyFile")) Then
                Dim dictKeyInfo As Dictionary(Of String, String) = readKeyFile(g_Settings("EncKeyFile"))
                If Not dictKeyInfo("KeyOwner").Equals("") And Not dictKeyInfo("KeyOwner").Equals(g_Settings("MachineID")) Then
                    MsgBox("This key file has been protected on computer: " & dictKeyInfo("KeyOwner") & vbNewLine & "and cannot be used on this computer.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                    Exit Sub
                End If
            Else
                MsgBox("Unable to locate key file. Please verify the file exists in the chosen path.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                Exit Sub
            End If
        End If

        ' Check selection or auto-select block
        myDataSelector()

        ' myDecrypt sets the same algorithm name and salt, so both directions configure the shared
        ' class identically.
        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.gSalt = "´/{õúb" & ChrW(21) & ChrW(22) & "Çt‡KXŠ"""
        applicationObject.ScreenUpdating = False


        ' An empty cell makes Value.ToString throw, and the outer Try skips it. For other cells
        ' the Formula text, not the displayed result, is encrypted, so formulas survive the round
        ' trip.
        For Each myCell As Object In applicationObject.Selection
            Try
                If myCell.Value.ToString <> String.Empty Then
                    Dim myData As IO.MemoryStream = New IO.MemoryStream()
                    Try
                        myData.Write(UTF8Encoding.UTF8.GetBytes(myCell.Formula.ToString), 0, UTF8Encoding.UTF8.GetBytes(myCell.Formula.ToString).Length)

                        ' ProtectedMemory.Protect needs a length that is a multiple of 16, and
                        ' GetBuffer returns the whole capacity. A capacity of 256 becomes (16 + 1)
                        ' * 16 = 272, and the zero padding is protected with the data.
                        myData.Capacity = (CInt(myData.Capacity / 16) + 1) * 16
                        ProtectedMemory.Protect(myData.GetBuffer(), MemoryProtectionScope.SameLogon)
                        ' Key mode passes the key file path and the length of its KeyOwner entry;
                        ' password mode passes the SecureString. The ciphertext bytes are stored
                        ' in the cell as Base64 text.
                        If g_Settings("EncWithKey") > 0 Then
                            Dim Result() As Byte = clsSymmetricEncr.EncryptString2(myData, g_Settings("EncKeyFile"), Nothing, readKeyFile(g_Settings("EncKeyFile"))("KeyOwner").Length)
                            myCell.Value = Convert.ToBase64String(Result)
                        Else
                            Dim Result() As Byte = clsSymmetricEncr.EncryptString2(myData, Nothing, g_strPassPhrase, Nothing)
                            myCell.Value = Convert.ToBase64String(Result)
                        End If
                    Catch ex As Exception
                        ' The error box appears only if the cell still holds something, so one
                        ' message can appear for each failing cell.
                        If myCell.Value.ToString <> String.Empty Then
                            MsgBox("Error encrypting data.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                        End If
                    Finally
                        myData.Flush()
                        myData.Dispose()
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next
        applicationObject.ScreenUpdating = True
    End Sub

    ''' <summary>
    ''' Unlike myEncrypt there is no license check here, and the credential checks and the selection
    ''' widening are the same as in myEncrypt.
    ''' </summary>
    Public Sub myDecrypt(Optional ByVal control As IRibbonControl = Nothing)
        If g_Settings("EncWithKey") = 0 And g_strPassPhrase.Length <= 0 Then
            MsgBox("You must enter a Password to Decrypt data.", MsgBoxStyle.OkOnly, "xCELLencrypt")
            Exit Sub
        ElseIf g_Settings("EncWithKey") = 0 Then
            Try
                g_Ribbon.InvalidateControl("passPhrase")
            Catch ex As Exception

            End Try
            myTimer.Interval = 300000
            myTimer.Enabled = True
        ElseIf g_Settings("EncWithKey") = 1 Or g_Settings("EncWithKey") = 2 Then
            If IO.File.Exists(g_Settings("EncKeyFile")) Then
                Dim dictKeyInfo As Dictionary(Of String, String) = readKeyFile(g_Settings("EncKeyFile"))
                If Not dictKeyInfo("KeyOwner").Equals("") And Not dictKeyInfo("KeyOwner").Equals(g_Settings("MachineID")) Then
                    MsgBox("This key file has been protected on computer: " & dictKeyInfo("KeyOwner") & vbNewLine & "and cannot be used on this computer.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                    Exit Sub
                End If
            Else
                MsgBox("Unable to locate key file. Please verify the file exists in the chosen path.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                Exit Sub
            End If
        End If

        myDataSelector()

        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.gSalt = "´/{õúb" & ChrW(21) & ChrW(22) & "Çt‡KXŠ"""
        applicationObject.ScreenUpdating = False

        For Each myCell As Object In applicationObject.Selection
            Try
                If myCell.Value.ToString <> String.Empty Then

                    Try
                        If g_Settings("EncWithKey") > 0 Then
                            ' Text that is not valid Base64, or that was encrypted with other
                            ' credentials, throws and reaches the error message below. The
                            ' returned buffer is unprotected in place, and ToArray then copies
                            ' only the stream's Length bytes, leaving out any padding.
                            Dim myResponse As IO.MemoryStream = clsSymmetricEncr.DecryptString2(Convert.FromBase64String(myCell.Value.ToString), g_Settings("EncKeyFile"), Nothing, Nothing, readKeyFile(g_Settings("EncKeyFile"))("KeyOwner").Length)
                            ProtectedMemory.Unprotect(myResponse.GetBuffer(), MemoryProtectionScope.SameLogon)
                            ' Writing to Formula rather than Value makes a decrypted formula live
                            ' again.
                            myCell.Formula = UTF8Encoding.UTF8.GetString(myResponse.ToArray())
                            myResponse.Flush()
                            myResponse.Dispose()
                        Else
                            Dim myResponse As IO.MemoryStream = clsSymmetricEncr.DecryptString2(Convert.FromBase64String(myCell.Value.ToString), Nothing, g_strPassPhrase, Nothing, Nothing)
                            ProtectedMemory.Unprotect(myResponse.GetBuffer(), MemoryProtectionScope.SameLogon)
                            myCell.Formula = UTF8Encoding.UTF8.GetString(myResponse.ToArray())
                            myResponse.Flush()
                            myResponse.Dispose()
                        End If

                    Catch ex As Exception
                        If myCell.Value.ToString <> String.Empty Then
                            MsgBox("Error decrypting data.", MsgBoxStyle.OkOnly, "xCELLencrypt")
                        End If
                    End Try
                End If
            Catch ex As Exception

            End Try
        Next
        ' Screen updating is turned back on only after the loop, because every per-cell error is
        ' caught inside it.
        applicationObject.ScreenUpdating = True


    End Sub

End Class
