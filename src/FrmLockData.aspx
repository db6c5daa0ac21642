<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmLockData" %>
<%@ Register Assembly="ComponentArt.Web.UI" Namespace="ComponentArt.Web.UI" TagPrefix="ComponentArt" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>資料鎖定日期</title>
</head>
<body>
    <form id="form1" runat="server">
        <h3>資料鎖定日期設定</h3>
        <table>
            <tr>
                <td>鎖定日期</td>
                <td>
                    <asp:TextBox ID="TBLockDate" runat="server" MaxLength="9" Width="90px" />
                    <ComponentArt:Calendar id="UCBDate" runat="server" />
                    （民國年，例：113/06/30）
                </td>
            </tr>
        </table>
        <asp:Button ID="BtnSave" runat="server" Text="存檔" />
        <asp:Button ID="BtnClear" runat="server" Text="清除鎖定日期" />
    </form>
</body>
</html>
