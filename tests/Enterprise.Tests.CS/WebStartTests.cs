/*
 * Checks over HTTP how the report page draws grouped output and how the portal serves stored
 * documents. msReport wraps dialog fields in a DlgParams element, escapes it and requests
 * ReportingPage.aspx by report name; the report tests seed rows in their own ID ranges, compare
 * exact HTML fragments and delete those rows in finally. The document-link test stores two files,
 * points the session's WebPortalParams_DocumentID client value at the first, takes the link from
 * the rendered portal and fetches it with goGet, which hands back error responses instead of
 * throwing so their status codes can be compared. LockWaitTests uses its own fixture, which
 * provides an X display before it starts the web application.
 */
using static TestSession;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using Xunit;

// Over HTTP (web/ run by web/host, as AspSystemTests does): the report page shows the
// report's group titles, group footers and hint as the print engine reads them; the portal's
// document links reach the stored document.
public class WebStartTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public WebStartTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// sParams are raw dialog field elements such as a txtRepresentative element; an empty string
    /// sends an empty DlgParams, which is how the hint case is reached.
    /// </summary>
    string msReport(string sReport, string sParams) =>
        moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=" + sReport + "&Params=" + Uri.EscapeDataString("<DlgParams>" + sParams + "</DlgParams>"));

    // TurnoverRepDays titles its days by their period and asks for the representative it lacks;
    // EmployeeAbsences sums an employee's vacation days in the group's footer.
    [Fact]
    public void ReportPageShowsGroupTitlesGroupFootersAndTheReportsHint()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdStatSalesDetail", "StatID BETWEEN 3800501 AND 3800503");
        // Three sales rows for representative 3805: two in the first period with turnover 40 and
        // 60, one in the second period with 100.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStatSalesDetail (StatID, SalesPeriod, RepresentativeID, DivisionNr, Turnover, SalesDate) VALUES " +
            "(3800501, 2019001, 3805, 1, 40, '2019-01-15'), (3800502, 2019001, 3805, 1, 60, '2019-01-20'), (3800503, 2019002, 3805, 1, 100, '2019-02-20')");
        try
        {
            string sPage = msReport("TurnoverRepDays", "<txtRepresentative>3805</txtRepresentative>");
            // Each row shows the turnover, a running total within its period and a running total
            // over the report: 40 gives 40, 40, 40; 60 gives 100 within the period and 100
            // overall; 100 in the next period starts again at 100 within it but reaches 200
            // overall. The empty paragraph after the table is the hint, blank when a
            // representative is given.
            Assert.Contains("<tr class=\"RptGroup\"><td colspan=\"99\">Periode 1 2019</td></tr>\n<tr><td>15.01.2019</td><td>40</td><td>40</td><td>40</td></tr>\n" +
                "<tr><td>20.01.2019</td><td>60</td><td>100</td><td>100</td></tr>\n<tr class=\"RptGroup\"><td colspan=\"99\">Periode 2 2019</td></tr>\n" +
                "<tr><td>20.02.2019</td><td>100</td><td>100</td><td>200</td></tr>\n</table>\n<p></p>", sPage);

            // Without a representative the report still closes its table, and the hint paragraph
            // asks for one.
            Assert.Contains("</table>\n<p>Bitte geben Sie einen Vertreter an!</p>", msReport("TurnoverRepDays", ""));

            // The footer sums the employee's vacation days for the year to 5; it depends on
            // absence rows this test does not seed.
            Assert.Contains("<tr class=\"RptGroupFooter\"><td></td><td></td><td>Urlaubstage</td><td>5</td>",
                msReport("EmployeeAbsences", "<txtCalendarYear>2025</txtCalendarYear><txtEmployeeID>10703</txtEmployeeID>"));
        }
        finally { DataMethods2.glDBDelete(oClientInfo, "tdStatSalesDetail", "StatID BETWEEN 3800501 AND 3800503"); }
    }

    // 129 ProjectOrders titles each project's orders with the project (tsEntities Projects).
    [Fact]
    public void ProjectOrdersAreTitledWithTheirProject()
    {
        var oClientInfo = goSession();
        // One statement string deletes the orders before the projects they refer to; it runs
        // before seeding and again in finally.
        string sDelete = "DELETE FROM tdPurchaseOrders WHERE OrderID BETWEEN 3807011 AND 3807013; DELETE FROM tdProjects WHERE ProjectID BETWEEN 3807001 AND 3807002";
        DataMethods2.glDBExecute(oClientInfo, sDelete);
        // Two projects, the second without a project manager; three orders from supplier 38701,
        // two on the first project and one on the second.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProjects (ProjectID, ProjectNumber, Matchcode, DivisionNr, ProjectManager) VALUES " +
            "(3807001, 'PR-3871', 'Projekt Nord', 1, 'ADM'), (3807002, 'PR-3872', 'Projekt Süd', 1, NULL)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPurchaseOrders (OrderID, OrderNumber, OrderType, SupplierNumber, Matchcode, CurrUnit, DivisionNr, BookingDate, " +
            "ProjectID, OrderSum, TaxSum, OrderSumGross) VALUES (3807011, 'B-3871', 1, '38701', 'Lief 38', 'EUR', 1, '2036-01-10', 3807001, 100, 19, 119), " +
            "(3807012, 'B-3872', 1, '38701', 'Lief 38', 'EUR', 1, '2036-01-11', 3807002, 50, 9.5, 59.5), (3807013, 'B-3873', 1, '38701', 'Lief 38', 'EUR', 1, '2036-01-12', 3807001, 20, 3.8, 23.8)");
        try
        {
            // The supplier range limits the report to the seeded supplier, and cboOrder sorts by
            // order number within each project's group.
            string sPage = msReport("ProjectOrders", "<txtSupplierFromExt>38701</txtSupplierFromExt><txtSupplierToExt>38701</txtSupplierToExt><cboOrder>po.OrderNumber</cboOrder>");
            // The pattern picks project titles up to the first comma or tag, and order numbers, in
            // page order, so the joined string shows both grouping and sort: the first project's
            // B-3871 and B-3873, then the second project's B-3872.
            var asOrder = Regex.Matches(sPage, "Projekt: [^,<]*|B-387[0-9]");
            Assert.Equal("Projekt: Projekt Nord;B-3871;B-3873;Projekt: Projekt Süd;B-3872", string.Join(";", System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<Match>(asOrder), m => m.Value)));
            // The group title also carries the manager, shown as Administrator for the initials
            // ADM, and the project's status.
            Assert.Contains("<td colspan=\"99\"> Projekt: Projekt Nord, Verantwortlich: Administrator, Status: Offen</td>", sPage);
        }
        finally { DataMethods2.glDBExecute(oClientInfo, sDelete); }
    }

    /// <summary>
    /// Sends a GET with an optional Referer; a WebException that carries a response, such as 404 or
    /// 403, is turned back into that response so the caller can read its status, while failures
    /// without a response still throw.
    /// </summary>
    static HttpWebResponse goGet(string sUrl, string sReferer)
    {
        var req = (HttpWebRequest)WebRequest.Create(sUrl);
        if (sReferer != null) req.Referer = sReferer;
        try { return (HttpWebResponse)req.GetResponse(); }
        catch (WebException ex) when (ex.Response != null) { return (HttpWebResponse)ex.Response; }
    }

    static string msBody(HttpWebResponse resp)
    {
        // Disposes the response and returns its content type, a semicolon and the body, e.g.
        // text/plain;Plan 38.
        using (resp) using (var r = new StreamReader(resp.GetResponseStream())) return resp.ContentType + ";" + r.ReadToEnd();
    }

    // The document link the portal draws (005 FormDocLink on page 1) leads to the document of the
    // page's session; another document by the link's form, an unknown one and one without a session.
    [Fact]
    public void PortalDocumentLinkReachesTheStoredDocument()
    {
        var oClientInfo = goSession();
        int lType = 0;
        // The same lType variable goes into both calls by ref, so whatever the first call leaves
        // in it is the second call's input; each document's private ID is the stored binary's ID.
        int lFirst = DocDocumentsT.glAddDocument(oClientInfo, "wp38/plan.txt", "Plan", "text/plain", ref lType, 0, 0,
            lPrivateDocID: DocStorage.glStoreBinary(oClientInfo, Encoding.UTF8.GetBytes("Plan 38"), "plan38"));
        int lSecond = DocDocumentsT.glAddDocument(oClientInfo, "wp38/liste.csv", "Liste", "text/csv", ref lType, 0, 0,
            lPrivateDocID: DocStorage.glStoreBinary(oClientInfo, Encoding.UTF8.GetBytes("a;b"), "liste38"));
        // The portal's link element draws the document named by this client value, so the rendered
        // link points at lFirst.
        ClientValues.gbSetClientValue(oClientInfo, "WebPortalParams_DocumentID", lFirst);
        try
        {
            string sPortal = "Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=1";
            // Takes the href of the LogoLink anchor; sBase is everything up to and including the
            // slash before webportal, so the scheme, host and port the page used.
            string sLink = Regex.Match(moApp.sRequest(sPortal), "<a id=\"LogoLink\"[^>]* href=\"([^\"]*)\"").Groups[1].Value;
            string sBase = sLink.Substring(0, sLink.IndexOf("/webportal/") + 1);
            // The link uses the document ID as both folder and file name, followed by the stored
            // file's .txt extension.
            Assert.Equal(sBase + "webportal/shop/documents/" + lFirst + "/" + lFirst + ".txt", sLink);
            // Fetched with the portal page as Referer, the link returns the stored bytes as
            // text/plain.
            Assert.Equal("text/plain;Plan 38", msBody(goGet(sLink, sBase + sPortal)));
            // The second document is fetched under a different file name, with the ClientID in the
            // query instead of a Referer, and comes back as text/csv.
            Assert.Equal("text/csv;a;b", msBody(goGet(sBase + "webportal/shop/documents/" + lSecond + "/Liste.csv?ClientID=" + ClientID, null)));

            // A document ID with no stored document gives 404.
            Assert.Equal(HttpStatusCode.NotFound, goGet(sBase + "webportal/shop/documents/3806999/x.txt", sBase + sPortal).StatusCode);
            // The same link with neither a Referer nor a ClientID is refused with 403.
            Assert.Equal(HttpStatusCode.Forbidden, goGet(sLink, null).StatusCode);
        }
        finally
        {
            ClientValues.gbClearClientValue(oClientInfo, "WebPortalParams_DocumentID");
            DocDocumentsT.gbDeleteDocument(oClientInfo, lFirst);
            DocDocumentsT.gbDeleteDocument(oClientInfo, lSecond);
        }
    }
}

