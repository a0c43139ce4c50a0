/*
 * Sends GET requests for entity sets through EntitySetController under an API login and checks
 * several behaviours. These are paging, a SmartReport filter parameter, which SmartReport sources
 * are served, filtering by connection settings and record permissions, the lock after wrong
 * passwords, and an empty answer from the web host without a login. xUnit builds a new instance
 * per test, so the constructor reseeds the address groups, API connection 9301 with its settings,
 * and the SmartReport source RAGruppen before every test. goGet makes a fresh session copy for
 * each call and sets the thread principal only for that call.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Threading;
using System.Web.Http;
using dorrador.BusinessTasks.Base.RestApi;
using dorrador.Sys.Data;
using Newtonsoft.Json.Linq;
using Xunit;

// 093 BusinessTasks.Base.RestApi: GET api/{entity set} through its controller as the web start's
// route reaches it, after the Basic authentication has logged the API in (a copy of the seeded
// session stands for that login, which the licence refuses here); the connection's login and
// settings from tdAPIConnections.
public class RestApiTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The seeded session that goSession refreshes and that every session copy in goGet is taken
    /// from.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    /// <summary>
    /// The shared web app fixture, used only to send a request without credentials.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public RestApiTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
        var oClientInfo = goSession();
        // Removing every RA group before inserting leaves exactly RA1 to RA3, which the paging,
        // filter and SmartReport counts rely on.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddressGroups WHERE AddressGroupName LIKE 'RA%'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddressGroups (AddressGroupName,AddressGroupDesc,AddressGroupTree) VALUES " +
            "('RA1','Handel','90001'),('RA2','Handwerk','90002'),('RA3','Industrie','90003')");
        // Recreating connection 9301 before each test means the failed logins of the
        // wrong-password test do not carry over to the others.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAPIConnections WHERE APIConnectionID=9301");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAPIConnectionSettings WHERE APIConnectionID=9301");
        var oParams = new dorrador.Sys.Data.QueryParams("Hash", UserPwd.gsGetPWDHash(oClientInfo, "apitest", "geheim"));
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdAPIConnections (APIConnectionID,LoginName,PasswordHash,Owner) VALUES (9301,'apitest',@Hash,'ADM')", oParams);
        // Only Addresses and SmartReportData are active here; the regulators test adds a Customers
        // setting itself.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAPIConnectionSettings (APIConnectionID,DataTypeDesc,Active) VALUES (9301,'Addresses',-1),(9301,'SmartReportData',-1)");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSmartReportSQLDataSource WHERE SourceName='RAGruppen'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSmartReportSQLDataSourceParams WHERE SourceName='RAGruppen'");
        // UseForApi -1 marks RAGruppen for the API; the doubled quotes inside the literal store
        // the clause as AddressGroupName LIKE 'RA%'.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportSQLDataSource (SourceName,UseForApi,SQLFields,SQLTables,SQLClause,SQLOrderBy,SQLGroupBy) VALUES " +
            "('RAGruppen',-1,'AddressGroupName AS Gruppe, AddressGroupDesc AS Bezeichnung','tdAddressGroups','AddressGroupName LIKE ''RA%''','AddressGroupName','')");
        // Ties the filter field Gruppe to the clause with the $Gruppe$ placeholder; the filter
        // test expects Gruppe eq 'RA3' to leave only RA3.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportSQLDataSourceParams (SourceName,ParamName,CtlType,AddClause) VALUES ('RAGruppen','Gruppe','TEXT','AddressGroupName=$Gruppe$')");
    }

    [Fact]
    public void EntitySetComesPaged()
    {
        // The assertions expect RA1 first in the set, so skipping one and taking two gives RA2 and
        // RA3 (Industrie). Since at least three groups exist, an odata.count of 2 is the page's
        // row count, not the total.
        JObject oBody = goGet("Adressgruppen?$skip=1&$top=2", "geheim");
        Assert.Equal(2, (int)oBody["odata.count"]);
        Assert.Equal("RA2", (string)oBody["value"][0]["PK_AdressgruppeKurz"]);
        Assert.Equal("Industrie", (string)oBody["value"][1]["AdressgruppeBeschreibung"]);
    }

    [Fact]
    public void SmartReportSourceTakesItsFilterParameter()
    {
        // The filter is URL-escaped; Bezeichnung is the alias that RAGruppen's SQLFields give
        // AddressGroupDesc.
        JObject oBody = goGet("SmartReportDataClass_RAGruppen?$filter=" + Uri.EscapeDataString("Gruppe eq 'RA3'"), "geheim");
        Assert.Single(oBody["value"]);
        Assert.Equal("Industrie", (string)oBody["value"][0]["Bezeichnung"]);
    }

    // The SmartReport sources are the entity sets that WebApiConfig/GetRegisteredClasses registers
    // (093 SmartReportSourcesEvent): only those marked for the API.
    [Fact]
    public void SmartReportSourceNotMarkedForTheApiIsNotServed()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSmartReportSQLDataSource WHERE SourceName='RAIntern'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSmartReportSQLDataSource (SourceName,UseForApi,SQLFields,SQLTables,SQLClause,SQLOrderBy,SQLGroupBy) VALUES " +
            "('RAIntern',0,'AddressGroupName AS Gruppe','tdAddressGroups','AddressGroupName LIKE ''RA%''','AddressGroupName','')");
        try
        {
            // RAIntern, with UseForApi 0, must be refused (goGet gives null), while RAGruppen
            // still returns its three RA rows.
            Assert.Null(goGet("SmartReportDataClass_RAIntern", "geheim"));
            Assert.Equal(3, ((JArray)goGet("SmartReportDataClass_RAGruppen", "geheim")["value"]).Count);
        }
        finally { DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdSmartReportSQLDataSource WHERE SourceName='RAIntern'"); }
    }

    // The central regulators (Zentralregulierer) are served only while the connection's Customers
    // setting is active, and only those whose customer the owner's record permissions allow.
    [Fact]
    public void RegulatorsAreServedOnlyForAnActiveSettingAndPermittedCustomers()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tdCentralTransactors WHERE TransactorID IN (9301,9302)", "DELETE FROM tdAPIConnectionSettings WHERE APIConnectionID=9301 AND DataTypeDesc='Customers'",
            "DELETE FROM tdCustomers WHERE CustomerID IN (9301,9302)", "DELETE FROM tsSecBaseData WHERE PropertyName='UseEntityPermissions'",
            "DELETE FROM tsSecRecordPermissions WHERE EntityID=1100 AND FieldName='CustomerGroup'", "DELETE FROM tsSecRecordDenyPermissionItems WHERE EntityID=1100 AND FieldName='CustomerGroup'" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, CustomerGroup) VALUES (9301, 'K-9301', 'OFFEN93'), (9302, 'K-9302', 'GESPERRT93')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCentralTransactors (TransactorID, TransactorCustomerID, TransactorName) VALUES (9301, 9301, 'Zentrale 93'), (9302, 9302, 'Gesperrt 93')");
        // The Customers setting starts at 0, so the first request must answer OK with an empty
        // value array; a refusal would make goGet return null and the indexer throw.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAPIConnectionSettings (APIConnectionID,DataTypeDesc,Active) VALUES (9301,'Customers',0)");
        try
        {
            Assert.Empty(goGet("Zentralregulierer", "geheim")["value"]);
            // Switching the setting to -1 and denying customer group GESPERRT93 to ADM on entity
            // 1100 should drop regulator 9302, whose customer 9302 is in that group, while 9301
            // stays.
            DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAPIConnectionSettings SET Active=-1 WHERE APIConnectionID=9301 AND DataTypeDesc='Customers'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecBaseData (PropertyName, PropertyValue) VALUES ('UseEntityPermissions', '-1')");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecRecordPermissions (EntityID, FieldName, UserName, UserType, CheckPermissions, CheckDenyPermissions) VALUES (1100, 'CustomerGroup', 'ADM', 0, 0, -1)");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecRecordDenyPermissionItems (EntityID, FieldName, UserName, UserType, FieldValue) VALUES (1100, 'CustomerGroup', 'ADM', 0, 'GESPERRT93')");
            JToken oRows = goGet("Zentralregulierer", "geheim")["value"];
            Assert.Contains(oRows, o => (string)o["Zentralregulierer"] == "Zentrale 93");
            Assert.DoesNotContain(oRows, o => (string)o["Zentralregulierer"] == "Gesperrt 93");
        }
        finally { foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s); }
    }

    [Fact]
    public void WrongPasswordsLockTheLoginForAWhile()
    {
        // Each wrong password gives a non-OK answer, and after three of them ErrCount on
        // connection 9301 reads 3.
        for (int i = 0; i < 3; i++) Assert.Null(goGet("Adressgruppen", "falsch"));
        Assert.Equal(3, DataMethods.glGetDBValue(goSession(), "ErrCount", "tdAPIConnections", "APIConnectionID=9301"));
        // Right after the three failures, even the right password is refused.
        Assert.Null(goGet("Adressgruppen", "geheim"));
    }

    [Fact]
    public void HostRefusesACallWithoutLogin()
    {
        // A request through the hosted app without credentials must come back as an empty string.
        Assert.Equal("", moApp.sRequest("api/Adressgruppen"));
    }

    // The controller's answer for the API user and password, null when refused.
    static JObject goGet(string sPath, string sPassword)
    {
        // The session copy is deleted and recopied from ClientID on every call, so each request
        // starts from a fresh session.
        string sSession = "wf00000000-0000-0000-0000-000000000093";
        var oClientInfo = goSession();
        var oParams = new dorrador.Sys.Data.QueryParams("NewID", sSession);
        oParams.AddParam("ClientID", ClientID);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oParams);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsClients (ClientID,FirstAccess,LastAccess,UserInitials,ClientInfo) " +
            "SELECT @NewID,FirstAccess,GETDATE(),UserInitials,ClientInfo FROM tsClients WHERE ClientID=@ClientID", oParams);

        var oIdentity = new BasicAuthenticationIdentity("apitest", sPassword) { sClientID = sSession };
        IPrincipal oBefore = Thread.CurrentPrincipal;
        Thread.CurrentPrincipal = new GenericPrincipal(oIdentity, null);
        try
        {
            // Only the part before '?' names the entity set; the query string stays on the request
            // URI, where paging and filter options are given.
            string sSet = sPath.Split('?')[0];
            var oController = new EntitySetController
            {
                Request = new HttpRequestMessage(HttpMethod.Get, "http://127.0.0.1/api/" + sPath),
                Configuration = new HttpConfiguration()
            };
            HttpResponseMessage oResponse = oController.Get(sSet);
            // Null for any non-OK status, so callers cannot tell a refused login from a refused
            // entity set.
            if (oResponse.StatusCode != HttpStatusCode.OK) return null;
            return JObject.FromObject(((ObjectContent)oResponse.Content).Value);
        }
        finally { Thread.CurrentPrincipal = oBefore; }
    }

    static ClientInfo goSession()
    {
        // LastAccess of the seeded session is refreshed over a direct connection before the
        // session is loaded, so ClientLogin.goGetClientInfo reads a session that has just been
        // used.
        using (var cnn = dorrador.Sys.DataConnection.DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            dorrador.Sys.DataConnection.DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID='" + ClientID + "'", cnn).ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }
}
