/*
 * Saves a workflow mail through a long chain of gbSaveMail overloads. Most overloads add one or a
 * few arguments with a fixed default and forward to the next longer one, so every short call ends
 * in the overload that packs all values into a SaveMailParams object. The one overload in the
 * chain that reads the database is the one that adds the sales-process ID: it loads the current
 * user's notification defaults from tdMailDefaultProperties before forwarding. The last overload
 * hands the packed object to the two-argument gbSaveMail and copies the mail and folder IDs back
 * into the ref parameters. Helpers alongside it build an XML block of contact and notification
 * values and read per-user notification settings, either as a System.Net.Mail flag set or into
 * four ref flags for a folder's owner.
 */
using System;
using System.Linq;
using System.Text;
using System.Net.Mail;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Permissions;



using System.Net.NetworkInformation;

using dorrador.Sys;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using System.Net.Mime;

namespace dorrador.BusinessTasks.Base.MailTools
{
    public partial class MailTools
    {
        /// <summary>
        /// Legt eine Workflow-Mail in der Datenbank ab
        /// </summary>
        /// <param name="oClientInfo">Verbindungsinformationen zur Datenbank</param>
        /// <param name="lMailID">ID der Mail, welche bereits erstellt wurde</param>
        /// <param name="lFolderID">ID des Mail-Ordners, in welchem die Mail bereits abgelegt ist</param>
        /// <param name="sFrom">Absender der Mail</param>
        /// <param name="sTo">Empfänger der Mail (getrennt mit Semikolons)</param>
        /// <param name="sCC">Kopie an, an diese Empfänger wird die Mail kopiert (getrennt mit Semikolons)</param>
        /// <param name="sBCC">Kopie an (nicht sichtbar), an diese Empfänger wird die Mail kopiert (getrennt mit Semikolons)</param>
        /// <param name="sSubject">Betreff der Mail</param>
        /// <param name="sContent">Inhalt der Mail, wird in einem Anlagedokument gespeichert</param>
        /// <param name="lContentType">Mime-Type des Inhaltsdokuments: TEXT Const oder HTML Const</param>
        /// <param name="bSend">wird die Mail direkt gesendet?</param>
        /// <param name="sContactDesc">Bezeichnung für Kontakt</param>
        /// <param name="sContactType">Kontakttyp</param>
        /// <param name="sContactTopic">Kontaktthema</param>
        /// <param name="sContactResult">Kontaktergebnis</param>
        /// <param name="sDocIDs">Liste von Dokument-IDs, deren Inhalt eine Nachricht darstellt: Ids mit Semikolons getrennt</param>
        /// <param name="lPriority">Wichtigkeit der Mail</param>
        /// <param name="lEventID">ID des Workflow-Events beim Anlegen eines Kontakts</param>
        /// <returns>Erfolg des Speicherns</returns>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID)
        {
            // Shortest public entry. It sets no permission after saving (wfPermissionTypeNone) and
            // passes an empty share-group list. Every other argument goes unchanged to the
            // overload that takes the permission arguments.
            return gbSaveMail(oClientInfo,ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
            sSubject, sContent, lContentType, bSend,
            sContactDesc, sContactType, sContactTopic, sContactResult,
            sDocIDs, lPriority, lEventID, lProjectID,wfEnumMailPermission.wfPermissionTypeNone,"");
        }

