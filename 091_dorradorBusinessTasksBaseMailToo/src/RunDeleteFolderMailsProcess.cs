/*
 * Server process that deletes mails one by one. bGetItemList yields the mail IDs, either given
 * directly or taken from a folder. bOpenBatch copies the Complete flag into the shared oParams.
 * bProcessItem loads each mail and deletes it using that flag.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;

using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public class RunDeleteFolderMailsProcess : IServerProcess
	{
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			XmlDocument oXMLDoc;
			XmlNode oNode;
			int lMailFolderID = 0;

			oXMLDoc = new XmlDocument();
			oXMLDoc.loadXML(sParams);

			// An explicit MailIDs element takes priority over MailFolderID. When neither exists,
			// the folder ID stays 0 and is still passed to gsGetFolderMailIDs.
			oNode = oXMLDoc.selectSingleNode("//*/MailIDs");
			if (oNode != null)
				sItemList = oNode.text;
			else
			{
				oNode = oXMLDoc.selectSingleNode("//*/MailFolderID");
				if (oNode != null)
					lMailFolderID = DataTypeFunctions.glCInt(oNode.text);
				sItemList = dorrador.Sys.Email.FolderFunctions.gsGetFolderMailIDs(oClientInfo, lMailFolderID);
			}

			return true;
		}

		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			XmlDocument oXMLDoc;
			XmlNode oNode;

			oXMLDoc = new XmlDocument();
			oXMLDoc.loadXML(sParams);

			oNode = oXMLDoc.selectSingleNode("//*/Complete");
			if (oNode != null)
				oParams.set_Prop("Complete", DataTypeFunctions.gbCBool(oNode.text));

			return true;
		}

		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			return true;
		}

		/// <summary>
		/// Skips IDs that do not convert to a positive number and mails that fail to load. It
		/// returns true in every case, so the remaining items still run. Complete defaults to false
		/// when bOpenBatch did not set it in oParams.
		/// </summary>
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			EMail oMail;
			int lMailID;
			bool bCompletly;

			lMailID = DataTypeFunctions.glCInt(sItemID);
			if (lMailID > 0)
			{
				oMail = new EMail();
				if (oMail.gbLoadInfo(oClientInfo, lMailID))
				{
					bCompletly = oParams.get_bProp("Complete", false);
					oMail.gbDeleteInfo(oClientInfo, bCompletly, bCompletly, oClientInfo.oClientProperties.sCurrentUser, false, false);
				}
			}
			return true;
		}

		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			return true;
		}
	}
}
