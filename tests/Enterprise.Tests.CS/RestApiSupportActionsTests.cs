/*
 * Checks the support case actions entity set for one API login. The test seeds an action type, a
 * group, two actions of one case and an active Service setting, reads the set through maoGet, then
 * switches the setting off and reads again. maoGet is also called by the opportunities test, with
 * its own login, password and session ID.
 */
using static TestSession;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Threading;
using System.Web.Http;
using dorrador.BusinessTasks.Base.RestApi;
using dorrador.Sys.Data;
using Newtonsoft.Json.Linq;
using Xunit;
using QueryParams = dorrador.Sys.Data.QueryParams;

// 093: the support case actions entity set (Supportfallaktionen, registered by name) lists the
// actions with their type and group for an API login whose Service setting is active; an inactive
// setting gives none.
public class RestApiSupportActionsTests
{
    /// <summary>
    /// Returns the rows of the response's "value" array, or an empty array for any non-OK status,
    /// so to callers a refused login looks the same as an empty set.
    /// </summary>
    internal static JToken[] maoGet(ClientInfo oClientInfo, string sEntitySet, string sLogin = "api308", string sPassword = "geheim308",
        string sSession = "wf00000000-0000-0000-0000-000003008001")
    {
        // Each request logs its session off, so every request gets a fresh copy of the test session.
        var oSession = new QueryParams("NewID", sSession);
        oSession.AddParam("ClientID", oClientInfo.sClientID);
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsClients WHERE ClientID=@NewID", oSession);
        // The copy takes user initials and client info from the caller's session and stamps
        // LastAccess with the current time.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsClients (ClientID,FirstAccess,LastAccess,UserInitials,ClientInfo) " +
            "SELECT @NewID,FirstAccess,GETDATE(),UserInitials,ClientInfo FROM tsClients WHERE ClientID=@ClientID", oSession);
        IPrincipal oBefore = Thread.CurrentPrincipal;
        // sClientID on the identity points the request at the session copy made above.
        Thread.CurrentPrincipal = new GenericPrincipal(new BasicAuthenticationIdentity(sLogin, sPassword) { sClientID = sSession }, null);
        try
        {
            var oController = new EntitySetController { Request = new HttpRequestMessage(HttpMethod.Get, "http://127.0.0.1/api/" + sEntitySet), Configuration = new HttpConfiguration() };
            HttpResponseMessage oResponse = oController.Get(sEntitySet);
            if (oResponse.StatusCode != HttpStatusCode.OK) return new JToken[0];
            return JObject.FromObject(((ObjectContent)oResponse.Content).Value)["value"].ToArray();
        }
        finally { Thread.CurrentPrincipal = oBefore; }
    }

    [Fact]
    public void SupportActionsEntitySetListsTheActionsWithTypeAndGroup()
    {
        var oClientInfo = goSession();
        foreach (string sSql in new[] {
            "DELETE FROM tdAPIConnections WHERE APIConnectionID=3008001", "DELETE FROM tdAPIConnectionSettings WHERE APIConnectionID=3008001",
            "DELETE FROM tdSupportCasePos WHERE PosID IN (3008001,3008002)", "DELETE FROM tdSupportCasePosTypes WHERE TypeID=3008001",
            "DELETE FROM tdSupportCasePosGroups WHERE PosGroupName='SG308'",
            "INSERT INTO tdSupportCasePosTypes (TypeID, TypeDesc) VALUES (3008001, 'Rückruf 308')",
            "INSERT INTO tdSupportCasePosGroups (PosGroupName, PosGroupDesc) VALUES ('SG308', 'Hotline 308')",
            "INSERT INTO tdSupportCasePos (PosID, CaseID, PosDate, PosType, PosDesc, PosState, PosGroup) VALUES " +
                "(3008001, 3008001, '2026-03-02', 3008001, 'Kunde angerufen', 0, 'SG308'), (3008002, 3008001, '2026-03-03', 3008001, 'Teil bestellt', 1, 'SG308')",
            "INSERT INTO tdAPIConnectionSettings (APIConnectionID,DataTypeDesc,Active) VALUES (3008001,'Service',-1)" })
            DataMethods2.glDBExecute(oClientInfo, sSql);
        var oParams = new QueryParams("Hash", UserPwd.gsGetPWDHash(oClientInfo, "api308", "geheim308"));
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdAPIConnections (APIConnectionID,LoginName,PasswordHash,Owner) VALUES (3008001,'api308',@Hash,'ADM')", oParams);

        // Filtering on case 3008001 keeps out actions of other cases in the database; both seeded
        // actions belong to this case.
        var aoRows = maoGet(oClientInfo, "Supportfallaktionen").Where(o => (int)o["FK_FallID"] == 3008001).ToArray();
        Assert.Equal(2, aoRows.Length);
        // The order asserted here has action 3008002 (PosState 1, shown as Erledigt) before
        // 3008001 (PosState 0, shown as Offen).
        Assert.Equal("Erledigt", (string)aoRows[0]["AktionsStatus"]);
        Assert.Equal("Offen", (string)aoRows[1]["AktionsStatus"]);
        // Type and group appear as descriptions: TypeID 3008001 becomes "Rückruf 308" and group
        // SG308 becomes "Hotline 308".
        Assert.All(aoRows, o => Assert.Equal("Rückruf 308", (string)o["Aktionstyp"]));
        Assert.All(aoRows, o => Assert.Equal("Hotline 308", (string)o["Aktionsgruppe"]));

        // With the Service setting at 0, the case's actions must be absent; because maoGet turns a
        // refused request into an empty array, the assertion holds whether the set is refused or
        // empty.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tdAPIConnectionSettings SET Active=0 WHERE APIConnectionID=3008001");
        Assert.DoesNotContain(maoGet(oClientInfo, "Supportfallaktionen"), o => (int)o["FK_FallID"] == 3008001);
    }
}
