/*
 * Handles a workflow mail action once an event has fired. The incoming DynamicObject carries the
 * entity name, the record ID, the rule ID and an XML node of action settings. OnAfter loads the
 * address, contact and representative IDs linked to the record, resolves the To, CC and BCC
 * recipients, builds the subject and body from a mail template or inline text with $…$
 * placeholders, picks a sender, can attach a generated order document, and saves the mail. Three
 * events under the publisher "WorkflowActionMail" let other handlers override recipient
 * resolution, placeholder output and the final recipients and subject. A successful save adds a
 * row to tdWorkflowRuleProcessings.
 */
using System;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.FrontendApp.AspWorkflow
{
    /// <summary>
    /// Event handler that does all of its work in OnAfter; the before and info hooks are empty.
    /// </summary>
    public class EventExecuteActionMail : dorrador.Sys.Main.ISysEvents2
    {

        /// <summary>
        /// Runs the whole mail action in a fixed order: entity IDs, recipients, text, sender,
        /// contact data, attachment, priority, the SaveMail event, the save, and then the
        /// processing row. Any step that returns early skips everything after it, including the
        /// processing row.
        /// </summary>
        public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            // This is a direct cast, so oParam must be a DynamicObject or null; a null parameter
            // ends the handler without doing anything.
            DynamicObject oDynParam = (DynamicObject)oParam;

            if (oDynParam == null)
                return;

            // Missing properties fall back to "" or 0, which then match no entity case and no
            // positive-ID check further down.
            string sEntity = oDynParam.get_sProp("Entity", "");
            int lEntityID = oDynParam.get_lProp("EntityID", 0);
            int lRuleID = oDynParam.get_lProp("RuleID", 0);
            int lEntityRecordId = oDynParam.get_lProp("EntityRecordID", 0);
            dorrador.Sys.Xml.XmlNode oRootActionParamXml = (dorrador.Sys.Xml.XmlNode)oDynParam.get_oProp("XmlRootParam", null);

            // These IDs stay 0 unless the entity switch below finds a row, and a 0 makes every
            // ID-based recipient in msGetActionDynamicRecipient resolve to an empty string.
            int lAddressID = 0;
            int lContactID = 0;
            int lRepresentativeID = 0;
            int lRepresentativeID2 = 0;
            int lDeliveryAddressID = 0;

            FastRecordset orsRecord = new FastRecordset();
            // Only four entity names are handled; any other value leaves all IDs at 0.
            switch (sEntity)
            {
                case "SalesOrders":
                    // Fields are read by position, so the order of the column list must match the
                    // indexes 0 to 3 that follow. Only sales orders supply a delivery address.
                    orsRecord = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "AddressID,ContactID,RepresentativeID,DeliveryAddressID", "tdSalesOrders", "OrderID=@OrderID", new QueryParams("OrderID", lEntityRecordId), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!orsRecord.EOF)
                    {
                        lAddressID = orsRecord[0].lValue;
                        lContactID = orsRecord[1].lValue;
                        lRepresentativeID = orsRecord[2].lValue;
                        lDeliveryAddressID = orsRecord[3].lValue;
                    }
                    break;

                case "PurchaseOrders":
                    orsRecord = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "AddressID,ContactID,RepresentativeID", "tdPurchaseOrders", "OrderID=@OrderID", new QueryParams("OrderID", lEntityRecordId), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!orsRecord.EOF)
                    {
                        lAddressID = orsRecord[0].lValue;
                        lContactID = orsRecord[1].lValue;
                        lRepresentativeID = orsRecord[2].lValue;
                    }
                    break;

                // For customers, the customer's Representative goes into lRepresentativeID and the
                // address's AddrRepresentativeID goes into lRepresentativeID2; no contact ID is
                // loaded, so it stays 0.
                case "Customers":
                    orsRecord = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "a.AddressID,c.Representative,a.AddrRepresentativeID", "tdCustomers c INNER JOIN tdAddresses a ON c.AddressID=a.AddressID", "CustomerID=@CustomerID", new QueryParams("CustomerID", lEntityRecordId), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!orsRecord.EOF)
                    {
                        lAddressID = orsRecord[0].lValue;
                        lRepresentativeID = orsRecord[1].lValue;
                        lRepresentativeID2 = orsRecord[2].lValue;
                    }
                    break;

                // Addresses supply only the address itself and its address representative.
                case "Addresses":
                    orsRecord = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "a.AddressID,a.AddrRepresentativeID", "tdAddresses a", "AddressID=@AddressID", new QueryParams("AddressID", lEntityRecordId), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!orsRecord.EOF)
                    {
                        lAddressID = orsRecord[0].lValue;
                        lRepresentativeID2 = orsRecord[1].lValue;
                    }
                    break;
            }
            string sTemplateSubject = "";
            string sEMailRecipientFrom = "";
            string sEMailRecipientTo = "";
            string sEMailRecipientCC = "";
            string sEMailRecipientBCC = "";
            // Holds a single recipient object that is passed to the template lookup; it is built
            // from the first non-empty To source.
            EMailAddress oEMailRecipientTo = null;

            // At this point sEMailRecipientTo is still "", so after the append it holds only the
            // dynamic recipient; that is the value oEMailRecipientTo is built from.
            string sRecipient = msGetActionDynamicRecipient(oClientInfo, XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailToRecipient", ""), lAddressID, lContactID, lRepresentativeID, lRepresentativeID2, lDeliveryAddressID, lEntityRecordId, sEntity, lRuleID);
            sEMailRecipientTo = msAppendEMail(sEMailRecipientTo, sRecipient);
            if (sEMailRecipientTo.bIsNotNullOrEmpty())
                oEMailRecipientTo = new EMailAddress(sEMailRecipientTo);
            // Adds the fixed address configured under MailToAddressID. The null check below keeps
            // the dynamic recipient as the template's recipient when both sources give an address.
            sRecipient = msGetActionAddressIDRecipient(oClientInfo, DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailToAddressID", "")));
            sEMailRecipientTo = msAppendEMail(sEMailRecipientTo, sRecipient);
            if (oEMailRecipientTo == null && sEMailRecipientTo.bIsNotNullOrEmpty())
                oEMailRecipientTo = new EMailAddress(sEMailRecipientTo);

            // CC and BCC follow the same two sources as To, a dynamic recipient and then a fixed
            // address ID, but no EMailAddress object is built for them.
            sRecipient = msGetActionDynamicRecipient(oClientInfo, XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailCcRecipient", ""), lAddressID, lContactID, lRepresentativeID, lRepresentativeID2, lDeliveryAddressID, lEntityRecordId, sEntity, lRuleID);
            sEMailRecipientCC = msAppendEMail(sEMailRecipientCC, sRecipient);
            sRecipient = msGetActionAddressIDRecipient(oClientInfo, DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailCcAddressID", "")));
            sEMailRecipientCC = msAppendEMail(sEMailRecipientCC, sRecipient);
            sRecipient = msGetActionDynamicRecipient(oClientInfo, XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailBccRecipient", ""), lAddressID, lContactID, lRepresentativeID, lRepresentativeID2, lDeliveryAddressID, lEntityRecordId, sEntity, lRuleID);
            sEMailRecipientBCC = msAppendEMail(sEMailRecipientBCC, sRecipient);
            sRecipient = msGetActionAddressIDRecipient(oClientInfo, DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailBccAddressID", "")));
            sEMailRecipientBCC = msAppendEMail(sEMailRecipientBCC, sRecipient);

            // A template is loaded only for a positive ID; the template subject is returned
            // through the ref parameter.
            int lTemplateID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailTemplateID", ""));
            string sTemplateText = "";
            if (lTemplateID > 0)
            {
                string sContentType = "";

                sTemplateText = BusinessTasks.Base.MailTools.MailTools.gsGetTemplateText(oClientInfo, lTemplateID, oEMailRecipientTo, ref sTemplateSubject, ref sContentType);
            }

            // Non-empty inline MailText replaces the template body completely. Placeholders are
            // replaced afterwards, so both template text and inline text are processed.
            if (XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailText", "").Length > 0)
                sTemplateText = XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailText", "");
            sTemplateText = msReplaceTextPlaceholders(oClientInfo, sTemplateText, sEntity, lEntityRecordId);

            // MailSubject overrides the template subject in the same way, before placeholder
            // replacement.
            if (XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailSubject", "").Length > 0)
                sTemplateSubject = XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailSubject", "");

            sTemplateSubject = msReplaceTextPlaceholders(oClientInfo, sTemplateSubject, sEntity, lEntityRecordId);

            Collection colTo = new Collection();
            Collection colCC = new Collection();
            Collection colBCC = new Collection();

            // This call is made even when lTemplateID is 0. Any addresses it returns are appended
            // after the action's own recipients.
            BusinessTasks.Base.MailTools.MailTools.gbGetTemplateAdresses(oClientInfo, lTemplateID, ref colTo, ref colCC, ref colBCC);

            foreach (EMailAddress oMailAdress in colTo)
                sEMailRecipientTo = msAppendEMail(sEMailRecipientTo, oMailAdress.sAddress);

            foreach (EMailAddress oMailAdress in colCC)
                sEMailRecipientCC = msAppendEMail(sEMailRecipientCC, oMailAdress.sAddress);

            foreach (EMailAddress oMailAdress in colBCC)
                sEMailRecipientBCC = msAppendEMail(sEMailRecipientBCC, oMailAdress.sAddress);

            // The sender comes first from the template's MailTemplateFrom and otherwise from the
            // current user's UserEmail.
            sEMailRecipientFrom = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + lTemplateID, "", wfEnumDataSources.wfDataSourceData);
            if (sEMailRecipientFrom.bIsNullOrEmpty())
                sEMailRecipientFrom = DataMethods.gsGetDBValue(oClientInfo, "UserEmail", "tsUsers", "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);

            //Workflow ausführen prüfen ob E-Mail Absender vorhanden
            if (sEMailRecipientFrom.bIsNullOrEmpty())
            {
                // With no sender the mail is not saved and no processing row is written.
                oClientInfo.LogSysEvent("Worflow " + lRuleID + ": EMail-Sender missing");
                return;
            }

            string sCustomerMatchcode = "";
            string sCustomerContactTopic = "";
            string sCustomerContactType = "";
            string sCustomerContactResult = "";
            // The contact values are filled only when the template has CreateContact set;
            // otherwise empty strings go to gbSaveMail.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "CreateContact,ContactDesc,ContactResult,ContactTopic,ContactType", "tdMailTemplates", "MailTemplateID=" + lTemplateID, "", "", wfEnumDataSources.wfDataSourceData);
            if (!rs.EOF)
            {
                if (rs["CreateContact"].bValue)
                {
                    sCustomerMatchcode = rs["ContactDesc"].sValue;
                    sCustomerContactType = rs["ContactType"].sValue;
                    sCustomerContactResult = rs["ContactResult"].sValue;
                    sCustomerContactTopic = rs["ContactTopic"].sValue;
                }
            }

            string sAppendFile = "";

            // An attachment is created only when AppendOrder parses to -1, and only for sales or
            // purchase orders; other entities leave lPrintFormID at 0, so nothing is attached.
            if (DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "AppendOrder", "")) == -1)
            {
                int lPrintFormID = 0;
                int lPrintForm = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "PrintForm", ""));
                switch (sEntity)
                {
                    case "SalesOrders":
                        lPrintFormID = FrontendApp.Print.ToolFunctions.glCreateOrderDocument(oClientInfo, lEntityRecordId, lPrintForm, FrontendApp.Print.ToolFunctions.wfEnumOrderType.Sales, true, "", "", "", true);
                        break;

                    case "PurchaseOrders":
                        lPrintFormID = FrontendApp.Print.ToolFunctions.glCreateOrderDocument(oClientInfo, lEntityRecordId, lPrintForm, FrontendApp.Print.ToolFunctions.wfEnumOrderType.Purchase, true, "", "", "", true);
                        break;
                }
                // The attachment is passed as the print-form ID in text form, for example 4711
                // becomes "4711".
                if (lPrintFormID != 0)
                    sAppendFile = lPrintFormID.ToString();
            }

            // Enum.TryParse below matches member names case-sensitively and also accepts numeric
            // strings.
            wfEnumImportance oEMailImportance = wfEnumImportance.wfImportanceNormal;

            // If MailPriority is empty or unknown, TryParse fails and sets the out value to
            // default(wfEnumImportance). The initial wfImportanceNormal value does not survive a failed parse.
            Enum.TryParse<wfEnumImportance>(XmlFunctions.gsGetXMLSubNodeText(oRootActionParamXml, "MailPriority", ""), out oEMailImportance);

            bool bConfirm = true;
            int lSupplierID = 0;
            int lSalesOrder = 0;

            // Collects the resolved mail data so that SaveMail handlers can inspect it and change
            // it.
            DynamicObject oTempDynParam = new DynamicObject();
            oTempDynParam.set_Prop("RuleID", lRuleID);
            oTempDynParam.set_Prop("EntityID", lEntityID);
            oTempDynParam.set_Prop("EntityRecordID", lEntityRecordId);

            oTempDynParam.set_Prop("To", sEMailRecipientTo);
            oTempDynParam.set_Prop("CC", sEMailRecipientCC);
            oTempDynParam.set_Prop("BCC", sEMailRecipientBCC);
            oTempDynParam.set_Prop("Subject", sTemplateSubject);
            // Handlers of this before-event may rewrite To, CC, BCC and Subject; the values are
            // read back below and replace the local ones.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WorkflowActionMail", "SaveMail",  "", oTempDynParam );

            // A handler that removes one of these properties leaves that field as "", because of
            // the defaults used here.
            sEMailRecipientTo = oTempDynParam.get_sProp("To", "");
            sEMailRecipientCC = oTempDynParam.get_sProp("CC", "");
            sEMailRecipientBCC = oTempDynParam.get_sProp("BCC", "");
            sTemplateSubject = oTempDynParam.get_sProp("Subject", "");

            // The mail body is not offered to the SaveMail event, so only the recipients and the
            // subject can be changed there.
            bool bSuccess = BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, ref lSupplierID, ref lSalesOrder, sEMailRecipientFrom, sEMailRecipientTo, sEMailRecipientCC, sEMailRecipientBCC, sTemplateSubject, sTemplateText, 0, bConfirm, sCustomerMatchcode, sCustomerContactType, sCustomerContactTopic, sCustomerContactResult, sAppendFile, oEMailImportance);

            // A processing row is written only after a successful save, so a failed save leaves no
            // trace of the rule having run for this record.
            if (bSuccess)
            {
                //Hilfsdaten für Vergleich ob bereits versendet (Reset)
                int lProcessingID = RecordID.glGetNextRecordID(oClientInfo, "tdWorkflowRuleProcessings");
                // The row links the rule, the entity and the record with the current local time,
                // under a new ID from the record-ID sequence.
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRuleProcessings " +
                   " (ProcessingID,RuleID,ProcessingDate,\tEntityID, RecordID ) " +
                   " VALUES (" + lProcessingID + "," + lRuleID + "," + DataTools.gsDateTime2Sql(DateTime.Now) + "," + lEntityID + "," + lEntityRecordId + ")");
            }
        }

        /// <summary>
        /// Replaces $…$ tokens in a subject or body with data of the given record, then raises an
        /// after-event that may rewrite the whole text. A token that no branch handles stays in the
        /// text unchanged.
        /// </summary>
        private static string msReplaceTextPlaceholders(ClientInfo oClientInfo, string sSubject, string sEntity, int lEntityRecordId)
        {
            // For entities other than the three cases below, rs stays an empty Recordset; the
            // entity check further down keeps it from being read.
            Recordset rs = new Recordset();
            switch (sEntity)
            {
                case "SalesOrders":
                    // Sales orders replace $CustomerNumber$ here and their shared order tokens
                    // further down.
                    rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "CustomerNumber,Matchcode,OrderNumber,OrderSumGross,OrderSum,CurrUnit,RepresentativeID,TaxSum", "tdSalesOrders", "OrderID=@OrderID",new QueryParams( "OrderID",lEntityRecordId), "", "",  wfEnumDataSources.wfDataSourceData);
                    if (!rs.EOF)
                        sSubject = sSubject.Replace("$CustomerNumber$", rs["CustomerNumber"].sValue);
                    break;
                case "PurchaseOrders":
                    // Purchase orders replace $SupplierNumber$ instead of $CustomerNumber$.
                    rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SupplierNumber,Matchcode,OrderNumber,OrderSumGross,OrderSum,CurrUnit,RepresentativeID,TaxSum", "tdPurchaseOrders", "OrderID=@OrderID", new QueryParams("OrderID", lEntityRecordId), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!rs.EOF)
                        sSubject = sSubject.Replace("$SupplierNumber$", rs["SupplierNumber"].sValue);
                    break;

                case "Customers":
                    // Customers get only $CustomerNumber$, plus the entity-independent tokens
                    // below.
                    rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=@CustomerID", new QueryParams("CustomerID", lEntityRecordId), "", "", wfEnumDataSources.wfDataSourceData);
                    if (!rs.EOF)
                        sSubject = sSubject.Replace("$CustomerNumber$", rs["CustomerNumber"].sValue);
                    break;
            }

            // Order tokens are handled only for the two order entities and only when the order row
            // exists.
            if (sEntity == "SalesOrders" || sEntity == "PurchaseOrders")
            {
                if (!rs.EOF)
                {
                    sSubject = sSubject.Replace("$OrderMatchcode$", rs["Matchcode"].sValue);
                    sSubject = sSubject.Replace("$OrderNumber$", rs["OrderNumber"].sValue);

                    // Currency amounts are formatted with the order's own CurrUnit; the Contains
                    // check avoids formatting when the token is absent.
                    if (sSubject.Contains("$OrderSumGross$"))
                        sSubject = sSubject.Replace("$OrderSumGross$", Currencies.gsCurrFormat(oClientInfo, rs["OrderSumGross"].cValue, rs["CurrUnit"].sValue));

                    if (sSubject.Contains("$OrderSum$"))
                        sSubject = sSubject.Replace("$OrderSum$", Currencies.gsCurrFormat(oClientInfo, rs["OrderSum"].cValue, rs["CurrUnit"].sValue));

                    // $Representative$ becomes the matchcode of the representative's address. With
                    // no representative (ID 0) the token is left in the text.
                    if (sSubject.Contains("$Representative$"))
                    {
                        if (rs["RepresentativeID"].lValue > 0)
                            sSubject = sSubject.Replace("$Representative$", DataMethods.gsGetDBValue(oClientInfo, "a.Matchcode", "tdRepresentatives r INNER JOIN tdAddresses a on r.AddressID=a.AddressID", "RepresentativeID=" + rs["RepresentativeID"].lValue, "", wfEnumDataSources.wfDataSourceData));
                    }

                    sSubject = sSubject.Replace("$CurrUnit$", rs["CurrUnit"].sValue);
                    // The net sum is the gross sum minus tax, for example 119.00 − 19.00 = 100.00,
                    // formatted in the order currency.
                    sSubject = sSubject.Replace("$OrderSumNet$", Currencies.gsCurrFormat(oClientInfo, rs["OrderSumGross"].cValue - rs["TaxSum"].cValue, rs["CurrUnit"].sValue));
                }
            }

            // $EntityDesc$ is filled for any non-empty entity name, including ones the switch
            // above does not handle.
            if (sEntity.bIsNotNullOrEmpty())
            {
                string sEntityName = Entities.gsGetEntityDesc(oClientInfo, sEntity, lEntityRecordId, 15);
                sSubject = sSubject.Replace("$EntityDesc$", sEntityName);
            }

            // $CurrentUser$ becomes the UserName of the logged-in user's initials from
            // tsDatabaseUsers.
            sSubject = sSubject.Replace("$CurrentUser$", DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), "", wfEnumDataSources.wfDataSourceData));

            DynamicObject oTempDynParam = new DynamicObject();
            oTempDynParam.set_Prop("Text", sSubject);
            oTempDynParam.set_Prop("Entity", sEntity);
            oTempDynParam.set_Prop("EntityRecordID", lEntityRecordId);

            // After-event handlers can replace the text completely; the property is read back with
            // "" as the default.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "WorkflowActionMail", "ReplaceTextPlaceholders", "", oTempDynParam);

            sSubject = oTempDynParam.get_sProp("Text", "");


            return sSubject;
        }

        /// <summary>
        /// Joins addresses with ";" and adds a separator only between two non-empty parts. For
        /// example, ("a@x", "b@y") gives "a@x;b@y", ("", "b@y") gives "b@y", and an empty new
        /// address returns sEMails unchanged.
        /// </summary>
        private static string msAppendEMail(string sEMails, string sNewEMail)
        {
            if (sNewEMail.Length > 0)
            {
                if (sEMails.bIsNotNullOrEmpty())
                    sEMails += ";";
                sEMails += sNewEMail;
            }
            return sEMails;
        }

        /// <summary>
        /// Resolves a fixed address ID from the action settings to an email address with its alias;
        /// IDs of zero or less give "".
        /// </summary>
        private static string msGetActionAddressIDRecipient(ClientInfo oClientInfo, int lAddressID)
        {
            if (lAddressID > 0)
            {
                EMailAddress oEMailAddress = new EMailAddress();
                oEMailAddress.lAddressID = lAddressID;
                // Contact ID 0 asks for the address's own email rather than that of a contact
                // person.
                oEMailAddress.lContactID = 0;
                oEMailAddress.SetEMail(oClientInfo);
                oEMailAddress.SetEMailAlias(oClientInfo);

                return oEMailAddress.sAddress;
            }

            return "";
        }

        /// <summary>
        /// Maps a recipient keyword from the action settings to an email address, using IDs that
        /// OnAfter has already loaded. An unknown or empty keyword, or a missing ID, gives "".
        /// </summary>
        private static string msGetActionDynamicRecipient(ClientInfo oClientInfo, string sMailRecipient, int lAddressID, int lContactID, int lRepresentativeID, int lRepresentativeID2, int lDeliveryAddressID, int lEntityRecordID, string sEntity, int lRuleID)
        {
            EMailAddress oRecipient = null;

            string sEMail = "";

            DynamicObject oTempDynParam = new DynamicObject();

            oTempDynParam.set_Prop("RuleID", lRuleID);
            oTempDynParam.set_Prop("EntityRecordID", lEntityRecordID);
            oTempDynParam.set_Prop("Entity", sEntity);

            // Handlers of this before-event can take over resolution completely: if they set
            // Return to true, their Result is returned and the keyword switch is skipped.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WorkflowActionMail", "GetActionDynamicRecipient", "", oTempDynParam);


            if (oTempDynParam.get_bProp("Return", false))
                return oTempDynParam.get_sProp("Result", "");

            switch (sMailRecipient)
            {
                // These three keywords, and "OrderSupplier" below, resolve the same way: the
                // record's address together with its contact, so a contact person's email can be
                // used.
                case "OrderCustomer":
                case "Customer":
                case "Address":
                    if (lAddressID > 0)
                    {
                        oRecipient = new EMailAddress();
                        oRecipient.lAddressID = lAddressID;
                        oRecipient.lContactID = lContactID;
                    }
                    break;
                // Representatives are stored by their own ID, so their address ID is looked up in
                // tdRepresentatives first.
                case "OrderRepresentative":
                case "Representative":
                    if (lRepresentativeID > 0)
                    {
                        oRecipient = new EMailAddress();
                        oRecipient.lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdRepresentatives", "RepresentativeID=" + lRepresentativeID, 0, wfEnumDataSources.wfDataSourceData);
                    }
                    break;

                // Finds the employee whose UserAccount matches the order's UserName, for sales or
                // purchase orders with a positive record ID.
                case "OrderUserName":
                    int lAddressIDUser = 0;
                    if (sEntity == "SalesOrders" && lEntityRecordID > 0)
                        lAddressIDUser = DataMethods.glGetDBValue(oClientInfo, "e.AddressID", "tdSalesOrders so INNER JOIN tdEmployees e on so.UserName=e.UserAccount", "OrderID=" + lEntityRecordID, 0, wfEnumDataSources.wfDataSourceData);
                    if (sEntity == "PurchaseOrders" && lEntityRecordID > 0)
                        lAddressIDUser = DataMethods.glGetDBValue(oClientInfo, "e.AddressID", "tdPurchaseOrders po INNER JOIN tdEmployees e on po.UserName=e.UserAccount", "OrderID=" + lEntityRecordID, 0, wfEnumDataSources.wfDataSourceData);

                    if (lAddressIDUser > 0)
                    {
                        oRecipient = new EMailAddress();
                        oRecipient.lAddressID = lAddressIDUser;
                    }

                    break;
                // Only sales orders are supported here; for purchase orders this keyword yields no
                // recipient.
                case "OrderEmployees":
                    if (sEntity == "SalesOrders" && lEntityRecordID > 0)
                    {
                        int lAddressIDEmployee = 0;
                        lAddressIDEmployee = DataMethods.glGetDBValue(oClientInfo, "e.AddressID", "tdSalesOrders so INNER JOIN tdEmployees e on so.EmployeeID=e.EmployeeID", "OrderID=" + lEntityRecordID, 0, wfEnumDataSources.wfDataSourceData);
                        if (lAddressIDEmployee > 0)
                        {
                            oRecipient = new EMailAddress();
                            oRecipient.lAddressID = lAddressIDEmployee;
                        }
                    }

                    break;

                // Uses the address representative (lRepresentativeID2), which is loaded only for
                // customers and addresses.
                case "AddrRepresentative":
                    if (lRepresentativeID2 > 0)
                    {
                        oRecipient = new EMailAddress();
                        oRecipient.lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdRepresentatives", "RepresentativeID=" + lRepresentativeID2, 0, wfEnumDataSources.wfDataSourceData);
                    }
                    break;

                case "OrderSupplier":
                    if (lAddressID > 0)
                    {
                        oRecipient = new EMailAddress();
                        oRecipient.lAddressID = lAddressID;
                        oRecipient.lContactID = lContactID;
                    }
                    break;

                // lDeliveryAddressID is set only for sales orders, so this keyword gives "" for
                // every other entity.
                case "OrderDelivery":
                    if (lDeliveryAddressID > 0)
                    {
                        oRecipient = new EMailAddress();
                        oRecipient.lAddressID = lDeliveryAddressID;
                    }
                    break;
            }

            // The email address and its alias are resolved only after the switch has chosen an
            // address.
            if (oRecipient != null)
            {
                oRecipient.SetEMail(oClientInfo);
                oRecipient.SetEMailAlias(oClientInfo);

                sEMail = oRecipient.sAddress;
            }

            return sEMail;
        }

        /// <summary>
        /// Nothing is done or cancelled before the event; all of the work happens in OnAfter.
        /// </summary>
        public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        /// <summary>
        /// Info notifications are ignored.
        /// </summary>
        public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
    }
}
