<%@ Page Language="C#" AutoEventWireup="false" Inherits="SignIn.Login" %>
<!DOCTYPE html>
<html>
<head runat="server"><meta charset="utf-8" /><title>登入 (stand-in)</title></head>
<body>
    <!-- Stand-in for the program's sign-in page. -->
    <form id="form1" runat="server">
        <div>使用者: <asp:TextBox ID="TBUser" runat="server" Text="user" /></div>
        <div>年度: <asp:TextBox ID="TBYear" runat="server" /></div>
        <div>單位: <asp:TextBox ID="TBUnit" runat="server" /></div>
        <div>選單: <asp:TextBox ID="TBMenu" runat="server" Text="4101" /></div>
        <div><asp:Button ID="BtnLogin" runat="server" Text="登入" /></div>
    </form>
</body>
</html>
