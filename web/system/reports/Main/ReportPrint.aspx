<%@ Page Language="C#" AutoEventWireup="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="wf" Namespace="dorrador.FrontendSystem.AspControls" Assembly="dorrador.FrontendSystem.AspSystem" %>
<script runat="server">
// A SmartReport by its ID (query SmartReportID), printed by 071's engine: as HTML, or with
// Output=PDF as the PDF it makes (066), or with Output=Excel as its Excel table.
string msReport = "";
bool mbWritten;

protected override void OnInit(EventArgs e)
{
    base.OnInit(e);
    PageLoad += mPrint;
}

void mPrint()
{
    var oReport = new dorrador.FrontendSystem.AspReports.SmartReport();
    if (!oReport.bInitReport(oClientInfo, dorrador.Sys.Tools.DataTypeFunctions.glCInt(Request.QueryString["SmartReportID"]), false))
    {
        msReport = "ERROR;" + Server.HtmlEncode(oClientInfo.oErrors.sErrText());
        return;
    }
    if (Request.QueryString["Output"] == "PDF")
    {
        Response.ContentType = "application/pdf";
        Response.BinaryWrite(oReport.goGetPDF().oPDFStream());
        mbWritten = true;
        return;
    }
    msReport = oReport.gsGetHTML();
    if (Request.QueryString["Output"] == "Excel")
    {
        Response.ContentType = "application/vnd.ms-excel";
        Response.Write(oReport.osExcel.sString);
        mbWritten = true;
    }
}

protected override void Render(HtmlTextWriter oWriter)
{
    if (!mbWritten) base.Render(oWriter);
}
</script>
<html>
<head><wf:wfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<%= msReport %>
</body>
</html>
