Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the parts as a user does: the stand-in programs under Mono (the Excel stand-in, Regasm,
''' the proxy) and the installer's own window, on this machine's registry and settings folder.
''' </summary>
Friend Module Harness
    Friend ReadOnly Out As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ".."))
    Friend ReadOnly SetFold As String = xCELLencrypt.modSettings.g_SetFold.Replace("\", "/")
    Friend ReadOnly AppFold As String = xeSetup.modInstaller.g_sCommonAppFldr & "/PRIBEVIO"
    Friend ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "security-tests")

    ''' <summary>Starts a program of out/ with Mono, the environment that the README's start commands set.</summary>
    Friend Function Start(ByVal sProgram As String, ByVal sArgs As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(Out, sProgram) & """ " & sArgs)
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("windir") = Path.Combine(Out, "windir")
        info.EnvironmentVariables("temp") = Path.GetTempPath()
        Return Process.Start(info)
    End Function

    ''' <summary>Runs the Excel stand-in on a script of commands and returns all it printed.</summary>
    Friend Function Excel(ByVal ParamArray sCommands() As String) As String
        Using p As Process = Start("EXCEL/EXCEL.exe", "")
            p.StandardInput.Write(String.Join(vbLf, sCommands) & vbLf & "quit" & vbLf)
            p.StandardInput.Close()
            Dim sOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sOut
        End Using
    End Function

    ''' <summary>
    ''' A new machine with Excel on it (the stand-in's /regserver), and nothing of xCELLencrypt: no
    ''' prior install, no settings, nothing in temp or on the desktop.
    ''' </summary>
    Friend Sub NewMachine()
        Start("EXCEL/EXCEL.exe", "/regserver").WaitForExit()
        For Each sFolder As String In {SetFold, AppFold, Work}
            If Directory.Exists(sFolder) Then
                For Each sFile As String In Directory.GetFiles(sFolder)
                    File.SetAttributes(sFile, FileAttributes.Normal)
                Next
                Directory.Delete(sFolder, True)
            End If
        Next
        File.Delete(Path.Combine(Path.GetTempPath(), "xCELLencrypt.xml"))
        File.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "uninstall.dat"))
        Directory.CreateDirectory(Work)
        Environment.CurrentDirectory = Work
        Environment.SetEnvironmentVariable("windir", Path.Combine(Out, "windir"))
        Environment.SetEnvironmentVariable("temp", Path.GetTempPath())
    End Sub

    ''' <summary>Presses a button of the installer's window; returns the texts of the message boxes it showed.</summary>
    Friend Function Setup(ByVal sButton As String, Optional ByVal oProxyAuth As Action(Of Form) = Nothing) As List(Of String)
        Using f As New xeSetup.frmStart, oDialogs As New Dialogs(oProxyAuth)
            f.Show()
            CType(f.Controls(sButton), Button).PerformClick()
            ' Mono writes registry changes to disk 3 seconds late: now, for the Excel stand-in to read.
            For Each sKey As String In {"SOFTWARE\Microsoft\Office\Excel\Addins\xCELLencrypt.Connect", "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\xCELLencrypt"}
                Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sKey)
                    If oKey IsNot Nothing Then oKey.Flush()
                End Using
            Next
            Return oDialogs.Texts
        End Using
    End Function

    ''' <summary>A new machine with xCELLencrypt installed by its setup.</summary>
    Friend Sub Installed()
        NewMachine()
        Dim sOutcome As String = Setup("btnInstall").Last
        Assert.Contains("SETPERM FAILURE", sOutcome)
    End Sub

    ''' <summary>The settings file as the add-in reads it.</summary>
    Friend Function Settings() As Dictionary(Of String, String)
        Return xCELLencrypt.modSettings.ReadSettingsFromFile(SetFold & "/user.dat")
    End Function
End Module

''' <summary>
''' Answers the dialogs shown in this process: a WinForms timer on this thread (it ticks inside their
''' modal loops) keeps each message box's text and closes it, and hands any other dialog to a handler.
''' </summary>
Friend Class Dialogs
    Implements IDisposable
    Friend ReadOnly Texts As New List(Of String)
    Private ReadOnly oHandler As Action(Of Form)
    Private WithEvents oTimer As New Timer With {.Interval = 100, .Enabled = True}

    Friend Sub New(ByVal handler As Action(Of Form))
        oHandler = handler
    End Sub

    Private Sub oTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles oTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList
            If f.GetType.Name = "MessageBoxForm" Then
                Texts.Add(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                f.Close()
            ElseIf oHandler IsNot Nothing Then
                oHandler(f)
            Else
                Texts.Add(f.Text)
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oTimer.Dispose()
    End Sub
End Class

Friend Module Shown
    ''' <summary>The values that `show` printed for a cell, in order.</summary>
    Friend Function Cell(ByVal sOut As String, ByVal sCell As String) As List(Of String)
        Return sOut.Split(vbLf).Where(Function(s) s.StartsWith(sCell & "=")).Select(Function(s) s.Substring(sCell.Length + 1)).ToList
    End Function
End Module
