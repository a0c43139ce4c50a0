<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="wf" Namespace="dorrador.FrontendSystem.AspControls" Assembly="dorrador.FrontendSystem.AspSystem" %>
<html>
<head><wf:wfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<wf:wfListView id="lstMain" runat="server" sDataPage="ListViewData.aspx" />
</body>
</html>
