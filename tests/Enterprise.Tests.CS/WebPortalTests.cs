/*
 * Exercises the portal page classes both over HTTP and in process. The in-process tests open a
 * session with goSession, build a PortalInfo from a request object that carries only a query
 * string, and call WPPage.bInit before bDrawElement or bDrawElements so the page's element rows
 * are loaded first. Tests that change rows which other tests read (the portal's link flag,
 * permission rows, a document's type) put them back in finally blocks. The last test raises the
 * Documents data-source event directly with a DynamicObject holding PortalInfo, ElementID and a
 * one-column recordset, then reads the HideRecord property the handler leaves on it.
 */
using static TestSession;
using System.Data;
using System.Web;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 080 WebPortal.Base and the portal elements: a portal page (rows of tdWPPages, tdWPElements) makes
// its elements by their type's assembly and class and draws them; served by web/Portal.aspx.
// Data-source handlers are reached through tsSysEvents rows.
public class WebPortalTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// Session ID sent with every Portal.aspx request here; a request with a session ID that has no
    /// session gets the bare ERROR; answer instead of a page.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    readonly AspSystemTests.WebApp moApp;

    public WebPortalTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Passes 1 as the portal, the same portal ID whose tdWPPortals row the tests change, and puts
    /// the page parameters in the query string so no HTTP round trip is needed; an empty query
    /// gives a page with no selected document.
    /// </summary>
    static PortalInfo goPortal(ClientInfo oClientInfo, string sQuery)
    {
        return new PortalInfo(oClientInfo, 1, new HttpRequest("", "http://127.0.0.1/Portal.aspx", sQuery));
    }

    [Fact]
    public void PortalPageFromTheWebStartDrawsItsDocumentElements()
    {
        // Full round trip: the title, the image with its document address and the link's label and
        // anchor must all be in the rendered page; each address is checked only up to the colon,
        // so the port is left out of the check.
        string sPage = moApp.sRequest("Portal.aspx?ClientID=" + ClientID + "&PortalID=1&PageID=1&DocumentID=8001");
        Assert.Contains("<title>Start</title>", sPage);
        Assert.Contains("<img src=\"http://127.0.0.1:", sPage);
        // The double spaces between the attributes belong to the exact markup the image element
        // writes.
        Assert.Contains("/webportal/shop/documents/8001/8001.png\"  id=\"Logo\"  width=\"120\"  alt=\"Firmenlogo\" />", sPage);
        Assert.Contains("<label id=\"LogoLink_Label\">Download</label>", sPage);
        Assert.Contains("class=\"doclink\" href=\"http://127.0.0.1:", sPage);
        Assert.Contains(">Logo laden</a>", sPage);
        Assert.Equal("ERROR;", moApp.sRequest("Portal.aspx?ClientID=wf-no-session&PortalID=1&PageID=1"));
    }

    [Fact]
    public void PortalWithAbsoluteLinksDrawsTheDocumentsFullAddress()
    {
        var oClientInfo = goSession();
        // Setting the flag to -1 switches absolute links on; finally sets it back to 0 even when
        // an assertion fails, so the HTTP test still sees the host-with-port form.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPPortals SET UseAbsoluteLinks=-1 WHERE PortalID=1");
        try
        {
            var oPage = new WPPage();
            // Element 1 of page 1 is the image; with the flag on, its source starts with the
            // request's host and no port.
            Assert.True(oPage.bInit(goPortal(oClientInfo, "DocumentID=8001"), 1));
            var osHTML = new FastString();
            Assert.True(oPage.bDrawElement(osHTML, 1));
            Assert.StartsWith("<img src=\"http://127.0.0.1/", osHTML.sString);
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdWPPortals SET UseAbsoluteLinks=0 WHERE PortalID=1");
        }
    }

    [Fact]
    public void ElementOutsideTheVisitorsPermissionGroupsIsNotDrawn()
    {
        var oClientInfo = goSession();
        var oPage = new WPPage();
        // The page is initialised before the permission row exists, so the link still vanishes
        // only if permissions are read when drawing, not when loading.
        Assert.True(oPage.bInit(goPortal(oClientInfo, "DocumentID=8001"), 1));
        // The row for entity 5600, record 2 limits that record to the Partner group; after it, the
        // link element is left out while the image element is still drawn.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPRecordPermissions (EntityID,RecordID,PermissionGroup) VALUES (5600,2,'Partner')");
        try
        {
            var osHTML = new FastString();
            // All the page's elements are drawn into one buffer so both the presence of the image
            // and the absence of the link can be checked on it.
            Assert.True(oPage.bDrawElements(osHTML, 0));
            Assert.Contains("id=\"Logo\"", osHTML.sString);
            Assert.DoesNotContain("LogoLink", osHTML.sString);
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPRecordPermissions", "EntityID=5600 AND RecordID=2");
        }
    }

    [Fact]
    public void DocumentElementsDrawNothingWithoutADocumentOfTheirType()
    {
        var oClientInfo = goSession();
        var oPage = new WPPage();
        // With no DocumentID in the query the image element has nothing to show, yet bDrawElement
        // still returns true and writes nothing.
        oPage.bInit(goPortal(oClientInfo, ""), 1);
        var osHTML = new FastString();
        Assert.True(oPage.bDrawElement(osHTML, 1));
        Assert.Equal("", osHTML.sString);
        // A link document is no image.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdDocuments SET DocumentType=8002 WHERE DocumentID=8001");
        try
        {
            oPage.bInit(goPortal(oClientInfo, "DocumentID=8001"), 1);
            // The buffer from the first draw is reused; it is still empty, so the equality shows
            // the retyped document added nothing either.
            Assert.True(oPage.bDrawElement(osHTML, 1));
            Assert.Equal("", osHTML.sString);
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdDocuments SET DocumentType=8001 WHERE DocumentID=8001");
        }
        // bInit refuses page 99 and returns false.
        Assert.False(new WPPage().bInit(goPortal(oClientInfo, ""), 99));
    }

    [Fact]
    public void DocumentRecordHandlerHidesAPrivateDocumentTheVisitorMayNotSee()
    {
        var oClientInfo = goSession();
        // The suffix of the query parameter matches the ElementID put on the data source below.
        var oPortalInfo = goPortal(oClientInfo, "DocClause_ShowPrivate_7=1");
        var oDataSource = new DynamicObject();
        oDataSource.set_Prop("PortalInfo", oPortalInfo);
        oDataSource.set_Prop("ElementID", 7);
        // The recordset exposes DocumentID under the alias WPParamField.
        oDataSource.set_Prop("Recordset", DataMethods.grsGetDBRecordset(oClientInfo, "DocumentID AS WPParamField", "tdDocuments", "DocumentID=8002"));
        // This permission row limits document 8002 to the Partner group, which makes it the hidden
        // case.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPRecordPermissions (EntityID,RecordID,PermissionGroup) VALUES (6000,8002,'Partner')");
        try
        {
            // True only says the event went through; the handler's verdict is the HideRecord
            // property read next.
            Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "DataSourceRecord", "Documents", oDataSource));
            Assert.True(oDataSource.get_bProp("HideRecord", false));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWPRecordPermissions", "EntityID=6000 AND RecordID=8002");
        }
        // A document that is not private stays visible.
        var oPublic = new DynamicObject();
        oPublic.set_Prop("PortalInfo", oPortalInfo);
        oPublic.set_Prop("ElementID", 7);
        oPublic.set_Prop("Recordset", DataMethods.grsGetDBRecordset(oClientInfo, "DocumentID AS WPParamField", "tdDocuments", "DocumentID=8001"));
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "DataSourceRecord", "Documents", oPublic));
        Assert.False(oPublic.get_bProp("HideRecord", false));
    }
}
