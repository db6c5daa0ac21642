<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmEditPayName" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>修改受款人</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>階段</td>
                <td><asp:Label ID="Label1" runat="server" /></td>
            </tr>
            <tr>
                <td>受款人</td>
                <td><asp:TextBox ID="TBPayName" runat="server" Width="300px" /></td>
            </tr>
        </table>
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Label ID="Label2" runat="server" ForeColor="Red" />
    </form>
</body>
</html>
