<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web._Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>預算執行 - 報表模組</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>登入替身：本頁代替系統的登入，只設定各頁所讀的 Session（使用者、工作年度、月份、單位），不做身分驗證。</p>
        <table>
            <tr><td>使用者</td><td><asp:TextBox ID="TBUserName" runat="server" /></td></tr>
            <tr><td>工作年度</td><td><asp:TextBox ID="TBYear" runat="server" /></td></tr>
            <tr><td>月份</td><td><asp:TextBox ID="TBMonth" runat="server" /></td></tr>
            <tr><td>單位</td><td><asp:TextBox ID="TBUnitNo" runat="server" /></td></tr>
        </table>
        <asp:Button ID="BtnLogin" runat="server" Text="登入" />
        <asp:Label ID="LblUser" runat="server" />
        <ul><asp:PlaceHolder ID="PHMenu" runat="server" /></ul>
    </form>
</body>
</html>
