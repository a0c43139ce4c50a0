/*
 * Login helpers for the API. One opens a client session under fixed credentials, and the other two
 * replace plain-text passwords in tdApiConnections with the hashes that goCreateEDM checks.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.RestApi
{
	public class LoginMethods
	{
		/// <summary>
		/// Logs the failure and returns null when the client cannot be created; otherwise it
		/// initialises the login first.
		/// </summary>
		public static ClientInfo LoginToGlobalMf(string sAppName)
		{
			ClientInfo oClientInfo = ClientInfoMethods.goCreateClientInfo("Webshop", "<WEBSHOP_PASSWORD>", sAppName);
			if (oClientInfo == null)
			{
				BasicFunctions.LogSysEvent("Interner Fehler beim Anmelden des Portalusers", "dorrador",
					Sys.Tools.wfEnumEventLogEntryTypes.Information);
				return null;
			}
			
			ClientLogin.gbInitLogin(oClientInfo);
			return oClientInfo;
		}

		/// <summary>
		/// Hashes the stored password together with its LoginName, writes PasswordHash and clears
		/// Password. An empty password leaves the row untouched, and the method always returns
		/// true.
		/// </summary>
		public static bool gbCreatePwdHash(ClientInfo oClientInfo, int lApiConnectionID)
		{
			string sWhere = $"ApiConnectionID={lApiConnectionID}";
			string sPwd = DataMethods.gsGetDBValue(oClientInfo, "Password", "tdApiConnections",
				sWhere,"", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (sPwd.bIsNullOrEmpty()) return true;

			string sUser = DataMethods.gsGetDBValue(oClientInfo, "LoginName", "tdApiConnections",
				sWhere, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			sPwd = UserPwd.gsGetPWDHash(oClientInfo, sUser, sPwd);

			DataMethods2.glDBUpdate(oClientInfo, "tdApiConnections", "Password=NULL, PasswordHash="+sPwd.gs2Sql(), sWhere);

			return true;
		}

		/// <summary>
		/// Calls gbCreatePwdHash for every connection that still holds a non-empty plain password.
		/// </summary>
		public static bool gbCreatePwdHashes(ClientInfo oClientInfo)
		{
			FastRecordset rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "ApiConnectionID", "tdApiConnections", "Password IS NOT NULL AND Password<>'' ",
				"", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!rs.EOF)
			{
				gbCreatePwdHash(oClientInfo, rs[0].lValue);
				rs.MoveNext();
			}
			return true;
		}
	}
}