        /// <summary>
        /// Legt eine Workflow-Mail in der Datenbank ab
        /// </summary>
        /// <param name="oClientInfo">Verbindungsinformationen zur Datenbank</param>
        /// <param name="lMailID">ID der Mail, welche bereits erstellt wurde</param>
        /// <param name="lFolderID">ID des Mail-Ordners, in welchem die Mail bereits abgelegt ist</param>
        /// <param name="sFrom">Absender der Mail</param>
        /// <param name="sTo">Empfänger der Mail (getrennt mit Semikolons)</param>
        /// <param name="sCC">Kopie an, an diese Empfänger wird die Mail kopiert (getrennt mit Semikolons)</param>
        /// <param name="sBCC">Kopie an (nicht sichtbar), an diese Empfänger wird die Mail kopiert (getrennt mit Semikolons)</param>
        /// <param name="sSubject">Betreff der Mail</param>
        /// <param name="sContent">Inhalt der Mail, wird in einem Anlagedokument gespeichert</param>
        /// <param name="lContentType">Mime-Type des Inhaltsdokuments: TEXT Const oder HTML Const</param>
        /// <param name="bSend">wird die Mail direkt gesendet?</param>
        /// <param name="sContactDesc">Bezeichnung für Kontakt</param>
        /// <param name="sContactType">Kontakttyp</param>
        /// <param name="sContactTopic">Kontaktthema</param>
        /// <param name="sContactResult">Kontaktergebnis</param>
        /// <param name="sDocIDs">Liste von Dokument-IDs, deren Inhalt eine Nachricht darstellt: Ids mit Semikolons getrennt</param>
        /// <param name="lPriority">Wichtigkeit der Mail</param>
        /// <param name="lEventID">ID des Workflow-Events beim Anlegen eines Kontakts</param>
        /// <param name="lMailPermission">Berechtigung für die E-Mail nach dem Speichern</param>
        /// <param name="sMailPermissionGroups">Gruppe(n) für welche geteilt wird (getrennt mit Strichpunkt)</param>
        /// <returns>Erfolg des Speicherns</returns>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups)
        {
            // Adds sales-process ID 0 and forwards. The next overload loads the notification
            // defaults, so callers of this overload and the shorter one always get the stored
            // per-user flags instead of choosing them.
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
            sSubject, sContent, lContentType, bSend,
            sContactDesc, sContactType, sContactTopic, sContactResult,
            sDocIDs, lPriority, lEventID, lProjectID,
            lMailPermission, sMailPermissionGroups, 0);
        }

        /// <summary>
        /// Legt eine Workflow-Mail in der Datenbank ab
        /// </summary>
        /// <param name="oClientInfo">Verbindungsinformationen zur Datenbank</param>
        /// <param name="lMailID">ID der Mail, welche bereits erstellt wurde</param>
        /// <param name="lFolderID">ID des Mail-Ordners, in welchem die Mail bereits abgelegt ist</param>
        /// <param name="sFrom">Absender der Mail</param>
        /// <param name="sTo">Empfänger der Mail (getrennt mit Semikolons)</param>
        /// <param name="sCC">Kopie an, an diese Empfänger wird die Mail kopiert (getrennt mit Semikolons)</param>
        /// <param name="sBCC">Kopie an (nicht sichtbar), an diese Empfänger wird die Mail kopiert (getrennt mit Semikolons)</param>
        /// <param name="sSubject">Betreff der Mail</param>
        /// <param name="sContent">Inhalt der Mail, wird in einem Anlagedokument gespeichert</param>
        /// <param name="lContentType">Mime-Type des Inhaltsdokuments: TEXT Const oder HTML Const</param>
        /// <param name="bSend">wird die Mail direkt gesendet?</param>
        /// <param name="sContactDesc">Bezeichnung für Kontakt</param>
        /// <param name="sContactType">Kontakttyp</param>
        /// <param name="sContactTopic">Kontaktthema</param>
        /// <param name="sContactResult">Kontaktergebnis</param>
        /// <param name="sDocIDs">Liste von Dokument-IDs, deren Inhalt eine Nachricht darstellt: Ids mit Semikolons getrennt</param>
        /// <param name="lPriority">Wichtigkeit der Mail</param>
        /// <param name="lEventID">ID des Workflow-Events beim Anlegen eines Kontakts</param>
        /// <param name="lMailPermission">Berechtigung für die E-Mail nach dem Speichern</param>
        /// <param name="sMailPermissionGroups">Gruppe(n) für welche geteilt wird (getrennt mit Strichpunkt)</param>
        /// <param name="lSalesProject">Verkaufsprozessid</param>
        /// <returns>Erfolg des Speicherns</returns>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject)
        {
            Recordset rsProperties;

            // All four flags start false, so a user with no stored row for a property, or with no
            // rows at all, saves the mail with that notification off.
            bool bDispositionNotification = false;
            bool bDeliveryNotificationOnFailure = false;
            bool bDeliveryNotificationOnSuccess = false;
            bool bDeliveryNotificationDelay = false;

            // Reads every stored default property of the current user, not only the four
            // notification ones; the user name is converted by DataTools.gsStr2Sql before it goes
            // into the filter. Rows whose PropertyName matches no case below fall through the
            // switch and are ignored.
            rsProperties = DataMethods.grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue",
                "tdMailDefaultProperties", "UserID=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser),
                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsProperties.EOF)
            {
                // If the same property name occurs on several rows, the row read last wins,
                // because each match simply overwrites its flag, whether with true or false.
                switch (rsProperties["PropertyName"].sValue)
                {
                    case "DispositionNotification": bDispositionNotification = rsProperties["PropertyValue"].bValue; break;
                    case "DeliveryNotificationOnFailure": bDeliveryNotificationOnFailure = rsProperties["PropertyValue"].bValue; break;
                    case "DeliveryNotificationOnSuccess": bDeliveryNotificationOnSuccess = rsProperties["PropertyValue"].bValue; break;
                    case "DeliveryNotificationDelay": bDeliveryNotificationDelay = rsProperties["PropertyValue"].bValue; break;
                }

                // MoveNext is the only step that advances the loop; without it the same row would
                // be read forever.
                rsProperties.MoveNext();
            }

