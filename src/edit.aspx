<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="edit.aspx.vb" Inherits="SolviRex.edit" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>SolviRex</title>
</head>
<body>
    <form id="form1" runat="server">
        <fastreport:WebReport ID="WebReport1" runat="server" />
    </form>
</body>
</html>
