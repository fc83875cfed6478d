<%-- Stand-in for the wider system's sign-in page: no password; it only sets the session user and the forms cookie. --%>
<%@ Page Language="C#" AutoEventWireup="false" CodeBehind="Login.aspx.vb" Inherits="UI.QuataVex.Web.FrmLogin" %>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>登入</title></head>
<body>
    <form id="form1" runat="server">
        使用者：<asp:TextBox ID="txtUserName" runat="server" />
        <asp:Button ID="btnLogin" runat="server" Text="登入" />
    </form>
</body>
</html>