            // Forwards the loaded flags to the overload that takes them explicitly. Callers that
            // already know the flags can enter there and skip this query.
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                sSubject, sContent, lContentType, bSend,
                sContactDesc, sContactType, sContactTopic, sContactResult,
                sDocIDs, lPriority, lEventID, lProjectID,
                lMailPermission, sMailPermissionGroups, lSalesProject,
                bDispositionNotification, bDeliveryNotificationOnFailure,
                bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay);
        }

        /// <summary>
        /// Takes the four notification flags explicitly and adds answer mode 0 and answer mail ID 0
        /// as defaults before forwarding.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                sSubject, sContent, lContentType, bSend,
                sContactDesc, sContactType, sContactTopic, sContactResult,
                sDocIDs, lPriority, lEventID, lProjectID,
                lMailPermission, sMailPermissionGroups,lSalesProject,
                bDispositionNotification, bDeliveryNotificationOnFailure,
                bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay, 0, 0);
        }

        /// <summary>
        /// Adds an empty mail type and an empty mail-type parameter, then forwards.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                sSubject, sContent, lContentType, bSend,
                sContactDesc, sContactType, sContactTopic, sContactResult,
                sDocIDs, lPriority, lEventID, lProjectID,
                lMailPermission, sMailPermissionGroups, lSalesProject,
                bDispositionNotification, bDeliveryNotificationOnFailure,
                bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
                lAnswerMode, lAnswerMailID, "", "");

        }

        /// <summary>
        /// Passes an empty string as the next argument. Because it is a string, overload resolution
        /// picks the overload whose last parameter is sUserName, not the one taking bAsyncTransfer,
        /// so the transfer flag gets its false default one step later.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                sSubject, sContent, lContentType, bSend,
                sContactDesc, sContactType, sContactTopic, sContactResult,
                sDocIDs, lPriority, lEventID, lProjectID,
                lMailPermission, sMailPermissionGroups, lSalesProject,
                bDispositionNotification, bDeliveryNotificationOnFailure,
                bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
                lAnswerMode, lAnswerMailID, sMailType, sMailTypeParam, "");
        }

        /// <summary>
        /// Entry for callers that set asynchronous transfer but no user name. It supplies an empty
        /// user name and reaches the same overload as the sUserName entry, so both paths meet
        /// there.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam, bool bAsyncTransfer)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                sSubject, sContent, lContentType, bSend,
                sContactDesc, sContactType, sContactTopic, sContactResult,
                sDocIDs, lPriority, lEventID, lProjectID,
                lMailPermission, sMailPermissionGroups, lSalesProject,
                bDispositionNotification, bDeliveryNotificationOnFailure,
                bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
                lAnswerMode, lAnswerMailID, sMailType, sMailTypeParam, "", bAsyncTransfer);
        }

        /// <summary>
        /// Supplies bAsyncTransfer = false. It is reached from the mail-type overload with an empty
        /// user name.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam, string sUserName)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                sSubject, sContent, lContentType, bSend,
                sContactDesc, sContactType, sContactTopic, sContactResult,
                sDocIDs, lPriority, lEventID, lProjectID,
                lMailPermission, sMailPermissionGroups, lSalesProject,
                bDispositionNotification, bDeliveryNotificationOnFailure,
                bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
                lAnswerMode, lAnswerMailID, sMailType, sMailTypeParam, sUserName, false);
        }

        /// <summary>
        /// Supplies bUpdateOnImapServer = false and forwards.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam, string sUserName, bool bAsyncTransfer)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID, sFrom, sTo, sCC, sBCC,
                  sSubject, sContent, lContentType, bSend,
                  sContactDesc, sContactType, sContactTopic, sContactResult,
                  sDocIDs, lPriority, lEventID, lProjectID,
                  lMailPermission, sMailPermissionGroups, lSalesProject,
                  bDispositionNotification, bDeliveryNotificationOnFailure,
                  bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
                  lAnswerMode, lAnswerMailID, sMailType, sMailTypeParam, sUserName, bAsyncTransfer, false);
        }

        /// <summary>
        /// Supplies an empty sFromAdd and forwards to the overload that adds only the
        /// dynamic-parameter object.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam, string sUserName, bool bAsyncTransfer, bool bUpdateOnImapServer)
        {
            return gbSaveMail(
                oClientInfo, ref  lMailID, ref  lFolderID, sFrom, sTo, sCC, sBCC,
            sSubject, sContent, lContentType, bSend,
            sContactDesc, sContactType, sContactTopic, sContactResult,
            sDocIDs, lPriority, lEventID, lProjectID,
            lMailPermission, sMailPermissionGroups, lSalesProject,
            bDispositionNotification, bDeliveryNotificationOnFailure,
            bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
            lAnswerMode, lAnswerMailID,
            sMailType, sMailTypeParam, sUserName, bAsyncTransfer, bUpdateOnImapServer, "");
        }

        /// <summary>
        /// Builds a flat XML fragment under a VALUES root. It holds the contact fields, the
        /// project, opportunity, sales-process and event IDs, and the four notification flags.
        /// Elements are appended as strings in a fixed order. Only the description is free text;
        /// all other values are integers written with Append, so they need no escaping. Contact
        /// type, topic and result arrive here as ints, unlike the string forms taken by gbSaveMail.
        /// </summary>
        private static string msGetAddionalInfo(string sContactDesc, int lContactType, int lContactTopic, int lContactResult, int lContactOpportunityID, int lProjectID, int lSalesProject, int lEventID,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay)
        {
            // The builder starts with the opening root tag, so the order of the appends below is
            // the order of the elements in the result.
            System.Text.StringBuilder sbAdditional = new System.Text.StringBuilder("<VALUES>");

            sbAdditional.Append("<CheckContact>");
            // CheckContact is -1 when a description is given and 0 otherwise, so the contact flag
            // is set exactly when there is description text. For example, a description "A & B"
            // gives -1 here and "A &amp; B" in ContactDesc.
            if (sContactDesc.bIsNotNullOrEmpty())
                sbAdditional.Append("-1");
            else
                sbAdditional.Append("0");
            sbAdditional.Append("</CheckContact>");
            sbAdditional.Append("<ContactDesc>");
            // The description is appended as XML-escaped text.
            sbAdditional.Append(System.Security.SecurityElement.Escape(sContactDesc));
            sbAdditional.Append("</ContactDesc>");
            // Type, topic and result are written as plain numbers. A value of 0 still produces an
            // element containing 0; it is not left out.
            sbAdditional.Append("<ContactType>");
            sbAdditional.Append(lContactType);
            sbAdditional.Append("</ContactType>");
            sbAdditional.Append("<ContactTopic>");
            sbAdditional.Append(lContactTopic);
            sbAdditional.Append("</ContactTopic>");
            sbAdditional.Append("<ContactResult>");
            sbAdditional.Append(lContactResult);
            sbAdditional.Append("</ContactResult>");
            sbAdditional.Append("<ContactOpportunityID>");
            sbAdditional.Append(lContactOpportunityID);
            sbAdditional.Append("</ContactOpportunityID>");
            sbAdditional.Append("<ProjectID>");
            sbAdditional.Append(lProjectID);
            sbAdditional.Append("</ProjectID>");
            sbAdditional.Append("<SalesProject>");
            sbAdditional.Append(lSalesProject);
            sbAdditional.Append("</SalesProject>");
            sbAdditional.Append("<CRMEvent>");
            sbAdditional.Append(lEventID);
            sbAdditional.Append("</CRMEvent>");

            // Each bool goes through DataTypeFunctions.glCInt before being appended, so the XML
            // holds numbers instead of the "True"/"False" text that appending a bool directly
            // would produce.
            sbAdditional.Append("<DispositionNotification>");
            sbAdditional.Append(DataTypeFunctions.glCInt(bDispositionNotification));
            sbAdditional.Append("</DispositionNotification>");
            sbAdditional.Append("<DeliveryNotificationOnFailure>");
            sbAdditional.Append(DataTypeFunctions.glCInt(bDeliveryNotificationOnFailure));
            sbAdditional.Append("</DeliveryNotificationOnFailure>");
            sbAdditional.Append("<DeliveryNotificationOnSuccess>");
            sbAdditional.Append(DataTypeFunctions.glCInt(bDeliveryNotificationOnSuccess));
            sbAdditional.Append("</DeliveryNotificationOnSuccess>");
            sbAdditional.Append("<DeliveryNotificationDelay>");
            sbAdditional.Append(DataTypeFunctions.glCInt(bDeliveryNotificationDelay));
            sbAdditional.Append("</DeliveryNotificationDelay>");

            // Closing the root last keeps every element nested inside VALUES; a new element must
            // be appended before this line.
            sbAdditional.Append("</VALUES>");
            return sbAdditional.ToString();
        }

        /// <summary>
        /// Turns a user's stored delivery-notification defaults into a DeliveryNotificationOptions
        /// flag set. A null or empty owner falls back to the current user. The query asks only for
        /// the three delivery properties, so the disposition setting has no part in the result.
        /// Example: OnFailure true, OnSuccess false and Delay true give OnFailure | Delay.
        /// </summary>
        private static DeliveryNotificationOptions glGetDeliveryNotificationOptions(ClientInfo oClientInfo, string sOwner)
        {
            if (string.IsNullOrEmpty(sOwner))
                sOwner = oClientInfo.oClientProperties.sCurrentUser;

            // Starting from None means a user with no stored rows, or only false values, gets None
            // back rather than an error.
            DeliveryNotificationOptions oOptions = DeliveryNotificationOptions.None;
            Recordset rsSettings = DataMethods.grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue",
                "tdMailDefaultProperties", "PropertyName IN ('DeliveryNotificationOnFailure','DeliveryNotificationOnSuccess','DeliveryNotificationDelay') AND UserID=" + sOwner.gs2Sql(),
                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Flags are only ever ORed in, so a duplicate row set to false cannot clear a flag
            // that an earlier true row has set.
            while (!rsSettings.EOF)
            {
                switch (rsSettings["PropertyName"].sValue)
                {
                    case "DeliveryNotificationOnFailure":
                        if (rsSettings["PropertyValue"].bValue)
                            oOptions |= DeliveryNotificationOptions.OnFailure;
                        break;

                    case "DeliveryNotificationOnSuccess":
                        if (rsSettings["PropertyValue"].bValue)
                            oOptions |= DeliveryNotificationOptions.OnSuccess;
                        break;

                    case "DeliveryNotificationDelay":
                        if (rsSettings["PropertyValue"].bValue)
                            oOptions |= DeliveryNotificationOptions.Delay;
                        break;
                }

                rsSettings.MoveNext();
            }
            return oOptions;
        }

        /// <summary>
        /// Fills the four notification flags from the stored defaults of the user who owns the
        /// given mail folder, not of the current user. The flags are ref parameters and are
        /// assigned only when a matching row exists. The caller's initial values therefore act as
        /// defaults for any setting that is not stored.
        /// </summary>
        public static void mGetDeliveryNotificationOptions(ClientInfo oClientInfo, int lFolderID,
            ref bool bDispositionNotification, ref bool bDeliveryNotificationOnFailure,
            ref bool bDeliveryNotificationOnSuccess, ref bool bDeliveryNotificationDelay)
        {
            // Looks up the folder's Owner through the cached value lookup, passing the current
            // user as an extra argument. The returned name then selects whose defaults are read.
            string sOwner = DataMethods.gsGetDBValueCache(oClientInfo, "Owner", "tdMailFolders",
                "MailFolderID=" + lFolderID, oClientInfo.oClientProperties.sCurrentUser, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Unlike the private helper above, this query includes DispositionNotification, so all
            // four flags can be set here.
            Recordset rsSettings = DataMethods.grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue", "tdMailDefaultProperties",
                "PropertyName IN ('DispositionNotification','DeliveryNotificationOnFailure','DeliveryNotificationOnSuccess','DeliveryNotificationDelay') " +
                "AND UserID=" + sOwner.gs2Sql(),
                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // For duplicate property rows the last row read decides the flag, because each match
            // overwrites it. This differs from the OR-only helper, where a false row never clears
            // a flag.
            while (!rsSettings.EOF)
            {
                switch (rsSettings["PropertyName"].sValue)
                {
                    case "DispositionNotification":
                        bDispositionNotification = rsSettings["PropertyValue"].bValue; break;

                    case "DeliveryNotificationOnFailure":
                        bDeliveryNotificationOnFailure = rsSettings["PropertyValue"].bValue; break;

                    case "DeliveryNotificationOnSuccess":
                        bDeliveryNotificationOnSuccess = rsSettings["PropertyValue"].bValue; break;

                    case "DeliveryNotificationDelay":
                        bDeliveryNotificationDelay = rsSettings["PropertyValue"].bValue; break;
                }

                rsSettings.MoveNext();
            }
        }

        /// <summary>
        /// Supplies a null dynamic-parameter object and forwards to the overload that packs
        /// everything into SaveMailParams.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam, string sUserName, bool bAsyncTransfer, bool bUpdateOnImapServer,
            string sFromAdd)
        {
            return gbSaveMail(oClientInfo, ref lMailID, ref lFolderID,
             sFrom, sTo, sCC, sBCC,
             sSubject, sContent, lContentType, bSend,
             sContactDesc, sContactType, sContactTopic, sContactResult,
             sDocIDs, lPriority, lEventID, lProjectID,
             lMailPermission, sMailPermissionGroups, lSalesProject,
             bDispositionNotification, bDeliveryNotificationOnFailure,
             bDeliveryNotificationOnSuccess, bDeliveryNotificationDelay,
             lAnswerMode, lAnswerMailID,
             sMailType, sMailTypeParam, sUserName, bAsyncTransfer, bUpdateOnImapServer,
             sFromAdd, null);
        }

        /// <summary>
        /// Last overload of the positional chain. It turns the positional arguments into one
        /// SaveMailParams object and saves through the two-argument overload.
        /// </summary>
        public static bool gbSaveMail(ClientInfo oClientInfo, ref int lMailID, ref int lFolderID, string sFrom, string sTo, string sCC, string sBCC,
            string sSubject, string sContent, int lContentType, bool bSend,
            string sContactDesc, string sContactType, string sContactTopic, string sContactResult,
            string sDocIDs, wfEnumImportance lPriority, int lEventID, int lProjectID,
            wfEnumMailPermission lMailPermission, string sMailPermissionGroups, int lSalesProject,
            bool bDispositionNotification, bool bDeliveryNotificationOnFailure,
            bool bDeliveryNotificationOnSuccess, bool bDeliveryNotificationDelay,
            int lAnswerMode, int lAnswerMailID,
            string sMailType, string sMailTypeParam, string sUserName, bool bAsyncTransfer, bool bUpdateOnImapServer,
            string sFromAdd,
            DynamicObject oDynParams)
        {
            // Field names match parameter names, and each assignment carries one argument
            // unchanged; nothing is defaulted or checked at this step.
            SaveMailParams oParams = new SaveMailParams();
            oParams.lMailID = lMailID;
            oParams.lFolderID = lFolderID;
            oParams.sFrom = sFrom;
            oParams.sTo = sTo;
            oParams.sCC = sCC;
            oParams.sBCC = sBCC;
            oParams.sSubject = sSubject;
            oParams.sContent = sContent;
            oParams.lContentType = lContentType;
            oParams.bSend = bSend;
            oParams.sContactDesc = sContactDesc;
            oParams.sContactType = sContactType;
            oParams.sContactTopic = sContactTopic;
            oParams.sContactResult = sContactResult;
            oParams.sDocIDs = sDocIDs;
            oParams.lPriority = lPriority;
            oParams.lEventID = lEventID;
            oParams.lProjectID = lProjectID;
            oParams.lMailPermission = lMailPermission;
            oParams.sMailPermissionGroups = sMailPermissionGroups;
            oParams.lSalesProject = lSalesProject;
            oParams.bDispositionNotification = bDispositionNotification;
            oParams.bDeliveryNotificationOnFailure = bDeliveryNotificationOnFailure;
            oParams.bDeliveryNotificationOnSuccess = bDeliveryNotificationOnSuccess;
            oParams.bDeliveryNotificationDelay = bDeliveryNotificationDelay;
            oParams.lAnswerMode = lAnswerMode;
            oParams.lAnswerMailID = lAnswerMailID;
            oParams.sMailType = sMailType;
            oParams.sMailTypeParam = sMailTypeParam;
            oParams.sUserName = sUserName;
            oParams.bAsyncTransfer = bAsyncTransfer;
            oParams.bUpdateOnImapServer = bUpdateOnImapServer;
            oParams.sFromAdd = sFromAdd;
            // This is null when the call came through the shorter overloads, because the previous
            // overload passes null.
            oParams.oDynParams = oDynParams;

            // The two-argument overload works on the object, so any ID it sets ends up in oParams
            // rather than in this method's ref parameters.
            bool bSaveMail = gbSaveMail(oClientInfo, oParams);
            // Only the mail and folder IDs are copied back; without these two lines a caller would
            // keep the IDs it passed in even if the save set new ones. Other fields the save
            // changes on oParams are not returned.
            lMailID = oParams.lMailID;
            lFolderID = oParams.lFolderID;

            // The save result is returned unchanged, and the IDs are copied back beforehand
            // whether the save succeeded or failed.
            return bSaveMail;
        }
    }
}
