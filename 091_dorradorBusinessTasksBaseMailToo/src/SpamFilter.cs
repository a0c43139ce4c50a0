/*
 * Event handler that moves newly saved incoming mails into the owner's spam folder. OnAfter reacts
 * only to the Mail/SaveInfo event. gbSpam decides by checking, in order, the owner's allowed
 * senders, blocked senders and blocked subject fragments in tdSpamFilter and tdSpamSubjectList.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;

using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public class SpamFilter : ISysEvents2
	{
		#region ISysEvents2 Members

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			int lMailID = DataTypeFunctions.glCInt(sParams);

			if (sPublisher != "Mail" || sEventName != "SaveInfo" || lMailID == 0)
				return;

			// oParam must be an EMail; otherwise the cast throws InvalidCastException.
			EMail oMail = (EMail)oParam;

			if (FolderFunctions.gbIsOutgoingFolder(oClientInfo, oMail.lFolderID))
				return;

			// gbSpam may replace oMail.sOwner with the folder owner, and the spam folder lookup
			// below uses that owner, so gbSpam must run first.
			if (gbSpam(oClientInfo, oMail))
			{
				int lFolderID;

				lFolderID = FolderFunctions.glGetSpecialFolder(oClientInfo, oMail.sOwner, FolderFunctions.FolderType.wfFolderSpam);

				if (oMail.lFolderID != lFolderID)
					oMail.gbMoveMail(oClientInfo, lFolderID);
			}
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
		}


		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		#endregion

		#region public: Functions
		public bool gbSpam(ClientInfo oClientInfo, EMail oMail)
		{
			string sWhere;
			string sOwner;
			QueryParams oParams;

			// An empty owner, or the owner "Shop", is replaced by the folder's owner and written
			// back to the mail. If no owner results, the mail is not treated as spam.
			if (string.IsNullOrEmpty(oMail.sOwner) || oMail.sOwner == "Shop")
				sOwner = FolderFunctions.gsGetFolderOwner(oClientInfo, oMail.lFolderID);
			else
				sOwner = oMail.sOwner;

			if (!string.IsNullOrEmpty(sOwner))
			{
				oMail.sOwner = sOwner;

				//positive Liste
				sWhere = "[Owner]=@Owner AND MailAddress=@Address AND Spam=@Spam";
				oParams = new QueryParams("Owner", sOwner);
				oParams.AddParamString("Address", oMail.sFrom);
				oParams.AddParamInt("Spam", 0);

				// A sender row with Spam 0 marks an allowed address. It makes the method return
				// false at once, skipping the blocked-sender and subject checks.
				if (DataMethods.gbDBExistsPQ(oClientInfo, "1",
					"tdSpamFilter",
					sWhere,
					oParams,
					PublicEnums.wfEnumDataSources.wfDataSourceData) == false)
				{
					//negative Liste
					oParams.AddParamInt("Spam", -1);

					if (DataMethods.gbDBExistsPQ(oClientInfo, "1",
						"tdSpamFilter",
						sWhere,
						oParams,
						PublicEnums.wfEnumDataSources.wfDataSourceData) == true)
					{
						return true;
					}

					//Subject-Liste
					sWhere = "[Owner]=@Owner AND CHARINDEX(Subject,@Subject) > 0";
					oParams = new QueryParams("Owner", sOwner);
					oParams.AddParamString("Subject", oMail.sSubject);

					if (DataMethods.gbDBExistsPQ(oClientInfo, "1",
						"tdSpamSubjectList",
						sWhere,
						oParams,
						PublicEnums.wfEnumDataSources.wfDataSourceData) == true)
						return true;
				}
			}

			return false;
		}
		#endregion
	}
}
