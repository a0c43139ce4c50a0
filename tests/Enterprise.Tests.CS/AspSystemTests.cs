/*
 * Runs the pages of web/ in a separate host process and checks their HTTP answers against a seeded
 * database session. The WebApp fixture is built once for the test class. It seeds the tsSysEvents,
 * tsInfoViews and tsPhoneInfoViews rows, copies web/ and the built assemblies into a temporary
 * folder, starts the host on a free loopback port and waits until it answers. Every request goes
 * through sRequest, which first refreshes the seeded session through goSession. Tests read the
 * database back through goSession where the answer alone does not show the effect, and
 * sCopySession clones the session row so a test can use or end a session of its own.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using dorrador.FrontendSystem.AspControls;
using dorrador.FrontendSystem.AspMobileControls;
using dorrador.FrontendSystem.AspSystem;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 075 dorrador.FrontendSystem.AspSystem and 001 AspMobileControls: the pages of web/, run by
// web/host on 127.0.0.1 and opened with the seeded session's ClientID as the login hands it on.
// A list's columns and rows come from the screen's handler, joined by tsSysEvents rows
// (AspSystemTestsLists below).
public class AspSystemTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The seeded session's ID. Tests use it directly unless they need a session that may change or
    /// end, which sCopySession makes from it.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    readonly WebApp moApp;

    public AspSystemTests(WebApp oApp)
    {
        moApp = oApp;
    }

    [Fact]
    public void DialogOpensBehindTheSession()
    {
        string sPage = moApp.sRequest("Dialog.aspx?ClientID=" + ClientID);
        // The page hands the session's ID on to its scripts as a global variable.
        Assert.Contains("var gsClientID = \"" + ClientID + "\"", sPage);
        Assert.Contains("<script src=\"/ie50/js/wfSumWin.js\"></script>", sPage);
        Assert.Contains("<body id=\"ctlBody\" onContextMenu=\"return gbOnGlobalContextMenuHandler();\"", sPage);
        // A ClientID with no tsClients row gets only the bare error answer instead of a page.
        Assert.Equal("ERROR;", moApp.sRequest("ChartData.aspx?ClientID=wf-no-session"));
    }

    [Fact]
    public void SessionWithSecurityCookieNeedsTheCookie()
    {
        // The copy carries c751 as its ClientCookie. Without a matching wfClientID_ADM cookie the
        // page refuses the session; with it the page answers OK.
        string sClientID = sCopySession("wf00000000-0000-0000-0000-000000000751", "c751");
        Assert.Equal("ERROR;", moApp.sRequest("ChartData.aspx?ClientID=" + sClientID));
        Assert.StartsWith("OK;", moApp.sRequest("ChartData.aspx?ClientID=" + sClientID, null, "wfClientID_ADM=c751"));
    }

    [Fact]
    public void ListViewAndItsDataPage()
    {
        // ListView.aspx is the page WebApp writes from Dialog.aspx with an added wfListView
        // lstMain. Its columns come from AspSystemTestsLists on the dialog's load event.
        string sDialog = moApp.sRequest("ListView.aspx?ClientID=" + ClientID);
        Assert.Contains("<TABLE id=\"tblListView_lstMain\"", sDialog);
        Assert.Contains("wfListViewDataPage=\"ListViewData.aspx\"", sDialog);
        Assert.Contains("/ie50/js/wfAspResize.js", sDialog);

        // The posted body is the list's current state with its filter. Page=0 in the request comes
        // back as wfPage="1".
        string sData = moApp.sRequest("ListViewData.aspx?ClientID=" + ClientID + "&ListView=lstMain&Page=0",
            "<ListView><Filter><City>0;Bonn</City></Filter></ListView>");
        Assert.Contains("wfPage=\"1\"", sData);
        Assert.Contains("wfFilter=\"<Filter><City>0;Bonn</City></Filter>\"", sData);
        // The one row that AspSystemTestsLists adds for a data page appears in the answer.
        Assert.Contains("Meier", sData);
    }

    [Fact]
    public void DataPageAppliesFilterCommandAndReset()
    {
        // The path ends in FilterCol= so that each request appends the column it filters on.
        string sPath = "ListViewData.aspx?ClientID=" + ClientID + "&ListView=lstMain&Page=2&FilterCol=";
        string sBody = "<ListView><Filter><City>0;Bonn</City></Filter></ListView>";
        // The command is escaped so that its semicolons reach the page inside the value.
        string sData = moApp.sRequest(sPath + "Name&FilterCmd=" + Uri.EscapeDataString("6;Mei;--1"), sBody);
        Assert.Contains("wfPage=\"2\"", sData);
        // The new Name condition is appended after the posted City condition, and Page=2 stays 2.
        Assert.Contains("wfFilter=\"<Filter><City>0;Bonn</City><Name>6;Mei;--1</Name></Filter>\"", sData);
        // RESET on City empties the whole filter, not only the City entry.
        sData = moApp.sRequest(sPath + "City&FilterCmd=RESET", sBody);
        Assert.Contains("wfFilter=\"<Filter></Filter>\"", sData);
    }

    [Fact]
    public void OrderColumnWithAStatementEndsTheSession()
    {
        string sPath = "ListViewData.aspx?ListView=lstMain&Page=1&OrderType=1&ClientID=";
        // A plain column name is accepted and echoed back as the order column.
        Assert.Contains("wfOrderCol=\"Name\"", moApp.sRequest(sPath + ClientID + "&OrderCol=Name", "<ListView/>"));

        // A copy of the session is used here because this request is expected to end the session
        // it runs under, and the shared one must stay.
        string sClientID = sCopySession("wf00000000-0000-0000-0000-000000000752", "");
        string sAnswer = moApp.sRequest(sPath + sClientID + "&OrderCol=" + Uri.EscapeDataString("Name;DELETE FROM tsUsers"), "<ListView/>");
        Assert.Contains("Illegal Database Command", sAnswer);
        // Afterwards the copied session's tsClients row is gone.
        Assert.False(DataMethods.gbDBExists(goSession(), "ClientID", "tsClients", "ClientID='" + sClientID + "'"));
    }

    [Fact]
    public void ChartDataPageSavesTheChartUnderItsID()
    {
        // Without a ChartID a new chart is saved, and the answer is "OK;" followed by its ID.
        string sAnswer = moApp.sRequest("ChartData.aspx?ClientID=" + ClientID + "&UserData=first");
        Assert.StartsWith("OK;", sAnswer);
        string sChartID = sAnswer.Substring(3);
        // Saving again under that ID returns the same answer, that is the same ID, so no second
        // chart is made.
        Assert.Equal(sAnswer, moApp.sRequest("ChartData.aspx?ClientID=" + ClientID + "&ChartID=" + sChartID + "&UserData=second"));
        // The stored ChartValues hold the latest UserData as a JSON property. int.Parse makes the
        // test fail on a non-numeric ID before the ID goes into the condition.
        Assert.Contains("\"sUserData\":\"second\"", DataMethods.gsGetDBValue(goSession(), "ChartValues", "tsAspChartValues", "ChartID=" + int.Parse(sChartID)));
    }

    [Fact]
    public void InfoViewShowsItsCaptionAndPage()
    {
        // AspSystemTestsList is seeded by WebApp with the caption "Offene Posten" and an empty
        // Edition.
        string sPage = moApp.sRequest("InfoView.aspx?ClientID=" + ClientID + "&Name=AspSystemTestsList");
        Assert.Contains("<nobr>Offene Posten</nobr>", sPage);
        // The frame's source carries the session ID and the view name on to the list page.
        Assert.Contains("src=\"/ie50/system/workplace/infoview/DefaultListViewMain.aspx?ClientID=" + ClientID + "&Name=AspSystemTestsList\"", sPage);
    }

    [Fact]
    public void InfoViewOfAnotherEditionOrUnknownIsNotShown()
    {
        // AspSystemTestsEdition is seeded with Edition 'P', and this session is refused it.
        // AspSystemTestsNone has no row at all.
        Assert.Contains("Sie haben keine Berechtigungen für diese Ansicht", moApp.sRequest("InfoView.aspx?ClientID=" + ClientID + "&Name=AspSystemTestsEdition"));
        Assert.Contains("InfoView AspSystemTestsNone nicht gefunden", moApp.sRequest("InfoView.aspx?ClientID=" + ClientID + "&Name=AspSystemTestsNone"));
    }

    [Fact]
    public void PhoneListViewDataPageAnswersTheList()
    {
        // The phone data page answers jQuery Mobile listview markup. The item with ID 1 comes from
        // AspSystemTestsLists.
        string sData = moApp.sRequest("phone/ListViewData.aspx?ClientID=" + ClientID + "&ListView=lstPhone&Page=0&PageSize=5");
        Assert.StartsWith("<ul data-role=\"listview\"  id=\"lstPhone\"", sData);
        Assert.Contains("<li wfItemID=\"1\" id=\"liItem_lstPhone\"", sData);
    }

    [Fact]
    public void PhoneDashboardListsOnlyViewsSwitchedOn()
    {
        // AspSystemTestsPhone is seeded with TaskPermission PhoneInfoView_Test, and its dashboard
        // item is not in the page.
        string sPage = moApp.sRequest("phone/Dashboard.aspx?ClientID=" + ClientID);
        Assert.Contains("/phone/jquery/jquery.mobile-1.4.5.min.js", sPage);
        Assert.Contains("<div id=\"dashboard\">", sPage);
        Assert.DoesNotContain("dashboardItemAspSystemTestsPhone", sPage);
    }

    [Fact]
    public void UploadWithoutAFileIsRefused()
    {
        // FileUpload.glAddFile stores nothing and gives 0 for a form that posts no file, or a file field with no file chosen.
        Assert.Equal("ERROR;", moApp.sRequest("Upload.aspx?ClientID=" + ClientID, "Name=75", null, "application/x-www-form-urlencoded").Trim());
        // The multipart body has one file field with an empty filename. Its boundary b79 matches
        // the content type, and Trim drops surrounding whitespace before the compare.
        Assert.Equal("ERROR;", moApp.sRequest("Upload.aspx?ClientID=" + ClientID, "--b79\r\nContent-Disposition: form-data; name=\"File\"; filename=\"\"\r\n" +
            "Content-Type: application/octet-stream\r\n\r\n\r\n--b79--\r\n", null, "multipart/form-data; boundary=b79").Trim());
    }

    /// <summary>
    /// Sets the seeded session's LastAccess to the current database time on its own connection,
    /// which is disposed after the update, then reads the session through ClientLogin. It runs on
    /// every call, so each request and each database check starts from a freshly used session.
    /// </summary>
    static ClientInfo goSession()
    {
        using (var cnn = dorrador.Sys.DataConnection.DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = dorrador.Sys.DataConnection.DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID='" + ClientID + "'", cnn);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }

    // A second session of the seeded user, with a security cookie when one is given.
    static string sCopySession(string sNewID, string sCookie)
    {
        // The seeded session's ClientInfo is used to run the statements.
        var oClientInfo = goSession();
        var oParams = new QueryParams();
        oParams.AddParam("NewID", sNewID);
        oParams.AddParam("Cookie", sCookie);
        oParams.AddParam("ClientID", ClientID);
        // Removes a row left under the new ID by an earlier run, which would otherwise clash with
        // the insert.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oParams);
        // Copies the seeded row's user and client data under the new ID, with LastAccess now and
        // ClientCookie set to the given value. An empty string means the copy has no cookie to
        // check.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsClients (ClientID,FirstAccess,LastAccess,UserInitials,ClientInfo,ClientCookie) " +
            "SELECT @NewID,FirstAccess,GETDATE(),UserInitials,ClientInfo,@Cookie FROM tsClients WHERE ClientID=@ClientID", oParams);
        return sNewID;
    }

    // web/ in a temporary folder with the built assemblies in bin, run by web/host on a free port;
    // the rows the tests open: the list handler's events and the info views.
    public class WebApp : IDisposable
    {
        /// <summary>
        /// A fresh folder for each fixture instance, named by a GUID without dashes.
        /// </summary>
        readonly string msRoot = Path.Combine(Path.GetTempPath(), "aspsystem" + Guid.NewGuid().ToString("N"));
        readonly Process moHost;
        readonly string msBase;

        public WebApp()
        {
            var oClientInfo = goSession();
            // Removes rows of an earlier run first, so the events are not registered twice.
            DataMethods2.glDBDelete(oClientInfo, "tsSysEvents", "BusinessTaskFullName='AspSystemTestsLists'");
            // Each entry is "publisher;event name", split on ';' into the two parameters.
            foreach (string sEvent in new[] { "DialogPageLoad;dorrador.FrontendSystem.AspSystem.DialogPage", "ListViewDataPage;dorrador.FrontendSystem.AspSystem.ListViewDataPage",
                "PhoneListViewDataPage;dorrador.FrontendSystem.AspMobileControls.PhoneListViewDataPage" })
            {
                var oParams = new QueryParams();
                oParams.AddParam("Publisher", sEvent.Split(';')[0]);
                oParams.AddParam("Name", sEvent.Split(';')[1]);
                // All three rows point at the same handler group AspSystemTestsLists, with
                // ActionCommand naming this test assembly.
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsSysEvents(EventPublisher,EventName,EventType,EventIndex,ActionType,ActionCommand,BusinessTaskFullName) " +
                    "VALUES (@Publisher,@Name,1,75,4,'Enterprise.Tests.CS','AspSystemTestsLists')", oParams);
            }
            // The info views are replaced by name prefix on every fixture start.
            DataMethods2.glDBDelete(oClientInfo, "tsInfoViews", "InfoViewName LIKE 'AspSystemTests%'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsInfoViews (InfoViewName,InfoViewCaption,Component,BusinessTask,Edition) VALUES " +
                "('AspSystemTestsList','Offene Posten','dorrador.FrontendSystem.AspSystem','dorrador.FrontendSystem.AspSystem.InfoViewListPage','')," +
                "('AspSystemTestsEdition','Umsatz','dorrador.FrontendSystem.AspSystem','dorrador.FrontendSystem.AspSystem.InfoView','P')");
            DataMethods2.glDBDelete(oClientInfo, "tsPhoneInfoViews", "InfoViewName='AspSystemTestsPhone'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsPhoneInfoViews (InfoViewName,Description,TaskPermission,PosID) VALUES ('AspSystemTestsPhone','Termine','PhoneInfoView_Test',1)");

            // Goes four folders up from the test binaries' folder to reach web/.
            string sWeb = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web");
            Directory.CreateDirectory(Path.Combine(msRoot, "bin"));
            // Copies every file except those under web/bin and web/host. Each file keeps its path
            // relative to web/, so sWeb/ie50/js/a.js lands at msRoot/ie50/js/a.js, because the
            // substring keeps the leading separator.
            foreach (string f in Directory.GetFiles(sWeb, "*", SearchOption.AllDirectories).Where(f => !f.StartsWith(Path.Combine(sWeb, "bin")) && !f.StartsWith(Path.Combine(sWeb, "host"))))
            {
                Directory.CreateDirectory(Path.GetDirectoryName(msRoot + f.Substring(sWeb.Length)));
                File.Copy(f, msRoot + f.Substring(sWeb.Length));
            }
            // A list screen (no part holds one): the list view that the handler below fills.
            File.WriteAllText(Path.Combine(msRoot, "ListView.aspx"), File.ReadAllText(Path.Combine(sWeb, "Dialog.aspx"))
                .Replace("</body>", "<wf:wfListView id=\"lstMain\" runat=\"server\" sDataPage=\"ListViewData.aspx\" />\n</body>"));
            // Copies the test output's assemblies into bin, leaving out the test platform and
            // runner assemblies.
            foreach (string f in Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Where(f => !Path.GetFileName(f).StartsWith("Microsoft.TestPlatform") && !Path.GetFileName(f).StartsWith("Microsoft.VisualStudio") && !Path.GetFileName(f).StartsWith("xunit.runner.visualstudio")))
                File.Copy(f, Path.Combine(msRoot, "bin", Path.GetFileName(f)));
            // The host program's assembly is placed in bin as host.exe, which the mono start below
            // runs.
            File.Copy(typeof(WebHost.Program).Assembly.Location, Path.Combine(msRoot, "bin", "host.exe"));

            // Port 0 lets the system pick a free loopback port. The listener is stopped again so
            // that the host can bind that port.
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            int port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            msBase = "http://127.0.0.1:" + port + "/";
            // Starts the host under mono with the port and the copied folder as its root.
            moHost = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(msRoot, "bin", "host.exe")}\" --port {port} --root \"{msRoot}\"") { UseShellExecute = false });
            // Polls Global.asax every 300 ms. sRequest returns error statuses as text, so only a
            // failed connection throws and retries here; after 60 s the exception escapes and the
            // fixture fails.
            for (var until = DateTime.Now.AddSeconds(60); ; Thread.Sleep(300))
                try { sRequest("Global.asax"); break; }
                catch (WebException) when (DateTime.Now < until) { }
        }

        // The answer's text, also for an error status; a session cookie when one is given; a body posted
        // as the content type given.
        public string sRequest(string sPath, string sBody = null, string sCookie = null, string sContentType = "text/xml")
        {
            // Refreshes the seeded session before each request.
            goSession();
            var req = (HttpWebRequest)WebRequest.Create(msBase + sPath);
            // Requests may wait up to 120 seconds.
            req.Timeout = 120000;
            if (sCookie != null) req.Headers.Add("Cookie", sCookie);
            // A body turns the request into a POST of UTF-8 bytes; without one it stays a GET.
            if (sBody != null)
            {
                req.Method = "POST";
                req.ContentType = sContentType;
                byte[] abBody = Encoding.UTF8.GetBytes(sBody);
                using (var s = req.GetRequestStream()) s.Write(abBody, 0, abBody.Length);
            }
            WebResponse resp;
            // An error status throws with a Response, which is read like a normal answer. A
            // WebException without a response, such as a refused connection, propagates; the
            // start-up poll relies on that.
            try { resp = req.GetResponse(); }
            catch (WebException ex) when (ex.Response != null) { resp = ex.Response; }
            using (resp)
            using (var r = new StreamReader(resp.GetResponseStream())) return r.ReadToEnd();
        }

        public void Dispose()
        {
            // The host is killed and awaited before its folder is deleted, so that the process has
            // ended when the folder goes.
            moHost.Kill();
            moHost.WaitForExit();
            Directory.Delete(msRoot, true);
            // The rows name this test assembly, which the web application does not hold.
            DataMethods2.glDBDelete(goSession(), "tsSysEvents", "BusinessTaskFullName='AspSystemTestsLists'");
        }
    }
}

// The screen's code for the list view of ListView.aspx and the lists of the data pages: columns on
// the dialog's load, columns and a row for each data page.
public class AspSystemTestsLists : ISysEvents2
{
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg) { }

    /// <summary>
    /// Acts only on the objects it recognises. A dialog page gets columns if it holds lstMain, a
    /// desktop list gets columns and one row, and a phone list gets one item.
    /// </summary>
    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
    {
        if (oParam is DialogPage oPage && oPage.goGetControl("lstMain") is wfListView oCtl) mAddCols(oCtl.oListView);
        if (oParam is AspListView oListView)
        {
            mAddCols(oListView);
            // Row ID "1" with values separated by ';' in column order: Name, then City.
            oListView.oRows.oAddRowValues("1", "Meier;Bonn");
        }
        // The phone list gets a single item with ID 1 and its text.
        if (oParam is mfListView oPhoneList) oPhoneList.oAddItem("1").sItemText = "Meier";
    }

    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg) { }

    /// <summary>
    /// Adds the Name and City columns, City captioned "Ort". Their order must match the values of
    /// the row added in OnBefore.
    /// </summary>
    static void mAddCols(AspListView oListView)
    {
        oListView.oCols.oAddCol("Name", "Name");
        oListView.oCols.oAddCol("City", "Ort");
    }
}
