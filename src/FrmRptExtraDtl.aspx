<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmRptExtraDtl" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>報表補充資料</title>
</head>
<body>
    <form id="form1" runat="server">
        <table id="TabRpt6" runat="server" border="1" cellspacing="0" cellpadding="3">
            <tr><th colspan="2">報表六：委託辦理計畫（事項）經費報告表</th></tr>
            <tr><td>委託事項（摘要）</td><td><asp:TextBox ID="TB151" runat="server" Columns="60" /></td></tr>
            <tr><td>決標金額</td><td><asp:TextBox ID="TBV2Money" runat="server" /></td></tr>
            <tr><td>契約簽訂日期</td><td><asp:TextBox ID="TBContractDate" runat="server" /></td></tr>
            <tr><td>契約期間</td><td><asp:TextBox ID="TBContractBDate" runat="server" /> ～ <asp:TextBox ID="TB154" runat="server" /></td></tr>
            <tr><td>受託單位是否為政府機關</td><td>
                <asp:CheckBox ID="CB101" runat="server" />是<asp:TextBox ID="TB101" runat="server" style="display:none" />
                <asp:CheckBox ID="CB102" runat="server" />否<asp:TextBox ID="TB102" runat="server" style="display:none" /></td></tr>
            <tr><td>委託依據</td><td>
                <asp:CheckBox ID="CB103" runat="server" />法律<asp:TextBox ID="TB103" runat="server" style="display:none" />
                <asp:CheckBox ID="CB104" runat="server" />法規命令<asp:TextBox ID="TB104" runat="server" style="display:none" />
                <asp:CheckBox ID="CB105" runat="server" />其他<asp:TextBox ID="TB105" runat="server" style="display:none" /></td></tr>
            <tr><td>是否提出成果報告</td><td>
                <asp:CheckBox ID="CB106" runat="server" />是<asp:TextBox ID="TB106" runat="server" style="display:none" />
                <asp:CheckBox ID="CB107" runat="server" />否<asp:TextBox ID="TB107" runat="server" style="display:none" /></td></tr>
            <tr><td>是否經評審</td><td>
                <asp:CheckBox ID="CB108" runat="server" />是<asp:TextBox ID="TB108" runat="server" style="display:none" />
                <asp:CheckBox ID="CB109" runat="server" />否<asp:TextBox ID="TB109" runat="server" style="display:none" /></td></tr>
            <tr><td>採購方式</td><td>
                <asp:CheckBox ID="CB110" runat="server" />限制性招標<asp:TextBox ID="TB110" runat="server" style="display:none" />
                <asp:CheckBox ID="CB111" runat="server" />公開招標<asp:TextBox ID="TB111" runat="server" style="display:none" />
                <asp:CheckBox ID="CB112" runat="server" />其他<asp:TextBox ID="TB112" runat="server" style="display:none" />
                <asp:TextBox ID="TB152" runat="server" /></td></tr>
            <tr><td>是否辦理查核</td><td>
                <asp:CheckBox ID="CB113" runat="server" />是<asp:TextBox ID="TB113" runat="server" style="display:none" />
                <asp:CheckBox ID="CB114" runat="server" />否<asp:TextBox ID="TB114" runat="server" style="display:none" /></td></tr>
            <tr><td>備註</td><td><asp:TextBox ID="TB153" runat="server" Columns="60" /></td></tr>
            <tr><td colspan="2">
                <asp:Button ID="BtnSaveRpt6" runat="server" Text="存檔" />
                <asp:CheckBox ID="CBRpt6" runat="server" Text="整筆套用（同收支編號的全部明細）" />
                <asp:Button ID="BtnSaveRpt8" runat="server" Text="刪除整筆套用資料" />
                <asp:Label ID="LBRpt6" runat="server" ForeColor="Red" Text="※目前顯示的是預設值，尚未存檔。" /></td></tr>
        </table>
        <table id="TabRpt7" runat="server" border="1" cellspacing="0" cellpadding="3">
            <tr><th colspan="2">報表七：補、捐（獎）助其他政府機關或團體私人經費報告表</th></tr>
            <tr><td>補（捐）助事項（摘要）</td><td><asp:TextBox ID="TB251" runat="server" Columns="60" /></td></tr>
            <tr><td>是否訂有補（捐）助規定</td><td>
                <asp:CheckBox ID="CB201" runat="server" />是<asp:TextBox ID="TB201" runat="server" style="display:none" />
                <asp:CheckBox ID="CB202" runat="server" />否<asp:TextBox ID="TB202" runat="server" style="display:none" /></td></tr>
            <tr><td>是否執行完成</td><td>
                <asp:CheckBox ID="CB203" runat="server" />是<asp:TextBox ID="TB203" runat="server" style="display:none" />
                <asp:CheckBox ID="CB204" runat="server" />否<asp:TextBox ID="TB204" runat="server" style="display:none" /></td></tr>
            <tr><td>賸餘款是否繳回</td><td>
                <asp:CheckBox ID="CB205" runat="server" />是<asp:TextBox ID="TB205" runat="server" style="display:none" />
                <asp:CheckBox ID="CB206" runat="server" />否<asp:TextBox ID="TB206" runat="server" style="display:none" />
                <asp:CheckBox ID="CB2060" runat="server" />不適用</td></tr>
            <tr><td>未完成原因</td><td><asp:TextBox ID="TB252" runat="server" Columns="60" /></td></tr>
            <tr><td>是否辦理查核</td><td>
                <asp:CheckBox ID="CB207" runat="server" />是<asp:TextBox ID="TB207" runat="server" style="display:none" />
                <asp:CheckBox ID="CB208" runat="server" />否<asp:TextBox ID="TB208" runat="server" style="display:none" />
                <asp:CheckBox ID="CB2070" runat="server" />不適用</td></tr>
            <tr><td>備註</td><td><asp:TextBox ID="TB253" runat="server" Columns="60" /></td></tr>
            <tr><td id="td1" runat="server">補（捐）助性質</td><td id="td2" runat="server">
                <asp:CheckBox ID="CB209" runat="server" />屬捐助</td></tr>
            <tr><td colspan="2">
                <asp:Button ID="BtnSaveRpt7" runat="server" Text="存檔" />
                <asp:CheckBox ID="CBRpt7" runat="server" Text="整筆套用（同收支編號的全部明細）" />
                <asp:Button ID="BtnSaveRpt9" runat="server" Text="刪除整筆套用資料" />
                <asp:Label ID="LBRpt7" runat="server" ForeColor="Red" Text="※目前顯示的是預設值，尚未存檔。" /></td></tr>
        </table>
        <script type="text/javascript">
            // 存檔讀的是 TBxxx（"V" 或空白），不是勾選框；同一組選項互斥。2060、2070 為「不適用」。
            var groups = [['101', '102'], ['103', '104', '105'], ['106', '107'], ['108', '109'], ['110', '111', '112'], ['113', '114'],
                          ['201', '202'], ['203', '204'], ['205', '206', '2060'], ['207', '208', '2070']];
            function el(id) { return document.getElementById(id); }
            function mark(n, on) {
                var cb = el('CB' + n), tb = el('TB' + n);
                if (cb) cb.checked = on;
                if (tb) tb.value = on ? 'V' : '';
                if (n == '112' && !on && el('TB152')) el('TB152').value = '';
            }
            function hook(g, n) {
                var cb = el('CB' + n);
                if (cb) cb.onclick = function () {
                    var on = cb.checked;
                    for (var i = 0; i < g.length; i++) if (on || g[i] == n) mark(g[i], on && g[i] == n);
                };
            }
            for (var i = 0; i < groups.length; i++) for (var j = 0; j < groups[i].length; j++) hook(groups[i], groups[i][j]);
            if (el('TB152')) el('TB152').onchange = function () {
                if (this.value != '') { mark('110', false); mark('111', false); mark('112', true); }
            };
        </script>
    </form>
</body>
</html>
