<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="wf" Namespace="dorrador.FrontendSystem.AspControls" Assembly="dorrador.FrontendSystem.AspSystem" %>
<%@ Import Namespace="dorrador.BusinessTasks.Reporting.wfIRptInterface" %>
<script runat="server">
// A report by its tsReportingPage name (query Report), created as 071's engine creates it
// (SmartReportTools.goGenerateReportPageObject) once its row is found, with the report dialog's
// values (Params, <DlgParams>...): its caption, header, the rows of every page and its footer as
// an HTML table; columns named RptGroup..., Hidden... and Entity... are not shown, as in 071.
string msReport()
{
    string sParams = Request["Params"] ?? "<DlgParams></DlgParams>", sInfo = "", sRepeat = "";
    string sReport = Request["Report"] ?? "";
    IRptInterface oRpt = null;
    if (dorrador.Sys.Data.DataMethods.gbDBExistsPQ(oClientInfo, "ReportingName", "tsReportingPage", "ReportingName=@RPTName", new dorrador.Sys.Data.QueryParams("RPTName", sReport), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
        oRpt = dorrador.FrontendSystem.AspReports.SmartReportTools.goGenerateReportPageObject(oClientInfo, sReport);
    if (oRpt == null) return "ERROR;" + HttpUtility.HtmlEncode(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Bericht existiert nicht"));
    sParams = sParams.Replace("<DlgParams>", "<DlgParams><REPORT>" + HttpUtility.HtmlEncode(sReport) + "</REPORT>"); // the report's name, as 071's engine hands it in
    var sb = new StringBuilder("<h1>" + HttpUtility.HtmlEncode(oRpt.gsGetRptCaption(oClientInfo, sParams)) + "</h1>\n<table id=\"Report\">\n<tr>");
    clsRptHeader oHeader = oRpt.goGetRptHeader(oClientInfo, sParams);
    if (oHeader != null) foreach (clsRptHeaderItem oItem in oHeader.gcolGetItems()) sb.Append("<th>" + HttpUtility.HtmlEncode(oItem.sDesc) + "</th>");
    sb.Append("</tr>\n");
    int lPages = oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo);
    for (int lPage = 1; lPage <= lPages; lPage++)
    {
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, lPage);
        if (rs != null) rs.MoveFirst(); // as 071's engine does: a body may come back at its end
        for (; rs != null && !rs.EOF; rs.MoveNext())
        {
            sb.Append("<tr>");
            for (int i = 0; i < rs.Fields.Count(); i++)
            {
                string sName = (rs.get_Fields(i).Name ?? "").ToLower();
                if (!sName.StartsWith("rptgroup") && !sName.StartsWith("hidden") && !sName.StartsWith("entity")) sb.Append("<td>" + HttpUtility.HtmlEncode(rs.get_Fields(i).sValue) + "</td>");
            }
            sb.Append("</tr>\n");
        }
    }
    clsRptFooter oFooter = oRpt.goGetRptFooter(oClientInfo, sParams, ref sRepeat);
    if (oFooter != null)
    {
        sb.Append("<tr>");
        foreach (clsRptFooterItem oItem in oFooter.gcolGetItems()) sb.Append("<td>" + HttpUtility.HtmlEncode(oItem.sDesc) + "</td>");
        sb.Append("</tr>\n");
    }
    return sb.Append("</table>\n<p>" + HttpUtility.HtmlEncode(sInfo) + "</p>").ToString();
}
</script>
<html>
<head><wf:wfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<%= msReport() %>
</body>
</html>
