/*
 * Builds an EMail from SaveMailParams and either stores it as a draft or saves it to an outgoing
 * folder and sends it through an EmailClient. After a successful send it records contacts, events
 * and payment-batch links, and may start an asynchronous upload to a linked IMAP folder.
 * gbSaveMail drives the whole flow: it resolves the folder, parses recipients, assembles body and
 * attachments, persists with gbSaveInfo, raises the SendManual before-event (which can take over
 * delivery), sends, and finally raises the SendManual after-event. gbReSendMail reloads a stored
 * mail by ID and sends it again through the same event and client setup, without the contact,
 * event or upload steps. The remaining helpers write a stored mail to disk, format an address,
 * read folder properties and create a user's default folders, publishing their IDs in a
 * DynamicObject.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using static dorrador.Sys.Data.PublicEnums;


namespace dorrador.BusinessTasks.Base.MailTools
{
    public partial class MailTools
    {
        #region public functions

        /// <summary>
        /// Speichert eine Mail als Entwurf oder versendet sie.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oSaveParams">Die Daten der Mail. Wird kein User angegeben, dann wird aktueller User verwendet.</param>
        /// <returns></returns>
        public static bool gbSaveMail(ClientInfo oClientInfo, SaveMailParams oSaveParams)
        {
            // ID of the IMAP outgoing folder linked to the mail folder. It stays 0 for drafts and
            // when no link exists or the link is stale. A non-zero value later triggers an
            // asynchronous upload, but only when the client did not report a direct send.
            int lOutgoing = 0;
            string sMailFolderType = null;

            int lFolderID = 0;

            // The resolved user name is used below for the outgoing and draft folder lookups,
            // gbSaveInfo, deletion after a failed send, and contact creation.
            if (oSaveParams.sUserName.bIsNullOrEmpty())
                oSaveParams.sUserName = oClientInfo.oClientProperties.sCurrentUser;

            // sFrom must not be null here, because Trim is called on it directly; the trimmed
            // value is written back into the parameters.
            oSaveParams.sFrom = oSaveParams.sFrom.Trim();

            EMail oMail = new EMail() { oFrom = new EMailAddress(oSaveParams.sFrom) };

            // An explicit folder or a send request takes the outgoing-folder path. Otherwise the
            // mail is a plain draft placed in the user's draft folder, and lOutgoing and lFolderID
            // stay 0.
            if (oSaveParams.lFolderID != 0 || oSaveParams.bSend)
            {
                lFolderID = oSaveParams.lFolderID;
                if (lFolderID == 0)
                {
                    // When sending without a folder, event handlers may supply one by setting
                    // OutgoingFolder. The property is seeded with 0 so an untouched value can be
                    // detected.
                    DynamicObject oParams = new DynamicObject();
                    oParams.set_Prop("UserName", oSaveParams.sUserName);
                    oParams.set_Prop("EMail", oMail.oFrom.sEMail);
                    oParams.set_Prop("OutgoingFolder", lFolderID);

                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MailTools", "SaveMailGetOutgoingFolder", "", oParams);

                    // A value still 0 after the event means no handler chose a folder, so
                    // glCreateOutgoingFolder is asked for one for this user and sender address.
                    lFolderID = oParams.get_lProp("OutgoingFolder");
                    if (lFolderID == 0)
                    {
                        lFolderID = dorrador.Sys.Email.FolderFunctions.glCreateOutgoingFolder(oClientInfo, oSaveParams.sUserName, oMail.oFrom.sEMail);
                    }
                }

                // The resolved folder is written back so the caller sees which folder was used.
                oSaveParams.lFolderID = lFolderID;

                oMail.lFolderID = lFolderID;
                // A return of 0 means the mail folder has no IMAP outgoing folder configured.
                lOutgoing = FolderFunctions.glGetMailFolderProperty(oClientInfo, lFolderID, "IMAPOutgoingMailFolderID");

                if (lOutgoing != 0)
                {
                    sMailFolderType = dorrador.Sys.Email.FolderFunctions.gsGetFolderTypeName(oClientInfo, lOutgoing);
                    // A linked folder with no type name is treated as gone. Its link property is
                    // reset to "0" in the database and lOutgoing cleared, so no upload is
                    // attempted later.
                    if (string.IsNullOrEmpty(sMailFolderType))
                    {
                        dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "IMAPOutgoingMailFolderID", "0");
                        lOutgoing = 0;
                    }
                }
            }
            else
                oMail.lFolderID = dorrador.Sys.Email.FolderFunctions.glGetDraftFolder(oClientInfo, oSaveParams.sUserName);

            string sContentType;
            // Only 0 selects HTML; any other value, for example 1 or 2, selects plain text. The
            // same string is used for the mail and for its body entry.
            if (oSaveParams.lContentType == 0)
                sContentType = "text/html";
            else
                sContentType = "text/plain";

            oMail.lMailID = oSaveParams.lMailID;
            // The date is the local time at which the save runs, not a client-supplied value.
            oMail.dtDate = DateTime.Now;
            oMail.sContentType = sContentType;
            oMail.sSubject = oSaveParams.sSubject;
            oMail.lPriority = oSaveParams.lPriority;
            oMail.lMailPermission = oSaveParams.lMailPermission;
            oMail.sMailType = oSaveParams.sMailType;
            oMail.sMailTypeParam = oSaveParams.sMailTypeParam;
            oMail.sFromAdd = oSaveParams.sFromAdd;

            // Contact fields arrive as strings and are converted with glCInt; the same integers
            // later go to lAddContact.
            int lContactType = DataTypeFunctions.glCInt(oSaveParams.sContactType);
            int lContactTopic = DataTypeFunctions.glCInt(oSaveParams.sContactTopic);
            int lContactResult = DataTypeFunctions.glCInt(oSaveParams.sContactResult);
            int lContactOpportunityID = 0;
            // An opportunity ID in the dynamic parameters takes precedence. lContactOpportunityID
            // is used only when oDynParams is null or its value is 0.
            if (oSaveParams.oDynParams != null)
                lContactOpportunityID = oSaveParams.oDynParams.get_lProp("ContactOpportunityID");

            if (lContactOpportunityID == 0)
                lContactOpportunityID = oSaveParams.lContactOpportunityID;

            // Contact data and the notification flags are packed into sAddionalInfo so they are
            // stored with the mail.
            oMail.sAddionalInfo = msGetAddionalInfo(oSaveParams.sContactDesc, lContactType, lContactTopic, lContactResult, lContactOpportunityID, oSaveParams.lProjectID, oSaveParams.lSalesProject, oSaveParams.lEventID, oSaveParams.bDispositionNotification, oSaveParams.bDeliveryNotificationOnFailure, oSaveParams.bDeliveryNotificationOnSuccess, oSaveParams.bDeliveryNotificationDelay);

            // Set to the first valid To address and used only for signature placeholder
            // replacement. It stays null when there is no valid To address, even if CC or BCC are
            // filled.
            EMailAddress oSender = null;

            bool bValidMail = false;
            // The To field is split on ";". Each valid entry missing its address or alias is
            // completed through SetEMail or SetEMailAlias before it is added. bValidMail turns
            // true on the first valid address in To, CC or BCC.
            foreach (string sTo in StringFunctions.Split(oSaveParams.sTo, ";"))
            {
                if (oSaveParams.sTo.bIsNotNullOrEmpty())
                {
                    EMailAddress oToAddress = new EMailAddress(sTo);

                    if (oToAddress.bValid)
                    {
                        if (string.IsNullOrEmpty(oToAddress.sEMail))
                            oToAddress.SetEMail(oClientInfo);

                        if (string.IsNullOrEmpty(oToAddress.sEMailAlias))
                            oToAddress.SetEMailAlias(oClientInfo);

                        oMail.colTo.Add(oToAddress);
                        bValidMail = true;

                        if (oSender == null)
                            oSender = oToAddress;
                    }
                }
            }

            // CC entries are handled like To entries, but never become oSender.
            foreach (string sCC in StringFunctions.Split(oSaveParams.sCC, ";"))
            {
                if (oSaveParams.sCC.bIsNotNullOrEmpty())
                {
                    EMailAddress oCCAddress = new EMailAddress(sCC);

                    if (oCCAddress.bValid)
                    {
                        if (string.IsNullOrEmpty(oCCAddress.sEMail))
                            oCCAddress.SetEMail(oClientInfo);

                        if (string.IsNullOrEmpty(oCCAddress.sEMailAlias))
                            oCCAddress.SetEMailAlias(oClientInfo);

                        oMail.colCC.Add(oCCAddress);
                        bValidMail = true;
                    }
                }
            }

            // BCC entries are handled like CC entries.
            foreach (string sBCC in StringFunctions.Split(oSaveParams.sBCC, ";"))
            {
                if (oSaveParams.sBCC.bIsNotNullOrEmpty())
                {
                    EMailAddress oBCCAddress = new EMailAddress(sBCC);

                    if (oBCCAddress.bValid)
                    {
                        if (string.IsNullOrEmpty(oBCCAddress.sEMail))
                            oBCCAddress.SetEMail(oClientInfo);

                        if (string.IsNullOrEmpty(oBCCAddress.sEMailAlias))
                            oBCCAddress.SetEMailAlias(oClientInfo);

                        oMail.colBCC.Add(oBCCAddress);
                        bValidMail = true;
                    }
                }
            }

            // Only sending requires a recipient; a draft can be saved with empty To, CC and BCC.
            // The error is added to oClientInfo.oErrors and nothing is saved.
            if (oSaveParams.bSend && !bValidMail)
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Sie müssen in die Felder 'An','CC' oder 'BCC' mindestens einen Namen eingeben."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // Signature placeholders are replaced using the first To recipient before the body is
            // stored, so draft and sent mail hold the same resolved text.
            oSaveParams.sContent = gsChangeSignaturPlaceholder(oClientInfo, oSender, oSaveParams.sContent, false);

            EMailContent oContentEntry = new EMailContent();
            oContentEntry.sContentBody = oSaveParams.sContent;
            oContentEntry.sContentType = sContentType;
            // bResetDocSyntax may rewrite the body. The result is copied back into
            // oSaveParams.sContent so the send step below uses exactly the stored text.
            oContentEntry.bResetDocSyntax();

            oSaveParams.sContent = oContentEntry.sContentBody;
            oMail.colMailBody.Add(oContentEntry);

            // Documents referenced inside the body come back comma-separated. They are appended to
            // sDocIDs so they are also stored as mail contents. Example: sDocIDs "12" plus
            // integrated "34$5" gives "12,34$5".
            string sIntegratedDocs = oContentEntry.sGetIntegratedDocs();
            List<string> lstIntegratedDocs = null;

            // A null sDocIDs becomes empty so the concatenation and trimming below work.
            if (oSaveParams.sDocIDs == null)
                oSaveParams.sDocIDs = string.Empty;

            if (sIntegratedDocs.bIsNotNullOrEmpty())
            {
                lstIntegratedDocs = new List<string>(sIntegratedDocs.Split(','));
                if (oSaveParams.sDocIDs.bIsNotNullOrEmpty())
                    oSaveParams.sDocIDs += ",";

                oSaveParams.sDocIDs += sIntegratedDocs;
            }

            oSaveParams.sDocIDs = StringFunctions.Trim(oSaveParams.sDocIDs);

            if (oSaveParams.sDocIDs.bIsNotNullOrEmpty())
            {
                // Each entry is "DocID" or "DocID$PrivateDocID", and an entry already present in
                // colAttachments is skipped. Example: "34$5" gives lDocID 34 and lPrivateDocID 5,
                // while "12" gives 12 and 0.
                foreach (string sDocID in oSaveParams.sDocIDs.Split(','))
                {
                    if (!oMail.colAttachments.get_bItemExists(sDocID))
                    {
                        string[] asPars = sDocID.Split(new char[] { '$' });
                        int lDocID = DataTypeFunctions.glCInt(asPars[0]);
                        int lPrivateDocID = 0;

                        if (asPars.Length > 1)
                            lPrivateDocID = DataTypeFunctions.glCInt(asPars[1]);

                        EMailContent oDoc = new EMailContent();
                        oDoc.bSetDocumentInfo(oClientInfo, lDocID, lPrivateDocID);

                        // Only documents not referenced in the body get the "attachment"
                        // disposition; integrated documents keep their default. The check compares
                        // the whole entry string, so "34" and "34$5" count as different.
                        if (lstIntegratedDocs == null || !lstIntegratedDocs.Contains(sDocID))
                            oDoc.sContentDisposition = "attachment";

                        oMail.colAttachments.Add(oDoc, sDocID);
                    }
                }

                // The folder's permission string is copied to the mail as document permissions.
                // This happens only when there are documents to attach.
                string sFolderPermission = string.Empty;
                dorrador.Sys.Email.DBFunctions.gsGetFolderPermission(oClientInfo, oMail.lFolderID, ref sFolderPermission);
                oMail.sAddDocumentPermissions = sFolderPermission;
            }

            // Permission groups are comma-separated, unlike the ";" used for recipients.
            foreach (string sGroupName in StringFunctions.Split(oSaveParams.sMailPermissionGroups, ","))
                oMail.colPermissionGroups.Add(sGroupName);

            // A mail is a draft exactly when it is not being sent, and only a sent mail gets a new
            // message ID.
            oMail.bIsDraft = !oSaveParams.bSend;
            oMail.lAnswerMailID = oSaveParams.lAnswerMailID;
            if (oSaveParams.bSend)
            {
                oMail.sMessageID = dorrador.Sys.Email.ImapTools.GetMessageID();
            }

            // gbSaveInfo persists the mail and assigns its ID when new. Mail and folder IDs are
            // copied back so the caller can reopen the mail. Everything below runs only when this
            // save succeeded and a send was requested.
            bool lRet = oMail.gbSaveInfo(oClientInfo, oSaveParams.sUserName);
            oSaveParams.lMailID = oMail.lMailID;
            oSaveParams.lFolderID = oMail.lFolderID;

            if (lRet)
            {
                if (oSaveParams.bSend)
                {
                    // Document placeholders marked "$Doc" are filled in the body handed to the
                    // client. The stored body keeps its unfilled form.
                    oSaveParams.sContent = DocDocumentsT.gsFillDocuments(oClientInfo, oSaveParams.sContent, false, true, "$Doc");
                    DynamicObject oParams = new DynamicObject();
                    string sErr = "";

                    // Handlers of the SendManual before-event see both the mail and the
                    // parameters. A false result aborts with sErr as the error, while the already
                    // saved mail is left in place.
                    oParams.set_Prop("Mail", oMail);
                    oParams.set_Prop("SaveParams", oSaveParams);

                    if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MailTools", "SendManual", Convert.ToString(oSaveParams.lMailID), oParams, ref sErr))
                    {
                        oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }

                    // Set to true only when a successful send reports EWS. A true value suppresses
                    // the later IMAP upload.
                    bool bMailSent = false;

                    // When a handler set SendManual, it performed delivery itself and its
                    // SendSuccess flag becomes the result. Otherwise this method sends the mail.
                    if (!oParams.get_bProp("SendManual"))
                    {
                        int lCertificateID = 0;
                        string sPWD = string.Empty;
                        bool bEncrypt = false;

                        // Signing certificate, password and encryption flag come from the dialog
                        // XML in DlgParamsXML. The password is read only when the certificate ID
                        // is positive.
                        if (oSaveParams.oDynParams != null)
                        {
                            dorrador.Sys.Xml.XmlDocument oDocXMLParams = (dorrador.Sys.Xml.XmlDocument)oSaveParams.oDynParams.get_oProp("DlgParamsXML");
                            dorrador.Sys.Xml.XmlNode oNode = oDocXMLParams?.selectSingleNode("//Call/Params/DlgParams/cboMailCertificates");

                            if (oNode != null)
                            {
                                lCertificateID = DataTypeFunctions.glCInt(oNode.text);
                                if (lCertificateID > 0)
                                {
                                    oNode = oDocXMLParams.selectSingleNode("//Call/Params/DlgParams/txtPWD");
                                    if (oNode != null)
                                        sPWD = oNode.text;
                                }
                            }

                            oNode = oDocXMLParams?.selectSingleNode("//Call/Params/DlgParams/chkEncryptMessage");
                            if (oNode != null)
                                bEncrypt = DataTypeFunctions.gbCBool(oNode.text);
                        }

                        // The Rebex client is used when encrypting, when a positive certificate ID
                        // comes with a non-empty password, or when the global MailSendUseRebex
                        // setting is true. Otherwise the plain EmailClient is used. Example:
                        // certificate 3, empty password, no encryption and the setting false gives
                        // EmailClient.
                        EmailClient oEmail = ((!(!bEncrypt && (lCertificateID <= 0 || string.IsNullOrEmpty(sPWD))) || DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='MailSendUseRebex' AND UserID='ALL'", false, wfEnumDataSources.wfDataSourceData))) ? new EmailClientRebex() : new EmailClient();

                        oEmail.lOutgoingMailFolder = lOutgoing;
                        oEmail.sFrom = oMail.sFrom;
                        oEmail.sFromAlias = oMail.sFromAlias;
                        // Recipient strings are expanded with mailing lists. No BCC alias is
                        // passed.
                        oEmail.sTo = oMail.get_sToWithMailingList(oClientInfo);
                        oEmail.sToAlias = oMail.get_sToAliasWithMailingList(oClientInfo);
                        oEmail.sCC = oMail.get_sCCWithMailingList(oClientInfo);
                        oEmail.sCCAlias = oMail.get_sCCAliasWithMailingList(oClientInfo);
                        oEmail.sBCC = oMail.get_sBCCWithMailingList(oClientInfo);
                        oEmail.sSubject = oMail.sSubject;
                        oEmail.sBody = oSaveParams.sContent;
                        oEmail.lMailFormat = wfEnumBodyFormat.BodyFormatHtml;
                        oEmail.lMailSignCertificate = lCertificateID;
                        oEmail.sCertificatePwd = sPWD;
                        oEmail.bEncryptMessage = bEncrypt;

                        // The body format follows the stored content type, replacing the HTML
                        // default set above.
                        if (oMail.sContentType == "text/html")
                            oEmail.lMailFormat = wfEnumBodyFormat.BodyFormatHtml;
                        else
                            oEmail.lMailFormat = wfEnumBodyFormat.BodyFormatPlain;

                        // sAttachments lists "DocID$PrivateDocID" per attachment for the client,
                        // while sDocIDs is rebuilt with plain document IDs for the contact
                        // records. Example: attachments 12/0 and 34/5 give "12$0,34$5" and
                        // "12,34".
                        string sAttachments = string.Empty;
                        oSaveParams.sDocIDs = string.Empty;

                        foreach (EMailContent oDoc in oMail.colAttachments)
                        {
                            if (!string.IsNullOrEmpty(sAttachments))
                                sAttachments += ",";

                            if (!string.IsNullOrEmpty(oSaveParams.sDocIDs))
                                oSaveParams.sDocIDs += ",";

                            sAttachments += oDoc.lDocID + "$" + oDoc.lPrivateDocID;
                            oSaveParams.sDocIDs += oDoc.lDocID;
                        }

                        oEmail.bAddDocuments(oClientInfo, sAttachments);

                        oEmail.lImportance = oMail.lPriority;
                        oEmail.bDispositionNotification = oSaveParams.bDispositionNotification;
                        oEmail.bDeliveryNotificationOnFailure = oSaveParams.bDeliveryNotificationOnFailure;
                        oEmail.bDeliveryNotificationOnSuccess = oSaveParams.bDeliveryNotificationOnSuccess;
                        oEmail.bDeliveryNotificationDelay = oSaveParams.bDeliveryNotificationDelay;
                        oEmail.bAllowAsyncTransfer = oSaveParams.bAsyncTransfer;
                        oEmail.lMailID = oMail.lMailID;
                        oEmail.sMessageID = oMail.sMessageID;

                        // The client is configured from the mail folder's settings before the
                        // send.
                        gbSetUpMailClient(oClientInfo, lFolderID, oEmail);

                        lRet = oEmail.bSend(oClientInfo);

                        // On failure the stored mail is deleted completely and lMailID reset to 0,
                        // so the caller is not left holding an ID for a removed mail.
                        if (lRet)
                            bMailSent = oEmail.EWS;
                        else
                        {
                            oMail.gbDeleteComplete(oClientInfo, true, oSaveParams.sUserName, true);
                            oSaveParams.lMailID = 0;
                        }
                    }
                    else
                        lRet = oParams.get_bProp("SendSuccess");

                    // Contact creation is suppressed for private mails only when the global
                    // NotCreateContactForPrivateMails setting is true.
                    bool bNotCreateContactForPrivateMails = oMail.lMailPermission == wfEnumMailPermission.MailPermissionPrivate && DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID = 'ALL' AND PropertyName='NotCreateContactForPrivateMails'", false, wfEnumDataSources.wfDataSourceData);

                    // Contacts are created only after a successful send (including SendSuccess
                    // from a handler) and only when a contact description was given.
                    if (lRet && oSaveParams.sContactDesc.bIsNotNullOrEmpty() && !bNotCreateContactForPrivateMails)
                    {
                        // An HTML body is converted with gsConvertMailText. When there is no HTML
                        // part, the plain text part is used as it is.
                        string sMailText = oMail.sContentBody("text/html");
                        if (sMailText.bIsNotNullOrEmpty())
                            sMailText = gsConvertMailText(sMailText, false);
                        else
                            sMailText = oMail.sContentBody("text/plain");

                        // With OnlyOneContact set, each address ID is remembered under the key
                        // "ID"+ID after its first contact. An address listed in both To and CC
                        // then gets one contact; without the setting, every occurrence gets its
                        // own.
                        bool bOnlyOneContact = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID = 'ALL' AND PropertyName='OnlyOneContact'", false, wfEnumDataSources.wfDataSourceData);

                        Collection AllreadyCreatedContacts = new Collection();

                        // Only recipients resolved to an address (lAddressID not 0) get contacts.
                        // The To loop also passes oDynParams, which the CC and BCC loops do not.
                        foreach (EMailAddress to in oMail.colTo)
                        {
                            if (to.lAddressID != 0)
                            {
                                if (!AllreadyCreatedContacts.get_bItemExists("ID" + to.lAddressID.ToString()))
                                {
                                    if (bOnlyOneContact)
                                        AllreadyCreatedContacts.Add("ID" + to.lAddressID.ToString(), "ID" + to.lAddressID.ToString());

                                    lAddContact(oClientInfo, to.lAddressID, lContactType, lContactTopic, oSaveParams.sContactDesc, lContactResult, oMail.lMailID, to.lContactID, oSaveParams.lEventID, oSaveParams.lProjectID, sMailText, oSaveParams.lSalesProject, oSaveParams.sDocIDs, oSaveParams.sUserName, oSaveParams.oDynParams);
                                }
                            }
                        }

                        foreach (EMailAddress oCC in oMail.colCC)
                        {
                            if (oCC.lAddressID != 0)
                            {
                                if (!AllreadyCreatedContacts.get_bItemExists("ID" + oCC.lAddressID.ToString()))
                                {
                                    if (bOnlyOneContact)
                                        AllreadyCreatedContacts.Add("ID" + oCC.lAddressID.ToString(), "ID" + oCC.lAddressID.ToString());

                                    lAddContact(oClientInfo, oCC.lAddressID, lContactType, lContactTopic, oSaveParams.sContactDesc, lContactResult, oMail.lMailID, oCC.lContactID, oSaveParams.lEventID, oSaveParams.lProjectID, sMailText, oSaveParams.lSalesProject, oSaveParams.sDocIDs, oSaveParams.sUserName);
                                }
                            }
                        }

                        foreach (EMailAddress oBCC in oMail.colBCC)
                        {
                            if (oBCC.lAddressID != 0)
                            {
                                if (!AllreadyCreatedContacts.get_bItemExists("ID" + oBCC.lAddressID.ToString()))
                                {
                                    if (bOnlyOneContact)
                                        AllreadyCreatedContacts.Add("ID" + oBCC.lAddressID.ToString(), "ID" + oBCC.lAddressID.ToString());

                                    lAddContact(oClientInfo, oBCC.lAddressID, lContactType, lContactTopic, oSaveParams.sContactDesc, lContactResult, oMail.lMailID, oBCC.lContactID, oSaveParams.lEventID, oSaveParams.lProjectID, sMailText, oSaveParams.lSalesProject, oSaveParams.sDocIDs, oSaveParams.sUserName);
                                }
                            }
                        }
                    }

                    // When an event ID is given, only To recipients with an address are linked to
                    // it; CC and BCC are not.
                    if (lRet && oSaveParams.lEventID != 0)
                    {
                        foreach (EMailAddress to in oMail.colTo)
                        {
                            if (to.lAddressID != 0)
                                gAddEvent(oClientInfo, to.lAddressID, to.lContactID, oSaveParams.lEventID);
                        }
                    }

                    if (lRet)
                    {
                        // For mail type paymentproposals or debitadviceproposals (matched
                        // case-insensitively) with a positive numeric parameter, the batch
                        // position row gets this MailID. Example: type "PaymentProposals" and
                        // param "57" updates tdPaymentBatchPos where PosID=57. sMailType must not
                        // be null here, since ToLower is called on it.
                        if (!string.IsNullOrEmpty(oMail.sMailTypeParam))
                        {
                            string sUpdateTable = null;
                            switch (oMail.sMailType.ToLower())
                            {
                                case ("paymentproposals"):
                                    {
                                        sUpdateTable = "tdPaymentBatchPos";
                                    }
                                    break;
                                case ("debitadviceproposals"):
                                    {
                                        sUpdateTable = "tdDebitAdviceBatchPos";
                                    }
                                    break;
                            }

                            if (!String.IsNullOrEmpty(sUpdateTable))
                            {
                                int paymentID = DataTypeFunctions.glCInt(oMail.sMailTypeParam);
                                if (paymentID > 0)
                                {
                                    dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, sUpdateTable, "MailID=" + oMail.lMailID.ToString(), "PosID=" + paymentID.ToString());
                                }
                            }
                        }
                    }

                    if (lRet)
                    {
                        if (lOutgoing != 0 && !bMailSent) // Wurde die Mail nicht direkt gesendet muss sie versetzt werden.
                        {
                            DynamicObject oAsyncMove = new DynamicObject();
                            oAsyncMove.set_Prop("Move", lOutgoing);

                            // For a server name containing ".office", the code checks whether the
                            // copy folder's root belongs to the same user. If it does, a delay
                            // value of 10000 is added to the move parameters.
                            string sServer = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "PropertyName='Server' AND MailFolderID=" + lFolderID, "", wfEnumDataSources.wfDataSourceData);

                            if (sServer.ToLower().Contains(".office"))
                            {
                                int lCopyFolder = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "PropertyName='RootFolderID' AND MailFolderID=" + lOutgoing, 0, wfEnumDataSources.wfDataSourceData);
                                if (lCopyFolder > 0)
                                {
                                    string sOutUser = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "PropertyName='User' AND MailFolderID=" + lFolderID, "", wfEnumDataSources.wfDataSourceData);
                                    if (!string.IsNullOrEmpty(sOutUser))
                                    {
                                        string sCopyUser = DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", "PropertyName='User' AND MailFolderID=" + lCopyFolder, "", wfEnumDataSources.wfDataSourceData);
                                        if (string.Equals(sOutUser, sCopyUser, StringComparison.CurrentCultureIgnoreCase))
                                        {
                                            // Wenn das Copyfolder im selben Postfach liegt, müssen wir warten bis die Mail auf dem Exchange angekommen ist. 
                                            oAsyncMove.set_Prop("delay", 10000);  
                                        }
                                    }
                                }
                            }

                            // The upload result replaces lRet, so a failed upload makes the method
                            // return false even though the mail was sent.
                            lRet = dorrador.Sys.Email.ImapTools.gbTryUploadMailAsync(oClientInfo, lOutgoing, oSaveParams.lMailID, oAsyncMove);
                        }
                        // The sent mail is marked read for the current client user, not for
                        // sUserName. The answered mail, when given, gets the answer mode.
                        gbMailReadStatus(oClientInfo, oMail.lMailID, true, oClientInfo.oClientProperties.sCurrentUser, oSaveParams.bUpdateOnImapServer);
                        gbMailAnswerStatus(oClientInfo, oSaveParams.lAnswerMailID, oSaveParams.lAnswerMode, oSaveParams.bUpdateOnImapServer);
                    }

                    // The after-event is raised whether or not the send succeeded, with OK
                    // carrying the result. Its own result is not checked.
                    oParams.set_Prop("OK", lRet);
                    oParams.set_Prop("Mail", oMail);
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "MailTools", "SendManual", Convert.ToString(oSaveParams.lMailID), oParams, ref sErr);
                }
            }

            // For a draft this is the result of gbSaveInfo. For a send it is the send, handler or
            // upload result.
            return lRet;
        }

        /// <summary>
        /// Keeps the strict behaviour for invalid addresses.
        /// </summary>
        public static string gsSaveMailToDisk(ClientInfo oClientInfo, ref int lMailID)
        {
            return gsSaveMailToDisk(oClientInfo, ref lMailID, false);
        }

        /// <summary>
        /// Returns an empty string when the mail cannot be loaded. Otherwise it returns whatever
        /// EMail.gsSaveMailToDisk produces.
        /// </summary>
        public static string gsSaveMailToDisk(ClientInfo oClientInfo, ref int lMailID, bool bIgnoreInvalidMailAddresses)
        {
            dorrador.Sys.Email.EMail oMail = new dorrador.Sys.Email.EMail();

            if (oMail.gbLoadInfo(oClientInfo, lMailID))
            {
                return oMail.gsSaveMailToDisk(oClientInfo, bIgnoreInvalidMailAddresses);
            }

            return string.Empty;
        }

        /// <summary>
        /// Sends an already stored mail again by ID. The same SendManual before-event can veto the
        /// send or take it over, as in gbSaveMail.
        /// </summary>
        public static bool gbReSendMail(ClientInfo oClientInfo, ref int lMailID)
        {
            dorrador.Sys.Email.EMail oMail = new dorrador.Sys.Email.EMail();
            oMail.gbLoadInfo(oClientInfo, lMailID);

            string sAttachments;
            bool bRet;
            string content;

            content = oMail.sContentBody("text/html");
            if (string.IsNullOrEmpty(content))
                content = oMail.sContentBody("text/plain");

            DynamicObject oParams = new DynamicObject();
            string sErr = "";

            oParams.set_Prop("Mail", oMail);
            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MailTools", "SendManual", Convert.ToString(lMailID), oParams, ref sErr))
            {
                oClientInfo.oErrors.bAdd(0, sErr, "", wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            if (!oParams.get_bProp("SendManual"))
            {            
                // The client here is chosen only by the global MailSendUseRebex setting; no
                // certificate or encryption options are read.
                EmailClient oEmail = (((DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='MailSendUseRebex' AND UserID='ALL'", false, wfEnumDataSources.wfDataSourceData))) ? new EmailClientRebex() : new EmailClient());

                oEmail.sFrom = oMail.sFrom;
                oEmail.sTo = oMail.get_sToWithMailingList(oClientInfo);
                oEmail.sCC = oMail.get_sCCWithMailingList(oClientInfo);
                oEmail.sBCC = oMail.get_sBCCWithMailingList(oClientInfo);
                oEmail.sSubject = oMail.sSubject;
                oEmail.sFromAlias = oMail.sFromAlias;
                oEmail.sToAlias = oMail.get_sToAliasWithMailingList(oClientInfo);
                oEmail.sCCAlias = oMail.get_sCCAliasWithMailingList(oClientInfo);

                // HTML is preferred; the plain text part and plain format are used only when no
                // HTML part exists.
                content = oMail.sContentBody("text/html");
                if (string.IsNullOrEmpty(content))
                {
                    content = oMail.sContentBody("text/plain");
                    oEmail.sBody = content;
                    oEmail.lMailFormat = wfEnumBodyFormat.BodyFormatPlain;
                }
                else
                {
                    oEmail.sBody = content;
                    oEmail.lMailFormat = wfEnumBodyFormat.BodyFormatHtml;
                }

                // Only plain document IDs are passed here, without the private document part used
                // in gbSaveMail. Example: two attachments give "12,34".
                sAttachments = "";
                foreach (EMailContent oDoc in oMail.colAttachments)
                {
                    if (sAttachments.bIsNotNullOrEmpty())
                        sAttachments += "," + oDoc.lDocID;
                    else
                        sAttachments = oDoc.lDocID.ToString();
                }

                oEmail.bAddDocuments(oClientInfo, sAttachments);
                oEmail.lImportance = oMail.lPriority;

                // The mail's own folder supplies the client configuration. The send result, or the
                // handler's SendSuccess, is returned directly.
                gbSetUpMailClient(oClientInfo, oMail.lFolderID, oEmail);

                bRet = oEmail.bSend(oClientInfo);
            }
            else
                bRet = oParams.get_bProp("SendSuccess");

            return bRet;
        }

        /// <summary>
        /// The given fields are placed on a fresh EMailAddress and the formatted sAddress is
        /// returned, so the formatting rules stay in EMailAddress.
        /// </summary>
        public static string gsGetEMailAddress(string sEMail, string sEMailAlias, int lAddressID, int lContactID)
        {
            EMailAddress oAddress = new EMailAddress();

            oAddress.lAddressID = lAddressID;
            oAddress.lContactID = lContactID;
            oAddress.sEMail = sEMail;
            oAddress.sEMailAlias = sEMailAlias;

            return oAddress.sAddress;
        }

        /// <summary>
        /// Input entries are split on ";" and detail entries on "$;$". Each input is split at "["
        /// into address and alias, or taken as an address when it contains "@", or otherwise taken
        /// as an alias only.
        /// </summary>
        public void mMergeAddressInfo(ClientInfo oClientInfo, string sAddressInput, string sAddressDetail)
        {
            Collection colResult = new Collection();
            Collection colDetails = new Collection();
            string[] asInput = StringFunctions.Split(sAddressInput, ";");
            string[] asDetails = StringFunctions.Split(sAddressDetail, "$;$");
            string sEMail;
            string sAlias;
            int lPos;

            foreach (string sDetail in asDetails)
            {
                EMailAddress oDetailAddress = new EMailAddress(sDetail);
                colDetails.Add(oDetailAddress);
            }

            foreach (string sInput in asInput)
            {
                lPos = StringFunctions.InStr(0, sInput, "[", true);
                if (lPos > 0)
                {
                    sEMail = StringFunctions.Left(sInput, lPos);
                    sAlias = StringFunctions.Mid(sInput, lPos);
                    if (StringFunctions.Right(sAlias, 1) == "]")
                        sAlias = StringFunctions.Left(sAlias, sAlias.Length - 2);
                }
                else
                {
                    lPos = StringFunctions.InStr(0, sInput, "@", true);
                    if (lPos > 0)
                    {
                        sEMail = sInput;
                        sAlias = "";
                    }
                    else
                    {
                        sEMail = "";
                        sAlias = sInput;
                    }
                }

                foreach (EMailAddress oAddress in colDetails)
                {
                    if (sEMail == oAddress.sEMail)
                    {
                        // A detail entry matches only when both the address and a non-empty alias
                        // are equal, so input without an alias never matches. The first match per
                        // input ends the search.
                        if (sAlias.bIsNotNullOrEmpty() && sAlias == oAddress.sEMailAlias)
                        {
                            colResult.Add(oAddress);
                            break;
                        }
                    }
                }
            }
        }

        #endregion public functions

        #region private functions

        /// <summary>
        /// Ermittelt die zusätzlichen Eigenschaften eines Ordners (z.B.: GetAlltMessageBodys) 
        /// </summary>
        /// <param name="oClientInfo">Clientinfo</param>
        /// <param name="lMailFolderID">Mailfolder</param>
        /// <returns>Dynamisches Objekt mit den Eigenschaften</returns>
        /// <remarks></remarks>
        private static DynamicObject moLoadFolderProperties(ClientInfo oClientInfo, int lMailFolderID)
        {
            // FolderID is set before the rows are read, so a stored property named FolderID would
            // overwrite it. All other values are stored as strings under their PropertyName.
            DynamicObject oReturn = new DynamicObject();
            Recordset rsProps = DataMethods.grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue", "tdMailFolderProperties", "MailFolderID=" + lMailFolderID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);

            oReturn.set_Prop("FolderID", lMailFolderID);
            while (!rsProps.EOF)
            {
                oReturn.set_Prop(rsProps.get_Fields("PropertyName").sValue, rsProps.get_Fields("PropertyValue").sValue);
                rsProps.MoveNext();
            }

            return oReturn;
        }

        /// <summary>
        /// Liefert die Id des Ausgangsordners des aktuellen Anwenders für die angegebene Mailadresse.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sEMail"></param>
        /// <returns></returns>
        private static int mlGetOutgoingFolder(ClientInfo oClientInfo, string sEMail)
        {
            // Always resolves for the current client user, not for a passed user name.
            return dorrador.Sys.Email.FolderFunctions.glCreateOutgoingFolder(oClientInfo, oClientInfo.oClientProperties.sCurrentUser, sEMail);
        }

        /// <summary>
        /// The parameter is a mail ID: the folder is found through tdMailInfos.FolderID. An ID of 0
        /// returns an empty string without a query.
        /// </summary>
        public static string gsGetFolderTypeName(ClientInfo oClientInfo, int lMailID)
        {
            if (lMailID != 0)
                return DataMethods.gsGetDBValue(oClientInfo, "tdMailFolders.MailFolderType", "tdMailFolders inner join tdMailInfos on tdMailFolders.MailFolderID=tdMailInfos.FolderID", "tdMailInfos.MailID=" + lMailID.ToString(), "", wfEnumDataSources.wfDataSourceData);
            else
                return string.Empty;
        }

        /// <summary>
        /// Erstellt die Default-Objecte für den anwender. Also der Employee, Der IncomeFolder, der OutgoingFolder ...
        /// </summary>
        /// <param name="oClientinfo"></param>
        /// <param name="sUser"></param>
        /// <param name="oResultProps"></param>
        /// <returns></returns>
        public static bool gbCreateDefaults(ClientInfo oClientinfo, string sUser, DynamicObject oResultProps)
        {
            // sUser is used only for the employee. All folders below are created or looked up for
            // the current client user.
            MailTools.mlCreateEmployee(oClientinfo, sUser);

            int lFolder = dorrador.Sys.Email.FolderFunctions.glGetDeletedFolder(oClientinfo, oClientinfo.oClientProperties.sCurrentUser);
            oResultProps.set_Prop("DeletedFolderID", lFolder);

            lFolder = dorrador.Sys.Email.FolderFunctions.glGetDraftFolder(oClientinfo, oClientinfo.oClientProperties.sCurrentUser);
            oResultProps.set_Prop("DraftFolderID", lFolder);

            lFolder = dorrador.Sys.Email.FolderFunctions.glGetSpecialFolder(oClientinfo, oClientinfo.oClientProperties.sCurrentUser, FolderFunctions.FolderType.FOLDER_TYPE_SPAM);
            oResultProps.set_Prop("SpamFolderID", lFolder);

            lFolder = dorrador.Sys.Email.FolderFunctions.glCreateOutgoingFolder(oClientinfo, oClientinfo.oClientProperties.sCurrentUser, "");
            oResultProps.set_Prop("OutgoingFolderID", lFolder);

            lFolder = dorrador.Sys.Email.FolderFunctions.glCreateDefaultIncomeFolder(oClientinfo, oClientinfo.oClientProperties.sCurrentUser);
            oResultProps.set_Prop("IncomeFolderID", lFolder);

            // Default folders are inserted after the special folders are resolved. The method
            // returns true regardless of the individual results.
            MailTools.gbInsertDefaultFolder(oClientinfo);

            return true;
        }
        #endregion private functions
    }
}
