using static TestSession;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Xunit;

// 132 SalesBasics reports: a report class is created by name from its tsReportingPage row, as the
// report engines do, and run through IRptInterface on the schema's rows.
public class SalesBasicsReportsTests
{
    static IRptInterface goReport(ClientInfo oClientInfo, string sReportingName)
    {
        string sClause = "ReportingName=" + DataTools.gsStr2Sql(sReportingName);
        return (IRptInterface)BasicFunctions.CreateObject(DataMethods.gsGetDBValue(oClientInfo, "BusinessComponent", "tsReportingPage", sClause),
            DataMethods.gsGetDBValue(oClientInfo, "BusinessTaskFullName", "tsReportingPage", sClause));
    }

    // CommissionGroups: the groups whose description lies in the dialog's from-to range, by name.
    [Fact]
    public void CommissionGroupListKeepsTheDescriptionRange()
    {
        var oClientInfo = goSession();
        var oRpt = goReport(oClientInfo, "CommissionGroups");
        string sParams = "<DlgParams><txtDescFrom>B</txtDescFrom><txtDescTo>X</txtDescTo></DlgParams>";
        string sInfo = "";
        Assert.Equal(1, oRpt.glGetRptPageCount(oClientInfo, sParams, ref sInfo));
        var rs = oRpt.grsGetRptBody(oClientInfo, sParams, 1);
        var a = new System.Collections.Generic.List<string>();
        for (rs.MoveFirst(); !rs.EOF; rs.MoveNext()) a.Add(rs["EntityCommissionGroups"].sValue + " " + rs["CommissionRate"].cValue.ToString("0.0", System.Globalization.CultureInfo.InvariantCulture));
        Assert.Equal(new[] { "INNEN 2.5", "SHOP 1.0" }, a.ToArray());
    }
}
