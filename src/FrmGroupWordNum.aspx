<%@ Page Language="C#" AutoEventWireup="false" Inherits="UI.SyneFen.Web.FrmGroupWordNum" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>併號</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
