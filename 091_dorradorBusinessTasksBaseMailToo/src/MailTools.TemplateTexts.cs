/*
 * Marks mails read or unread per user in tdMailReads, changes a mail's permission after a folder
 * permission check, converts mail text between HTML and plain text, sends read receipts, forwards
 * mails to mailing lists, creates default folder tree entries and assembles template or signature
 * text. Read-status changes are written to the database first; then, for folders whose type name
 * starts with mfIMAP or mfEWS, an upload of the mail flags is started. Template text is resolved
 * in a fixed order: recipient, then language, then template ID, then the text in that language
 * with a fallback to the internal language. Body and subject then go through CRM marketing
 * placeholder routines that are called late-bound by name. A session cache value
 * Placeholder/Replace/UserName is set for the user "shop" while a template is built and cleared at
 * the end. Overload chains fill in defaults and funnel into one worker method per task.
 */
using System;
using System.Web;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.Sys.Email;
using dorrador.Sys.Zip;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools 
{
	public partial class MailTools
	{
		/// <summary>
		/// Uses the current user; the chain of overloads ends with the IMAP/EWS flag upload
		/// switched on.
		/// </summary>
		private static bool mbClearMailRead(ClientInfo oClientInfo, int lMailID)
		{
			return mbClearMailRead(oClientInfo, lMailID, oClientInfo.oClientProperties.sCurrentUser);
		}

		private static bool mbClearMailRead(ClientInfo oClientInfo, int lMailID, string sUser)
		{
			return mbClearMailRead(oClientInfo, lMailID, sUser, true);
		}

		/// <summary>
		/// Deletes only the row for this mail and user that has no ReadDate and PriorityID 0, so
		/// rows with a read date or a nonzero PriorityID stay. Returns true without checking the
		/// result of the delete.
		/// </summary>
		private static bool mbClearMailRead(ClientInfo oClientInfo, int lMailID, string sUser, bool bUpdateOnImapServer)
		{
			DataMethods2.glDBDelete(oClientInfo, "tdMailReads", "MailID=" + lMailID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUser) + " AND ReadDate is null AND PriorityID=0");

			if (bUpdateOnImapServer)
			{
				// The folder is looked up from the mail so that the flag upload runs only for
				// server-synchronised folder types; a single mail ID is passed as a string, with
				// no options object.
				int lFolderID = dorrador.Sys.Email.FolderFunctions.glGetMailFolderID(oClientInfo, lMailID);
				string sFolderType = dorrador.Sys.Email.FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);
				if (sFolderType.StartsWith("mfIMAP") || sFolderType.StartsWith("mfEWS"))
				{
					dorrador.Sys.Email.ImapTools.gbStartUploadMailFlags(oClientInfo, lFolderID, Convert.ToString(lMailID), null);
				}
			}

			return true;

		}

		/// <summary>
		/// Returns false if the mail cannot be loaded, if it has no usable folder, or if the
		/// current user fails the permission check on that folder; only after all three checks pass
		/// is MailPermission written.
		/// </summary>
		public static bool gbChangePermission(ClientInfo oclientinfo, int lMailID, int lNewPermission)
		{

			dorrador.Sys.Email.EMail oMail = new dorrador.Sys.Email.EMail();
			if (!oMail.gbLoadInfo(oclientinfo, lMailID)) return false;

			// Folder IDs 0 and -1 are treated as no folder and rejected, so a mail without a
			// folder never gets its permission changed here.
			if (oMail.lFolderID != -1 && oMail.lFolderID != 0)
			{
				if (!ItemApprovals.gbCheckItemPermission(oclientinfo, 9800, oMail.lFolderID, dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionAllowed, oclientinfo.oClientProperties.sCurrentUser, 0, true, false)) return false;
			}
			else return false;

			// Rechte ändern
			DataMethods2.glDBUpdate(oclientinfo, "tdMailInfos", "MailPermission=" + lNewPermission.ToString(), "MailID=" + lMailID.ToString());

			return true;

		}

		/// <summary>
		/// Applies the read status for the current user.
		/// </summary>
		public static bool gbFolderReadStatus(ClientInfo oClientInfo, int lFolderID, bool bRead)
		{
			return gbFolderReadStatus(oClientInfo, lFolderID, bRead, oClientInfo.oClientProperties.sCurrentUser);
		}

		/// <summary>
		/// Sets the read state of every mail in one folder for one user, then pushes the flags for
		/// the whole folder when it is an IMAP or EWS folder. Always returns true.
		/// </summary>
		public static bool gbFolderReadStatus(ClientInfo oClientInfo, int lFolderID, bool bRead, string sUser)
		{
			//' gelesen Status von allen Mails des Ordners setzen

			string sSql;
			if (bRead)
			{
				// Read step one inserts rows stamped with the current time for mails that have no
				// tdMailReads row for this user yet; the left join yields null for those. Example:
				// the folder holds mails 5, 6 and 7 and the user already has a row for 6, so rows
				// are inserted for 5 and 7.
				sSql = "insert into tdMailReads(MailID,UserInitials,ReadDate)";
				sSql += " select tdMailInfos.MailID," + DataTools.gsStr2Sql(sUser) + "," + DataTools.gsDate2Sql(DateTime.Now);
				sSql += " from tdMailInfos";
				sSql += " left join tdMailReads on tdMailInfos.MailID = tdMailReads.MailID and tdMailReads.UserInitials = " + DataTools.gsStr2Sql(sUser);
				sSql += " where FolderID = " + lFolderID.ToString();
				sSql += " and tdMailReads.MailID is null";
				sSql += " and tdMailReads.ReadDate is  null";
				DataMethods2.glDBExecute(oClientInfo, sSql);
				// Read step two stamps ReadDate on this user's rows whose PriorityID is not 0. The
				// join text goes inside the set argument, so the FolderID filter can reach
				// tdMailInfos.
				DataMethods2.glDBUpdate(oClientInfo, "tdMailReads", "ReadDate=" + DataTools.gsDate2Sql(DateTime.Now) + " FROM tdMailReads " +
											" inner join tdMailInfos on tdMailInfos.MailID = tdMailReads.MailID " +
											" and tdMailReads.UserInitials = " + DataTools.gsStr2Sql(sUser) + " and tdMailReads.PriorityID <> 0",
										"FolderID=" + lFolderID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUser));
			}
			else
			{
				//alle Einträge aus der tdMailReads löschen, aber tdMailInfos hat sehrwohl Mails
				sSql = "delete tdMailReads";
				// The unread branch deletes this user's rows with PriorityID 0 for mails in the
				// folder; the condition that MailID is not null limits the left join to mails that
				// really have a row.
				sSql += " from tdMailInfos";
				sSql += " left join tdMailReads on tdMailInfos.MailID = tdMailReads.MailID and tdMailReads.UserInitials = " + DataTools.gsStr2Sql(sUser);
				sSql += " where FolderID = " + lFolderID.ToString();
				sSql += " and not tdMailReads.MailID is null";
				sSql += " and tdMailReads.PriorityID = 0";
				DataMethods2.glDBExecute(oClientInfo, sSql);
				//Wird damit gebraucht, falls man in die Papierkorb verschiebt und danach sofort wieder wiederherstellt
				DataMethods2.glDBUpdate(oClientInfo, "tdMailReads", "ReadDate=" + DataTools.gsDate2Sql(DataTypeFunctions.dtNull) + " FROM tdMailReads " +
											" inner join tdMailInfos on tdMailInfos.MailID = tdMailReads.MailID " +
											" and tdMailReads.UserInitials = " + DataTools.gsStr2Sql(sUser) + " and not tdMailReads.ReadDate is null",
										"FolderID=" + lFolderID.ToString() + " AND UserInitials=" + DataTools.gsStr2Sql(sUser));

			}

			// AllFolderMails on the options object, together with an empty mail ID list, makes the
			// flag upload cover the whole folder instead of single mails.
			string sFolderType = dorrador.Sys.Email.FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);
			if (sFolderType.StartsWith("mfIMAP") || sFolderType.StartsWith("mfEWS"))
			{
				DynamicObject oMailInfos = new DynamicObject();
				oMailInfos.set_Prop("AllFolderMails", true);

				dorrador.Sys.Email.ImapTools.gbStartUploadMailFlags(oClientInfo, lFolderID, string.Empty, oMailInfos);
			}

			return true;

		}

		/// <summary>
		/// bToHtml false turns HTML into plain text; the default true escapes plain text and wraps
		/// it as HTML. The input is returned after its replacements, and gsConvertHTML2Plain runs
		/// last so that the tag-to-break mapping is applied before the remaining markup is handled.
		/// </summary>
		public static string gsConvertMailText(string sContent, bool bToHtml = true)
		{
			if (bToHtml == false)
			{
				// Source line breaks are removed first so that only breaks coming from markup
				// remain. Example: "a<BR>\r\nb" becomes "a\r\nb" rather than "a\r\n\r\nb".
				sContent = StringFunctions.Replace(sContent, "" + StringFunctions.vbCrLf(), "");
				sContent = StringFunctions.Replace(sContent, "" + StringFunctions.vbLf(), "");
				// Table cell ends become tabs, while BR and the ends of rows, paragraphs and divs
				// become CRLF, so tables keep their columns and lines in plain text.
				sContent = StringFunctions.Replace(sContent, "</TD>", "" + StringFunctions.vbTab(), false);
				sContent = StringFunctions.Replace(sContent, "<BR>", "" + StringFunctions.vbCrLf(), false);
				sContent = StringFunctions.Replace(sContent, "<BR />", "" + StringFunctions.vbCrLf(), false);
				sContent = StringFunctions.Replace(sContent, "</TR>", "" + StringFunctions.vbCrLf(), false);
				sContent = StringFunctions.Replace(sContent, "</P>", "" + StringFunctions.vbCrLf(), false);
				sContent = StringFunctions.Replace(sContent, "</DIV>", "" + StringFunctions.vbCrLf(), false);
				// The signature start and end markers each become a line of dashes on a line of
				// its own, which sets the signature apart in plain text.
				sContent = StringFunctions.Replace(sContent, "<!-- Start Signature -->", "" + StringFunctions.vbCrLf() + "————————————————————————————————————————————————————" + StringFunctions.vbCrLf());
				sContent = StringFunctions.Replace(sContent, "<!-- End Signature -->", "" + StringFunctions.vbCrLf() + "————————————————————————————————————————————————————" + StringFunctions.vbCrLf());
				sContent = StringFunctions.gsConvertHTML2Plain(sContent);
			}
			else
			{
				// Angle brackets are escaped before line breaks become <BR>; in the other order
				// the inserted <BR> tags would be escaped too. Example: "a<b\r\nc" becomes
				// "a&lt;b<BR>c".
				sContent = StringFunctions.Replace(sContent, "" + "<", "&lt;");
				sContent = StringFunctions.Replace(sContent, "" + ">", "&gt;", true);
				// CRLF is replaced before LF so that each CRLF yields one <BR> and leaves no stray
				// CR.
				sContent = StringFunctions.Replace(sContent, "" + StringFunctions.vbCrLf(), "<BR>");
				sContent = StringFunctions.Replace(sContent, "" + StringFunctions.vbLf(), "<BR>");
				// Null or empty content is returned without the DIV wrapper.
				if (sContent.bIsNotNullOrEmpty()) sContent = "<DIV>" + sContent + "</DIV>";
			}

			return sContent;
		}

		/// <summary>
		/// Sends a plain-text read receipt from the current user's address to the mail's notify
		/// address. ToSendNotification is cleared in tdMailInfos and on the object only when bSend
		/// succeeds; the method returns true either way.
		/// </summary>
		public static bool gbSendNotification(ClientInfo oClientInfo, dorrador.Sys.Email.EMail oMail)
		{
			FastString oContent = new FastString();
			string sContent;
			dorrador.Sys.Email.EMailAddress oAddress = new dorrador.Sys.Email.EMailAddress();


			oAddress.SetClientInfoAddress(oClientInfo);

			// The body is built with the markers $1$ to $5$, translated as a whole and only then
			// filled in, so the translation sees the fixed wording and not the mail's values.
			oContent.bAppend("Ihre Nachricht" + StringFunctions.vbCrLf());
			oContent.bAppend("" + StringFunctions.vbCrLf());
			oContent.bAppend("" + StringFunctions.vbTab() + "An:" + StringFunctions.vbTab() + StringFunctions.vbTab() + StringFunctions.vbTab() + "$1$" + StringFunctions.vbCrLf());
			oContent.bAppend("" + StringFunctions.vbTab() + "CC:" + StringFunctions.vbTab() + StringFunctions.vbTab() + StringFunctions.vbTab() + "$2$" + StringFunctions.vbCrLf());
			oContent.bAppend("" + StringFunctions.vbTab() + "Betreff:" + StringFunctions.vbTab() + StringFunctions.vbTab() + "$3$" + StringFunctions.vbCrLf());
			oContent.bAppend("" + StringFunctions.vbTab() + "Gesendet am:" + StringFunctions.vbTab() + "$4$" + StringFunctions.vbCrLf());
			oContent.bAppend("" + StringFunctions.vbCrLf());
			oContent.bAppend("wurde am $5$ gelesen" + StringFunctions.vbCrLf());

			// The recipients, subject and date come from the original mail; $5$ is the current
			// time at which the receipt is built.
			sContent = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, oContent.sString), "$1$", oMail.sTo, true);
			sContent = StringFunctions.Replace(sContent, "$2$", oMail.sCC, true);
			sContent = StringFunctions.Replace(sContent, "$3$", oMail.sSubject, true);
			sContent = StringFunctions.Replace(sContent, "$4$", DataTypeFunctions.gsCStr(oMail.dtDate), true);
			sContent = StringFunctions.Replace(sContent, "$5$", DataTypeFunctions.gsCStr(DateTime.Now), true);

			// The Rebex client is used when the MailSendUseRebex property for UserID ALL is true;
			// otherwise the standard EmailClient is used.
			EmailClient oEmailClient = (DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='MailSendUseRebex' AND UserID='ALL'", false, PublicEnums.wfEnumDataSources.wfDataSourceData) ? new EmailClientRebex() : new EmailClient());

			oEmailClient.sTo = oMail.oNotifyAddress.sEMail;
			oEmailClient.sFrom = oAddress.sEMail;
			oEmailClient.sSubject = Dictionary.gsTranslate(oClientInfo, "Gelesen:") + " " + oMail.sSubject;
			oEmailClient.sBody = sContent;
			oEmailClient.lMailFormat = dorrador.Sys.Email.wfEnumBodyFormat.wfFormatPlain;
			oEmailClient.sFromAlias = oAddress.sEMailAlias;
			oEmailClient.sToAlias = oMail.oNotifyAddress.sEMailAlias;

			// The outgoing folder found for the sender address supplies the server settings
			// through gbSetUpMailClient; this has to happen before bSend.
			int lMailServerFolderID = MailTools.mlGetOutgoingFolder(oClientInfo, oAddress.sEMail);

			MailTools.gbSetUpMailClient(oClientInfo, lMailServerFolderID, oEmailClient);

			if (oEmailClient.bSend(oClientInfo))
			{
				DataMethods2.glDBUpdate(oClientInfo, "tdMailInfos", "ToSendNotification=0", "MailID=" + oMail.lMailID.ToString());
				oMail.bToSendNotification = false;

			}

			return true;
		}

		/// <summary>
		/// For each mailing list linked to the mail's folder, saves and sends a new mail to that
		/// list's To, CC and BCC recipients with the original subject, body, documents and
		/// priority. Returns true even when no list is linked.
		/// </summary>
		public static bool gbForwardMailingList(ClientInfo oclientinfo, dorrador.Sys.Email.EMail oMail)
		{

			Recordset rsMailingList;
			dorrador.Sys.Email.EMailAddress oAddressFrom;
			bool bUseMailingList;
			string sAddressTo = "";
			string sAddressCC = "";
			string sAddressBCC = "";

			rsMailingList = DataMethods.grsGetDBRecordset(oclientinfo, "*", "tdMailingLists", "MailFolderID=" + oMail.lFolderID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!rsMailingList.EOF)
			{
				// The address strings are reset for each list so that recipients of an earlier
				// list cannot carry over through the ref arguments.
				sAddressTo = "";
				sAddressCC = "";
				sAddressBCC = "";

				// UseMailingListAsFrom decides the sender: the list's own address and alias, or
				// the From address of the original mail.
				bUseMailingList = DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oclientinfo, "UseMailingListAsFrom", "tdMailingLists", "MailingListID=" + rsMailingList.get_Item("MailingListID").lValue.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData));
				if (bUseMailingList)
				{
					oAddressFrom = new dorrador.Sys.Email.EMailAddress();
					oAddressFrom.lMailingListID = rsMailingList.get_Item("MailingListID").lValue;
					oAddressFrom.SetEMailAlias(oclientinfo);
					oAddressFrom.SetEMail(oclientinfo);
				}
				else
				{
					oAddressFrom = oMail.oFrom;
				}


				// The last argument, 1, 2 or 3, selects the address kind that fills To, CC and BCC
				// in turn.
				dorrador.Sys.Email.EMail.gbGetMailingListAddresses(oclientinfo, rsMailingList.get_Item("MailingListID").lValue, ref sAddressTo, 1);
				dorrador.Sys.Email.EMail.gbGetMailingListAddresses(oclientinfo, rsMailingList.get_Item("MailingListID").lValue, ref sAddressCC, 2);
				dorrador.Sys.Email.EMail.gbGetMailingListAddresses(oclientinfo, rsMailingList.get_Item("MailingListID").lValue, ref sAddressBCC, 3);

				//Die neue E-Mail speichern (auch gleich verschicken)

				int lMailID = 0;
				// Both IDs start at 0 on each pass and are passed by ref, so each list leads to a
				// separate new mail.
				int lDocContactHistoryID = 0;

				gbSaveMail(oclientinfo, ref lMailID, ref lDocContactHistoryID,
											oAddressFrom.sAddress,
											sAddressTo, sAddressCC, sAddressBCC,
											oMail.sSubject, oMail.sContentBody(),
											0, true,
										   "", "", "", "", oMail.sDocumentIDs, oMail.lPriority);

				rsMailingList.MoveNext();
			}

			return true;
		}


		/// <summary>
		/// Erstellt alle notwendigen defaults - soll für alle benutzer erzeugt werden
		/// </summary>
		public static bool gbInsertDefaultFolder(ClientInfo oClientInfo)
		{
			// Creates the defaults for the current user.
			return gbInsertDefaultFolder(oClientInfo, oClientInfo.oClientProperties.sCurrentUser);
		}

		/// <summary>
		/// Erstellt alle notwendigen defaults 
		/// </summary>
		public static bool gbInsertDefaultFolder(ClientInfo oClientInfo, string sUserInitals)
		{
			// Runs each of the six folder types for the given user and again for the owner "*".
			// Each call acts only on folders that still lack a tree entry, so repeating this adds
			// nothing.
			gbInsertDefaultFolder(oClientInfo, sUserInitals, "mfMainFolder");
			gbInsertDefaultFolder(oClientInfo, sUserInitals, "mfOutgoing");
			gbInsertDefaultFolder(oClientInfo, sUserInitals, "mfDeleted");
			gbInsertDefaultFolder(oClientInfo, sUserInitals, "mfSpam");
			gbInsertDefaultFolder(oClientInfo, sUserInitals, "mfDraft");
			gbInsertDefaultFolder(oClientInfo, sUserInitals, "mfPOP3");

			gbInsertDefaultFolder(oClientInfo, "*", "mfMainFolder");
			gbInsertDefaultFolder(oClientInfo, "*", "mfOutgoing");
			gbInsertDefaultFolder(oClientInfo, "*", "mfDeleted");
			gbInsertDefaultFolder(oClientInfo, "*", "mfSpam");
			gbInsertDefaultFolder(oClientInfo, "*", "mfDraft");
			gbInsertDefaultFolder(oClientInfo, "*", "mfPOP3");

			return true;
		}

		/// <summary>
		/// Erstellt alle notwendigen defaults 
		/// </summary>
		public static bool gbInsertDefaultFolder(ClientInfo oClientInfo, string sUserInitals, string sFolderType)
		{
			// Takes folders of the given type and owner that have no tree assignment and are not
			// flagged RemoveManuell, and gives each of them a tdMailFolderTrees row and a node in
			// the MailFolderTrees group tree. sNodeTreeID is passed by ref and shared across the
			// loop.
			string sNodeTreeID = string.Empty;
			string sOwner = sUserInitals.gs2Sql();
			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdMailFolders.*",
													"tdMailFolders left join tdMailFolderTrees on tdMailFolderTrees.MailFolderID = tdMailFolders.MailFolderID ",
													"MailFolderType=" + sFolderType.gs2Sql() + " AND tdMailFolders.Owner=" + sOwner + " AND FolderTree is null AND RemoveManuell = 0");

			string sWhere = "Owner=" + sOwner + " AND MailFolderID=";
			string sSql = "Insert tdMailFolderTrees(Owner,MailFolderID) Values(" + sOwner + ",";

			while (!rs.EOF)
			{
				int lMailFolderID = rs.get_Item("MailFolderID").lValue;
				// The left join also matches an existing tree row whose FolderTree is null, so
				// this delete removes that row before the fresh insert; one row per owner and
				// folder remains.
				DataMethods2.glDBDelete(oClientInfo, "tdMailFolderTrees", sWhere + lMailFolderID.ToString());
				DataMethods2.glDBExecute(oClientInfo, sSql + lMailFolderID.ToString() + ")");

				General.GroupTreesT.gbInsertGroupTree(oClientInfo, "MailFolderTrees", "", lMailFolderID.ToString(), 3, ref sNodeTreeID, "Owner=" + sOwner);

				rs.MoveNext();
			}

			return true;
		}

		#region GetMailText

		/// <summary>
		/// Signature overloads pass template 0, which resolves to the default template, and every
		/// signature path ends with bIsSignatur true.
		/// </summary>
		public static string gsGetSignatureText(ClientInfo oClientInfo)
		{
			return gsGetSignatureText(oClientInfo, 0);
		}

		public static string gsGetSignatureText(ClientInfo oClientInfo, int lTemplateID)
		{
			return gsGetSignatureText(oClientInfo, lTemplateID, "");
		}

		public static string gsGetSignatureText(ClientInfo oClientInfo, dorrador.Sys.Email.EMailAddress oAddressTo)
		{
			return gsGetSignatureText(oClientInfo, 0, oAddressTo);
		}

		/// <summary>
		/// Returns the signature for a given recipient; the subject and document IDs that are
		/// produced are discarded.
		/// </summary>
		public static string gsGetSignatureText(ClientInfo oClientInfo, int lTemplateID, dorrador.Sys.Email.EMailAddress oAddressTo)
		{
			string sSubject = "";
			string sDocIDs = "";

			return gsGetTemplateText(oClientInfo, lTemplateID, oAddressTo, ref sSubject, ref sDocIDs, "", true);
		}

		public static string gsGetSignatureText(ClientInfo oClientInfo, int lTemplateID, string sUserInitals)
		{
			string sSubject = "";
			string sDocIDs = "";

			return gsGetTemplateText(oClientInfo, lTemplateID, null, ref sSubject, ref sDocIDs, sUserInitals, true);
		}

		/// <summary>
		/// The template overloads add an empty subject, empty document IDs, empty user initials, no
		/// signature and no forced language, in that order.
		/// </summary>
		public static string gsGetTemplateText(ClientInfo oClientInfo, int lTemplateID, dorrador.Sys.Email.EMailAddress oAddressTo)
		{
			string sSubject = "";
			string sDocIDs = "";

			return gsGetTemplateText(oClientInfo, lTemplateID, oAddressTo, ref sSubject, ref sDocIDs);
		}

		public static string gsGetTemplateText(ClientInfo oClientInfo, int lTemplateID, dorrador.Sys.Email.EMailAddress oAddressTo, ref string sSubject, ref string sDocIDs)
		{
			return gsGetTemplateText(oClientInfo, lTemplateID, oAddressTo, ref sSubject, ref sDocIDs, "");
		}

		public static string gsGetTemplateText(ClientInfo oClientInfo, int lTemplateID, dorrador.Sys.Email.EMailAddress oAddressTo, ref string sSubject, ref string sDocIDs, string sUserInitals)
		{
			return gsGetTemplateText(oClientInfo, lTemplateID, oAddressTo, ref sSubject, ref sDocIDs, sUserInitals, false);
		}

		public static string gsGetTemplateText(ClientInfo oClientInfo, int lTemplateID, dorrador.Sys.Email.EMailAddress oAddressTo, ref string sSubject, ref string sDocIDs, string sUserInitals, bool bIsSignatur)
		{
			return gsGetTemplateText(oClientInfo, lTemplateID, oAddressTo, ref sSubject, ref sDocIDs, sUserInitals, bIsSignatur, string.Empty);

		}

		/// <summary>
		/// Returns the template body with placeholders replaced; it also sets sSubject and appends
		/// the IDs of linked documents to sDocIDs.
		/// </summary>
		public static string gsGetTemplateText(ClientInfo oClientInfo, int lTemplateID, dorrador.Sys.Email.EMailAddress oAddressTo, ref string sSubject, ref string sDocIDs, string sUserInitals, bool bIsSignatur, string sForceLanguage)
		{
			string sUserLanguage = string.Empty;

			// Empty initials mean the current user. For the user "shop" the resolved initials are
			// put in the session cache for placeholder replacement and cleared again before
			// returning.
			if (sUserInitals.bIsNullOrEmpty()) sUserInitals = oClientInfo.oClientProperties.sCurrentUser;
			if (StringFunctions.LCase(oClientInfo.oClientProperties.sCurrentUser) == "shop") oClientInfo.oSessionCache.gbSetValue("Placeholder", "Replace", "UserName", sUserInitals);

			Recordset rsTemplateText;
			int lCustomerID = 0;
			// Without a caller address, the first valid template address in To, then CC, then BCC
			// is used; if there is none, the user's own address is used. lCustomerID is taken only
			// from an address passed by the caller.
			if (oAddressTo == null)
			{
				if (lTemplateID != 0)
				{
					Collection colAddressTo = new Collection();
					Collection colAddressCC = new Collection();
					Collection colAddressBCC = new Collection();
					MailTools.gbGetTemplateAdresses(oClientInfo, lTemplateID, ref colAddressTo, ref colAddressCC, ref colAddressBCC);

					if (colAddressTo.Count() > 0)
						oAddressTo = (dorrador.Sys.Email.EMailAddress)colAddressTo[0];
					else if (colAddressCC.Count() > 0)
						oAddressTo = (dorrador.Sys.Email.EMailAddress)colAddressCC[0];
					else if (colAddressBCC.Count() > 0)
						oAddressTo = (dorrador.Sys.Email.EMailAddress)colAddressBCC[0];
				}

				if (oAddressTo == null)
				{
					oAddressTo = new dorrador.Sys.Email.EMailAddress();
					oAddressTo.SetClientInfoAddress(oClientInfo, sUserInitals);
				}
			}
			else
			{
				lCustomerID = oAddressTo.lCustomerID;
			}

			//Sprache ausgeben
			if (!string.IsNullOrEmpty(sForceLanguage)) sUserLanguage = sForceLanguage;
			// A forced language always wins. Otherwise the contact's language is used when the
			// contact ID is greater than 0, else the address's language. An invalid address, or
			// any exception, falls back to the internal language; an invalid address also drops
			// the recipient.
			try
			{
				if (oAddressTo.bValid)
				{
					if (string.IsNullOrEmpty(sForceLanguage))
					{
						if (oAddressTo.lContactID > 0)
							sUserLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdContacts", "ContactID=" + oAddressTo.lContactID.ToString());
						else
							sUserLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdAddresses", "AddressID=" + oAddressTo.lAddressID.ToString());
					}
				}
				else
				{
					if (string.IsNullOrEmpty(sForceLanguage)) sUserLanguage = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage");
					oAddressTo = null;
				}
			}
			catch (Exception)
			{
				if (string.IsNullOrEmpty(sForceLanguage)) sUserLanguage = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage");
			}


			// Template 0 resolves to the user's DefaultMailTemplateID, then to the one for ALL,
			// and such a default template is always handled as a signature.
			if (lTemplateID == 0)
			{
				lTemplateID = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName = 'DefaultMailTemplateID' and UserID=" + DataTools.gsStr2Sql(sUserInitals));
				if (lTemplateID == 0) lTemplateID = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName = 'DefaultMailTemplateID' and UserID='ALL'");

				bIsSignatur = true;
			}

			// Templates flagged IsSignature count as signatures too. A signature always uses the
			// user's own address as the recipient, replacing any caller address, so its
			// placeholders describe the sender.
			bIsSignatur = bIsSignatur || DataMethods.gbGetDBValue(oClientInfo, "IsSignature", "tdMailTemplates", "MailTemplateID=" + lTemplateID.ToString());
			if (bIsSignatur)
			{
				oAddressTo = new dorrador.Sys.Email.EMailAddress();
				oAddressTo.SetClientInfoAddress(oClientInfo, sUserInitals);
			}

			string sMyTemplateText = string.Empty;
			int lMyAddressID = 0;
			int lMyContactID = 0;
			string sMyMailAddress = string.Empty;
			// With no recipient, the address and contact IDs stay 0 and the mail address stays
			// empty for the placeholder calls.
			if (oAddressTo != null)
			{
				lMyAddressID = oAddressTo.lAddressID;
				sMyMailAddress = oAddressTo.sEMail;
				lMyContactID = oAddressTo.lContactID;
			}
			// The text is looked up in the exact language first. If none exists, the internal
			// language is used, and sUserLanguage is switched as well so that the document filter
			// below matches the text that was returned.
			rsTemplateText = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailTemplateTexts", "MailTemplateID=" + lTemplateID.ToString() + " AND TemplateLanguage=" + DataTools.gsStr2Sql(sUserLanguage));
			if (!rsTemplateText.EOF)
			{
				sMyTemplateText = rsTemplateText.get_Fields("TemplateText").sValue;
				// The argument array is read back after the call: element 4 holds the mail address
				// as the called routine left it.
				object[] aPreview = { oClientInfo, "", sMyTemplateText, lMyAddressID, sMyMailAddress, lMyContactID, false, lCustomerID };
				sMyTemplateText = (string)LateCall.goStaticRef(LateCall.sCRMMarketingAssembly, LateCall.sCRMMarketing + ".Activities", "gsGetNewSerialEMailPreview", new bool[8], aPreview); sMyMailAddress = (string)aPreview[4];

				sSubject = rsTemplateText.get_Fields("MailTemplateSubject").sValue;
				sSubject = (string)LateCall.goStatic(LateCall.sCRMMarketingAssembly, LateCall.sCRMMarketing + ".Activities", "gsSetPlaceholders", oClientInfo, lMyAddressID, lMyContactID, lCustomerID, sSubject, false);
			}
			else
			{
				// Set Mail to internal language
				sUserLanguage = dorrador.Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage");

				rsTemplateText = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailTemplateTexts", "MailTemplateID=" + lTemplateID.ToString() + " AND TemplateLanguage=" + DataTools.gsStr2Sql(sUserLanguage));
				if (!rsTemplateText.EOF)
				{
					sMyTemplateText = rsTemplateText.get_Fields("TemplateText").sValue;
					object[] aPreview = { oClientInfo, "", sMyTemplateText, lMyAddressID, sMyMailAddress, lMyContactID, false, lCustomerID };
					sMyTemplateText = (string)LateCall.goStaticRef(LateCall.sCRMMarketingAssembly, LateCall.sCRMMarketing + ".Activities", "gsGetNewSerialEMailPreview", new bool[8], aPreview); sMyMailAddress = (string)aPreview[4];

					sSubject = rsTemplateText.get_Fields("MailTemplateSubject").sValue;
					// In the fallback path, subject placeholders are replaced only when a
					// recipient exists; the first path always replaces them.
					if (oAddressTo != null)
					{
						sSubject = (string)LateCall.goStatic(LateCall.sCRMMarketingAssembly, LateCall.sCRMMarketing + ".Activities", "gsSetPlaceholders", oClientInfo, lMyAddressID, lMyContactID, lCustomerID, sSubject, false);
					}
				}
			}

			// Documents linked to the template are collected when their ShowLanguage equals the
			// final language or is empty; sDocIDs is appended to with ";", not reset. Example:
			// with sDocIDs empty, language de, and rows 12/de, 15/empty, 20/en, the result is
			// "12;15".
			rsTemplateText = DataMethods.grsGetDBRecordset(oClientInfo, "tdDocumentReferences.DocumentID,ShowLanguage",
													  "tdDocumentReferences inner join tdDocuments on tdDocumentReferences.DocumentID = tdDocuments.DocumentID",
													  "TypeID=24 and ReferenceID=" + lTemplateID.ToString());

			while (!rsTemplateText.EOF)
			{
				if (sUserLanguage == rsTemplateText.get_Item("ShowLanguage").sValue || rsTemplateText.get_Item("ShowLanguage").sValue.bIsNullOrEmpty())
				{
					if (sDocIDs.bIsNotNullOrEmpty()) sDocIDs += ";";
					sDocIDs += rsTemplateText.get_Item("DocumentID").sValue;
				}
				rsTemplateText.MoveNext();
			}
			
			// The cache value is cleared even when it was never set, so no user name is left over
			// for later placeholder calls.
			oClientInfo.oSessionCache.gbClearValue("Placeholder", "Replace", "UserName");

			return sMyTemplateText;
		}

		/// <summary>
		/// Null collections are created first, and existing ones are appended to. Each template
		/// address row is resolved to an email and alias and added by its AddressType; invalid
		/// addresses and unknown types are left out. Always returns true.
		/// </summary>
		public static bool gbGetTemplateAdresses(ClientInfo oClientInfo, int lTemplateID,
		 ref Collection colTo, ref Collection colCC, ref Collection colBCC)
		{

			if (colTo == null) colTo = new Collection();
			if (colCC == null) colCC = new Collection();
			if (colBCC == null) colBCC = new Collection();

			dorrador.Sys.Email.EMailAddress oAddress;

			Recordset rsTemplateList = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailTemplateAddressListPos", "MailTemplateID=" + lTemplateID.ToString());
			while (!rsTemplateList.EOF)
			{
				oAddress = new dorrador.Sys.Email.EMailAddress();
				oAddress.lAddressID = rsTemplateList.get_Item("AddressID").lValue;
				oAddress.lContactID = rsTemplateList.get_Item("ContactID").lValue;
				oAddress.lMailingListID = rsTemplateList.get_Item("SubMailingListID").lValue;
				oAddress.lPrivateMailAddressID = 0;


				oAddress.SetEMail(oClientInfo);
				oAddress.SetEMailAlias(oClientInfo);

				// Only addresses that resolved to a valid mail address reach a collection, so
				// callers that take element 0 get a usable recipient.
				if (oAddress.bValid)
				{
					switch (rsTemplateList.get_Item("AddressType").lValue)
					{
						case (int)wfEnumMailAddressTyes.To:
							colTo.Add(oAddress);
							break;
						case (int)wfEnumMailAddressTyes.CC:
							colCC.Add(oAddress);
							break;
						case (int)wfEnumMailAddressTyes.BCC:
							colBCC.Add(oAddress);
							break;
					}
				}


				rsTemplateList.MoveNext();
			}

			return true;
		}

		/// <summary>
		/// Passes false for the final flag of the fuller overload.
		/// </summary>
		public static bool gbGetContentBody(dorrador.Sys.Email.EMail oMail,
										   ref string sMailHTML, ref string sMailText, ref bool bHTMLDefault)
		{
			return gbGetContentBody(oMail, ref sMailHTML, ref sMailText, ref bHTMLDefault, false);
		}

		#endregion
	}
}
