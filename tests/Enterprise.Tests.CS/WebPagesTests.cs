using static TestSession;
using System;
using System.IO;
using System.Linq;
using System.Text;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using Print = dorrador.FrontendApp.Print;
using Xunit;

// Over HTTP (web/ run by web/host): the report page writes a report's texts as the print
// engine does and passes the group values as it does (140, 125); an order numbered by its number
// range (AB-...) gets its form and archive document (118, 066); 009's document output page serves
// a private document to whom 009 allows it. Records 4500xxx.
public class WebPagesTests : IClassFixture<AspSystemTests.WebApp>
{
    const string Employee = "wf00000000-0000-0000-0000-000000000009";
    readonly AspSystemTests.WebApp moApp;

    public WebPagesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    string msReport(string sReport, string sParams) =>
        moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=" + sReport + "&Params=" + Uri.EscapeDataString("<DlgParams>" + sParams + "</DlgParams>"));

    // CountingList's caption and footer hold HTML; CMSLog's groups have no title; EmployeeAbsences
    // shows two columns past its header's items.
    [Fact]
    public void ReportPageWritesTheReportsHtmlAsThePrintEngine()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdCMSLog", "ClientID='wf45'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCMSLog (ClientID, ClickTime, SiteID, GroupID, RemoteIP) VALUES ('wf45', '2031-04-01 10:00', 1, 1, '10.0.0.45'), ('wf45', '2031-04-01 10:05', 1, 1, '10.0.0.46')");
        try
        {
            string sPage = msReport("CountingList", "<txtInventory>0</txtInventory>");
            Assert.Contains("&nbsp;<SPAN STYLE=\"width:200px;border:1px solid silver;padding:2px;vertical-align:middle;\">Zähldatum:</SPAN>", sPage);
            Assert.Contains("<td><TABLE border=0 height=80px width=100%>", sPage);
            sPage = msReport("CMSLog", "<txtParamClientID>wf45</txtParamClientID>");
            Assert.Contains("<td>10.0.0.46</td>", sPage);
            Assert.DoesNotContain("RptGroup", sPage);
            Assert.Contains("<th>Begründung für Abweichung</th><th></th><th></th></tr>",
                msReport("EmployeeAbsences", "<txtCalendarYear>2025</txtCalendarYear><txtEmployeeID>10703</txtEmployeeID>"));
        }
        finally { DataMethods2.glDBDelete(oClientInfo, "tdCMSLog", "ClientID='wf45'"); }
    }

    // The group value comes as the engine hands it, a string: blanket order 26600001's footer
    // (seeded); the title of the seeded visits without a representative (an empty value, after a
    // visit of representative 1), which has no text.
    [Fact]
    public void GroupFootersAndTitlesReadTheGroupValueAsAString()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesContacts (ContactID, ContactDate, ContactDesc, ContactType, ContactResult, RepresentativeID) VALUES (4500101, '2026-03-10', 'Besuch 45', 9791, 9791, 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdVisits (VisitID, SalesContactID) VALUES (4500101, 4500101)");
        try
        {
            Assert.Contains("<tr class=\"RptGroupFooter\"><td></td><td>Summe</td><td></td><td></td><td></td><td></td><td></td><td></td><td></td><td>120,00</td></tr>",
                msReport("SalesOpenBlanketOrders", "<cboBlanketOrderGroup>Rahmen 26f</cboBlanketOrderGroup><chkOrderSubGroups>-1</chkOrderSubGroups>"));
            // The visits without a representative come first (NULL first, as SQL Server sorts), under no title.
            string sPage = msReport("SalesVisitsListRepresentative", "<txtDateFrom>01.03.2026</txtDateFrom><txtDateTo>31.03.2026</txtDateTo><cboOrder>SC.ContactDate</cboOrder>");
            Assert.Contains("<tr class=\"RptGroup\"><td colspan=\"99\">Vertreter: Vertreter V</td></tr>\n<tr><td>10.03.2026</td><td>Besuch 45</td><td></td><td></td><td>Besuch</td><td>Auftrag</td><td></td></tr>", sPage);
            Assert.InRange(sPage.IndexOf("<tr><td>03.03.2026</td><td>Besuch Vorwoche</td>"), 0, sPage.IndexOf("Vertreter: Vertreter V"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdVisits", "VisitID=4500101");
            DataMethods2.glDBDelete(oClientInfo, "tdSalesContacts", "ContactID=4500101");
        }
    }

    // An order of type 2605 saved final, numbered by the range SalesOrder: its form (print variant 2605001, as the
    // order mailing looks it up) and its archive document, as 082 has it printed for a portal order.
    [Fact]
    public void OrderOfTheNumberRangeGetsItsFormAndArchiveDocument()
    {
        var oClientInfo = goSession();
        SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, 2605, "", 9470);
        int lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, true), lDocumentID = 0;
        string sNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderID);
        try
        {
            Assert.StartsWith("AB-", sNumber);
            Assert.Equal("2605001", dorrador.BusinessTasks.PrintServices.ToolFunctions.gsGetFormsToPrint(oClientInfo, lOrderID.ToString(), "Sales"));
            lDocumentID = Print.ToolFunctions.glCreateOrderDocument(oClientInfo, lOrderID, 0, Print.ToolFunctions.wfEnumOrderType.Sales, true, "", "", "", true, "", 0);
            Assert.Equal("Verkaufsbeleg_" + sNumber, DataMethods.gsGetDBValue(oClientInfo, "DocumentDesc", "tdDocuments", "DocumentID=" + lDocumentID));
        }
        finally
        {
            if (lDocumentID > 0) DocDocumentsT.gbDeleteDocument(oClientInfo, lDocumentID);
            DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPos", "OrderID=" + lOrderID);
            DataMethods2.glDBDelete(oClientInfo, "tdSalesOrders", "OrderID=" + lOrderID);
        }
    }

    // 009's link of a private document of ADM: the document for ADM, nothing (403) for the employee
    // (EMP) until 009 approves it for him, nor for no session.
    [Fact]
    public void DocumentOutputServesAPrivateDocumentToWhom009AllowsIt()
    {
        var oClientInfo = goSession();
        int lType = 0;
        string sTarget = "";
        int lDocumentID = DocDocumentsT.glAddDocument(oClientInfo, "docs45/plan.txt", "Plan 45", "text/plain", ref lType, 0, 0,
            lPrivateDocID: DocStorage.glStoreBinary(oClientInfo, Encoding.UTF8.GetBytes("Plan 45"), "plan45"));
        try
        {
            string sLink = DocDocumentsT.gsGetDocumentLink(oClientInfo, false, lDocumentID, false, "", ref sTarget);
            sLink = sLink.Substring(sLink.IndexOf("/ie50/base/documents/document_output.aspx?") + 1);
            Assert.Equal("Plan 45", moApp.sRequest(sLink));
            goSession(Employee);
            Assert.Equal("", moApp.sRequest(sLink.Replace(ClientID, Employee)));
            Assert.True(DocPermissions.gbAddDocPermission(oClientInfo, lDocumentID, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionReadOnly, "EMP"));
            goSession(Employee);
            Assert.Equal("Plan 45", moApp.sRequest(sLink.Replace(ClientID, Employee)));
            Assert.Equal("", moApp.sRequest(sLink.Replace(ClientID, "wf-unknown")));
        }
        finally { DocDocumentsT.gbDeleteDocument(oClientInfo, lDocumentID); }
    }
}

