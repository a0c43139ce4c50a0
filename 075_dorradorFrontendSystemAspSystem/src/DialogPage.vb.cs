/*
 * Serves as the base page for dialog pages. On Load it resolves the client session from the
 * ClientID request value, checks the security cookie and the user, and initializes every framework
 * control in the tree. It then finds the page header control, raises before and after load events
 * around PageLoad, logs the call and checks an optional menu-tree permission. On PreRender it
 * pushes the title and script settings into the header and wires script handlers onto the
 * top-level body control. Most helpers and the header-backed properties forward to that header and
 * do nothing before Load has found it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Web.UI;
using dorrador.FrontendSystem.AspControls;
using dorrador.Sys.Data;
using dorrador.Sys.FileObjects;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using wfAspControls = dorrador.FrontendSystem.AspControls;
using wfAspTools = dorrador.FrontendSystem.AspTools;
using wfSysData = dorrador.Sys.Data;
using wfSysFile = dorrador.Sys.FileObjects;
using wfSysMain = dorrador.Sys.Main;
using wfSysPermissions = dorrador.Sys.Permissions;
using wfSysTools = dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspSystem
{
[System.ComponentModel.Designer("System.Web.UI.Design.ReadWriteControlDesigner")]
public class DialogPage : System.Web.UI.Page
{

    /// <summary>
    /// When true, which is the default, PreRender adds the standard scripts and the body's
    /// context-menu, key and click handlers.
    /// </summary>
    private bool mbUseDefaultSettings = true;

    private bool mbModalDialog;
    /// <summary>
    /// Set by the page, or switched on at PreRender when a list view control is found; it adds the
    /// resize script and the mouse handlers.
    /// </summary>
    private bool mbResizeObjects;
    /// <summary>
    /// Lets the "Shop" user open this page; otherwise Load transfers that user to the error page.
    /// </summary>
    private bool mbShopUserExternalPage;
    private string msTitle;
    /// <summary>
    /// Name of the default context menu; PreRender turns it into the body's onContextMenu call.
    /// </summary>
    private string msContextMenu;
    private string msTranslatedTitle;
    private string msOnLoad;
    private string msOnUnLoad;
    /// <summary>
    /// Set during Load, and null before that or when the page has no header control; in that case
    /// the forwarding members return null or do nothing.
    /// </summary>
    private wfAspControls.wfPageHeader moPageHeader;
    /// <summary>
    /// Menu-tree permission key checked at the end of Load; an empty value means no check.
    /// </summary>
    private string msMenuTreePermission;
    private string msAdditionalScript;
    /// <summary>
    /// Version passed with the link to the page's own script file when it is non-empty.
    /// </summary>
    private string msScriptVersion;
    /// <summary>
    /// Replaces the name derived from the class name when choosing the page script file.
    /// </summary>
    private string msPageName;

    // Events
    public delegate void PageLoadEventHandler();
    /// <summary>
    /// Raised during Load after the before-events and before the after-event, so handlers already
    /// have oClientInfo and the header.
    /// </summary>
    public event PageLoadEventHandler PageLoad;


    public string sTitle
    {
        get { return msTitle; }
        set { msTitle = value; }
    }

    public string sTranslatedTitle
    {
        get { return msTranslatedTitle; }
        set { msTranslatedTitle = value; }
    }

    public string sAdditionalScript
    {
        get { return msAdditionalScript; }
        set { msAdditionalScript = value; }
    }

    public string sOnLoad
    {
        get { return msOnLoad; }
        set { msOnLoad = value; }
    }
    public string sOnUnLoad
    {
        get { return msOnUnLoad; }
        set { msOnUnLoad = value; }
    }

    public bool bUseDefaultSettings
    {
        get { return mbUseDefaultSettings; }
        set { mbUseDefaultSettings = value; }
    }


    public bool bResizeObjects
    {
        get { return mbResizeObjects; }
        set { mbResizeObjects = value; }
    }

    public bool bModalDialog
    {
        get { return mbModalDialog; }
        set { mbModalDialog = value; }
    }

    public string sContextMenu
    {
        get { return msContextMenu; }
        set { msContextMenu = value; }
    }

    public string[] asTerms
    {
        get { if (moPageHeader == null) return null; else return moPageHeader.asTerms; }
        set { if (moPageHeader == null) return; moPageHeader.asTerms = value; }
    }

    public string[] asTranslatedTerms
    {
        get { if (moPageHeader == null) return null; else return moPageHeader.asTranslatedTerms; }
        set { if (moPageHeader == null) return; moPageHeader.asTranslatedTerms = value; }
    }

    public string[] asPageParams
    {
        get { if (moPageHeader == null) return null; else return moPageHeader.asPageParams; }
        set { if (moPageHeader == null) return; moPageHeader.asPageParams = value; }
    }


    public string sMenuTreePermission
    {
        get { return msMenuTreePermission; }
        set { msMenuTreePermission = value; }
    }

    public bool bShopUserExternalPage
    {
        get { return mbShopUserExternalPage; }
        set { mbShopUserExternalPage = value; }
    }

    public string sScriptVersion
    {
        get { return msScriptVersion; }
        set { msScriptVersion = value; }
    }

    public string sPageName
    {
        get { return msPageName; }
        set { msPageName = value; }
    }

    public void gAddStyleSheet(string sStylesheet, bool bGlobal = false)
    {
        if (moPageHeader == null) return;
        moPageHeader.gAddStyleSheet(sStylesheet, bGlobal);
    }

    public void gAddScriptLink(string sScriptSource, bool bGlobal = false)
    {
        gAddScriptLink(sScriptSource, bGlobal, "");
    }

    public void gAddScriptLink(string sScriptSource, bool bGlobal, string sScriptVersion)
    {
        if (moPageHeader == null) return;
        moPageHeader.gAddScriptLink(sScriptSource, bGlobal, sScriptVersion);
    }

    public void gAddFrontendEvent(string sEventName, int lEventType)
    {
        gAddFrontendEvent(sEventName, lEventType, "");
    }

    /// <summary>
    /// Uses the base type of the runtime page class as publisher, which is the code-behind class
    /// because ASP.NET compiles a page as a subclass of it.
    /// </summary>
    public void gAddFrontendEvent(string sEventName, int lEventType, string sDefaultFunction)
    {
        var sPublisherCtl = this.Page.GetType().BaseType.FullName;
        gAddFrontendEvent(sEventName, lEventType, sDefaultFunction, sPublisherCtl);
    }

    public void gAddFrontendEvent(string sEventName, int lEventType, string sDefaultFunction, string sEventPublisher)
    {
        if (moPageHeader == null) return;
        moPageHeader.gAddFrontendEvent(sEventPublisher, sEventName, lEventType, sDefaultFunction);
    }

    /// <summary>
    /// Only this overload records the menu as the page default, and only while bDefaultMenu is
    /// true; without a header nothing is recorded and null is returned.
    /// </summary>
    public wfAspTools.AspContextMenu goAddContextMenu(string sMenuName, string sData, string sDesc, bool bDefaultMenu = true)
    {
        if (moPageHeader == null) return null;
        if (bDefaultMenu) msContextMenu = sMenuName;
        return moPageHeader.goAddContextMenu(sMenuName, sData, sDesc);
    }

    public wfAspTools.AspContextMenu goAddContextMenu(string sMenuName, string sEntity, bool bSearch = false, bool bEdit = true, bool bMethods = true)
    {
        if (moPageHeader == null) return null;
        return moPageHeader.goAddContextMenu(sMenuName, sEntity, bSearch, bEdit, bMethods);
    }


    /// <summary>
    /// Marks the session so that gLogDialogCall skips logging; the flag is stored as -1, and
    /// nothing in this class clears it.
    /// </summary>
    public static void gLogDialogCallSkip(ClientInfo oClientInfo)
    {
        oClientInfo.oSessionCache.gbSetValue("DialogPage","LogCall","Skip",-1);
    }


    /// <summary>
    /// Writes one row to tsLogDialogCalls per call, controlled by the LogDialogCalls setting. A
    /// value of 0 disables logging, 1 or -1 logs hashed user and database names, 2 logs them as
    /// plain text, and any other value logs empty names.
    /// </summary>
    public static void gLogDialogCall(ClientInfo oClientInfo, System.Web.HttpRequest Request)
    {

        // Any non-zero skip flag, as set by gLogDialogCallSkip, ends the method here before the
        // setting is read.
        if (oClientInfo.oSessionCache.glGetValue("DialogPage","LogCall","Skip",0) != 0) return;

        int lOption;

        lOption = wfSysTools.DataTypeFunctions.glCInt(wfSysMain.Settings.gsGetSetting(oClientInfo, "LogDialogCalls", ""));
        if (lOption == 0) return;

        int LogID;

        LogID = RecordID.glGetNextRecordID(oClientInfo, "tsLogDialogCalls", wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData);

        // Keeps the last 255 characters of the path, so the file-name suffix checks below still
        // work for long paths.
        var sDialogURL = wfSysTools.StringFunctions.Right(Request.Path, 255);

        var sAddParams = "";
        var sUserName = "";
        var sDatabaseName = "";

        if (lOption == 1 || lOption == -1)
        {
            sUserName = oClientInfo.oClientProperties.sCurrentUser;
            sDatabaseName = oClientInfo.oClientProperties.get_sCurrentDatabase(false);

            //Hashen für DSGVO
            var oSHA256 = new System.Security.Cryptography.SHA256Managed();

            byte[] bData = System.Text.Encoding.UTF8.GetBytes(sUserName);
            byte[] bHashValue = oSHA256.ComputeHash(bData);
            sUserName = System.Convert.ToBase64String(bHashValue);

            bData = System.Text.Encoding.UTF8.GetBytes(sDatabaseName);
            bHashValue = oSHA256.ComputeHash(bData);
            sDatabaseName = System.Convert.ToBase64String(bHashValue);
        }

        if (lOption == 2)
        {
            sUserName = oClientInfo.oClientProperties.sCurrentUser;
            sDatabaseName = oClientInfo.oClientProperties.get_sCurrentDatabase(false);
        }

        // The suffix checks ignore case, and only one of them can match. For example,
        // GeneralEditList.aspx?EditName=Orders&PageIndex=2 logs "Orders 2", capped at 255
        // characters.
        if (sDialogURL.EndsWith("BaseEditMain.aspx", true, null))
        {
            sAddParams = wfSysTools.StringFunctions.Left(Request.QueryString["EditName"], 255);
        }

        if (sDialogURL.EndsWith("GeneralEditList.aspx", true, null))
        {
            sAddParams = wfSysTools.StringFunctions.Left(Request.QueryString["EditName"] + " " + Request.QueryString["PageIndex"], 255);
        }

        if (sDialogURL.EndsWith("ReportingPage.aspx", true, null))
        {
            sAddParams = wfSysTools.StringFunctions.Left(Request.QueryString["Report"], 255);
        }

        var oParams = new QueryParams();
        oParams.AddParam("LogID", LogID);
        oParams.AddParamDateTime("LogDate", DateTime.Now);
        oParams.AddParam("DatabaseName", sDatabaseName);
        oParams.AddParam("UserName", sUserName);
        oParams.AddParam("DialogURL", sDialogURL);
        oParams.AddParam("AddParams", sAddParams);

        // The values go in as parameters, so request text never becomes part of the SQL string.
        var sSQLString = "INSERT INTO tsLogDialogCalls(LogID,LogDate,DatabaseName,UserName,DialogURL,AddParams) VALUES(@LogID,@LogDate,@DatabaseName,@UserName,@DialogURL,@AddParams)";
        DataMethods2.glDBExecutePQ(oClientInfo, sSQLString, oParams, wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData);
    }


    /// <summary>
    /// Wires the lifecycle handlers here, so derived pages get them without registering anything.
    /// </summary>
    public DialogPage() : base()
    {

        this.Load += this.Page_Load;
        this.PreRender += this.Page_PreRender;
        this.LoadComplete += this.Page_LoadComplete;
        this.Disposed += this.Page_Disposed;

    }


    /// <summary>
    /// Session object for this request, set in Load and disposed in Page_Disposed.
    /// </summary>
    protected ClientInfo oClientInfo;
    protected string sClientID;

    /// <summary>
    /// The steps run in a fixed order: a no-cache UTF-8 response, client lookup, security checks,
    /// control setup, header lookup, load events, logging and the permission check. Each failed
    /// check calls Server.Transfer, which ends processing of this page, so later lines rely on
    /// oClientInfo being set.
    /// </summary>
    protected void Page_Load(object sender, System.EventArgs e)
    {

        bool bIsKeyUser = false;
        var sPageClassName = this.GetType().FullName;

        // The account registration page counts as a key user, which exempts it from the Shop-user
        // check below.
        if (StringFunctions.InStr(-1, sPageClassName, "ie50_useraccounts_register", true) != 0) bIsKeyUser = true;

        // Clears buffered output so that the headers and encoding set below apply to the whole
        // response.
        Response.Clear();

        Response.Expires        = -1;
        Response.CacheControl   = "no-cache";
        Response.AddHeader("Pragma", "no-cache");

        // 65001 is the UTF-8 code page, which matches the charset header.
        CodePage                = 65001;
        Response.Charset        = "utf-8";

        // Takes the query string first and falls back to the posted form field.
        this.sClientID              = Request.QueryString["ClientID"];
        if (sClientID.bIsNullOrEmpty()) this.sClientID = Request.Form["ClientID"];

        string sWebPageRoot = wfSysTools.DataTypeFunctions.gsCStr(Application["WebPageRoot"]);
        string sErrorPage;

        // Chooses the error page from the prefix of the compiled class name. For example,
        // ASP.phone_orders_aspx lower-cases to "asp.phone" and gets the phone page,
        // ASP.tab_list_aspx gets the tablet page, and every other page gets the re-login page.
        if (StringFunctions.LCase(StringFunctions.Left(sPageClassName, 9)) == "asp.phone")
            sErrorPage = sWebPageRoot + "/phone/errpage.aspx";
        else if (StringFunctions.LCase(StringFunctions.Left(sPageClassName, 8)) == "asp.tab_")
            sErrorPage = sWebPageRoot + "/tab/errpage.aspx";
        else
            sErrorPage = sWebPageRoot + "/ie50/System/Login/SysReLoginBackground.aspx";

        if (sClientID.bIsNullOrEmpty()) Server.Transfer(sErrorPage);

        oClientInfo                 = ClientLogin.goGetClientInfo(sClientID, wfSysTools.DataTypeFunctions.gsCStr(Application["AppName"]));
        if (oClientInfo == null) Server.Transfer(sErrorPage);
        oClientInfo.sAppName        = wfSysTools.DataTypeFunctions.gsCStr(Application["AppName"]);

        if (wfAspTools.ToolFunctions.gbCheckSecurityCookie(oClientInfo, Request) == false) Server.Transfer(sErrorPage);

        // The "Shop" user is sent to the error page unless the page is flagged as external or is
        // the registration page.
        if (bIsKeyUser == false && mbShopUserExternalPage == false && oClientInfo.oClientProperties.sCurrentUser == "Shop")
            Server.Transfer(sErrorPage);

        oClientInfo.sWebPageRoot    = sWebPageRoot;
        oClientInfo.sAppPath        = wfSysTools.DataTypeFunctions.gsCStr(Application["AppPath"]);
        oClientInfo.sDocPath        = wfSysTools.DataTypeFunctions.gsCStr(Application["DocPath"]);

        // Keeps the current request in the session cache under General/Request/Object for code
        // that has no direct access to it.
        oClientInfo.oSessionCache.gbSetValue("General","Request","Object",Request);

        // Only the exact value "on" marks the request as SSL.
        if (Request.ServerVariables["HTTPS"] == "on") oClientInfo.bSSLRequest = true;

        this.EnableViewState        = false;


        // Controls, including nested ones, get the client info before the header lookup and before
        // any load handler uses them.
        mInitControls(this.Controls, oClientInfo);

        moPageHeader                = moGetPageHeaderControl(this.Controls);

        string sPublisherCtl = Page.GetType().BaseType.FullName;

        // Before-events go to the page-specific publisher and then to Global; the after-event
        // below goes only to the page-specific publisher.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DialogPageLoad", sPublisherCtl, "", this);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DialogPageLoad", "Global", "", this);

        PageLoad?.Invoke();

        SysEvents.gbRaiseAfterEventObject(oClientInfo, "DialogPageLoad", sPublisherCtl, "", this);

        // Logging runs after the load handlers, so a handler can still call gLogDialogCallSkip for
        // this request.
        gLogDialogCall(oClientInfo, Request);

        //Permissions
        if (msMenuTreePermission.bIsNotNullOrEmpty())
        {
            // The check runs after the load handlers and the logging. On failure the translated
            // message is written and Response.End stops the page, so PreRender does not run.
            if (Permissions.gbCheckMenuTreePermission(oClientInfo, msMenuTreePermission) == false)
            {
                this.Response.Write(Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Seite."));
                this.Response.End();
            }
                
        }
    }

    /// <summary>
    /// Runs after Load and all control events, so settings changed during Load are included.
    /// </summary>
    protected void Page_PreRender(object sender, System.EventArgs e)
    {
        System.Web.UI.HtmlControls.HtmlGenericControl oBody = moGetBody();

        if (moPageHeader != null)
        {
            // Header values are copied here rather than in the setters, so the last value assigned
            // before rendering wins.
            moPageHeader.sTitle = msTitle;
            moPageHeader.sTranslatedTitle = msTranslatedTitle;
            moPageHeader.bModalDialog = mbModalDialog;
            moPageHeader.sAdditionalScript = msAdditionalScript;
        }

        //Default Settings
        if (mbUseDefaultSettings)
        {
            //Add wfSumWin.js
            gAddScriptLink("wfSumWin", true);

            //Add pagename.js
            if (msScriptVersion.bIsNotNullOrEmpty()) gAddScriptLink(msGetPageName() + ".js", false,msScriptVersion);
            else gAddScriptLink(msGetPageName() + ".js");

            //Add context menu
            if (oBody!=null)
            {
                // For example, msContextMenu "Orders" produces
                // onContextMenu="mOpenContextMenuOrders('');return(false)"; without a default
                // menu, the global handler decides.
                if (msContextMenu.bIsNotNullOrEmpty())
                {
                    oBody.Attributes.Add("onContextMenu", "mOpenContextMenu" + msContextMenu + "('');return(false)");
                }
                else oBody.Attributes.Add("onContextMenu", "return gbOnGlobalContextMenuHandler();");


                // Tablet mode gets no key or click handlers.
                if (oClientInfo.bTabletMode==false)
                {
                    //Click, Keydown
                    oBody.Attributes.Add("onKeyDown", "gWindowOnKeyDown()");
                    oBody.Attributes.Add("onClick","gWindowOnClick()");
                }
            }
        }


        //Add OnLoad Method
        if (msOnLoad.bIsNotNullOrEmpty() && oBody != null)
        {
            oBody.Attributes.Add("onLoad", msOnLoad);      
        }

        //Add OnUnLoad Method
        if (msOnUnLoad.bIsNotNullOrEmpty() && oBody != null)
        {
            oBody.Attributes.Add("onUnLoad", msOnUnLoad);
        }

        // An explicit true is kept; otherwise any wfListView anywhere in the tree turns resizing
        // on.
        if (!mbResizeObjects) mbResizeObjects = mbHasListViewControl(this.Controls);

        //Add OnResize Handler
        if (mbResizeObjects)
        {
            gAddScriptLink("wfAspResize", true);

            if (oBody != null)
            {
                oBody.Attributes.Add("onMouseDown", "gOnResizeMouseDown()");
                oBody.Attributes.Add("onMouseUp", "gOnResizeMouseUp()");
                oBody.Attributes.Add("onMouseMove", "gOnResizeMouseMove()");
            }
        }



        // A page that sets onLoad or onUnLoad without a top-level ctlbody control cannot get these
        // handlers attached, so the class name is logged.
        if ((msOnLoad.bIsNotNullOrEmpty() || msOnUnLoad.bIsNotNullOrEmpty()) && oBody==null) oClientInfo.LogSysEvent("Dialogpage Body-Ctl-Missing: " + GetType().Name);

    }

    /// <summary>
    /// Raises only the after-event for the page publisher; no Global event is raised here.
    /// </summary>
    protected void Page_LoadComplete(object sender, System.EventArgs e)
    {
        string sPublisherCtl = Page.GetType().BaseType.FullName;
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "DialogPageLoadComplete", sPublisherCtl, "", this);
    }


    /// <summary>
    /// The null check covers requests that ended before the session object was set, for example by
    /// an early transfer.
    /// </summary>
    protected void Page_Disposed(object sender, System.EventArgs e)
    {
        if (oClientInfo != null)
        {
            oClientInfo.Dispose();
            oClientInfo = null;
        }
    }

    /// <summary>
    /// Searches depth-first by ID, and returns null when nothing matches or when the first match is
    /// not a wfBaseControl.
    /// </summary>
    public wfAspControls.wfBaseControl goGetControl(string sControlID)
    {
        var oCtl = moGetControl(this.Controls, sControlID);
        return oCtl as wfAspControls.wfBaseControl;
    }

    /// <summary>
    /// Returns false when the ID is not found or the control is not an HtmlGenericControl.
    /// </summary>
    public bool gbSetControlAttribute(string sControlID, string sAttribute, string sValue)
    {
        var oCtl = moGetControl(this.Controls, sControlID);
        if (oCtl == null) return false;

        var oGenericCtl = (oCtl as System.Web.UI.HtmlControls.HtmlGenericControl);
        if (oGenericCtl == null) return false;
        oGenericCtl.Attributes.Add(sAttribute, sValue);
        return true;
    }



    /// <summary>
    /// Recurses through the whole tree, giving each wfBaseControl subclass the client info and the
    /// request; a parent is initialized before its children.
    /// </summary>
    private void mInitControls(ControlCollection oControls, ClientInfo oClientInfo)
    {
        if (oControls == null) return;

        foreach (Control oCtl in oControls)
        {
            // IsSubclassOf leaves out wfBaseControl itself, so only derived types are initialized.
            if (oCtl.GetType().IsSubclassOf(typeof(wfAspControls.wfBaseControl)))
            {
                (oCtl as wfAspControls.wfBaseControl).InitControl(oClientInfo, Request);
            }

            if (oCtl.HasControls()) mInitControls(oCtl.Controls, oClientInfo);
        }
    }


    /// <summary>
    /// Returns the first header found depth-first. Types are matched exactly, so a subclass of
    /// wfPageHeader is skipped unless it is the mobile header named below.
    /// </summary>
    private wfAspControls.wfPageHeader moGetPageHeaderControl(System.Web.UI.ControlCollection oControls)
    {
        if (oControls == null) return null;

        foreach (Control oCtl in oControls)
        {
            if (oCtl.GetType().Equals(typeof(wfAspControls.wfPageHeader)))
            {
                return (wfAspControls.wfPageHeader)oCtl;
            }

            // Named, not typed: the mobile controls (001) build on this assembly.
            if (oCtl.GetType().FullName == "dorrador.FrontendSystem.AspMobileControls.mfPageHeader")
            {
                // The cast requires the mobile header type to derive from wfPageHeader.
                return (wfAspControls.wfPageHeader)oCtl;
            }

            if (oCtl.HasControls())
            {
                wfAspControls.wfPageHeader oHeader = moGetPageHeaderControl(oCtl.Controls);
                if (oHeader != null) return oHeader;
            }
        }

        return null;
    }

    /// <summary>
    /// IDs are compared lower-cased, so "txtName" matches "TXTNAME"; the first match found
    /// depth-first wins.
    /// </summary>
    private System.Web.UI.Control moGetControl(ControlCollection oControls, string sControlID)
    {
        if (oControls == null) return null;

        foreach (Control oCtl in oControls)
        {
            if (StringFunctions.LCase(oCtl.ID) == StringFunctions.LCase(sControlID))
            {
                return oCtl;
            }

            if (oCtl.HasControls())
            {
                var oFoundCtl = moGetControl(oCtl.Controls, sControlID);
                if (oFoundCtl != null) return oFoundCtl;
            }
        }

        return null;
    }

    /// <summary>
    /// Matches the type exactly, as the header search does, so classes derived from wfListView do
    /// not turn on resizing.
    /// </summary>
    private bool mbHasListViewControl(System.Web.UI.ControlCollection oControls)
    {
        if (oControls == null) return false;

        foreach (Control oCtl in oControls)
        {
            if (oCtl.GetType().Equals(typeof(wfAspControls.wfListView)))
            {
                return true;
            }

            if (oCtl.HasControls())
            {
                bool bHasListView = mbHasListViewControl(oCtl.Controls);
                if (bHasListView == true) return true;
            }
        }

        return false;
    }

    /// <summary>
    /// For example, the runtime name ie50_sales_orderlist_aspx loses "_aspx", splits on underscores
    /// and gives "orderlist", so the page script is orderlist.js; a name without underscores is
    /// used whole.
    /// </summary>
    private string msGetPageName()
    {
        if (msPageName.bIsNotNullOrEmpty()) return msPageName;

        var sPage = this.GetType().Name;
        sPage = StringFunctions.Replace(sPage, "_aspx", "", true);
        var sPages = StringFunctions.Split(sPage, "_");
        return sPages[BasicFunctions.UBound(sPages)];
    }

    /// <summary>
    /// Looks only at the page's direct children, so a ctlbody nested in a form or placeholder is
    /// not found; the cast requires that control to be an HtmlGenericControl.
    /// </summary>
    private System.Web.UI.HtmlControls.HtmlGenericControl moGetBody()
    {
        if (this.Controls == null) return null;

        foreach (Control oCtl in this.Controls)
        {
            if (StringFunctions.LCase(oCtl.ID) == "ctlbody")
            {
                return (System.Web.UI.HtmlControls.HtmlGenericControl) oCtl;
            }
        }

        return null;
    }


}
}
