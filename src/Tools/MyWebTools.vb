Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Global.MyWebTools
    Public Class WebMsgBox
        ''' <summary>
        ''' Shows parMsg as an alert when the page returned loads; every call adds one alert.
        ''' </summary>
        Public Shared Sub Show(ByVal parMsg As String)
            Dim objPage As Page = HttpContext.Current.Handler
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgBox), Guid.NewGuid().ToString(), "alert(" & HttpUtility.JavaScriptStringEncode(parMsg, True) & ");", True)
        End Sub
    End Class

    Public Class DDLTools
        ''' <summary>
        ''' Binds parData to the list. A field left Nothing means the table's first column;
        ''' parData Nothing leaves the list empty.
        ''' </summary>
        Public Shared Sub BindData(ByVal parDDL As DropDownList, ByVal parData As DataTable, ByVal parTextField As String, ByVal parValueField As String, ByVal parKeepItems As Boolean, ByVal parInsertBlank As Boolean)
            If Not parKeepItems Then parDDL.Items.Clear()
            If parData IsNot Nothing Then
                parDDL.AppendDataBoundItems = True
                parDDL.DataTextField = If(parTextField, parData.Columns(0).ColumnName)
                parDDL.DataValueField = If(parValueField, parData.Columns(0).ColumnName)
                parDDL.DataSource = parData
                parDDL.DataBind()
            End If
            If parInsertBlank Then parDDL.Items.Insert(0, "")
        End Sub
    End Class
End Namespace
