' Stand-in for the wider system's sign-in: no password. It keeps the user name in the session
' (SessionManager.Login_UserName), sets the forms cookie and returns to the page asked for.
Imports System.Web.Security
Imports System.Web.UI.WebControls

Public Class FrmLogin
    Inherits System.Web.UI.Page

    Protected WithEvents txtUserName As TextBox
    Protected WithEvents btnLogin As Button

    Protected Sub btnLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnLogin.Click
        MySessionTools.SessionManager.Login_UserName = txtUserName.Text
        FormsAuthentication.RedirectFromLoginPage(txtUserName.Text, False)
    End Sub
End Class
