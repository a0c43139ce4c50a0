using System;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
	/// <summary>
	/// The OAuth2 access token stored with a mail folder (folder property AccessToken), as the
	/// SASL XOAUTH2 answer ("user=..^Aauth=Bearer ..^A^A", base64); "" when none is stored.
	/// </summary>
	public class TokenService
	{
		private readonly DynamicObject moFolderInfo;

		public TokenService(ClientInfo oClientInfo, DynamicObject oFolderInfo)
		{
			moFolderInfo = oFolderInfo;
		}

		public string gsGetToken()
		{
			string sToken = moFolderInfo.get_sProp("AccessToken", "");
			if (sToken == "")
				return "";
			return Convert.ToBase64String(Encoding.ASCII.GetBytes("user=" + moFolderInfo.get_sProp("User", "") + "\u0001auth=Bearer " + sToken + "\u0001\u0001"));
		}
	}
}
