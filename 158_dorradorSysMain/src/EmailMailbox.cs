/*
 * Keeps the mail client's data in the database and sends mail. EMail loads a tdMailInfos row with
 * its tdMailContents parts and saves it back by deleting and reinserting both. EMailAddress
 * resolves senders and recipients. FolderFunctions reads and writes per-folder key/value
 * properties and finds a user's special folders through the flag columns of tsMailFolderTypes.
 * EmailClient takes its SMTP settings from an outgoing folder's properties and can fetch an OAuth2
 * token; EmailClientRebex signs or encrypts with MimeKit and sends with MailKit, and ImapTools
 * creates the provider named by the top folder's type and passes sync and upload work to it
 * through IMailFolderImap. Saves and moves raise Mail/SaveInfo only after the database write, so
 * handlers see the stored state.
 */
using System;
using System.Linq;
using System.Text;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.Sys.Email
{
    // The mail client's store: mails (tdMailInfos, their bodies and attachments in
    // tdMailContents), mail folders (tdMailFolders, tdMailFolderProperties, the folder types of
    // tsMailFolderTypes) and the providers that fill them (tsMailFolderTypes.BusinessTask).

    public enum wfEnumMailPermission
    {
        /// <summary>
        /// Two names share the value 0, so a stored permission of 0 cast back in gbLoadInfo equals
        /// both EMailPermNone and wfPermissionTypeNone.
        /// </summary>
        EMailPermNone = 0, wfPermissionTypeNone = 0,
        MailPermissionPrivate = 1,
        wfEnumMailPermissionGroup = 2
    }

    /// <summary>
    /// The values 1, 2 and 3 equal the AddressType codes that msWithMailingList,
    /// gbGetMailingListAddresses and gAddTemplateAdresses use for To, CC and BCC. From (0) is the
    /// only type that gbReAssignAddresses writes back to the mail row.
    /// </summary>
    public enum wfEnumMailAddressTyes { From = 0, To = 1, CC = 2, BCC = 3 }

    /// <summary>A provider that fetches a folder's mails (POP3).</summary>
    public interface IMailFolder
    {
        /// <summary>
        /// oFolderInfo is a property bag; gsGetFolderPermission reads its FolderID entry, which is
        /// the shape goLoadFolderProperties builds.
        /// </summary>
        bool gbGetMail(ClientInfo oClientInfo, DynamicObject oFolderInfo, bool bDelete, bool bDeleteExistingMails);
    }

    /// <summary>A provider that keeps a folder in step with its server (IMAP, EWS).</summary>
    public interface IMailFolderImap
    {
        /// <summary>
        /// ImapTools.gbStartSyncFolderMails calls this on the caller's thread with its arguments
        /// unchanged and returns its result.
        /// </summary>
        bool gbSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete, bool bDeleteExistingMails, bool bTimerService);
        /// <summary>
        /// Called from a thread-pool work item queued by ImapTools.gbStartUploadMailFlags, so an
        /// implementation runs off the caller's thread and its return value reaches no one.
        /// </summary>
        bool gbUploadMailFlags(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams);
        /// <summary>
        /// ImapTools.gbTryUploadMailAsync calls this directly and passes its result on; whether the
        /// upload itself runs in the background is up to the implementation.
        /// </summary>
        bool gbTryUploadMailAsync(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams);
        System.Collections.Generic.List<string> goGetImapSubFolders(ClientInfo oClientInfo, int lBaseFolderID, string sFolderName);
    }

    /// <summary>A provider that keeps a folder in step with an Exchange mailbox (EWS); no member is called through it.</summary>
    public interface IMailFolderEws
    {
    }

    /// <summary>A mail rule's condition (tsMailRuleConditions names the class).</summary>
    public interface IMailRuleCondition
    {
        bool gbMatchRule(ClientInfo oClientInfo, int lMailRuleID, string sRuleCheckCondition, EMail oMail);
    }

    /// <summary>A mail rule's action (tsMailRuleActions names the class).</summary>
    public interface IMailRuleAction
    {
        bool gbRunAction(ClientInfo oClientInfo, int lMailRuleID, string sRuleAction, EMail oMail);
    }

    public partial class EmailClient
    {
        /// <summary>
        /// lMailSignCertificate is a document ID. EmailClientRebex.mbSend signs whenever it is
        /// above 0 and loads that document's binary data as the signing certificate.
        /// </summary>
        public int lMailID, lOutgoingMailFolder, lMailSignCertificate;
        public string sCertificatePwd = "";
        public bool bEncryptMessage;
        /// <summary>True when the transport itself stored the sent mail (Exchange); SMTP does not.</summary>
        public bool EWS;
        /// <summary>
        /// Set only through bAddDocuments, which turns null into an empty string, so sDocumentIDs
        /// never returns null.
        /// </summary>
        private string msDocumentIDs = "";

        /// <summary>Takes the SMTP settings of a mail folder (properties SMTPServer, SMTPPort, SMTPUser, SMTPPwd, SMTPUseSSL).</summary>
        public bool gbSetUpClient(ClientInfo oClientInfo, int lFolderID)
        {
            // Each setting is a separate query on tdMailFolderProperties. The port and the SSL
            // flag are stored as text and converted by glCInt and gbCBool.
            sSMTPServer = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "SMTPServer");
            lSMTPPort = FolderFunctions.glGetMailFolderProperty(oClientInfo, lFolderID, "SMTPPort");
            sSMTPUser = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "SMTPUser");
            sSMTPPwd = FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "SMTPPwd");
            bSMTPUseSSL = FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "SMTPUseSSL");
            // Success depends only on the server name: a folder with a server but no port or user
            // still returns true. The fields keep whatever was read even when false is returned.
            return sSMTPServer != "";
        }

        /// <summary>The SMTP settings of the user's outgoing folder.</summary>
        public bool gbSetUpClient(ClientInfo oClientInfo, string sUser)
        {
            // Because sEMail starts empty, glGetOutgoingFolder first looks for an active outgoing
            // folder whose EMail property equals the empty string, and otherwise takes the user's
            // lowest-ID outgoing folder. When the user has none, folder 0 is passed on and its
            // properties are read.
            string sEMail = "", sNone = "";
            return gbSetUpClient(oClientInfo, FolderFunctions.glGetOutgoingFolder(oClientInfo, ref sUser, ref sEMail, ref sNone));
        }

        /// <summary>Documents (tdDocuments IDs, "," separated) that go with the mail as attachments.</summary>
        public bool bAddDocuments(ClientInfo oClientInfo, string sDocumentIDs)
        {
            // Replaces rather than appends: a second call drops the earlier list. The IDs are not
            // checked here, and the method always returns true.
            msDocumentIDs = sDocumentIDs ?? "";
            return true;
        }

        internal string sDocumentIDs => msDocumentIDs;

        /// <summary>
        /// An OAuth2 token of the Microsoft identity platform for a mailbox: its token endpoint (the option
        /// OAuth2TokenURL, else the platform's own) asked for the user's access token by the resource-owner
        /// password grant of the application's client ID, answered as its callers send it, the SASL XOAUTH2
        /// answer ("user=..^Aauth=Bearer ..^A^A", base64); "" when the platform refuses or can't be reached.
        /// </summary>
        public static string gsGetTokenForApplication(string sClientID, string sUser, string sPassword, string[] asScopes) =>
            msGetTokenForApplication(sClientID, sUser, sPassword, asScopes, out string sError);

        /// <summary>
        /// Gives the same token as the overload without a folder. On failure the reason goes to the
        /// system log only when the folder's LogInfo property is set, and the caller still gets an
        /// empty string.
        /// </summary>
        public static string gsGetTokenForApplication(ClientInfo oClientInfo, int lFolderID, string sClientID, string sUser, string sPassword, string[] asScopes)
        {
            string sToken = msGetTokenForApplication(sClientID, sUser, sPassword, asScopes, out string sError);
            if (sToken == "" && FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "LogInfo"))
                oClientInfo.LogSysEvent("OAuth2 token for folder " + lFolderID + ": " + sError);
            return sToken;
        }

        private static string msGetTokenForApplication(string sClientID, string sUser, string sPassword, string[] asScopes, out string sError)
        {
            // An OAuth2TokenURL option overrides the endpoint for every folder and user. An empty
            // option value falls back to the organizations endpoint of the v2.0 token service.
            string sURL = SysOptions.get_sOption("OAuth2TokenURL", "");
            if (sURL == "") sURL = "https://login.microsoftonline.com/organizations/oauth2/v2.0/token";
            // These are the form fields of the password grant. The scopes are joined with single
            // spaces, so { "a", "b" } gives "a b"; a null asScopes makes string.Join throw here,
            // before the try, so the exception reaches the caller.
            var colForm = new System.Collections.Specialized.NameValueCollection { { "client_id", sClientID }, { "username", sUser },
                { "password", sPassword }, { "scope", string.Join(" ", asScopes) }, { "grant_type", "password" } };
            try
            {
                using (var oWeb = new System.Net.WebClient())
                {
                    // UploadValues posts the form url-encoded and returns the response bytes. A
                    // JSON answer without access_token makes the indexer return null, which
                    // becomes an empty string so the failure branch below is taken; a non-JSON
                    // answer throws and lands in the general catch.
                    string sToken = (string)Newtonsoft.Json.Linq.JObject.Parse(Encoding.UTF8.GetString(oWeb.UploadValues(sURL, "POST", colForm)))["access_token"] ?? "";
                    sError = sToken == "" ? "no access_token" : "";
                    return sToken == "" ? "" : Convert.ToBase64String(Encoding.ASCII.GetBytes("user=" + sUser + "\u0001auth=Bearer " + sToken + "\u0001\u0001"));
                }
            }
            catch (System.Net.WebException e) when (e.Response != null)
            {
                using (var oReader = new System.IO.StreamReader(e.Response.GetResponseStream()))
                    sError = oReader.ReadToEnd();
            }
            catch (Exception e)
            {
                sError = e.Message;
            }
            // Reached only after one of the two catch blocks, each of which has set sError as the
            // out parameter requires.
            return "";
        }
    }

    /// <summary>
    /// The client of folders set to send with the licensed library and of signed or encrypted mails: the same
    /// SMTP settings, sent through MailKit. A mail with a certificate (lMailSignCertificate, a file of 077's
    /// store, MailCertificates.glAddCert: a PKCS#12 file opened with sCertificatePwd) goes signed (S/MIME,
    /// multipart/signed); with bEncryptMessage encrypted to each recipient's certificate of that store (named
    /// by his mail); a recipient without one refuses the mail.
    /// </summary>
    public class EmailClientRebex : EmailClient
    {
        /// <summary>
        /// Replaces the base send only for mails that must be signed or encrypted. The MailMessage
        /// is converted to MIME, wrapped, and transferred by MailKit instead of the base class's
        /// transport.
        /// </summary>
        protected override bool mbSend(ClientInfo oClientInfo, System.Net.Mail.MailMessage oMsg)
        {
            // With neither signing nor encryption requested, the base transport sends the message
            // unchanged and its result is returned.
            if (lMailSignCertificate <= 0 && !bEncryptMessage) return base.mbSend(oClientInfo, oMsg);
            MimeKit.MimeMessage oMime;
            try
            {
                // The using disposes oMsg right after the conversion, so nothing after this line
                // may touch oMsg; all later work uses oMime.
                using (oMsg) oMime = MimeKit.MimeMessage.CreateFromMailMessage(oMsg);
                foreach (MimeKit.MimePart oPart in oMime.Attachments) oPart.FileName = oPart.FileName; // the file's name also in its disposition
                // The temporary S/MIME context holds only the certificates imported below. It is
                // disposed when the block ends, after the body has been built.
                using (var oContext = new MimeKit.Cryptography.TemporarySecureMimeContext())
                {
                    // Signing runs before encryption, so encryption wraps the multipart/signed
                    // entity and a recipient decrypts first, then verifies. The signing
                    // certificate is the first binary row for that document ID; with no such row
                    // FirstOrDefault gives null, MemoryStream throws on it, and the catch below
                    // reports the error.
                    if (lMailSignCertificate > 0)
                        oMime.Body = MimeKit.Cryptography.MultipartSigned.Create(oContext, new MimeKit.Cryptography.CmsSigner(new System.IO.MemoryStream(
                            mcolCertificates(oClientInfo, "DocumentID=@ID", new QueryParams("ID", lMailSignCertificate)).FirstOrDefault()), sCertificatePwd), oMime.Body);
                    if (bEncryptMessage)
                    {
                        // All To, Cc and Bcc mailboxes serve both as the certificate lookup list
                        // and as the encryption recipients, so a certificate is needed for each of
                        // them. The sender is not in this list.
                        var colTo = oMime.To.Mailboxes.Concat(oMime.Cc.Mailboxes).Concat(oMime.Bcc.Mailboxes).ToList();
                        // Certificates are found by comparing the Name column with the address
                        // case-insensitively. Every matching file is imported, so an address with
                        // two stored certificates contributes both.
                        foreach (MimeKit.MailboxAddress oTo in colTo)
                            foreach (byte[] abyCert in mcolCertificates(oClientInfo, "LOWER(Name)=LOWER(@Mail)", new QueryParams("Mail", oTo.Address)))
                                oContext.Import(new System.Security.Cryptography.X509Certificates.X509Certificate2(abyCert));
                        oMime.Body = MimeKit.Cryptography.ApplicationPkcs7Mime.Encrypt(oContext, colTo, oMime.Body);
                    }
                }
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex, "EmailClient.bSend: ");
                oClientInfo.oErrors.bAdd(0, ex is MimeKit.Cryptography.CertificateNotFoundException oNone ? oNone.Mailbox.Address + ": " + ex.Message : ex.Message);
                return false;
            }
            // Sending is synchronous unless bAllowAsyncTransfer is set. In that case the transfer
            // runs as a background task and true means only that it started; a later failure shows
            // up only in the log and in oErrors.
            if (!bAllowAsyncTransfer) return mbTransfer(oClientInfo, oMime);
            System.Threading.Tasks.Task.Run(() => mbTransfer(oClientInfo, oMime));
            return true;
        }

        // The files of 077's certificate store (tdDocumentBinary) that the clause names.
        private static System.Collections.Generic.IEnumerable<byte[]> mcolCertificates(ClientInfo oClientInfo, string sClause, QueryParams oParams)
        {
            // Rows come ordered by DocumentID, so FirstOrDefault in mbSend takes the lowest one.
            // The method is an iterator: the query runs only when the caller starts enumerating,
            // not when mcolCertificates is called.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DocumentData2", "tdDocumentBinary", sClause, oParams, "", "DocumentID", PublicEnums.wfEnumDataSources.wfDataSourceDocuments);
            for (; !rs.EOF; rs.MoveNext()) yield return rs["DocumentData2"].abyValue;
        }

        private bool mbTransfer(ClientInfo oClientInfo, MimeKit.MimeMessage oMime)
        {
            try
            {
                // The SMTP settings come from the base class's configured
                // System.Net.Mail.SmtpClient. Only its host, port, SSL flag and credentials are
                // read, and MailKit does the sending.
                using (System.Net.Mail.SmtpClient oSettings = moSmtpClient(oClientInfo))
                using (var oSmtp = new MailKit.Net.Smtp.SmtpClient())
                {
                    // EnableSsl maps to STARTTLS on the configured port; without it the connection
                    // uses no TLS.
                    oSmtp.Connect(oSettings.Host, oSettings.Port, oSettings.EnableSsl ? MailKit.Security.SecureSocketOptions.StartTls : MailKit.Security.SecureSocketOptions.None);
                    // Authentication runs only when the credentials are a NetworkCredential; with
                    // no credentials set, the mail goes out without a login.
                    if (oSettings.Credentials is System.Net.NetworkCredential oLogin) oSmtp.Authenticate(oLogin);
                    oSmtp.Send(oMime);
                    // Disconnect(true) sends QUIT before closing the connection.
                    oSmtp.Disconnect(true);
                }
                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex, "EmailClient.bSend: ");
                oClientInfo.oErrors.bAdd(0, ex.Message);
                return false;
            }
        }
    }

    public partial class EMailAddress
    {
        /// <summary>
        /// An lMailingListID above 0 marks the entry as a mailing list, which msWithMailingList
        /// replaces with its members; gAddTemplateAdresses fills it from SubMailingListID.
        /// </summary>
        public int lCustomerID, lMailingListID, lPrivateMailAddressID;

        /// <summary>True once the address or contact of the mail is known.</summary>
        public bool bAssigned => lAddressID != 0 || lContactID != 0;

        /// <summary>
        /// Same text as sAddress, the form msList uses for its lists that include the alias.
        /// </summary>
        public string sAliasWithEMail => sAddress;

        public void SetClientInfoAddress(ClientInfo oClientInfo) => SetClientInfoAddress(oClientInfo, oClientInfo.oClientProperties.sCurrentUser);

        /// <summary>
        /// True when the check of sEMail returns an empty result; any text it returns counts as
        /// invalid.
        /// </summary>
        public bool bValid => BasicFunctions.gsCheckEmailAdress(sEMail) == "";

        /// <summary>The mail and name of a user (tsUsers).</summary>
        public void SetClientInfoAddress(ClientInfo oClientInfo, string sUser)
        {
            // The address comes from GetDefaultEMail and the alias from the user's UserDesc in
            // tsUsers, each in its own lookup.
            sEMail = GetDefaultEMail(oClientInfo, sUser);
            sEMailAlias = DataMethods.gsGetDBValuePQ(oClientInfo, "UserDesc", "tsUsers", "UserInitials=@User", new QueryParams("User", sUser));
        }

        /// <summary>The sender of a new mail: the user's default sender (tdMailDefaultProperties DefaultFrom), else the user's mail.</summary>
        public void SetDefaultFrom(ClientInfo oClientInfo, string sUser)
        {
            // Only this user's DefaultFrom entry is read. A stored value is parsed by the
            // EMailAddress constructor, and only its mail and alias are copied, so this object's
            // address and contact IDs stay as they were.
            string sFrom = DataMethods.gsGetDBValuePQ(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID=@User AND PropertyName='DefaultFrom'", new QueryParams("User", sUser));
            if (sFrom == "") SetClientInfoAddress(oClientInfo, sUser);
            else { EMailAddress o = new EMailAddress(sFrom); sEMail = o.sEMail; sEMailAlias = o.sEMailAlias; }
        }

        /// <summary>Looks the mail's addresses of one kind up again and stores the address and contact found.</summary>
        public bool gbReAssignAddresses(ClientInfo oClientInfo, int lMailID, wfEnumMailAddressTyes lType)
        {
            // The lookup from sEMail runs for every type and updates this object. Only the sender
            // is written back, since the mail row holds AddressID and ContactID just for MailFrom.
            SetInfoFromEMail(oClientInfo);
            if (lType != wfEnumMailAddressTyes.From) return true;
            QueryParams oParams = new QueryParams("AddressID", lAddressID);
            oParams.AddParam("ContactID", lContactID);
            oParams.AddParam("MailID", lMailID);
            // Any row count of 0 or more counts as success, so a mail ID with no row still returns
            // true.
            return DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailInfos", "AddressID=@AddressID, ContactID=@ContactID", "MailID=@MailID", oParams) >= 0;
        }
    }

    /// <summary>One body part or attachment of a mail (a tdMailContents row).</summary>
    public class EMailContent
    {
        /// <summary>
        /// lDocID is the stored document the part came from. A non-zero value makes gbLoadInfo key
        /// the attachment by that ID and makes get_sDocumentsLinks list it.
        /// </summary>
        public int lContentID, lDocID, lPrivateDocID;
        public string sContentType = "text/plain", sContentTypeName = "", sContentDisposition = "", sContentDispositionFileName = "";
        public string sContentBody = "";
        /// <summary>
        /// gbSaveInfo stores this array as base64 in ContentBinary, and gbLoadInfo decodes it back;
        /// the empty default round-trips as an empty string.
        /// </summary>
        public byte[] asContentBody = new byte[0];

        /// <summary>An attachment taken from a stored document.</summary>
        public bool bSetDocumentInfo(ClientInfo oClientInfo, int lDocumentID, int lPrivateDocumentID = 0)
        {
            // Only the path and the type description are read; the document's bytes are not loaded
            // into asContentBody here.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DocumentPath, DocumentTypeDesc", "tdDocuments", "DocumentID=@ID", new QueryParams("ID", lDocumentID), "", "");
            // An unknown document leaves every field unchanged and returns false.
            if (rs.EOF) return false;
            lDocID = lDocumentID;
            lPrivateDocID = lPrivateDocumentID;
            sContentDisposition = "attachment";
            sContentDispositionFileName = System.IO.Path.GetFileName(rs["DocumentPath"].sValue); // the name the mail goes out with (EmailClient.bSend)
            sContentType = rs["DocumentTypeDesc"].sValue.Contains("/") ? rs["DocumentTypeDesc"].sValue : System.Net.Mime.MediaTypeNames.Application.Octet; // and its type
            return true;
        }

        /// <summary>Turns "$Doc" links in the body back into plain text; true when any was found.</summary>
        public bool bResetDocSyntax()
        {
            // Only the marker text is removed: "see $Doc12$" becomes "see 12$", and the ID digits
            // and the closing $ stay.
            bool bFound = sContentBody.Contains("$Doc");
            sContentBody = sContentBody.Replace("$Doc", "");
            return bFound;
        }

        /// <summary>The IDs ("," separated) of the documents the body links with "$Doc&lt;ID&gt;$".</summary>
        public string sGetIntegratedDocs()
        {
            StringBuilder sb = new StringBuilder();
            // Example: "a $Doc5$ b $Doc17$ c $Doc5$" yields "5,17,5". Repeats are kept, and
            // "$Doc$" without digits is skipped.
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(sContentBody, @"\$Doc(\d+)\$"))
                sb.Append(sb.Length == 0 ? "" : ",").Append(m.Groups[1].Value);
            return sb.ToString();
        }
    }

    /// <summary>A mail of the mail client: a tdMailInfos row with its addresses and contents.</summary>
    public class EMail
    {
        /// <summary>
        /// An lMailID of 0 means the mail is not stored yet, and gbSaveInfo then draws a new ID.
        /// </summary>
        public int lMailID, lFolderID, lAnswerMailID;
        public string sOwner = "", sSubject = "", sMessageID = "", sMailType = "", sMailTypeParam = "", sDocumentIDs = "";
        public string sContentType = "text/plain", sFromAdd = "", sAddDocumentPermissions = "", sAddionalInfo = "", sMailPermission = "";
        /// <summary>
        /// Both dates default to the moment the object is created.
        /// </summary>
        public DateTime dtDate = DateTime.Now, dtReceivedDate = DateTime.Now;
        public wfEnumImportance lPriority = wfEnumImportance.wfImportanceNormal;
        public wfEnumMailPermission lMailPermission = wfEnumMailPermission.EMailPermNone;
        public bool bToSendNotification, bIsDraft, bIsAutoSubmitted;
        /// <summary>
        /// These are set at construction and replaced by gbLoadInfo, so the list properties and
        /// gbSaveInfo read them without null checks.
        /// </summary>
        public EMailAddress oFrom = new EMailAddress(), oReplyTo = new EMailAddress(), oNotifyAddress = new EMailAddress();
        public Collection colTo = new Collection(), colCC = new Collection(), colBCC = new Collection();
        public Collection colMailBody = new Collection(), colAttachments = new Collection(), colPermissionGroups = new Collection();

        /// <summary>Sender, To, CC and BCC addresses in one list.</summary>
        public System.Collections.Generic.List<EMailAddress> colAllEMailAddresses
        {
            get
            {
                // The sender comes first, then To, CC and BCC in collection order. Reply-to and
                // notify addresses are not included, and duplicates are kept.
                var col = new System.Collections.Generic.List<EMailAddress> { oFrom };
                foreach (Collection colPart in new[] { colTo, colCC, colBCC })
                    foreach (EMailAddress oAddress in colPart) col.Add(oAddress);
                return col;
            }
        }

        public string sFrom => oFrom.sEMail;
        public string sFromAlias => oFrom.sEMailAlias;
        public string sTo => msList(colTo, false);
        public string sCC => msList(colCC, false);
        public string sBCC => msList(colBCC, false);
        public string sToAlias => msAliasList(colTo);
        public string sCCAlias => msAliasList(colCC);
        public string sBCCAlias => msAliasList(colBCC);
        public string sToAliasWithEMail => msList(colTo, true);
        public string sCCAliasWithEMail => msList(colCC, true);
        public string sBCCAliasWithEMail => msList(colBCC, true);

        /// <summary>The file names of the attachments, "; " between them.</summary>
        public string sDocuments
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                foreach (EMailContent o in colAttachments) sb.Append(sb.Length == 0 ? "" : "; ").Append(o.sContentDispositionFileName);
                return sb.ToString();
            }
        }

        /// <summary>
        /// The attachments stored as documents, each as its link (Sys.Document's DocDocumentsT,
        /// which builds on this part, named at run time), "; " between them.
        /// </summary>
        public string get_sDocumentsLinks(ClientInfo oClientInfo)
        {
            // The type is resolved by name at each call. With throwOnError true, a missing
            // assembly or type throws instead of returning null, and GetMethod matches the exact
            // parameter list, with the last parameter by reference.
            System.Reflection.MethodInfo oLink = Type.GetType("dorrador.Sys.Document.DocDocumentsT, dorrador.Sys.Document", true).GetMethod("gsGetDocumentLink",
                new[] { typeof(ClientInfo), typeof(bool), typeof(int), typeof(bool), typeof(string), typeof(string).MakeByRefType() });
            StringBuilder sb = new StringBuilder();
            foreach (EMailContent o in colAttachments)
                if (o.lDocID != 0) sb.Append(sb.Length == 0 ? "" : "; ").Append((string)oLink.Invoke(null, new object[] { oClientInfo, false, o.lDocID, true, o.sContentDispositionFileName, "_blank" }));
            return sb.ToString();
        }
        public string sPriority => lPriority.ToString();
        public string sFolderTypeName { get; private set; } = "";
        /// <summary>The mail came encrypted (S/MIME): its content type says so.</summary>
        public bool bIsEncrypted => sContentType.Contains("pkcs7-mime") || sContentType.StartsWith("multipart/encrypted");

        private static string msAliasList(Collection col)
        {
            StringBuilder sb = new StringBuilder();
            // Entries are joined with ";" and no spaces, and empty aliases are kept, so aliases
            // "Ann" and "" give "Ann;".
            foreach (EMailAddress o in col) sb.Append(sb.Length == 0 ? "" : ";").Append(o.sEMailAlias);
            return sb.ToString();
        }

        private static string msList(Collection col, bool bWithAlias)
        {
            StringBuilder sb = new StringBuilder();
            // bWithAlias selects sAddress, the form gbSaveInfo stores in MailTo, MailCC and
            // MailBCC, instead of the bare sEMail.
            foreach (EMailAddress o in col) sb.Append(sb.Length == 0 ? "" : ";").Append(bWithAlias ? o.sAddress : o.sEMail);
            return sb.ToString();
        }

        /// <summary>
        /// The type code passed (1 To, 2 CC, 3 BCC) decides which members of a mailing list are
        /// expanded for that field.
        /// </summary>
        public string get_sToWithMailingList(ClientInfo oClientInfo) => msWithMailingList(oClientInfo, colTo, 1, false);
        public string get_sToAliasWithMailingList(ClientInfo oClientInfo) => msWithMailingList(oClientInfo, colTo, 1, true);
        public string get_sCCWithMailingList(ClientInfo oClientInfo) => msWithMailingList(oClientInfo, colCC, 2, false);
        public string get_sCCAliasWithMailingList(ClientInfo oClientInfo) => msWithMailingList(oClientInfo, colCC, 2, true);
        public string get_sBCCWithMailingList(ClientInfo oClientInfo) => msWithMailingList(oClientInfo, colBCC, 3, false);

        // The addresses, a mailing list entry replaced by its members' addresses.
        private static string msWithMailingList(ClientInfo oClientInfo, Collection col, int lType, bool bAlias)
        {
            string sList = "";
            foreach (EMailAddress o in col)
            {
                // For a list entry the alias choice does not apply: its members always come back
                // as their EMail values from tdMailingListAddresses.
                string s = bAlias ? o.sEMailAlias : o.sEMail;
                // A list with no members of this type leaves s empty, so the entry is dropped
                // without a stray ";". Example: To holds a@x and list 4 with members b@x and c@x,
                // which gives "a@x;b@x;c@x".
                if (o.lMailingListID > 0) { s = ""; gbGetMailingListAddresses(oClientInfo, o.lMailingListID, ref s, lType); }
                if (s != "") sList += (sList == "" ? "" : ";") + s;
            }
            return sList;
        }

        /// <summary>Adds the mails of a mailing list's members (tdMailingListAddresses) of one address type (1 To, 2 CC, 3 BCC) to sAddresses.</summary>
        public static bool gbGetMailingListAddresses(ClientInfo oClientInfo, int lMailingListID, ref string sAddresses, int lType)
        {
            // Always returns true, also when the list is unknown or has no members of this type.
            QueryParams oParams = new QueryParams("ID", lMailingListID);
            oParams.AddParam("Type", lType);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "EMail", "tdMailingListAddresses", "MailingListID=@ID AND AddressType=@Type", oParams, "", "");
            for (; !rs.EOF; rs.MoveNext())
                sAddresses += (string.IsNullOrEmpty(sAddresses) ? "" : ";") + rs["EMail"].sValue;
            return true;
        }

        /// <summary>
        /// Checks only that the text is non-empty and contains "@"; the mail's own fields play no
        /// part.
        /// </summary>
        public bool bHasEMailAddress(string sEMail) => !string.IsNullOrEmpty(sEMail) && sEMail.Contains("@");

        /// <summary>The body of the given type; without a type the mail's own body type.</summary>
        public string sContentBody(string sType = "")
        {
            // The type comparison is exact and case-sensitive. The first body part with that type
            // wins, and no match returns an empty string.
            if (sType == "") sType = sContentType;
            foreach (EMailContent o in colMailBody)
                if (o.sContentType == sType) return o.sContentBody;
            return "";
        }

        /// <summary>
        /// The recipients of a mail template (tdMailTemplateAddressListPos: address, contact or
        /// mailing list; AddressType 1 To, 2 CC, 3 BCC).
        /// </summary>
        public void gAddTemplateAdresses(ClientInfo oClientInfo, int lTemplateID)
        {
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdMailTemplateAddressListPos", "MailTemplateID=@ID", new QueryParams("ID", lTemplateID), "", "");
            for (; !rs.EOF; rs.MoveNext())
            {
                // Each row may name an address, a contact or a sub mailing list; SetEMail and
                // SetEMailAlias then fill in the mail and alias from those IDs.
                EMailAddress o = new EMailAddress { lAddressID = rs["AddressID"].lValue, lContactID = rs["ContactID"].lValue, lMailingListID = rs["SubMailingListID"].lValue };
                o.SetEMail(oClientInfo);
                o.SetEMailAlias(oClientInfo);
                int lType = rs["AddressType"].lValue;
                (lType == 2 ? colCC : lType == 3 ? colBCC : colTo).Add(o);
            }
        }

        /// <summary>
        /// Loads header and contents with no user given.
        /// </summary>
        public bool gbLoadInfo(ClientInfo oClientInfo, int lMailID) => gbLoadInfo(oClientInfo, lMailID, false, "");

        /// <summary>Loads the mail; false when there is none.</summary>
        public bool gbLoadInfo(ClientInfo oClientInfo, int lMailID, bool bHeaderOnly, string sUser, bool bOption1 = false, bool bOption2 = false)
        {
            // When no row is found, this object is left unchanged; every field below is
            // overwritten only once the row exists.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdMailInfos", "MailID=@ID", new QueryParams("ID", lMailID), "", "");
            if (rs.EOF) return false;
            this.lMailID = lMailID;
            lFolderID = rs["FolderID"].lValue;
            sOwner = rs["Owner"].sValue;
            // The sender keeps the address and contact IDs stored with the mail, so
            // oFrom.bAssigned holds and gbSaveInfo does not look them up again.
            oFrom = new EMailAddress(rs["MailFrom"].sValue) { lAddressID = rs["AddressID"].lValue, lContactID = rs["ContactID"].lValue };
            oReplyTo = new EMailAddress(rs["ReplyTo"].sValue);
            oNotifyAddress = new EMailAddress(rs["NotifyAddress"].sValue);
            // The recipient fields hold ";" separated entries as msList wrote them, and
            // mcolAddresses splits them back into EMailAddress objects.
            colTo = mcolAddresses(rs["MailTo"].sValue);
            colCC = mcolAddresses(rs["MailCC"].sValue);
            colBCC = mcolAddresses(rs["MailBCC"].sValue);
            sSubject = rs["Subject"].sValue;
            dtDate = rs["MailDate"].dtValue;
            dtReceivedDate = rs["ReceivedDate"].dtValue;
            // Priority and permission are stored as integers and cast back without a range check,
            // so an unknown number becomes an unnamed enum value.
            lPriority = (wfEnumImportance)rs["Priority"].lValue;
            lMailPermission = (wfEnumMailPermission)rs["MailPermission"].lValue;
            sMessageID = rs["MessageID"].sValue;
            sMailType = rs["MailType"].sValue;
            sMailTypeParam = rs["MailTypeParam"].sValue;
            lAnswerMailID = rs["AnswerMailID"].lValue;
            sDocumentIDs = rs["DocumentIDs"].sValue;
            sContentType = rs["ContentType"].sValue;
            // gbSaveInfo writes -1 for true; any non-zero value reads as true.
            bIsDraft = rs["IsDraft"].lValue != 0;
            sFolderTypeName = FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);
            // Both collections are replaced so that a reused EMail object drops the parts of a
            // mail loaded earlier, also when only the header is loaded.
            colMailBody = new Collection();
            colAttachments = new Collection();
            if (bHeaderOnly) return true;
            Recordset rsC = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdMailContents", "MailID=@ID", new QueryParams("ID", lMailID), "", "ContentID");
            for (; !rsC.EOF; rsC.MoveNext())
            {
                EMailContent o = new EMailContent { lContentID = rsC["ContentID"].lValue, sContentType = rsC["ContentType"].sValue, sContentTypeName = rsC["ContentTypeName"].sValue,
                    sContentDisposition = rsC["ContentDisposition"].sValue, sContentDispositionFileName = rsC["ContentDispositionFileName"].sValue,
                    sContentBody = rsC["ContentBody"].sValue, lDocID = rsC["DocID"].lValue, lPrivateDocID = rsC["PrivateDocID"].lValue };
                // ContentBinary holds base64 text. An empty value decodes to an empty array, and
                // malformed text throws a FormatException out of this method.
                o.asContentBody = Convert.FromBase64String(rsC["ContentBinary"].sValue);
                // Only the disposition "attachment" makes an attachment; any other value,
                // including an empty one, counts as body. Attachments are keyed by document ID or
                // by "C" plus the content ID, so document 42 gives "42" and part 7 without a
                // document gives "C7".
                if (o.sContentDisposition == "attachment") colAttachments.Add(o, o.lDocID != 0 ? o.lDocID.ToString() : "C" + o.lContentID);
                else colMailBody.Add(o);
            }
            return true;
        }

        private static Collection mcolAddresses(string sList)
        {
            Collection col = new Collection();
            // Example: "a@x; ;b@y;" gives two entries, and null gives an empty collection.
            foreach (string s in (sList ?? "").Split(';'))
                if (s.Trim() != "") col.Add(new EMailAddress(s.Trim()));
            return col;
        }

        /// <summary>Writes the mail and its contents (a new mail gets its ID) with its sender's address and contact, then raises Mail/SaveInfo.</summary>
        public bool gbSaveInfo(ClientInfo oClientInfo, string sUser = "")
        {
            try
            {
                // An existing ID is kept, so saving a loaded mail rewrites the same row.
                if (lMailID == 0) lMailID = RecordID.glGetNextRecordID(oClientInfo, "tdMailInfos");
                // The owner is set only when empty: to sUser when given, otherwise to the
                // session's current user.
                if (sOwner == "") sOwner = string.IsNullOrEmpty(sUser) ? oClientInfo.oClientProperties.sCurrentUser : sUser;
                if (!oFrom.bAssigned) oFrom.SetInfoFromEMail(oClientInfo); // a fetched mail's sender, as 091 and 054 look it up
                // The mail is rewritten rather than updated: its contents and row are deleted and
                // inserted again, so each part gets a new ContentID from mSaveContent on every
                // save.
                DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID=" + lMailID);
                DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "MailID=" + lMailID);
                QueryParams p = new QueryParams("MailID", lMailID);
                p.AddParam("FolderID", lFolderID); p.AddParam("Owner", sOwner); p.AddParam("MailFrom", oFrom.sAddress);
                p.AddParam("AddressID", oFrom.lAddressID); p.AddParam("ContactID", oFrom.lContactID);
                p.AddParam("ReplyTo", oReplyTo.sAddress); p.AddParam("NotifyAddress", oNotifyAddress.sAddress);
                p.AddParam("MailTo", msList(colTo, true)); p.AddParam("MailCC", msList(colCC, true)); p.AddParam("MailBCC", msList(colBCC, true));
                p.AddParam("Subject", sSubject); p.AddParamDateTime("MailDate", dtDate); p.AddParamDateTime("ReceivedDate", dtReceivedDate);
                p.AddParam("Priority", (int)lPriority); p.AddParam("MailPermission", (int)lMailPermission); p.AddParam("MessageID", sMessageID);
                p.AddParam("MailType", sMailType); p.AddParam("MailTypeParam", sMailTypeParam); p.AddParam("AnswerMailID", lAnswerMailID);
                // IsDraft is stored as -1 or 0.
                p.AddParam("DocumentIDs", sDocumentIDs); p.AddParam("ContentType", sContentType); p.AddParam("IsDraft", bIsDraft ? -1 : 0);
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdMailInfos (MailID,FolderID,Owner,MailFrom,AddressID,ContactID,ReplyTo,NotifyAddress,MailTo,MailCC,MailBCC,Subject,MailDate,ReceivedDate,Priority,MailPermission,MessageID,MailType,MailTypeParam,AnswerMailID,DocumentIDs,ContentType,IsDraft) " +
                    "VALUES (@MailID,@FolderID,@Owner,@MailFrom,@AddressID,@ContactID,@ReplyTo,@NotifyAddress,@MailTo,@MailCC,@MailBCC,@Subject,@MailDate,@ReceivedDate,@Priority,@MailPermission,@MessageID,@MailType,@MailTypeParam,@AnswerMailID,@DocumentIDs,@ContentType,@IsDraft)", p);
                // Body parts are written before attachments. Attachments are forced to the
                // disposition "attachment" so that gbLoadInfo sorts them back the same way.
                foreach (EMailContent o in colMailBody) mSaveContent(oClientInfo, o, "");
                foreach (EMailContent o in colAttachments) mSaveContent(oClientInfo, o, "attachment");
                // The folder type name is refreshed before the event, so handlers get the object
                // with the type of the folder it was saved into.
                sFolderTypeName = FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "Mail", "SaveInfo", lMailID.ToString(), this);
                return true;
            }
            catch (Exception ex)
            {
                // lMailID keeps any ID drawn above even when false is returned.
                oClientInfo.LogSysEvent(ex, "EMail.gbSaveInfo: ");
                oClientInfo.oErrors.bAdd(0, ex.Message);
                return false;
            }
        }

        private void mSaveContent(ClientInfo oClientInfo, EMailContent o, string sDisposition)
        {
            // Overwrites the part's ContentID, so after a save each EMailContent carries the ID of
            // its new row.
            o.lContentID = RecordID.glGetNextRecordID(oClientInfo, "tdMailContents");
            QueryParams p = new QueryParams("ContentID", o.lContentID);
            p.AddParam("MailID", lMailID); p.AddParam("ContentType", o.sContentType); p.AddParam("ContentTypeName", o.sContentTypeName);
            // An empty sDisposition keeps the part's own disposition, as for body parts;
            // attachments pass "attachment".
            p.AddParam("ContentDisposition", sDisposition == "" ? o.sContentDisposition : sDisposition);
            p.AddParam("ContentDispositionFileName", o.sContentDispositionFileName); p.AddParam("ContentBody", o.sContentBody);
            // A null byte array is stored as an empty base64 string.
            p.AddParam("ContentBinary", Convert.ToBase64String(o.asContentBody ?? new byte[0])); p.AddParam("DocID", o.lDocID); p.AddParam("PrivateDocID", o.lPrivateDocID);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdMailContents (ContentID,MailID,ContentType,ContentTypeName,ContentDisposition,ContentDispositionFileName,ContentBody,ContentBinary,DocID,PrivateDocID) " +
                "VALUES (@ContentID,@MailID,@ContentType,@ContentTypeName,@ContentDisposition,@ContentDispositionFileName,@ContentBody,@ContentBinary,@DocID,@PrivateDocID)", p);
        }

        /// <summary>Moves the mail into another folder and raises Mail/SaveInfo for it there.</summary>
        public bool gbMoveMail(ClientInfo oClientInfo, int lNewFolderID)
        {
            QueryParams p = new QueryParams("FolderID", lNewFolderID);
            p.AddParam("MailID", lMailID);
            // Exactly one updated row is required. Otherwise the method returns false, this object
            // keeps its old folder and type name, and no event is raised.
            if (DataMethods2.glDBUpdatePQ(oClientInfo, "tdMailInfos", "FolderID=@FolderID", "MailID=@MailID", p) != 1) return false;
            lFolderID = lNewFolderID;
            sFolderTypeName = FolderFunctions.gsGetFolderTypeName(oClientInfo, lFolderID);
            return SysEvents.gbRaiseAfterEventObject(oClientInfo, "Mail", "SaveInfo", lMailID.ToString(), this);
        }

        public bool gbDeleteInfo(ClientInfo oClientInfo) => gbDeleteInfo(oClientInfo, false, false, oClientInfo.oClientProperties.sCurrentUser, false);

        /// <summary>
        /// Deletes the mail: outside the deleted folder (and unless bCompletely) it moves to the
        /// owner's deleted folder; there, or with bCompletely, it is removed with its contents.
        /// </summary>
        public bool gbDeleteInfo(ClientInfo oClientInfo, bool bCompletely, bool bNoMove, string sUser, bool bOnServer, bool bOption = false)
        {
            // The deleted folder is the mail owner's, or sUser's when the mail has no owner.
            int lDeleted = FolderFunctions.glGetDeletedFolder(oClientInfo, sOwner == "" ? sUser : sOwner);
            // Example: a mail in folder 10 whose owner's deleted folder is 30 moves to 30. A mail
            // already in 30, an owner with no deleted folder (0), or bCompletely removes the mail
            // with its contents.
            if (!bCompletely && lDeleted != 0 && lDeleted != lFolderID) return gbMoveMail(oClientInfo, lDeleted);
            return gbDeleteComplete(oClientInfo, true, sUser, bOnServer);
        }

        public bool gbDeleteComplete(ClientInfo oClientInfo, bool bWithContents, string sUser, bool bOnServer)
        {
            // Contents go first, so none stay behind once the mail row is removed.
            if (bWithContents) DataMethods2.glDBDelete(oClientInfo, "tdMailContents", "MailID=" + lMailID);
            // True only when exactly one mail row was deleted; an EMail holding nothing but
            // lMailID is enough for this, as DBFunctions uses it.
            return DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "MailID=" + lMailID) == 1;
        }

        /// <summary>Writes the mail as a .eml file under the documents path; its path.</summary>
        public string gsSaveMailToDisk(ClientInfo oClientInfo, bool bIgnoreInvalidMailAddresses)
        {
            StringBuilder sb = new StringBuilder();
            // Only a minimal header is written: From, To, an optional Cc, Subject, Date and
            // Content-Type. BCC and attachments are left out.
            sb.Append("From: ").Append(oFrom.sAddress).Append("\r\nTo: ").Append(msList(colTo, true));
            if (colCC.Count() > 0) sb.Append("\r\nCc: ").Append(msList(colCC, true));
            // The "r" format writes RFC 1123 form with a GMT suffix, and the value is written as
            // stored, without conversion to UTC.
            sb.Append("\r\nSubject: ").Append(sSubject).Append("\r\nDate: ").Append(dtDate.ToString("r"));
            // The body is the part matching the mail's own content type; with none, the file ends
            // after the blank line.
            sb.Append("\r\nContent-Type: ").Append(sContentType).Append("; charset=utf-8\r\n\r\n").Append(sContentBody());
            // The file goes to the system temp folder as Mail<ID>.eml, and a second call for the
            // same mail overwrites it.
            string sPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "Mail" + lMailID + ".eml");
            System.IO.File.WriteAllText(sPath, sb.ToString(), Encoding.UTF8);
            return sPath;
        }
    }

    /// <summary>Mail folders and their properties.</summary>
    public class FolderFunctions
    {
        /// <summary>
        /// The values 0 to 4 index masTypeFlag, so both must keep the same order. FOLDER_TYPE_SPAM
        /// is another name for wfFolderSpam.
        /// </summary>
        public enum FolderType { wfFolderIncome, wfFolderOutgoing, wfFolderDeleted, wfFolderDraft, wfFolderSpam, FOLDER_TYPE_SPAM = wfFolderSpam }

        /// <summary>
        /// These are column names of tsMailFolderTypes: mbTypeFlag reads one, and
        /// glGetSpecialFolder puts one into its SQL text. A FolderType value outside 0 to 4 throws
        /// IndexOutOfRangeException.
        /// </summary>
        private static readonly string[] masTypeFlag = { "Income", "Outgoing", "Deleted", "Draft", "Spam" };

        public static string gsGetMailFolderProperty(ClientInfo oClientInfo, int lFolderID, string sProperty)
        {
            // Properties are keyed by folder ID and property name, each property being its own
            // row.
            QueryParams p = new QueryParams("ID", lFolderID);
            p.AddParam("Name", sProperty);
            return DataMethods.gsGetDBValuePQ(oClientInfo, "PropertyValue", "tdMailFolderProperties", "MailFolderID=@ID AND PropertyName=@Name", p);
        }

        public static int glGetMailFolderProperty(ClientInfo oClientInfo, int lFolderID, string sProperty) => DataTypeFunctions.glCInt(gsGetMailFolderProperty(oClientInfo, lFolderID, sProperty));
        public static bool gbGetMailFolderProperty(ClientInfo oClientInfo, int lFolderID, string sProperty) => DataTypeFunctions.gbCBool(gsGetMailFolderProperty(oClientInfo, lFolderID, sProperty));

        public static DateTime gdtGetMailFolderProperty(ClientInfo oClientInfo, int lFolderID, string sProperty)
        {
            string s = gsGetMailFolderProperty(oClientInfo, lFolderID, sProperty);
            // Text that is not a date yields dtNull instead of throwing.
            return DataTypeFunctions.gbDate(s) ? DataTypeFunctions.gdtCDate(s) : DataTypeFunctions.dtNull;
        }

        public static bool gbUpdateMailFolderProperties(ClientInfo oClientInfo, int lFolderID, string sProperty, string sValue)
        {
            QueryParams p = new QueryParams("ID", lFolderID);
            p.AddParam("Name", sProperty);
            p.AddParam("Value", sValue);
            // Works by delete then insert, so the folder has at most one row for the property
            // afterwards. Returns true when the insert affected one row.
            DataMethods2.glDBDeletePQ(oClientInfo, "tdMailFolderProperties", "MailFolderID=@ID AND PropertyName=@Name", p);
            return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdMailFolderProperties (MailFolderID,PropertyName,PropertyValue) VALUES (@ID,@Name,@Value)", p) == 1;
        }

        /// <summary>The folder's properties by name, with FolderID.</summary>
        public static DynamicObject goLoadFolderProperties(ClientInfo oClientInfo, int lFolderID)
        {
            DynamicObject oProps = new DynamicObject();
            // FolderID is set before the stored properties, so a provider gets the ID and the
            // settings in one object.
            oProps.set_Prop("FolderID", lFolderID);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "PropertyName,PropertyValue", "tdMailFolderProperties", "MailFolderID=@ID", new QueryParams("ID", lFolderID), "", "");
            for (; !rs.EOF; rs.MoveNext()) oProps.set_Prop(rs["PropertyName"].sValue, rs["PropertyValue"].sValue);
            return oProps;
        }

        /// <summary>True while the folder's failed logins (FailureCount) stay within AutoSynchron_MaxErrorCount.</summary>
        public static bool gbCheckLoginErrorCount(ClientInfo oClientInfo, int lFolderID) =>
            glGetMailFolderProperty(oClientInfo, lFolderID, "FailureCount") <= GeneralProperties.glGetGeneralProperty(oClientInfo, "AutoSynchron_MaxErrorCount", 10);

        /// <summary>Counts a failed login (FailureCount, FailureDate); the new count.</summary>
        public static int glUpdateLoginErrorCount(ClientInfo oClientInfo, int lFolderID)
        {
            // Reads, adds one and writes back: FailureCount 3 becomes 4 and FailureDate becomes
            // now. gbCheckLoginErrorCount then allows logins while the count stays at or below
            // AutoSynchron_MaxErrorCount, 10 when that property is not set.
            int lCount = glGetMailFolderProperty(oClientInfo, lFolderID, "FailureCount") + 1;
            gbUpdateMailFolderProperties(oClientInfo, lFolderID, "FailureCount", lCount.ToString());
            gbUpdateMailFolderProperties(oClientInfo, lFolderID, "FailureDate", DataTypeFunctions.gsCStr(DateTime.Now));
            return lCount;
        }

        /// <summary>The folder fetches with the licensed library's client (property UseRebex).</summary>
        public static bool gbUseRebex(ClientInfo oClientInfo, int lFolderID) => gbGetMailFolderProperty(oClientInfo, lFolderID, "UseRebex");

        public static string gsGetFolderTypeName(ClientInfo oClientInfo, int lFolderID) =>
            DataMethods.gsGetDBValuePQ(oClientInfo, "MailFolderType", "tdMailFolders", "MailFolderID=@ID", new QueryParams("ID", lFolderID));

        public static string gsGetFolderOwner(ClientInfo oClientInfo, int lFolderID) =>
            DataMethods.gsGetDBValuePQ(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=@ID", new QueryParams("ID", lFolderID));

        public static int glGetMailFolderID(ClientInfo oClientInfo, int lMailID) =>
            DataMethods.glGetDBValuePQ(oClientInfo, "FolderID", "tdMailInfos", "MailID=@ID", new QueryParams("ID", lMailID));

        /// <summary>The folder's mail IDs, ";" separated (a server process's item list).</summary>
        public static string gsGetFolderMailIDs(ClientInfo oClientInfo, int lFolderID)
        {
            StringBuilder sb = new StringBuilder();
            // Results are ordered by MailID and joined with ";", as in "3;8;15".
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "MailID", "tdMailInfos", "FolderID=@ID", new QueryParams("ID", lFolderID), "", "MailID");
            for (; !rs.EOF; rs.MoveNext()) sb.Append(sb.Length == 0 ? "" : ";").Append(rs["MailID"].lValue);
            return sb.ToString();
        }

        /// <summary>The direct subfolders (MailFolderID).</summary>
        public static Recordset grsGetSubFolders(ClientInfo oClientInfo, int lFolderID) =>
            DataMethods.grsGetDBRecordsetPQ(oClientInfo, "MailFolderID", "tdMailFolders", "ParentFolderID=@ID", new QueryParams("ID", lFolderID), "", "MailFolderID");

        /// <summary>The top folder above lFolderID (itself at the top).</summary>
        public static int glGetMainFolder(ClientInfo oClientInfo, int lFolderID)
        {
            // Walks up ParentFolderID at most 50 steps, which also ends a loop in the parent
            // chain. Example: if 7 has parent 3, 3 has parent 1, and 1 has parent 0, the result is
            // 1.
            for (int i = 0; i < 50; i++)
            {
                int lParent = DataMethods.glGetDBValuePQ(oClientInfo, "ParentFolderID", "tdMailFolders", "MailFolderID=@ID", new QueryParams("ID", lFolderID));
                if (lParent == 0) break;
                lFolderID = lParent;
            }
            return lFolderID;
        }

        /// <summary>
        /// Reads the flag column of the type's row by name, passing false as the value to use when
        /// nothing is found.
        /// </summary>
        private static bool mbTypeFlag(ClientInfo oClientInfo, string sFolderType, FolderType lType) =>
            DataMethods.gbGetDBValuePQ(oClientInfo, masTypeFlag[(int)lType], "tsMailFolderTypes", "MailFolderTypeName=@Type", new QueryParams("Type", sFolderType), false);

        public static bool gbIsOutgoingFolder(ClientInfo oClientInfo, int lFolderID) =>
            mbTypeFlag(oClientInfo, gsGetFolderTypeName(oClientInfo, lFolderID), FolderType.wfFolderOutgoing);

        /// <summary>The owner's folder whose type is flagged as lType; 0 when there is none.</summary>
        public static int glGetSpecialFolder(ClientInfo oClientInfo, string sOwner, FolderType lType)
        {
            QueryParams p = new QueryParams("Owner", sOwner);
            // Only active folders (InActive=0) of the owner whose type has the flag column
            // non-zero are considered.
            return DataMethods.glGetDBValuePQ(oClientInfo, "f.MailFolderID", "tdMailFolders f INNER JOIN tsMailFolderTypes t ON t.MailFolderTypeName=f.MailFolderType",
                "f.Owner=@Owner AND f.InActive=0 AND t." + masTypeFlag[(int)lType] + "<>0", p);
        }

        public static int glGetDeletedFolder(ClientInfo oClientInfo, string sOwner) => glGetSpecialFolder(oClientInfo, sOwner, FolderType.wfFolderDeleted);
        public static int glGetDraftFolder(ClientInfo oClientInfo, string sOwner) => glGetSpecialFolder(oClientInfo, sOwner, FolderType.wfFolderDraft);

        /// <summary>
        /// The user's outgoing folder for the sender sEMail (folder property EMail), else the
        /// user's first one; sEMail empty takes the folder's address. 0 when the user has none.
        /// </summary>
        public static int glGetOutgoingFolder(ClientInfo oClientInfo, ref string sUser, ref string sEMail, ref string sOther)
        {
            QueryParams p = new QueryParams("Owner", sUser);
            p.AddParam("EMail", sEMail ?? "");
            string sFrom = "tdMailFolders f INNER JOIN tsMailFolderTypes t ON t.MailFolderTypeName=f.MailFolderType";
            string sWhere = "f.Owner=@Owner AND f.InActive=0 AND t.Outgoing<>0";
            // The first choice is an active outgoing folder whose EMail property equals sEMail
            // exactly; a null sEMail is searched as "".
            int lFolderID = DataMethods.glGetDBValuePQ(oClientInfo, "f.MailFolderID", sFrom,
                sWhere + " AND EXISTS (SELECT 1 FROM tdMailFolderProperties p WHERE p.MailFolderID=f.MailFolderID AND p.PropertyName='EMail' AND p.PropertyValue=@EMail)", p);
            // The fallback is the user's lowest-ID active outgoing folder, whatever its address.
            if (lFolderID == 0) lFolderID = DataMethods.glGetDBValuePQ(oClientInfo, "MIN(f.MailFolderID)", sFrom, sWhere, p);
            // sEMail is filled with the chosen folder's EMail property only when the caller gave
            // no address; sUser and sOther come back unchanged.
            if (lFolderID != 0 && string.IsNullOrEmpty(sEMail)) sEMail = gsGetMailFolderProperty(oClientInfo, lFolderID, "EMail");
            return lFolderID;
        }

        /// <summary>The user's outgoing folder for sEMail, made when there is none.</summary>
        public static int glCreateOutgoingFolder(ClientInfo oClientInfo, string sUser, string sEMail)
        {
            // sMail is a copy so that glGetOutgoingFolder filling it in by reference leaves sEMail
            // intact for the property write below.
            string sNone = "", sMail = sEMail;
            int lFolderID = glGetOutgoingFolder(oClientInfo, ref sUser, ref sMail, ref sNone);
            // Because of the fallback in glGetOutgoingFolder, any existing outgoing folder of the
            // user is returned even when its address differs. A new folder is made only when the
            // user has none.
            if (lFolderID != 0) return lFolderID;
            // The folder name is the translation of "Gesendet" from Dictionary.gsTranslate, and
            // its type is mfOutgoing.
            lFolderID = mlCreateFolder(oClientInfo, sUser, "Gesendet", "mfOutgoing");
            if (!string.IsNullOrEmpty(sEMail)) gbUpdateMailFolderProperties(oClientInfo, lFolderID, "EMail", sEMail);
            return lFolderID;
        }

        public static int glCreateDefaultIncomeFolder(ClientInfo oClientInfo, string sUser)
        {
            int lFolderID = glGetSpecialFolder(oClientInfo, sUser, FolderType.wfFolderIncome);
            // An existing income-flagged folder is returned as is; otherwise a folder named with
            // the translation of "Posteingang" and typed mfIncome is created.
            return lFolderID != 0 ? lFolderID : mlCreateFolder(oClientInfo, sUser, "Posteingang", "mfIncome");
        }

        private static int mlCreateFolder(ClientInfo oClientInfo, string sUser, string sName, string sType)
        {
            // Creates a top folder: no parent is given, and only the ID, name, type and owner are
            // inserted.
            int lFolderID = RecordID.glGetNextRecordID(oClientInfo, "tdMailFolders");
            QueryParams p = new QueryParams("ID", lFolderID);
            p.AddParam("Name", Dictionary.gsTranslate(oClientInfo, sName));
            p.AddParam("Type", sType);
            p.AddParam("Owner", sUser);
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdMailFolders (MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (@ID,@Name,@Type,@Owner)", p);
            return lFolderID;
        }
    }

    /// <summary>The subfolder look-up under the name the folder dialogs use.</summary>
    public class FolderFunctionsImap
    {
        /// <summary>
        /// These forward to FolderFunctions without adding checks of their own.
        /// </summary>
        public static Recordset frsGetSubFolders(ClientInfo oClientInfo, int lFolderID) => FolderFunctions.grsGetSubFolders(oClientInfo, lFolderID);
        public static bool gbUpdateMailFolderProperties(ClientInfo oClientInfo, int lFolderID, string sProperty, string sValue) => FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, sProperty, sValue);
        public static DynamicObject goLoadFolderProperties(ClientInfo oClientInfo, int lFolderID) => FolderFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
        public static int glGetMainFolder(ClientInfo oClientInfo, int lFolderID) => FolderFunctions.glGetMainFolder(oClientInfo, lFolderID);
    }

    /// <summary>Mail folder permissions.</summary>
    public class DBFunctions
    {
        public static string gsGetMailFolderOwner(ClientInfo oClientInfo, int lFolderID) => FolderFunctions.gsGetFolderOwner(oClientInfo, lFolderID);

        /// <summary>The mail's ID on its server (MessageProviderID).</summary>
        public static string gsGetMailMessageProviderID(ClientInfo oClientInfo, int lMailID) =>
            DataMethods.gsGetDBValuePQ(oClientInfo, "MessageProviderID", "tdMailInfos", "MailID=@ID", new QueryParams("ID", lMailID));

        /// <summary>
        /// Works on an EMail that holds only the ID: gbMoveMail updates the row by ID and raises
        /// Mail/SaveInfo with that object, whose other fields hold their defaults.
        /// </summary>
        public static bool gbMoveToTrash(ClientInfo oClientInfo, int lMailID, int lDeletedFolderID, string sAccount) =>
            new EMail { lMailID = lMailID }.gbMoveMail(oClientInfo, lDeletedFolderID);

        /// <summary>
        /// Deletes the contents and the mail row by ID, and returns true only when one mail row was
        /// removed.
        /// </summary>
        public static bool gbDeleteMailComplete(ClientInfo oClientInfo, int lMailID, string sAccount) =>
            new EMail { lMailID = lMailID }.gbDeleteComplete(oClientInfo, true, sAccount, false);

        /// <summary>The folder's permission groups (tsSecItemApprovals of entity 9800), ";" separated.</summary>
        public static bool gsGetFolderPermission(ClientInfo oClientInfo, DynamicObject oFolderInfo, ref string sPermission) =>
            gsGetFolderPermission(oClientInfo, oFolderInfo.get_lProp("FolderID", 0), ref sPermission);

        public static bool gsGetFolderPermission(ClientInfo oClientInfo, int lFolderID, ref string sPermission)
        {
            // sPermission is cleared first, then filled with the UserName values the query selects
            // for this folder, sorted and ";" separated. The method always returns true.
            sPermission = "";
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "UserName", "tsSecItemApprovals", "EntityID=9800 AND UserType=-1 AND ItemID=@ID", new QueryParams("ID", lFolderID), "", "UserName");
            for (; !rs.EOF; rs.MoveNext()) sPermission += (sPermission == "" ? "" : ";") + rs["UserName"].sValue;
            return true;
        }
    }

    /// <summary>Hands folder work to the provider that the folder's type names (IMAP, EWS).</summary>
    public class ImapTools
    {
        private static IMailFolderImap moProvider(ClientInfo oClientInfo, int lFolderID)
        {
            // The provider is chosen by the type of the top folder, so every subfolder uses the
            // provider of its top folder.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "BusinessTask,BusinessTaskFullName", "tsMailFolderTypes", "MailFolderTypeName=@Type",
                new QueryParams("Type", FolderFunctions.gsGetFolderTypeName(oClientInfo, FolderFunctions.glGetMainFolder(oClientInfo, lFolderID))), "", "");
            // Returns null when there is no type row, and also when the created object does not
            // implement IMailFolderImap, because of the "as" cast.
            if (rs.EOF) return null;
            return BasicFunctions.CreateObject(rs["BusinessTask"].sValue, rs["BusinessTaskFullName"].sValue) as IMailFolderImap;
        }

        public static bool gbStartSyncFolderMails(ClientInfo oClientInfo, int lFolderID, bool bDelete, bool bDeleteExistingMails, bool bTimerService)
        {
            IMailFolderImap o = moProvider(oClientInfo, lFolderID);
            // Returns false without a provider; otherwise it returns the provider's result,
            // computed on the caller's thread.
            return o != null && o.gbSyncFolderMails(oClientInfo, lFolderID, bDelete, bDeleteExistingMails, bTimerService);
        }

        /// <summary>Sends the read/answer flags of the mails to the server in the background.</summary>
        public static bool gbStartUploadMailFlags(ClientInfo oClientInfo, int lFolderID, string sMailIDs, DynamicObject oParams)
        {
            IMailFolderImap o = moProvider(oClientInfo, lFolderID);
            if (o == null) return false;
            // The work item captures the arguments. True means only that the work was queued; the
            // provider's result is not returned to the caller.
            ThreadPool.QueueUserWorkItem(x => o.gbUploadMailFlags(oClientInfo, lFolderID, sMailIDs, oParams));
            return true;
        }

        public static bool gbTryUploadMailAsync(ClientInfo oClientInfo, int lFolderID, int lMailID, DynamicObject oParams)
        {
            IMailFolderImap o = moProvider(oClientInfo, lFolderID);
            // Unlike the flags upload, this call waits for the provider and returns its answer.
            return o != null && o.gbTryUploadMailAsync(oClientInfo, lFolderID, lMailID, oParams);
        }

        /// <summary>A new Message-ID, "&lt;guid@host&gt;".</summary>
        public static string GetMessageID() => "<" + Guid.NewGuid().ToString("N") + "@" + Environment.MachineName + ">";
    }
}

namespace dorrador.Sys.Email
{
    /// <summary>The base of the password handlers that mail folders name.</summary>
    public class PasswordHandler
    {
        /// <summary>A password kept in a table field (as this database keeps it).</summary>
        public static string gsGetDecryptedPasswordEncryptDBEntry(ClientInfo oClientInfo, string sTable, string sField, string sClause) =>
            DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sClause);

        /// <summary>The mail folder's password (folder property Password, as this database keeps it).</summary>
        public static string gsGetDecryptedPasswordEncryptTable(ClientInfo oClientInfo, int lFolderID, bool bMailFolder) =>
            FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderID, "Password");
    }
}
