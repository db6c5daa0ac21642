<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmRptMemo" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>報表附註說明維護</title>
    <script type="text/javascript">
        // BtnSearch runs this before it posts back; the code searches the rows for the text in TBFindSql.
        function fnCallSearchDialog() {
            var s = window.prompt('請輸入搜尋條件（報表代碼或附註文字，空白為全部）：', '');
            if (s === null) return;
            document.getElementById('TBFindSql').value = s;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <h3>報表附註說明維護</h3>
        <table>
            <tr>
                <td>報表名稱</td>
                <td>
                    <asp:DropDownList ID="DDLRptName" runat="server">
                        <asp:ListItem Value="06">委託辦理計畫（事項）經費報告表</asp:ListItem>
                        <asp:ListItem Value="07">補、捐（獎）助其他政府機關或團體私人經費報告表</asp:ListItem>
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>附註說明</td>
                <td><asp:TextBox ID="TBRptMemo" runat="server" TextMode="MultiLine" Rows="5" Columns="60" /></td>
            </tr>
        </table>
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
        <asp:Button ID="BtnSearch" runat="server" Text="搜尋" />
        <asp:Button ID="BtnPrint" runat="server" Text="列印" />
        <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找編號" Width="80px" onfocus="this.select();" />
        <input type="hidden" id="TBFindSql" runat="server" />
        <input type="hidden" id="TBOrderTxt" runat="server" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10"
            AllowSorting="True" CellPadding="3" BorderWidth="1px">
            <HeaderStyle BackColor="#DDDDDD" />
            <SelectedItemStyle BackColor="#FFFFCC" />
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:ButtonColumn CommandName="Select" Text="選取" />
                <asp:BoundColumn DataField="RptYear" HeaderText="年度" SortExpression="RptYear" />
                <asp:BoundColumn DataField="RptCode" HeaderText="代碼" SortExpression="RptCode" />
                <asp:BoundColumn DataField="RptName" HeaderText="報表名稱" SortExpression="RptName" />
                <asp:BoundColumn DataField="RptMemo" HeaderText="附註說明" SortExpression="RptMemo" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
