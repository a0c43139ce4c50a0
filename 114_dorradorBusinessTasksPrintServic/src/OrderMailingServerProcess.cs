/*
 * Sends sales or purchase orders by email as a batched server process and keeps a log of each
 * batch and each order sent. bOpenServerProcess checks that every recipient has an email address,
 * resets the per-client counters and writes a log batch row. It stores the batch ID as a client
 * value, which bOpenBatch then copies into oParams for bProcessItem. bGetItemList returns either
 * the selected order IDs, one item per order, or the single item "-1", which bProcessItem reads as
 * one combined mail to a chosen address or contact. bProcessItem raises the mail count, which
 * bCloseServerProcess turns into a summary text stored under "OrderMailingInfo".
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.FrontendApp.Print;
using System.Threading;

namespace dorrador.BusinessTasks.PrintServices.OrderMailing
{
    public class OrderMailingServerProcess : IServerProcess
    {
        /// <summary>
        /// Needs no batch-level cleanup, so it returns true and does no work.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Builds the closing summary from the success counter that bOpenServerProcess sets to 0
        /// and bProcessItem raises once per sent mail; bCancel is not consulted.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {

            try
            {
                int lEmailCount = ClientValues.glGetClientValue(oClientInfo, "OrderMailing_EmailCountOK");
                string sInfo = Dictionary.gsTranslate(oClientInfo, "Mailversand beendet") + StringFunctions.vbCrLf();
                // A count of exactly 1 takes the singular phrase; 0 and counts above 1 take the
                // plural, so 0 gives "0 E-Mails wurde gesendet".
                if (lEmailCount != 1)
                    sInfo += string.Format("{0} " + Dictionary.gsTranslate(oClientInfo, "E-Mails wurde gesendet"), lEmailCount);
                else
                    sInfo += string.Format("{0} " + Dictionary.gsTranslate(oClientInfo, "E-Mail wurde gesendet"), lEmailCount);
                ClientValues.gbSetClientValue(oClientInfo, "OrderMailingInfo", sInfo);
                return true;
                
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd("Fehler aufgetreten: " + ex.Message);
                // Unlike the other handlers, this logs the full exception text with stack trace,
                // not just the message.
                oClientInfo.LogSysEvent("Fehler bei Belegversand: bCloseServerProcess: " + ex.ToString());
                return false;
            }
        }

        /// <summary>
        /// Chooses how the run is split into items: a positive txtMailToAddressID means all
        /// selected orders go in one mail, so a single item "-1" is returned; otherwise the
        /// selected IDs are returned as they stand, one item per order.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {

            try
            {
                XmlDocument oXmlDocument = new XmlDocument();
                if (oXmlDocument.loadXML(sParams))
                {
                    int lMailToAddressID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtMailToAddressID").text);
                    if (lMailToAddressID > 0)
                    {
                        // "-1" is the marker that bProcessItem checks to switch to the combined
                        // multi-order mail.
                        sItemList = "-1";
                    }
                    else
                    {
                        sItemList = oXmlDocument.selectSingleNode("//*/txtSelectedItems").text;
                    }
                    return true;
                }
                else
                {
                    // XML that fails to load returns false without adding an error message, unlike
                    // bOpenServerProcess.
                    return false;
                }
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd("Fehler aufgetreten: " + ex.Message);
                oClientInfo.LogSysEvent("Fehler bei Belegversand: bGetItemList: " + ex.Message);
                return false;
            }

        }

        /// <summary>
        /// Passes the batch ID stored by bOpenServerProcess on to each item through oParams, where
        /// bProcessItem reads it for its log rows; if bOpenServerProcess has not run first, the
        /// value read is whatever the client value holds.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            oParams.set_Prop("BatchID", ClientValues.glGetClientValue(oClientInfo, "OrderMailingLogBatchID"));
            return true;
        }

        /// <summary>
        /// Checks recipients before any mail is sent, so the run fails as a whole instead of
        /// partway through, and creates the log batch row. Returns false with a message on bad XML
        /// or a missing address.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {

            try
            {
                // Clears the earlier run's values and sets the success counter to 0, so
                // bCloseServerProcess counts only this run.
                ClientValues.gbClearClientValue(oClientInfo, "OrderMailing");
                ClientValues.gbSetClientValue(oClientInfo, "OrderMailingInfo", string.Empty);
                ClientValues.gbSetClientValue(oClientInfo, "OrderMailing_EmailCountOK", 0);
                XmlDocument oXmlDocument = new XmlDocument();
                if (oXmlDocument.loadXML(sParams))
                {
                    int lEntityID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/cboEntityID").text);
                    int lMailToAddressID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtMailToAddressID").text);
                    int lMailToContactID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtMailToContactID").text);
                    int lBatchID;

                    // With a chosen address, only the one recipient is checked: the contact's
                    // email if a contact is set, else the address's email.
                    if (lMailToAddressID > 0)
                    {
                        string sEMail = "";
                        if (lMailToContactID > 0)
                        {
                            sEMail = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID=" + lMailToContactID.ToString());
                            if (sEMail.Length == 0)
                            {
                                oClientInfo.oErrors.bAdd("Ansprechspartner hat keine EMail-Adresse eingetragen");
                                return false;
                            }
                        }
                        else
                        {
                            // This inner check always holds here, because the outer branch already
                            // required lMailToAddressID > 0.
                            if (lMailToAddressID > 0)
                            {
                                sEMail = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID=" + lMailToAddressID.ToString());
                                if (sEMail.Length == 0)
                                {
                                    oClientInfo.oErrors.bAdd("Adresse hat keine EMail-Adresse eingetragen");
                                    return false;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Without a chosen address, each selected order must resolve to a receiver
                        // email; the first order that has none stops the run. For example, "12;15"
                        // checks order 12 and then order 15.
                        string sSelectedItems = oXmlDocument.selectSingleNode("//*/txtSelectedItems").text;
                        string[] arrItems = sSelectedItems.Split(';');
                        string sReceiverEMail = "";
                        foreach (string sItem in arrItems)
                        {
                            sReceiverEMail = OrderMailingMethods.gsGetOrderReceiverEMail(oClientInfo, lEntityID, DataTypeFunctions.glCInt(sItem));
                            if (sReceiverEMail.Length == 0)
                            {
                                oClientInfo.oErrors.bAdd("Mindestens ein Beleg ohne Mailadresse bei Mailempfänger");
                                return false;
                            }
                        }
                    }

                    // The batch row is written only after all checks pass, so a rejected run
                    // leaves no empty batch in the log.
                    lBatchID = mlCreateOrderMailingLogBatch(oClientInfo, lEntityID);
                    ClientValues.gbSetClientValue(oClientInfo, "OrderMailingLogBatchID", lBatchID);
                    return true;
                }
                else
                {
                    oClientInfo.oErrors.bAdd("Fehler bei der Parameterübergabe.");
                    return false;
                }
            }
            catch (Exception ex)
            {
                oClientInfo.oErrors.bAdd("Fehler aufgetreten: " + ex.Message);
                oClientInfo.LogSysEvent("Fehler beim Belegversand: bOpenServerProcess: " + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Sends one mail for one item and always tries to log it. sItemID is either one order ID
        /// or "-1" for a combined mail of all selected orders. Any failure inside the try becomes
        /// sErrorText instead of escaping, and afterwards one tdOrderMailingLogPos row per order ID
        /// is written. The method then returns true even when the mail failed, and the error is
        /// kept in the log rows.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            int lOrderID = 0;
            int lMailID = 0;
            string sEMail = null;
            string sItemIDs = null;
            string sErrorText = string.Empty;
            string sLogPosInsert = null;
            QueryParams qParams;

            try
            {
                // A non-numeric item throws here, so it is logged as an error like any other
                // failure.
                if (DataTypeFunctions.IsNumeric(sItemID))
                {
                    XmlDocument oXmlDocument = new XmlDocument();
                    if (oXmlDocument.loadXML(sParams))
                    {
                        int lEntityID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/cboEntityID").text);
                        bool bEmailWithOrderDocuments = DataTypeFunctions.gbCBool(oXmlDocument.selectSingleNode("//*/chkEmailWithOrderDocuments").text);
                        int lMailToAddressID = 0;
                        int lMailToContactID = 0;
                        string sLanguage = "";
                        bool bMultiple = false;
                        string sOrderNumber = "";
                        FastString sFormsToPrint = new FastString();
                        int lContactResult = 0;
                        int lContactTopic = 0;
                        int lContactType = 0;
                        bool bCreateContact = false;
                        string sContactDesc = string.Empty;
                        string sFromAddress = "";
                        string sMailSubject = "";
                        string sMailText = "";
                        string sCCAddress="";
                        string sBCCAddress="";
                        string sEntityName = "";
                        string sMenuArea = "";
                        // Entity 3000 selects the sales names, and any other value is treated as
                        // purchase. sEntityName picks the mail template and tables, and sMenuArea
                        // drives the printed state and archiving.
                        if (lEntityID == 3000)
                        {
                            sEntityName = "SalesOrders";
                            sMenuArea = "Sales";
                        }
                        else
                        {
                            sEntityName = "PurchaseOrders";
                            sMenuArea = "Purchase";
                        }
                        DynamicObject oMailTemplateData;
                        // A template ID of 0 or less means no explicit template, and the fallback
                        // lookups below are used instead.
                        int lMailTemplateID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtMailTemplateID").text);

                        string sSRToPrintID = "";
                        // A fixed report takes precedence over a fixed form. Smart report IDs get
                        // the "SR" prefix that the archive loop later strips:
                        // txtSmartReportIDToPrint "7" gives "SR7", and txtFormIDToPrint "12" gives
                        // "12". If both are 0, the forms are looked up per order.
                        if (DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtSmartReportIDToPrint").text) > 0)
                            sSRToPrintID = "SR" + oXmlDocument.selectSingleNode("//*/txtSmartReportIDToPrint").text;
                        else
                            if (DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtFormIDToPrint").text) > 0)
                            sSRToPrintID = oXmlDocument.selectSingleNode("//*/txtFormIDToPrint").text;

                        if (sItemID == "-1")
                        {
                            bMultiple = true;
                            // The ';' list is rewritten with '$' so that later splits on '$' line
                            // up with the per-order entries in sFormsToPrint.
                            sItemIDs = oXmlDocument.selectSingleNode("//*/txtSelectedItems").text.Replace(";", "$");

                            string[] arrSelectedItems = sItemIDs.Split('$');
                            string sOrderFormDelimiter = "";
                            // Builds a '$'-joined list with one form entry per order, in the same
                            // order as sItemIDs. For "12;15" with a fixed report "SR7", the result
                            // is "SR7$SR7".
                            foreach (string s in arrSelectedItems)
                            {
                                sFormsToPrint.bAppend(sOrderFormDelimiter);
                                if (sSRToPrintID.bIsNotNullOrEmpty())
                                    sFormsToPrint.bAppend(sSRToPrintID);
                                else
                                    sFormsToPrint.bAppend(sGetFormsToPrint(oClientInfo, lEntityID, DataTypeFunctions.glCInt(s)));

                                sOrderFormDelimiter = "$";
                            }

                            lMailToAddressID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtMailToAddressID").text);
                            lMailToContactID = DataTypeFunctions.glCInt(oXmlDocument.selectSingleNode("//*/txtMailToContactID").text);


                            // The contact takes precedence over the address for both the language
                            // and the email. If neither ID is positive, sEMail keeps its null
                            // start value.
                            if (lMailToContactID > 0)
                            {
                                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdContacts", "ContactID=" + lMailToContactID.ToString());
                                sEMail = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID=" + lMailToContactID.ToString());
                            }
                            else
                            {
                                if (lMailToAddressID > 0)
                                {
                                    sLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdAddresses", "AddressID=" + lMailToAddressID.ToString());
                                    sEMail = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID=" + lMailToAddressID.ToString());
                                }
                            }

                            // Event handlers may replace MailTemplateID in oEvntParams; the value
                            // is read back after the event so their choice is used.
                            DynamicObject oEvntParams = new DynamicObject();
                            oEvntParams.set_Prop("MailTemplateID", lMailTemplateID);
                            oEvntParams.set_Prop("Entity", sEntityName);
                            oEvntParams.set_Prop("OrderIDs", sItemIDs);
                            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OrderMailingServerProcess", "ProcessItemSendMail1", "", oEvntParams);
                            lMailTemplateID = oEvntParams.get_lProp("MailTemplateID");

                            // With no explicit template, the combined mail picks its template by
                            // entity name and recipient language.
                            if (lMailTemplateID > 0)
                                oMailTemplateData = Base.MailTools.MailTools.goMailTemplateData(oClientInfo, lMailTemplateID, sLanguage);
                            else 
                                oMailTemplateData = Base.MailTools.MailTools.goMailTemplateData(oClientInfo, sEntityName, sLanguage, "");
                        }
                        else
                        {
                            //Einzelmail:
                            sItemIDs = sItemID;
                            // sItemIDs keeps the single ID, so the '$' splits below yield a
                            // one-element array and index 0 lines up with sFormsToPrint.
                            lOrderID = DataTypeFunctions.glCInt(sItemID);
                            if (sSRToPrintID.bIsNotNullOrEmpty())
                                sFormsToPrint.bAppend(sSRToPrintID);
                            else
                                sFormsToPrint.bAppend(sGetFormsToPrint(oClientInfo, lEntityID, lOrderID));

                            if (lEntityID == 3000)
                            {
                                sOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
                                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
                            }
                            else
                            {
                                sOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString());
                                sLanguage = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdPurchaseOrders", "OrderID=" + lOrderID.ToString());
                            }

                            // The receiver email is resolved per order here, the same way
                            // bOpenServerProcess checked it.
                            sEMail = OrderMailingMethods.gsGetOrderReceiverEMail(oClientInfo, lEntityID, lOrderID);

                            DynamicObject oEvntParams = new DynamicObject();
                            oEvntParams.set_Prop("MailTemplateID", lMailTemplateID);
                            oEvntParams.set_Prop("Entity", sEntityName);
                            oEvntParams.set_Prop("OrderID", lOrderID);
                            // This event is named separately from the multi-order one and carries
                            // OrderID instead of OrderIDs.
                            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "OrderMailingServerProcess", "ProcessItemSendMail2", "", oEvntParams);
                            lMailTemplateID = oEvntParams.get_lProp("MailTemplateID");

                            // With no explicit template, the single-order fallback looks the
                            // template up by entity and order ID instead of by language.
                            if (lMailTemplateID > 0)
                                oMailTemplateData = Base.MailTools.MailTools.goMailTemplateData(oClientInfo, lMailTemplateID, sLanguage);
                            else
                                oMailTemplateData = Base.MailTools.MailTools.goMailTemplateData(oClientInfo, sEntityName, lOrderID);
                        }

                        // sOrderNumber is only set for single orders, so in the combined case the
                        // message carries an empty order number.
                        if (oMailTemplateData==null)
                        {
                            throw new Exception(Dictionary.gsTranslate(oClientInfo, "Zu Beleg $1 konnte keine Mailvorlage bestimmt werden.").Replace("$1", sOrderNumber));
                        }
                        else
                        {
                            // All contact, sender, subject, text and copy settings come from the
                            // template record and are passed unchanged to the send call.
                            lContactResult = oMailTemplateData.get_lProp("ContactResult");
                            lContactTopic = oMailTemplateData.get_lProp("ContactTopic");
                            lContactType = oMailTemplateData.get_lProp("ContactType");
                            bCreateContact = oMailTemplateData.get_bProp("CreateContact");
                            sContactDesc = oMailTemplateData.get_sProp("ContactDesc");
                            sFromAddress = oMailTemplateData.get_sProp("FromAddress");
                            sMailSubject = oMailTemplateData.get_sProp("MailTemplateSubject");
                            sMailText = oMailTemplateData.get_sProp("TemplateText");
                            sCCAddress = oMailTemplateData.get_sProp("CC");
                            sBCCAddress = oMailTemplateData.get_sProp("BCC");
                        }


                        // An empty email skips sending and throws below, so the failure is logged
                        // for these orders.
                        if (sEMail.Length > 0)
                        {
                            
                            int lMassMailDelay = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties",
                                "UserID = 'ALL' AND PropertyName = 'MassMailDelay'", 0);
                            //3000ms=3s
                            if (lMassMailDelay > 0)
                                System.Threading.Thread.Sleep(lMassMailDelay);

                            // lContactResult is passed by ref, so the send call can change it. A
                            // positive return value is the new mail's ID, and 0 or less means the
                            // send failed.
                            lMailID = Base.MailTools.MailTools.glSendOrderAsMailWithPdf(oClientInfo, sItemIDs, sFormsToPrint.sString, sEntityName, sOrderNumber,
                                ref lContactResult, sContactDesc, lContactTopic,
                                lContactType, bCreateContact, sFromAddress, sEMail, sMailSubject, sMailText,
                                lMailToAddressID, lMailToContactID, sLanguage, bMultiple, sCCAddress, sBCCAddress, lMailTemplateID, bEmailWithOrderDocuments);

                            // Only a successful send counts toward the closing summary and marks
                            // orders as printed.
                            if (lMailID > 0)
                            {
                                mIncrementClientValue(oClientInfo, "OrderMailing_EmailCountOK");

                                // Every order in the mail is marked as printed from mail and, if
                                // enabled, archived. Index i pairs each order with its own entry
                                // in sFormsToPrint.
                                string[] arrOrderIDs = sItemIDs.Split('$');
                                for (int i = 0; i <= BasicFunctions.UBound(arrOrderIDs); i++)
                                {
                                    lOrderID = DataTypeFunctions.glCInt(arrOrderIDs[i]);
                                    dorrador.FrontendApp.Print.ToolFunctions.gSetPrintedStateFromMail(oClientInfo, sMenuArea, lOrderID);
                                    if (sMenuArea.bIsNotNullOrEmpty() && GeneralProperties.gbGetGeneralProperty(oClientInfo, "MakeOrderDocumentsFromMail"))
                                    {
                                        // Archive entries are split on ';'. The combined
                                        // "$"-joined string from the multiple-order case is
                                        // first split on '$' to take this order's entry. Entries prefixed "SR"
                                        // are smart report IDs, and the rest are document IDs.
                                        string[] arrArchivIDs = sFormsToPrint.sString.Split('$')[i].Split(';');
                                        for (int j = 0; j <= BasicFunctions.UBound(arrArchivIDs); j++)
                                        {
                                            string sArchivID = arrArchivIDs[j];
                                            int lDocumentID = 0;
                                            int lSmartReportID = 0;
                                            // For example, "SR7" gives smart report 7 and document
                                            // 0, while "12" gives document 12 and smart report 0.
                                            if (StringFunctions.Left(sArchivID, 2) == "SR")
                                            {
                                                lSmartReportID = DataTypeFunctions.glCInt(StringFunctions.Mid(sArchivID, 3));
                                            }
                                            else
                                            {
                                                lDocumentID = DataTypeFunctions.glCInt(sArchivID);
                                            }
                                            // Each form entry creates both an order archive
                                            // document and a print file for the current order.
                                            dorrador.FrontendApp.Print.ToolFunctions.gbCreateOrderArchiveDocument(oClientInfo, sMenuArea, lOrderID, null, lDocumentID, lSmartReportID);
                                            dorrador.FrontendApp.Print.ToolFunctions.gbCreatePrintFileDirFile(oClientInfo, sMenuArea, lOrderID, null, lDocumentID, lSmartReportID);
                                        }
                                    }
                                }

                                if (bCreateContact)
                                {
                                    // The contact reference uses sItemID, so in the combined case
                                    // this is -1 and not one of the order IDs.
                                    lOrderID = DataTypeFunctions.glCInt(sItemID);
                                    // The mail ID finds the contact record that the send call may
                                    // have created with ReferenceType 'EMail'.
                                    int lContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdSalesContacts", "ReferenceType='EMail' AND ReferenceID=" + lMailID.ToString());
                                    if (lContactID > 0)
                                    {
                                        string sqlSet = null;
                                        // Only entities 3000 and 4000 get a reference column; for
                                        // any other entity sqlSet stays null and no update runs.
                                        if (lEntityID == 3000)
                                            sqlSet = "ReferenceSalesOrderID=" + lOrderID;
                                        else if (lEntityID == 4000)
                                            sqlSet = "ReferencePurchaseOrderID=" + lOrderID;
                                        if (sqlSet.bIsNotNullOrEmpty())
                                            DataMethods2.glDBUpdate(oClientInfo, "tdSalesContacts", sqlSet, "ContactID=" + lContactID.ToString());
                                    }
                                }
                            }
                            else
                            {
                                // Single orders get an order-number prefix, and combined mails use
                                // only the collected error text from oClientInfo.oErrors.
                                if (sItemID != "-1")
                                {
                                    sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler bei Beleg $1").Replace("$1", sOrderNumber) + ". ";
                                }
                                throw new Exception(sErrorText + oClientInfo.oErrors.sErrText());
                            }
                        }
                        else
                        {
                            throw new Exception(Dictionary.gsTranslate(oClientInfo, "Zu Beleg $1 konnte keine Mailadresse bestimmt werden.").Replace("$1", sOrderNumber));
                        }

                    }

                }
                else
                {
                    throw new Exception("sItemID ist keine Zahl" + sItemID);
                }
            }
            catch (Exception ex)
            {
                // Every error above ends here, so the log insert below still runs and records the
                // error text.
                sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler aufgetreten") + ": " + ex.Message;
            }

            // The same parameter object is used for every order row; only PosID and OrderID are
            // set per order.
            sLogPosInsert = "INSERT INTO tdOrderMailingLogPos(PosID, BatchID, OrderID, MailID, EMail, ErrorText) VALUES (@PosID, @BatchID, @OrderID, @MailID, @EMail, @Error)";
            qParams = new QueryParams();
            qParams.AddParamInt("BatchID", oParams.get_lProp("BatchID"));
            qParams.AddParamInt("MailID", lMailID);
            qParams.AddParamString("Error", sErrorText);
            // The email is cut to its first 80 characters before logging.
            qParams.AddParamString("EMail", StringFunctions.Left(sEMail, 80));
            // Falls back to the raw sItemID when the error came before sItemIDs was set; for "-1"
            // this gives -1, which writes no row.
            string[] aOrderIDs = (sItemIDs ?? sItemID ?? string.Empty).Split('$');
            foreach (string s in aOrderIDs)
            {
                lOrderID = DataTypeFunctions.glCInt(s);
                // Only IDs that convert to a positive number get a row, so a failed combined mail
                // that set sItemIDs still logs each of its orders.
                if (lOrderID > 0)
                {
                    // Each row gets its own new PosID, but all rows of one mail share the same
                    // MailID, email and error text.
                    int lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdOrderMailingLogPos");
                    qParams.AddParamInt("PosID", lPosID);
                    qParams.AddParamInt("OrderID",lOrderID);
                    DataMethods2.glDBExecutePQ(oClientInfo, sLogPosInsert, qParams);
                }
            } 
            return true;
        }

        /// <summary>
        /// Reserves the next batch ID and inserts the batch header with the current user and local
        /// time. The ID is returned so the caller can store it for bOpenBatch.
        /// </summary>
        private int mlCreateOrderMailingLogBatch(ClientInfo oClientInfo, int lEntityID)
        {
            int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdOrderMailingLog");
            QueryParams qParams = new QueryParams();
            qParams.AddParamInt("BatchID", lBatchID);
            qParams.AddParamInt("EntityID", lEntityID);
            qParams.AddParamString("UserName", oClientInfo.oClientProperties.sCurrentUser);
            qParams.AddParamDateTime("CreationDate", DateTime.Now);
            string sSqlInsert = "INSERT INTO tdOrderMailingLog(BatchID, CreationUser, CreationDate, EntityID) " +
                                " VALUES (@BatchID, @UserName, @CreationDate, @EntityID)";
            DataMethods2.glDBExecutePQ(oClientInfo, sSqlInsert, qParams);
            return lBatchID;

        }

        /// <summary>
        /// Returns the form list for one order by trying print form types in order and stopping at
        /// the first non-empty result. E-mail definition forms are tried only when the general
        /// property OrderMailingUseEMailDefForms is set, and the default is false. After that come
        /// the PDF-for-mail forms and then the direct or server print forms. If all are empty, the
        /// result is an empty string.
        /// </summary>
        private string sGetFormsToPrint(ClientInfo oClientInfo, int lEntityID, int lOrderID)
        {
            string sFormsToPrint = "";
            string sEntityName = "";
            // Any entity other than 3000 is treated as purchase, the same as in bProcessItem.
            if (lEntityID == 3000)
                sEntityName = "Sales";
            else
                sEntityName = "Purchase";
            
            if(GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderMailingUseEMailDefForms", false))
                sFormsToPrint = ToolFunctions.gsGetFormsToPrint(oClientInfo, lOrderID.ToString(), sEntityName, false, ToolFunctions.wfEnumPrintFormTypes.EMailDef, true);
            if (sFormsToPrint.bIsNullOrEmpty())
                sFormsToPrint = ToolFunctions.gsGetFormsToPrint(oClientInfo, lOrderID.ToString(), sEntityName, false, ToolFunctions.wfEnumPrintFormTypes.EMailAsPDF, true);
            if (sFormsToPrint.bIsNullOrEmpty())
                sFormsToPrint = ToolFunctions.gsGetFormsToPrint(oClientInfo, lOrderID.ToString(), sEntityName, false, ToolFunctions.wfEnumPrintFormTypes.DirectOrServer, true);
            
            return sFormsToPrint;
        }


        /// <summary>
        /// Reads the client value, adds one and writes it back. The read and the write are two
        /// separate calls.
        /// </summary>
        private void mIncrementClientValue(ClientInfo oClientInfo, string sValueName)
        {
            ClientValues.gbSetClientValue(oClientInfo, sValueName, ClientValues.glGetClientValue(oClientInfo, sValueName) + 1);
        }
    }
}
