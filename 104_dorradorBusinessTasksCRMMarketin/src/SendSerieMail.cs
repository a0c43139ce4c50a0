/*
 * Sends a serial mail, built from a template, to a marketing target group and records it as a
 * marketing activity. All three working methods ignore their incoming sParams and load the
 * template XML from the client value MailTemplateConfig instead. bOpenServerProcess checks the
 * sender's outgoing mail folder, inserts the activity and its e-mail row, and stores the new
 * activity ID in the client value SendSerieMailProcess. bProcessItem reads that ID back for every
 * item, so it must run after bOpenServerProcess. bGetItemList turns the target group into
 * "AddressID.ContactID" items, and bProcessItem links each one to the activity and sends it in the
 * recipient's language.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Email;
using dorrador.BusinessTasks.Sales.Coupons;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    // Serverprozess für Sevienmails
    public class SendSerieMail : IServerProcess
    {
        // Bestätigt den erfolgreichen Abschluss aller Einzelverarbeitungen
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        // Bestätigt das Ende des Serverprozesses
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        // Liest alle zu versendenden Adressen aus
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            Recordset oRS;
            FastString fsItemList = new FastString();
            string sSerialWhere = "";
            string sSerialLoopData;
            string sSerialLoopFrom = "";
            string sSerialLoopSelect = "";
            XmlDocument xmlDoc = new XmlDocument();
            string sTargetGroupID;

            // The passed sParams is overwritten with the stored template configuration. The
            // txtMarketingTargetGroup node must exist, since its text is read without a null
            // check.
            sParams = ClientValues.gsGetClientValue(oClientInfo, "MailTemplateConfig", "");
            xmlDoc.loadXML(sParams);
            sTargetGroupID = xmlDoc.selectSingleNode("//*/txtMarketingTargetGroup").text;
            // gGetTargetClause fills in the where clause, extra FROM joins and select fragment for
            // the target group. gsGetSerialMailClause then turns the where part into the serial
            // mail condition.
            TargetsAssignments.gGetTargetClause(oClientInfo, sTargetGroupID, ref sSerialWhere, ref sSerialLoopFrom, false, false, ref sSerialLoopSelect);
            sSerialWhere = TargetsAssignments.gsGetSerialMailClause(oClientInfo, sSerialWhere, sSerialLoopFrom);

            // With no condition, every address is selected with ContactID 0. Otherwise the select
            // fragment must supply a column named ContactID, because the loop reads it by name.
            if (sSerialWhere.bIsNullOrEmpty())
                sSerialLoopData = "SELECT tdAddresses.AddressID, 0 AS ContactID FROM tdAddresses ";
            else
                sSerialLoopData = "SELECT DISTINCT tdAddresses.AddressID," + sSerialLoopSelect + " FROM tdAddresses " + sSerialLoopFrom + " WHERE " + sSerialWhere;

            oRS = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSerialLoopData);

            while (!oRS.EOF)
            {
                // Items have the same "AddressID.ContactID" form as in the newsletter process, so
                // an address without a contact gives, for example, "42.0".
                fsItemList.bAppend(";" + oRS.get_Item("AddressID").sValue + "." + oRS.get_Item("ContactID").sValue);
                oRS.MoveNext();
            }

            // Position 2 drops the leading separator added before the first item.
            sItemList = StringFunctions.Mid(fsItemList.sString, 2);

            return true;
        }

        // Bereitet den Serienversand vor
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            // Batch setup has nothing to prepare, because the per-item values are re-read from the
            // template configuration in bProcessItem.
            return true;
        }

        // Bestätigt das erfolgreiche öffnen des Vorgangs
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            string sUserName;
            string sID;
            int lActivityID;
            string sRecordset = "";
            string sActivityType;
            string sActivityDesc;
            string sTargetGroup;
            string sContactDesc;
            string sContactType;
            string sContactTopic;
            string sContactResult;
            string sMsg;
            string sEMailFrom;
            string sEMailSubject = "";
            string sEMailText = "";
            string sEMailFormat;
            string sEMailPriority;
            XmlDocument xmlDoc = new XmlDocument();
            XmlNode oNode;

            sParams = ClientValues.gsGetClientValue(oClientInfo, "MailTemplateConfig", "");
            xmlDoc.loadXML(sParams);

            sUserName = oClientInfo.oClientProperties.sCurrentUser;
            sID = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.dtBookingDate);
            // A new activity ID is drawn before any validation, so a failed sender check still
            // consumes an ID without inserting a row.
            lActivityID = RecordID.glGetNextRecordID(oClientInfo, "tdMarketingActivities");
            // These nodes are read without null checks and must be present in the template. Only
            // the language text, the subject and the Param node are checked for null.
            sActivityType = xmlDoc.selectSingleNode("//*/cboActivityType").text;
            sActivityDesc = xmlDoc.selectSingleNode("//*/txtActivityDesc").text;
            sTargetGroup = xmlDoc.selectSingleNode("//*/txtMarketingTargetGroup").text;
            sContactDesc = xmlDoc.selectSingleNode("//*/txtContactDesc").text;
            sContactType = xmlDoc.selectSingleNode("//*/cboContactType").text;
            sContactTopic = xmlDoc.selectSingleNode("//*/cboContactTopic").text;
            sContactResult = xmlDoc.selectSingleNode("//*/cboContactResult").text;

            sEMailFrom = xmlDoc.selectSingleNode("//*/txtMailTemplateFrom").text;
            sEMailFormat = xmlDoc.selectSingleNode("//*/chkEMailFormat").text;
            sEMailPriority = xmlDoc.selectSingleNode("//*/cboEMailPriority").text;

            // The body text sits in a node named after the current user language, and the subject
            // in "MailTemplateSubject" followed by that language. Either one stays empty if its
            // node is missing.
            oNode = xmlDoc.selectSingleNode("//*/" + oClientInfo.oClientProperties.sCurrentLanguage);
            if (oNode != null) sEMailText = oNode.text;

            oNode = xmlDoc.selectSingleNode("//*/MailTemplateSubject" + oClientInfo.oClientProperties.sCurrentLanguage);
            if (oNode != null) sEMailSubject = oNode.text;

            // Without a Param node, the memo is written empty.
            string sEMailParamNode = "";
            // The whole Param element, including its markup, is kept for the memo written after
            // the inserts.
            oNode = xmlDoc.selectSingleNode("//*/Param");
            if (oNode != null) sEMailParamNode = oNode.xml;

            // The checkbox value "-1" is stored as format 0, and every other value, including
            // empty, as 1.
            if (sEMailFormat == "-1")
                sEMailFormat = "0";
            else
                sEMailFormat = "1";

            // Keine Sender-Adresse?
            if (sEMailFrom.bIsNullOrEmpty())
            {
                // An empty sender stops the process before any rows are written.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine Sender-Adresse angegeben"));
                return false;
            }

            // Ist die Absenderadresse hinterlegt?
            string sMailFolderType = DataMethods.gsGetDBValue(oClientInfo, "MailFolderTypeName", "tsMailFolderTypes", "Outgoing=-1", "", wfEnumDataSources.wfDataSourceData);
            // The sender must match the EMail property of a mail folder whose type is the one
            // flagged Outgoing=-1. A result of 0 means no such folder exists.
            int lMailFolderID = DataMethods.glGetDBValue(oClientInfo, "tdMailFolders.MailFolderID", "tdMailFolders inner join tdMailFolderProperties on tdMailFolders.MailFolderID = tdMailFolderProperties.MailFolderID", "PropertyName='EMail'  AND PropertyValue=" + DataTools.gsStr2Sql(sEMailFrom) + " AND tdMailFolders.MailFolderType=" + DataTools.gsStr2Sql(sMailFolderType), 0, wfEnumDataSources.wfDataSourceData);

            if (lMailFolderID == 0)
            {
                sMsg = Dictionary.gsTranslate(oClientInfo, "Das Ausgangspostfach '$1' existiert noch nicht, bitte legen Sie dieses vor dem Versenden an.");
                // The sender address is put in place of "$1" in the translated message; the
                // trailing spaces are part of the added error text.
                sMsg = StringFunctions.Replace(sMsg, "$1", sEMailFrom, true);
                oClientInfo.oErrors.bAdd(sMsg + "   ");
                return false;
            }

            // The activity is dated with the client's booking date and tied to the target group ID
            // taken from the template.
            sRecordset = "INSERT INTO tdMarketingActivities (ActivityID, ActivityType, ActivityDesc, UserName, ActivityDate, TargetGroupID) " + "VALUES (" + lActivityID + "," + DataTools.gsStr2Sql(sActivityType) + "," + DataTools.gsStr2Sql(sActivityDesc) + "," + DataTools.gsStr2Sql(sUserName) + "," + DataTools.gsDate2Sql(sID) + "," + DataTypeFunctions.glCInt(sTargetGroup) + ")";

            DataMethods2.glDBExecute(oClientInfo, sRecordset);

            // The e-mail row stores subject, format, priority, text and sender in the current user
            // language, with EMailToSend 0 and no contact group.
            sRecordset = "INSERT INTO tdMarketingActivityEMails (ActivityID, EmailTopic, EmailFormat, EmailPriority, " + "EmailText, EmailSender,EMailToSend,EMailContactGroup) VALUES (" + lActivityID + "," + DataTools.gsStr2Sql(sEMailSubject) + "," + DataTypeFunctions.glCInt(sEMailFormat) + "," + DataTypeFunctions.glCInt(sEMailPriority) + "," + DataTools.gsStr2Sql(sEMailText) + "," + DataTools.gsStr2Sql(sEMailFrom) + ",0,NULL" + ")";
            DataMethods2.glDBExecute(oClientInfo, sRecordset);

            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingActivityEMails", "EMailParam", sEMailParamNode, "ActivityID=" + lActivityID);
            // bProcessItem reads this client value to link every recipient to the activity created
            // here.
            ClientValues.gbSetClientValue(oClientInfo, "SendSerieMailProcess", lActivityID);

            return true;
        }

        // Führt die Einzelverarbeitung eines Datensatzes durch
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            string sRecordset = "";
            string sMailSubject = "";
            string sEMailFrom = "", sEMailFormat = "", sEMailPriority = "";
            string sEMailText = "";
            string sContactType = "", sContactDesc = "", sContactTopic = "", sContactResult = "";
            string[] saItems;
            int lAddressID, lContactID;

            XmlDocument xmlDoc = new XmlDocument();
            XmlNode oNode;

            string Attachments;

            Recordset rsDocument;
            string sActivityLanguage;

            int lActivityID;

            // The template is loaded again for every item, so changes to MailTemplateConfig during
            // the run affect later items.
            sParams = ClientValues.gsGetClientValue(oClientInfo, "MailTemplateConfig", "");
            saItems = StringFunctions.Split(sItemID, ".");
            lAddressID = DataTypeFunctions.glCInt(saItems[0]);
            lContactID = DataTypeFunctions.glCInt(saItems[1]);
            // If bOpenServerProcess did not set SendSerieMailProcess, the default 0 is used as
            // activity ID.
            lActivityID = ClientValues.glGetClientValue(oClientInfo, "SendSerieMailProcess", 0);
            xmlDoc.loadXML(sParams);

            // Every listed item is linked to the activity before any check, including items that
            // later end in an error or without a valid e-mail address.
            sRecordset = "INSERT INTO tdMarketingActivityAddresses (ActivityID, AddressID, ContactID ) VALUES (" + lActivityID + "," + lAddressID + "," + lContactID + ")";
            DataMethods2.glDBExecute(oClientInfo, sRecordset);

            // A contact's language takes precedence. Items with ContactID 0 use the address's
            // language, and an empty result falls back to the InternalLanguage property.
            if (lContactID > 0)
                sActivityLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdContacts", "ContactID=" + lContactID, "", wfEnumDataSources.wfDataSourceData);
            else
                sActivityLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdAddresses", "AddressID=" + lAddressID, "", wfEnumDataSources.wfDataSourceData);

            if (sActivityLanguage.bIsNullOrEmpty()) sActivityLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", null, 0, 0);

            sContactDesc = xmlDoc.selectSingleNode("//*/txtContactDesc").text;
            sContactType = xmlDoc.selectSingleNode("//*/cboContactType").text;
            sContactTopic = xmlDoc.selectSingleNode("//*/cboContactTopic").text;
            sContactResult = xmlDoc.selectSingleNode("//*/cboContactResult").text;

            sEMailFrom = xmlDoc.selectSingleNode("//*/txtMailTemplateFrom").text;
            string sEMailFromAlias = xmlDoc.selectSingleNode("//*/txtMailTemplateFromAlias").text;

            // With an alias, the sender is replaced by the address EMailAddress builds from both
            // parts; this is done here and not in bOpenServerProcess.
            if (!string.IsNullOrEmpty(sEMailFromAlias))
            {
                EMailAddress oMail = new EMailAddress(sEMailFrom, sEMailFromAlias);
                sEMailFrom = oMail.sAddress;
            }

            sEMailFormat = xmlDoc.selectSingleNode("//*/chkEMailFormat").text;
            sEMailPriority = xmlDoc.selectSingleNode("//*/cboEMailPriority").text;

            oNode = xmlDoc.selectSingleNode("//*/" + sActivityLanguage);

            // Ersatzweise Text in Systemsprache suchen
            if (oNode == null)
            {
                // If the template has no text in the recipient's language, the InternalLanguage
                // text is used. sActivityLanguage is changed too, so the subject and the
                // attachment filter below follow that fallback language.
                sActivityLanguage = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", null, 0, 0);
                oNode = xmlDoc.selectSingleNode("//*/" + sActivityLanguage);
            }

            if (oNode != null) sEMailText = oNode.text;

            oNode = xmlDoc.selectSingleNode("//*/MailTemplateSubject" + sActivityLanguage);
            if (oNode != null) sMailSubject = oNode.text;

            // Dokumente ermitteln
            oNode = xmlDoc.selectSingleNode("//*/Attachments");
            Attachments = "";

            if (oNode != null)
            {
                // Each DocumentID child is one candidate attachment. IDs with no tdDocuments row
                // are skipped.
                foreach (XmlNode LanguageNode in oNode.selectNodes("DocumentID"))
                {
                    // Sprache des Dokumentes prürfen
                    rsDocument = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDocuments", "DocumentID=" + DataTypeFunctions.glCInt(LanguageNode.text), "", "", wfEnumDataSources.wfDataSourceData);

                    if (!rsDocument.EOF)
                    {
                        // Dokument an Aktivität senden?
                        if (sActivityLanguage != rsDocument.get_Item("ShowLanguage").sValue && rsDocument.get_Item("ShowLanguage").sValue.bIsNotNullOrEmpty())
                        {
                            // A document is left out only when its ShowLanguage is set and differs
                            // from the activity language. For example, with language "EN" and
                            // documents 5 (no ShowLanguage), 6 ("DE") and 7 ("EN"), Attachments
                            // becomes "5,7".
                            continue;
                        }

                        // A comma is added only between IDs, so the list never starts with one.
                        if (Attachments.bIsNotNullOrEmpty()) Attachments += ",";

                        Attachments += LanguageNode.text;
                    }
                }
            }

            // Empty or "0" becomes "1", "-1" becomes "0", and any other value is passed on
            // unchanged. This differs from bOpenServerProcess, which turns every value but "-1"
            // into "1".
            if (sEMailFormat.bIsNullOrEmpty() || sEMailFormat == "0")
            {
                sEMailFormat = "1";
            }
            else
            {
                if (sEMailFormat == "-1")
                {
                    sEMailFormat = "0";
                }
            }

            int lOrganizerID = 0, lProjectID = 0;

            // Missing nodes make selectSingleNode return null and the read throws, leaving the IDs
            // at 0. If txtEventID is missing, txtProjectID is not read either.
            try
            {
                lOrganizerID = DataTypeFunctions.glCInt(xmlDoc.selectSingleNode("//*/txtEventID").text);
                lProjectID = DataTypeFunctions.glCInt(xmlDoc.selectSingleNode("//*/txtProjectID").text);
            }
            catch
            {
            }

            int lCouponId = 0;

            // A missing txtCouponID node leaves lCouponId at 0, which skips coupon handling.
            try
            {
                lCouponId = DataTypeFunctions.glCInt(xmlDoc.selectSingleNode("//*/txtCouponID").text);
            }
            catch
            {
            }

            if (lCouponId != 0)
            {
                // Standardmäßig für Gutscheinnummern ohne Prüfung
                string sCouponPH = "$Gutscheinnummer$";      // Von Systembasis übersetzbar
                sCouponPH = Dictionary.gsTranslate(oClientInfo, sCouponPH);

                // A number is used up only when the translated placeholder is in the text and the
                // contact or address has a valid e-mail address, as checked by
                // mbCheckEMailAddress.
                if (StringFunctions.InStr(-1, sEMailText, sCouponPH, false) > 0 &&
                    mbCheckEMailAddress(oClientInfo, lAddressID, lContactID))
                {
                    int lNumberID;
                    string sCouponNumber;

                    // A new coupon number is created for each qualifying recipient.
                    lNumberID = CouponMethods.glCreateNewNumber(oClientInfo, lCouponId);

                    // Failing to get a number stops this item with an error before the mail is
                    // sent; the activity address row inserted above stays in place.
                    if (lNumberID == 0)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es konnte keine neue Gutscheinnummer ermittelt werden"));
                        return false;
                    }

                    sCouponNumber = DataMethods.gsGetDBValue(oClientInfo, "CouponNumber", "tdCouponNumbers", "NumberID=" + lNumberID, "", wfEnumDataSources.wfDataSourceData);
                    sEMailText = StringFunctions.Replace(sEMailText, sCouponPH, sCouponNumber, false);
                    // All placeholder occurrences are replaced, and the number is marked with the
                    // address and contact it went to.
                    DataMethods2.glDBUpdate(oClientInfo, "tdCouponNumbers", "SendAddressID=" + lAddressID + ", SendContactID=" + lContactID, "NumberID=" + lNumberID);
                }
            }

            // Bei E-Mail Versand Verzögerung einbauen
            int lMailDelay = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID = 'ALL' AND PropertyName = 'MassMailDelay'", 0, wfEnumDataSources.wfDataSourceData);

            // The MassMailDelay value is passed to Thread.Sleep as milliseconds before each send;
            // 0 or a missing property means no pause.
            if (lMailDelay > 0) System.Threading.Thread.Sleep(lMailDelay);

            // gSendMail2 gets the activity, recipient, template values, attachments and
            // event/project IDs. Its result is not checked, and the item returns true after the
            // call.
            Activities.gSendMail2(oClientInfo, lActivityID, lAddressID, sEMailFrom, sMailSubject, sEMailFormat, sEMailPriority, sEMailText, lContactID, sContactDesc, sContactType, sContactTopic, sContactResult, Attachments, lOrganizerID, lProjectID);

            return true;
        }

        /// <summary>
        /// Returns true if the contact's e-mail, when ContactID is non-zero, or else the address's
        /// e-mail is non-empty and passes gbCheckEmailAdress. An invalid contact e-mail still falls
        /// through to the address. For example, contact mail empty and address mail valid gives
        /// true. Both IDs 0 give false.
        /// </summary>
        private bool mbCheckEMailAddress(ClientInfo oClientInfo, int lAddressID, int lContactID)
        {
            string sEMailAddress;

            if (lContactID != 0)
            {
                sEMailAddress = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID = " + lContactID, "", wfEnumDataSources.wfDataSourceData);

                if (sEMailAddress.bIsNotNullOrEmpty() && BasicFunctions.gbCheckEmailAdress(sEMailAddress)) return true;
            }

            if (lAddressID != 0)
            {
                sEMailAddress = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID = " + lAddressID, "", wfEnumDataSources.wfDataSourceData);
                if (sEMailAddress.bIsNotNullOrEmpty() && BasicFunctions.gbCheckEmailAdress(sEMailAddress)) return true;
            }

            return false;
        }
    }
}
