<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.WebForm1" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>報表六、七明細查詢及併號</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr><td>日期</td><td>
                <asp:TextBox ID="TBBDate" runat="server" Columns="10" /><ComponentArt:Calendar id="UCBDate" runat="server" />
                <asp:Label ID="Label2" runat="server" Text="～" />
                <asp:TextBox ID="TBEDate" runat="server" Columns="10" /><ComponentArt:Calendar id="UCEDate" runat="server" /></td></tr>
            <tr><td>預算單位</td><td><asp:DropDownList ID="DDLBgtDepName" runat="server" /></td></tr>
            <tr><td>業務單位</td><td><asp:DropDownList ID="DDLWorkDepName" runat="server" /></td></tr>
            <tr><td>計畫</td><td><asp:DropDownList ID="DDLPlanName" runat="server" /></td></tr>
            <tr><td>用途別</td><td><asp:DropDownList ID="DDLOul" runat="server" /></td></tr>
            <tr><td>金額</td><td><asp:TextBox ID="TBMoney" runat="server" /></td></tr>
            <tr><td>受款人</td><td><asp:TextBox ID="TBPayName" runat="server" /></td></tr>
            <tr><td>收支編號／併號</td><td><asp:TextBox ID="TBAcmWordNum" runat="server" /></td></tr>
            <tr><td>報表</td><td>
                <asp:DropDownList ID="DDLRptName" runat="server">
                    <asp:ListItem Value="6">報表六：委託辦理計畫（事項）經費報告表</asp:ListItem>
                    <asp:ListItem Value="7">報表七：補、捐（獎）助其他政府機關或團體私人經費報告表</asp:ListItem>
                </asp:DropDownList></td></tr>
            <tr><td>填報狀態</td><td>
                <asp:DropDownList ID="DDLStatus" runat="server">
                    <asp:ListItem Value="">全部</asp:ListItem>
                    <asp:ListItem Value="1">未完成</asp:ListItem>
                    <asp:ListItem Value="0">已完成</asp:ListItem>
                </asp:DropDownList></td></tr>
            <tr><td>受款人資料</td><td>
                <asp:DropDownList ID="DDLPayNameFlag" runat="server">
                    <asp:ListItem Value="">全部</asp:ListItem>
                    <asp:ListItem Value="0">未填受款人</asp:ListItem>
                    <asp:ListItem Value="1">已填受款人</asp:ListItem>
                </asp:DropDownList></td></tr>
            <tr><td>摘要</td><td><asp:TextBox ID="TBAcmMemo" runat="server" /></td></tr>
        </table>
        <asp:Button ID="BtnPrint" runat="server" Text="查詢" />
        <asp:CheckBox ID="CBShowType" runat="server" Text="依付款資料查詢" />
        <asp:Button ID="BtnSave" runat="server" Text="儲存併號" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="20">
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:TemplateColumn HeaderText="補充資料">
                    <ItemTemplate>
                        <asp:HyperLink runat="server" Text="填報" Target="_blank" NavigateUrl='<%# "FrmRptExtraDtl.aspx?workstatus=edit&acmyear=" + Eval("acmYear") + "&acmno=" + Eval("acmNo") + "&acvno=" + Eval("acvNo") + "&acmnoprv=" + Eval("acmNoPrv") + "&acmno1=" + Eval("acmNo1") + "&acvno1=" + Eval("acvNo1") + "&acmno2=" + Eval("acmNo2") + "&acvno2=" + Eval("acvNo2") + "&acppayyear=" + Eval("acpPayYear") + "&acppayno=" + Eval("acpPayNo") + "&acvsubno=" + Eval("acvSubNo") + "&acppayno1=" + Eval("acpPayNo1") + "&acvsubno1=" + Eval("acvSubNo1") + "&oulcode=" + Server.UrlEncode(Eval("oulOutlayCode", "{0}")) + "&acmmemo=" + Server.UrlEncode(Eval("acmMemo", "{0}")) %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn HeaderText="原始單據">
                    <ItemTemplate>
                        <asp:HyperLink runat="server" Text="開啟" Target="_blank" NavigateUrl='<%# GetUrlTxt(Eval("acmWordNum", "{0}"), Eval("acmKidNum", "{0}"), int.Parse("0" + Eval("acmYear")), int.Parse("0" + Eval("acmNo")), int.Parse("0" + Eval("acmNo1")), int.Parse("0" + Eval("acmNo2")), int.Parse("0" + Eval("acpPayYear")), int.Parse("0" + Eval("acpPayNo")), int.Parse("0" + Eval("acpPayNo1"))) %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="DefFlag" HeaderText="未完成（1＝是）" />
                <asp:BoundColumn DataField="PlanName" HeaderText="計畫" />
                <asp:BoundColumn DataField="OulName" HeaderText="用途別" />
                <asp:TemplateColumn HeaderText="受款人">
                    <ItemTemplate>
                        <asp:HyperLink runat="server" Target="_blank" Text='<%# Eval("acmPayName", "{0}").Trim() == "" ? "修改" : Eval("acmPayName", "{0}") %>' NavigateUrl='<%# "FrmEditPayName.aspx?acmyear=" + Eval("acmYear") + "&acmno=" + Eval("acmNo") + "&acmnoprv=" + int.Parse("0" + Eval("acmNoPrv")) + "&acmno1=" + Eval("acmNo1") + "&acmno2=" + Eval("acmNo2") + "&acppayyear=" + Eval("acpPayYear") + "&acppayno=" + Eval("acpPayNo") + "&acppayno1=" + Eval("acpPayNo1") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acmWordNum" HeaderText="收支編號" />
                <asp:TemplateColumn HeaderText="併號">
                    <ItemTemplate>
                        <asp:TextBox ID="TBdgGroupWordNum" runat="server" Columns="10" MaxLength="10" Text='<%# Eval("grpWordNum", "{0}") %>' ToolTip='<%# Eval("grpWordNum", "{0}") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="acvExchNo" HeaderText="傳票號碼" />
                <asp:BoundColumn DataField="acvMoney" HeaderText="金額" DataFormatString="{0:#,0}" ItemStyle-HorizontalAlign="Right" />
                <asp:BoundColumn DataField="acmMemo" HeaderText="摘要" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
