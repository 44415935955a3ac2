<%@ Page Language="VB" MasterPageFile="~/Site.Master" AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="SolviRex._Default" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <p><telerik:RadLabel ID="lblMessage" runat="server" /></p>
    <p>Benutzer: <telerik:RadTextBox ID="txtUserID" runat="server" /></p>
    <p>Passwort: <telerik:RadTextBox ID="txtPasswort" runat="server" TextMode="Password" /></p>
    <asp:Button ID="Button1" runat="server" Text="Anmelden" />
</asp:Content>
