<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmPrint1" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>委辦及補捐助經費報告表</title>
</head>
<body>
    <form id="form1" runat="server">
        <h3>委辦及補捐助經費報告表列印</h3>
        <table>
            <tr>
                <td>日期</td>
                <td>
                    <asp:TextBox ID="TBBDate" runat="server" MaxLength="9" Width="90px" ReadOnly="true" />
                    <ComponentArt:Calendar id="UCBDate" runat="server" />
                    至
                    <asp:TextBox ID="TBEDate" runat="server" MaxLength="9" Width="90px" />
                    <ComponentArt:Calendar id="UCEDate" runat="server" />
                    <asp:Label ID="Label2" runat="server" Text="（民國年，例：113/06/30；起日固定為年度1月1日）" />
                </td>
            </tr>
            <tr>
                <td>業管計畫主管</td>
                <td><asp:DropDownList ID="DDLBgtDepName" runat="server" /></td>
            </tr>
            <tr>
                <td>動支編號</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" Width="150px" /></td>
            </tr>
            <tr>
                <td>業管單位</td>
                <td><asp:DropDownList ID="DDLWorkDepName" runat="server" /></td>
            </tr>
            <tr style="<%= strShowFlag[0] %>">
                <td>款別</td>
                <td>
                    <asp:DropDownList ID="DDLMoneyKind" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="0" Text="實支" />
                        <asp:ListItem Value="1" Text="暫付" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>工作計畫</td>
                <td><asp:DropDownList ID="DDLPlanName" runat="server" /></td>
            </tr>
            <tr>
                <td>支出用途別</td>
                <td><asp:DropDownList ID="DDLOul" runat="server" /></td>
            </tr>
            <tr>
                <td>受款人</td>
                <td><asp:TextBox ID="TBPayName" runat="server" Width="200px" /></td>
            </tr>
            <tr>
                <td>報表名稱</td>
                <td>
                    <asp:DropDownList ID="DDLRptName" runat="server">
                        <asp:ListItem Value="Report06.xls" Text="委託辦理計畫（事項）經費報告表" />
                        <asp:ListItem Value="Report07.xls" Text="補、捐（獎）助其他政府機關或團體私人經費報告表" />
                    </asp:DropDownList>
                </td>
            </tr>
        </table>
        <asp:Button ID="BtnRptCover" runat="server" Text="列印封面" />
        <asp:Button ID="BtnPrint" runat="server" Text="列印" />
        <asp:DataGrid ID="DataGrid1" runat="server" Visible="false" />
        <asp:DataGrid ID="DataGrid2" runat="server" Visible="false" />
    </form>
</body>
</html>