// A server process whose lock is held waits for it (158 SysLocks, through 003 BasicFunctions.DoEvents,
// which needs the X display the web start gives the host) and refuses after the timeout: a lock its
// process takes on opening leaves no lock behind, so the next call runs.
public class LockWaitTests : IClassFixture<LockWaitTests.DisplayWebApp>
{
    // The web application with a virtual X display (Xvfb, as web/start.sh runs it), when none is set.
    public class DisplayWebApp : IDisposable
    {
        /// <summary>
        /// Set only when DISPLAY was empty and this fixture started the X server; Dispose uses null
        /// to skip the cleanup.
        /// </summary>
        readonly Process moXvfb;
        /// <summary>
        /// DISPLAY as it was before the fixture ran, put back in Dispose.
        /// </summary>
        readonly string msDisplay = Environment.GetEnvironmentVariable("DISPLAY");
        public readonly AspSystemTests.WebApp oApp;

        public DisplayWebApp()
        {
            if (string.IsNullOrEmpty(msDisplay))
            {
                // -displayfd 1 makes the server write the display number it chose to standard
                // output; that line is read before the web application is created, so DISPLAY is
                // already set when it starts.
                moXvfb = Process.Start(new ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp") { UseShellExecute = false, RedirectStandardOutput = true });
                Environment.SetEnvironmentVariable("DISPLAY", ":" + moXvfb.StandardOutput.ReadLine());
            }
            oApp = new AspSystemTests.WebApp();
        }

        public void Dispose()
        {
            // The web application is disposed before the X server is killed, and DISPLAY is reset
            // only when this fixture changed it.
            oApp.Dispose();
            if (moXvfb == null) return;
            moXvfb.Kill();
            moXvfb.WaitForExit();
            Environment.SetEnvironmentVariable("DISPLAY", msDisplay);
        }
    }

