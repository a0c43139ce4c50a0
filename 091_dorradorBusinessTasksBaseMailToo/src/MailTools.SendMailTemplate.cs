/*
 * Turns plain-text web addresses into HTML anchor tags, and sends stored mail templates. To send a
 * template, the code resolves the recipient, loads the template text, fills in placeholders,
 * appends the template's own TO/CC/BCC addresses, and picks a sender and outgoing folder. It then
 * hands the mail to gbSaveMail. The gbSendMailTemplate and glSendOrderAsMailWithPdf overloads each
 * add one defaulted argument and forward to the next, ending in versions that take a parameter
 * object. Sending raises two before-events, and the second one can replace the list of attached
 * document IDs.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Document;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public partial class MailTools
	{
		public static string gsGetURLReplace(string sHTML, bool bWithHTMLConvert)
		{
			string sHTMLBody = sHTML;
			if (bWithHTMLConvert)
				sHTMLBody = gsConvertMailText(sHTMLBody, true);

			// l is the 1-based position where the next search starts, and p is the start of the
			// link found. iOffset is how many characters the inserted markup has added to
			// sHTMLBody so far, so a position found in sHTML can be mapped into sHTMLBody.
			int l = 1;
			bool complete = false;
			int p = 0;
			int iOffset = 0;
			while (!complete)
			{
				int HTTPS = StringFunctions.InStr(l, sHTML, "https://", true);
				int HTTP = StringFunctions.InStr(l, sHTML, "http://", true);
				int WWW = StringFunctions.InStr(l, sHTML, "www.", true);
				bool noProtocol = false;
				if (WWW > 0 && (WWW < HTTPS || HTTPS < 1) && (WWW < HTTP || HTTP < 1))
				{
					p = WWW;
					noProtocol = true;
				}
				else if ((HTTPS > 0) && (HTTPS < HTTP || HTTP < 1))
				{
					p = HTTPS;
				}
				else
				{
					// When nothing was found, HTTP is 0, so p becomes 0 and the else branch below
					// ends the loop.
					p = HTTP;
				}

				if (p > 0)
				{
					//links mit vorgestellten Zeichen filtern
					bool bOk = false;
					if (noProtocol)
					{
						//ist Link ganz am Anfang?
						if (p > 2)
						{
							//ist Link direkt nach vorherigen URL?
							if (StringFunctions.LCase(StringFunctions.Mid((sHTML), p - 2, 2)) == StringFunctions.vbCrLf())
							{
								bOk = true;
							}
						}
						if (bOk == false)
						{
							//ist Link direkt nach Leerzeichen?
							if (p > 1)
							{
								if (StringFunctions.LCase(StringFunctions.Mid(sHTML, p - 1, 1)) == " ")
								{
									bOk = true;
								}
							}
						}
						if (bOk == false)
						{
							//Link am Anfang?
							if (p == 1)
							{
								bOk = true;
							}
						}
					}
					else
					{
						bOk = true;
					}
					if (bOk)
					{
						//ENDE der URL suchen
						l = StringFunctions.InStr(p + 1, sHTML, " ", true);
						int l2 = StringFunctions.InStr(p + 1, sHTML, StringFunctions.vbCrLf(), true);
						// l = Len + 1 makes the Mid below take everything from p to the last
						// character.
						if (l2 == 0 && l == 0) l = StringFunctions.Len(sHTML) + 1;
						else if ((l2 > 0 && l2 < l) || l == 0) l = l2;

						// An empty or inverted range is skipped without any replacement.
						if (l > p)
						{
							string sLink = StringFunctions.Mid((sHTML), p, l - p);
							if (sLink.bIsNotNullOrEmpty())
							{
								//vor das WWW ein HTTP:// setzen
								string sHref = "<A HREF = ";
								if (noProtocol) sHref += "http://";
								sHref = sHref + sLink + " target=_new>" + sLink + "</A>";
								sHTMLBody = StringFunctions.ReplaceFirst(sHTMLBody, sLink, sHref, true, p + iOffset);
								//ADD ReplacementOffset!!!
								iOffset = iOffset + (StringFunctions.Len(sHref) - StringFunctions.Len(sLink));
							}
						}
					}

					if (noProtocol) l = p + 1;
					else l = p + 9;
				}
				else complete = true;
			}

			return sHTMLBody;

		}

		private static Dictionary<int, string> mGetLinks(string sMessage)
		{
			Dictionary<int, string> retval = new Dictionary<int, string>();
			Regex regURL = new Regex(@"((https?)\://|www.)[A-Za-z0-9\.\-]+(/[A-Za-z0-9\?\&\=;\+!'\(\)\*\-\._~%]*)*", RegexOptions.IgnoreCase);
			MatchCollection matches = regURL.Matches(sMessage);
			foreach (Match m in matches)
			{
				// Guards against adding the same key twice; the first match at a given index is
				// kept.
				if (!retval.ContainsKey(m.Index))
				{
					retval.Add(m.Index, m.Value);
				}
			}
			return retval;
		}

		/// <summary>
		/// Ersetzt Links mit HTML-Tag HREF
		/// </summary>
		/// <param name="sMessage"></param>
		/// <returns></returns>
		public static string gsURLReplace(string sMessage)
		{
			// Links go into the dictionary in ascending match order. The running offset below is
			// only correct if they are processed in that same order.
			Dictionary<int, string> dictLinks = mGetLinks(sMessage);
			int iAddedChars = 0;
			foreach (int pos in dictLinks.Keys)
			{
				string s = dictLinks[pos];
				string sReplace = "<A HREF = ";
				if (s.StartsWith("www.", StringComparison.OrdinalIgnoreCase)) {
					sReplace += "http://";
				}
				sReplace = sReplace + s + " target=_new>" + s + "</A>";

				sMessage = StringFunctions.ReplaceFirst(sMessage, s, sReplace, true, pos + iAddedChars);
				// Every earlier replacement shifts the later links right by the markup length
				// minus the link length. Adding that difference keeps each start position aligned
				// with the changed sMessage.
				iAddedChars += sReplace.Length - s.Length;
			}
			return sMessage;
		}

		/// <summary>
		/// Versendet Vorlage an Kunden oder an bestimmten Empfaenger (sToEMail)
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lTemplateID"></param>
		/// <param name="lAddressID"></param>
		/// <param name="lContactID"></param>
		/// <param name="sDefaultFrom"></param>
		/// <returns></returns>
		public static bool gbSendMailTemplate(ClientInfo oClientInfo, int lTemplateID, int lAddressID, int lContactID, string sDefaultFrom)
		{
			// An empty sToEMail makes the full overload use the address resolved from lAddressID,
			// lContactID and lCustomerID.
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, "");
		}

		/// <summary>
		/// Versendet Vorlage an bestimmten Empfaenger (sToEMail)
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="lTemplateID"></param>
		/// <param name="lAddressID"></param>
		/// <param name="lContactID"></param>
		/// <param name="sDefaultFrom"></param>
		/// <returns></returns>
		public static bool gbSendMailTemplate(ClientInfo oClientInfo, int lTemplateID, int lAddressID, int lContactID, string sDefaultFrom, string sToEMail)
		{
			// Null placeholder arrays mean that no placeholder replacement takes place.
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, sToEMail, null, null);
		}

		public static bool gbSendMailTemplate(ClientInfo oClientInfo,
											int lTemplateID,
											int lAddressID,
											int lContactID,
											string sDefaultFrom,
											string sToEMail,
											string[] asPlaceHolders,
											string[] asPlaceHolderContents)
		{
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, sToEMail, asPlaceHolders, asPlaceHolderContents, "");
		}

		public static bool gbSendMailTemplate(ClientInfo oClientInfo,
											int lTemplateID,
											int lAddressID,
											int lContactID,
											string sDefaultFrom,
											string sToEMail,
											string[] asPlaceHolders,
											string[] asPlaceHolderContents,
											string sDocIDs)
		{
			// Defaults the priority to normal.
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, sToEMail, asPlaceHolders, asPlaceHolderContents, sDocIDs, wfEnumImportance.mifNormal);
		}

		public static bool gbSendMailTemplate(ClientInfo oClientInfo,
											int lTemplateID,
											int lAddressID,
											int lContactID,
											string sDefaultFrom,
											string sToEMail,
											string[] asPlaceHolders,
											string[] asPlaceHolderContents,
											string sDocIDs,
											wfEnumImportance lPriority)
		{
			// Empty CC and BCC lists only get addresses if the template defines any.
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, sToEMail, asPlaceHolders, asPlaceHolderContents, sDocIDs, lPriority, "", "");
		}


		public static bool gbSendMailTemplate(ClientInfo oClientInfo,
											int lTemplateID,
											int lAddressID,
											int lContactID,
											string sDefaultFrom,
											string sToEMail,
											string[] asPlaceHolders,
											string[] asPlaceHolderContents,
											string sDocIDs,
											wfEnumImportance lPriority,
											string sCC,
											string sBCC)
		{
			// Passes an empty forced language on to gsGetTemplateText.
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, sToEMail, asPlaceHolders, asPlaceHolderContents, sDocIDs, lPriority, sCC, sBCC, string.Empty);
		}


		public static bool gbSendMailTemplate(ClientInfo oClientInfo,
											int lTemplateID,
											int lAddressID,
											int lContactID,
											string sDefaultFrom,
											string sToEMail,
											string[] asPlaceHolders,
											string[] asPlaceHolderContents,
											string sDocIDs,
											wfEnumImportance lPriority,
											string sCC,
											string sBCC,
											string sForceLanguage)
		{
			// A customer ID of 0 is passed into the recipient lookup.
			return gbSendMailTemplate(oClientInfo, lTemplateID, lAddressID, lContactID, sDefaultFrom, sToEMail, asPlaceHolders, asPlaceHolderContents, sDocIDs, lPriority, sCC, sBCC, sForceLanguage, 0);
		}


		public static bool gbSendMailTemplate(ClientInfo oClientInfo,
											int lTemplateID,
											int lAddressID,
											int lContactID,
											string sDefaultFrom,
											string sToEMail,
											string[] asPlaceHolders,
											string[] asPlaceHolderContents,
											string sDocIDs,
											wfEnumImportance lPriority,
											string sCC,
											string sBCC,
											string sForceLanguage,
											int lCustomerID)
		{
			// Fields of SendMailTemplateParams not set here, such as sFixFrom, lReturnFolderID,
			// lReturnMailID and sMailType, keep their default values.
			return gbSendMailTemplate(
				oClientInfo,
				new SendMailTemplateParams
				{
					lTemplateID = lTemplateID,
					lAddressID = lAddressID,
					lContactID = lContactID,
					lCustomerID = lCustomerID,
					sDefaultFrom = sDefaultFrom,
					sToEMail = sToEMail,
					asPlaceHolders = asPlaceHolders,
					asPlaceHolderContents = asPlaceHolderContents,
					sDocIDs = sDocIDs,
					lPriority = lPriority,
					sCC = sCC,
					sBCC = sBCC,
					sForceLanguage = sForceLanguage
				}
			);
		}


		/// <summary>
		/// Core template send. It returns the result of gbSaveMail, or false for null params. The
		/// new mail ID and folder ID are written back into oSendParams through the ref arguments of
		/// gbSaveMail.
		/// </summary>
		public static bool gbSendMailTemplate(ClientInfo oClientInfo, SendMailTemplateParams oSendParams)
		{
			// Returns before any event is raised or any data is read.
			if (oSendParams == null) return false;

			
			DynamicObject oDynObj = new DynamicObject();
			oDynObj.set_Prop("SendParams", oSendParams);

			// The first before-event gets the params object before any template or address data is
			// read.
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BaseMailTools", "SendMailTemplate", "", oDynObj);

			//Mailparameter aus Template holen
			string sUserName = "", sResult;

			bool bSaveMail = false;

			var oTo = new EMailAddress
			{
				lAddressID = oSendParams.lAddressID,
				lContactID = oSendParams.lContactID,
				lCustomerID = oSendParams.lCustomerID
			};

			// Fills the recipient's address and alias from the address, contact and customer IDs.
			// Its sAddress is used below when no explicit recipient is given.
			oTo.SetEMail(oClientInfo);
			oTo.SetEMailAlias(oClientInfo);
			string sExtraBCC = "";

			//Template aus Datenbank lesen 
			sResult = gsGetTemplateText(oClientInfo, oSendParams.lTemplateID, oTo, ref sUserName, ref sExtraBCC, string.Empty, false, oSendParams.sForceLanguage);

			//Plathholder Ersetzen wenn welche vorhanden sind.
			if (oSendParams.asPlaceHolders != null)
			{
				try
				{
					// Each placeholder is replaced in both the template text and sUserName, which
					// gsGetTemplateText filled through ref. If the contents array is shorter than
					// the placeholder array, the exception is swallowed. Replacements made before
					// that point remain, and later placeholders stay unreplaced.
					for (var iIndex = 0; iIndex <= BasicFunctions.UBound(oSendParams.asPlaceHolders); iIndex++)
					{
						string sPlaceholder = oSendParams.asPlaceHolders[iIndex];
						// Null or empty placeholders are skipped, since replacing an empty string
						// would be meaningless.
						if (sPlaceholder.bIsNotNullOrEmpty())
						{
							sResult = StringFunctions.Replace(sResult, sPlaceholder, oSendParams.asPlaceHolderContents[iIndex], false);
							sUserName = StringFunctions.Replace(sUserName, sPlaceholder, oSendParams.asPlaceHolderContents[iIndex], false);
						}
					}
				}
				catch (Exception) { }
			}


			var oTOs = new Collection();
			var oCCs = new Collection();
			var oBCCs = new Collection();


			string sTO = "";
			string sCC = oSendParams.sCC;
			string sBCC = oSendParams.sBCC;
			
			sTO = oSendParams.sToEMail;
			//Empfänger muß entweder zugeordneter Kunde, Adresse oder Kunde2 sein oder dieser muß als Original Empfänger direkt an Mail angehängt sein
			if (sTO.bIsNullOrEmpty())
				sTO = oTo.sAddress;
			else 
				if (StringFunctions.InStr(-1, sTO, "$,$", true) < 1) //oOriginalEMailReceiver - den kann man nicht überprüfen
					sTO = sTO + "$,$" + oSendParams.lAddressID + "$,$" + oSendParams.lContactID + "$,$0$,$0$,$";
			
			//Alle EMails aus Template holen
			gbGetTemplateAdresses(oClientInfo, oSendParams.lTemplateID, ref oTOs, ref oCCs, ref oBCCs);

			//Template-Adressen an Empfänger, CC und BCC anhängen
			foreach (EMailAddress sEMail in oTOs)
			{
				// A semicolon is added only when the list is already non-empty, so there is never
				// a leading separator.
				if (sTO.bIsNotNullOrEmpty()) sTO += ";";
				sTO += sEMail.sAddress;
			}
			foreach (EMailAddress sEMail in oCCs)
			{
				if (sCC.bIsNotNullOrEmpty()) sCC += ";";
				sCC += sEMail.sAddress;
			}
			foreach (EMailAddress sEMail in oBCCs)
			{
				if (sBCC.bIsNotNullOrEmpty()) sBCC += ";";
				sBCC += sEMail.sAddress;
			}

			//Sender anlegen
			string sFrom = string.Empty, sFromAlias = string.Empty, sMailTemplateFrom = string.Empty;

			//MailAbsender aus Template holen		
			if (oSendParams.lTemplateID > 0 && oSendParams.sFixFrom.bIsNullOrEmpty())
			{
				// The template's own sender is only read when there is a template and no fixed
				// sender. Its alias is read only when that sender is non-empty, and is applied
				// further down.
				sMailTemplateFrom = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + oSendParams.lTemplateID, "", wfEnumDataSources.wfDataSourceData);
				if (!string.IsNullOrEmpty(sMailTemplateFrom))
				{
					sFrom = sMailTemplateFrom;
					sFromAlias = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFromAlias", "tdMailTemplates", "MailTemplateID=" + oSendParams.lTemplateID, "", wfEnumDataSources.wfDataSourceData);
				}
			}

			// Fallback order for the sender: template sender, then sFixFrom, then sDefaultFrom.
			if (sFrom.bIsNullOrEmpty()) sFrom = oSendParams.sFixFrom.bIsNullOrEmpty() ? oSendParams.sDefaultFrom : oSendParams.sFixFrom;
			string sCurrUser = oClientInfo.oClientProperties.sCurrentUser;
			// sFrom and sExtraBCC are passed by ref and may be changed. A return value of 0 means
			// that no outgoing folder was found for this user and sender.
			int lOutboxID = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sCurrUser, ref sFrom, ref sExtraBCC);
			if (lOutboxID == 0)
			{
				//V3.2.Webshop
				if (oSendParams.lTemplateID > 0 && !string.IsNullOrEmpty(sFrom)) {
					// Looks for any outgoing folder whose EMail property equals the sender. If one
					// exists but was not returned for this user, a task is raised to explain this.
					int lFolderID = DataMethods.glGetDBValue(oClientInfo, "f.MailFolderID", "tdMailFolders f inner join tdMailFolderProperties p on f.MailFolderID=p.MailFolderID", "f.MailFolderType='mfOutgoing' AND p.PropertyName='EMail' AND p.PropertyValue=" + sFrom.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
					if (lFolderID > 0) {
						string sCurrentUser = oClientInfo.oClientProperties.sCurrentUser;
						// Sends made as the "shop" user assign the task to the user returned by
						// gsGetAdminUser instead.
						if (sCurrentUser.ToLower() == "shop") {
							sCurrentUser = gsGetAdminUser(oClientInfo);
						}
						if (!string.IsNullOrEmpty(sCurrentUser)) {
							// An open task of type 2 with the same folder command, user and
							// creator already exists, so a second one is not created.
							int lTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", "tsTasks", "TaskDone=0 AND TaskType=2 AND TaskCommand='IncomeFolders;" + lFolderID + "' AND UserName=" + sCurrentUser.gs2Sql() + " AND CreatorName=" + sCurrUser.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
							var oTask = new dorrador.BusinessTasks.Base.General.Task();
							if (lTaskID == 0) {
								string sFolderName = DataMethods.gsGetDBValue(oClientInfo, "MailFolderDesc", "tdMailFolders", "MailFolderID=" + lFolderID, "", wfEnumDataSources.wfDataSourceData);
								
								string sOwner = DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + lFolderID, "", wfEnumDataSources.wfDataSourceData);
								string sOwnerName = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials=" + sOwner.gs2Sql(), sOwner, wfEnumDataSources.wfDataSourceData);

								string sTemplateName = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateName", "tdMailTemplates", "MailTemplateID=" + oSendParams.lTemplateID, "", wfEnumDataSources.wfDataSourceData);

								// The $1 to $5 markers are replaced after translation, so the
								// translated text must keep them.
								string sTaskText = Dictionary.gsTranslate(oClientInfo, "Mailvorlage '$1' konnte von User '$2' nicht mit dem Absender '$3' versendet werden, da das Ausgangspostfach dem Benutzer '$4' zugeordnet ist. Das Ausgangspostfach '$5' bitte im Dialog 'Postfächer' auf 'Öffentlich' stellen.");
								sTaskText = sTaskText.Replace("$1", sTemplateName);
								sTaskText = sTaskText.Replace("$2", sCurrUser);
								sTaskText = sTaskText.Replace("$3", sFrom);
								sTaskText = sTaskText.Replace("$4", sOwnerName);
								sTaskText = sTaskText.Replace("$5", sFolderName);

								oTask.gbNew(oClientInfo);
								oTask.oMember.set_Prop("UserName", sCurrentUser);
								oTask.oMember.set_Prop("TaskDesc", Dictionary.gsTranslate(oClientInfo, "Fehler bei Mailversand"));
								oTask.oMember.set_Prop("TaskText", sTaskText);
								oTask.oMember.set_Prop("TaskDate", DateTime.Today);
								oTask.oMember.set_Prop("TaskDueDate", DateTime.Now);
								oTask.oMember.set_Prop("TaskType", 2);
								oTask.oMember.set_Prop("TaskCommand", "IncomeFolders;" + lFolderID);
								oTask.oMember.set_Prop("CreatorName", sCurrUser);
								oTask.glSave(oClientInfo, false, false);
							}
							else {
								//aktualisieren wenn nicht von Heute
								if (oTask.gbLoad(oClientInfo, lTaskID)) {
									// An existing task only gets a new due date when its TaskDate
									// is not today. TaskDate itself is not changed.
									if (oTask.oMember.get_dtProp("TaskDate", new DateTime()) != DateTime.Today) {
										oTask.oMember.set_Prop("TaskDueDate", DateTime.Now);
										oTask.glSave(oClientInfo, false, false);
									}
								}
							}
						}
					}
				}
				
				// Next fallback: the current user's default address, unless a fixed sender is set.
				// The folder lookup is then repeated.
				if (oSendParams.sFixFrom.bIsNullOrEmpty())
					sFrom = EMailAddress.GetDefaultEMail(oClientInfo, sCurrUser);
				lOutboxID = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sCurrUser, ref sFrom, ref sExtraBCC);
				if (lOutboxID == 0)
				{
					var oUserMail = new EMailAddress();
					oUserMail.SetClientInfoAddress(oClientInfo, sCurrUser);
					

					// Last folder attempt uses the user's own address. It replaces sFrom only when
					// a folder is found and no fixed sender is set.
					if (oUserMail.bValid)
					{
						lOutboxID = FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sCurrUser, ref oUserMail.sEMail, ref sExtraBCC);
						if (lOutboxID != 0 && oSendParams.sFixFrom.bIsNullOrEmpty())
							sFrom = oUserMail.sAddress;
					}
				}
				
				// When no folder was found at all, the mail keeps lOutboxID 0, and the sender
				// becomes the global default address unless a fixed sender is set.
				if (lOutboxID == 0 && oSendParams.sFixFrom.bIsNullOrEmpty())
					sFrom = MailDefaultProperties.gsGetMailDefaultProperty(oClientInfo, "ALL", "DefaultOutgoingEMail");
			}
			// A folder ID set by the caller takes priority; the outgoing folder is used only when
			// none was given.
			if (lOutboxID > 0 && oSendParams.lReturnFolderID == 0)
			{
				oSendParams.lReturnFolderID = lOutboxID;
			}
			string sContactType = "";
			string sContactTopic = "";
			string sContactDesc = "";
			string sResult2 = "";
			// The contact fields are filled only when the template has CreateContact set. A
			// missing template or an unset flag passes empty strings to gbSaveMail.
			Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "CreateContact,ContactDesc,ContactResult,ContactTopic,ContactType", "tdMailTemplates", "MailTemplateID=" + oSendParams.lTemplateID, "", "", wfEnumDataSources.wfDataSourceData);
			if (!oRs.EOF)
			{
				if (oRs["CreateContact"].bValue)
				{
					sContactDesc = oRs["ContactDesc"].sValue;
					sContactType = oRs["ContactType"].sValue;
					sResult2 = oRs["ContactResult"].sValue;
					sContactTopic = oRs["ContactTopic"].sValue;
				}
			}

			string sDocIDs = oSendParams.sDocIDs;
			// reference-docs
			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "DocumentID", "tdDocumentReferences", "TypeID=24 AND ReferenceID=" + oSendParams.lTemplateID, "", "", wfEnumDataSources.wfDataSourceData);
			// Appends the template's referenced document IDs to the caller's list, separated by
			// commas. Example: "12" with references 30 and 31 becomes "12,30,31".
			while (!oRs.EOF)
			{
				if (sDocIDs.bIsNotNullOrEmpty()) sDocIDs += ",";
				sDocIDs += oRs[0].lValue;
				oRs.MoveNext();
			}

			bool bMailDeliveryNotification = false,
					bMailReadReceipt = false,
					bSenderMailDeliveryNotification = false,
					bSenderMailReadReceipt = false;
			// Reads the delivery-notification and read-receipt flags with ID 0 and passes them on
			// to gbSaveMail.
			mGetDeliveryNotificationOptions(oClientInfo, 0, ref bMailDeliveryNotification, ref bMailReadReceipt, ref bSenderMailDeliveryNotification, ref bSenderMailReadReceipt);

			oDynObj = new DynamicObject();
			oDynObj.set_Prop("SendParams", oSendParams);
			oDynObj.set_Prop("DocIDs", sDocIDs);
			// The second before-event sees the final document list. Handlers may replace it,
			// because DocIDs is read back on the next line.
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "BaseMailTools", "SendMailTemplate2", "", oDynObj);

			sDocIDs = oDynObj.get_sProp("DocIDs", "");
			
			// The alias is applied only when the sender is still the template sender (compared
			// without case) and is not already in the "$,$" form. A sender replaced by a fallback
			// therefore keeps no template alias.
			if (!string.IsNullOrEmpty(sFromAlias)
				&& string.Equals(sFrom, sMailTemplateFrom, StringComparison.CurrentCultureIgnoreCase)
				&& !sFrom.Contains("$,$")
				)
			{
				var oFromMail = new EMailAddress(sFrom, sFromAlias);
				sFrom = oFromMail.sAddress;
			}

			//Mail in Datenbank schreiben, Dokumente werden auch angelegt.
			bSaveMail = gbSaveMail(oClientInfo,
											 ref oSendParams.lReturnMailID,
											 ref oSendParams.lReturnFolderID,
											 sFrom,
											 sTO,
											 sCC,
											 sBCC,
											 sUserName,
											 sResult,
											 0, true, sContactDesc, sContactType, sContactTopic, sResult2,
											 sDocIDs,
											 oSendParams.lPriority, 0, 0, wfEnumMailPermission.EMailPermNone, "", 0,
											 bMailDeliveryNotification, bMailReadReceipt, bSenderMailDeliveryNotification, bSenderMailReadReceipt, 0, 0,
											 oSendParams.sMailType, oSendParams.sMailTypeParam);

			// True when gbSaveMail saved the mail. The mail and folder IDs it returns are stored
			// in oSendParams.lReturnMailID and lReturnFolderID.
			return bSaveMail;
		}

		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody)
		{
			// Shortest order overload: sends with no address, contact or language, and without a
			// fixed receiver.
			return glSendOrderAsMailWithPdf(oClientInfo, sOrderIDs, sFormIDs, sEntity, sOrderNumber, ref lContactResult, lContactTopic, lContactTypeID, bMakeContact, sFrom, sTo, sSubject, sInfoBody, 0, 0, "", false);
		}
		
		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs2,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody,
												int lAddressID,
												int lContactID,
												string sLanguage,
												bool bFixMailReceiver)
		{
			// Empty CC and BCC strings are passed on.
			return glSendOrderAsMailWithPdf(oClientInfo, sOrderIDs, sFormIDs2, sEntity, sOrderNumber, ref lContactResult, lContactTopic, lContactTypeID, bMakeContact, sFrom, sTo, sSubject, sInfoBody, lAddressID, lContactID, sLanguage, bFixMailReceiver, "", "");
		}

		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs2,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody,
												int lAddressID,
												int lContactID,
												string sLanguage,
												bool bFixMailReceiver,
												string sMailCC,
												string sMailBCC)
		{
			// Template ID 0 is passed on.
			return glSendOrderAsMailWithPdf(oClientInfo, sOrderIDs, sFormIDs2, sEntity, sOrderNumber, ref lContactResult, lContactTopic, lContactTypeID, bMakeContact, sFrom, sTo, sSubject, sInfoBody, lAddressID, lContactID, sLanguage, bFixMailReceiver, sMailCC, sMailBCC, 0);
		}
		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs2,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody,
												int lAddressID,
												int lContactID,
												string sLanguage,
												bool bFixMailReceiver,
												string sMailCC,
												string sMailBCC,
												int lTemplateID)
		{
			// Order documents are not added by default.
			return glSendOrderAsMailWithPdf(oClientInfo, sOrderIDs, sFormIDs2, sEntity, sOrderNumber, ref lContactResult, lContactTopic, lContactTypeID, bMakeContact, sFrom, sTo, sSubject, sInfoBody, lAddressID, lContactID, sLanguage, bFixMailReceiver, sMailCC, sMailBCC, lTemplateID, false);
		}

		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs2,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody,
												int lAddressID,
												int lContactID,
												string sLanguage,
												bool bFixMailReceiver,
												string sMailCC,
												string sMailBCC,
												int lTemplateID,
												bool bAddOrderDocuments)
		{
			// Passes null for sContactDesc, as this overload has no contact description parameter.
			return glSendOrderAsMailWithPdf(oClientInfo, sOrderIDs, sFormIDs2, sEntity, sOrderNumber, ref lContactResult, null, lContactTopic, lContactTypeID, bMakeContact, sFrom, sTo, sSubject, sInfoBody, lAddressID, lContactID, sLanguage, bFixMailReceiver, sMailCC, sMailBCC, lTemplateID, bAddOrderDocuments);
		}

		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs2,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												string sContactDesc,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody,
												int lAddressID,
												int lContactID,
												string sLanguage,
												bool bFixMailReceiver,
												string sMailCC,
												string sMailBCC,
												int lTemplateID,
												bool bAddOrderDocuments)
		{
			// Customer ID 0 is passed on to the parameter-object version.
			return glSendOrderAsMailWithPdf(oClientInfo, sOrderIDs, sFormIDs2, sEntity, sOrderNumber, ref lContactResult, sContactDesc, lContactTopic, lContactTypeID, bMakeContact, sFrom, sTo, sSubject, sInfoBody, lAddressID, lContactID, sLanguage, bFixMailReceiver, sMailCC, sMailBCC, lTemplateID, bAddOrderDocuments, 0);
		}

		public static int glSendOrderAsMailWithPdf(ClientInfo oClientInfo,
												string sOrderIDs,
												string sFormIDs2,
												string sEntity,
												string sOrderNumber,
												ref int lContactResult,
												string sContactDesc,
												int lContactTopic,
												int lContactTypeID,
												bool bMakeContact,
												string sFrom,
												string sTo,
												string sSubject,
												string sInfoBody,
												int lAddressID,
												int lContactID,
												string sLanguage,
												bool bFixMailReceiver,
												string sMailCC,
												string sMailBCC,
												int lTemplateID,
												bool bAddOrderDocuments,
												int lCustomerID)
		{
			// The order overloads only forward to the parameter-object version. Defaults are 0,
			// empty strings, false, and null for sContactDesc. lContactResult is copied into the
			// params, and read back into the ref argument after the call.
			var oOrderParams = new SendOrderAsMailWithPdfParams
			{
				sOrderIDs = sOrderIDs,
				sFormIDs2 = sFormIDs2,
				sEntity = sEntity,
				sOrderNumber = sOrderNumber,
				lContactResult = lContactResult,
				lContactTopic = lContactTopic,
				lContactTypeID = lContactTypeID,
				sContactDesc = sContactDesc,
				bMakeContact = bMakeContact,
				sFrom = sFrom,
				sTo = sTo,
				sSubject = sSubject,
				sInfoBody = sInfoBody,
				lAddressID = lAddressID,
				lContactID = lContactID,
				lCustomerID = lCustomerID,
				sLanguage = sLanguage,
				bFixMailReceiver = bFixMailReceiver,
				sMailCC = sMailCC,
				sMailBCC = sMailBCC,
				lTemplateID = lTemplateID,
				bAddOrderDocuments = bAddOrderDocuments
			};
			int lResult = glSendOrderAsMailWithPdf(oClientInfo, oOrderParams);
			lContactResult = oOrderParams.lContactResult;
			return lResult;
		}
	}
}
