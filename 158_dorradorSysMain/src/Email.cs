using System;
using System.Net;
using System.Net.Mail;
using System.Text;
using System.Threading.Tasks;
using dorrador.Sys.Data;

namespace dorrador.Sys.Email
{
    /// <summary>
    /// Body format of a mail. The names after the first two are the other spellings the callers use.
    /// </summary>
    public enum wfEnumBodyFormat
    {
        BodyFormatPlain = 0,
        BodyFormatHtml = 1,
        wfFormatPlain = BodyFormatPlain, wfBodyFormatText = BodyFormatPlain, Text = BodyFormatPlain, cwfPlainText = BodyFormatPlain,
        wfBodyFormatHTML = BodyFormatHtml, wfeHTML = BodyFormatHtml
    }

    /// <summary>
    /// Importance of a mail, numbered as System.Net.Mail.MailPriority. The names after the first
    /// three are the other spellings the callers use.
    /// </summary>
    public enum wfEnumImportance
    {
        wfImportanceNormal = 0,
        wfImportanceLow = 1,
        wfImportanceHigh = 2,
        wfImpNormal = 0, Normal = 0, wfNormal = 0, mifNormal = 0, wfEnumMailPriorityNormal = 0, wfMailNormalPriority = 0,
        wfImpLow = 1, cwfImportanceLow = 1, wfeImportanceLow = 1,
        wfImpHigh = 2
    }

    /// <summary>
    /// Sends a mail by SMTP to the server in sSMTPServer (with lSMTPPort, sSMTPUser, sSMTPPwd,
    /// sSMTPDomain, bSMTPUseSSL), else to the one the option SMTPServer names, else to localhost,
    /// as the licence registration does. Address lists and their aliases are separated by ";".
    /// </summary>
    public partial class EmailClient
    {
        public string sFrom = "", sFromAlias = "", sSender = "";
        public string sTo = "", sToAlias = "", sCC = "", sCCAlias = "", sBCC = "";
        public string sSubject = "", sBody = "", sMessageID = "";
        public wfEnumBodyFormat lMailFormat = wfEnumBodyFormat.BodyFormatPlain;
        public wfEnumImportance lImportance = wfEnumImportance.wfImportanceNormal;
        public bool bDispositionNotification, bDeliveryNotificationOnSuccess, bDeliveryNotificationOnFailure, bDeliveryNotificationDelay;
        /// <summary>Hands the mail over in the background: bSend returns at once, a failure is only logged.</summary>
        public bool bAllowAsyncTransfer;
        public string sSMTPServer = "", sSMTPUser = "", sSMTPPwd = "", sSMTPDomain = "";
        public int lSMTPPort;
        public bool bSMTPUseSSL;

        /// <summary>
        /// Sends one mail. The two flags and the number that the callers pass after the format and
        /// after CC and BCC (true/false, 0) show no use in the calls; the send does not read them.
        /// </summary>
        public bool bSendDirect(ClientInfo oClientInfo, string sTo, string sFrom, string sSubject, string sBody,
            wfEnumBodyFormat lMailFormat = wfEnumBodyFormat.BodyFormatPlain, bool bOption1 = true, bool bOption2 = false,
            wfEnumImportance lImportance = wfEnumImportance.wfImportanceNormal, string sCC = "", string sBCC = "", int lOption = 0)
        {
            this.sTo = sTo;
            this.sFrom = sFrom;
            this.sSubject = sSubject;
            this.sBody = sBody;
            this.lMailFormat = lMailFormat;
            this.lImportance = lImportance;
            this.sCC = sCC;
            this.sBCC = sBCC;
            return bSend(oClientInfo);
        }

