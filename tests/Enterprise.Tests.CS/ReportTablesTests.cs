/*
 * Exercises report and planning board classes in-process, without HTTP. The report tests store
 * dialog parameters as client values keyed SmartReportDataParams_ plus an ID, print a SmartReport
 * through msPrint and search its HTML; their finally blocks blank those values so later tests do
 * not inherit them. The planning tests get a board object by table name, initialise it, and read
 * row IDs and semicolon-separated bar parameters, in which field 1 is the label and field 5 a
 * percentage. None of these tests inserts rows; they read report definitions, orders and times
 * already in the database.
 */
using System;
using System.IO;
using System.Text;
using System.Web;
using static TestSession;
using dorrador.BusinessTasks.Reporting.PlanningTable;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using Xunit;

// Report tables: a SmartReport printing a sales order (business object) with the report's
// footer texts per language (tdSmartReportDocuments), 070's data source dialog field with the
// template of its report data source (tsReportingPageDialogs), and 115's planning boards reading
// planned and booked times (tdPPSOrderPosTimes, tdPPSJournalTimes) and resource groups.
public class ReportTablesTests
{
    /// <summary>
    /// If bInitReport fails, the test fails and shows the collected error text. Errors raised while
    /// generating the HTML stay in oClientInfo.oErrors, where the caller can inspect them.
    /// </summary>
    static string msPrint(ClientInfo oClientInfo, int lReportID)
    {
        var oReport = new SmartReport();
        Assert.True(oReport.bInitReport(oClientInfo, lReportID, false), oClientInfo.oErrors.sErrText());
        return oReport.gsGetHTML(true);
    }

    [Fact]
    public void OrderReportsAddTheFooterTextsOfTheOrdersLanguageAndDivisionAndWantAnOrderID()
    {
        var oClientInfo = goSession();
        try
        {
            // Report 26610001 reads its order ID from the parameters stored under key 26610011;
            // clearing them later makes the print fail.
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610011", "<DlgParams><txtOrderID>6601</txtOrderID></DlgParams>");
            string sHtml = msPrint(oClientInfo, 26610001);
            Assert.Contains("AB-6601", sHtml);
            // The two footer texts must appear in this order with no further "Vorab" between them.
            // Newlines are replaced first because "." does not match a newline.
            Assert.Matches("Vorab 26g(?:(?!Vorab).)*Zahlbar sofort 26g", sHtml.Replace("\n", " "));
            Assert.DoesNotContain("Payable 26g", sHtml);

            // A purchase order takes its division's text where there is one, else division 0's.
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610031", "<DlgParams><txtOrderID>26610001</txtOrderID></DlgParams>");
            sHtml = msPrint(oClientInfo, 26610003).Replace("\n", " ");
            Assert.Contains("B-26g1", sHtml);
            Assert.Matches("Frei Haus 26g(?:(?!Frei Haus).)*Auftragsnummer angeben 26g", sHtml);
            Assert.DoesNotContain("Ohne Abzug 26g", sHtml);

            // Errors are cleared so that the check below sees only the error from printing without
            // an order ID.
            oClientInfo.oErrors.bClear();
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610011", "<DlgParams></DlgParams>");
            Assert.DoesNotContain("AB-6601", msPrint(oClientInfo, 26610001));
            Assert.Contains("Beleg-ID fehlt", oClientInfo.oErrors.sErrText());
        }
        finally
        {
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610011", "");
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610031", "");
            oClientInfo.oErrors.bClear();
        }
    }

    [Fact]
    public void DataSourceDialogFieldShowsTheReportDialogWithTheBlocksValues()
    {
        var oClientInfo = goSession();
        // Sets the application path to the web folder four directories above the test output
        // directory, so the dialog field can find the page files it renders.
        oClientInfo.sAppPath = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"));
        try
        {
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610021", "<DlgParams><txtLeadState>2</txtLeadState></DlgParams>");
            string sHtml = msPrint(oClientInfo, 26610002);
            // The dialog value 2 shows up in the Status cell, and only lead L-0002 is listed, not
            // L-0001.
            Assert.Matches("Status</td><td[^>]*>2</td>", sHtml);
            Assert.Contains("Lead von", sHtml);
            Assert.Contains("L-0002", sHtml);
            Assert.DoesNotContain("L-0001", sHtml);
        }
        finally
        {
            ClientValues.gbSetClientValue(oClientInfo, "SmartReportDataParams_26610021", "");
        }
    }

    // A board with the dialog parameters its page posts.
    static void mInit(ClientInfo oClientInfo, PlanningTable oTable, string sTableName, string sParams)
    {
        // The board reads its posted parameters from this session cache entry, so the stream must
        // be set before gbInit. The empty HttpRequest only supplies a request object.
        oClientInfo.oSessionCache.gbSetValue("General", "RequestInputStream", "Object",
            new MemoryStream(Encoding.UTF8.GetBytes("<Params><DlgParams>" + sParams + "</DlgParams></Params>")));
        try
        {
            Assert.True(oTable.gbInit(oClientInfo, sTableName, new HttpRequest("", "http://127.0.0.1/", "")));
        }
        finally
        {
            // Cleared in finally so that a failed init does not leave the stream for the next
            // board.
            oClientInfo.oSessionCache.gbSetValue("General", "RequestInputStream", "Object", null);
        }
    }