// ServerProcess.aspx writes the exception of a process that throws to the event log (Mono's local
// store in a folder of the test's own, MONO_EVENTLOG_TYPE of the web host).
public class ServerProcessLogTests : IClassFixture<ServerProcessLogTests.LoggedWebApp>
{
    public class LoggedWebApp : IDisposable
    {
        public readonly string sLogPath = Path.Combine(Path.GetTempPath(), "eventlog45" + Guid.NewGuid().ToString("N"));
        readonly string msType = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE");
        public readonly AspSystemTests.WebApp oApp;

        public LoggedWebApp()
        {
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + sLogPath);
            oApp = new AspSystemTests.WebApp();
        }

        public void Dispose()
        {
            oApp.Dispose();
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", msType);
        }
    }

    readonly LoggedWebApp moApp;

    public ServerProcessLogTests(LoggedWebApp oApp)
    {
        moApp = oApp;
    }

    // ProcessStockSession takes "SessionID;SetNegative": a session alone makes its batch throw.
    [Fact]
    public void ExceptionOfAProcessGoesToTheEventLog()
    {
        Assert.Contains("Index was outside the bounds of the array.", moApp.oApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=ProcessStockSession&Params=4500001"));
        string sLog = string.Concat(Directory.GetFiles(moApp.sLogPath, "*.log", SearchOption.AllDirectories).Select(File.ReadAllText));
        Assert.Contains("ServerProcess ProcessStockSession :", sLog);
        Assert.Contains("System.IndexOutOfRangeException", sLog);
    }
}