        /// <summary>
        /// Sends the mail the fields describe; false (with the error recorded) when it fails.
        /// </summary>
        public bool bSend(ClientInfo oClientInfo)
        {
            MailMessage oMsg = null;
            try
            {
                oMsg = new MailMessage { From = moAddress(sFrom, sFromAlias), Subject = sSubject, Body = sBody, IsBodyHtml = lMailFormat == wfEnumBodyFormat.BodyFormatHtml,
                    SubjectEncoding = Encoding.UTF8, BodyEncoding = new UTF8Encoding(false), Priority = (MailPriority)lImportance };
                if (!string.IsNullOrEmpty(sSender)) oMsg.Sender = new MailAddress(sSender);
                mAddAll(oMsg.To, sTo, sToAlias);
                mAddAll(oMsg.CC, sCC, sCCAlias);
                mAddAll(oMsg.Bcc, sBCC, "");
                if (!string.IsNullOrEmpty(sMessageID)) oMsg.Headers.Add("Message-ID", sMessageID);
                if (bDispositionNotification) oMsg.Headers.Add("Disposition-Notification-To", oMsg.From.Address);
                if (bDeliveryNotificationOnSuccess) oMsg.DeliveryNotificationOptions |= DeliveryNotificationOptions.OnSuccess;
                if (bDeliveryNotificationOnFailure) oMsg.DeliveryNotificationOptions |= DeliveryNotificationOptions.OnFailure;
                if (bDeliveryNotificationDelay) oMsg.DeliveryNotificationOptions |= DeliveryNotificationOptions.Delay;
                // The documents bAddDocuments names ("DocID$PrivateDocID", "," separated), read by
                // Sys.Document (built on this assembly, so it is named at run time).
                foreach (string sDoc in msDocumentIDs.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int lDocID = int.Parse(sDoc.Split('$')[0]);
                    var abDoc = (byte[])Type.GetType("dorrador.Sys.Document.DocumentTools, dorrador.Sys.Document", true).GetMethod("galGetDocumentBinaryData").Invoke(null, new object[] { oClientInfo, lDocID });
                    Recordset rsDoc = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "DocumentPath, DocumentTypeDesc", "tdDocuments", "DocumentID=@ID", new QueryParams("ID", lDocID), "", "");
                    string sType = rsDoc["DocumentTypeDesc"].sValue;
                    oMsg.Attachments.Add(new Attachment(new System.IO.MemoryStream(abDoc), System.IO.Path.GetFileName(rsDoc["DocumentPath"].sValue), sType.Contains("/") ? sType : System.Net.Mime.MediaTypeNames.Application.Octet));
                }
            }
            catch (Exception ex)
            {
                oMsg?.Dispose();
                oClientInfo.LogSysEvent(ex, "EmailClient.bSend: ");
                oClientInfo.oErrors.bAdd(0, ex.Message);
                return false;
            }
            return mbSend(oClientInfo, oMsg);
        }

        /// <summary>Hands the mail to the SMTP server (EmailClientRebex signs or encrypts it first).</summary>
        protected virtual bool mbSend(ClientInfo oClientInfo, MailMessage oMsg)
        {
            SmtpClient oSmtp = moSmtpClient(oClientInfo);
            if (!bAllowAsyncTransfer) return mbTransfer(oClientInfo, oSmtp, oMsg);
            Task.Run(() => mbTransfer(oClientInfo, oSmtp, oMsg));
            return true;
        }

        private static bool mbTransfer(ClientInfo oClientInfo, SmtpClient oSmtp, MailMessage oMsg)
        {
            try
            {
                using (oSmtp) using (oMsg) oSmtp.Send(oMsg);
                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent(ex, "EmailClient.bSend: ");
                oClientInfo.oErrors.bAdd(0, ex.Message);
                return false;
            }
        }

        protected SmtpClient moSmtpClient(ClientInfo oClientInfo)
        {
            string sServer = sSMTPServer;
            if (string.IsNullOrEmpty(sServer)) sServer = SysOptions.get_sOption("SMTPServer", oClientInfo.sAppName);
            if (string.IsNullOrEmpty(sServer)) sServer = "localhost";
            var oSmtp = new SmtpClient(sServer) { EnableSsl = bSMTPUseSSL };
            if (lSMTPPort > 0) oSmtp.Port = lSMTPPort;
            if (!string.IsNullOrEmpty(sSMTPUser)) oSmtp.Credentials = new NetworkCredential(sSMTPUser, sSMTPPwd, sSMTPDomain);
            return oSmtp;
        }

        private static MailAddress moAddress(string sMail, string sAlias) => string.IsNullOrEmpty(sAlias) ? new MailAddress(sMail) : new MailAddress(sMail, sAlias);

