Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Namespace Global.MyCoreTools
    ''' <summary>
    ''' Base page: a page sets the three switches in its Init; they are acted on before its Load.
    ''' </summary>
    Public Class MyBasePage
        Inherits Page

        Public Property CheckAuthentication As Boolean
        Public Property CheckSession As Boolean
        Public Property AddMetaNoCache As Boolean

        Protected Overrides Sub OnPreLoad(ByVal e As EventArgs)
            ' Not signed in, or the session lost its user: to the sign-in page, which sends the
            ' user back here afterwards.
            If (CheckAuthentication AndAlso Not Request.IsAuthenticated) OrElse
               (CheckSession AndAlso MySessionTools.SessionManager.Login_UserName & "" = "") Then
                Response.Redirect(FormsAuthentication.LoginUrl & "?ReturnUrl=" & Server.UrlEncode(Request.RawUrl), True)
            End If
            If AddMetaNoCache Then
                For Each strMeta As String() In {New String() {"Pragma", "no-cache"}, New String() {"Cache-Control", "no-cache, no-store"}, New String() {"Expires", "0"}}
                    Dim hm As New HtmlMeta()
                    hm.HttpEquiv = strMeta(0)
                    hm.Content = strMeta(1)
                    Header.Controls.Add(hm)
                Next
            End If
            MyBase.OnPreLoad(e)
        End Sub
    End Class
End Namespace