    readonly AspSystemTests.WebApp moApp;

    public LockWaitTests(DisplayWebApp oFixture)
    {
        moApp = oFixture.oApp;
    }

    [Fact]
    public void HeldLockIsRefusedAfterTheWaitAndLeavesNoLockBehind()
    {
        var oClientInfo = goSession();
        // sOther selects the locks seeded under another client; sOwn selects the locks this
        // session's two process runs could leave behind.
        string sOther = "ClientID='wf38-other'", sOwn = "ClientID='" + ClientID + "' AND LockName='ServerProcess' AND LockObjectID IN ('SalesContracts', 'StockCheck')";
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", sOther);
        // Two locks held by user XYZ of another client: SalesContractsCreate with object *, and
        // the StockCheck server process.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsClientSysLocks (ClientID, DatabaseName, LockName, LockObjectID, UserName, LockType, LockCount) VALUES " +
            "('wf38-other', 'enterprise', 'SalesContractsCreate', '*', 'XYZ', 1, 1), ('wf38-other', 'enterprise', 'ServerProcess', 'StockCheck', 'XYZ', 1, 1)");
        // The contract run's parameters are escaped into the Params query value.
        string sContracts = "ServerProcess.aspx?ClientID=" + ClientID + "&Process=SalesContracts&Params=" +
            Uri.EscapeDataString("<Params><txtToDate>2019-01-31</txtToDate><cboDeliveryDateType>1</cboDeliveryDateType><TypesValues>K38</TypesValues></Params>");
        try
        {
            // The contract run takes its own lock on opening: held by another, it refuses.
            Assert.Equal("ERROR;SalesContractsCreate ist gesperrt durch den Benutzer XYZ\n", moApp.sRequest(sContracts));
            Assert.Equal("ERROR;ServerProcess ist gesperrt durch den Benutzer XYZ\n", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=StockCheck"));
            // After both refusals, neither process has left a lock of this session.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", sOwn));

            // Removing the other client's locks lets the contract run succeed, and it too leaves
            // no lock of its own.
            DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", sOther);
            Assert.StartsWith("OK;", moApp.sRequest(sContracts));
            Assert.False(DataMethods.gbDBExists(oClientInfo, "LockName", "tsClientSysLocks", sOwn));
        }
        finally { DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", sOther); }
    }
}
