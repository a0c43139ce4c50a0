namespace dorrador.BusinessTasks.Base.MailTools
{
    /// <summary>
    /// Parameter set for sending a mail built from a template.
    /// </summary>
    public class SendMailTemplateParams
    {
        /// <summary>
        /// Template to send as mail
        /// </summary>
        public int lTemplateID = 0;
        /// <summary>
        /// customer select the address
        /// </summary>
        public int lAddressID = 0;
        /// <summary>
        /// customer select the contact
        /// </summary>
        public int lContactID = 0;
        /// <summary>
        /// direct customer
        /// </summary>
        public int lCustomerID = 0;
        /// <summary>
        /// default From for inForm
        /// </summary>
        public string sDefaultFrom = "";
        /// <summary>
        /// fixes From for inForm
        /// </summary>
        public string sFixFrom = string.Empty;
        /// <summary>
        /// default To for inFrom
        /// </summary>
        public string sToEMail = "";
        /// <summary>
        /// Presumably placeholder names paired by index with their contents; both are null unless
        /// set.
        /// </summary>
        public string[] asPlaceHolders = null;
        public string[] asPlaceHolderContents = null;
        /// <summary>
        /// Null here, unlike the empty strings used elsewhere.
        /// </summary>
        public string sDocIDs = null;
        public dorrador.Sys.Email.wfEnumImportance lPriority = dorrador.Sys.Email.wfEnumImportance.wfEnumMailPriorityNormal;     // Prio
        public string sCC = ""; // Send "CC"
        public string sBCC = ""; // Send "BCC"
        public string sForceLanguage = ""; // if empty, does not force language
        /// <summary>
        /// These two hold the mail and folder IDs of the sent mail, so the values exist to be read
        /// back.
        /// </summary>
        public int lReturnMailID = 0;
        public int lReturnFolderID = 0;
        public string sMailType = string.Empty;
        public string sMailTypeParam = string.Empty;
    }

    /// <summary>
    /// Parameter set for sending orders as a mail with a PDF, and optionally recording a contact.
    /// </summary>
    public class SendOrderAsMailWithPdfParams
    {
        /// <summary>
        /// No defaults are given, so reference fields start as null and numbers as 0.
        /// </summary>
        public string sOrderIDs;
        public string sFormIDs2;                             // optional offene OrderIDs die noch nicht gespeichert sind
        public string sEntity;
        public string sOrderNumber;
        public int lContactResult;             // Result of Contact
        public int lContactTopic;              // Topic of Contact 
        public int lContactTypeID;
        public string sContactDesc;              // Content for new Info
        public bool bMakeContact;              // make a Contact to the Mail
        public string sFrom;                  // From
        public string sTo;                    // To
        public string sSubject;               // Subject
        public string sInfoBody;                   // New Info
        public int lAddressID;
        public int lContactID;
        public int lCustomerID;
        public string sLanguage;
        public bool bFixMailReceiver;
        public string sMailCC;
        public string sMailBCC;
        public int lTemplateID;
        public bool bAddOrderDocuments;
        public dorrador.Sys.Tools.DynamicObject oDynParams;
    }

    /// <summary>
    /// Parameter set passed to gbSaveMail, covering the mail itself, contact data, permissions and
    /// delivery notifications.
    /// </summary>
    public class SaveMailParams
    {
        /// <summary>
        /// init saving params with mail
        /// </summary>
        public bool bInit(dorrador.Sys.Data.ClientInfo oClientInfo, int lMailID, int lFolderID, string sFrom, string sTo, string sSubject, string sContent, bool bSend)
        {
            this.lMailID = lMailID;
            this.lFolderID = lFolderID;
            this.sFrom = sFrom;
            this.sTo = sTo;
            this.sSubject = sSubject;
            this.sContent = sContent;
            this.bSend = bSend;
            // The notification flags are taken from the target folder, overwriting any earlier
            // values, so call this before setting them by hand.
            MailTools.mGetDeliveryNotificationOptions(oClientInfo, lFolderID, ref this.bDispositionNotification, ref this.bDeliveryNotificationOnFailure, ref this.bDeliveryNotificationOnSuccess, ref this.bDeliveryNotificationDelay); 
            return true;
        }
        //##########################################################
        // struktur zu gbSaveMail
        public int lMailID = 0;             // gespeicherte MailID
        public int lFolderID = 0;           // FolderID
        public string sFrom = "";           // From
        public string sTo = "";             // To
        public string sCC = "";             // Send "CC"
        public string sBCC = "";            // Send "BCC"
        public string sSubject = "";        // Subject
        public string sContent = "";        // Content
        /// <summary>
        /// Only 0 and 1 are documented values.
        /// </summary>
        public int lContentType = 0;        // 0=text, 1=html 
        public bool bSend = false;          // Mail auch versenden 
        public string sContactDesc = "";    // Info zum Kontakt
        public string sContactType = "";    // Kontaktart -   einträge aus tsCommunicationTypes (Info)
        public string sContactTopic = "";   // Thema des Kontakts
        public string sContactResult = "";  // Ergebnis des Kontakts
        public string sDocIDs = "";     // IDs der Attachment-Dokumente 
        public dorrador.Sys.Email.wfEnumImportance lPriority = dorrador.Sys.Email.wfEnumImportance.wfEnumMailPriorityNormal;     // Prio
        public int lEventID = 0;            // EventID 
        public int lProjectID = 0;          // ProjectID 
        /// <summary>
        /// Saved mails default to group permission, which uses sMailPermissionGroups.
        /// </summary>
        public dorrador.Sys.Email.wfEnumMailPermission lMailPermission = dorrador.Sys.Email.wfEnumMailPermission.wfEnumMailPermissionGroup;  // Berechtigung
        public string sMailPermissionGroups = "";     // Berechtigungsgruppe 
        public int lSalesProject = 0;      // wenn es ein LeadCon ist, soll für den kontakt eine ProjektID bevorzugt werden. 
        public bool bDispositionNotification = false;
        public bool bDeliveryNotificationOnFailure = false;
        public bool bDeliveryNotificationOnSuccess = false;
        public bool bDeliveryNotificationDelay = false;
        public int lAnswerMode = 0;         // Memo falls AntwortMail
        public int lAnswerMailID = 0;       // MailID der Antwort
        public string sMailType = "";       // Mailtyp
        public string sMailTypeParam = "";       // Maildaten
        public string sUserName = "";       // wird aktuell für EWS Wechsel im Owner gebraucht
        public bool bAsyncTransfer = false;
        public bool bUpdateOnImapServer = false;
        public string sFromAdd = "";       // Simulierter Absender
        public dorrador.Sys.Tools.DynamicObject oDynParams = null;
        public int lContactOpportunityID = 0;
    }
}
