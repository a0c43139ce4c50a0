/*
 * Builds a supplier payment proposal as a server process. bOpenServerProcess reuses the batch
 * named by BatchID in the XML parameters or inserts a new tdPaymentBatches row, bGetItemList
 * selects matching unpaid creditor open items, bProcessItem turns each selected item into a batch
 * position, and bCloseServerProcess reports the outcome. The steps share state only through client
 * values: CreatedPaymentProposalBatchID carries the batch ID from the opening step to every later
 * step, PaymentProposalBatchLimit holds the remaining amount budget while items are processed, and
 * CreatedPaymentProposalsResult receives the final message. The opening step has to run first
 * because every later step reads the batch ID it stores.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
    public class CreatePaymentProposal : IServerProcess
    {
        public enum wfEnumOrderPaymentStates
        {
            DuePayments = 1,
            CashDiscount1 = 2,
            CashDiscount2 = 3,
        }
        #region IServerProcess
        /// <summary>
        /// The batch open and close hooks do no work and always report success.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Prepares the batch that the proposal is written to. A positive numeric BatchID in
        /// sParams selects an existing batch, and its positions are deleted so that this run
        /// refills it. Any other value creates a new batch header from the parameters. In both
        /// cases the batch ID, or 0 if the insert failed, is stored for the later steps, and any
        /// result left by an earlier run is cleared.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            string sBatchID = XmlFunctions.gsGetXMLText(sParams, "//BatchID");

            if (DataTypeFunctions.IsNumeric(sBatchID) && int.TryParse(sBatchID, out int lBatchID) && lBatchID > 0)
            {
                // Removing the old positions also makes their open items eligible again, because
                // bGetItemList skips items that are already listed in a batch position.
                DataMethods2.glDBDelete(oClientInfo, "tdPaymentBatchPos", "BatchID="+lBatchID);
                ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", lBatchID);
            }
            else
            {
                var oProposalParams = new ProposalParams(oClientInfo, sParams);
                lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentBatches");
                string sBatchNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "PaymentBatches");

                PublicEnums.wfEnumBatchStates oBatchState = PublicEnums.wfEnumBatchStates.Created;
                string sBatchDesc = User.gsGetUserDesc(oClientInfo);
                // The description joins the user description, the short date and, when a currency
                // filter is set, the currency with " / ", for example "<user> / <date> / EUR".
                sBatchDesc = sBatchDesc + " / " + DateTime.Now.ToShortDateString();
                if (oProposalParams.sCurrUnit.Length > 0)
                    sBatchDesc = sBatchDesc + " / " + oProposalParams.sCurrUnit;

                DynamicObject oBatch = new DynamicObject();
                oBatch.set_Prop("BatchID", lBatchID);
                oBatch.set_Prop("BatchDesc", sBatchDesc);
                oBatch.set_Prop("BatchNumber", sBatchNumber);
                oBatch.set_Prop("BankAccountID", oProposalParams.lBankAccountID);
                oBatch.set_Prop("DivisionNumber", oClientInfo.oClientProperties.lDivisionNr);
                oBatch.set_Prop("CreationDate", DateTime.Now);
                oBatch.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
                oBatch.set_Prop("BatchState", DataTypeFunctions.glCInt(oBatchState));
                oBatch.set_Prop("BookingDate", oProposalParams.dtBookingDate);
                oBatch.set_Prop("DueDate", oProposalParams.dtDueDate);
                // The raw parameter XML is kept with the batch. Later steps construct
                // ProposalParams from the batch ID, not from sParams.
                oBatch.set_Prop("ProposalParams", sParams);

                // A failed insert stores 0 as the batch ID, which bCloseServerProcess then reports
                // as an error.
                if (PaymentProposalTools.bInsertDynamicObject(oClientInfo, oBatch, "tdPaymentBatches"))
                    ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", lBatchID);
                else
                    ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", 0);
            }

            ClientValues.gbClearClientValue(oClientInfo, "CreatedPaymentProposalsResult");

            return true;
        }
        /// <summary>
        /// Writes the outcome to CreatedPaymentProposalsResult as a status and a text separated by
        /// "$;$", and always returns true.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            string sResult;
            int lBatchID = ClientValues.glGetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", 0);

            if (lBatchID > 0)
            {
                // A batch without positions counts as an empty proposal, so its header is deleted
                // and an error message is stored instead of the ID.
                if (DataMethods.glGetDBCount(oClientInfo, "tdPaymentBatchPos", "BatchID=" + lBatchID) > 0)
                {
                    // On success the text part is the batch ID, for example "OK$;$42". An
                    // after-event for CreatePaymentProposal/CloseServerProcess is then raised with
                    // the batch ID and the parameters.
                    sResult = "OK$;$" + lBatchID.ToString();
                    // Information an User OE weiterleiten
                    DynamicObject oProposalParams = new DynamicObject();
                    oProposalParams.set_Prop("BatchID", lBatchID);
                    oProposalParams.set_Prop("Params", sParams);
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "CreatePaymentProposal", "CloseServerProcess", "", oProposalParams);
                }
                else
                {
                    DataMethods2.glDBDelete(oClientInfo, "tdPaymentBatches", "BatchID=" + lBatchID);
                    sResult = "ERROR$;$Es konnten keine passenden Vorschläge ermittelt werden.";
                }
            }
            else
                sResult = "ERROR$;$Vorschlag konnte nicht erzeugt werden";

            ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentProposalsResult", sResult);

            return true;
        }
        /// <summary>
        /// Returns in sItemList the OpenItemIDs to process, separated by ";" and ordered by
        /// supplier and due date. The list comes from one SQL filter over tdOpenItemsCredMain
        /// joined to tdSuppliers. Returns false when the batch parameters are invalid or no usable
        /// date is given.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            int lBatchID = ClientValues.glGetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", 0);
            var oProposalParams = new ProposalParams(oClientInfo, lBatchID);

            if (!oProposalParams.bValid)
                return false;

            string sClause = string.Empty;
            // Each bound of the supplier number range is added only when it is set, so either end
            // can stay open.
            sClause = sClause.gsClauseAnd("s.SupplierNumber>=" + oProposalParams.sSupplierFrom.gsStr2Sql(), oProposalParams.sSupplierFrom.bIsNotNullOrEmpty());
            sClause = sClause.gsClauseAnd("s.SupplierNumber<=" + oProposalParams.sSupplierTo.gsStr2Sql(), oProposalParams.sSupplierTo.bIsNotNullOrEmpty());
            // With subgroups on, the group's SupplierGroupTree value is used as a LIKE prefix, so
            // every group whose tree starts with it is included. If the group has no tree value,
            // or subgroups are off, only suppliers in the named group match. No group filter is
            // added when the name is empty.
            if (oProposalParams.bSubGroups)
            {
                string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + oProposalParams.sSupplierGroup.gs2Sql());
                if (sGroupTree.bIsNotNullOrEmpty())
                    sClause = sClause.gsClauseAnd("s.SupplierID IN (SELECT SupplierID FROM tdSuppliers WHERE SupplierGroup IN "
                                                        + " (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sGroupTree + "%").gs2Sql()
                                                        + "))");
                else
                    sClause = sClause.gsClauseAnd("s.SupplierID IN (SELECT SupplierID FROM tdSuppliers WHERE SupplierGroup " + DataTools.gsStr2SqlClause(oProposalParams.sSupplierGroup) + ")", oProposalParams.sSupplierGroup.bIsNotNullOrEmpty());
            }
            else
                sClause = sClause.gsClauseAnd("s.SupplierID IN (SELECT supplierid FROM tdSuppliers WHERE SupplierGroup " + DataTools.gsStr2SqlClause(oProposalParams.sSupplierGroup) + ")", oProposalParams.sSupplierGroup.bIsNotNullOrEmpty());
            sClause = sClause.gsClauseAnd("oi.CurrUnit= " + oProposalParams.sCurrUnit.gsStr2Sql(), oProposalParams.sCurrUnit.bIsNotNullOrEmpty());
            sClause = sClause.gsClauseAnd("oi.CollectionType= " + oProposalParams.sCollectionType.gsStr2Sql(), oProposalParams.sCollectionType.bIsNotNullOrEmpty());
            // Only items not marked completed are considered. The division filter and the
            // wait-state filter are dropped when the parameters allow all divisions or waiting
            // items.
            sClause = sClause.gsClauseAnd("oi.Completed=0");
            if (!oProposalParams.bAllDivisions)
                sClause = sClause.gsClauseAnd("oi.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            if (!oProposalParams.bIncludeWaitState)
                sClause = sClause.gsClauseAnd("oi.WaitState=0");

            // Excludes any item that appears in a batch position with OpenItemChanged=0, so the
            // same item is not proposed twice.
            sClause = sClause.gsClauseAnd("NOT EXISTS (" +
                " SELECT pb.BatchID" +
                " FROM tdPaymentBatches pb" +
                " INNER JOIN tdPaymentBatchPos pbp ON pb.BatchID=pbp.BatchID" +
                " WHERE pbp.OpenItemID=oi.OpenItemID AND OpenItemChanged=0 )");


            // The cutoff date is the next payment date, or else the due date, which is then also
            // copied into dtNextPayment. If neither is a valid date, a translated error is added
            // and no list is built.
            DateTime dtDue;
            if (DataTypeFunctions.gbDate(oProposalParams.dtNextPayment))
                dtDue = oProposalParams.dtNextPayment;
            else if (DataTypeFunctions.gbDate(oProposalParams.dtDueDate))
            {
                dtDue = oProposalParams.dtDueDate;
                oProposalParams.dtNextPayment= oProposalParams.dtDueDate;
            }
            else
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ungültige Datumsangabe."));
                return false;
            }

            int lPreliminaryLeadTime = PaymentBaseData.lPreliminaryLeadTime(oClientInfo);
            // The lead time extends the cutoff. With the next payment on the 10th and a lead time
            // of 3 days, items due up to the 13th are selected.
            dtDue = dtDue.AddDays(lPreliminaryLeadTime);

            PublicEnums.wfEnumPaymentProposalTypes oPaymentProposalType = PaymentBaseData.oPaymentProposalType(oClientInfo);
            // For the cash-discount proposal types, an item also qualifies when a discount level
            // with a positive percentage expires by the cutoff. Otherwise only the due date
            // counts.
            if (oPaymentProposalType == PublicEnums.wfEnumPaymentProposalTypes.AtCashDiscountDate
                || oPaymentProposalType == PublicEnums.wfEnumPaymentProposalTypes.AtCashDiscountOrWhenDue)
                sClause = sClause.gsClauseAnd("((oi.CashDiscountPercentage1>0 AND oi.DueDateCashDiscount1<=" + dtDue.gsDate2Sql()
                    + ") OR "
                    + " (oi.CashDiscountPercentage2>0 AND oi.DueDateCashDiscount2<=" + dtDue.gsDate2Sql()
                    + ") OR "
                    + " (oi.DueDate<=" + dtDue.gsDate2Sql()
                    + "))");
            else
                sClause = sClause.gsClauseAnd("oi.DueDate<=" + dtDue.gsDate2Sql());

            // Only collection types whose PaymentAllowed flag equals -1 are payable.
            sClause = sClause.gsClauseAnd("oi.CollectionType IN (SELECT CollectionTypeID FROM tdCollectionTypes WHERE PaymentAllowed=-1)");

            string sCommand = "tdOpenItemsCredMain oi INNER JOIN tdSuppliers s ON oi.SupplierID=s.SupplierID";
            FastRecordset ofsItems = DataMethods.gfrsGetFastRecordset(oClientInfo, "oi.OpenItemID", sCommand, sClause, "", "oi.SupplierID,oi.DueDate");
            var oItems = new FastString();
            // The separator goes before every ID except the first, giving for example "11;12;15".
            bool bFirst = false;
            while (!ofsItems.EOF)
            {
                if (bFirst)
                    oItems.bAppend(";");
                bFirst = true;
                oItems.bAppend(ofsItems[0].lValue);
                ofsItems.MoveNext();
            }

            sItemList = oItems.sString;

            // The amount budget for bProcessItem is seeded from cMaxAmount only when items were
            // found and a limit is set. With cMaxAmount at 0, positions are never capped.
            if (!string.IsNullOrEmpty(sItemList))
                if(oProposalParams.cMaxAmount != 0)
                    ClientValues.gbSetClientValue(oClientInfo, "PaymentProposalBatchLimit", oProposalParams.cMaxAmount);

            return true;
        }

        /// <summary>
        /// Adds one batch position for the open item sItemID, holding the amount still to pay and
        /// any cash discount, both in the item currency and converted for today. Returns true
        /// without adding a position when the item is gone, nothing is open, or the proposal type
        /// defers the item. Returns false only when the batch parameters are invalid.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            //lItemID= OpenItemID der Offenen Posten
            int lOpenItemID = DataTypeFunctions.glCInt(sItemID);
            var orsItem = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsCredMain", "OpenItemID=" + lOpenItemID.ToString());
            if (orsItem.EOF)
                return true;

            int lBatchID = ClientValues.glGetClientValue(oClientInfo, "CreatedPaymentProposalBatchID", 0);
            var oProposalParams = new ProposalParams(oClientInfo, lBatchID);
            if (!oProposalParams.bValid)
                return false;

            string sCurrUnit = orsItem["CurrUnit"].sValue;


            decimal cToPayAmount;        // offener Betrag
            decimal cCashDiscountAmount; // Skonto-Betrag
            decimal cCashDiscountPercentage;

            cCashDiscountPercentage = 0;

            // The discount level is judged at the parameters' due date, falling back to the next
            // payment date. A missing next payment date in turn falls back to that base date.
            DateTime dtBaseDate = oProposalParams.dtDueDate;
            if (!DataTypeFunctions.gbDate(dtBaseDate))
                dtBaseDate = oProposalParams.dtNextPayment;

            if (!DataTypeFunctions.gbDate(oProposalParams.dtNextPayment))
                oProposalParams.dtNextPayment = dtBaseDate;

            decimal cAmount = orsItem["SumPayed"].cValue;

            // Amounts already paid out through positions with ProcessFlag 2 count as paid when
            // they exceed SumPayed.
            var cProcessedAmount = DataMethods.gcGetDBValue(oClientInfo, "SUM(PaymentAmount)", "tdPaymentBatchPos", "ProcessFlag=2 AND OpenItemID=" + lOpenItemID.ToString(), 0);
            if (cProcessedAmount != 0 && cProcessedAmount > cAmount)
                cAmount = cProcessedAmount;

            // Example: invoiced 1000, paid 200 and discount taken 0 leave 800 open. A zero balance
            // means no position is added.
            cToPayAmount = orsItem["SumInvoiced"].cValue - cAmount - orsItem["SumCashDiscount"].cValue;
            if (cToPayAmount == 0)
                return true;


            PublicEnums.wfEnumCashDiscountDeductions oCashDiscountDeduction = PaymentBaseData.oCashDiscountDeduction(oClientInfo);
            decimal cPercentaceShareOfCashDiscountAmount = 1m;
            // With deduction Generally, the first discount level always applies. Otherwise the
            // base date, moved back by the configured cash discount days under NumberOfDays, picks
            // level 1 or level 2 by their deadlines, or no discount once both have passed.
            if (oCashDiscountDeduction == PublicEnums.wfEnumCashDiscountDeductions.Generally)
                cCashDiscountPercentage = orsItem["CashDiscountPercentage1"].cValue;
            else
            {
                if (oCashDiscountDeduction == PublicEnums.wfEnumCashDiscountDeductions.NumberOfDays)
                    dtBaseDate = dtBaseDate.AddDays(-PaymentBaseData.lCashDiscountDays(oClientInfo));
                if (dtBaseDate <= orsItem["DueDateCashDiscount1"].dtValue)
                    cCashDiscountPercentage = orsItem["CashDiscountPercentage1"].cValue;
                else if (dtBaseDate <= orsItem["DueDateCashDiscount2"].dtValue)
                    cCashDiscountPercentage = orsItem["CashDiscountPercentage2"].cValue;
            }

            PublicEnums.wfEnumPaymentProposalTypes oPaymentProposalType = PaymentBaseData.oPaymentProposalType(oClientInfo);
            // For the pay-at-discount-or-due type, an item whose next deadline still lies beyond
            // the next payment date plus the lead time is left for a later run. After level 1 has
            // passed it waits for level 2, and after both have passed it waits for the due date.
            if (oPaymentProposalType == PublicEnums.wfEnumPaymentProposalTypes.AtCashDiscountOrWhenDue)
            {
                int lPreliminaryLeadTime = PaymentBaseData.lPreliminaryLeadTime(oClientInfo);

                DateTime dtPaymentPlusPreLeadTime = oProposalParams.dtNextPayment.AddDays(lPreliminaryLeadTime);
                DateTime dtDiscountDate1 = orsItem["DueDateCashDiscount1"].dtValue;
                DateTime dtDiscountDate2 = orsItem["DueDateCashDiscount2"].dtValue;
                DateTime dtDueDate = orsItem["DueDate"].dtValue;

                if (dtBaseDate > dtDiscountDate1
                    && dtDiscountDate2 > dtPaymentPlusPreLeadTime)
                {
                    // Zahlung wird bei der 2. Skontostufe oder der Fälligkeit täglich angemahnt
                    return true;
                }
                else
                {
                    if (dtBaseDate > dtDiscountDate1
                        && dtBaseDate > dtDiscountDate2
                        && dtDueDate > dtPaymentPlusPreLeadTime)
                    {
                        // Zahlung wird bei der Fälligkeit täglich angemahnt

                        return true;
                    }

                }
            }


            // Only the discountable share of the invoice earns a discount. With 800 open, 500 of
            // 1000 discountable and 2 percent, the discount is 800 × 0.5 × 2 / 100 = 8, rounded
            // for the currency, which leaves 792 to pay.
            if (cCashDiscountPercentage != 0 && orsItem["HasSumCashDiscountable"].bValue)
            {
                if (orsItem["SumInvoiced"].cValue != 0)
                    cPercentaceShareOfCashDiscountAmount = orsItem["SumInvoicedCashDiscountable"].cValue / orsItem["SumInvoiced"].cValue;
            }

            cCashDiscountAmount = Currencies.gcCurrRound(oClientInfo, cToPayAmount * cPercentaceShareOfCashDiscountAmount * cCashDiscountPercentage / 100, sCurrUnit);
            cToPayAmount = cToPayAmount - cCashDiscountAmount;

            // Betrag in die Kurswährung umrechnen
            decimal cConvertedAmount = Currencies.gcCurrConvert(oClientInfo, cToPayAmount, DateTime.Today, sCurrUnit, 0, "");
            decimal cConvertedCashDiscount = Currencies.gcCurrConvert(oClientInfo, cCashDiscountAmount, DateTime.Today, sCurrUnit, 0, "");

            int lPosID = PaymentProposalTools.glAddOP(oClientInfo, lBatchID, lOpenItemID, 0,
                    orsItem["SupplierID"].lValue, oProposalParams.sAdviceDesc, oProposalParams.sBookingText, "",
                    cToPayAmount, cCashDiscountAmount, cConvertedAmount, cConvertedCashDiscount, sCurrUnit, 0, 0);

            // A position stays active (lAct 1) unless its gross amount is not positive or the
            // budget cannot cover its converted amount. Inactive positions are set to ProcessFlag
            // 0.
            if (lPosID != 0)
            {
                int lAct = 1;
                if (cToPayAmount + cCashDiscountAmount > 0)
                {
                    if (oProposalParams.cMaxAmount != 0)
                    {
                        // The budget is drawn down item by item. With 1000 left, an item of 792
                        // leaves 208. A following item of 300 would go below zero, so it is
                        // deactivated, and the 208 stays available for smaller items.
                        decimal cLimit = ClientValues.gcGetClientValue(oClientInfo, "PaymentProposalBatchLimit", 0);
                        if (cLimit <= 0)
                            lAct = 0;
                        else
                        {
                            cLimit -= cConvertedAmount;
                            if (cLimit < 0)
                                lAct = 0;
                            else
                                ClientValues.gbSetClientValue(oClientInfo, "PaymentProposalBatchLimit", cLimit);
                        }
                    }
                }
                else
                    lAct = 0;

                if (lAct == 0)
                    DataMethods2.glDBUpdate(oClientInfo, "tdPaymentBatchPos", "ProcessFlag=0", "PosID=" + lPosID.ToString());

            }

            return true;
        }
        #endregion

        /// <summary>
        /// Sets oResult to the enum member whose value is lValue, or to oDefault when no member has
        /// that value. Returns false only if the check throws.
        /// </summary>
        private static bool ParseEnum(int lValue, ref wfEnumOrderPaymentStates oResult, wfEnumOrderPaymentStates oDefault = wfEnumOrderPaymentStates.DuePayments)
        {
            try
            {
                if ((oResult).GetType().IsEnumDefined(lValue))
                    oResult = (wfEnumOrderPaymentStates)lValue;
                else
                    oResult = oDefault;

                return true;
            }
            catch
            {
                oResult = oDefault;
                return false;
            }
        }
    }
}
