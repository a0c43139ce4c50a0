/*
 * Seeds API connection rows, record permissions and session copies in the database, then checks
 * three paths. The first is a GET of the web-shop products entity set through EntitySetController
 * under a Basic-authentication principal. The second reads the supplier-terms recordset directly
 * with a hand-built connection config, and the third saves the API connection dialog through
 * BaseUpdateData.gbBaseUpdate. Each test deletes the rows it writes before inserting them, so a
 * rerun starts from the same state; only the supplier-terms test also removes its rows afterwards.
 */
using static TestSession;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Threading;
using System.Web.Http;
using dorrador.BusinessTasks.Base.RestApi;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using Newtonsoft.Json.Linq;
using Xunit;
using QueryParams = dorrador.Sys.Data.QueryParams;

// 093: the web-shop products entity set (Webshopartikel) by its registration, for an API login
// whose Products setting is active; the API connection dialog's save (APIUpdate, tsBaseEditUpdates).
public class RestApiProductsAndConnectionTests
{
    [Fact]
    public void WebshopProductsEntitySetListsTheShopsProducts()
    {
        var oClientInfo = goSession();
        // Deleting the connection and its settings first means a rerun starts from exactly one
        // connection 3000001 with one Products setting.
        DataMethods2.glDBDelete(oClientInfo, "tdAPIConnections", "APIConnectionID=3000001");
        DataMethods2.glDBDelete(oClientInfo, "tdAPIConnectionSettings", "APIConnectionID=3000001");
        // The password is stored only as this hash of login name and password; the identity set on
        // the principal below carries the same pair.
        var oParams = new QueryParams("Hash", dorrador.Sys.Data.UserPwd.gsGetPWDHash(oClientInfo, "api30", "geheim30"));
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdAPIConnections (APIConnectionID,LoginName,PasswordHash,Owner) VALUES (3000001,'api30',@Hash,'ADM')", oParams);
        // Active -1 marks the setting as on; the support actions test shows that a setting of 0
        // yields no rows.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAPIConnectionSettings (APIConnectionID,DataTypeDesc,Active) VALUES (3000001,'Products',-1)");
        // The fixed session ID gets a copy of the current tsClients row, with the same user
        // initials and client info, so the request runs in its own session; the DELETE first makes
        // the copy repeatable.
        string sSession = "wf00000000-0000-0000-0000-000003000001";
        var oSession = new QueryParams("NewID", sSession);
        oSession.AddParam("ClientID", oClientInfo.sClientID);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oSession);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsClients (ClientID,FirstAccess,LastAccess,UserInitials,ClientInfo) " +
            "SELECT @NewID,FirstAccess,GETDATE(),UserInitials,ClientInfo FROM tsClients WHERE ClientID=@ClientID", oSession);

        // The previous principal is restored in finally, so later code on this thread does not run
        // as the API login even if Get throws.
        IPrincipal oBefore = Thread.CurrentPrincipal;
        Thread.CurrentPrincipal = new GenericPrincipal(new BasicAuthenticationIdentity("api30", "geheim30") { sClientID = sSession }, null);
        try
        {
            // The controller is built by hand with a request and an empty HttpConfiguration, so no
            // host or routing is involved and Get receives the entity set name directly.
            var oController = new EntitySetController { Request = new HttpRequestMessage(HttpMethod.Get, "http://127.0.0.1/api/Webshopartikel"), Configuration = new HttpConfiguration() };
            HttpResponseMessage oResponse = oController.Get("Webshopartikel");
            Assert.Equal(HttpStatusCode.OK, oResponse.StatusCode);
            // The content is an ObjectContent; turning its Value into a JObject gives the "value"
            // array of rows.
            var oBody = JObject.FromObject(((ObjectContent)oResponse.Content).Value);
            // Products 3000001 and 3000002 are not inserted by this test, so it expects them to
            // exist in the database already.
            Assert.Contains(oBody["value"], o => (int)o["FK_ArtikelID"] == 3000001);
            Assert.Contains(oBody["value"], o => (int)o["FK_ArtikelID"] == 3000002);
        }
        finally { Thread.CurrentPrincipal = oBefore; }
    }

    // The supplier terms (ArtikelLieferanten) of a product that the owner's record permissions
    // keep from him are not served.
    [Fact]
    public void SupplierTermsKeepToTheOwnersProductPermissions()
    {
        var oClientInfo = goSession();
        string[] asCleanUp = { "DELETE FROM tsSecBaseData WHERE PropertyName='UseEntityPermissions'", "DELETE FROM tsSecRecordPermissions WHERE EntityID=2000 AND FieldName='ProductGroup'",
            "DELETE FROM tsSecRecordDenyPermissionItems WHERE EntityID=2000 AND FieldName='ProductGroup'", "DELETE FROM tdProductSuppliers WHERE SupplierID=3000003",
            "DELETE FROM tdProducts WHERE ProductID IN (3000003,3000004)" };
        // The same cleanup list runs again in finally, so the global UseEntityPermissions switch
        // and the deny rows do not stay behind to restrict other tests.
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, ProductGroup) VALUES (3000003, 'P-3000003', 'OFFEN30'), (3000004, 'P-3000004', 'GESPERRT30')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductSuppliers (ProductID, SupplierID, ProductPurchaseNumber) VALUES (3000003, 3000003, 'L-3'), (3000004, 3000003, 'L-4')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecBaseData (PropertyName, PropertyValue) VALUES ('UseEntityPermissions', '-1')");
        // For user ADM, entity 2000 and field ProductGroup, the allow check is 0 and the deny
        // check is -1, and GESPERRT30 is the denied value. Product 3000004 in that group should
        // therefore be left out, while 3000003 in OFFEN30 stays.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecRecordPermissions (EntityID, FieldName, UserName, UserType, CheckPermissions, CheckDenyPermissions) VALUES (2000, 'ProductGroup', 'ADM', 0, 0, -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSecRecordDenyPermissionItems (EntityID, FieldName, UserName, UserType, FieldValue) VALUES (2000, 'ProductGroup', 'ADM', 0, 'GESPERRT30')");
        // the Products setting of an active connection owned by ADM, as the controller reads it
        var oConnectionConfig = new dorrador.Sys.Tools.DynamicObject();
        oConnectionConfig.set_Prop("Active", -1);
        // Owner ADM matches the user named in the permission rows above, which is what lets those
        // rows apply to this read.
        oConnectionConfig.set_Prop("Owner", "ADM");
        try
        {
            // Without a controller or login, only the config object and the query parameters
            // decide the result; the column comes back as strings, so the IDs are compared as
            // strings.
            string[] asProducts = gasColumn(new ArtikelLieferanten().goGetRecordset(oClientInfo, oConnectionConfig,
                new dorrador.BusinessTasks.Base.RestApi.QueryParams { bHeaderOnly = false }), "FK_ArtikelID");
            Assert.Contains("3000003", asProducts);
            Assert.DoesNotContain("3000004", asProducts);
        }
        finally { foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s); }
    }

    [Fact]
    public void ApiConnectionDialogChecksTheLoginAndHashesThePassword()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdAPIConnections", "APIConnectionID=3000002");
        // The row has a plain Password and no PasswordHash, so the non-empty hash checked at the
        // end must come from the save.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAPIConnections (APIConnectionID,LoginName,Password) VALUES (3000002,'api30b','Kx9#mPq2!vLr')");
        // The page's General save reads the table definition web/ shipped, as BaseEditMain.aspx gives it.
        var oUpdate = new BaseUpdateInfo { sEditName = "APIConnections", sRecordID = "3000002", sXmlOrigValues = "<Values></Values>",
            sAppPath = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "web"),
            sXmlNewValues = "<DlgParams><txtLoginname></txtLoginname><txtPassword>Kx9#mPq2!vLr</txtPassword></DlgParams>" };
        // The first save sends an empty txtLoginname, so gbBaseUpdate returns false and the error
        // text must mention Loginnamen.
        Assert.False(BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate));
        Assert.Contains("Loginnamen", oClientInfo.oErrors.sErrText());

        // A fresh session makes the second save start without the errors the failed save
        // collected.
        oClientInfo = goSession();
        oUpdate.sXmlNewValues = "<DlgParams><txtLoginname>api30b</txtLoginname><txtPassword>Kx9#mPq2!vLr</txtPassword></DlgParams>";
        // Passing the error text as the message shows why the save failed if it does.
        Assert.True(BaseUpdateData.gbBaseUpdate(oClientInfo, oUpdate), oClientInfo.oErrors.sErrText());
        // Only non-emptiness is checked: the save must fill PasswordHash for this row and an
        // apiDatabaseKey for the current database.
        Assert.NotEqual("", DataMethods.gsGetDBValue(oClientInfo, "PasswordHash", "tdAPIConnections", "APIConnectionID=3000002"));
        Assert.NotEqual("", DataMethods.gsGetDBValue(oClientInfo, "apiDatabaseKey", "tsDatabases", "DatabaseName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false))));
    }
}
