/*
 * Checks how DBConnection builds a connection string from a pool size, what command it hands out,
 * and how GetDBVersion answers from the memory cache or falls back when no server answers.
 */
using System.Diagnostics;
using System.Runtime.Caching;
using dorrador.Sys.DataConnection;
using Xunit;

// 048 dorrador.Sys.DataConnection: the connection factory and the database version rules.
public class DataConnectionTests
{
    const string Conn = "Data Source=127.0.0.1;Initial Catalog=erp;User ID=sa;Password=x";

    [Fact]
    public void ConnectionGetsPoolSizeAndNoIntegratedSecurity()
    {
        // The pool size and "Integrated Security=false" are appended to the given string. Without
        // a size the pool is 500, and GetCommand binds the command to that connection with a
        // 600-second timeout.
        using (var cnn = DBConnection.GetConnection(Conn, 25))
            Assert.Equal(Conn + ";Max Pool Size=25;Integrated Security=false", cnn.ConnectionString);
        using (var cnn = DBConnection.GetConnection(Conn))
        {
            Assert.Contains(";Max Pool Size=500;", cnn.ConnectionString);
            var cmd = DBConnection.GetCommand("select 1", cnn);
            Assert.Same(cnn, cmd.Connection);
            Assert.Equal(600, cmd.CommandTimeout);
        }
    }

    [Fact]
    public void DbVersionIsTakenFromTheCacheWhenItIsOn()
    {
        // The extra Application Name gives a connection string, and so a cache key, that no other
        // test uses.
        string sConn = Conn + ";Application Name=cached";
        // The cache is consulted only while this flag holds "True". Both entries are removed in
        // finally so later tests see the cache as before.
        MemoryCache.Default.Set("MF_UseGlobalMemoryCache", "True", MemoryCache.InfiniteAbsoluteExpiration);
        MemoryCache.Default.Set("wfSysDataConnection_$_DBVersion_$_" + sConn, 150, MemoryCache.InfiniteAbsoluteExpiration);
        try
        {
            Assert.Equal(150, DBConnection.GetDBVersion(sConn));
        }
        finally
        {
            MemoryCache.Default.Remove("MF_UseGlobalMemoryCache");
            MemoryCache.Default.Remove("wfSysDataConnection_$_DBVersion_$_" + sConn);
        }
    }

    [Fact]
    public void DbVersionFallsBackTo70WhenNoServerAnswers()
    {
        var watch = Stopwatch.StartNew();
        // Port 1 and a two-second connect timeout make the connection fail quickly, and the
        // stopwatch bound checks that the fallback to 70 does not wait much longer.
        Assert.Equal(70, DBConnection.GetDBVersion("Data Source=127.0.0.1,1;Connect Timeout=2;User ID=sa;Password=x"));
        Assert.True(watch.ElapsedMilliseconds < 20000);
    }
}
