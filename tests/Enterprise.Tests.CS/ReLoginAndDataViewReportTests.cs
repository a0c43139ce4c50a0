using dorrador.Sys.Data;
using Xunit;
using static TestSession;

// Pages of the web start: 075 DialogPage hands a page whose ClientID names no open session
// (unknown, or logged off when it expired) on to the re-login page,
// web/ie50/System/Login/SysReLoginBackground.aspx (a phone page to web/phone/errpage.aspx), as do
// the CMS and the web shop; 017's seeded data views printed by a SmartReport
// (071, ReportPrint.aspx) show the fields the view uses (tsUserDataViewFieldUsage), here all of the
// search history's, its computed description among them. Records are numbered 3690001 on.
public class ReLoginAndDataViewReportTests : IClassFixture<AspSystemTests.WebApp>
{
    const string OwnID = "wf00000000-0000-0000-0000-000000000381";
    const string ReLogin = "Ihre Sitzung ist abgelaufen. Bitte melden Sie sich neu an.";
    readonly AspSystemTests.WebApp moApp;

    public ReLoginAndDataViewReportTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    [Fact]
    public void PagesOfAnUnknownOrEndedSessionShowTheReLoginPage()
    {
        var oClientInfo = goSession();
        var oParams = new QueryParams();
        oParams.AddParam("NewID", OwnID);
        oParams.AddParam("ClientID", ClientID);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsClients (ClientID,FirstAccess,LastAccess,UserInitials,ClientInfo) " +
            "SELECT @NewID,FirstAccess,GETDATE(),UserInitials,ClientInfo FROM tsClients WHERE ClientID=@ClientID", oParams);
        Assert.Contains("var gsClientID = \"" + OwnID + "\"", moApp.sRequest("Dialog.aspx?ClientID=" + OwnID));

        // The session ends (as the automatic logoff removes an expired one): its pages go to the re-login.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oParams);
        string sPage = moApp.sRequest("Dialog.aspx?ClientID=" + OwnID);
        Assert.Contains(ReLogin, sPage);
        Assert.Contains("<a href=\"/Login.aspx\">", sPage);
        Assert.Contains(ReLogin, moApp.sRequest("ReportingPage.aspx?ClientID=wf-unknown&Report=Leadlists"));
        Assert.Contains(ReLogin, moApp.sRequest("BaseEditMain.aspx?ClientID=&EditName=ProductGroups&PageIndex=1", "RecordID=1", null, "application/x-www-form-urlencoded"));
        // A phone page goes to the phone's error page; the CMS and the web shop show the re-login page too.
        Assert.Contains(ReLogin, moApp.sRequest("phone/Dashboard.aspx?ClientID=" + OwnID));
        Assert.Contains(ReLogin, moApp.sRequest("CMS/CMS.aspx?ClientID=" + OwnID + "&SiteID=1&GroupID=1"));
        Assert.Contains(ReLogin, moApp.sRequest("Shop/Shop.aspx?ClientID=" + OwnID + "&Shop=14&Type=0&Language=D"));
    }

    [Fact]
    public void SearchHistoryViewIsPrintedWithItsFields()
    {
        var oClientInfo = goSession();
        mDelete(oClientInfo);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsEntitySearchHistory (SearchID, EntityName, UserName, SearchParams) VALUES " +
            "(3690001, 'Customers', 'ADM', '<Values><Name1>Haller</Name1><City>Ulm</City></Values>'), (3690002, 'Products', 'ADM', '<Values><ProductNumber>P-77</ProductNumber></Values>')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReports (ReportID, ReportDesc, ReportWidth, ReportHeight, ReportName) VALUES (3690001, 'Suchen', 210, 297, 'Suchen369')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportSections (SectionID, ReportID, SectionDesc, SectionHeight, PosIndex, SectionType, ParentSectionID, DataSource, IsMainDataSource, GUID) VALUES " +
            "(3690001, 3690001, 'Suchen', 0, 1, 5, 0, '1;1705', -1, 'sr-3690001'), (3690002, 3690001, 'Zeile', 6, 1, 7, 3690001, NULL, 0, 'sr-3690002')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFields (FieldID, SectionID, FieldType, FieldTop, FieldLeft, FieldWidth, FieldHeight, FieldDesc) VALUES " +
            "(3690001, 3690002, 2, 0, 0, 40, 6, 'Bereich'), (3690002, 3690002, 2, 0, 50, 100, 6, 'Suche')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportFieldProperties (FieldID, PropertyName, PropertyValue) VALUES " +
            "(3690001, 'DataField', 'EntitySearchHistory_EntityName'), (3690002, 'DataField', 'EntitySearchHistory_SearchDesc')");
        try
        {
            string sHtml = moApp.sRequest("system/reports/Main/ReportPrint.aspx?ClientID=" + ClientID + "&SmartReportID=3690001");
            Assert.Contains(">Customers</div>", sHtml);
            Assert.Contains(">Customers: Haller, Ulm</div>", sHtml);
            Assert.Contains(">Products: P-77</div>", sHtml);
        }
        finally
        {
            mDelete(oClientInfo);
        }
    }

    static void mDelete(ClientInfo oClientInfo)
    {
        DataMethods2.glDBDelete(oClientInfo, "tsEntitySearchHistory", "SearchID BETWEEN 3690001 AND 3690002");
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReportFieldProperties", "FieldID BETWEEN 3690001 AND 3690002");
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReportFields", "FieldID BETWEEN 3690001 AND 3690002");
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReportSections", "SectionID BETWEEN 3690001 AND 3690002");
        DataMethods2.glDBDelete(oClientInfo, "tdSmartReports", "ReportID=3690001");
    }
}
