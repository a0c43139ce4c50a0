/*
 * Manages debit advice proposal batches (tdDebitAdviceBatches) and their positions
 * (tdDebitAdviceBatchPos). It creates and deletes batches and adds open items as positions, each
 * with a resolved customer bank and placeholder-expanded texts. It saves dialog edits from XML,
 * checks batches and positions for errors, and books them. A batch starts as Created;
 * gbExecuteDebitAdviceCred moves it to PaymentExecuted, and gbBookDebitAdviceCred books the
 * pending positions and sets PaymentBooked only when none fail. Positions carry a ProcessFlag, and
 * both the check and the booking paths look only at rows whose flag is nonzero. Writes go through
 * bInsertDynamicObject and bUpdateDynamicObject; most methods catch exceptions, log them and
 * return false or 0.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Accounting.PaymentSEPA;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class DebitAdviceProposalTools
    {
        /// <summary>
        /// Creates a batch header in state Created, with the due date set to now and empty
        /// ProposalParams, and returns the reserved BatchID. The ID is returned even when the
        /// insert fails, so the client value "CreatedDebitAdviceProposalBatchID" (the ID on
        /// success, 0 on failure) is the way to tell whether the row exists. Returns 0 only when an
        /// exception is thrown.
        /// </summary>
        public static int glCreateBatch(ClientInfo oClientInfo, string sBatchDesc)
        {
            try
            {
                // The ID is reserved before the row is built, so a failed insert still consumes
                // it.
                int lNewBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdDebitAdviceBatches");

                string sNewBatchnumber = "";
                PublicEnums.wfEnumBatchStates enBatchState = PublicEnums.wfEnumBatchStates.Created;
                sNewBatchnumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "DebitAdviceBatches");
                
                DynamicObject oBatchObj = new DynamicObject();
                oBatchObj.set_Prop("BatchID", lNewBatchID);
                oBatchObj.set_Prop("BatchDesc", sBatchDesc);
                oBatchObj.set_Prop("BatchNumber", sNewBatchnumber);
                oBatchObj.set_Prop("DivisionNumber", oClientInfo.oClientProperties.lDivisionNr);
                oBatchObj.set_Prop("CreationDate", DateTime.Now);
                oBatchObj.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
                // BatchState is stored as the enum's integer value; gbDeleteBatch and the booking
                // methods compare against the same integer form.
                oBatchObj.set_Prop("BatchState", DataTypeFunctions.glCInt(enBatchState));   
                oBatchObj.set_Prop("DueDate", DateTime.Now);
                oBatchObj.set_Prop("ProposalParams", "");
                // The client value is written in both branches, so a caller never reads a stale ID
                // left by an earlier call.
                if (bInsertDynamicObject(oClientInfo, oBatchObj,"tdDebitAdviceBatches"))
                    ClientValues.gbSetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", lNewBatchID);
                else
                    ClientValues.gbSetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", 0);
                return lNewBatchID;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("DebitAdviceProposalTools.gbCreateBatch:" + oException.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return 0;
            }
        }

        /// <summary>
        /// Deletes a batch together with all its positions. Only batches in state Created or
        /// WithErrors may be deleted. Any other state adds a translated error to
        /// oClientInfo.oErrors and returns false without touching data. A batch that does not exist
        /// also fails the state check and is reported the same way.
        /// </summary>
        public static bool gbDeleteBatch(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                // For example, a batch in PaymentExecuted or PaymentBooked matches neither state
                // in the clause, so the exists check is false and nothing is deleted.
                if (!DataMethods.gbDBExists(oClientInfo, "BatchState", "tdDebitAdviceBatches", "(BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.Created).ToString() + " OR BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.WithErrors).ToString() + ") AND BatchID=" + lBatchID.ToString()))
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Vorschlag kann nicht gelöscht werden: ungültiger Status zum Löschen"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                {
                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                // Positions are removed before the header, inside one transaction, so that a
                // committed delete never leaves positions pointing at a missing batch; an
                // exception leads to the rollback in the catch block.
                DataMethods2.glDBDelete(oClientInfo, "tdDebitAdviceBatchPos", "BatchID=" + lBatchID.ToString());
                DataMethods2.glDBDelete(oClientInfo, "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString());
                oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                return true;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("DebitAdviceProposalTools.bAddOP:" + oException.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }
        }

        /// <summary>
        /// Boolean form of glAddOP. It returns true only when a new position row was written
        /// (nonzero PosID). It returns false when the open item is already in the batch, when the
        /// insert fails or when an exception occurs.
        /// </summary>
        public static bool gbAddOP(ClientInfo oClientInfo, int lBatchID, int lOpenItemID, int lLinkPosID, int lCustomerID, string sDebitAdviceDesc, string sBookingText, string sErrorText, decimal cDebitAdviceAmount, decimal cCashDiscountAmount, decimal cDebitAdviceAmountInternal, decimal cCashDiscountAmountInternal,
            string sCurrUnit, int lSetCompleted, int lCompletedAccountID)
        {
            return glAddOP(oClientInfo, lBatchID,lOpenItemID,lLinkPosID, lCustomerID, sDebitAdviceDesc, sBookingText, sErrorText, cDebitAdviceAmount, cCashDiscountAmount, cDebitAdviceAmountInternal, cCashDiscountAmountInternal,sCurrUnit,lSetCompleted, lCompletedAccountID) != 0;
        }
        /// <summary>
        /// Looks up the customer's bank flagged as default bank or as allowed for debit advice. The
        /// ORDER BY on BankCollection, appended to the where clause, decides which row is used when
        /// several qualify. Returns 0 when the customer has no such bank.
        /// </summary>
        static int mlGetCustomerBank(ClientInfo oClientInfo, int lCustomerID)
        { 
            return DataMethods.glGetDBValue(oClientInfo, "BankDataID", "tdBankData", "(DefaultBank=-1 OR DebitAdviceAllowed=-1) AND CustomerID=" + lCustomerID.ToString()+ " ORDER BY BankCollection", 0);
        }
        /// <summary>
        /// Adds one open item to a batch and returns the new PosID, or 0 when nothing was written.
        /// The bank is resolved in this order: the open item's own OPBankDataID, then the
        /// customer's default debit bank via mlGetCustomerBank. If both fail, an error text is
        /// appended, but the position is still inserted with ProcessFlag Process. An open item
        /// already present in the batch is skipped and 0 is returned, so the same item cannot be
        /// added twice to one batch.
        /// </summary>
        public static int glAddOP(ClientInfo oClientInfo, int lBatchID, int lOpenItemID, int lLinkPosID, int lCustomerID, string sDebitAdviceDesc, string sBookingText, string sErrorText, decimal cDebitAdviceAmount, decimal cCashDiscountAmount, decimal cDebitAdviceAmountInternal, decimal cCashDiscountAmountInternal,
            string sCurrUnit, int lSetCompleted, int lCompletedAccountID)
        { 
            try
            {
                int lNewPosID = 0;
                // Start with the bank stored on the open item itself; 0 means none is set.
                int lCustomerBankID = DataMethods.glGetDBValue(oClientInfo, "OPBankDataID", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID.ToString(), 0);
                if (lCustomerBankID != 0)
                {
                    // The open item's bank is kept only if it belongs to this customer and is
                    // flagged as default or debit-allowed. For example, OPBankDataID 17 belonging
                    // to another customer fails the check, is reset to 0 and the fallback lookup
                    // runs.
                    if (!DataMethods.gbDBExists(oClientInfo,"BankDataID","tdBankData","CustomerID=" + lCustomerID.ToString()+" AND BankDataID=" +lCustomerBankID.ToString() + " AND (DefaultBank=-1 OR DebitAdviceAllowed=-1)"))
                        lCustomerBankID = 0;
                };
                //Wenn Kunde hinterlegt ist aber Bank wird nicht für Lastschriften verwendet, dann Bankverbindung über die Standard-Lastschriftbank suchen
                if (lCustomerBankID == 0)
                {
                    // Falls back to the customer's default debit bank, which may also be 0.
                    lCustomerBankID = mlGetCustomerBank(oClientInfo, lCustomerID);
                }
                // Errors are joined with ";". An incoming "X" becomes "X;" followed by the
                // translated no-customer-bank text, while an empty input gets just the message
                // with no leading separator.
                if (lCustomerBankID == 0)
                {
                    if (sErrorText.Length > 0)
                        sErrorText += ";";
                    sErrorText += Dictionary.gsTranslate(oClientInfo, "Keine Kundenbank definiert");
                }
                PublicEnums.wfEnumBatchPosProcessFlags enProcessFlag = PublicEnums.wfEnumBatchPosProcessFlags.Process;

                // Duplicate guard per batch: the same OpenItemID in another batch is not checked
                // here.
                if (!DataMethods.gbDBExists(oClientInfo, "PosID", "tdDebitAdviceBatchPos", "BatchID=" + lBatchID.ToString()+" AND OpenItemID="+lOpenItemID.ToString()))
                {
                    lNewPosID = RecordID.glGetNextRecordID(oClientInfo, "tdDebitAdviceBatchPos");
                    // Both texts are expanded with the resolved bank ID, so $5 and $6 read the
                    // mandate and comment of the bank that is actually stored on the position.
                    sDebitAdviceDesc = msReplaceText(oClientInfo, sDebitAdviceDesc, lOpenItemID, cCashDiscountAmount, lCustomerBankID);
                    sBookingText = msReplaceText(oClientInfo, sBookingText, lOpenItemID, cCashDiscountAmount, lCustomerBankID);

                    DynamicObject oBatchObj = new DynamicObject();
                    oBatchObj.set_Prop("PosID", lNewPosID);
                    oBatchObj.set_Prop("BatchID", lBatchID);
                    oBatchObj.set_Prop("OpenItemID", lOpenItemID);
                    oBatchObj.set_Prop("ProcessFlag", DataTypeFunctions.glCInt(enProcessFlag));
                    oBatchObj.set_Prop("ProcessFlag", enProcessFlag);
                    oBatchObj.set_Prop("ErrorText", sErrorText);
                    oBatchObj.set_Prop("DebitAdviceAmount", cDebitAdviceAmount);
                    oBatchObj.set_Prop("CashDiscountAmount", cCashDiscountAmount);
                    oBatchObj.set_Prop("DebitAdviceAmountInternal", cDebitAdviceAmountInternal);
                    oBatchObj.set_Prop("CashDiscountAmountInternal", cCashDiscountAmountInternal);
                    oBatchObj.set_Prop("CurrUnit", sCurrUnit);
                    oBatchObj.set_Prop("SetCompleted", lSetCompleted);
                    oBatchObj.set_Prop("CompletedAccountID", lCompletedAccountID);
                    oBatchObj.set_Prop("DebitAdviceDesc", sDebitAdviceDesc);
                    oBatchObj.set_Prop("CustomerBankID", lCustomerBankID);
                    oBatchObj.set_Prop("BookingText", sBookingText);
                    oBatchObj.set_Prop("LinkPosID", lLinkPosID);

                    // Event handlers receive the position under the key "DebitAdvicePos" of a
                    // wrapper object, before the row is inserted.
                    DynamicObject oPropObject = new DynamicObject();
                    oPropObject.set_Prop("DebitAdvicePos", oBatchObj);

                    // The before-event is raised only for a new position, after all field values
                    // are set and before the insert.
                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "DebitAdviceProposals", "AddOP", "", oPropObject);
                    // The reserved PosID is returned only when the row was written; otherwise 0.
                    if (!bInsertDynamicObject(oClientInfo, oBatchObj, "tdDebitAdviceBatchPos"))
                        lNewPosID = 0;
                }

                return lNewPosID;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("DebitAdviceProposalTools.bAddOP:" + oException.Message);
                return 0;
            }
        }

        /// <summary>
        /// Inserts the object's properties as one row into the named table. The result is true only
        /// when the INSERT reports exactly one affected row; an exception is logged and yields
        /// false.
        /// </summary>
        public static bool bInsertDynamicObject(ClientInfo oClientInfo, DynamicObject oDynObj, string sTablename)
        {
            try
            {
                string sNames = string.Empty;
                string sValues = string.Empty;

                // The clause 1=2 matches no row, so the recordset carries only the table's column
                // layout. That layout is passed with the object to build the name and value lists.
                Recordset oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTablename, "1=2", "", "");
                DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynObj, oRecordset, "", ref sNames, ref sValues);
                oRecordset.Close();

                string sSQL = "INSERT INTO " + sTablename + "(" + sNames + ") VALUES(" + sValues + ")";
                return DataMethods2.glDBExecute(oClientInfo, sSQL) == 1;
            }
            catch (System.Exception oException)
            {
                oClientInfo.LogSysEvent(oException.Message);
                return false;
            }
        }

        /// <summary>
        /// Updates the rows matched by sUpdateClause with the object's properties, using the same
        /// column-layout recordset as the insert. When the built expression is empty, no UPDATE is
        /// issued. The method returns true whenever no exception occurs, regardless of how many
        /// rows changed.
        /// </summary>
        static bool bUpdateDynamicObject(ClientInfo oClientInfo, DynamicObject oDynObj, string sUpdateClause, string sTablename)
        {
            try
            {
                Recordset oRecordset;
                string sUpdateExpression = "";

                oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTablename, "1=2", "", "");
                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynObj, oRecordset, "", ref sUpdateExpression);
                oRecordset.Close();

                if (sUpdateExpression.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, sTablename, sUpdateExpression, sUpdateClause);
                return true;
            }
            catch (System.Exception oException)
            {
                oClientInfo.LogSysEvent(oException.Message);
                return false;
            }
        }
        /// <summary>
        /// Deletes a single position by PosID. It returns true whenever no exception is thrown,
        /// even when no row matched.
        /// </summary>
        public static bool gbRemoveOP(ClientInfo oClientInfo, int lBatchPosID)
        {
            try
            {
                DataMethods2.glDBDelete(oClientInfo, "tdDebitAdviceBatchPos", "PosID=" + lBatchPosID.ToString());
                return true;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("DebitAdviceProposalTools.bRemoveOP:" + oException.Message);
                return false;
            }
        }
        /// <summary>
        /// Builds the XML shown for a batch: header fields plus formatted limit, total, difference
        /// and unconsidered amounts. For lBatchID 0 or below, or after an exception, the empty
        /// "&lt;XmlValues&gt;&lt;/XmlValues&gt;" document is returned.
        /// </summary>
        public static string gsGetBatchData(ClientInfo oClientInfo, int lBatchID)
        {
      
            string sXML = "<XmlValues></XmlValues>";
            try
            {
                if (lBatchID > 0)
                {
                    // The proposal parameters supply the limit (cMaxAmount), the currency unit and
                    // the due date used below.
                    DebitAdviceProposalParams oProposalParams = new DebitAdviceProposalParams(oClientInfo, lBatchID);

                    DynamicObject oData = new DynamicObject();
                    Recordset rsTemp = DataMethods.grsGetDBRecordset(oClientInfo, "BatchID,BatchDesc,BatchNumber,BankAccountID,BookingDate,BatchState", "TdDebitAdviceBatches", "BatchID=" + lBatchID.ToString(), "", "");
                    DynamicObjectTools.gbInit(oData, rsTemp);

                    decimal cMaxAmount = oProposalParams.cMaxAmount;
                    // The total counts only positions whose ProcessFlag equals 1; the sum defaults
                    // to 0 when the batch has no such rows.
                    decimal cTotalAmount = DataMethods.gcGetDBValue(oClientInfo, "sum(DebitAdviceAmount) as TotalAmount", "tdDebitAdviceBatchPos", "BatchID=" + lBatchID.ToString()+" AND ProcessFlag=1", 0m);
                    // For example, a limit of 10000 and a total of 7250.50 give a difference of
                    // 2749.50. When the total exceeds the limit, the difference is negative.
                    decimal cDifAmount = cMaxAmount - cTotalAmount;

                    decimal cUnconsideredAmount = mcUnconsideredAmount(oClientInfo, oProposalParams);
                    // Invalid parameters or a negative limit show "---" for both limit and
                    // difference instead of a number; total and unconsidered amounts are always
                    // formatted.
                    if (!oProposalParams.bValid || cMaxAmount < 0)
                    {
                        oData.set_Prop("MaxAmount","---");
                        oData.set_Prop("DifAmount", "---");
                    }
                    else
                    {
                        // Each amount is formatted in the proposal's currency and then suffixed
                        // with the currency code, for example "2,749.50 EUR" depending on the
                        // currency format.
                        oData.set_Prop("MaxAmount", Currencies.gsCurrFormat(oClientInfo, cMaxAmount, oProposalParams.sCurrUnit,-1) + " "+oProposalParams.sCurrUnit );
                        oData.set_Prop("DifAmount", Currencies.gsCurrFormat(oClientInfo, cDifAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                    }
                    oData.set_Prop("TotalAmount", Currencies.gsCurrFormat(oClientInfo, cTotalAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                    oData.set_Prop("UnconsideredAmount", Currencies.gsCurrFormat(oClientInfo, cUnconsideredAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                    sXML = DynamicObjectTools.gsXml(oData);
                  
                }

            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + oException.Message);
            }
            return sXML;
        }
        /// <summary>
        /// Sums SumInvoiced of open items in tdOpenItemsCredMain that match all of the following:
        /// the proposal currency, not completed, the current division, due before the proposal due
        /// date, and not referenced by any row of tdDebitAdviceBatchPos. The subquery covers
        /// positions of every batch, not just this one. Returns 0 when nothing matches.
        /// </summary>
        private static decimal mcUnconsideredAmount(ClientInfo oClientInfo, DebitAdviceProposalParams oProposalParams)
        {
            DateTime dtDate;
            string sClause = "";

            // gsClauseAnd appends each condition to the clause with AND, starting from the empty
            // string.
            sClause = DataTools.gsClauseAnd(sClause, " CurrUnit=" + DataTools.gsStr2Sql(oProposalParams.sCurrUnit));
            sClause = DataTools.gsClauseAnd(sClause, " Completed=0");
            sClause = DataTools.gsClauseAnd(sClause, " DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            sClause = DataTools.gsClauseAnd(sClause, " OpenItemID not in (select openitemid from tdDebitAdviceBatchPos)");
            dtDate = oProposalParams.dtDueDate;
            sClause = DataTools.gsClauseAnd(sClause, " DueDate < " + DataTools.gsDate2Sql(dtDate));
            return DataMethods.gcGetDBValue(oClientInfo, "sum(SumInvoiced)", "tdOpenItemsCredMain", sClause, 0m);
        }
        /// <summary>
        /// Returns the batch limit from the proposal parameters. Unlike gsGetBatchData, it does not
        /// look at bValid or the sign, so callers get the raw value.
        /// </summary>
        public static decimal gcGetBatchLimit(ClientInfo oClientInfo, int lBatchID)
        {
            DebitAdviceProposalParams oProposalParams = new DebitAdviceProposalParams(oClientInfo, lBatchID);
            return oProposalParams.cMaxAmount;
        }

        /// <summary>
        /// Saves the batch dialog. The object is first filled from the DlgParams node, then
        /// BookingDate and BankAccountID are taken from the dialog fields and override any values
        /// of the same name. An existing batch is updated; otherwise a new BatchID is reserved and
        /// a row inserted. The result is true whenever no exception occurs inside the try block;
        /// the XML reading before it is outside the catch.
        /// </summary>
        public static bool gbSaveBatchData(ClientInfo oClientInfo, int lBatchID, XmlDocument oXML)
        {
            DynamicObject oBatchObj = new DynamicObject();
            oBatchObj.gbNew(oXML.selectSingleNode("//DlgParams").xml);
            string sXml = oXML.xml;

            oBatchObj.set_Prop("BookingDate", XmlFunctions.gsGetXMLText(sXml, "//txtBookingDate", ""));
            oBatchObj.set_Prop("BankAccountID", XmlFunctions.gsGetXMLText(sXml, "//txtBankAccountID", ""));

            try
            {
                // The existence check lets a positive but unknown ID fall through to the insert
                // branch, which then ignores that ID and reserves a new one.
                if (lBatchID > 0 && DataMethods.gbDBExists(oClientInfo, "BatchID", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString()))
                    bUpdateDynamicObject(oClientInfo, oBatchObj, "BatchID=" + lBatchID.ToString(), "tdDebitAdviceBatches");
                else
                {
                    oBatchObj.set_Prop("BatchID", RecordID.glGetNextRecordID(oClientInfo, "tdDebitAdviceBatches"));
                    bInsertDynamicObject(oClientInfo, oBatchObj,"tdDebitAdviceBatches");
                }
                return true;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + oException.Message);
                return false;
            }
        }
        /// <summary>
        /// Saves the position dialog in the same update-or-insert way as gbSaveBatchData. Text
        /// fields are copied as given, and both amounts are set only when the field text is
        /// numeric, so a blank or non-numeric amount leaves whatever DlgParams supplied. The error
        /// text is recomputed from the chosen customer bank on every save.
        /// </summary>
        public static bool gbSaveBatchPosData(ClientInfo oClientInfo, int lBatchID, int lBatchPosID, XmlDocument oXML)
        {
            DynamicObject oBatchPos = new DynamicObject();
            oBatchPos.gbNew(oXML.selectSingleNode("//DlgParams").xml);
            string sXml = oXML.xml;

            oBatchPos.set_Prop("DebitAdviceDesc", XmlFunctions.gsGetXMLText(sXml, "//txtDebitAdviceDesc", ""));
            oBatchPos.set_Prop("BookingText", XmlFunctions.gsGetXMLText(sXml, "//txtBookingText", ""));
            oBatchPos.set_Prop("CustomerBankID", XmlFunctions.gsGetXMLText(sXml, "//txtCustomerBankID", ""));
            oBatchPos.set_Prop("SetCompleted", XmlFunctions.gsGetXMLText(sXml, "//chkSetCompleted", ""));            
            oBatchPos.set_Prop("CompletedAccountID", XmlFunctions.gsGetXMLText(sXml, "//txtCompletedAccountID", ""));
            string sAmount = XmlFunctions.gsGetXMLText(sXml, "//txtDebitAdviceAmount", "");
            if (DataTypeFunctions.IsNumeric(sAmount))
                oBatchPos.set_Prop("DebitAdviceAmount", DataTypeFunctions.gcCCur(sAmount));
            sAmount = XmlFunctions.gsGetXMLText(sXml, "//txtCashDiscountAmount", "");
            if (DataTypeFunctions.IsNumeric(sAmount))
                oBatchPos.set_Prop("CashDiscountAmount", DataTypeFunctions.gcCCur(sAmount));

            // CustomerBankID was set as text above and is read back as an integer with default 0.
            // A 0 produces the no-customer-bank message from the position check.
            string sErrorText = gsCheckDebitAdvicePrososalPos(oClientInfo, lBatchPosID, oBatchPos.get_lProp("CustomerBankID",0));
            oBatchPos.set_Prop("ErrorText", sErrorText);

            try
            {
                if (lBatchPosID > 0 && DataMethods.gbDBExists(oClientInfo, "PosID", "tdDebitAdviceBatchPos", "PosID=" + lBatchPosID.ToString()))
                    bUpdateDynamicObject(oClientInfo, oBatchPos, "PosID=" + lBatchPosID.ToString(), "tdDebitAdviceBatchPos");
                else
                {
                    // New positions get a freshly reserved PosID and are attached to lBatchID;
                    // updates keep their existing BatchID.
                    oBatchPos.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdDebitAdviceBatchPos"));
                    oBatchPos.set_Prop("BatchID", lBatchID);
                    bInsertDynamicObject(oClientInfo, oBatchPos,"tdDebitAdviceBatchPos");
                }
                return true;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + oException.Message);
                return false;
            }
        }
        /// <summary>
        /// Books every pending position of a batch as a debt payment. Only Created, PaymentExecuted
        /// and WithErrors are accepted; PaymentBooked and any other state return false. Positions
        /// already marked ProcessedWithoutErrors or with ProcessFlag 0 are skipped, so a rerun
        /// after errors books only the remaining ones. The batch becomes PaymentBooked only when no
        /// position failed in this run. An exception marks the batch WithErrors with the exception
        /// message.
        /// </summary>
        public static bool gbBookDebitAdviceCred(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                int lOpenItemID, lAddressID, lCompletedAccountID;
                int lDivisionNr = 0;
                DateTime dtDueDate = DateTime.MinValue;
                string sCurrUnit="";
                decimal cBookingAmount, cDiscount;
                bool bSetCompleted;
                
                string sBatchNo = "";
                PublicEnums.wfEnumBatchStates enBatchState = PublicEnums.ParseBatchStates(DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString(), 0));
                switch (enBatchState)
                {
                    case PublicEnums.wfEnumBatchStates.Created:
                    case PublicEnums.wfEnumBatchStates.PaymentExecuted:
                    case PublicEnums.wfEnumBatchStates.WithErrors:
                        {
                            // Division number, due date and batch number come from the header and
                            // are used for every position's booking; they stay at their defaults
                            // if the header row is missing.
                            Recordset rsBatch =  DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString(), "", "");
                            if (!rsBatch.EOF)
                            {
                                lDivisionNr = rsBatch["DivisionNumber"].lValue;
                                dtDueDate = rsBatch["DueDate"].dtValue;
                                sBatchNo= rsBatch["BatchNumber"].sValue;
                            }
                            rsBatch.Close();

                            Recordset rsProposal =  DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatchPos", "BatchID=" + lBatchID.ToString(), "", "");

                            bool bErrosOccured = false;
                            while (!rsProposal.EOF)
                            {
                                PublicEnums.wfEnumBatchPosProcessFlags enBatchPosProcessFlag = PublicEnums.ParseBatchPosProcessFlags(rsProposal["ProcessFlag"].lValue);
                                if (enBatchPosProcessFlag != PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithoutErrors && rsProposal["ProcessFlag"].lValue != 0)
                                {
                                    lOpenItemID = rsProposal["OpenItemID"].lValue;
                                    sCurrUnit = rsProposal["CurrUnit"].sValue;
                                    cDiscount = rsProposal["CashDiscountAmount"].cValue;
                                    // The booked amount is net of cash discount; for example,
                                    // DebitAdviceAmount 1000 with CashDiscountAmount 20 books 980
                                    // and passes 20 as the discount.
                                    cBookingAmount = rsProposal["DebitAdviceAmount"].cValue - cDiscount;
                                    lCompletedAccountID = rsProposal["CompletedAccountID"].lValue;
                                    bSetCompleted = rsProposal["SetCompleted"].bValue;
                                    // The account whose description is 'Bank' is looked up for
                                    // each position and passed to the booking as the address
                                    // parameter; 0 when no such account exists.
                                    lAddressID = DataMethods.glGetDBValue(oClientInfo, "accountid", "tdImpersonalAccounts", "accountdesc='Bank'", 0);
                                    
                                    bool bOpCompleted = OpenItems.TransferAccounting.FMS.OpenItemBooking.gbBookPaymentDebt(oClientInfo, lOpenItemID, dtDueDate, sCurrUnit, cBookingAmount, cDiscount, bSetCompleted, lAddressID, sBatchNo, lDivisionNr, lCompletedAccountID, false, rsProposal["BookingText"].sValue);
                                    // Success marks the position ProcessedWithoutErrors and clears
                                    // its error text, which keeps it out of later runs.
                                    if (bOpCompleted)
                                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "ProcessFlag=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithoutErrors).ToString() + " ,ErrorText=''",  "PosID=" + rsProposal["PosID"].lValue.ToString());
                                    else
                                    {
                                        bErrosOccured = true;
                                        // The failed position stores the collected error messages
                                        // in its ErrorText and is flagged ProcessedWithErrors, so
                                        // it is retried on the next run.
                                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "ProcessFlag=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithErrors).ToString() + ",ErrorText=" + DataTools.gsStr2Sql(oClientInfo.oErrors.sErrText()), "PosID=" + rsProposal["PosID"].lValue.ToString());
                                        // Errors are cleared after each failure so that the next
                                        // position's message holds only its own errors.
                                        oClientInfo.oErrors.bClear();
                                        // On a failure only the batch ErrorText is set here; its
                                        // state stays unchanged in this run.
                                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "ErrorText=" + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "mind. 1 OP enthält Fehler;")), "BatchID=" + lBatchID.ToString());

                                    }
                                }
                                rsProposal.MoveNext();
                            }
                            rsProposal.Close();
                            if (!bErrosOccured)
                            {
                                // Setting PaymentBooked also clears the batch ErrorText, so a
                                // batch that succeeds after an earlier failed run loses the old
                                // message.
                                DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.PaymentBooked).ToString() + " ,ErrorText=''", "BatchID=" + lBatchID.ToString());
                                return true;
                            }
                            else
                                return false;
                        }
                    case PublicEnums.wfEnumBatchStates.PaymentBooked:
                        return false;
                }
               
            }
            catch (Exception oException)
            {
                // Any exception during booking moves the batch to WithErrors and stores the
                // exception message on it.
                DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.WithErrors).ToString() + " , ErrorText=" + DataTools.gsStr2Sql(oException.Message), "BatchID=" + lBatchID.ToString());
                oClientInfo.LogSysEvent("ExecuteDebitAdviceProcess.mbBookDebitAdviceCred:" + oException.Message);
                return false;
            }
            return false;
        }
        /// <summary>
        /// Checks a batch and all its active positions (ProcessFlag nonzero), writing an error text
        /// to each position and to the batch header. With bFinal, a house bank account and a
        /// booking date are also required. Returns true when no batch or position error was found,
        /// and also when the batch does not exist, since nothing then sets an error. An exception
        /// returns false.
        /// </summary>
        public static bool gbCheckDebitAdvicePrososal(ClientInfo oClientInfo, int lBatchID, bool bFinal)
        {
            try
            {
                //Batch überprüfen:
                bool lBatchErrors = false;
                bool lPositionErrors = false;
                string sBatchError = string.Empty;
                string sPositionError = string.Empty;
                Recordset rsBatch =  DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString(), "", "");
                if (!rsBatch.EOF)
                {
                    DynamicObject dobj = new DynamicObject();
                    // The SEPA.CheckBIC setting for the current division is passed through this
                    // object to the SEPA bank check.
                    dobj.set_Prop("CheckBIC", GeneralProperties.gbGetGeneralProperty(oClientInfo, "SEPA.CheckBIC", false, oClientInfo.oClientProperties.lDivisionNr, 0));

                    if (bFinal)
                    {
                        if (rsBatch["BankAccountID"].lValue == 0)
                        {
                            sBatchError += Dictionary.gsTranslate(oClientInfo, "keine Hausbank;");
                            lBatchErrors = true;
                        }

                        if (rsBatch["BookingDate"].sValue.Length == 0)
                        {
                            sBatchError += Dictionary.gsTranslate(oClientInfo, "kein Buchungsdatum;");
                            lBatchErrors = true;
                        }
                    }
                    // The booking date serves as the reference date for the SEPA bank data check
                    // below.
                    DateTime dtBookingDate = rsBatch["BookingDate"].dtValue;
                    int lOutputType = DebitAdviceBaseData.lOutputType(oClientInfo);
                    // The LEFT JOIN keeps positions whose open item no longer exists, so they can
                    // be reported instead of silently dropped.
                    string fldstr = "pbp.PosID,pbp.CustomerBankID,oi.OpenItemID,oi.CustomerID,oi.Completed";
                    string tblstr = "tdDebitAdviceBatchPos pbp LEFT JOIN tdOpenItemsDebtMain oi ON pbp.OpenItemID=oi.OpenItemID";
                    string sqlstr = "ProcessFlag<>0 AND BatchID=" + lBatchID.ToString();
                    Recordset rsPreProcess =  DataMethods.grsGetDBRecordset(oClientInfo, fldstr, tblstr, sqlstr, "", "");
                    while (!rsPreProcess.EOF)
                    {
                        int lPosID = rsPreProcess["PosID"].lValue;
                        int lCustomerBankID = rsPreProcess["CustomerBankID"].lValue;
                        // A position without a bank gets the customer's default debit bank, and
                        // the choice is saved on the position right away.
                        if (lCustomerBankID == 0)
                        {
                            lCustomerBankID = mlGetCustomerBank(oClientInfo,rsPreProcess["CustomerID"].lValue);
                            if (lCustomerBankID != 0)
                            {
                                DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "CustomerBankID=" + lCustomerBankID.ToString(), "PosID=" + lPosID.ToString());
                            }
                        }

                        // Checks run in stages and a later stage runs only when the earlier ones
                        // found nothing: the bank record, then the SEPA bank check when
                        // lOutputType is 2, then the open item. For example, a missing bank
                        // reports only that and skips the SEPA and open item checks.
                        sPositionError = gsCheckDebitAdvicePrososalPos(oClientInfo,lPosID, lCustomerBankID);
                        if (string.IsNullOrEmpty(sPositionError) && lOutputType == 2)
                        {
                            Recordset CustomerBankRS = SEPAAdvice.grsGetCustomerBank(oClientInfo, rsPreProcess);
                            string sBankError = SEPAAdvice.gsCheckBankData(oClientInfo, CustomerBankRS, dtBookingDate, dobj);
                            if (!string.IsNullOrEmpty(sBankError))
                            {
                                string sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + rsPreProcess["CustomerID"].lValue.ToString(), "");
                                // The SEPA error is followed by the customer number and a ";", for
                                // example "<bank error> K1000;".
                                sPositionError = sBankError + " " +sCustomerNumber+";";
                            }
                        }
                            
                        if (string.IsNullOrEmpty(sPositionError))
                        {
                            // An OpenItemID of 0 from the joined open item is reported as open
                            // item data that could not be read; a completed open item is reported
                            // as already settled.
                            if (rsPreProcess["OpenItemID"].lValue == 0)
                                sPositionError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der OP-Daten.");
                            else if (rsPreProcess["Completed"].bValue)
                                sPositionError = Dictionary.gsTranslate(oClientInfo, "Der OP bereits ausgeglichen wurde");
                        }
                        if (sPositionError.Length > 0)
                            lPositionErrors = true;
                        // The error text is written for every active position, so a position that
                        // now passes has its earlier error cleared.
                        DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "ErrorText=" + sPositionError.gs2Sql(), "PosID=" + lPosID.ToString());
                        rsPreProcess.MoveNext();
                    }
                   
                    if (lPositionErrors)
                    {
                        sBatchError += Dictionary.gsTranslate(oClientInfo, "mind. 1 OP enthält Fehler;");
                        lBatchErrors = true;
                    }
                    // The batch ErrorText is replaced on every check run, ending empty when
                    // nothing failed.
                    DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "ErrorText=" + DataTools.gsStr2Sql(sBatchError), "BatchID=" + lBatchID.ToString());
                }
                return !lBatchErrors;
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("ExecuteDebitAdviceProcess.gbCheckDebitAdviceCred:" + oException.Message);
                return false;
            }
        }

        /// <summary>
        /// Checks one position's customer bank and returns the collected messages, each ending with
        /// ";", or an empty string when there is nothing to report. When the ID is 0 or the bank
        /// row is missing, only that one message is returned. Otherwise a missing bank code, IBAN
        /// and BIC (all three empty) is reported, and a domestic bank code is checked against the
        /// known bank codes. An unknown code yields a hint rather than a blocking error, but the
        /// callers still treat any nonempty text as an error.
        /// </summary>
        public static string gsCheckDebitAdvicePrososalPos(ClientInfo oClientInfo, int lBatchPosID, int lCustomerBankID)
        {
            string sErrorText="";
            if (lCustomerBankID == 0)
              sErrorText+= Dictionary.gsTranslate(oClientInfo, "Keine Kundenbank definiert") + ";";
            else
            {
                Recordset rsBank =  DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdBankData", "BankDataID=" + lCustomerBankID.ToString(), "", "");
                if (rsBank.EOF)
                    sErrorText+= Dictionary.gsTranslate(oClientInfo, "Bankdaten konnten nicht ermittelt werden") + ";";
                else
                {
                    if (rsBank["BankNumber"].sValue.bIsNullOrEmpty() && rsBank["BankIBAN"].sValue.bIsNullOrEmpty() && rsBank["BankBIC"].sValue.bIsNullOrEmpty())
                        sErrorText+= Dictionary.gsTranslate(oClientInfo, "Bankleitzahl fehlt") + ";";

                    string sCountry = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Country", null, 0, 0);
                    // A bank counts as domestic when its country is empty or equals the general
                    // "Country" property.
                    if (rsBank["BankCountry"].sValue.bIsNullOrEmpty() || rsBank["BankCountry"].sValue == sCountry)
                    {
                        // Spaces are removed before the lookup, so "12 345 678" is searched as
                        // "12345678" in tsBankNumbers.
                        string BankNumber = StringFunctions.Replace(rsBank["BankNumber"].sValue, " ", "", true);
                        if (BankNumber.bIsNotNullOrEmpty())
                        {
                            if (!DataMethods.gbDBExists(oClientInfo, "BankNumber", "tsBankNumbers", "BankNumber=" + DataTools.gsStr2Sql(BankNumber), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                                sErrorText += Dictionary.gsTranslate(oClientInfo, "Hinweis: Bankleitzahl ist unbekannt") + ";";
                        }
                    }
                }
            }
            return sErrorText;
        }

        /// <summary>
        /// Marks a batch as executed. Created, PaymentExecuted and WithErrors are moved to
        /// PaymentExecuted and return true. PaymentBooked returns true without any change, while
        /// any other state returns false. An exception is logged and returns false.
        /// </summary>
        public static bool gbExecuteDebitAdviceCred(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                int lOpenItemID, lCompletedAccountID, lDivisionNr;
                DateTime dtDueDate = DateTime.MinValue;
                string sCurrUnit = "";
                decimal cBookingAmount,cDiscount;

                PublicEnums.wfEnumBatchStates enBatchState = PublicEnums.ParseBatchStates( DataMethods.glGetDBValue(oClientInfo,"BatchState", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString(), 0));
                switch (enBatchState)
                {
                    case PublicEnums.wfEnumBatchStates.Created:
                    case PublicEnums.wfEnumBatchStates.PaymentExecuted:
                    case PublicEnums.wfEnumBatchStates.WithErrors:
                        {

                            Recordset rsBatch =  DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString(), "", "");
                            if (!rsBatch.EOF)
                            {
                                lDivisionNr = rsBatch["DivisionNumber"].lValue;
                                dtDueDate = rsBatch["DueDate"].dtValue;
                            }
                            rsBatch.Close();

                            Recordset rsProposal =  DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDebitAdviceBatchPos", "BatchID=" + lBatchID.ToString(), "", "");

                            while (!rsProposal.EOF)
                            {
                                lOpenItemID = rsProposal["OpenItemID"].lValue;
                                sCurrUnit = rsProposal["CurrUnit"].sValue;
                                cBookingAmount = rsProposal["DebitAdviceAmount"].cValue;
                                cDiscount = rsProposal["CashDiscountAmount"].cValue;
                                lCompletedAccountID = rsProposal["CompletedAccountID"].lValue;
                                rsProposal.MoveNext();
                            }
                            rsProposal.Close();
                            // PaymentExecuted is one of the states gbBookDebitAdviceCred accepts,
                            // so a batch can be booked after this step.
                            DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.PaymentExecuted).ToString(), "BatchID=" + lBatchID.ToString());
                            return true;
                        }
                    // A booked batch counts as already executed, so this call reports success
                    // without rewriting the state.
                    case PublicEnums.wfEnumBatchStates.PaymentBooked:
                        return true;
                }
                
            }
            catch (Exception oException)
            {
                oClientInfo.LogSysEvent("ExecuteDebitAdviceProcess.gbExecuteDebitAdviceCred:" + oException.Message);
                return false;
            }
            return false;
        }
        /// <summary>
        /// Expands placeholders in a position text from the open item and bank data. $1 becomes the
        /// open item number, $2 the customer number, $3 the customer address's Matchcode, $4 the
        /// cash discount with two decimals, $5 the bank's SEPAMandat and $6 the bank's Comment.
        /// Each database lookup runs only when its placeholder is present. Empty text or open item
        /// 0 is returned unchanged. For example, "Inv $1 disc $4" with number R-1001 and discount
        /// 12.5 becomes "Inv R-1001 disc 12.50".
        /// </summary>
        private static string msReplaceText(ClientInfo oClientInfo, string sText, int lOpenItemID, decimal cCashDiscountAmount, int lCustomerBankID)
        {
            if (string.IsNullOrEmpty(sText))
                return sText;
            string sNo;
            int lCustomerID=0;
            if (lOpenItemID == 0)
                return sText;
            if (StringFunctions.InStr(-1,sText, "$1", true) > 0)
            {
                sNo = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID.ToString(), "");
                sText = StringFunctions.Replace(sText, "$1", sNo, true);
            }
            if (StringFunctions.InStr(-1, sText, "$2", true) > 0)
            {
                lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID.ToString(), 0);
                sNo = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "");
                sText = StringFunctions.Replace(sText, "$2", sNo, true);
            }
            if (StringFunctions.InStr(-1, sText, "$3", true) > 0)
            {
                // $3 reuses the customer ID already loaded for $2 and queries it only when $2 was
                // absent.
                if (lCustomerID == 0)
                  lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID.ToString(), 0);
                int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0);
                sNo = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID.ToString(), "");
                sText = StringFunctions.Replace(sText, "$3", sNo, true);
            }
            if (StringFunctions.InStr(-1, sText, "$4", true) > 0)
            {
                sNo = DataTypeFunctions.gsFormatNumber(cCashDiscountAmount, 2);
                sText = StringFunctions.Replace(sText, "$4", sNo, true);
            }
            if (StringFunctions.InStr(-1, sText, "$5", true) > 0)
            {
                // $5 and $6 read the bank passed in; with bank ID 0 no row matches and the lookups
                // return their empty default.
                sNo = DataMethods.gsGetDBValue(oClientInfo, "SEPAMandat", "tdBankData", "BankDataID=" + lCustomerBankID.ToString(), "");
                sText = StringFunctions.Replace(sText, "$5", sNo, true);
            }
            if (StringFunctions.InStr(-1, sText, "$6", true) > 0)
            {
                sNo = DataMethods.gsGetDBValue(oClientInfo, "Comment", "tdBankData", "BankDataID=" + lCustomerBankID.ToString(), "");
                sText = StringFunctions.Replace(sText, "$6", sNo, true);
            }
            // The cut to 200 characters happens after all replacements, so long expanded values
            // can push the end of the text out.
            sText = StringFunctions.Left(sText, 200);
            return sText;
        }
    }
}
