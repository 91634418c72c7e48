<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.TelreLio.Web.FrmReport41" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>預算執行明細表</title>
</head>
<body>
    <form id="form1" runat="server">
        <div>截止日期: <asp:TextBox ID="TBEDate" runat="server" /> <ComponentArt:Calendar ID="UCEDate" runat="server" /> <asp:Label ID="Label2" runat="server" Text="(民國年/月/日)" /></div>
        <div>經費單位: <asp:DropDownList ID="DDLBgtDepName" runat="server" /></div>
        <div>文號: <asp:TextBox ID="TBAcmWordNum" runat="server" /></div>
        <div>計畫: <asp:DropDownList ID="DDLPlanName" runat="server" /></div>
        <div>用途別: <asp:DropDownList ID="DDLOul" runat="server" /></div>
        <div>廠商: <asp:TextBox ID="TBPayName" runat="server" /></div>
        <div>請示核定: <asp:DropDownList ID="DDLVisa" runat="server">
            <asp:ListItem Value="" Text="全部" />
            <asp:ListItem Value="0" Text="未核定" />
            <asp:ListItem Value="1" Text="已核定" />
        </asp:DropDownList></div>
        <div>報支核定: <asp:DropDownList ID="DDLPay" runat="server">
            <asp:ListItem Value="" Text="全部" />
            <asp:ListItem Value="0" Text="未核定" />
            <asp:ListItem Value="1" Text="已核定" />
        </asp:DropDownList></div>
        <div><asp:Button ID="BtnPrint" runat="server" Text="列印" /></div>
        <asp:GridView ID="GridView1" runat="server" />
    </form>
</body>
</html>
