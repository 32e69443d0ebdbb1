Imports System.IO

''' <summary>
''' The setup's window. Install registers the copy over the Internet (webRegister), then installs
''' (installApp); Uninstall removes a prior installation (uninstallApp). Neither runs while Excel does.
''' </summary>
Public Class frmStart
    ' Where the Uninstall key's UninstallString and DisplayIcon point.
    Private ReadOnly sAppFold As String = g_sCommonAppFldr & "\PRIBEVIO"

    Private Sub frmStart_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        checkSystem()
    End Sub

    ''' <summary>
    ''' Records what installApp and uninstallApp read and looks for a prior installation. Returns
    ''' False, telling the user to close Excel, while Excel runs.
    ''' </summary>
    Private Function checkSystem() As Boolean
        g_dicInstallChecks.Clear()
        g_dicInstallChecks.Add("OSArch", getOSarchitecture())
        g_dicInstallChecks.Add("ExcelArch", getExcelArchitecture(getExcelVersion()))
        btnUninstall.Enabled = priorAppInstall(g_SetFold)
        lblStatus.Text = If(btnUninstall.Enabled, "A prior installation of xCELLencrypt was found. Install again, or uninstall it.", "Press Install to install xCELLencrypt.")
        If isExcelRunning() Then
            lblStatus.Text = "Microsoft Excel is running. Please close Excel, then press Install or Uninstall again."
            Return False
        End If
        Return True
    End Function

    ''' <summary>Runs checkSystem; while Excel runs, tells the user so and returns False.</summary>
    Private Function excelClosed() As Boolean
        If checkSystem() Then Return True
        MsgBox(lblStatus.Text, MsgBoxStyle.Exclamation, g_sAppName)
        Return False
    End Function

    Private Sub btnInstall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInstall.Click
        If Not excelClosed() Then Exit Sub
        Dim sTransID As String = String.Empty
        If File.Exists("TID.txt") Then sTransID = File.ReadAllText("TID.txt").Trim
        Dim sRegistered As String = If(webRegister(sTransID), "Your copy of xCELLencrypt has been registered.", "xCELLencrypt could not be registered over the Internet.")
        Try
            ' The setup leaves a copy of itself where the Uninstall key points.
            Directory.CreateDirectory(sAppFold)
            Dim sSetup As String = sAppFold & "\" & Path.GetFileName(Application.ExecutablePath)
            If Not File.Exists(sSetup) Then File.Copy(Application.ExecutablePath, sSetup)
            installApp(sAppFold, g_SetFold)
            lblStatus.Text = "xCELLencrypt has been installed. It loads the next time Excel starts."
        Catch ex As Exception
            lblStatus.Text = "xCELLencrypt could not be installed: " & ex.Message
        End Try
        btnUninstall.Enabled = priorAppInstall(g_SetFold)
        MsgBox(sRegistered & vbNewLine & vbNewLine & lblStatus.Text, MsgBoxStyle.OkOnly, g_sAppName)
    End Sub

    Private Sub btnUninstall_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUninstall.Click
        If Not excelClosed() Then Exit Sub
        uninstallApp(2, sAppFold, g_SetFold)
        lblStatus.Text = If(File.Exists(sAppFold & "\" & g_sAppName & ".dll"), "xCELLencrypt could not be uninstalled.", "xCELLencrypt has been uninstalled.")
        btnUninstall.Enabled = False
        MsgBox(lblStatus.Text, MsgBoxStyle.OkOnly, g_sAppName)
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub
End Class
