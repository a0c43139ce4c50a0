/*
 * Empties a user's deleted-mail folder when that user logs out of the workplace, if the user has
 * turned on the AutoClearDeletedFolder mail setting. Only OnBefore does anything. It finds the
 * folder type flagged as deleted, then the mail folder of that type linked to the current user
 * through its User property. It then loads and deletes every mail listed in that folder. The other
 * two handlers are empty, and this handler never sets bCancel, so logout is never held back.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public class ClearDeletedFolder : ISysEvents
	{
		#region ISysEvents Members

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
		{
            // nothing to do...
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
        {
            // if user is logged out, cleanip mail deleted folder for user
            if (sPublisher == "Workplace" && sEventName == "Logout")
            {
                // The setting is read per user from the data source, keyed by the current user
                // name quoted with gsStr2Sql; false is the fallback value handed to the lookup.
                if (
                    DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='AutoClearDeletedFolder'  AND UserID=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), false, PublicEnums.wfEnumDataSources.wfDataSourceData)
               )
                {
                    // A single EMail object serves the whole loop: each pass loads the next mail
                    // into it and then deletes that loaded mail.
                    var oEMail = new EMail();
                    // get mailbox of actual user...
                    string sFolderType = DataMethods.gsGetDBValue(oClientInfo, "MailFolderTypeName", "tsMailFolderTypes", "Deleted=-1", "", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
                    // The folder type name comes from the system data source, and is then matched
                    // against the user's folders in the data source.
                    int lMailFolderID = DataMethods.glGetDBValue(oClientInfo, "tdMailFolders.MailFolderID", "tdMailFolders inner join tdMailFolderProperties on tdMailFolders.MailFolderID = tdMailFolderProperties.MailFolderID", "PropertyName='User'  AND PropertyValue=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + " AND tdMailFolders.MailFolderType=" + DataTools.gsStr2Sql(sFolderType), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // A result of 0 means the user has no folder of the deleted type, so the
                    // logout goes on with nothing removed.
                    if (lMailFolderID == 0) return;

                    Recordset rsMail = DataMethods.grsGetDBRecordset(oClientInfo, "MailID", "tdMailInfos", "FolderID="+lMailFolderID.ToString(), "", "" , PublicEnums.wfEnumDataSources.wfDataSourceData);
                    while (!rsMail.EOF)
                    {
                        oEMail.gbLoadInfo(oClientInfo, rsMail["MailID"].lValue);
                        oEMail.gbDeleteInfo(oClientInfo);
                        rsMail.MoveNext();
                    }
                }
            }
        }

		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
		{
            // nothing to do...
        }

		#endregion
	}
}
