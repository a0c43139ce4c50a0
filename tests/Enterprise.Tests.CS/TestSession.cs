using System.Data;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;

// The session that db/schema.sql holds as a successful login leaves it. LastAccess is refreshed
// first, so that the licence check does not take the session for timed out.
static class TestSession
{
    internal const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    internal static ClientInfo goSession(string sClientID = ClientID)
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = sClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(sClientID, "");
    }
}
