''' <summary>
''' Asks for the proxy's sign-in. PassedText holds the proxy address when shown; it is left as
''' "user,password" after OK and "CANCEL" otherwise, as webRegister reads it.
''' </summary>
Public Class frmProxyAuth
    Public PassedText As String

    Private Sub frmProxyAuth_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        lblProxy.Text = "The proxy server " & PassedText & " asks you to sign in."
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        PassedText = txtUser.Text & "," & txtPassword.Text
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub frmProxyAuth_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> DialogResult.OK Then PassedText = "CANCEL"
    End Sub
End Class
