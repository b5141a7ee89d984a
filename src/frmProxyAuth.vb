''' <summary>
''' Asks the user for the proxy server's credentials.
''' </summary>
Public Class frmProxyAuth

    ''' <summary>
    ''' In: the proxy server, shown to the user. Out: "user,password", or "CANCEL".
    ''' </summary>
    Friend Property PassedText As String

    Private Sub frmProxyAuth_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        lblProxy.Text = "The proxy server " & PassedText & " asks for your user name and password."
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        PassedText = txtUser.Text & "," & txtPassword.Text
    End Sub

    Private Sub frmProxyAuth_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Me.DialogResult <> DialogResult.OK Then
            PassedText = "CANCEL"
        End If
    End Sub
End Class
