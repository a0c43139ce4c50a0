/*
 * Manages supplier payment proposals held in two tables: batch headers in tdPaymentBatches and one
 * position per open item in tdPaymentBatchPos. A batch is created, filled with open items through
 * glAddOP, and trimmed to its amount limit by gbSelectLimitItems, which sets each position's
 * ProcessFlag. gbCheckPaymentPrososal then writes ErrorText to the positions and the batch, and
 * gbBookPaymentCred books the flagged positions and moves the batch to PaymentBooked. The methods
 * share no memory; they coordinate only through these table rows, the BatchState column and the
 * client value CreatedPaymentProposalBatchID. At several points a SysEvents hook receives a
 * DynamicObject, and the code reads its properties back afterwards, so custom handlers can change
 * error flags and texts.
 */
using dorrador.BusinessTasks.Accounting.Main;
using dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    /// <summary>
    /// Holds no fields; every member is static and takes the ClientInfo that carries the
    /// connection, error list, division and user.
    /// </summary>
    public class PaymentProposalTools
    {
        /// <summary>
        /// Reserves a new batch ID, draws a batch number and inserts the header row in state
        /// Created. The reserved ID is returned whether or not the insert succeeded. Success shows
        /// only in the client value CreatedPaymentProposalBatchID, which receives the ID, or 0 when
        /// the insert fails. On an exception the method logs, rolls back whatever transaction is
        /// open on the connection (none is begun here) and returns 0.
        /// </summary>
        public static int glCreateBatch(ClientInfo oClientInfo, string sBatchDesc)
        {
            try
            {
                // neue ID ermitteln
                int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentBatches");

                // Nummerierung anlegen
                string sBatchNumber = "";
                // New batches start as Created, one of the two states in which gbDeleteBatch still
                // allows deletion.
                PublicEnums.wfEnumBatchStates oBatchState = PublicEnums.wfEnumBatchStates.Created;
                // The number comes from the number format registered under "PaymentBatches", so it
                // is separate from the numeric BatchID.
                sBatchNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "PaymentBatches");

                // Array erzeugen
                var oBatchData = new DynamicObject();
                oBatchData.set_Prop("BatchID", lBatchID);
                oBatchData.set_Prop("BatchDesc", sBatchDesc);
                oBatchData.set_Prop("BatchNumber", sBatchNumber);
                oBatchData.set_Prop("DivisionNumber", oClientInfo.oClientProperties.lDivisionNr);
                oBatchData.set_Prop("CreationDate", System.DateTime.Now);
                oBatchData.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
                // The state is stored as an integer; every other method reads it back through the
                // same glCInt conversion or PublicEnums.ParseBatchStates.
                oBatchData.set_Prop("BatchState", DataTypeFunctions.glCInt(oBatchState));
                // gbBookPaymentCred later reads this DueDate and passes it to every payment
                // booking, so a new batch books with its creation time unless the column is
                // changed.
                oBatchData.set_Prop("DueDate", System.DateTime.Now);
                oBatchData.set_Prop("ProposalParams", "");

                // BatchDBEintrag erstellen
                if (bInsertDynamicObject(oClientInfo, oBatchData, "tdPaymentBatches"))
                    ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", lBatchID);
                else
                    ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", 0);
                return lBatchID;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("PaymentProposalTools.gbCreateBatch:" + e.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return 0;
            }
        }


        /// <summary>
        /// Deletes a batch together with all its positions, but only while BatchState is Created or
        /// WithErrors. For example, a batch in PaymentExecuted or PaymentBooked gets the translated
        /// "cannot be deleted" error and false, and nothing is removed. Both deletes run inside one
        /// transaction that this method opens and commits itself.
        /// </summary>
        public static bool gbDeleteBatch(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                // Builds a clause like "(BatchState=a OR BatchState=b) AND BatchID=n"; a missing
                // batch fails this test the same way as a wrong state.
                if (DataMethods.gbDBExists(oClientInfo, "BatchState", "tdPaymentBatches", "(BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.Created) + " OR BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.WithErrors) + ") AND BatchID=" + lBatchID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // If no transaction can be opened, nothing is deleted and an error entry is
                    // added for the caller to show.
                    if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
                    {
                        oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion"), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }

                    // Positions go first, so no position is left pointing at a removed header if
                    // the second delete fails and the transaction is rolled back.
                    DataMethods2.glDBDelete(oClientInfo, "tdPaymentBatchPos", "BatchID=" + lBatchID);

                    DataMethods2.glDBDelete(oClientInfo, "tdPaymentBatches", "BatchID=" + lBatchID);

                    // The commit result is not inspected; true is returned once both deletes ran
                    // without throwing.
                    oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
                    return true;
                }
                else
                {

                    oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Vorschlag kann nicht gelöscht werden: ungültiger Status zum Löschen"), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
            }
            catch (Exception e)
            {
                // Any exception from the deletes lands here, and the rollback undoes whichever
                // delete had already run.
                oClientInfo.LogSysEvent("PaymentProposalTools.bAddOP:" + e.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                return false;
            }
        }

        /// <summary>
        /// Boolean wrapper around glAddOP. It returns false both when the open item is already in
        /// the batch and when the insert fails, because glAddOP returns PosID 0 in both cases.
        /// </summary>
        public static bool gbAddOP(ClientInfo oClientInfo, int lBatchID, int lOpenItemID, int lLinkPosID, int lSupplierID, string  sPaymentDesc, string sBookingText, string sErrorText, decimal cPaymentAmount , decimal cCashDiscountAmount , decimal cPaymentAmountInternal , decimal cCashDiscountAmountInternal , string sCurrUnit, int lSetCompleted , int lCompletedAccountID )
        {
            int lPosID = glAddOP(oClientInfo, lBatchID, lOpenItemID, lLinkPosID,
                                     lSupplierID, sPaymentDesc, sBookingText, sErrorText,
                                     cPaymentAmount, cCashDiscountAmount, cPaymentAmountInternal, cCashDiscountAmountInternal,
                                     sCurrUnit, lSetCompleted, lCompletedAccountID);
            return (lPosID != 0);
        }

        /// <summary>
        /// Returns the BankDataID of the supplier's bank row marked BankCollection=-1, or 0 when no
        /// such row exists; the 0 is what triggers the "no supplier bank" messages elsewhere.
        /// </summary>
        private static int mlGetSupplierBank(ClientInfo oClientInfo, int lSupplierID)
        {
            return DataMethods.glGetDBValue(oClientInfo, "BankDataID", "tdBankDataS", "BankCollection=-1 AND SupplierID=" + lSupplierID, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Adds one open item to a batch and returns the new PosID, or 0. The item is skipped when
        /// the same BatchID/OpenItemID pair already exists, and 0 is returned without any error
        /// entry. Otherwise the method resolves the supplier bank, fills in the texts, decides the
        /// process flag from the payment blocks, inserts the row and raises the AddOP after-event.
        /// A missing supplier bank does not stop the insert; it only adds to ErrorText.
        /// </summary>
        public static int glAddOP(ClientInfo oClientInfo, int lBatchID, int lOpenItemID, int lLinkPosID, int lSupplierID, string sPaymentDesc, string sBookingText, string sErrorText, decimal cPaymentAmount, decimal cCashDiscountAmount, decimal cPaymentAmountInternal, decimal cCashDiscountAmountInternal, string sCurrUnit, int lSetCompleted, int lCompletedAccountID)
        {
            try
            {
                int lPosID = 0;
                //ermittle Standardbank des Lieferanten
                int lSupplierBankID = mlGetSupplierBank(oClientInfo, lSupplierID);
                // Appends the translated message with a ";" separator only when text is already
                // present. For example "Skonto" becomes "Skonto;<message>". A null sErrorText
                // throws at .Length here, and the catch then returns 0.
                if (lSupplierBankID == 0)
                {
                    if (sErrorText.Length > 0) sErrorText += ";";
                    sErrorText += Dictionary.gsTranslate(oClientInfo, "Keine Lieferantenbank definiert");
                }

                // This is the duplicate guard; an item can sit in several batches but only once in
                // the same batch.
                if (!DataMethods.gbDBExists(oClientInfo, "PosID", "tdPaymentBatchPos", "BatchID=" + lBatchID + " AND OpenItemID=" + lOpenItemID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    // The ID is reserved only when a row will actually be inserted.
                    lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentBatchPos");

                    // An empty description falls back to the plain OpenItemNr. A given one goes
                    // through placeholder substitution, which also cuts it to 200 characters.
                    if (string.IsNullOrEmpty (sPaymentDesc))
                        sPaymentDesc = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID);
                    else
                        sPaymentDesc = msReplaceText(oClientInfo, sPaymentDesc, lOpenItemID, cCashDiscountAmount);

                    // The position is marked DoNotProcess if either the supplier as a whole or
                    // this single open item is payment-blocked. The second query runs only when
                    // the supplier is not blocked.
                    bool bNoProc = DataMethods.gbGetDBValue(oClientInfo, "IsPaymentBlocked", "tdSuppliers", "SupplierID=" + lSupplierID, false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)
                       || DataMethods.gbGetDBValue(oClientInfo, "PaymentBlocked", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID, false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    PublicEnums.wfEnumBatchPosProcessFlags oPosFlag;
                    if (bNoProc)
                        oPosFlag = PublicEnums.wfEnumBatchPosProcessFlags.DoNotProcess;
                    else
                        oPosFlag = PublicEnums.wfEnumBatchPosProcessFlags.Process;

                    // Unlike the description, the booking text is always passed through
                    // substitution, so an empty text stays empty but a non-empty one is capped at
                    // 200 characters.
                    sBookingText = msReplaceText(oClientInfo, sBookingText, lOpenItemID, cCashDiscountAmount);

                    var oBatchPosData = new DynamicObject();
                    oBatchPosData.set_Prop("PosID", lPosID);
                    oBatchPosData.set_Prop("PaymentAmount", cPaymentAmount);
                    oBatchPosData.set_Prop("BatchID", lBatchID);
                    oBatchPosData.set_Prop("OpenItemID", lOpenItemID);
                    oBatchPosData.set_Prop("ProcessFlag", DataTypeFunctions.glCInt(oPosFlag));
                    oBatchPosData.set_Prop("ProcessFlag", oPosFlag);
                    oBatchPosData.set_Prop("ErrorText", sErrorText);
                    oBatchPosData.set_Prop("CashDiscountAmount", cCashDiscountAmount);
                    oBatchPosData.set_Prop("PaymentAmountInternal", cPaymentAmountInternal);
                    oBatchPosData.set_Prop("CashDiscountAmountInternal", cCashDiscountAmountInternal);
                    oBatchPosData.set_Prop("CurrUnit", sCurrUnit);
                    oBatchPosData.set_Prop("SetCompleted", lSetCompleted);
                    oBatchPosData.set_Prop("CompletedAccountID", lCompletedAccountID);
                    oBatchPosData.set_Prop("PaymentDesc", sPaymentDesc);
                    oBatchPosData.set_Prop("SupplierBankID", lSupplierBankID );
                    oBatchPosData.set_Prop("BookingText", sBookingText);
                    oBatchPosData.set_Prop("LinkPosID", lLinkPosID);

                    // BatchPos-DBEintrag erstellen
                    if (!bInsertDynamicObject(oClientInfo, oBatchPosData, "tdPaymentBatchPos"))
                        return 0;

                    // The event object carries only the new PosID; handlers must read the rest
                    // from the table. The event is raised only after a successful insert.
                    var oPosData = new DynamicObject();
                    oPosData.set_Prop("PosID", lPosID);
                    // nach Add
                    //Userdefined Events raisen
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentProposal", "AddOP", "", oPosData);
                }
                return lPosID;
            }
            catch (Exception e)
            {
                // Exceptions are logged and reported as 0; unlike glCreateBatch, no rollback is
                // attempted here.
                oClientInfo.LogSysEvent("PaymentProposalTools.bAddOP:" + e.Message);
                return 0;
            }
        }


        /// <summary>
        /// Inserts the properties of a DynamicObject as one row of sTablename. Column names and
        /// values are built by DynamicObjectTools against the table's column layout. The method
        /// returns true only when the INSERT reports exactly one affected row; exceptions are
        /// logged and give false.
        /// </summary>
        public static bool bInsertDynamicObject(ClientInfo oClientInfo, DynamicObject oDynObj, string sTablename)
        {
            try
            {
                string sCols = string.Empty;
                string sData = string.Empty;
                string sStatement;

                // The clause 1=2 can never match, so the recordset has no rows and serves only as
                // the table's column description.
                Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTablename, "1=2");
                DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynObj, oRS, "", ref sCols, ref sData);
                oRS.Close();

                sStatement = "INSERT INTO " + sTablename + "(" + sCols + ") VALUES(" + sData + ")";
                return ((Sys.Data.DataMethods2.glDBExecute(oClientInfo, sStatement)) == 1);

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Updates the rows matching sUpdateClause with the DynamicObject's properties, using the
        /// same empty-recordset schema trick as the insert helper. When no assignment results, no
        /// statement is sent. True is returned either way, so false means only that an exception
        /// was caught and logged.
        /// </summary>
        private static bool bUpdateDynamicObject(ClientInfo oClientInfo, DynamicObject oDynObj, string sUpdateClause, string sTablename)
        {
            try
            {
                Recordset oRS;
                string sAssignment = "";

                oRS = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTablename, "1=2");
                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynObj, oRS, "", ref sAssignment);
                oRS.Close();

                // Skipping an empty assignment avoids sending an UPDATE with no SET list.
                if (sAssignment.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, sTablename, sAssignment, sUpdateClause);

                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.Message);
                return false;
            }
        }

        /// <summary>
        /// Deletes one position by PosID with no check of the batch state, unlike gbDeleteBatch.
        /// True is returned even when no row matched.
        /// </summary>
        public static bool gbRemoveOP(ClientInfo oClientInfo, int lBatchPosID)
        {
            try
            {
                DataMethods2.glDBDelete(oClientInfo, "tdPaymentBatchPos", "PosID=" + lBatchPosID);

                return true;

            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("PaymentProposalTools.bRemoveOP:" + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Builds the XML for the batch edit form from the header columns and formatted amounts.
        /// For lBatchID 0 or below, or after an exception, the empty
        /// "&lt;XmlValues&gt;&lt;/XmlValues&gt;" document is returned. Every amount is turned into
        /// text of the form "&lt;formatted amount&gt; &lt;currency unit&gt;" before serialisation.
        /// </summary>
        public static string gsGetBatchData(ClientInfo oClientInfo, int lBatchID)
        {
            decimal cMaxAmount;
            cMaxAmount = default(decimal);
            decimal cTotalAmount;
            cTotalAmount = default(decimal);
            decimal cDifAmount;
            cDifAmount = default(decimal);
            decimal cUnconsideredAmount;
            cUnconsideredAmount = default(decimal);
            var sBatchXML = "<XmlValues></XmlValues>";
            try
            {
                if (lBatchID > 0)
                {
                    Recordset oRsBatch = DataMethods.grsGetDBRecordset(oClientInfo, "BatchID,BatchDesc,BatchNumber,BankAccountID,BookingDate,BatchState", "tdPaymentBatches", "BatchID=" + lBatchID);
                    // Array erzeugen
                    var oBatchData = new DynamicObject();

                    // RS in Array umpacken
                    if (!oRsBatch.EOF)
                        DynamicObjectTools.gbInit(oBatchData, oRsBatch);

                    // ggf. vorbelegung für das Bankkonto 
                    int userPreferenceBankAccount = User.glGetUserPreference(oClientInfo, "PaymentProposalsEditBatchBankAccountID", false, false, 0);
                    // A nonzero user preference replaces the batch's stored BankAccountID in the
                    // output and adds a formatted Balance property; 0 means no preference and
                    // leaves the stored value.
                    if (userPreferenceBankAccount != 0)
                    {
                        oBatchData.set_Prop("BankAccountID", userPreferenceBankAccount);
                        var sCurrUnit = String.Empty;
                        decimal cBalance = gcGetGetBankBalance(oClientInfo, userPreferenceBankAccount, ref sCurrUnit);

                        // The balance uses the currency unit returned by the balance lookup, not
                        // the proposal currency used for the other amounts.
                        oBatchData.set_Prop("Balance", Currencies.gsCurrFormat(oClientInfo, cBalance, sCurrUnit, -1) + " " + sCurrUnit);
                    }

                    // Parameter holen
                    var oProposalParams = new ProposalParams(oClientInfo, lBatchID);
                    // The limit and currency come from ProposalParams for this batch;
                    // gcGetBatchLimit reads the same value.
                    cMaxAmount = oProposalParams.cMaxAmount;

                    // Summen bestimmen
                    cTotalAmount = DataMethods.gcGetDBValue(oClientInfo, "sum(PaymentAmount) as TotalAmount", "tdPaymentBatchPos", "ProcessFlag=1 AND BatchID=" + lBatchID, decimal.Zero);
                    // The remaining budget is the limit minus the sum of positions with
                    // ProcessFlag=1. For example, a limit of 10000 and selected positions of 7500
                    // give 2500; once the selection exceeds the limit the difference turns
                    // negative.
                    cDifAmount = cMaxAmount - cTotalAmount;

                    // nicht berücksichtigter Betrag
                    cUnconsideredAmount = mcUnconsideredAmount(oClientInfo, oProposalParams);

                    // Beträge formatieren
                    if ((!oProposalParams.bValid) || (cMaxAmount < decimal.Zero))
                    {
                        // Invalid parameters or a negative limit show "---" for limit and
                        // difference, while total and unconsidered amount are still formatted.
                        oBatchData.set_Prop("MaxAmount", "---");
                        oBatchData.set_Prop("DifAmount", "---");
                    }
                    else
                    {
                        oBatchData.set_Prop("MaxAmount", Currencies.gsCurrFormat(oClientInfo, cMaxAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                        oBatchData.set_Prop("DifAmount", Currencies.gsCurrFormat(oClientInfo, cDifAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                    }
                    oBatchData.set_Prop("TotalAmount", Currencies.gsCurrFormat(oClientInfo, cTotalAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                    oBatchData.set_Prop("UnconsideredAmount", Currencies.gsCurrFormat(oClientInfo, cUnconsideredAmount, oProposalParams.sCurrUnit, -1) + " " + oProposalParams.sCurrUnit);
                    // Array umpacken
                    sBatchXML = DynamicObjectTools.gsXml(oBatchData);
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + e.Message);
            }
            return sBatchXML;
        }

        /// <summary>
        /// Returns the balance of the balance-sheet account linked to a bank account, for the
        /// client's division as of today. sCurrUnit is filled by the balance lookup. When no linked
        /// impersonal account is found, the result is 0 and sCurrUnit keeps its incoming value.
        /// </summary>
        public static decimal gcGetGetBankBalance(ClientInfo oClientInfo, int lBankAccountID, ref string sCurrUnit)
        {
            decimal Balance = 0;
            // The inner join yields a value only when the bank account's ImpersonalAccountID
            // exists in tdImpersonalAccounts.
            var iImpersonalAccountID = DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountID", "tdBankAccounts ba INNER JOIN tdImpersonalAccounts ia ON ia.AccountID=ba.ImpersonalAccountID", "BankAccountID=" + lBankAccountID);
            if (iImpersonalAccountID > 0)
                Balance = Accounting.Main.Balance.gcGetAccountBalance(oClientInfo, iImpersonalAccountID, wfEnumAccountTypes.AccountHasBalanceSheetEntry, oClientInfo.oClientProperties.lDivisionNr, System.DateTime.Today, ref sCurrUnit);
            return Balance;
        }

        /// <summary>
        /// Sums SumInvoiced of supplier open items that could be paid but sit in no batch. It takes
        /// items in the proposal currency and the client's division that are not completed, not in
        /// any payment position and due before the next payment date. An empty result gives
        /// decimal.Zero.
        /// </summary>
        private static decimal mcUnconsideredAmount(ClientInfo oClientInfo, ProposalParams oProposalParams)
        {
            string sClause = "";
            sClause = DataTools.gsClauseAnd(sClause, " CurrUnit=" + DataTools.gsStr2Sql(oProposalParams.sCurrUnit));
            sClause = DataTools.gsClauseAnd(sClause, " Completed=0");
            sClause = DataTools.gsClauseAnd(sClause, " DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            // The subquery covers positions of every batch, so an item proposed in another batch
            // is not counted here either.
            sClause = DataTools.gsClauseAnd(sClause, " OpenItemID not in (select openitemid from tdPaymentBatchPos)");
            // The comparison is strictly "before", so items due exactly on dtNextPayment are left
            // out.
            sClause = DataTools.gsClauseAnd(sClause, " DueDate < " + DataTools.gsDate2Sql(oProposalParams.dtNextPayment));
            return DataMethods.gcGetDBValue(oClientInfo, "sum(SumInvoiced)", "tdOpenItemsCredMain", sClause, decimal.Zero);
        }

        /// <summary>
        /// Saves the batch header from the form XML. It starts from the DlgParams node and
        /// overrides BookingDate and BankAccountID with the text fields, both set as strings. An
        /// existing batch is updated. Otherwise a new row is inserted under a freshly reserved ID,
        /// ignoring lBatchID. The method returns true whenever no exception is thrown, whatever the
        /// update or insert helpers return.
        /// </summary>
        public static bool gbSaveBatchData(ClientInfo oClientInfo, int lBatchID, XmlDocument oXML)
        {
            var oBatchData = new DynamicObject();
            oBatchData.gbNew(oXML.selectSingleNode("//DlgParams").xml);

            string sXML = oXML.xml;

            // Daten auslesen
            oBatchData.set_Prop("BookingDate", XmlFunctions.gsGetXMLText(sXML, "//txtBookingDate", ""));
            oBatchData.set_Prop("BankAccountID", XmlFunctions.gsGetXMLText(sXML, "//txtBankAccountID", ""));

            try
            {
                // Einträge in DB ablegen
                if (lBatchID > 0 && DataMethods.gbDBExists(oClientInfo, "BatchID", "tdPaymentBatches", "BatchID=" + lBatchID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    bUpdateDynamicObject(oClientInfo, oBatchData, "BatchID=" + lBatchID, "tdPaymentBatches");
                else
                {
                    // The new row holds only the properties from the form plus this ID, so columns
                    // such as BatchState get whatever the table supplies.
                    oBatchData.set_Prop("BatchID", RecordID.glGetNextRecordID(oClientInfo, "tdPaymentBatches"));
                    bInsertDynamicObject(oClientInfo, oBatchData, "tdPaymentBatches");
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Saves one position from the form XML. Text fields are copied as strings; the two amounts
        /// are set only when the field parses as numeric, so a blank or invalid entry writes no
        /// amount from the text field. The position check runs first and its text becomes
        /// ErrorText. An existing PosID is updated; otherwise a new row is inserted under a fresh
        /// PosID and lBatchID.
        /// </summary>
        public static bool gbSaveBatchPosData(ClientInfo oClientInfo, int lBatchID, int lBatchPosID, XmlDocument oXML)
        {
            // Array erzeugen
            var oBatchPosData = new DynamicObject();

            // The same XML is read both as a node (for DlgParams) and as a string for the
            // single-field lookups below.
            string sXML = oXML.xml;

            oBatchPosData.gbNew(oXML.selectSingleNode("//DlgParams").xml);

            oBatchPosData.set_Prop("PaymentDesc", XmlFunctions.gsGetXMLText(sXML, "//txtPaymentDesc", ""));
            oBatchPosData.set_Prop("BookingText", XmlFunctions.gsGetXMLText(sXML, "//txtBookingText", ""));
            oBatchPosData.set_Prop("SupplierBankID", XmlFunctions.gsGetXMLText(sXML, "//txtSupplierBankID", ""));
            oBatchPosData.set_Prop("SetCompleted", XmlFunctions.gsGetXMLText(sXML, "//chkSetCompleted", ""));
            oBatchPosData.set_Prop("CompletedAccountID", XmlFunctions.gsGetXMLText(sXML, "//txtCompletedAccountID", ""));

            string sPaymentAmount = XmlFunctions.gsGetXMLText(sXML, "//txtPaymentAmount", "");
            if (DataTypeFunctions.IsNumeric(sPaymentAmount))
                oBatchPosData.set_Prop("PaymentAmount", DataTypeFunctions.gcCCur(sPaymentAmount));

            // The variable is reused for the discount field; each amount is parsed and set
            // independently.
            sPaymentAmount = XmlFunctions.gsGetXMLText(sXML, "//txtCashDiscountAmount", "");
            if (DataTypeFunctions.IsNumeric(sPaymentAmount))
                oBatchPosData.set_Prop("CashDiscountAmount", DataTypeFunctions.gcCCur(sPaymentAmount));

            // Pruefen
            var sErrorText = gsCheckPaymentPrososalPos(oClientInfo, lBatchPosID, oBatchPosData.get_lProp("SupplierBankID", 0));
            // Any text set by the CheckPos event handlers is stored too, replacing any earlier
            // error on the position.
            oBatchPosData.set_Prop("ErrorText", sErrorText);

            try
            {
                // batchpos Eintrag in DB  ablegen 
                if (lBatchPosID > 0 && DataMethods.gbDBExists(oClientInfo, "PosID", "tdPaymentBatchPos", "PosID=" + lBatchPosID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    bUpdateDynamicObject(oClientInfo, oBatchPosData, "PosID=" + lBatchPosID, "tdPaymentBatchPos");
                else
                {
                    oBatchPosData.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdPaymentBatchPos"));
                    oBatchPosData.set_Prop("BatchID", lBatchID);
                    bInsertDynamicObject(oClientInfo, oBatchPosData, "tdPaymentBatchPos");
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Books the payments of a batch in state Created, PaymentExecuted or WithErrors. It walks
        /// every position whose ProcessFlag is nonzero and not yet ProcessedWithoutErrors, books
        /// it, and records success or failure on the position. The batch becomes PaymentBooked only
        /// when no position failed. A failed run can therefore be repeated, and only the unbooked
        /// positions are retried. A batch already in PaymentBooked, or in any other state, returns
        /// false untouched.
        /// </summary>
        public static bool gbBookPaymentCred(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                // Beleg/ OP-Nr
                string sBatchNumber = "";
                var oOpenItemID = default(int);
                decimal cPayment;
                var dtDueDate = System.DateTime.MinValue;
                var dCashDiscount = default(decimal);
                var sCurrUnit = "";
                var iDivisionNumber = 0;
                // The stored integer is parsed back into the enum; values outside the handled
                // cases fall through to the final return false.
                PublicEnums.wfEnumBatchStates oBatchState = PublicEnums.ParseBatchStates(DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdPaymentBatches", "BatchID=" + lBatchID));
                switch (oBatchState)
                {
                    case PublicEnums.wfEnumBatchStates.Created:
                    case PublicEnums.wfEnumBatchStates.PaymentExecuted:
                    case PublicEnums.wfEnumBatchStates.WithErrors:
                        // Stammdatensatz der Batchs holen
                        Recordset oRsBatch = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatches", "BatchID=" + lBatchID);
                        // If the header row is missing, the due date stays DateTime.MinValue, the
                        // number stays empty and the division stays 0 for every booking below.
                        if (!oRsBatch.EOF)
                        {
                            iDivisionNumber = oRsBatch["DivisionNumber"].lValue;
                            dtDueDate = oRsBatch["DueDate"].dtValue;
                            sBatchNumber = oRsBatch["BatchNumber"].sValue;
                        }
                        oRsBatch.Close();

                        Recordset oRsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatchPos", "BatchID=" + lBatchID);
                        bool bHasLocalErrors = false;
                        bool bHasBookedPos = false;

                        while (!oRsPos.EOF)
                        {
                            PublicEnums.wfEnumBatchPosProcessFlags oBatchPosProcessFlag = PublicEnums.ParseBatchPosProcessFlags(oRsPos["ProcessFlag"].lValue);
                            // Positions with flag 0, such as those deselected by
                            // gbSelectLimitItems, and positions already booked without errors are
                            // skipped. On a second run only ProcessedWithErrors and unprocessed
                            // positions are attempted.
                            if (oBatchPosProcessFlag != PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithoutErrors && oRsPos["ProcessFlag"].lValue != 0)
                            {
                                oOpenItemID = oRsPos["OpenItemID"].lValue;
                                sCurrUnit = oRsPos["CurrUnit"].sValue;
                                dCashDiscount = oRsPos["CashDiscountAmount"].cValue;
                                // The amount booked as payment is net of cash discount; for
                                // example PaymentAmount 1000 with CashDiscountAmount 20 books 980
                                // as payment and 20 as discount.
                                cPayment = oRsPos["PaymentAmount"].cValue - dCashDiscount;
                                int lCompletedAccountID = oRsPos["CompletedAccountID"].lValue;
                                bool bSetCompleted= oRsPos["SetCompleted"].bValue;
                                // This account is looked up by the description 'Bank' for every
                                // position; it yields 0 when no such impersonal account exists.
                                int lCompletedOpenItemAccountID = DataMethods.glGetDBValue(oClientInfo, "accountid", "tdImpersonalAccounts", "accountdesc='Bank'");
                                // Zahlung buchen
                                if (OpenItemBooking.gbBookPaymentCred(oClientInfo, oOpenItemID, dtDueDate, sCurrUnit, cPayment, dCashDiscount, bSetCompleted, lCompletedOpenItemAccountID, sBatchNumber, iDivisionNumber, lCompletedAccountID, oClientInfo.oClientProperties.dtBookingDate, oRsPos["BookingText"].sValue))
                                {
                                    // Naechste zahlung
                                    bHasBookedPos = true;
                                    // Success clears the position's ErrorText, so text from an
                                    // earlier failed run does not linger.
                                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "ProcessFlag=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithoutErrors) + " ,ErrorText=''", "PosID=" + oRsPos["PosID"].lValue);  
                                }
                                else
                                {
                                    // Fehler beim buchen merken
                                    bHasLocalErrors = true;
                                    // The collected error text of this booking is stored on the
                                    // position and the error list is cleared, so the next
                                    // position's failure text starts empty.
                                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "ProcessFlag=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithErrors) + ",ErrorText=" + DataTools.gsStr2Sql(oClientInfo.oErrors.sErrText()), "PosID=" + oRsPos["PosID"].lValue);  
                                    oClientInfo.oErrors.bClear();

                                    // The batch ErrorText is overwritten with the same message for
                                    // each failure, while BatchState is left unchanged here.
                                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "ErrorText=" + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "mind. 1 OP enthält Fehler;")), "BatchID=" + lBatchID);
                                }
                            }
                            oRsPos.MoveNext();
                        }
                        oRsPos.Close();
                        // The next payment date moves by one interval per call that booked at
                        // least one position. For example, a next date of the 1st with an interval
                        // of 14 becomes the 15th.
                        if (bHasBookedPos)
                            PaymentBaseData.set_dtNextPaymentDate(oClientInfo, PaymentBaseData.dtNextPaymentDate(oClientInfo).AddDays(PaymentBaseData.lPaymentInterval(oClientInfo)));
                        // With any failure the batch keeps its current state, so it remains
                        // eligible for another booking run.
                        if (bHasLocalErrors)
                            return false;
                        else
                        {
                            DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.PaymentBooked ) + " ,ErrorText=''", "BatchID=" + lBatchID);
                            return true;
                        }

                    // An already booked batch is never booked twice; false is returned with no
                    // database change.
                    case PublicEnums.wfEnumBatchStates.PaymentBooked:
                        return false;

                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                // On an exception the batch is set to WithErrors with the exception message, which
                // still allows deletion or another booking run.
                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.WithErrors) + " , ErrorText=" + DataTools.gsStr2Sql(e.Message), "BatchID=" + lBatchID);
                oClientInfo.LogSysEvent("ExecutePaymentProcess.mbBookPaymentCred:" + e.Message);
                return false;
            }
            return false;
        }

        /// <summary>
        /// Validates a batch and returns true when no batch-level error remains. Position ErrorText
        /// is first reset to NULL for the whole batch. The final run also requires a house bank and
        /// a booking date. Each processable position is then checked, and its ErrorText is written.
        /// Any position error also counts as a batch error. The Check and AfterCheck events may
        /// change the error flags and the batch text. A batch ID with no header row returns true
        /// after the reset.
        /// </summary>
        public static bool gbCheckPaymentPrososal(ClientInfo oClientInfo, int lBatchID, bool bFinal)
        {
            try
            {
                var bHasErrors = false;
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatches", "BatchID=" + lBatchID);
                // The reset happens before the header is checked, so positions skipped by the loop
                // below keep NULL rather than an older message.
                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "ErrorText=NULL", "BatchID=" + lBatchID);
                if (!rs.EOF)
                {
                    bool bHasPosErrors = false;
                    var sErrorTextBatch = string.Empty;
                    // Bank account and booking date are required only for a final check, so an
                    // early check of a fresh batch passes these tests.
                    if (bFinal)
                    {
                        if (rs["BankAccountID"].lValue == 0)
                        {
                            sErrorTextBatch += Dictionary.gsTranslate(oClientInfo, "keine Hausbank;");
                            bHasErrors = true;
                        }
                        if (rs["BookingDate"].sValue.Length == 0)
                        {
                            sErrorTextBatch += Dictionary.gsTranslate(oClientInfo, "kein Buchungsdatum;");
                            bHasErrors = true;
                        }
                    }

              
                    // Einzelprüfung AfterEvent
                    var oParDynObj = new DynamicObject();
                    // Handlers receive the header recordset and the current result and may rewrite
                    // both flag and text, which are read back right after the event.
                    oParDynObj.set_Prop("HasBatchErrors", bHasErrors);
                    oParDynObj.set_Prop("ErrorTextBatch", sErrorTextBatch);
                    oParDynObj.set_Prop("Final", bFinal);
                    oParDynObj.set_Prop("BatchID", lBatchID);
                    oParDynObj.set_Prop("rs", rs);
                    // The CheckBIC setting travels in this object, which is later passed to the
                    // SEPA bank check.
                    oParDynObj.set_Prop("CheckBIC", GeneralProperties.gbGetGeneralProperty(oClientInfo, "SEPA.CheckBIC", false, oClientInfo.oClientProperties.lDivisionNr, 0));
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentProposal", "Check", "", oParDynObj);
                    bHasErrors = oParDynObj.get_bProp("HasBatchErrors", false);
                    sErrorTextBatch = oParDynObj.get_sProp("ErrorTextBatch", "");

                    // BatchPos prüfen
                    string sFields = "pbp.PosID,pbp.SupplierBankID,oi.OpenItemID,oi.SupplierID,oi.Completed,oi.PaymentBlocked,s.IsPaymentBlocked";
                    string sTables = "tdPaymentBatchPos pbp LEFT JOIN tdOpenItemsCredMain oi ON pbp.OpenItemID=oi.OpenItemID";
                    sTables  += " LEFT JOIN tdSuppliers s ON oi.SupplierID=s.SupplierID";
                    // Positions of payment-blocked items or suppliers (flag -1) and positions with
                    // ProcessFlag 0 are not checked at all. ISNULL lets positions with no matching
                    // open item or supplier through.
                    string sClause = "ISNULL(PaymentBlocked,0)<>-1 AND ISNULL(IsPaymentBlocked,0)<>-1 AND ProcessFlag<>0 AND BatchID=" + lBatchID;
                    Recordset rsBatchPos = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause);
                    // The output type is read once; value 2 enables the SEPA bank data check
                    // below.
                    int lOutputType = PaymentBaseData.lOutputType(oClientInfo);
                    while (!rsBatchPos.EOF)
                    {
                        int lPosID = rsBatchPos["PosID"].lValue;
                        int lSupplierBankID = rsBatchPos["SupplierBankID"].lValue;
                        // A position without a supplier bank gets the supplier's current bank
                        // written back, so a bank added after the item was proposed is picked up
                        // here.
                        if (lSupplierBankID == 0)
                        {
                            lSupplierBankID = mlGetSupplierBank(oClientInfo, rsBatchPos["SupplierID"].lValue);
                            if (lSupplierBankID != 0) {
                                // aktualisiere Batch-Position
                                DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "SupplierBankID=" + lSupplierBankID, "PosID=" + lPosID);
                            }
                        }

                        // The per-position check only reports a missing bank by itself, plus
                        // whatever the CheckPos handlers add.
                        var sErrorText = gsCheckPaymentPrososalPos(oClientInfo, lPosID, lSupplierBankID);

                        // Prüfung der Lgt-Bankverbindung vornehmen, wenn Ausgabe in SEPA erfolgen soll
                        if (string.IsNullOrEmpty(sErrorText) && (lOutputType == 2))
                        {
                            var rsBankSupplier = BusinessTasks.Accounting.PaymentSEPA.SEPAPayment.grsGetSupplierBank(oClientInfo, lSupplierBankID);
                            string sErrBank = BusinessTasks.Accounting.PaymentSEPA.SEPAPayment.gsCheckBankData(oClientInfo, rsBankSupplier, oParDynObj);
                            if (!string.IsNullOrEmpty(sErrBank))
                            {
                                string sRef = DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdSuppliers", "SupplierID=" + rsBatchPos["SupplierID"].lValue);
                                sErrorText = sErrBank + " " + sRef + ";";
                            }
                        }

                        // On Error
                        if (string.IsNullOrEmpty(sErrorText))
                        {
                            // Fallback checks run in order and the first match wins. A missing
                            // open item (0 from the left join) comes before a payment block, and a
                            // block comes before "already completed".
                            if (rsBatchPos["OpenItemID"].lValue == 0)
                                sErrorText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der OP-Daten.");
                            else if (rsBatchPos["PaymentBlocked"].bValue || rsBatchPos["IsPaymentBlocked"].bValue)
                                sErrorText = Dictionary.gsTranslate(oClientInfo, "Zahlungssperre");
                            else if (rsBatchPos["Completed"].bValue)
                                sErrorText = Dictionary.gsTranslate(oClientInfo, "Der OP bereits ausgeglichen wurde");
                        }

                        // Any non-empty text marks the batch as having position errors; handlers
                        // can still clear this in AfterCheck.
                        if (sErrorText.Length > 0)
                            bHasPosErrors = true;

                        // ErrorText is written for each checked position, including an empty
                        // result, replacing the NULL set at the start.
                        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "ErrorText=" + DataTools.gsStr2Sql(sErrorText), "PosID=" + lPosID);
                        rsBatchPos.MoveNext ();
                    }

                    // After the loop the recordset is at EOF when handed to AfterCheck; handlers
                    // that need rows must move it themselves.
                    var oParDynObj2 = new DynamicObject();
                    oParDynObj2.set_Prop("HasBatchPosErrors", bHasPosErrors);
                    oParDynObj2.set_Prop("HasBatchErrors", bHasErrors);
                    oParDynObj2.set_Prop("ErrorTextBatch", sErrorTextBatch);
                    oParDynObj2.set_Prop("Final", bFinal);
                    oParDynObj2.set_Prop("BatchID", lBatchID);
                    oParDynObj2.set_Prop("rsPos", rsBatchPos);
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentProposal", "AfterCheck", "", oParDynObj2);
                    bHasErrors = oParDynObj2.get_bProp("HasBatchErrors", false);
                    bHasPosErrors = oParDynObj2.get_bProp("HasBatchPosErrors", false);
                    sErrorTextBatch = oParDynObj2.get_sProp("ErrorTextBatch", "");

                    // Batch-Prüfung
                    if (bHasPosErrors)
                    {
                        // Position errors are turned into a batch error here, after AfterCheck, so
                        // handlers can clear the position flag but not add this text themselves.
                        sErrorTextBatch += Dictionary.gsTranslate(oClientInfo, "mind. 1 OP enthält Fehler;");
                        bHasErrors = true;
                    }
                    // The batch ErrorText is replaced on every check, so messages from an earlier
                    // run do not accumulate.
                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "ErrorText=" + DataTools.gsStr2Sql(sErrorTextBatch), "BatchID=" + lBatchID);
                }
                return (!bHasErrors);
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("ExecutePaymentProcess.gbCheckPaymentCred:" + e.Message);
                return false;
            }
        }

        /// <summary>
        /// Returns the error text for one position: the translated "no supplier bank" message with
        /// a trailing ";" when lSupplierBankID is 0, otherwise empty. Either way, CheckPos handlers
        /// may replace it through the ErrorTextBatchPos property.
        /// </summary>
        public static string gsCheckPaymentPrososalPos(ClientInfo oClientInfo, int lBatchPosID, int lSupplierBankID)
        {
            var sErrorTextBatchPos = string.Empty;
            if (lSupplierBankID == 0)
                sErrorTextBatchPos = Dictionary.gsTranslate(oClientInfo, "Keine Lieferantenbank definiert") + ";";

            var parDynObj = new DynamicObject();
            parDynObj.set_Prop("ErrorTextBatchPos", sErrorTextBatchPos);
            parDynObj.set_Prop("BatchPosID", lBatchPosID);
            parDynObj.set_Prop("SupplierBankID", lSupplierBankID);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentProposal", "CheckPos", "", parDynObj);
            sErrorTextBatchPos = parDynObj.get_sProp("ErrorTextBatchPos", "");
            return sErrorTextBatchPos;
        }

        /// <summary>
        /// Marks a batch in state Created, PaymentExecuted or WithErrors as PaymentExecuted and
        /// advances the next payment date by one interval. It returns true. The batch's positions
        /// are read but not written. A PaymentBooked batch returns true with no change; any other
        /// state returns false.
        /// </summary>
        public static bool gbExecutePaymentCred(ClientInfo oClientInfo, int lBatchID)
        {
            try
            {
                int oOpenItemID;
                System.DateTime dtDueDate;
                string sCurrUnit = "";
                decimal cPayment, dCashDiscount;
                int lCompletedAccountID;
                PublicEnums.wfEnumBatchStates oBatchState = PublicEnums.ParseBatchStates(DataMethods.glGetDBValue(oClientInfo, "BatchState", "tdPaymentBatches", "BatchID=" + lBatchID));
                switch (oBatchState)
                {
                    case PublicEnums.wfEnumBatchStates.Created:
                    case PublicEnums.wfEnumBatchStates.PaymentExecuted:
                    case PublicEnums.wfEnumBatchStates.WithErrors:
                        // Stammdatensatz der Batchs holen
                        Recordset oRsBatch = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatches", "BatchID=" + lBatchID);
                        int iDivisionNumber;
                        if (!oRsBatch.EOF)
                        {
                            iDivisionNumber = oRsBatch["DivisionNumber"].lValue;
                            dtDueDate = oRsBatch["DueDate"].dtValue;
                        }
                        oRsBatch.Close();

                        Recordset oRsPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentBatchPos", "BatchID=" + lBatchID);
                        while (!oRsPos.EOF)
                        {
                            oOpenItemID = oRsPos["OpenItemID"].lValue;
                            sCurrUnit = oRsPos["CurrUnit"].sValue;
                            cPayment = oRsPos["PaymentAmount"].cValue;
                            dCashDiscount = oRsPos["CashDiscountAmount"].cValue;
                            lCompletedAccountID = oRsPos["CompletedAccountID"].lValue;

                            oRsPos.MoveNext();
                        }
                        oRsPos.Close();
                        // PaymentExecuted is still accepted by gbBookPaymentCred, but not by
                        // gbDeleteBatch, so an executed batch can no longer be deleted.
                        DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.PaymentExecuted), "BatchID=" + lBatchID);
                        // The date moves on each call in an accepted state, so calling this twice
                        // on the same batch advances it by two intervals.
                        PaymentBaseData.set_dtNextPaymentDate(oClientInfo, PaymentBaseData.dtNextPaymentDate(oClientInfo).AddDays(PaymentBaseData.lPaymentInterval(oClientInfo)));
                        return true;
                    case PublicEnums.wfEnumBatchStates.PaymentBooked:
                        return true;

                    default:
                        break;
                }
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("ExecutePaymentProcess.gbExecutePaymentCred:" + e.Message);
                return false;
            }
            return false;
        }

        /// <summary>
        /// Returns the batch's amount limit as held in its ProposalParams.
        /// </summary>
        public static decimal gcGetBatchLimit(ClientInfo oClientInfo, int lBatchID)
        {
            var oProposalParams = new ProposalParams(oClientInfo, lBatchID);
            return oProposalParams.cMaxAmount;
        }

        /// <summary>
        /// Selects positions within the batch limit in due-date order, setting ProcessFlag=1 on
        /// each that fits. It keeps going after a miss, so a later small item can still fit.
        /// Example with limit 1000 and amounts 400, 700 and 300: 400 fits (total 400), 700 is
        /// reset, 300 fits (total 700). With limit 0, positive amounts never fit and no flag is
        /// reset. The method always returns true.
        /// </summary>
        public static bool gbSelectLimitItems(ClientInfo oClientInfo, int lBatchID)
        {
            string sFields;
            string sTables;
            string sQuery;
            string sOrderItem;
            decimal cMaxAmount;

            // Summe =0
            decimal cTotAmount = default(decimal);

            // Limit holen
            cMaxAmount = gcGetBatchLimit(oClientInfo, lBatchID);

            // Select nach
            sFields = "p.PosID,p.PaymentAmountInternal,o.DueDate";
            // The inner join leaves out positions whose open item no longer exists, so their flags
            // are not touched.
            sTables = "tdPaymentBatchPos p INNER JOIN tdOpenItemsCredMain o ON p.OpenItemID=o.OpenItemID";
            sQuery = "p.BatchID=" + lBatchID;
            // The earliest due date is considered first; among equal due dates the smaller
            // internal amount comes first.
            sOrderItem = "o.DueDate,p.PaymentAmountInternal";
            decimal cAmount;
            string sSQLStatement;

            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sQuery, "", sOrderItem);
            while (!oRs.EOF)
            {
                cAmount = oRs["PaymentAmountInternal"].cValue;

                // The internal-currency amount is compared, so positions in different currencies
                // add up on one scale. A fitting position is set to 1 whatever its earlier flag
                // was.
                if ((cAmount + cTotAmount) <= cMaxAmount)
                {
                    sSQLStatement = "UPDATE tdPaymentBatchPos SET ProcessFlag=1 WHERE PosID=" + oRs["PosID"].lValue;
                    DataMethods2.glDBExecute(oClientInfo, sSQLStatement);
                    cTotAmount += cAmount;
                }
                // Positions that do not fit a set limit are reset from 1 to 0.
                else if (cMaxAmount != 0)
                {
                    // Only positions currently at 1 are reset, so other flag values such as booked
                    // states are kept.
                    sSQLStatement = "UPDATE tdPaymentBatchPos SET ProcessFlag=0 WHERE ProcessFlag=1 AND PosID=" + oRs["PosID"].lValue;
                    DataMethods2.glDBExecute(oClientInfo, sSQLStatement);
                }

                oRs.MoveNext();
            }

            return true;
        }


        /// <summary>
        /// Replaces placeholders in a payment or booking text with data from the open item and its
        /// supplier: $1 open item number, $2 supplier number, $3 address matchcode, $4 supplier
        /// reference number, $5 cash discount with two decimals. The result is cut to 200
        /// characters. For OpenItemID 0 the text is returned unchanged and uncut. Example: "Rg $1 /
        /// $2" with item number R-100 and supplier number 7001 gives "Rg R-100 / 7001".
        /// </summary>
        private static string msReplaceText(ClientInfo oClientInfo, string sText, int lOpenItemID, decimal cCashDiscountAmount)
        {
            // Variablen für den Batchtext
            // $1=Belegnummer $2=Lieferantennummer $3=Matchcode
            string sValue;
            // The supplier ID found for $2 is reused for $3, so the open item is queried for it
            // only once.
            var iSupplierID = default(int);
            if (lOpenItemID == 0)
                return sText;
            else
            {
                if (StringFunctions.InStr(-1, sText, "$1", true) > 0)
                {
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID);
                    sText = StringFunctions.Replace(sText, "$1", sValue, true);
                }
                if (StringFunctions.InStr(-1, sText, "$2", true) > 0)
                {
                    iSupplierID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID);
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "SupplierNumber", "tdSuppliers", "SupplierID=" + iSupplierID);
                    sText = StringFunctions.Replace(sText, "$2", sValue, true);
                }
                if (StringFunctions.InStr(-1, sText, "$3", true) > 0)
                {
                    if (iSupplierID == 0)
                        iSupplierID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID);
                    int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSuppliers", "SupplierID=" + iSupplierID);
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID);
                    sText = StringFunctions.Replace(sText, "$3", sValue, true);
                }

                if (StringFunctions.InStr(-1, sText, "$4", true) > 0)
                {
                    sValue = DataMethods.gsGetDBValue(oClientInfo, "s.ReferenceNumber", "tdOpenItemsCredMain m inner join tdSuppliers s on m.SupplierID=s.SupplierID", "m.OpenItemID=" + lOpenItemID);
                    sText = StringFunctions.Replace(sText, "$4", sValue, true);
                }

                if (StringFunctions.InStr(0, sText, "$5", true) > 0)
                {
                    sValue = DataTypeFunctions.gsFormatNumber(cCashDiscountAmount, 2);
                    sText = StringFunctions.Replace(sText, "$5", sValue, true);
                }


                // The 200-character cut is applied after all replacements, so long looked-up
                // values can push the end of the text off.
                sText = StringFunctions.Left(sText, 200);

                return sText;
            }
        }

    }
}
