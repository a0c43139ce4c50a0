/*
 * Turns raw message bytes into the store's EMail objects with MimeKit and saves them into a mail
 * folder. goParseMail fills headers, addresses, bodies and attachments. When bCheckExists is set,
 * it also records in bExistingMail and a private ID whether the message is already stored.
 * gbSaveMail reads that result from the same instance, so a mail passed in must have been parsed
 * by this instance with the check on. Filling oPrefetchedMails for lPrefetchedFolderID replaces
 * the per-message database query with a dictionary lookup.
 */
using System;
using System.Collections.Generic;
using System.IO;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Tools;
using MimeKit;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{
	/// <summary>
	/// A fetched message (RFC 822 bytes, MIME parsed by MimeKit) as a mail of the store: parsed
	/// into an EMail, or saved into the mail folder it came from. With bCheckExists a mail
	/// already stored (same Message-ID in the folder or in folder 0) is not stored again.
	/// </summary>
	public class MessageMime
	{
		public bool bCheckExists;
		public bool bExistingMail;
		public int lPrefetchedFolderID;
		public Dictionary<string, int> oPrefetchedMails;
		private int mlExistingMailID;

		public EMail goParseMail(ClientInfo oClientInfo, byte[] abData, int lFolderID, bool bHeadersOnly)
		{
			MimeMessage oMessage;
			using (MemoryStream oStream = new MemoryStream(abData))
				oMessage = MimeMessage.Load(oStream);
			EMail oMail = new EMail { lFolderID = lFolderID, sSubject = oMessage.Subject ?? "", sMessageID = oMessage.MessageId ?? "", dtDate = oMessage.Date.LocalDateTime, dtReceivedDate = DateTime.Now };
			// Only the first From and Reply-To mailbox is kept; To and Cc keep them all, including
			// mailboxes inside address groups.
			foreach (MailboxAddress o in oMessage.From.Mailboxes) { oMail.oFrom = new EMailAddress(o.Address, o.Name ?? ""); break; }
			foreach (MailboxAddress o in oMessage.ReplyTo.Mailboxes) { oMail.oReplyTo = new EMailAddress(o.Address, o.Name ?? ""); break; }
			foreach (MailboxAddress o in oMessage.To.Mailboxes) oMail.colTo.Add(new EMailAddress(o.Address, o.Name ?? ""));
			foreach (MailboxAddress o in oMessage.Cc.Mailboxes) oMail.colCC.Add(new EMailAddress(o.Address, o.Name ?? ""));
			if (!bHeadersOnly)
			{
				if (oMessage.TextBody != null) oMail.colMailBody.Add(new EMailContent { sContentType = "text/plain", sContentBody = oMessage.TextBody });
				if (oMessage.HtmlBody != null) oMail.colMailBody.Add(new EMailContent { sContentType = "text/html", sContentBody = oMessage.HtmlBody });
				// The content type is HTML whenever an HTML body exists, even when a plain-text
				// body was stored as well.
				oMail.sContentType = oMessage.HtmlBody != null ? "text/html" : "text/plain";
				foreach (MimePart oPart in oMessage.Attachments)
				{
					using (MemoryStream oData = new MemoryStream())
					{
						// DecodeTo undoes the transfer encoding, such as base64 or
						// quoted-printable, so the attachment is stored as its decoded bytes.
						oPart.Content.DecodeTo(oData);
						oMail.colAttachments.Add(new EMailContent { sContentType = oPart.ContentType.MimeType, sContentTypeName = oPart.ContentType.Name ?? "",
							sContentDisposition = "attachment", sContentDispositionFileName = oPart.FileName ?? "", asContentBody = oData.ToArray() });
					}
				}
			}
			if (bCheckExists)
			{
				if (oPrefetchedMails != null && lPrefetchedFolderID == lFolderID)
					bExistingMail = oPrefetchedMails.TryGetValue(oMail.sMessageID + oMail.dtDate.ToString(), out mlExistingMailID);
				else
				{
					QueryParams oParams = new QueryParams("MessageID", oMail.sMessageID);
					oParams.AddParamInt("FolderID", lFolderID);
					// MessageID<>'' makes a mail without a Message-ID never count as existing.
					// Folder 0 is searched as well as this folder, and a result of 0 means not
					// found.
					mlExistingMailID = DataMethods.glGetDBValuePQ(oClientInfo, "MailID", "tdMailInfos", "MessageID=@MessageID AND MessageID<>'' AND (OrigFolderID=@FolderID OR OrigFolderID=0)", oParams);
					bExistingMail = mlExistingMailID != 0;
				}
			}
			return oMail;
		}

		/// <summary>
		/// Stores the message in lFolderID (owner: the folder's), remembering its server ID
		/// (MessageProviderID) and origin folder; lMailID returns the mail's ID.
		/// </summary>
		public bool gbSaveMail(ClientInfo oClientInfo, EMail oMail, int lFolderID, string sProviderID, ref int lMailID, bool bMasterFolder, string sPermission, bool bJustHeaders, byte[] abData)
		{
			if (oMail == null)
				oMail = goParseMail(oClientInfo, abData, lFolderID, bJustHeaders);
			// An existing mail is not saved again; its ID is handed back and the call counts as a
			// success.
			if (bCheckExists && bExistingMail)
			{
				lMailID = mlExistingMailID;
				return true;
			}
			oMail.sOwner = FolderFunctions.gsGetFolderOwner(oClientInfo, lFolderID);
			oMail.sAddDocumentPermissions = sPermission;
			// When saving fails, lMailID keeps the caller's value and false is returned.
			if (!oMail.gbSaveInfo(oClientInfo, oMail.sOwner))
				return false;
			lMailID = oMail.lMailID;
			QueryParams oParams = new QueryParams("FolderID", lFolderID);
			oParams.AddParamString("ProviderID", sProviderID);
			oParams.AddParamInt("MailID", lMailID);
			// True only when exactly one row received the origin folder and provider ID.
			return DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailInfos", "OrigFolderID=@FolderID, MessageProviderID=@ProviderID", "MailID=@MailID", oParams) == 1;
		}
	}
}
