<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="UpdatePayName.aspx.vb" Inherits="UI.QuataVex.Web.FrmUpdatePayName" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>受款人資料匯入</title>
</head>
<body>
    <form id="form1" runat="server">
        <table id="Table1" runat="server">
            <tr><td><asp:Label ID="lbUnitTitle" runat="server" Text="受款人資料匯入" /></td></tr>
            <tr><td>
                <asp:CheckBox ID="CBNoPostCode" runat="server" Text="不匯入無郵局代號的資料" />
                <asp:CheckBox ID="CBDeleteTempTable" runat="server" Text="匯入後刪除暫存資料表" />
            </td></tr>
            <tr><td>
                <asp:FileUpload ID="fuFile" runat="server" />
                <asp:Button ID="btnUpload" runat="server" Text="上傳匯入" />
            </td></tr>
            <tr><td>檔案：<asp:Label ID="lbFilePath" runat="server" /></td></tr>
            <tr><td>頁籤：<asp:DropDownList ID="ddl_WorkSheet" runat="server" /></td></tr>
        </table>
    </form>
</body>
</html>
