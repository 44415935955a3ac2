<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="savecallback.aspx.vb" Inherits="SolviRex.savecallback" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>SolviRex</title>
</head>
<body>
    <form id="form1" runat="server">
    </form>
</body>
</html>
