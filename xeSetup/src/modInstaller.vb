Imports System.Management
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Security.AccessControl
Imports System.Security.Principal

Module modInstaller
    ''' <summary>
    ''' Used as the output DLL name, the registration ProgID prefix (g_sAppName &amp; ".Connect"),
    ''' registry key names and the temp license file name. Changing it moves all of these together.
    ''' </summary>
    Friend Const g_sAppName As String = "xCELLencrypt"
    ''' <summary>
    ''' Machine-wide application data folder. It is used to build the UninstallString and
    ''' DisplayIcon paths written to the Uninstall key.
    ''' </summary>
    Friend g_sCommonAppFldr As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    ''' <summary>
    ''' Records each install step's outcome under a short code. On failure it is dumped to
    ''' INSTALL_LOG.TXT. It must already hold "OSArch" and "ExcelArch" before installApp or
    ''' uninstallApp runs, because both read those keys. A missing key raises an exception.
    ''' </summary>
    Friend g_dicInstallChecks As New Dictionary(Of String, String)
    ''' <summary>
    ''' Trial counter carried from an existing user.dat (via priorAppInstall) into the freshly
    ''' written settings file. It is reset to "00" when no prior install is found.
    ''' </summary>
    Private g_slicTryCnt As String = "00"

    ''' <summary>
    ''' Unpack resources from the installation package.
    ''' </summary>
    ''' <param name="strItemName">Resource item name.</param>
    ''' <param name="strFileName">File name for the resource item to be unpacked to.</param>
    ''' <param name="bString">Specifies if the resource to be unpacked is a string or a file.</param>
    Private Sub unPackResource(ByVal strItemName As String, ByVal strFileName As String, ByVal bString As Boolean)
        ' Every error is swallowed. Callers learn whether unpacking worked only by checking
        ' afterwards whether the target file exists.
        Try
            Dim b() As Byte
            If bString Then
                ' String resources are re-encoded as UTF-8 bytes, so text files such as the EULA
                ' and license XML are written as UTF-8.
                b = Encoding.UTF8.GetBytes(My.Resources.GetItemString(strItemName))
            Else
                b = My.Resources.GetItem(strItemName)
            End If
            ' A resource that yields Nothing writes no file. That shows up as a False entry in
            ' g_dicInstallChecks.
            If Not (IsNothing(b)) Then
                ' FileMode.Create overwrites any existing file at the target, so re-running the
                ' installer replaces earlier copies.
                Dim s As New IO.FileStream(strFileName, IO.FileMode.Create)
                s.Write(b, 0, b.Length)
                s.Flush()
                s.Close()
                s.Dispose()
                b = Nothing
            End If
            ' Closes any files opened through the Visual Basic FileOpen runtime. The FileStream
            ' above is already closed by this point.
            FileClose()
        Catch ex As Exception
            'Ignore any errors when opening
        End Try
    End Sub

    ''' <summary>
    ''' Starts installation process of an application add-in.
    ''' </summary>
    ''' <param name="sAppFold">Application install folder</param>
    ''' <param name="sSetFold">Settings file storeage folder</param>
    Friend Sub installApp(ByVal sAppFold As String, ByVal sSetFold As String)
        Dim oReg As RegistryKey
        Try
            Dim fi As System.IO.FileInfo
            ' CreateDirectory does nothing if the folder already exists, so the install can run
            ' over an existing one.
            Directory.CreateDirectory(sAppFold)
            Directory.CreateDirectory(sSetFold)
            unPackResource(g_sAppName, sAppFold & "\" & g_sAppName & ".dll", False)
            ' Dictionary.Add throws on a repeated key, so this sequence assumes a fresh dictionary
            ' each run. The Boolean is stored as the text "True" or "False".
            g_dicInstallChecks.Add("DLL", File.Exists(sAppFold & "\" & g_sAppName & ".dll"))

            unPackResource("Eula", sAppFold & "\" & "eula.txt", True)
            g_dicInstallChecks.Add("EUL", File.Exists(sAppFold & "\" & "eula.txt"))
            ' If the EULA failed to unpack, this throws FileNotFoundException, which falls to the
            ' outer Catch and the install log. uninstallApp clears this read-only flag before
            ' deleting.
            File.SetAttributes(sAppFold & "\" & "eula.txt", IO.FileAttributes.ReadOnly)

            ' The relative path resolves against the current working directory, so a license.xml
            ' beside the installer replaces the bundled trial license. TID.txt is copied only
            ' together with it.
            If File.Exists("license.xml") = True Then
                File.Copy("license.xml", sSetFold & "\license.xml", True)
                If File.Exists("TID.txt") = True Then File.Copy("TID.txt", sSetFold & "\TID.txt", True)
            Else
                unPackResource("license_trial", sSetFold & "\license.xml", True)
            End If
            g_dicInstallChecks.Add("LIC", File.Exists(sSetFold & "\license.xml"))

            'Add Microsoft Visual Basic for Applications Extensibility 5.3 (gatherTrialLicense is dependent on that dll)
            If checkRequiredAssembly("extensibility,", "version=""7.0.9466.0""") = False Then
                unPackResource("extensibility", sAppFold & "\" & "extensibility.dll", False)
                g_dicInstallChecks.Add("DLLext", File.Exists(sAppFold & "\" & "extensibility.dll"))
            End If

            If checkRequiredAssembly("Microsoft.Office.Interop.Excel,", "version=""12.0.0.0000000""") = False Then
                unPackResource("Microsoft_Office_Interop_Excel", sAppFold & "\" & "Microsoft_Office_Interop_Excel.dll", False)
                g_dicInstallChecks.Add("DLLofc", File.Exists(sAppFold & "\" & "Microsoft_Office_Interop_Excel.dll"))
            End If

            If checkRequiredAssembly("Microsoft.Vbe.Interop,", "version=""12.0.0.0000000""") = False Then
                unPackResource("Microsoft_Vbe_Interop", sAppFold & "\" & "Microsoft_Vbe_Interop.dll", False)
                g_dicInstallChecks.Add("DLLvbe", File.Exists(sAppFold & "\" & "Microsoft_Vbe_Interop.dll"))
            End If
            'register the APPLICATION
            Try
                ' GetSystemVersion returns the runtime folder name, e.g. "v4.0.30319". It selects
                ' the matching Regasm.exe under the Windows Framework folder.
                Dim sdotNETver As String = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()
                Dim sRegAsm As String = "\Microsoft.NET\Framework\" & sdotNETver & "\Regasm.exe"
                ' A 64-bit Excel needs the Framework64 Regasm so the COM registration lands in the
                ' 64-bit registry view that Excel reads.
                If g_dicInstallChecks("ExcelArch") = 64 Then sRegAsm = "\Microsoft.NET\Framework64\" & sdotNETver & "\Regasm.exe"
                Dim info As New ProcessStartInfo(Environment.GetEnvironmentVariable("windir") & sRegAsm)
                info.UseShellExecute = False
                info.RedirectStandardOutput = True
                info.RedirectStandardError = True
                ' /CODEBASE writes the DLL's full path into the COM registration. The registry
                ' check further down reads this path back as proof that registration succeeded.
                info.Arguments = "/SILENT /NOLOGO /CODEBASE " & """" & sAppFold & "\" & g_sAppName & ".dll" & """"
                info.WindowStyle = ProcessWindowStyle.Hidden
                info.CreateNoWindow = True
                Dim newProcess As New Process()
                newProcess.StartInfo = info
                newProcess.Start()
                Dim myout As New StringBuilder()
                ' Standard output is read to the end before standard error. The combined text is
                ' kept under "RGA" for the failure log.
                myout.Append(newProcess.StandardOutput.ReadToEnd())
                myout.Append(newProcess.StandardError.ReadToEnd())
                newProcess.WaitForExit()
                newProcess.Dispose()
                g_dicInstallChecks.Add("RGA", myout.ToString)
            Catch ex As Exception
                g_dicInstallChecks.Add("RGA", ex.Message)
                ' Any failure starting Regasm becomes "ERROR (200)". The outer Catch then writes
                ' the log and rethrows with only this message.
                Throw New Exception("ERROR (200)")
            End Try
            ' Update the registry
            Try
                ' Verifies registration by following the ProgID's CLSID default value to
                ' InprocServer32\CodeBase. A missing key yields Nothing, and the resulting
                ' exception becomes "ERROR (300)".
                oReg = Registry.ClassesRoot.OpenSubKey(g_sAppName & ".Connect\CLSID", False)
                ' On 64-bit Windows with 32-bit Excel, the 32-bit registration lives under
                ' Wow6432Node. Every other combination uses the plain CLSID path.
                If g_dicInstallChecks("OSArch") = 64 And g_dicInstallChecks("ExcelArch") = 32 Then
                    oReg = Registry.ClassesRoot.OpenSubKey("Wow6432Node\CLSID\" & oReg.GetValue("").ToString & "\InprocServer32", False)
                Else
                    oReg = Registry.ClassesRoot.OpenSubKey("CLSID\" & oReg.GetValue("").ToString & "\InprocServer32", False)
                End If
                g_dicInstallChecks.Add("CDB", oReg.GetValue("CodeBase").ToString)
            Catch ex As Exception
                g_dicInstallChecks.Add("CDB", "ERROR")
                Throw New Exception("ERROR (300)")
            End Try
            ' Excel finds COM add-ins under this Addins key. For 64-bit Windows with 32-bit Excel,
            ' the key is reopened under Wow6432Node and the values are written there instead.
            oReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\" & g_sAppName & ".Connect", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If g_dicInstallChecks("OSArch") = 64 And g_dicInstallChecks("ExcelArch") = 32 Then
                oReg.Close()
                oReg = Registry.LocalMachine.CreateSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\Excel\Addins\" & g_sAppName & ".Connect", RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            oReg.SetValue("FriendlyName", g_sAppName, RegistryValueKind.String)
            oReg.SetValue("Description", "Microsoft Office Excel 2007/2010/2013/2016 Add-In that allows individual cells to be encrypted.", RegistryValueKind.String)
            ' LoadBehavior 3 tells Office to load the add-in at startup and treat it as loaded.
            oReg.SetValue("LoadBehavior", 3, RegistryValueKind.DWord)
            oReg.Close()

            'Add application information
            Dim oReg2 As RegistryKey
            ' This key makes the product appear in the Windows list of installed programs.
            ' uninstallApp deletes it.
            oReg2 = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & g_sAppName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            oReg2.SetValue("DisplayName", g_sAppName, RegistryValueKind.String)
            ' Reads FileVersion from the installed DLL. If the DLL is absent, this throws into the
            ' outer Catch.
            oReg2.SetValue("DisplayVersion", FileVersionInfo.GetVersionInfo(sAppFold & "\" & g_sAppName & ".dll").FileVersion.ToString(), RegistryValueKind.String)
            oReg2.SetValue("UninstallString", g_sCommonAppFldr & "\PRIBEVIO\" & Reflection.Assembly.GetExecutingAssembly.GetName().Name & ".exe", RegistryValueKind.String)
            oReg2.SetValue("Publisher", "QuadeDor Solutions, LLC", RegistryValueKind.String)
            oReg2.SetValue("URLInfoAbout", "http://www.QuadeDorSolutions.com", RegistryValueKind.String)
            oReg2.SetValue("DisplayIcon", g_sCommonAppFldr & "\PRIBEVIO\" & Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location), RegistryValueKind.String)
            fi = New FileInfo(sAppFold & "\" & g_sAppName & ".dll")
            ' Multiplying by 0.000976562 (about 1/1024) turns bytes into kilobytes. Storing as
            ' DWord converts the Double to an integer. For example, 10240 bytes becomes 9.99999...
            ' and is stored as 10.
            oReg2.SetValue("EstimatedSize", fi.Length * 0.000976562, RegistryValueKind.DWord)
            oReg2.Close()
            Try
                ' The settings file is written before permissions are set, so the Users group gets
                ' Modify on it through the inherited rule. Failure in either step is logged under
                ' "SET" and raised as "ERROR (400)".
                createSettingsFile(sSetFold & "\user.dat")
                Set_Folder_Permissions(sSetFold)
            Catch ex As Exception
                g_dicInstallChecks.Add("SET", ex.Message)
                Throw New ApplicationException("ERROR (400) " & ex.Message)
            End Try

            ' uninstallApp leaves a paid license here in the temp folder. A reinstall restores it
            ' read-only, deletes the temp copy, and rewrites TID.txt when g_Settings holds a
            ' TransID.
            Dim sFN As String = Environment.GetEnvironmentVariable("temp") & "\" & g_sAppName & ".xml"
            If File.Exists(sFN) Then
                Try
                    File.Copy(sFN, sSetFold & "\license.xml", True)
                    File.SetAttributes(sSetFold & "\license.xml", IO.FileAttributes.ReadOnly)
                    File.Delete(sFN)
                    ' g_Settings comes from priorAppInstall. If it was never loaded, the exception
                    ' is ignored along with any copy errors.
                    If g_Settings.Item("TransID").Length > 0 Then File.WriteAllText(sSetFold & "\TID.txt", g_Settings.Item("TransID"))
                Catch ex As Exception
                    'Ignore
                End Try
            End If
        Catch ex As Exception
            'log the system checks from this install
            Dim sb As New StringBuilder()
            ' Each entry becomes a "Key=Value" line, e.g. "DLL=True" or "RGA=<Regasm output>". The
            ' whole text is then Base64-encoded from UTF-16 bytes.
            For Each q As KeyValuePair(Of String, String) In g_dicInstallChecks
                sb.AppendLine(q.Key & "=" & q.Value)
            Next
            File.WriteAllText(sAppFold & "\INSTALL_LOG.TXT", Convert.ToBase64String(Encoding.Unicode.GetBytes(sb.ToString)))
            ' Only the message is passed on, so callers see codes such as "ERROR (300)" rather
            ' than the inner exception.
            Throw New ApplicationException(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' iLvl 2 removes the whole install folder. Any other value deletes only the files directly
    ''' inside it. A recent date in the desktop uninstall.dat forces level 3.
    ''' </summary>
    Friend Sub uninstallApp(ByVal iLvl As Integer, ByVal sAppFold As String, ByVal sSetFold As String)
        Try
            Dim sFN As String, sFN2 As String
            Try
                ' Unregistration runs only when the DLL is still present. The Regasm choice
                ' mirrors installApp, and no output is captured here.
                If File.Exists(sAppFold & "\" & g_sAppName & ".dll") = True Then
                    Dim sdotNETver As String = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()
                    Dim sRegAsm As String = "\Microsoft.NET\Framework\" & sdotNETver & "\Regasm.exe"
                    If g_dicInstallChecks("ExcelArch") = 64 Then sRegAsm = "\Microsoft.NET\Framework64\" & sdotNETver & "\Regasm.exe"
                    Dim info As New ProcessStartInfo(Environment.GetEnvironmentVariable("windir") & sRegAsm)
                    info.UseShellExecute = False
                    info.Arguments = "/SILENT /NOLOGO /unregister " & """" & sAppFold & "\" & g_sAppName & ".dll" & """"
                    info.WindowStyle = ProcessWindowStyle.Hidden
                    info.CreateNoWindow = True
                    Dim newProcess As New Process()
                    newProcess.StartInfo = info
                    newProcess.Start()
                    newProcess.WaitForExit()
                    newProcess.Dispose()
                End If
            Catch ex As Exception
                'Ignore errors related to unregistering the app add-in
            End Try
            Try
                ' Deletes the same Addins key that installApp chose for this OS/Excel architecture
                ' pair.
                If g_dicInstallChecks("OSArch") = 64 And g_dicInstallChecks("ExcelArch") = 32 Then
                    Call Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Wow6432Node\Microsoft\Office\Excel\Addins\" & g_sAppName & ".Connect")
                Else
                    Call Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Office\Excel\Addins\" & g_sAppName & ".Connect")
                End If
                ' Runs only if the Addins deletion above succeeded, because both share one Try.
                ' DeleteSubKeyTree throws when a key is absent.
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & g_sAppName)
            Catch ex As Exception
            End Try
            sFN = sSetFold & "\license.xml"
            ' And evaluates both sides, so g_Settings must be loaded even when license.xml is
            ' missing. Otherwise the outer Catch ends the uninstall here. Non-trial licenses are
            ' parked in the temp folder for a later reinstall to restore.
            If File.Exists(sFN) = True And g_Settings("LicType").Equals("Trial") = False Then
                File.SetAttributes(sFN, IO.FileAttributes.Normal)
                File.Copy(sFN, Environment.GetEnvironmentVariable("temp") & "\" & g_sAppName & ".xml", True)
            End If
            sFN2 = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\uninstall.dat"
            If File.Exists(sFN2) Then
                Try
                    ' These shared settings are set right before use because createSettingsFile
                    ' assigns a different gSalt to the same members.
                    clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
                    clsSymmetricEncr.gSalt = "´/{õúb" & ChrW(21) & ChrW(22) & "Çt‡KXŠ"""
                    ' Decryption is keyed on generateMachineID, so the file decrypts only on the
                    ' machine whose ID was used. Any failure leaves iLvl unchanged.
                    Dim strDelDate As String = clsSymmetricEncr.DecryptString(File.ReadAllBytes(sFN2), Nothing, generateMachineID, Nothing)
                    Dim CurDate As DateTime = Now
                    CurDate = CurDate.ToUniversalTime

                    ' CDate parses the stored text with the current culture and compares it to the
                    ' current UTC time. For example, a stored date 1.5 days earlier gives Days =
                    ' 1, so iLvl is kept. A date less than a day earlier, or any later date, gives
                    ' Days <= 0 and forces level 3.
                    Dim dTS As TimeSpan = CurDate.Subtract(CDate(strDelDate))
                    If dTS.Days <= 0 Then iLvl = 3
                Catch ex As Exception
                End Try
            End If

            Select Case iLvl
                Case 2
                    ' The EULA was made read-only at install. Clearing that flag first keeps the
                    ' recursive Directory.Delete from failing on it.
                    File.SetAttributes(sAppFold & "\eula.txt", IO.FileAttributes.Normal)
                    Directory.Delete(sAppFold, True)
                Case Else
                    ' Deletes only top-level files and clears read-only flags first. Subfolders
                    ' and the folder itself remain.
                    For Each s As String In Directory.GetFiles(sAppFold)
                        File.SetAttributes(s, IO.FileAttributes.Normal)
                        File.Delete(s)
                    Next
            End Select
        Catch ex As Exception
            'Just attempt to uninstall
        End Try
    End Sub
    Friend Function isExcelRunning() As Boolean
        ' Reading Modules of processes owned by other accounts or of a different bitness raises
        ' errors. Resume Next skips those so the scan continues.
        On Error Resume Next
        isExcelRunning = False
        For Each myProcess As Process In Process.GetProcesses(".")
            For Each mymodule As ProcessModule In myProcess.Modules
                If Not mymodule Is Nothing Then
                    ' Matches any module whose name contains both "excel" and ".exe",
                    ' case-insensitively. Exit For leaves only the module loop, but the result
                    ' already stays True.
                    If mymodule.ModuleName.ToLower.Contains("excel") And mymodule.ModuleName.ToLower.Contains(".exe") Then
                        isExcelRunning = True
                        Exit For
                    End If
                End If
            Next
        Next
    End Function

    ''' <summary>
    ''' Determines if prior installations exist.
    ''' </summary>
    ''' <param name="sSetFold">settings file folder to be checked.</param>
    ''' <returns>True if a prior app install exists.</returns>
    Friend Function priorAppInstall(ByRef sSetFold As String) As Boolean
        ' The weights only need to be nonzero. Sums of 2, 3 or 5 all report a prior install, and 0
        ' reports none.
        Const cBASIC_LICENSE_FILE As Integer = 2
        Const c_xeSYS_SETTINGS_FILE As Integer = 3
        Dim iSum As Integer = 0

        If File.Exists(sSetFold & "\license.xml") Then
            Try
                iSum += cBASIC_LICENSE_FILE
            Catch ex As Exception
                ' pretection code
            End Try
        End If

        If File.Exists(sSetFold & "\user.dat") Then
            Try
                ' Loading user.dat also fills g_Settings, which installApp and uninstallApp read
                ' later. If reading fails, this file adds nothing to iSum.
                g_Settings = ReadSettingsFromFile((sSetFold & "\user.dat"))
                ' Keeps the trial count so createSettingsFile writes it into the new user.dat
                ' instead of restarting at "00".
                g_slicTryCnt = g_Settings("TryCnt")
                iSum += c_xeSYS_SETTINGS_FILE
            Catch ex As Exception
                'pretection code
            End Try
        End If

        If iSum > 0 Then
            priorAppInstall = True
        Else
            g_slicTryCnt = "00"
            priorAppInstall = False
        End If

    End Function

    Friend Sub createSettingsFile(ByVal sSetFile As String)
        Try
            'the intent of the following is to create a NEW file each time. It is encrypted with the 
            'machine name in the future.  This is a place storage for trial information, usage tracking, etc.  
            'storage for settings. Example, after a trial run of a program, the settings
            'file can be appended to keep track of how many days have been used.  this will allow for 
            'trial using of the software to expire after a certain number of days.

            Using nF As FileStream = File.Create(sSetFile) : End Using 'to create the file
            ' The empty file is created first so that File.GetCreationTime has a real timestamp to
            ' store in FileCreateDate.
            clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
            ' createSettingsFile and uninstallApp set different salts on these shared members, so
            ' each sets its own right before use.
            clsSymmetricEncr.gSalt = "bleP4bp/4GfCH5j53a+jsk/0crx/CaF71zbzbl3GGjrA"
            Dim ms As New MemoryStream
            Dim oXmlSettings As New XmlWriterSettings
            oXmlSettings.Indent = True
            ' Builds root/settings with the elements TryCnt, LicType, TransID, FileCreateDate,
            ' EncWithKey and EncKeyFile in a memory stream. Nothing is written to disk until the
            ' bytes are encrypted.
            Using xWriter = XmlWriter.Create(ms, oXmlSettings)
                xWriter.WriteStartDocument(True)
                xWriter.WriteStartElement("root")
                xWriter.WriteStartElement("settings")
                xWriter.WriteStartElement("TryCnt")
                ' The only carried-over value. LicType is always written as "Trial" and TransID as
                ' empty.
                xWriter.WriteString(g_slicTryCnt)
                With xWriter
                    .WriteEndElement()
                    .WriteStartElement("LicType")
                    .WriteString("Trial")
                    .WriteEndElement()
                    .WriteStartElement("TransID")
                    .WriteString("")
                    .WriteEndElement()
                    .WriteStartElement("FileCreateDate")
                    .WriteString(File.GetCreationTime(sSetFile).ToString)
                    .WriteEndElement()
                    .WriteStartElement("EncWithKey")
                    .WriteString("0")
                    .WriteEndElement()
                    .WriteStartElement("EncKeyFile")
                    .WriteString("")
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndElement()
                    .WriteEndDocument()
                    .Close()
                End With
            End Using
            Dim securePassword As New SecureString
            ' The machine ID becomes the password, tying the settings file to this machine.
            For Each c As Char In generateMachineID()
                securePassword.AppendChar(c)
            Next
            ' ProtectedMemory.Protect needs a buffer length that is a multiple of 16. This rounds
            ' Capacity up past the current value. For example, 500 / 16 = 31.25, CInt gives 31,
            ' and (31 + 1) × 16 = 512. For 256 the result is 272.
            ms.Capacity = (CInt(ms.Capacity / 16) + 1) * 16
            ' Protect encrypts GetBuffer's bytes in place. ms therefore holds the protected bytes,
            ' not the plain XML, when passed to EncryptString2.
            ProtectedMemory.Protect(ms.GetBuffer(), MemoryProtectionScope.SameLogon)
            Dim encryptedSettings() As Byte = clsSymmetricEncr.EncryptString2(ms, Nothing, securePassword, 0)
            ms.Flush()
            ms.Dispose()
            ' The second layer uses machine-scoped DPAPI, so the file can be unprotected only on
            ' this machine.
            File.WriteAllBytes(sSetFile, ProtectedData.Protect(encryptedSettings, Nothing, DataProtectionScope.LocalMachine))
        Catch ex As Exception
            Throw New ApplicationException("SETTING FILE FAILURE " & ex.Message)
        End Try
    End Sub
    Private Function checkRequiredAssembly(ByVal strAssemblyToCheck As String, ByVal strMajorVersion As String) As Boolean
        Dim result As Boolean = False
        Try
            ' A missing Global key makes OpenSubKey return Nothing. The resulting exception is
            ' caught and reported as False.
            For Each sAssemblyName As String In Registry.ClassesRoot.OpenSubKey("Installer\Assemblies\Global", False).GetValueNames
                ' The case-insensitive prefix includes the trailing comma, so "extensibility,"
                ' does not match longer names that merely start with "extensibility". The version
                ' text, quotes included, must appear anywhere in the value name.
                If sAssemblyName.ToLower.StartsWith(strAssemblyToCheck.ToLower) AndAlso sAssemblyName.ToLower.Contains(strMajorVersion.ToLower) Then
                    result = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function
    Private Function protectData(ByVal strClearString As String) As String
        ' Machine-scoped DPAPI lets any account on this computer unprotect the result. Base64
        ' makes it storable as text.
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes(strClearString), Nothing, DataProtectionScope.LocalMachine))
    End Function
    Private Function unprotectData(ByVal strEncryptedString As String)
        ' Errors from Base64 decoding or Unprotect are skipped rather than raised to the caller.
        On Error Resume Next
        Dim b() As Byte
        b = Convert.FromBase64String(strEncryptedString)
        b = ProtectedData.Unprotect(b, Nothing, DataProtectionScope.LocalMachine)
        Return Encoding.UTF8.GetString(b)
    End Function
    Friend Sub Set_Folder_Permissions(ByVal strFolder As String)
        ''''Create DirectorySecurity for This Folder (3:6:13 PM)

        Try
            Dim oFolderSecurity As Security.AccessControl.DirectorySecurity
            oFolderSecurity = IO.Directory.GetAccessControl(strFolder, Security.AccessControl.AccessControlSections.Access)

            ' S-1-0-0 is the well-known Null SID, passed as the domain argument. BuiltinUsersSid
            ' is a built-in SID, so the result is the local Users group.
            Dim oUnauthenticatedUserSID As New SecurityIdentifier("S-1-0-0")
            ''''Assemble The Sid For The Builtin Users (3:6:36 PM)
            Dim oUnauthenticatedBuiltinUsersSid As SecurityIdentifier
            oUnauthenticatedBuiltinUsersSid = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, oUnauthenticatedUserSID)
            ''''Create An Access Rule With This SID (3:7:18 PM)
            Dim oFolderAccessRule As New FileSystemAccessRule(oUnauthenticatedBuiltinUsersSid, FileSystemRights.Modify, InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
            ''''Add This Access Rule To The Rules In The DirectorySecurity (3:10:47 PM)
            oFolderSecurity.AddAccessRule(oFolderAccessRule)
            ''''Set This DirectorySecurity To Our Folder. (3:11:50 PM)
            IO.Directory.SetAccessControl(strFolder, oFolderSecurity)
        Catch ex As Exception
            ' Every failure collapses to one message. installApp then reports it as "ERROR (400)
            ' SETPERM FAILURE".
            Throw New Exception("SETPERM FAILURE")
        End Try

    End Sub
    Friend Function webRegister(ByVal sTransID As String) As Boolean
        Try
            ' Any thrown exception, including this one, ends in the Catch that returns False.
            If (modCheckNetworkConn.CheckConnection() = False) Then
                Throw New Exception("Network connection not found.")
            End If
            'Determine status and setup
            'Verify that the network is accessable
            'Determine if there is a proxy to access the network
            Dim strProxyServer As String = checkProxyServer()
            ' Pre-sized to two slots so index 0 (proxy address) and index 1 (auth flag) can always
            ' be read.
            Dim arrProxyServer(1) As String
            Dim sUsername As String = Nothing, sPassword As String = Nothing
            If Not (strProxyServer Is Nothing) Then
                'result found, check for authentication requirements
                arrProxyServer = strProxyServer.Split(",")
                ' ReDim Preserve guarantees index 1 after the split. For example, "host:8080"
                ' gives {"host:8080", Nothing}, and "host:8080,AUTHENTICATE" triggers the
                ' credential prompt.
                ReDim Preserve arrProxyServer(1)
                If arrProxyServer(1) = "AUTHENTICATE" Then
                    MsgBox("xCELLencrypt needs to connect to the Internet to complete installation.", MsgBoxStyle.OkOnly, g_sAppName)
                    Dim frmAuthenticate As frmProxyAuth = New frmProxyAuth
                    frmAuthenticate.PassedText = arrProxyServer(0)
                    frmAuthenticate.ShowDialog()
                    Dim arrPwdText() As String
                    ' The dialog returns "user,password" in PassedText, or "CANCEL" in the first
                    ' field when dismissed.
                    arrPwdText = frmAuthenticate.PassedText.Split(",")
                    If arrPwdText(0).Equals("CANCEL") Then
                        Throw New Exception("Proxy Credentials Cancelled.")
                    End If
                    sUsername = arrPwdText(0)
                    sPassword = arrPwdText(1)
                End If
            End If
            ' The query value is the machine ID without hyphens followed by three uppercase
            ' characters of g_sAppName, starting at index 5. A "-1" reply means failure. Without a
            ' proxy, Nothing is passed for the proxy and credentials.
            If getWebRequest("http://downloads.quadedorcorp.com/thankyou.html?MID=" & generateMachineID.Replace("-", "") & g_sAppName.Substring(5, 3).ToUpper(), False, "GET", Nothing, "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0)", sUsername, sPassword, arrProxyServer(0)) = "-1" Then Return False
            Return True
        Catch oEx As Exception
            Return False
        End Try
    End Function

End Module
