Imports System.Web

Namespace Global.MySessionTools
    Public Class SessionManager
        ''' <summary>
        ''' The signed-in user's name, kept in the session; Nothing when the session has none.
        ''' </summary>
        Public Shared Property Login_UserName As String
            Get
                Return HttpContext.Current.Session("Login_UserName")
            End Get
            Set(ByVal value As String)
                HttpContext.Current.Session("Login_UserName") = value
            End Set
        End Property
    End Class
End Namespace
