' Stand-in for Excel (EXCEL.EXE), the host program of COM add-ins; it is not Excel. A console program
' over the object model stand-in (stubs/Excel): one sheet in memory, no grid on screen.
'   EXCEL.exe /regserver   writes the registry keys an installed Excel has, then exits.
'   EXCEL.exe              loads the add-ins registered under HKLM\SOFTWARE\Microsoft\Office\Excel\Addins
'                          as Excel does (IDTExtensibility2, ribbon XML, ribbon callbacks called by name),
'                          then runs commands read from standard input, one a line:
'   put A1 text | select A1, A1:C3, B:D, 2:5 or all | show A1:C3 | selection | ribbon
'   type <editBox id> text | click <button id> | close | quit (also at the end of input)
' The add-in's dialogs are real windows (a display is needed). While one is open these commands
' drive it: press <button name or text> | set <control name> <value> | dialog
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Threading
Imports System.Xml
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

Module ExcelHost
    Private ReadOnly oApp As New Excel.Application
    Private ReadOnly lstAddIns As New List(Of AddIn)
    Private ReadOnly qInput As New Queue(Of String)     ' lines read from stdin; Nothing = end of input
    Private ReadOnly lstShown As New List(Of Form)      ' open dialogs already printed, in the order they appeared
    Private oMainThread As Thread
    Private bDialogBusy As Boolean

    <STAThread>
    Function Main(ByVal args() As String) As Integer
        If args.Length > 0 AndAlso args(0).ToLower = "/regserver" Then
            RegServer()
            Return 0
        End If
        oMainThread = Thread.CurrentThread
        ' Ticks inside the modal loop of a dialog shown by an add-in callback.
        Dim oTimer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler oTimer.Tick, AddressOf DialogTick
        oTimer.Start()
        Dim oReader As New Thread(AddressOf ReadInput) With {.IsBackground = True}
        oReader.Start()
        LoadAddIns()
        Do
            Dim sLine As String = NextLine()
            If sLine Is Nothing Then sLine = "quit"
            If sLine.Trim = "" Then Continue Do
            If IsDialogCommand(sLine) Then Say("error: no dialog is open: " & sLine) Else RunCommand(sLine)
        Loop
    End Function

    Private Sub RegServer()
        Dim sVer As String = oApp.Version, sProgId As String = "Excel.Application." & oApp.Version.Split("."c)(0)
        Using k As RegistryKey = Registry.ClassesRoot.CreateSubKey("Excel.Application\CurVer")
            k.SetValue("", sProgId)
        End Using
        Dim sPath As String = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location) & Path.DirectorySeparatorChar
        Using k As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\" & sVer & "\Excel\InstallRoot")
            k.SetValue("Path", sPath)
        End Using
        Say("regserver: " & sProgId & ", InstallRoot " & sPath)
    End Sub

    Friend Sub Say(ByVal s As String)
        Console.Out.WriteLine(s)
        Console.Out.Flush()
    End Sub

    Private Function OneLine(ByVal s As String) As String
        Return If(s, "").Replace(vbCrLf, "\n").Replace(vbCr, "\n").Replace(vbLf, "\n")
    End Function

    ' ---- Add-ins ----

    Private Sub LoadAddIns()
        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\Excel\Addins")
            If oKey Is Nothing Then Exit Sub
            For Each sProgId As String In oKey.GetSubKeyNames()
                Using oSub As RegistryKey = oKey.OpenSubKey(sProgId)
                    If CInt(oSub.GetValue("LoadBehavior", 0)) = 3 Then LoadAddIn(sProgId)
                End Using
            Next
        End Using
    End Sub

    Private Sub LoadAddIn(ByVal sProgId As String)
        Dim oAddIn As New AddIn With {.ProgId = sProgId}
        Dim oExt As Extensibility.IDTExtensibility2
        Try
            Dim sClsid As String = Registry.ClassesRoot.OpenSubKey(sProgId & "\CLSID").GetValue("")
            Using oServer As RegistryKey = Registry.ClassesRoot.OpenSubKey("CLSID\" & sClsid & "\InprocServer32")
                Dim sFile As String = oServer.GetValue("CodeBase")
                If Path.DirectorySeparatorChar <> "\"c Then sFile = sFile.Replace("\", "/")
                Dim oType As Type = Assembly.LoadFrom(New Uri(sFile).LocalPath).GetType(oServer.GetValue("Class"), True)
                oAddIn.Obj = Activator.CreateInstance(oType)
            End Using
            oExt = CType(oAddIn.Obj, Extensibility.IDTExtensibility2)
        Catch ex As Exception
            Say("addin: " & sProgId & " not loaded: " & ex.Message)
            Exit Sub
        End Try
        lstAddIns.Add(oAddIn)
        Guard(oAddIn, "OnConnection", Sub() oExt.OnConnection(oApp, Extensibility.ext_ConnectMode.ext_cm_Startup, oAddIn, oAddIn.Custom))
        Guard(oAddIn, "OnStartupComplete", Sub() oExt.OnStartupComplete(oAddIn.Custom))
        Dim oRibbon As IRibbonExtensibility = TryCast(oAddIn.Obj, IRibbonExtensibility)
        Dim sXml As String = Nothing, sOnLoad As String = ""
        If oRibbon IsNot Nothing Then Guard(oAddIn, "GetCustomUI", Sub() sXml = oRibbon.GetCustomUI("Microsoft.Excel.Workbook"))
        If Not String.IsNullOrEmpty(sXml) AndAlso Guard(oAddIn, "ribbon XML",
            Sub()
                Dim oDoc As New XmlDocument
                oDoc.LoadXml(sXml)
                For Each oEl As XmlElement In oDoc.SelectNodes("//*[@id]")
                    oAddIn.Controls.Add(New RibbonControl(oAddIn, oEl))
                Next
                sOnLoad = oDoc.DocumentElement.GetAttribute("onLoad")
            End Sub) Then
            If sOnLoad <> "" Then TryCall(oAddIn, sOnLoad, Nothing, oAddIn)
            For Each c As RibbonControl In oAddIn.Controls
                c.Refresh(True)
            Next
        End If
        Say("addin: " & sProgId & " loaded, " & oAddIn.Controls.Count & " ribbon controls")
    End Sub

    ' Runs one call into the add-in; an exception is printed, as Excel shows add-in errors.
    Private Function Guard(ByVal oAddIn As AddIn, ByVal sWhat As String, ByVal a As Action) As Boolean
        Try
            a()
            Return True
        Catch ex As Exception
            Say("error: " & oAddIn.ProgId & ": " & sWhat & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Calls a ribbon callback by name, late bound. Errors are printed on the main thread only.</summary>
    Friend Function TryCall(ByVal oAddIn As AddIn, ByVal sName As String, ByRef oResult As Object, ByVal ParamArray args() As Object) As Boolean
        Try
            oResult = CallByName(oAddIn.Obj, sName, CallType.Method, args)
            Return True
        Catch ex As Exception
            If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            If Thread.CurrentThread Is oMainThread Then Say("error: " & oAddIn.ProgId & ": " & sName & ": " & ex.Message)
            Return False
        End Try
    End Function

    Private Function FindRibbon(ByVal sId As String) As RibbonControl
        For Each a As AddIn In lstAddIns
            For Each c As RibbonControl In a.Controls
                If c.Id <> sId Then Continue For
                If Not c.Enabled Then Throw New InvalidOperationException(sId & " is disabled")
                Return c
            Next
        Next
        Throw New ArgumentException("no ribbon control " & sId)
    End Function

    ' ---- Commands ----

    Private Sub ReadInput()
        Dim s As String
        Do
            s = Console.In.ReadLine()
            SyncLock qInput
                qInput.Enqueue(s)
                Monitor.PulseAll(qInput)
            End SyncLock
        Loop Until s Is Nothing
    End Sub

    Private Function NextLine() As String
        SyncLock qInput
            While qInput.Count = 0
                Monitor.Wait(qInput)
            End While
            Return qInput.Dequeue()
        End SyncLock
    End Function

    Private Function IsDialogCommand(ByVal sLine As String) As Boolean
        Return New String() {"press", "set", "dialog"}.Contains(sLine.Split(" "c)(0).ToLower)
    End Function

    Private Sub RunCommand(ByVal sLine As String)
        Dim p() As String = sLine.Split(New Char() {" "c}, 3)
        Dim sArg As String = If(p.Length > 1, p(1), ""), sRest As String = If(p.Length > 2, p(2), "")
        Try
            Select Case p(0).ToLower
                Case "put"
                    Dim r As Excel.Range = Block(sArg)
                    r.Formula = sRest
                    Say("put: " & Address(r) & "=" & sRest)
                Case "select"
                    Block(sArg).Select()
                    Say("selection: " & Address(oApp.Selection))
                Case "selection"
                    Say("selection: " & Address(oApp.Selection))
                Case "show"
                    For Each c As Excel.Range In Block(sArg)
                        Say(Address(c) & "=" & c.Formula)
                    Next
                Case "type"
                    Dim c As RibbonControl = FindRibbon(sArg)
                    If c.OnChange = "" Then Throw New ArgumentException(sArg & " has no onChange")
                    TryCall(c.Owner, c.OnChange, Nothing, c, sRest)
                    c.Refresh(False)
                    Say(c.Describe())
                Case "click"
                    Dim c As RibbonControl = FindRibbon(sArg)
                    If c.OnAction = "" Then Throw New ArgumentException(sArg & " has no onAction")
                    TryCall(c.Owner, c.OnAction, Nothing, c)
                    Say("click: " & sArg & " done")
                Case "ribbon"
                    For Each a As AddIn In lstAddIns
                        For Each c As RibbonControl In a.Controls
                            Say(c.Describe())
                        Next
                    Next
                Case "close"
                    Say("close: " & If(oApp.CloseWorkbook(), "closed", "cancelled"))
                Case "quit"
                    For Each a As AddIn In lstAddIns
                        Dim oExt As Extensibility.IDTExtensibility2 = a.Obj
                        Guard(a, "OnBeginShutdown", Sub() oExt.OnBeginShutdown(a.Custom))
                        Guard(a, "OnDisconnection", Sub() oExt.OnDisconnection(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown, a.Custom))
                        Say("addin: " & a.ProgId & " unloaded")
                    Next
                    Say("quit")
                    Environment.Exit(0)
                Case Else
                    Say("error: unknown command: " & sLine)
            End Select
        Catch ex As Exception
            Say("error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>A1, A1:C3, B:D (whole columns), 2:5 (whole rows) or all, as a Range of the sheet.</summary>
    Private Function Block(ByVal s As String) As Excel.Range
        If s.ToLower = "all" Then Return oApp.Cells
        Dim p() As String = s.ToUpper.Split(":"c)
        If p.Length > 2 Then Throw New ArgumentException("bad address: " & s)
        Dim a() As Long = Cell(p(0), True), b() As Long = Cell(p(p.Length - 1), False)
        Return oApp.Range(oApp.Cells(a(0), a(1)), oApp.Cells(b(0), b(1)))
    End Function

    ' Row and column of a cell address; a missing row or column is the first (bFirst) or last of the sheet.
    Private Function Cell(ByVal s As String, ByVal bFirst As Boolean) As Long()
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s, "^([A-Z]{0,3})([0-9]{0,7})$")
        If s = "" OrElse Not m.Success Then Throw New ArgumentException("bad address: " & s)
        Dim iRow As Long = If(bFirst, 1, Excel.Worksheet.MaxRows), iCol As Long = If(bFirst, 1, Excel.Worksheet.MaxColumns)
        If m.Groups(1).Value <> "" Then
            iCol = 0
            For Each ch As Char In m.Groups(1).Value
                iCol = iCol * 26 + AscW(ch) - 64
            Next
        End If
        If m.Groups(2).Value <> "" Then iRow = CLng(m.Groups(2).Value)
        If iRow < 1 Or iRow > Excel.Worksheet.MaxRows Or iCol > Excel.Worksheet.MaxColumns Then Throw New ArgumentException("bad address: " & s)
        Return New Long() {iRow, iCol}
    End Function

    Private Function ColName(ByVal c As Long) As String
        Dim s As String = ""
        While c > 0
            s = ChrW(65 + CInt((c - 1) Mod 26)) & s
            c = (c - 1) \ 26
        End While
        Return s
    End Function

    ' As Excel writes it, without $: A1, A1:C3, B:D, 2:5; the whole sheet is 1:1048576.
    Private Function Address(ByVal r As Excel.Range) As String
        Dim r1 As Long = r.Row, c1 As Long = r.Column
        Dim r2 As Long = r1 + r.Rows.Count - 1, c2 As Long = c1 + r.Columns.Count - 1
        If c1 = 1 And c2 = Excel.Worksheet.MaxColumns Then Return r1 & ":" & r2
        If r1 = 1 And r2 = Excel.Worksheet.MaxRows Then Return ColName(c1) & ":" & ColName(c2)
        If r1 = r2 And c1 = c2 Then Return ColName(c1) & r1
        Return ColName(c1) & r1 & ":" & ColName(c2) & r2
    End Function

    ' ---- Dialogs ----

    ' On the main thread, inside the modal loop of a dialog: prints a new dialog, then runs the next
    ' queued command against the top-most one. A dialog command runs from BeginInvoke, outside this
    ' tick, so that a dialog it opens gets ticks of its own (Mono does not tick a timer re-entrantly).
    Private Sub DialogTick(ByVal sender As Object, ByVal e As EventArgs)
        lstShown.RemoveAll(Function(f) Not IsOpen(f))
        For Each f As Form In Application.OpenForms
            If IsOpen(f) AndAlso Not lstShown.Contains(f) Then
                lstShown.Add(f)
                ' Mono's finalizer of a form that has an owner can throw (the owner's font is already
                ' finalized) and end the process; a dialog is not finalized.
                GC.SuppressFinalize(f)
                PrintForm(f)
            End If
        Next
        If lstShown.Count = 0 OrElse bDialogBusy Then Exit Sub
        Dim oForm As Form = lstShown(lstShown.Count - 1), sLine As String
        SyncLock qInput
            If qInput.Count = 0 Then Exit Sub
            sLine = qInput.Dequeue()
        End SyncLock
        If sLine Is Nothing Then
            Say("error: end of input while a dialog is open")
            Environment.Exit(1)
        ElseIf Not IsDialogCommand(sLine) Then
            If sLine.Trim <> "" Then Say("error: a dialog is open, dropped: " & sLine)
        Else
            bDialogBusy = True
            oForm.BeginInvoke(New MethodInvoker(Sub()
                                                    bDialogBusy = False
                                                    DialogCommand(oForm, sLine)
                                                End Sub))
        End If
    End Sub

    ' Shown and not closing.
    Private Function IsOpen(ByVal f As Form) As Boolean
        Return Not f.IsDisposed AndAlso f.Visible AndAlso (Not f.Modal OrElse f.DialogResult = DialogResult.None)
    End Function

    ' Mono's MessageBox is a Form holding its text in a private field.
    Private Sub PrintForm(ByVal f As Form)
        Dim fi As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If fi IsNot Nothing Then
            Say("dialog: " & f.Text & ": " & OneLine(fi.GetValue(f)))
            Exit Sub
        End If
        Say("dialog: " & f.Text)
        Dim lst As List(Of Control) = AllControls(f)
        For i As Integer = 0 To lst.Count - 1
            Dim c As Control = lst(i)
            Dim s As String = "control: " & CtlName(lst, i) & " " & c.GetType().Name & " text=""" & OneLine(c.Text) & """"
            If TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton Then s &= " checked=" & CStr(CObj(c).Checked).ToLower
            Say(s & " enabled=" & c.Enabled.ToString.ToLower & If(c.Visible, "", " hidden"))
        Next
    End Sub

    ' The controls of a form, depth first. One without a Name (as in Mono's file dialogs) is named #<index>.
    Private Function AllControls(ByVal oParent As Control, Optional ByVal lst As List(Of Control) = Nothing) As List(Of Control)
        If lst Is Nothing Then lst = New List(Of Control)
        For Each c As Control In oParent.Controls
            lst.Add(c)
            AllControls(c, lst)
        Next
        Return lst
    End Function

    Private Function CtlName(ByVal lst As List(Of Control), ByVal i As Integer) As String
        Return If(lst(i).Name <> "", lst(i).Name, "#" & i)
    End Function

    Private Function SameName(ByVal a As String, ByVal b As String) As Boolean
        Return String.Equals(If(a, "").Replace("&", ""), b.Replace("&", ""), StringComparison.OrdinalIgnoreCase)
    End Function

    ' press <button name or text> | set <control name> <value> | dialog
    Private Sub DialogCommand(ByVal f As Form, ByVal sLine As String)
        Dim sCmd As String = sLine.Split(" "c)(0).ToLower
        Dim sName As String = If(sLine.Contains(" "), sLine.Substring(sLine.IndexOf(" ") + 1), ""), sValue As String = ""
        If sCmd = "dialog" Then
            PrintForm(f)
            Exit Sub
        ElseIf sCmd = "set" AndAlso sName.Contains(" ") Then
            sValue = sName.Substring(sName.IndexOf(" ") + 1)
            sName = sName.Substring(0, sName.IndexOf(" "))
        End If
        Dim lst As List(Of Control) = AllControls(f), c As Control = Nothing
        For i As Integer = 0 To lst.Count - 1
            If If(sCmd = "set", SameName(CtlName(lst, i), sName), TypeOf lst(i) Is Button AndAlso
                  (SameName(CtlName(lst, i), sName) OrElse SameName(lst(i).Text, sName))) Then
                c = lst(i)
                Exit For
            End If
        Next
        If c Is Nothing Then
            Say("error: no control " & sName)
        ElseIf sCmd = "set" Then
            If TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton Then CObj(c).Checked = CBool(sValue) Else c.Text = sValue
            Say("set: " & sName & "=" & sValue)
        ElseIf Not c.Enabled Then
            Say("error: " & sName & " is disabled")
        Else
            Say("press: " & sName)
            CType(c, Button).PerformClick()
        End If
    End Sub
End Module

''' <summary>A loaded add-in; it is also the IRibbonUI handed to its onLoad callback.</summary>
Friend Class AddIn
    Implements IRibbonUI

    Friend ProgId As String
    Friend Obj As Object
    Friend Custom As Array = New Object() {}
    Friend ReadOnly Controls As New List(Of RibbonControl)

    ' May be called from the add-in's timer thread.
    Public Sub InvalidateControl(ByVal ControlID As String) Implements IRibbonUI.InvalidateControl
        For Each c As RibbonControl In Controls
            If c.Id = ControlID Then c.Refresh(True)
        Next
    End Sub
End Class

''' <summary>A ribbon element with an id; Enabled and the text hold the last answers of its callbacks.</summary>
Friend Class RibbonControl
    Implements IRibbonControl

    Friend ReadOnly Owner As AddIn, OnAction As String, OnChange As String
    Private ReadOnly sId As String, sKind As String, sLabel As String, sGetEnabled As String, sGetText As String
    Friend Enabled As Boolean
    Private sText As String = ""

    Friend Sub New(ByVal oAddIn As AddIn, ByVal oEl As XmlElement)
        Owner = oAddIn
        sId = oEl.GetAttribute("id") : sKind = oEl.LocalName : sLabel = oEl.GetAttribute("label")
        sGetEnabled = oEl.GetAttribute("getEnabled") : sGetText = oEl.GetAttribute("getText")
        OnAction = oEl.GetAttribute("onAction") : OnChange = oEl.GetAttribute("onChange")
        Enabled = oEl.GetAttribute("enabled").ToLower <> "false"
    End Sub

    Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Get
            Return sId
        End Get
    End Property

    ''' <summary>Asks getEnabled (when bAskEnabled) and getText again; may run on any thread.</summary>
    Friend Sub Refresh(ByVal bAskEnabled As Boolean)
        Dim v As Object = Nothing
        If bAskEnabled AndAlso sGetEnabled <> "" AndAlso ExcelHost.TryCall(Owner, sGetEnabled, v, Me) Then
            SyncLock Me
                Enabled = CBool(v)
            End SyncLock
        End If
        If sGetText <> "" AndAlso ExcelHost.TryCall(Owner, sGetText, v, Me) Then
            SyncLock Me
                sText = If(v Is Nothing, "", v.ToString)
            End SyncLock
        End If
    End Sub

    Friend Function Describe() As String
        SyncLock Me
            Return "ribbon: " & sId & " " & sKind & " enabled=" & Enabled.ToString.ToLower & " label=""" & sLabel & """" &
                If(sKind = "editBox", " text=" & sText, "")
        End SyncLock
    End Function
End Class
