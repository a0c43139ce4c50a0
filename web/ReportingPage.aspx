<%@ Page Language="C#" AutoEventWireup="false" ValidateRequest="false" Inherits="dorrador.FrontendSystem.AspSystem.DialogPage, dorrador.FrontendSystem.AspSystem" %>
<%@ Register TagPrefix="wf" Namespace="dorrador.FrontendSystem.AspControls" Assembly="dorrador.FrontendSystem.AspSystem" %>
<%@ Import Namespace="dorrador.BusinessTasks.Reporting.wfIRptInterface" %>
<script runat="server">
// A report by its tsReportingPage name (query Report), created as 071's engine creates it
// (SmartReportTools.goGenerateReportPageObject) once its row is found, with the report dialog's
// values (Params, <DlgParams>...): its caption, header, the rows of every page and its footer as
// an HTML table; columns named RptGroup..., Hidden... and Entity... are not shown, as in 071, nor a
// header column of the hidden style (wfStyleHidden: e.g. the profit columns for a user without SalesRevenue); a
// shown column past the header's items has an empty heading (066's field list describes it so).
// As the print engine (066) reads a report, its caption, header, titles, body cells and footers written as HTML: where
// the first RptGroup column's value changes, the group's title if it has one (gsGetRptInfoString
// wfRptInfoGroupTitle, <RptGroupValue> added to the values);
// after a group's last row, its footer (goGetRptGroupFooter); the report's footers as long as the
// report names a next one (sRepeatParam); with no rows, the report's hint (wfRptInfoNoData).
string msReport()
{
    string sParams = Request["Params"] ?? "<DlgParams></DlgParams>", sInfo = "", sRepeat = "";
    string sReport = Request["Report"] ?? "";
    IRptInterface oRpt = null;
    if (dorrador.Sys.Data.DataMethods.gbDBExistsPQ(oClientInfo, "ReportingName", "tsReportingPage", "ReportingName=@RPTName", new dorrador.Sys.Data.QueryParams("RPTName", sReport), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
        oRpt = dorrador.FrontendSystem.AspReports.SmartReportTools.goGenerateReportPageObject(oClientInfo, sReport);
    if (oRpt == null) return "ERROR;" + HttpUtility.HtmlEncode(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Bericht existiert nicht"));
    sParams = sParams.Replace("<DlgParams>", "<DlgParams><REPORT>" + HttpUtility.HtmlEncode(sReport) + "</REPORT>"); // the report's name, as 071's engine hands it in
    var sb = new StringBuilder("<h1>" + msText(oRpt.gsGetRptCaption(oClientInfo, sParams)) + "</h1>\n<table id=\"Report\">\n<tr>");
    clsRptHeader oHeader = oRpt.goGetRptHeader(oClientInfo, sParams);
    int lHeads = 0, lColumns = 0;
    var abHidden = new System.Collections.Generic.List<bool>();
    if (oHeader != null) foreach (clsRptHeaderItem oItem in oHeader.gcolGetItems()) { abHidden.Add((oItem.nStyles & (int)PublicEnums.wfEnumStyles.wfStyleHidden) != 0); if (abHidden[abHidden.Count - 1]) continue; sb.Append("<th>" + msText(oItem.sDesc) + "</th>"); lHeads++; }
    int lHeadEnd = sb.Length;
    sb.Append("</tr>\n");
    int lPages = oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo);
    var lRows = new System.Collections.Generic.List<string[]>();
    string sGroupField = null;
    for (int lPage = 1; lPage <= lPages; lPage++)
    {
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, lPage);
        if (rs != null) rs.MoveFirst(); // as 071's engine does: a body may come back at its end
        for (; rs != null && !rs.EOF; rs.MoveNext())
        {
            var sbRow = new StringBuilder("<tr>");
            string sGroup = "";
            int lCells = 0, lColumn = 0;
            for (int i = 0; i < rs.Fields.Count(); i++)
            {
                string sName = (rs.get_Fields(i).Name ?? "").ToLower();
                if (sName.Contains("rptgroup") && (sGroupField ?? sName) == sName) { sGroupField = sName; sGroup = rs.get_Fields(i).sValue; }
                if (!sName.StartsWith("rptgroup") && !sName.StartsWith("hidden") && !sName.StartsWith("entity") && !(lColumn < abHidden.Count && abHidden[lColumn++])) { sbRow.Append("<td>" + msText(rs.get_Fields(i).sValue) + "</td>"); lCells++; }
            }
            lColumns = Math.Max(lColumns, lCells);
            lRows.Add(new[] { sbRow.Append("</tr>\n").ToString(), sGroup });
        }
    }
    sb.Insert(lHeadEnd, string.Concat(System.Linq.Enumerable.Repeat("<th></th>", Math.Max(0, lColumns - lHeads))));
    for (int i = 0; i < lRows.Count; i++)
    {
        string sGroup = lRows[i][1], sGroupParams = sParams.Replace("</DlgParams>", "<RptGroupValue>" + System.Security.SecurityElement.Escape(sGroup) + "</RptGroupValue></DlgParams>");
        string sTitle = sGroup != (i == 0 ? "" : lRows[i - 1][1]) ? msText(oRpt.gsGetRptInfoString(oClientInfo, sGroupParams, PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)) : "";
        if (sTitle != "") sb.Append("<tr class=\"RptGroup\"><td colspan=\"99\">" + sTitle + "</td></tr>\n");
        sb.Append(lRows[i][0]);
        if (sGroupField != null && (i == lRows.Count - 1 || lRows[i + 1][1] != sGroup))
            mAppendFooter(sb, oRpt.goGetRptGroupFooter(oClientInfo, sGroupParams, sGroup), "RptGroupFooter");
    }
    do mAppendFooter(sb, oRpt.goGetRptFooter(oClientInfo, sParams, ref sRepeat), "RptFooter");
    while (!string.IsNullOrEmpty(sRepeat));
    if (lRows.Count == 0) sInfo = (sInfo + " " + oRpt.gsGetRptInfoString(oClientInfo, sParams, PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)).Trim();
    return sb.Append("</table>\n<p>" + msText(sInfo) + "</p>").ToString();
}

void mAppendFooter(StringBuilder sb, clsRptFooter oFooter, string sClass)
{
    if (oFooter == null) return;
    sb.Append("<tr class=\"" + sClass + "\">");
    foreach (clsRptFooterItem oItem in oFooter.gcolGetItems()) sb.Append("<td>" + msText(oItem.sDesc) + "</td>");
    sb.Append("</tr>\n");
}

// A report's text as the print engine writes it, as HTML, without the marks it takes out
// ($entity<Name>$, $PageBreak$).
static string msText(string sText)
{
    return System.Text.RegularExpressions.Regex.Replace(sText ?? "", @"(?i)\$(entity\w*|PageBreak)\$", "");
}
</script>
<html>
<head><wf:wfPageHeader runat="server" /></head>
<body id="ctlBody" runat="server">
<%= msReport() %>
</body>
</html>
