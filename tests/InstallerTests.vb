Imports System.Windows.Forms
Imports Microsoft.Win32
Imports xeSetup

''' <summary>The installer's jobs, run through its own window (frmStart) as a user does.</summary>
Public Class InstallerTests

    <Fact>
    Public Sub StartRecordsTheChecksAndWillNotInstallWhileExcelRuns()
        ' Excel is started with no script and polled every 100 ms, up to 100 times, until the
        ' installer sees it running. Only then is Install pressed.
        NewMachine()
        Using oExcel As Process = Start("EXCEL/EXCEL.exe", "")
            Dim iWait As Integer = 0
            While Not modInstaller.isExcelRunning() And iWait < 100
                Threading.Thread.Sleep(100) : iWait += 1
            End While
            Dim sTexts As List(Of String) = Setup("btnInstall")
            oExcel.StandardInput.Close()
            oExcel.WaitForExit()
            Assert.Contains("Please close Excel", sTexts.Single)
        End Using
        ' The checks are recorded even though the install stopped, and nothing was copied to the
        ' app folder.
        Assert.Equal("32", modInstaller.g_dicInstallChecks("OSArch"))
        Assert.Equal("32", modInstaller.g_dicInstallChecks("ExcelArch"))
        Assert.False(Directory.Exists(AppFold))
    End Sub

    <Fact>
    Public Sub On64BitWindowsA64BitExcelIsFoundWhereItIsInstalled()
        ' The architecture variable is process-wide, so it is set to AMD64 for the lookup and
        ' restored in Finally. Tests run one at a time, so no other test sees it.
        Start("EXCEL/EXCEL.exe", "/regserver").WaitForExit()
        Dim sPath As String = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\" & modGetSystemInfo.getExcelVersion() & ".0\Excel\InstallRoot").GetValue("Path")
        Dim sArch As String = Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE")
        Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", "AMD64")
        Try
            Assert.Equal(sPath, modGetSystemInfo.getExcelInstallPath(modGetSystemInfo.getExcelVersion()))
            ' The drive is the path's first two characters, for example C: for a path starting
            ' C:\.
            Assert.Equal(sPath.Substring(0, 2), modGetSystemInfo.getExcelInstallDrive(modGetSystemInfo.getExcelVersion()))
        Finally
            Environment.SetEnvironmentVariable("PROCESSOR_ARCHITECTURE", sArch)
        End Try
    End Sub

    <Fact>
    Public Sub InstallPutsTheAddInInPlaceAndExcelLoadsIt()
        Installed()
        Assert.True(File.Exists(AppFold & "/xCELLencrypt.dll"))
        Assert.True(File.GetAttributes(AppFold & "/eula.txt").HasFlag(FileAttributes.ReadOnly))
        Assert.True(File.Exists(AppFold & "/INSTALL_LOG.TXT"))
        Assert.Equal("Trial", xCELLencrypt.modSettings.ChkLicenseFile(SetFold & "/license.xml")("LicenseType"))
        Assert.Equal("00", Settings()("TryCnt"))
        ' The Excel run shows the add-in loaded with all 6 ribbon controls.
        Assert.Equal(3, Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\xCELLencrypt.Connect").GetValue("LoadBehavior"))
        Assert.EndsWith(".exe", Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\xCELLencrypt").GetValue("UninstallString"))
        Assert.Contains("xcellencrypt.connect loaded, 6 ribbon controls", Excel("ribbon"))
    End Sub

    <Fact>
    Public Sub ALicenceBesideTheSetupIsInstalledInsteadOfTheTrialOne()
        NewMachine()
        ' NewMachine made Work the current folder, so these files sit beside the running setup.
        ' The install copies both into the settings folder.
        File.WriteAllText(Work & "/license.xml", "<license><LicenseType>Trial</LicenseType><TrialRestriction>7</TrialRestriction></license>")
        File.WriteAllText(Work & "/TID.txt", "T-1234")
        Setup("btnInstall")
        Assert.Equal("7", xCELLencrypt.modSettings.ChkLicenseFile(SetFold & "/license.xml")("TrialRestriction"))
        Assert.Equal("T-1234", File.ReadAllText(SetFold & "/TID.txt"))
    End Sub

    <Fact>
    Public Sub SetupFindsAPriorInstallAndAReinstallKeepsTheTrialCount()
        Installed()
        ' One encrypt click brings the count to 01. A fresh setup window then finds the install
        ' and enables Uninstall, and a reinstall keeps 01.
        Excel("put A1 x", "type passPhrase pw", "click btnEncrypt")
        Assert.Equal("01", Settings()("TryCnt"))
        Using f As New frmStart
            f.Show()
            Assert.True(f.btnUninstall.Enabled)
            Assert.Contains("prior installation", f.lblStatus.Text)
        End Using
        Setup("btnInstall")
        Assert.Equal("01", Settings()("TryCnt"))
    End Sub

    <Fact>
    Public Sub UninstallRemovesTheFilesAndKeysButNotTheTrial()
        Installed()
        ' Uninstall shows exactly one message. The settings file stays, and an Excel run with no
        ' commands prints no add-in line at all.
        Assert.Contains("has been uninstalled", Setup("btnUninstall").Single)
        Assert.False(Directory.Exists(AppFold))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\xCELLencrypt.Connect"))
        Assert.Null(Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\xCELLencrypt"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey("xCELLencrypt.Connect"))
        Assert.True(File.Exists(SetFold & "/user.dat"))
        Assert.DoesNotContain("addin:", Excel())
    End Sub

    <Fact>
    Public Sub UninstallKeepsAPaidLicenceInTemp()
        Installed()
        ' The prior install is read before the licence type is forced to Full. GetTempPath ends
        ' with a separator, so the copy lands as xCELLencrypt.xml in temp, which NewMachine
        ' deletes.
        modInstaller.priorAppInstall(SetFold)
        modSettings.g_Settings("LicType") = "Full"
        modInstaller.uninstallApp(2, AppFold, SetFold)
        Assert.Equal(File.ReadAllText(SetFold & "/license.xml"), File.ReadAllText(Path.GetTempPath() & "xCELLencrypt.xml"))
    End Sub

    <Fact>
    Public Sub AnUninstallDatDatedAheadLeavesTheAppFolderAndRemovesOnlyItsFiles()
        Installed()
        ' The algorithm and salt are set before EncryptString so the desktop uninstall.dat is
        ' encrypted with them, keyed with this machine's ID.
        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.gSalt = "´/{õúb" & ChrW(21) & ChrW(22) & "Çt‡KXŠ"""
        ' The desktop folder may not exist on this machine; CreateDirectory does nothing when it
        ' does.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop))
        File.WriteAllBytes(Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "/uninstall.dat",
                           clsSymmetricEncr.EncryptString(Now.ToUniversalTime.AddDays(3).ToString, Nothing, modGetSystemInfo.generateMachineID))
        Setup("btnUninstall")
        ' With the file dated three days ahead, uninstall leaves the app folder in place but
        ' empties it.
        Assert.True(Directory.Exists(AppFold))
        Assert.Empty(Directory.GetFiles(AppFold))
    End Sub

    <Fact>
    Public Sub InstallRegistersThroughAProxyThatAsksForSignIn()
        NewMachine()
        Using oProxy As Process = Start("Proxy/Proxy.exe", "18081 ann:secret")
            ' Reading the proxy's first line waits until it listens. The default proxy is
            ' process-wide, so it is swapped for this run and restored in Finally.
            oProxy.StandardOutput.ReadLine()
            Dim oDefault As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
            Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:18081/")
            Try
                ' The handler answers the sign-in dialog with the proxy's user and password, while
                ' message boxes are only collected.
                Dim sTexts As List(Of String) = Setup("btnInstall", Sub(f)
                                                                        f.Controls("txtUser").Text = "ann"
                                                                        f.Controls("txtPassword").Text = "secret"
                                                                        CType(f.Controls("btnOK"), Button).PerformClick()
                                                                    End Sub)
                Assert.Contains("needs to connect to the Internet", sTexts(0))
                Assert.Contains("has been registered", sTexts(1))
            Finally
                Net.WebRequest.DefaultWebProxy = oDefault
                ' Killing the proxy ends its output, so ReadToEnd returns all it printed. The MID
                ' is the machine ID with its dashes removed plus ENC, so AB-CD gives ABCDENC.
                oProxy.Kill()
            End Try
            Assert.Contains("thankyou.html MID=" & modGetSystemInfo.generateMachineID.Replace("-", "") & "ENC", oProxy.StandardOutput.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub RegistrationGivesUpOnCancelOrARefusedSignInAndNeedsNoDialogWithoutSignIn()
        Dim oDefault As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
        Using oAuth As Process = Start("Proxy/Proxy.exe", "18082 ann:secret"), oOpen As Process = Start("Proxy/Proxy.exe", "18083")
            oAuth.StandardOutput.ReadLine() : oOpen.StandardOutput.ReadLine()
            Try
                ' Cancel and a wrong password both make webRegister return False, and the
                ' signed-in proxy never sees thankyou.html. Through the open proxy it returns True
                ' without any dialog.
                Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:18082/")
                Using New Dialogs(Sub(f) CType(f.Controls("btnCancel"), Button).PerformClick())
                    Assert.False(modInstaller.webRegister(""))
                End Using
                Using New Dialogs(Sub(f)
                                      f.Controls("txtUser").Text = "ann"
                                      f.Controls("txtPassword").Text = "wrong"
                                      CType(f.Controls("btnOK"), Button).PerformClick()
                                  End Sub)
                    Assert.False(modInstaller.webRegister(""))
                End Using
                Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:18083/")
                Using oDialogs As New Dialogs(Nothing)
                    Assert.True(modInstaller.webRegister(""))
                    Assert.Empty(oDialogs.Texts)
                End Using
            Finally
                Net.WebRequest.DefaultWebProxy = oDefault
                oAuth.Kill() : oOpen.Kill()
            End Try
            Assert.DoesNotContain("thankyou.html MID=", oAuth.StandardOutput.ReadToEnd())
            Assert.Contains("thankyou.html MID=", oOpen.StandardOutput.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub ADownloadOfUnknownLengthIsReadToItsEnd()
        ' 250 is above 127, which ASCII cannot carry, so matching the Base64 of all four bytes
        ' shows the data arrives unchanged.
        Dim b() As Byte = {0, 1, 2, 250}
        Using oServer As New Net.HttpListener
            oServer.Prefixes.Add("http://127.0.0.1:18084/")
            oServer.Start()
            Dim oServe As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                                               Dim c As Net.HttpListenerContext = oServer.GetContext()
                                                                               ' A chunked reply carries no Content-Length, so the
                                                                               ' reader must read until the stream ends.
                                                                               c.Response.SendChunked = True
                                                                               c.Response.OutputStream.Write(b, 0, b.Length)
                                                                               c.Response.Close()
                                                                           End Sub)
            Assert.Equal(Convert.ToBase64String(b), modWebRequest.getWebRequest("http://127.0.0.1:18084/setup.bin", True))
            ' Waiting on the task makes an exception in the server thread fail the test.
            oServe.Wait()
        End Using
    End Sub
End Class
