<%@ Application Language="VB" CodeBehind="Global.asax.vb" Inherits="SolviRex.Global_asax" %>
