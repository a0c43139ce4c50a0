using static TestSession;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// Files that were left out of their projects and are back: the reports InputTimes (126) and
// SalesWeekReportRep (125) by their tsReportingPage rows, the chart field of 070 in a smart report,
// 105's handler of the purchase order's after-save event.
public class LeftOutFilesTests
{
    static IRptInterface goReport(ClientInfo oClientInfo, string sReportingName)
    {
        string sClause = "ReportingName=" + DataTools.gsStr2Sql(sReportingName);
        return (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
    }

    // 125: for Wednesday 11 March 2026 group 1 holds the visits of Monday to Saturday the week
    // before, group 2 those of the week after; a visit in the same week is in neither.
    [Fact]
    public void SalesWeekReportListsLastAndNextWeeksVisits()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "SalesWeekReportRep");
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams><txtDate>2026-03-11</txtDate></DlgParams>", 1);
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(rs["RptGroupReport"].sValue + ":" + rs["Beschreibung"].sValue);
        Assert.Equal(new[] { "1:Besuch Vorwoche", "2:Besuch geplant" }, a.ToArray());
    }

    // 126: each time entry of a support case gets its day caption from the calendar of 121.
    [Fact]
    public void InputTimesFillsTheDayOfEachTimeEntry()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "InputTimes");
        var rs = oRpt.grsGetRptBody(oClientInfo, "<DlgParams><txtSupportCaseID>9791</txtSupportCaseID></DlgParams>", 1);
        Assert.False(rs.EOF);
        Assert.Equal(dorrador.FrontendSystem.Calendar.DataFunctions.gsGetDayDesc(oClientInfo, 0, true, new System.DateTime(2026, 3, 11)), rs["WorkingDay"].sValue);
        Assert.Equal("SC-9791", rs["CaseNumber"].sValue);
    }

    // 070: report 9071's chart field (field type 70) draws its chart into the page as a picture.
    [Fact]
    public void ChartFieldDrawsItsPictureIntoTheReport()
    {
        var oClientInfo = goSession();
        var oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, 9071, false));
        Assert.Matches("id=\"9271\"[^>]*><img  src=\"data:image/bmp;base64,[A-Za-z0-9+/]{100,}", oReport.gsGetHTML(true));
    }

    // 105: after a completed purchase order is saved, one CRM contact refers to it; a second save
    // updates that contact instead of adding another.
    [Fact]
    public void PurchaseOrderSaveLogsOneCRMContact()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSalesContacts WHERE ReferenceType='PurchaseOrders' AND ReferenceID=9681");
        var oOrder = new PurchaseOrder();
        Assert.True(oOrder.gbLoad(oClientInfo, 9681));
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseOrder", "Save", "-1", oOrder));
        Assert.True(SysEvents.gbRaiseAfterEventObject(oClientInfo, "PurchaseOrder", "Save", "-1", oOrder));
        const string sClause = "ReferenceType='PurchaseOrders' AND ReferenceID=9681";
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdSalesContacts", sClause));
        Assert.Contains("R-9681", DataMethods.gsGetDBValue(oClientInfo, "ContactDesc", "tdSalesContacts", sClause));
    }
}
