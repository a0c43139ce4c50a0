using System.Data;
using dorrador.Sys.DataConnection;
using Xunit;

// 048 dorrador.Sys.DataConnection with a "pgsql:" server (db/setup.sh): the connection, command
// and parameters reach PostgreSQL through the SQL Server stand-in.
public class SqlServerStandInTests
{
    const string Conn = "Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise";

    [Fact]
    public void PgsqlServerIsReachedThroughTheStandIn()
    {
        using (var cnn = DBConnection.GetConnection(Conn))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("SELECT TOP 1 UserName FROM [tsUsers] WITH (NOLOCK) WHERE UserInitials=@User", cnn);
            var oParam = DBConnection.GetParameter("@User", SqlDbType.NVarChar, 3);
            oParam.Value = "ADM";
            cmd.Parameters.Add(oParam);
            Assert.Equal("Administrator", cmd.ExecuteScalar());
        }
        // PostgreSQL answers no SQL Server version query, so the code's fallback applies.
        Assert.Equal(70, DBConnection.GetDBVersion(Conn));
    }
}
