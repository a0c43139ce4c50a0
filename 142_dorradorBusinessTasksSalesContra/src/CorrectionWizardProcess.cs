/*
 * Runs a correction batch over contract results the current user has selected. bOpenServerProcess
 * stores the footer text and resets the counters. bGetItemList returns the selected rows' MainID
 * values, and bProcessItem is called once for each. bProcessItem copies the source sales order
 * twice, first as a cancellation order and then as a rebilling order dated to the contract
 * result's end date. It saves both orders, records each as a new contract result row and queues
 * their print forms. Successes and failures are counted in client values, which
 * bCloseServerProcess turns into a message client value.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.PrintServices;

namespace dorrador.BusinessTasks.Sales.Contracts
{
    internal class CorrectionWizardProcess : IServerProcess
    {
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // get text to add to contract footer
            string sText = ClientValues.gsGetClientValue(oClientInfo, "ContractsCorrectionWizardAddFooterText");
            // An empty client value is stored in the general property memo as "EMPTY".
            // bProcessItem reads the footer from the client value, not from this property, so the
            // substitute is never appended to orders.
            if(sText.bIsNullOrEmpty()) sText = "EMPTY";
            GeneralProperties.gbSetGeneralPropertyMemo(oClientInfo, "ContractsCorrectionWizardAddFooterText", sText);

            // clear client values
            ClientValues.gbClearClientValue(oClientInfo, "ContractsCorrectionWizardErr");
            // The counters are cleared because mAddErr and mAddOK add to whatever value is already
            // stored, so counts from an earlier run would otherwise carry over.
            ClientValues.gbClearClientValue(oClientInfo, "ContractsCorrectionWizardOK");
            ClientValues.gbClearClientValue(oClientInfo, "ContractsCorrectionWizardMsg");

            return true;
        }

        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            // Selects the temp rows of the current user with the wizard's TempType and ID5=-1.
            // bProcessItem finds each row again by the same user and TempType plus its MainID.
            string sFilter = "UserInitials=@UserInitials AND TempType=@TempType AND ID5=-1";
            QueryParams oQueryParams = new QueryParams();
            oQueryParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            oQueryParams.AddParam("TempType", "ContractCorrectionWizard");

            FastString oItemList = new FastString();
            // bFirst keeps a separator off the front of the list. For MainIDs 5 and 9 the result
            // is "5;9", and with no rows it is an empty string.
            bool bFirst = true;
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "MainID", "tsTempGeneral", sFilter, oQueryParams,
                "", "MainID");
            {
                while(!oFrs.EOF)
                {
                    if(bFirst)
                        bFirst = false;
                    else
                        oItemList.bAppend(";");
                    oItemList.bAppend(oFrs[0].sValue);
                    oFrs.MoveNext();
                }
            }
            sItemList = oItemList.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            // The item ID is a MainID from bGetItemList. It is used both to find the temp row and
            // as the ContractResultsID for the start and end date lookups.
            int lContractResultsP = sItemID.glCInt();
            int lOrderIDP = 0;
            int lContractIDP = 0;
            // sFilter and oQueryParams are reused later to write Text1 on this same temp row,
            // which is where each outcome of the item is reported.
            string sFilter = "UserInitials=@UserInitials AND TempType=@TempType AND MainID=@ContractResultsID";
            QueryParams oQueryParams = new QueryParams();
            oQueryParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            oQueryParams.AddParam("TempType", "ContractCorrectionWizard");
            oQueryParams.AddParam("ContractResultsID", lContractResultsP);
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "ID1,ID2", "tsTempGeneral", sFilter, oQueryParams,
                "", "MainID");
            {
                // ID1 holds the contract ID and ID2 the order ID. If no row is found, both stay
                // zero and the check below rejects the item.
                if(!oFrs.EOF)
                {
                    lContractIDP = oFrs[0].lValue;
                    lOrderIDP = oFrs[1].lValue;
                }
            }
            // Each failure writes a translated text into Text1, increments the error counter and
            // still returns true, so the batch moves on to the next item.
            if(lOrderIDP == 0 || lContractIDP == 0)
            {
                DataMethods2.gbUpdateMemoPQ(oClientInfo, "tsTempGeneral", "Text1", Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Daten"),
                    sFilter, oQueryParams);
                mAddErr(oClientInfo);
                return true;
            }
            // All three values come from the original order. The order number builds
            // ManualOpenItemNumber, and the header text is copied onto the rebilling order.
            int lCustomerIDP = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lOrderIDP.ToString(), 0);
            string sOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lOrderIDP.ToString(), "");
            string sHeaderText = DataMethods.gsGetDBValue(oClientInfo, "HeaderText", "tdSalesOrders", "OrderID=" + lOrderIDP.ToString(), "");

            string sFooterText = ClientValues.gsGetClientValue(oClientInfo, "ContractsCorrectionWizardAddFooterText");

            // Start and end dates of the selected contract result, defaulting to new DateTime(0)
            // when absent. Both are copied into the new result rows, and the end date also dates
            // the rebilling order.
            DateTime dtStart = DataMethods.gdtGetDBValuePQ(oClientInfo, "StartDate", "tdSalesOrderContractResults", "ContractResultsID=@ContractResultsID",
                oQueryParams, new DateTime(0));
            DateTime dtCancel = DataMethods.gdtGetDBValuePQ(oClientInfo, "EndDate", "tdSalesOrderContractResults", "ContractResultsID=@ContractResultsID",
                oQueryParams, new DateTime(0));

            // *** 1st order = cancel ***
            // create copy of order
            int lOrderType = GeneralProperties.glGetGeneralProperty(oClientInfo, "ContractCorrectionOrderType1", null, 0);
            // A general property that is unset or 0 falls back to order type 10.
            if(lOrderType == 0) lOrderType = 10; // ASA (Stornoauftrag)
            // Copies the original order, passed by its ID as a string, into a new unsaved order
            // for the same customer. A null result ends the item with an error.
            SalesOrder oCancelOrder = SalesOrderMethods2.goCreateSalesOrder2(oClientInfo, lOrderType, lOrderIDP.ToString(), lCustomerIDP, true, false);
            if(oCancelOrder == null)
            {
                DataMethods2.gbUpdateMemoPQ(oClientInfo, "tsTempGeneral", "Text1", Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen des Stornobelegs"),
                    sFilter, oQueryParams);
                mAddErr(oClientInfo);
                return true;
            }

            // Positions that reference an original position get that position's TaxKey read from
            // tdSalesOrderPos. Positions without a reference keep the TaxKey they were created
            // with.
            foreach(SalesOrderPos oPos in oCancelOrder.Positions)
            {
                // copy taxkeys
                int lRefPosID = oPos.oMember.get_lProp("ReferencePosID", 0);
                if(lRefPosID > 0)
                {
                    int lTaxKey = DataMethods.glGetDBValuePQ(oClientInfo, "TaxKey", "tdSalesOrderPos", "OrderPosID=@OrderPosID",
                        new QueryParams("OrderPosID", lRefPosID), 0);
                    oPos.oMember.set_Prop("TaxKey", lTaxKey);
                }
            }

            // The open item number is the source number plus "_S", for example "A100" becomes
            // "A100_S". The rebilling order later receives the same value.
            oCancelOrder.oMember.set_Prop("ManualOpenItemNumber", sOrderNumber + "_S"); // _S = kz_Storno_fest!

            // add footer
            if(sFooterText.bIsNotNullOrEmpty())
            {
                // An existing footer is kept, followed by two CR LF pairs and then the wizard
                // text. For example, "Thanks" plus "Corrected" gives "Thanks", a blank line, then
                // "Corrected".
                string sOldText = oCancelOrder.oMember.get_sProp("FooterText", "");
                if(sOldText.bIsNotNullOrEmpty()) sOldText += StringFunctions.vbCrLf() + StringFunctions.vbCrLf();
                sOldText += sFooterText;
                oCancelOrder.oMember.set_Prop("FooterText", sOldText);
            }

            // A returned ID of 0 means the save failed. The order's Message property is then
            // appended to the error text in Text1.
            int lSaveOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oCancelOrder, true);

            if(lSaveOrderID == 0)
            {
                DataMethods2.gbUpdateMemoPQ(oClientInfo, "tsTempGeneral", "Text1", Dictionary.gsTranslate(oClientInfo, "Fehler beim Verarbeiten des Stornobelegs")
                    + " " + oCancelOrder.oMember.get_sProp("Message", ""), sFilter, oQueryParams);
                mAddErr(oClientInfo);
                return true;
            }

            // create result
            int lContractResultsID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractResults");
            int lBatchID = -2020; // contract correction wizard
            // Records the saved cancellation order as a new contract result with the wizard's
            // batch ID, the same contract and the original start and end dates. Its ID is reserved
            // just before the insert.
            string sSql = "INSERT INTO tdSalesOrderContractResults (ContractBatchID, ContractID, OrderID, StartDate, EndDate, ContractResultsID, ErrorText) "
                + "VALUES (" + lBatchID.ToString() + ", " + lContractIDP.ToString() + ", " + lSaveOrderID.ToString()
                + ", " + DataTools.gsDateTime2Sql(dtStart) + ", " + DataTools.gsDateTime2Sql(dtCancel)
                + ", " + lContractResultsID.ToString() + ", NULL)";
            DataMethods2.glDBExecute(oClientInfo, sSql);

            // *** 2nd order = rebilling ***
            // create copy of order
            if(!DataTypeFunctions.gbDate(dtCancel))
                dtCancel = oClientInfo.oClientProperties.dtBookingDate;
            // dtCancel has just been replaced by the booking date if the contract result had no
            // valid end date. From here on, a failure leaves the cancellation order and its result
            // row saved, and only Text1 and the error counter record it.
            lOrderType = GeneralProperties.glGetGeneralProperty(oClientInfo, "ContractCorrectionOrderType2", null, 0);
            if(lOrderType == 0) lOrderType = 1; // AUF (Auftrag)
            SalesOrder oRebillingOrder = SalesOrderMethods2.goCreateSalesOrder2(oClientInfo, lOrderType, lOrderIDP.ToString(), lCustomerIDP, true, false);
            if(oRebillingOrder == null)
            {
                DataMethods2.gbUpdateMemoPQ(oClientInfo, "tsTempGeneral", "Text1", Dictionary.gsTranslate(oClientInfo, "Fehler beim Erstellen des neuen Rechnungsbelegs"),
                    sFilter, oQueryParams);
                mAddErr(oClientInfo);
                return true;
            }

            // copy postion data
            foreach(SalesOrderPos oPos in oRebillingOrder.Positions)
            {
                int lPosType = oPos.oMember.get_lProp("PosType", 0);
                // Only position types 1 and 2 get their delivery date moved to dtCancel. All other
                // positions keep the dates copied from the original.
                if(lPosType == 1 || lPosType == 2) // product or service
                {
                    SalesOrderPosMethods.gbSetDeliveryDate(oClientInfo, oRebillingOrder, oPos, dtCancel);
                }
            }

            // The rebilling order shares the cancellation order's open item number. It also gets
            // back the original order's header text and takes dtCancel as its delivery date.
            oRebillingOrder.oMember.set_Prop("ManualOpenItemNumber", sOrderNumber + "_S"); // _S = kz_Storno_fest!
            oRebillingOrder.oMember.set_Prop("HeaderText", sHeaderText);
            oRebillingOrder.oMember.set_Prop("DeliveryDate", dtCancel);

            // add footer
            if(sFooterText.bIsNotNullOrEmpty())
            {
                string sOldText = oRebillingOrder.oMember.get_sProp("FooterText", "");
                if(sOldText.bIsNotNullOrEmpty()) sOldText += StringFunctions.vbCrLf() + StringFunctions.vbCrLf();
                sOldText += sFooterText;
                oRebillingOrder.oMember.set_Prop("FooterText", sOldText);
            }

            // Saved and checked the same way as the cancellation order.
            int lSaveOrderID2 = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oRebillingOrder, true);

            if(lSaveOrderID2 == 0)
            {
                DataMethods2.gbUpdateMemoPQ(oClientInfo, "tsTempGeneral", "Text1", Dictionary.gsTranslate(oClientInfo, "Fehler beim Verarbeiten des Rechnungsbelegs")
                    + " " + oRebillingOrder.oMember.get_sProp("Message", ""), sFilter, oQueryParams);
                mAddErr(oClientInfo);
                return true;
            }

            // create result
            lContractResultsID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractResults");
            // The second result row links the rebilling order. Its end date may be the booking
            // date fallback, while the first row kept the raw end date from the contract result.
            sSql = "INSERT INTO tdSalesOrderContractResults (ContractBatchID, ContractID, OrderID, StartDate, EndDate, ContractResultsID, ErrorText) "
                + "VALUES (" + lBatchID.ToString() + ", " + lContractIDP.ToString() + ", " + lSaveOrderID2.ToString()
                + ", " + DataTools.gsDateTime2Sql(dtStart) + ", " + DataTools.gsDateTime2Sql(dtCancel)
                + ", " + lContractResultsID.ToString() + ", NULL)";
            DataMethods2.glDBExecute(oClientInfo, sSql);

            // *** print forms ***
            mGetBatchPrintID(oClientInfo, oParams);
            mAddBatchPrint(oClientInfo, oParams, lSaveOrderID);
            mAddBatchPrint(oClientInfo, oParams, lSaveOrderID2);

            // *** done ***
            mAddOK(oClientInfo);
            // Text1 is cleared only when both orders were saved, so a temp row whose Text1 still
            // holds text marks a failed item.
            DataMethods2.gbUpdateMemoPQ(oClientInfo, "tsTempGeneral", "Text1", "", sFilter, oQueryParams);

            return true;
        }

        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            // These counters were filled by mAddErr and mAddOK during the items. The bCancel flag
            // does not change the message.
            int lErr = ClientValues.glGetClientValue(oClientInfo, "ContractsCorrectionWizardErr");
            int lOK = ClientValues.glGetClientValue(oClientInfo, "ContractsCorrectionWizardOK");
            string sMsg = "";

            // success message
            if(lOK > 0)
            {
                // "$1" is replaced by the count, so 3 successes gives "3 …" in the translated
                // text.
                sMsg += StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "$1 Vertragsbelege erfolgreich bearbeitet"), "$1", lOK, true);
            }

            // error message
            if(lErr > 0)
            {
                // The error part always starts with two line breaks, even when there is no success
                // part before it.
                sMsg += StringFunctions.vbCrLf() + StringFunctions.vbCrLf()
                    + StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "$1 Fehler aufgetreten"), "$1", lErr, true);
            }

            // no results
            if(lErr == 0 && lOK == 0)
            {
                // When nothing succeeded and nothing failed, this text replaces the whole message.
                sMsg = Dictionary.gsTranslate(oClientInfo, "Es wurden keine Belege erstellt. Bitte prüfen Sie die Auswahl.");
            }

            // The message is left in a client value for the caller to show after the process
            // closes.
            ClientValues.gbSetClientValue(oClientInfo, "ContractsCorrectionWizardMsg", sMsg);
            return true;
        }

        /// <summary>
        /// Returns early when oParams already carries a positive PrintBatchID. Otherwise it looks
        /// for a batch in this division created today with the translated description plus today's
        /// short date. It creates a new batch only if none exists, so later runs on the same day
        /// reuse that batch.
        /// </summary>
        private void mGetBatchPrintID(ClientInfo oClientInfo, DynamicObject oParams)
        {
            if(oParams.get_lProp("PrintBatchID", 0) > 0) return;

            string sPrintBatchDesc = Dictionary.gsTranslate(oClientInfo, "Vertragskorrektur") + " " + System.DateTime.Today.ToShortDateString();
            string sFilter = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.gs2Sql()
                + " AND BatchDesc=" + sPrintBatchDesc.gs2Sql() + " AND DateCreated=" + System.DateTime.Today.gs2Sql();
            int lBatchID = DataMethods.glGetDBValue(oClientInfo, "BatchID", "tsPrintBatches", sFilter, 0);
            if(lBatchID == 0)
            {
                lBatchID = ToolFunctions.glGetNewPrintBatchID(oClientInfo, sPrintBatchDesc, (int)ToolFunctions.wfEnumPrintOrderTypes.Sales, oClientInfo.oClientProperties.lDivisionNr);
            }
            oParams.set_Prop("PrintBatchID", lBatchID);
        }

        private void mAddBatchPrint(ClientInfo oClientInfo, DynamicObject oParams, int lOrderID)
        {
            string sOrders = lOrderID.ToString();
            // Tries three calls with widening arguments: first with false and DirectOrServer, then
            // true with DirectOrServer, then true with DirectOrServerOrBatch. If none returns a
            // form name, the order is not queued.
            string sFormName = ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrders, "Sales", false, ToolFunctions.wfEnumPrintFormTypes.DirectOrServer);
            if(sFormName.bIsNullOrEmpty())
            {
                sFormName = ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrders, "Sales", true, ToolFunctions.wfEnumPrintFormTypes.DirectOrServer);
            }
            if(sFormName.bIsNullOrEmpty())
            {
                sFormName = ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrders, "Sales", true, ToolFunctions.wfEnumPrintFormTypes.DirectOrServerOrBatch);
            }
            if(sFormName.bIsNullOrEmpty()) return;

            string sTitle = "";
            FastRecordset oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderTypeDesc,OrderNumber,Matchcode", "tdSalesOrders",
                "OrderID=" + lOrderID.ToString());
            {
                // The title is built as "OrderTypeDesc OrderNumber (Matchcode)", for example
                // "Invoice 1234 (ABC)". It stays empty if the order is not found.
                if(!oFrs.EOF) sTitle = oFrs[0].sValue + " " + oFrs[1].sValue + " (" + oFrs[2].sValue + ")";
            }
            ToolFunctions.gbCreatBatchPrint(oClientInfo, lOrderID, oParams.get_lProp("PrintBatchID", 0), sTitle, "Sales", sFormName);
        }

        private void mAddErr(ClientInfo oClientInfo)
        {
            // Reads the stored count, adds one and writes it back. The value was cleared in
            // bOpenServerProcess, so counting starts again for each run.
            int lErr = ClientValues.glGetClientValue(oClientInfo, "ContractsCorrectionWizardErr");
            lErr++;
            ClientValues.gbSetClientValue(oClientInfo, "ContractsCorrectionWizardErr", lErr);
        }

        private void mAddOK(ClientInfo oClientInfo)
        {
            // Same read, increment and write pattern as mAddErr, for items where both orders were
            // saved.
            int lOK = ClientValues.glGetClientValue(oClientInfo, "ContractsCorrectionWizardOK");
            lOK++;
            ClientValues.gbSetClientValue(oClientInfo, "ContractsCorrectionWizardOK", lOK);
        }
    }
}
