Imports System.IO

''' <summary>
''' The settings dialog: encrypt with a password (EncWithKey "0"), with a key file ("1"), or with
''' a key file protected to this computer ("2", a key file that carries this computer's MachineID,
''' which connect checks before it uses the key). OK saves to user.dat; Cancel changes nothing.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim sMode As String = Nothing
        g_Settings.TryGetValue("EncWithKey", sMode)
        rdoKeyFile.Checked = (sMode = "1")
        rdoKeyFileProtected.Checked = (sMode = "2")
        rdoPassword.Checked = Not (rdoKeyFile.Checked Or rdoKeyFileProtected.Checked)
        If g_Settings.ContainsKey("EncKeyFile") Then txtKeyFile.Text = g_Settings("EncKeyFile")
        rdoPassword_CheckedChanged(sender, e)
    End Sub

    Private Sub rdoPassword_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rdoPassword.CheckedChanged
        txtKeyFile.Enabled = Not rdoPassword.Checked
        btnBrowse.Enabled = Not rdoPassword.Checked
        btnCreate.Enabled = Not rdoPassword.Checked
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowse.Click
        Using oDialog As New OpenFileDialog
            oDialog.Title = "Choose a key file"
            If oDialog.ShowDialog(Me) = DialogResult.OK Then txtKeyFile.Text = oDialog.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Makes a new random key at the path in the box (asked for when the box is empty). A key file
    ''' protected to this computer carries the MachineID in front of the key.
    ''' </summary>
    Private Sub btnCreate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreate.Click
        If txtKeyFile.Text.Trim = String.Empty Then
            Using oDialog As New SaveFileDialog
                oDialog.Title = "Create a key file"
                If oDialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                txtKeyFile.Text = oDialog.FileName
            End Using
        ElseIf File.Exists(txtKeyFile.Text) Then
            If MsgBox("The key file " & txtKeyFile.Text & " exists. Data encrypted with it can't be decrypted once it is replaced." & vbNewLine & "Replace it?", MsgBoxStyle.YesNo, "xCELLencrypt") <> MsgBoxResult.Yes Then Exit Sub
        End If
        Try
            clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
            clsSymmetricEncr.GenerateKey(txtKeyFile.Text, If(rdoKeyFileProtected.Checked, g_Settings("MachineID"), Nothing))
        Catch ex As Exception
            MsgBox("Unable to create the key file: " & ex.Message, MsgBoxStyle.OkOnly, "xCELLencrypt")
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        If Not rdoPassword.Checked And txtKeyFile.Text.Trim = String.Empty Then
            MsgBox("Please choose or create a key file.", MsgBoxStyle.OkOnly, "xCELLencrypt")
            Exit Sub
        End If
        Try
            g_Settings("EncWithKey") = If(rdoKeyFileProtected.Checked, "2", If(rdoKeyFile.Checked, "1", "0"))
            g_Settings("EncKeyFile") = txtKeyFile.Text.Trim
            saveSettingsFile(g_SetFold & "\user.dat")
        Catch ex As Exception
            MsgBox("Unable to save your xCELLencrypt settings. " & ex.Message, MsgBoxStyle.Critical, "xCELLencrypt")
        End Try
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