        // "a@x.de;b@y.de" with the aliases "A;B" in the same order.
        private static void mAddAll(MailAddressCollection colTo, string sList, string sAliases)
        {
            string[] asAlias = (sAliases ?? "").Split(';');
            string[] asMail = (sList ?? "").Split(';');
            for (int i = 0; i < asMail.Length; i++)
                if (asMail[i].Trim() != "") colTo.Add(moAddress(asMail[i].Trim(), i < asAlias.Length ? asAlias[i].Trim() : ""));
        }
    }

    /// <summary>
    /// A mail address, "Alias &lt;name@host&gt;", and the address (tdAddresses) or contact
    /// (tdContacts) of the program whose EMail column holds it.
    /// </summary>
    public partial class EMailAddress
    {
        public string sEMail = "", sEMailAlias = "";
        public int lAddressID, lContactID;

        public EMailAddress() { }

        /// <summary>"Alias &lt;name@host&gt;" or the mail alone.</summary>
        public EMailAddress(string sAddress)
        {
            sAddress = sAddress ?? "";
            // "mail$,$AddressID$,$ContactID": the callers pass the address and contact they know.
            string[] asPart = sAddress.Split(new[] { "$,$" }, StringSplitOptions.None);
            if (asPart.Length > 1)
            {
                sAddress = asPart[0];
                lAddressID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(asPart[1]);
                if (asPart.Length > 2) lContactID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(asPart[2]);
            }
            int lOpen = sAddress.IndexOf('<'), lClose = sAddress.LastIndexOf('>');
            if (lOpen < 0 || lClose < lOpen) { sEMail = sAddress.Trim(); return; }
            sEMail = sAddress.Substring(lOpen + 1, lClose - lOpen - 1).Trim();
            sEMailAlias = sAddress.Substring(0, lOpen).Trim().Trim('"').Trim();
        }

        public EMailAddress(string sEMail, string sEMailAlias)
        {
            this.sEMail = sEMail ?? "";
            this.sEMailAlias = sEMailAlias ?? "";
        }

        public string sAddress => sEMailAlias == "" ? sEMail : sEMailAlias + " <" + sEMail + ">";

        /// <summary>The mail of the contact, or with no contact of the address; a mailing list's own mail.</summary>
        public void SetEMail(ClientInfo oClientInfo)
        {
            sEMail = lMailingListID > 0 ? DataMethods.gsGetDBValuePQ(oClientInfo, "EMail", "tdMailingLists", "MailingListID=@ID", new QueryParams("ID", lMailingListID))
                : lContactID > 0
                ? DataMethods.gsGetDBValuePQ(oClientInfo, "EMail", "tdContacts", "ContactID=@ID", new QueryParams("ID", lContactID))
                : DataMethods.gsGetDBValuePQ(oClientInfo, "EMail", "tdAddresses", "AddressID=@ID", new QueryParams("ID", lAddressID));
        }

        /// <summary>The contact's first and last name, or with no contact the address's name; a mailing list's description.</summary>
        public void SetEMailAlias(ClientInfo oClientInfo)
        {
            sEMailAlias = lMailingListID > 0 ? DataMethods.gsGetDBValuePQ(oClientInfo, "MailingListDesc", "tdMailingLists", "MailingListID=@ID", new QueryParams("ID", lMailingListID))
                : lContactID > 0
                ? DataMethods.gsGetDBValuePQ(oClientInfo, "ISNULL(FirstName, '') + ' ' + ISNULL(LastName, '')", "tdContacts", "ContactID=@ID", new QueryParams("ID", lContactID)).Trim()
                : DataMethods.gsGetDBValuePQ(oClientInfo, "Name1", "tdAddresses", "AddressID=@ID", new QueryParams("ID", lAddressID));
        }

        /// <summary>The contact and address whose EMail is this mail: a contact first, else an address.</summary>
        public void SetInfoFromEMail(ClientInfo oClientInfo)
        {
            var oParams = new QueryParams("EMail", sEMail);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ContactID, AddressID", "tdContacts", "EMail=@EMail", oParams, "", "");
            lContactID = rs.EOF ? 0 : rs["ContactID"].lValue;
            lAddressID = rs.EOF ? DataMethods.glGetDBValuePQ(oClientInfo, "AddressID", "tdAddresses", "EMail=@EMail", oParams) : rs["AddressID"].lValue;
        }

        public int glGetCustomerID(ClientInfo oClientInfo) => lAddressID == 0 ? 0 :
            DataMethods.glGetDBValuePQ(oClientInfo, "CustomerID", "tdCustomers", "AddressID=@ID", new QueryParams("ID", lAddressID));

        public int glGetSupplierID(ClientInfo oClientInfo) => lAddressID == 0 ? 0 :
            DataMethods.glGetDBValuePQ(oClientInfo, "SupplierID", "tdSuppliers", "AddressID=@ID", new QueryParams("ID", lAddressID));

        /// <summary>The mail of a user (tsUsers.UserEMail), by default of the current one.</summary>
        public static string GetDefaultEMail(ClientInfo oClientInfo, string sUser = "")
        {
            if (string.IsNullOrEmpty(sUser)) sUser = oClientInfo.oClientProperties.sCurrentUser;
            return DataMethods.gsGetDBValuePQ(oClientInfo, "UserEMail", "tsUsers", "UserInitials=@User", new QueryParams("User", sUser));
        }

        /// <summary>The current user's mail with the user's description as alias.</summary>
        public static string GetDefaultAddress(ClientInfo oClientInfo)
        {
            string sUserDesc = DataMethods.gsGetDBValuePQ(oClientInfo, "UserDesc", "tsUsers", "UserInitials=@User", new QueryParams("User", oClientInfo.oClientProperties.sCurrentUser));
            return new EMailAddress(GetDefaultEMail(oClientInfo), sUserDesc).sAddress;
        }
    }
}
