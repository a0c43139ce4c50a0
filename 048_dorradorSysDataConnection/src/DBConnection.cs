/*
 * Works out a numeric database version for a connection string and builds connections, commands
 * and parameters for SQL Server, or for SqlServer.StandInConnection when that type claims the
 * string. GetDBVersion tries an override in tdGeneralProperties, then the server's ProductVersion,
 * and can cache the result in MemoryCache.Default. GetCommand picks its command type from the
 * connection object it receives.
 */
namespace dorrador.Sys.DataConnection;

using System;
using System.Data.SqlClient;
using System.Runtime.Caching;

public class DBConnection
{

    public static int GetDBType()
    {
        return 0;
	}

	/// <summary>
	/// Always true, so GetConnection takes the Max Pool Size branch and never adds Pooling=no.
	/// </summary>
	public static bool bIsPooled { 
		get {
		  return true;
		}
	}
	
    public static int GetDBVersion(string sConn)
    {
		string wert="";
        System.Data.IDbConnection skv = SqlServer.StandInConnection.Handles(sConn) ? new SqlServer.StandInConnection(sConn) : new SqlConnection(sConn);
		bool offen = false;
		int lVersion = 0;
		bool bUseCache = false;
		
		// Cache benutzen?
		string sCacheKey="wfSysDataConnection_$_DBVersion_$_"+sConn;
		MemoryCache cache = MemoryCache.Default;
		object o = cache.Get("MF_UseGlobalMemoryCache");
		// Only the exact string "True" turns caching on; on a hit the stored int is returned
		// without opening a connection.
		if (o != null && o.ToString() == "True")
		{
			bUseCache = true;
			
			o = cache.Get(sCacheKey);
			if (o != null) return (int) o;
		}
		
		
		// Datenbanktyp ermitteln
	    try	{
			skv.Open();
			offen = true;
			
			String sSQL="select name from syscolumns where id = OBJECT_ID('tdGeneralProperties') and name='PropertyName'";
			System.Data.IDbCommand skdo0 = skv.CreateCommand(); skdo0.CommandText = sSQL;
			String PN=Convert.ToString(skdo0.ExecuteScalar());
			// The override is read only when tdGeneralProperties has a PropertyName column;
			// otherwise wert stays empty and lVersion stays 0.
			if (!String.IsNullOrEmpty(PN)) 
			{
				// überschriebene Versionsnumer ermitteln
				sSQL="Select PropertyValue From tdGeneralProperties Where PropertyName='SysOverwriteDBVersion'";
				System.Data.IDbCommand skdo = skv.CreateCommand(); skdo.CommandText = sSQL;
				wert=Convert.ToString(skdo.ExecuteScalar());
			}
			offen=false;
			skv.Close();
		
			// Versionsnummer
			if (!String.IsNullOrEmpty(wert)) lVersion = Convert.ToInt32(wert);
		} catch (Exception) {
	    	// Any failure here, including a non-numeric override, leaves lVersion at 0 so the
	    	// server version query below runs.
	    	if (offen) skv.Close();
			lVersion=0;
		}
		
		if (lVersion==0)
		{
			// Datenbanktyp ermitteln
		    try	{
				skv.Open();
				String sSQL = "SELECT CONVERT(nvarchar,SERVERPROPERTY('ProductVersion'))";
				System.Data.IDbCommand skdo1 = skv.CreateCommand(); skdo1.CommandText = sSQL;
				wert=Convert.ToString(skdo1.ExecuteScalar());
				
				skv.Close();
				
				// The first two characters choose the version, e.g. "15.0" gives "15" and then
				// 150. A single-digit major keeps its dot, as in "9.". A value shorter than two
				// characters throws, and the catch sets 70.
				if (!String.IsNullOrEmpty(wert)) wert = wert.Substring(0,2);
				switch (wert)
				{
					case "20":
						lVersion = 200;
						break;
					case "19":
						lVersion = 190;
						break;
					case "18":
						lVersion = 180;
						break;
					case "17":
						lVersion = 170;
						break;
					case "16":
						lVersion = 160;
						break;
					case "15":
						lVersion = 150;
						break;
					case "14":
						lVersion = 140;
						break;
					case "13":
						lVersion = 130;
						break;
					case "12":
						lVersion = 120;
						break;
					case "11":
						lVersion = 110;
						break;
					case "10":
						lVersion = 100;
						break;
					case "9.":
						lVersion = 90;
						break;
					case "8.":
						lVersion = 80;
						break;
					default: 
						lVersion=70;
						break;
				}
			} catch (Exception) {
				lVersion=70;
			}
		}
		
		// Add leaves an existing entry for the key untouched; a new entry expires ten minutes
		// after it is written.
		if (bUseCache) cache.Add(sCacheKey, lVersion, DateTime.Now.AddMinutes(10));
		return lVersion;
    }


    public static System.Data.IDbConnection GetConnection(String sConnection)
    {
		return GetConnection(sConnection,500);
	}
	
    public static System.Data.IDbConnection GetConnection(String sConnection,int lPoolSize)
    {
		if (bIsPooled) 
			sConnection = sConnection+";Max Pool Size="+lPoolSize.ToString();
		else
			sConnection += ";Pooling=no";
		
		// Appended before the connection type is chosen, so StandInConnection.Handles sees the
		// full string.
		sConnection += ";Integrated Security=false";
		if (SqlServer.StandInConnection.Handles(sConnection)) return new SqlServer.StandInConnection(sConnection);
	
        return new System.Data.SqlClient.SqlConnection(sConnection);
    }

    public static System.Data.IDbCommand GetCommand(string sCmd, System.Data.IDbConnection cnn)
    {
        // Any connection that is not a StandInConnection is cast to SqlConnection, so another
        // IDbConnection type throws here.
        System.Data.IDbCommand skv = cnn is SqlServer.StandInConnection s ? s.CreateCommand(sCmd) : new System.Data.SqlClient.SqlCommand(sCmd, (System.Data.SqlClient.SqlConnection)cnn);
		// 600 seconds for every command built here.
		skv.CommandTimeout = 600;
		return skv;
	}

    public static System.Data.IDataParameter GetParameter(string sParameter, System.Data.SqlDbType lType, int lSize)
    {
        return new System.Data.SqlClient.SqlParameter(sParameter, lType, lSize);
	}

    public static System.Data.IDataParameter GetParameter(string sParameter, System.Data.SqlDbType lType)
    {
        return new System.Data.SqlClient.SqlParameter(sParameter, lType);
    }
}
