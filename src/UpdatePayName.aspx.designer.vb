Option Strict On
Option Explicit On

Partial Public Class FrmUpdatePayName

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Table1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents Table1 As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''lbUnitTitle 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents lbUnitTitle As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''CBNoPostCode 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBNoPostCode As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBDeleteTempTable 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBDeleteTempTable As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''fuFile 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents fuFile As Global.System.Web.UI.WebControls.FileUpload

    '''<summary>
    '''btnUpload 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnUpload As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lbFilePath 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents lbFilePath As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''ddl_WorkSheet 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將宣告從 Designer 檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents ddl_WorkSheet As Global.System.Web.UI.WebControls.DropDownList
End Class
