<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmPrint02" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>經費執行報表列印</title>
    <script type="text/javascript">
        // Moves the selected group fields between ListBox1 (chosen, in order) and ListBox2 (available),
        // then writes the letters of ListBox1, in order, into TBGroupFiled. One field always stays chosen.
        function moveGroup(fromId, toId) {
            var f = document.getElementById(fromId), t = document.getElementById(toId);
            for (var i = 0; i < f.options.length; i++) {
                if (!f.options[i].selected) continue;
                if (fromId === 'ListBox1' && f.options.length === 1) break;
                var o = f.options[i]; o.selected = false; t.appendChild(o); i--;
            }
            var l = document.getElementById('ListBox1'), s = '';
            for (var j = 0; j < l.options.length; j++) s += l.options[j].value;
            document.getElementById('TBGroupFiled').value = s;
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <input type="hidden" id="TBGroupFiled" runat="server" value="計用" />
        <table id="myTable" runat="server">
            <tr>
                <td colspan="4"><h3>經費執行報表列印</h3></td>
            </tr>
            <tr>
                <td>日期</td>
                <td>
                    <asp:TextBox ID="TBSDate" runat="server" MaxLength="9" Width="90px" />
                    <ComponentArt:Calendar id="UCSDate" runat="server" />
                </td>
                <td>至</td>
                <td>
                    <asp:TextBox ID="TBEDate" runat="server" MaxLength="9" Width="90px" />
                    <ComponentArt:Calendar id="UCEDate" runat="server" />
                </td>
                <td><asp:Label ID="Label2" runat="server" Text="（民國年，例：113/06/30）" /></td>
                <td>
                    <table id="TABLE1" runat="server">
                        <tr>
                            <td>群組欄位（依序）<br />
                                <asp:ListBox ID="ListBox1" runat="server" SelectionMode="Multiple" Rows="7" Width="110px">
                                    <asp:ListItem Value="計" Text="工作計畫" />
                                    <asp:ListItem Value="用" Text="用途別" />
                                </asp:ListBox>
                            </td>
                            <td>
                                <input type="button" value="← 加入" onclick="moveGroup('ListBox2', 'ListBox1')" /><br />
                                <input type="button" value="移除 →" onclick="moveGroup('ListBox1', 'ListBox2')" />
                            </td>
                            <td>可選欄位<br />
                                <asp:ListBox ID="ListBox2" runat="server" SelectionMode="Multiple" Rows="7" Width="110px">
                                    <asp:ListItem Value="預" Text="預算單位" />
                                    <asp:ListItem Value="申" Text="申請單位" />
                                    <asp:ListItem Value="門" Text="會計科目" />
                                    <asp:ListItem Value="承" Text="業務" />
                                    <asp:ListItem Value="來" Text="經費來源" />
                                </asp:ListBox>
                            </td>
                        </tr>
                    </table>
                </td>
            </tr>
            <tr>
                <td>會計科目</td>
                <td colspan="3"><asp:DropDownList ID="DDLAccKind" runat="server" /></td>
            </tr>
            <tr>
                <td>業管計畫主管</td>
                <td><asp:DropDownList ID="DDLBgtDep" runat="server" /></td>
                <td>業管單位</td>
                <td><asp:DropDownList ID="DDLWorkDep" runat="server" /></td>
            </tr>
            <tr>
                <td>工作計畫</td>
                <td colspan="3"><asp:DropDownList ID="DDLPlan" runat="server" /></td>
            </tr>
            <tr>
                <td>支出用途別</td>
                <td colspan="3"><asp:DropDownList ID="DDLOul" runat="server" /></td>
            </tr>
            <tr>
                <td>經費來源</td>
                <td><asp:DropDownList ID="DDLBgtSource" runat="server" /></td>
                <td>業務</td>
                <td><asp:DropDownList ID="DDLBizName" runat="server" /></td>
            </tr>
            <tr>
                <td>承辦人</td>
                <td><asp:TextBox ID="TBUserName" runat="server" Width="120px" /></td>
                <td>受款人</td>
                <td><asp:TextBox ID="TBPayName" runat="server" Width="200px" /></td>
            </tr>
            <tr>
                <td>動支編號</td>
                <td><asp:TextBox ID="TBAcmWordNum" runat="server" Width="150px" /></td>
                <td>摘要</td>
                <td><asp:TextBox ID="TBMemo" runat="server" Width="200px" /></td>
            </tr>
            <tr>
                <td>傳票號碼</td>
                <td><asp:TextBox ID="TBAcvExchNo" runat="server" Width="120px" /></td>
                <td>傳票狀態</td>
                <td>
                    <asp:DropDownList ID="DDLAcvExchNoStatus" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="0" Text="未開傳票" />
                        <asp:ListItem Value="1" Text="已開傳票" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td>款別</td>
                <td colspan="3">
                    <asp:DropDownList ID="DDLMoneyKind" runat="server">
                        <asp:ListItem Value="" Text="全部" />
                        <asp:ListItem Value="0" Text="實付" />
                        <asp:ListItem Value="1" Text="暫付" />
                    </asp:DropDownList>
                </td>
            </tr>
            <tr>
                <td colspan="4"><asp:DataGrid ID="DataGrid1" runat="server" /></td>
            </tr>
            <tr>
                <td>報表</td>
                <td colspan="3">
                    <asp:DropDownList ID="DDLRpt" runat="server" Enabled="false">
                        <asp:ListItem Value="Report31-1" Text="電子政府付款實付及暫付數月報表(GBC)" />
                        <asp:ListItem Value="Report31-2" Text="電子政府付款實付及暫付數月報表(GBA)" />
                        <asp:ListItem Value="Report32" Text="未開傳票明細表" />
                        <asp:ListItem Value="Report33" Text="明細帳" />
                        <asp:ListItem Value="Report34" Text="簽證餘額表" />
                    </asp:DropDownList>
                    <asp:Button ID="BtnPrint" runat="server" Text="列印" />
                </td>
            </tr>
        </table>
    </form>
</body>
</html>
