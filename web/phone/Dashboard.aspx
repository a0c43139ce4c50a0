<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="mf" Namespace="dorrador.FrontendSystem.AspMobileControls" Assembly="dorrador.FrontendSystem.AspMobileControls" %>
<html>
<head><mf:mfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<mf:mfDashboard runat="server" />
</body>
</html>