    [Fact]
    public void PlanningBoardsShowBookedAgainstPlannedTimeAndTheResourceGroup()
    {
        var oClientInfo = goSession();
        var dtWeek = new DateTime(2037, 6, 1);
        var oTable = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSWorkProcesses");
        // Initialised with a null request, so no dialog parameters are set.
        Assert.True(oTable.gbInit(oClientInfo, "PPSWorkProcesses", null));
        Assert.Equal("", oTable.gsGetRowIDs(oClientInfo, "week", dtWeek, "")); // no main order: no rows

        mInit(oClientInfo, oTable, "PPSWorkProcesses", "<txtMainPPSOrderID>26610001</txtMainPPSOrderID>");
        // Once the main order is set, the work processes of order 26610001 come back as row IDs
        // joined by semicolons.
        Assert.Equal("26610001;26610002", oTable.gsGetRowIDs(oClientInfo, "week", dtWeek, ""));
        // Bar parameters for row 26610001 are read with the argument 1000 and split on semicolons;
        // field 1 holds the process name.
        string[] asBar = oTable.gsGetBarParameter(oClientInfo, "week", dtWeek, "26610001", 1000).Split(';');
        Assert.Equal("Fräsen 26g", asBar[1]);
        Assert.Equal("50", asBar[5]); // 3600 s booked of 7200 s planned
        Assert.Equal("100", oTable.gsGetBarParameter(oClientInfo, "week", dtWeek, "26610002", 1000).Split(';')[5]); // overbooked

        // The order boards: main order PA-26g1 with its sub-order PA-26g2, each bar weighing the booked
        // time of a position by its planned duration (6600 s of 43200 s, 7200 s of 14400 s).
        var oOrders = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSOrders");
        Assert.True(oOrders.gbInit(oClientInfo, "PPSOrders", null));
        Assert.Equal("26610001", oOrders.gsGetRowIDs(oClientInfo, "week", dtWeek, ""));
        // The last argument is a parent row: with 26610001 the board returns that order's
        // sub-order instead of the top-level orders.
        Assert.Equal("26610002", oOrders.gsGetRowIDs(oClientInfo, "week", dtWeek, "26610001"));
        // 6600 s of 43200 s is 15.28 %, shown as 15.
        Assert.Equal("15", oOrders.gsGetBarParameter(oClientInfo, "week", dtWeek, "26610001", 1000).Split(';')[5]);
        var oSubOrders = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSSubOrders");
        Assert.True(oSubOrders.gbInit(oClientInfo, "PPSSubOrders", null));
        Assert.Equal("26610002", oSubOrders.gsGetRowIDs(oClientInfo, "week", dtWeek, "26610001"));
        string[] asSub = oSubOrders.gsGetBarParameter(oClientInfo, "week", dtWeek, "26610002", 1000).Split(';');
        Assert.Equal("PA-26g2", asSub[1]);
        // 7200 s booked of 14400 s planned gives 50.
        Assert.Equal("50", asSub[5]);
        // The positions of PA-26g1 in their order, a work plan position's bar booked against its duration.
        var oPositions = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSOrderPositions");
        mInit(oClientInfo, oPositions, "PPSOrderPositions", "<txtPPSOrderID>26610001</txtPPSOrderID>");
        // Rows come back as 26610003, 26610002, 26610001, not in ascending ID order.
        Assert.Equal("26610003;26610002;26610001", oPositions.gsGetRowIDs(oClientInfo, "week", dtWeek, ""));
        // The bar ID is the position ID prefixed with PP, and it is that bar ID, not the row ID,
        // that gsGetBarParameter takes.
        Assert.Equal("PP26610003", oPositions.gsGetBarIDs(oClientInfo, "week", dtWeek, "26610003"));
        string[] asPos = oPositions.gsGetBarParameter(oClientInfo, "week", dtWeek, "PP26610003", 1000).Split(';');
        Assert.Equal("Bohren", asPos[1]);
        // 3000 / 14400 is 20.83 %, shown as 21, so together with 15.28 giving 15 the value is
        // rounded, not truncated.
        Assert.Equal("21", asPos[5]); // 3000 s of 14400 s

        var oOverview = PlanningTable.goGetPlanningTableObject(oClientInfo, "PPSPlanningOverviewDetails");
        Assert.True(oOverview.gbInit(oClientInfo, "PPSPlanningOverviewDetails", null));
        // Uses the day view with the argument 1500; the label puts the kind of time first and the
        // resource group in parentheses.
        Assert.Equal("Rüstzeit(Fräsgruppe 26g)", oOverview.gsGetBarParameter(oClientInfo, "day", dtWeek, "26610001", 1500).Split(';')[1]);
        Assert.Equal("Stückzeit(Bohrer 26g)", oOverview.gsGetBarParameter(oClientInfo, "day", dtWeek, "26610002", 1500).Split(';')[1]);
    }
}
