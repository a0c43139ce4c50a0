<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="wf" Namespace="dorrador.FrontendSystem.AspControls" Assembly="dorrador.FrontendSystem.AspSystem" %>
<html>
<head><wf:wfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<%= dorrador.FrontendSystem.AspSystem.InfoViewMethods.gsWriteInfoView(oClientInfo, Request.QueryString["Name"], Request.QueryString["AddParams"], false, false) %>
</body>
</html>
