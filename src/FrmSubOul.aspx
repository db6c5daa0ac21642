<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmSubOul" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>獎補助類別與用途別設定</title>
    <script type="text/javascript">
        // BtnSearch runs this before it posts back; the code searches the rows for the text in TBFindSql.
        function fnCallSearchDialog() {
            var s = window.prompt('請輸入搜尋條件（類別代碼或類別名稱，空白為全部）：', '');
            if (s === null) return;
            document.getElementById('TBFindSql').value = s;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <h3>獎補助類別與用途別設定</h3>
        <table>
            <tr>
                <td>年度</td>
                <td><asp:TextBox ID="TBcodCodeVer" runat="server" Width="50px" /></td>
                <td>類別代碼</td>
                <td><asp:TextBox ID="TBSubCatCode" runat="server" Width="80px" /></td>
            </tr>
            <tr>
                <td>類別名稱</td>
                <td><asp:TextBox ID="TBSubCatName" runat="server" Width="250px" /></td>
                <td>層級</td>
                <td><asp:TextBox ID="TBSubCatLevel" runat="server" Width="30px" /></td>
            </tr>
        </table>
        <table>
            <tr>
                <td>未選定用途別<br />
                    <asp:ListBox ID="LBUnSelect" runat="server" SelectionMode="Multiple" Rows="12" Width="300px" />
                </td>
                <td>
                    <asp:Button ID="BtnSelectAll" runat="server" Text="全部加入 ⇒" /><br />
                    <asp:Button ID="BtnSelect" runat="server" Text="加入 →" /><br />
                    <asp:Button ID="BtnRemove" runat="server" Text="← 移除" /><br />
                    <asp:Button ID="BtnRemoveall" runat="server" Text="⇐ 全部移除" />
                </td>
                <td>已選定用途別<br />
                    <asp:ListBox ID="LBSelect" runat="server" SelectionMode="Multiple" Rows="12" Width="300px" />
                </td>
            </tr>
        </table>
        <asp:Button ID="BtnAdd" runat="server" Text="新增" />
        <asp:Button ID="BtnEdit" runat="server" Text="修改" />
        <asp:Button ID="BtnDelete" runat="server" Text="刪除" />
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnCancel" runat="server" Text="取消" />
        <asp:Button ID="BtnSearch" runat="server" Text="搜尋" />
        <asp:Button ID="BtnPrint" runat="server" Text="列印" />
        <asp:Button ID="BtnImport" runat="server" Text="匯入上年度資料" />
        <asp:TextBox ID="TBSearchSql" runat="server" AutoPostBack="True" Text="尋找類別代碼" Width="100px" onfocus="this.select();" />
        <input type="hidden" id="TBFindSql" runat="server" />
        <input type="hidden" id="TBOrderTxt" runat="server" />
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10"
            AllowSorting="True" CellPadding="3" BorderWidth="1px">
            <HeaderStyle BackColor="#DDDDDD" />
            <SelectedItemStyle BackColor="#FFFFCC" />
            <PagerStyle Mode="NumericPages" />
            <Columns>
                <asp:ButtonColumn CommandName="Select" Text="選取" />
                <asp:BoundColumn DataField="codCodeVer" HeaderText="年度" SortExpression="codCodeVer" />
                <asp:BoundColumn DataField="SubCatCode" HeaderText="類別代碼" SortExpression="SubCatCode" />
                <asp:BoundColumn DataField="SubCatName" HeaderText="類別名稱" SortExpression="SubCatName" />
                <asp:BoundColumn DataField="SubCatLevel" HeaderText="層級" SortExpression="SubCatLevel" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
