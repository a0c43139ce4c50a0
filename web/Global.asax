<%@ Application Language="C#" %>
<script runat="server">
// The values the pages read from Application (DialogPage, ProcessPage, Login.aspx): AppName (the
// registry key Options/<AppName> of the settings, empty for Options itself) and DocPath from
// Web.config's appSettings; the web root and the folder of the application from the running host.
void Application_Start(object sender, EventArgs e)
{
    Application["AppName"] = System.Configuration.ConfigurationManager.AppSettings["AppName"] ?? "";
    Application["DocPath"] = System.Configuration.ConfigurationManager.AppSettings["DocPath"] ?? "";
    Application["WebPageRoot"] = HttpRuntime.AppDomainAppVirtualPath.TrimEnd('/');
    Application["AppPath"] = HttpRuntime.AppDomainAppPath.TrimEnd('/', '\\');
    int lInterval = dorrador.Sys.Tools.DataTypeFunctions.glCInt(Environment.GetEnvironmentVariable("TIMER_SERVICE_INTERVAL")) * 1000;
    var oCulture = System.Globalization.CultureInfo.GetCultureInfo(((System.Web.Configuration.GlobalizationSection)System.Web.Configuration.WebConfigurationManager.GetSection("system.web/globalization")).Culture);
    mBuildShopCaches((string)Application["AppName"], (string)Application["AppPath"], (string)Application["DocPath"], oCulture);
    if (lInterval > 0) moTimer = new System.Threading.Timer(o => mTimer(lInterval, (string)Application["AppName"], (string)Application["AppPath"], (string)Application["DocPath"], oCulture), null, lInterval, -1);
}

// The shops' page caches (tdWebshopLanguages' HTML columns, which the shop's pages are written from):
// once at the start, for each shop with a language whose caches are empty (as a fresh database's
// seeded shops have them), the shop configuration's save (014 ASPShopConfigMain.gbSaveConfiguration,
// no dialog values) builds them, in the timer's session and the application's culture.
static void mBuildShopCaches(string sAppName, string sAppPath, string sDocPath, System.Globalization.CultureInfo oCulture)
{
    var oThreadCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
    System.Threading.Thread.CurrentThread.CurrentCulture = oCulture;
    dorrador.Sys.Data.ClientInfo oClientInfo = null;
    try
    {
        oClientInfo = dorrador.Sys.Data.ClientLogin.goGetClientInfo(System.Configuration.ConfigurationManager.AppSettings["TimerServiceClientID"], sAppName);
        if (oClientInfo == null) return;
        oClientInfo.sAppPath = sAppPath;
        oClientInfo.sDocPath = sDocPath;
        var rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT WebShopID", "tdWebshopLanguages", "HTMLHeaderCache IS NULL");
        for (; !rs.EOF; rs.MoveNext()) new dorrador.FrontendApp.Webshop.ASPWebshop.ASPShopConfigMain().gbSaveConfiguration(oClientInfo, rs["WebShopID"].lValue, null);
    }
    catch (Exception ex)
    {
        dorrador.Sys.Tools.BasicFunctions.LogSysEvent("ShopCaches :\r\n" + ex, "dorrador", dorrador.Sys.Tools.wfEnumEventLogEntryTypes.wfError);
    }
    finally
    {
        if (oClientInfo != null) oClientInfo.Dispose();
        System.Threading.Thread.CurrentThread.CurrentCulture = oThreadCulture;
    }
}

// The timer service (the program that ran the jobs of the TimerService/Timer rows): every
// TIMER_SERVICE_INTERVAL seconds (an environment variable, set by web/start.sh; no timer without
// it), after the run before it has ended, it raises TimerService/Timer (before, as its rows are)
// with the database's name, for the session of the appSetting TimerServiceClientID, taken as a page
// takes its session (behind the licence: a tick it refuses does nothing); the mail sync reads the
// run's start and TimerServiceMailDebugMessages from the session cache, and is asked to stop
// (CancelThread) when the application ends. Each tick runs under the application's culture
// (Web.config's globalization), which the work it starts takes on.
static System.Threading.Timer moTimer;
static dorrador.Sys.Data.ClientInfo moTimerClientInfo;

static void mTimer(int lInterval, string sAppName, string sAppPath, string sDocPath, System.Globalization.CultureInfo oCulture)
{
    System.Threading.Thread.CurrentThread.CurrentCulture = System.Threading.Thread.CurrentThread.CurrentUICulture = oCulture;
    dorrador.Sys.Data.ClientInfo oClientInfo = null;
    try
    {
        oClientInfo = dorrador.Sys.Data.ClientLogin.goGetClientInfo(System.Configuration.ConfigurationManager.AppSettings["TimerServiceClientID"], sAppName);
        if (oClientInfo == null) return;
        oClientInfo.sAppName = sAppName;
        oClientInfo.sAppPath = sAppPath;
        oClientInfo.sDocPath = sDocPath;
        oClientInfo.oSessionCache.gbSetValue("TimerService", "Time", "Start", DateTime.Now.ToString());
        oClientInfo.oSessionCache.gbSetValue("TimerService", "Mail", "DebugMessages", System.Configuration.ConfigurationManager.AppSettings["TimerServiceMailDebugMessages"]);
        moTimerClientInfo = oClientInfo;
        string sMsg = "";
        dorrador.Sys.Main.SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>" + oClientInfo.oClientProperties.get_sCurrentDatabase(false) + "</DBName></Params>", ref sMsg);
    }
    catch (Exception ex)
    {
        if (oClientInfo != null) oClientInfo.LogSysEvent(ex, "TimerService");
        else dorrador.Sys.Tools.BasicFunctions.LogSysEvent("TimerService :\r\n" + ex, "dorrador", dorrador.Sys.Tools.wfEnumEventLogEntryTypes.wfError);
    }
    finally
    {
        moTimerClientInfo = null;
        if (oClientInfo != null) oClientInfo.Dispose();
        if (moTimer != null) moTimer.Change(lInterval, -1);
    }
}

void Application_End(object sender, EventArgs e)
{
    var oTimer = moTimer;
    moTimer = null;
    if (oTimer != null) oTimer.Dispose();
    if (moTimerClientInfo != null) moTimerClientInfo.oSessionCache.gbSetValue("TimerService", "CancelThread", "Reason", 1);
}

// The portal's document links (/webportal/<portal>/documents/<id>/<file>, 080
// Toolfunctions.gsGetDocumentPortalPath) lead to the portal's document page; so do 009's links to
// the document output page (DocDocumentsT.gsGetDocumentLink), whose private documents it serves
// only to whom 009 allows them.
void Application_BeginRequest(object sender, EventArgs e)
{
    var m = System.Text.RegularExpressions.Regex.Match(Request.AppRelativeCurrentExecutionFilePath, "^~/webportal/[^/]+/documents/([0-9]+)/[^/]*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
    if (m.Success) Context.RewritePath("~/webportal/Document.aspx", "", "DocumentID=" + m.Groups[1].Value + "&" + Request.QueryString, false);
    else if (string.Equals(Request.AppRelativeCurrentExecutionFilePath, "~/ie50/base/documents/document_output.aspx", StringComparison.OrdinalIgnoreCase))
    {
        Context.Items["DocumentOutput"] = true;
        Context.RewritePath("~/webportal/Document.aspx", "", Request.QueryString.ToString(), false);
    }
}
</script>
