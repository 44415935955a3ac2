<%@ Page Language="VB" AutoEventWireup="false" CodeBehind="editreport.aspx.vb" Inherits="SolviRex.editreport" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>SolviRex</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Label ID="lblerror" runat="server" />
        <fastreport:WebReport ID="WebReport1" runat="server" />
    </form>
</body>
</html>
