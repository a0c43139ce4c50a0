/*
 * Sends one emission of a newsletter as separate mails, one for each journal row. bGetItemList
 * lists the address/contact pairs still at send state 0 for the emission named in the Emission
 * parameter. bOpenBatch works out subject, sender and optional contact-activity settings once and
 * stores them in oParams, which bProcessItem reads back for every item. So bOpenBatch must run
 * before bProcessItem, or those values fall back to empty strings. Each item's outcome is written
 * back to its journal row as a send state. The open and close confirmations only return true.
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
    public class SendNewsletter : IServerProcess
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
            int lEmissionID;
            Recordset oRS;
            FastString fsItemList = new FastString();

            // A missing or non-numeric Emission node goes through glCInt, so the journal query
            // below runs with whatever number that yields.
            lEmissionID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "Emission", ""));

            // Only rows with SendState 0 are listed, so rows already marked 1, 2 or 5 by
            // bProcessItem are left out if the list is built again.
            oRS = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID,ContactID", "tdNewsletterJournal", "EmissionID=" + lEmissionID + " AND SendState=0", "", "", wfEnumDataSources.wfDataSourceData);

            while (!oRS.EOF)
            {
                // Each item is "AddressID.ContactID" with a leading separator, which bProcessItem
                // splits on the dot. For example, rows (10,3) and (11,0) build ";10.3;11.0".
                fsItemList.bAppend(";" + oRS.get_Item(0).sValue + "." + oRS.get_Item(1).sValue);
                oRS.MoveNext();
            }

            // Mid from position 2 drops the leading semicolon, so ";10.3;11.0" becomes
            // "10.3;11.0".
            sItemList = StringFunctions.Mid(fsItemList.sString, 2);
            return true;
        }

        // Bereitet den Serienversand vor, hinterlegt Temp-Werte in oParams
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            int lEmissionID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "Emission", ""));
            QueryParams oQueryParams = new QueryParams("EmissionID", lEmissionID);
            // The emission's NewsletterID is read here only to find the newsletter row whose
            // contact-activity settings are loaded further down.
            int lNewsletterID = DataMethods.glGetDBValuePQ(oClientInfo, "NewsletterID", "tdNewsletterEmissions", "EmissionID=@EmissionID", oQueryParams, 0, wfEnumDataSources.wfDataSourceData);
            string sEMailTopic, sEMailSender, sSenderAlias;
            Recordset oRs;
            oParams.set_Prop("EmissionID", lEmissionID);

            // Kontaktaktivität?
            sEMailTopic = XmlFunctions.gsGetXMLText(sParams, "txtEMailTopic", "");
            // A subject given in the parameters wins; the emission's stored EMailSubject is used
            // only when the parameter is empty.
            if (sEMailTopic.bIsNullOrEmpty()) sEMailTopic = DataMethods.gsGetDBValuePQ(oClientInfo, "EMailSubject", "tdNewsletterEmissions", "EmissionID=@EmissionID", oQueryParams, "", wfEnumDataSources.wfDataSourceData);
            sEMailSender = XmlFunctions.gsGetXMLText(sParams, "txtEMailSender", "");
            sSenderAlias = XmlFunctions.gsGetXMLText(sParams, "txtSenderAlias", "");

            // The alias follows the sender's source. If no sender parameter is given, both sender
            // and alias come from the emission row and any txtSenderAlias parameter is discarded.
            if (sEMailSender.bIsNullOrEmpty())
            {
                sEMailSender = DataMethods.gsGetDBValuePQ(oClientInfo, "SenderEMail", "tdNewsletterEmissions", "EmissionID=@EmissionID", oQueryParams, "", wfEnumDataSources.wfDataSourceData);
                sSenderAlias = DataMethods.gsGetDBValuePQ(oClientInfo, "SenderAlias", "tdNewsletterEmissions", "EmissionID=@EmissionID", oQueryParams, "", wfEnumDataSources.wfDataSourceData);
            }

            // With an alias, the sender is replaced by the combined address that EMailAddress
            // builds from address and alias; without one, the plain address is kept.
            if (!string.IsNullOrEmpty(sSenderAlias))
            {
                EMailAddress oMail = new EMailAddress(sEMailSender, sSenderAlias);
                sEMailSender = oMail.sAddress;
            }

            oParams.set_Prop("EMailTopic", sEMailTopic);
            oParams.set_Prop("EMailSender", sEMailSender);

            oRs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SalesContactSendCreate, SalesContactSendDesc, SalesContactSendTopic, SalesContactSendType, SalesContactSendResult", "tdNewsletter", "NewsletterID=@NewsletterID", new QueryParams("NewsletterID", lNewsletterID), "", "", wfEnumDataSources.wfDataSourceData);

            if (!oRs.EOF)
            {
                // The four contact values are stored only when SalesContactSendCreate is set.
                // Otherwise they stay unset and bProcessItem passes empty strings for them to
                // gbSaveMail.
                if (oRs.get_Item("SalesContactSendCreate").bValue)
                {
                    oParams.set_Prop("ContactDesc", oRs.get_Item("SalesContactSendDesc").sValue);
                    oParams.set_Prop("ContactType", oRs.get_Item("SalesContactSendType").sValue);
                    oParams.set_Prop("ContactTopic", oRs.get_Item("SalesContactSendTopic").sValue);
                    oParams.set_Prop("ContactResult", oRs.get_Item("SalesContactSendResult").sValue);
                }
            }

            return true;
        }

        // Bestätigt das erfolgreiche öffnen des Vorgangs
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            return true;
        }

        // Führt die Einzelverarbeitung eines Datensatzes durch
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            bool rc;
            int lAddressID, lContactID, lNewsletterID, lCouponId;
            int lEmissionID;
            DynamicObject oDynamicObject = new DynamicObject();
            string sErrorDesc = "";
            string sWhere;
            string sText;
            string sDocIDs;
            string sEMailSender;
            string sReceiverList;
            string[] saItems;
            int lMailDelay;

            // The item ID must contain a dot, because both saItems[0] and saItems[1] are read
            // below.
            saItems = StringFunctions.Split(sItemID, ".");
            lEmissionID = oParams.get_lProp("EmissionID", 0);
            QueryParams oQueryParams = new QueryParams("EmissionID", lEmissionID);
            lNewsletterID = DataMethods.glGetDBValuePQ(oClientInfo, "NewsletterID", "tdNewsletterEmissions", "EmissionID=@EmissionID", oQueryParams, 0, wfEnumDataSources.wfDataSourceData);
            // The coupon is configured on the newsletter, not the emission. A CouponID of 0 skips
            // the whole coupon step.
            lCouponId = DataMethods.glGetDBValuePQ(oClientInfo, "CouponID", "tdNewsletter", "NewsletterID=@NewsletterID", new QueryParams("NewsletterID", lNewsletterID), 0, wfEnumDataSources.wfDataSourceData);
            lAddressID = DataTypeFunctions.glCInt(saItems[0]);
            lContactID = DataTypeFunctions.glCInt(saItems[1]);
            sWhere = "EmissionID=" + lEmissionID + " AND AddressID=" + lAddressID + " AND ContactID=" + lContactID;
            // sEMailSender holds the journal row's EMail, which is the recipient of this item. It
            // is used in the duplicate check, the coupon check and the receiver list.
            sEMailSender = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdNewsletterJournal", sWhere, "", wfEnumDataSources.wfDataSourceData);
            sText = DataMethods.gsGetDBValue(oClientInfo, "NewsletterText", "tdNewsletterEmissions", "EmissionID=" + lEmissionID, "", wfEnumDataSources.wfDataSourceData);

            oDynamicObject.set_Prop("AddressID", lAddressID);
            oDynamicObject.set_Prop("ContactID", lContactID);
            oDynamicObject.set_Prop("Text", sText);
            oDynamicObject.set_Prop("EmissionID", lEmissionID);

            // The GetText after-event gets address, contact, emission and raw text, and may
            // replace Text. If it reports failure, its description is added as a warning and the
            // item returns false without touching the journal.
            if (!SysEvents.gbRaiseAfterEventObject(oClientInfo, "Newsletter", "GetText", "", oDynamicObject, ref sErrorDesc))
            {
                oClientInfo.oErrors.bAdd(0, sErrorDesc, "", wfEnumErrorTypes.wfErrorTypeWarning, 0);
                return false;
            }

            sText = oDynamicObject.get_sProp("Text", "");

            // This is a duplicate check within the emission. If any journal row with the same
            // e-mail address already has SendState 1, this row gets SendState 5 and no mail is
            // saved, yet the item still counts as done.
            if (DataMethods.gbDBExists(oClientInfo, "EmissionID", "tdNewsletterJournal", "EmissionID=" + lEmissionID + " AND SendState=1 AND EMail=" + DataTools.gsStr2Sql(sEMailSender), wfEnumDataSources.wfDataSourceData))
            {
                DataMethods2.glDBUpdate(oClientInfo, "tdNewsletterJournal", "SendState=5", sWhere);
                return true;
            }

            // Empfängerliste-String
            sReceiverList = sEMailSender + "$,$" + lAddressID + "$,$" + lContactID;

            // Setze Platzhalter (#AdditionalInfo nicht mehr benötigt, da über Platzhalter gelöst)
            sText = Activities.msSetPlaceholders(oClientInfo, lAddressID, lContactID, sText);

            // Tracking links are inserted with the address and contact of this item, after the
            // placeholder substitution above.
            sText = Newsletter.gsInsertTrackingLinks(oClientInfo, sText, lEmissionID, lAddressID, lContactID, false);

            if (lCouponId != 0)
            {
                // Standardmäßig für Gutscheinnummern ohne Prüfung
                string sCouponPH = "$Gutscheinnummer$";      // Von Systembasis übersetzbar
                sCouponPH = Dictionary.gsTranslate(oClientInfo, sCouponPH);

                // A coupon number is used up only when the translated placeholder occurs in the
                // text and the recipient address is non-empty and passes gbCheckEmailAdress. InStr
                // returns a position above 0 when found.
                if (StringFunctions.InStr(-1, sText, sCouponPH, false) > 0 &&
                    sEMailSender.bIsNotNullOrEmpty() &&
                    BasicFunctions.gbCheckEmailAdress(sEMailSender))
                {
                    int lNumberID;
                    string sCouponNumber;

                    // Each qualifying recipient gets a freshly created number, so the same coupon
                    // yields a different number per mail.
                    lNumberID = CouponMethods.glCreateNewNumber(oClientInfo, lCouponId);

                    // A zero NumberID stops this item with an error before any mail is saved, and
                    // the journal row keeps SendState 0.
                    if (lNumberID == 0)
                    {
                        oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es konnte keine neue Gutscheinnummer ermittelt werden"));
                        return false;
                    }

                    sCouponNumber = DataMethods.gsGetDBValue(oClientInfo, "CouponNumber", "tdCouponNumbers", "NumberID=" + lNumberID, "", wfEnumDataSources.wfDataSourceData);
                    sText = StringFunctions.Replace(sText, sCouponPH, sCouponNumber, false);
                    // All occurrences of the placeholder are replaced. The number row then records
                    // which address and contact it was sent to.
                    DataMethods2.glDBUpdate(oClientInfo, "tdCouponNumbers", "SendAddressID=" + lAddressID + ", SendContactID=" + lContactID, "NumberID=" + lNumberID);
                }
            }

            // Bei E-Mail-Versand Verzögerung einbauen
            lMailDelay = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID = 'ALL' AND PropertyName = 'MassMailDelay'", 0, wfEnumDataSources.wfDataSourceData);

            // MassMailDelay is read for every item and passed to Thread.Sleep, which takes
            // milliseconds. For example, 500 pauses half a second before each mail; 0 or a missing
            // value means no pause.
            if (lMailDelay > 0) System.Threading.Thread.Sleep(lMailDelay);

            // Request-DocIDs
            sDocIDs = "";
            oDynamicObject.set_Prop("DocIDs", sDocIDs);

            // The GetDocIDs before-event may fill DocIDs with the documents to attach; its return
            // value is not checked, and an empty string means no attachments.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SendNewsletter", "GetDocIDs", "", oDynamicObject, ref sErrorDesc);

            sDocIDs = oDynamicObject.get_sProp("DocIDs", "");

            // version senden
            int lMailFolderID = 0;
            int lMailID = 0;

            // Sender, subject and contact settings come from what bOpenBatch stored in oParams.
            // The receiver list is the recipient address, address ID and contact ID joined by
            // "$,$".
            rc = Base.MailTools.MailTools.gbSaveMail(oClientInfo, ref lMailFolderID, ref lMailID, oParams.get_sProp("EMailSender", ""), sReceiverList, "", "", oParams.get_sProp("EMailTopic", ""), sText, 0, true, oParams.get_sProp("ContactDesc", ""), oParams.get_sProp("ContactType", ""), oParams.get_sProp("ContactTopic", ""), oParams.get_sProp("ContactResult", ""), sDocIDs);

            // Status in Journal schreiben
            if (rc)
                DataMethods2.glDBUpdate(oClientInfo, "tdNewsletterJournal", "SendState=1", sWhere);
            else
                DataMethods2.glDBUpdate(oClientInfo, "tdNewsletterJournal", "SendState=2", sWhere);

            // The item returns true even when gbSaveMail fails; that outcome is recorded only as
            // SendState 2 in the journal.
            return true;
        }
    }
}
