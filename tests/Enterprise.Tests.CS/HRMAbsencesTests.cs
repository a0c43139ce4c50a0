using static TestSession;
using System;
using dorrador.BusinessTasks.HRMEmployeeAbsences;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;
using XmlDocument = dorrador.Sys.Xml.XmlDocument;

// 107 HRM employee absences and 041 HR reports on the schema's employees 10701 (time model
// 10701: Monday to Thursday) and 10703 (absences of 2025).
public class HRMAbsencesTests
{
    // A vacation request for the week of 8 June 2026 counts only the time model's four working
    // days; it is made, approved by the approver, and the days leave the employee's balance.
    [Fact]
    public void LeaveRequestCountedAgainstTimeModelIsMadeAndApproved()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDeletePQ(oClientInfo, "tdEmployeeLeaveRequests", "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", 10701));
        DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeVacations", "VacationDaysTaken=0, RemainingVacationDays=30", "EmployeeVacationsID=@ID", new QueryParams("ID", 10701));

        var dtStart = new DateTime(2026, 6, 8);
        var dtEnd = new DateTime(2026, 6, 14, 17, 0, 0);
        decimal cDays = EmployeeAbsencesTools.glCalcActualAbsenceDays(oClientInfo, 10701, dtStart, dtEnd)[2026];
        Assert.Equal(4m, cDays);

        var doc = new XmlDocument();
        Assert.True(doc.loadXML("<DlgParams><txtEmployeeID>10701</txtEmployeeID><txtAbsenteeismTypeID>10701</txtAbsenteeismTypeID>" +
            "<txtAbsenceStartDate>2026-06-08</txtAbsenceStartDate><txtAbsenceEndDate>2026-06-14</txtAbsenceEndDate>" +
            "<txtAbsenceDayCount>4</txtAbsenceDayCount><txtVacationDaysTaken>4</txtVacationDaysTaken><txtRemainingVacationDays>26</txtRemainingVacationDays></DlgParams>"));
        var oRequest = new EmployeeLeaveRequest(oClientInfo);
        string sError = "";
        Assert.True(oRequest.gbInit(doc.documentElement, ref sError), sError);
        Assert.True(oRequest.gbCreateNew(ref sError), sError);
        int lID = oRequest.EmployeeLeaveRequestsID;
        Assert.Equal((int)Status.Requested, EmployeeLeaveRequest.glGetRequestStatus(oClientInfo, lID));
        Assert.Equal(10702, oRequest.ApprovalEmployeeID);

        Assert.True(EmployeeLeaveRequest.gbDecideLeaveRequest(oClientInfo, doc.documentElement, lID, (int)Status.Approved, ref sError), sError);
        Assert.Equal((int)Status.Approved, EmployeeLeaveRequest.glGetRequestStatus(oClientInfo, lID));
        Assert.Equal(4m, EmployeeAbsencesTools.gcGetApprovedVacationDays(oClientInfo, 10701, 2026, (int)ExecuteVacationDaysEnum.Debit));
        Assert.Equal(26m, DataMethods.gcGetDBValue(oClientInfo, "RemainingVacationDays", "tdEmployeeVacations", "EmployeeVacationsID=10701", 0m));
    }

    // 041 EmployeeAbsences, created from its reporting page row as the report engine does: the
    // running balance starts at entitlement plus carry-over, vacation takes days off it, time off
    // leaves it alone, and the declined request is not listed.
    [Fact]
    public void AbsenceReportRunsTheVacationBalancePerEmployee()
    {
        var oClientInfo = goSession();
        string sClause = "ReportingName='EmployeeAbsences'";
        var oRpt = (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
        string sParams = "<DlgParams><txtCalendarYear>2025</txtCalendarYear><txtEmployeeID>10703</txtEmployeeID></DlgParams>";
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        var asRows = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext())
            asRows.Add(rs["LeaveEntitlement"].sValue + ">" + rs["RemainingVacationDays"].sValue);
        Assert.Equal(new[] { "35>32", "32>32", "32>30" }, asRows.ToArray());
    }
}
