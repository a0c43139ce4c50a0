/*
 * Builds a batch of direct debit proposals from open customer items, run as a server process.
 * bOpenServerProcess creates a new batch row, or empties the positions of an existing one, and
 * stores its ID in the client value CreatedDebitAdviceProposalBatchID. bGetItemList and
 * bProcessItem read that ID and reload the proposal parameters saved with the batch. bGetItemList
 * selects the matching open items, and bProcessItem adds one batch position for each item.
 * bCloseServerProcess deletes a batch that got no positions and stores an OK or ERROR string in
 * CreatedDebitAdviceProposalsResult, while an optional maximum amount is carried from item to item
 * as a running remainder in DebitAdviceProposalBatchLimit.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
	public class CreateDebitAdviceProposal : IServerProcess
	{
		public enum wfEnumOrderDebitAdviceStates
		{
			DueDebitAdvices = 1,
			CashDiscount1 = 2,
			CashDiscount2 = 3
		}

		#region Parsers
		static bool ParseEnum(int lValue, ref wfEnumOrderDebitAdviceStates oResult, wfEnumOrderDebitAdviceStates oDefault = wfEnumOrderDebitAdviceStates.DueDebitAdvices)
		{
			try
			{
				if (Enum.IsDefined(oResult.GetType(), lValue))
					oResult = (wfEnumOrderDebitAdviceStates)lValue;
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




		#endregion

		/// <summary>
		/// The batch hooks do no work and report success.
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
		/// Prepares the batch that every later step reads through the client value
		/// CreatedDebitAdviceProposalBatchID.
		/// </summary>
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			string sBatchID = XmlFunctions.gsGetXMLText(sParams, "//BatchID", "");
			// A positive numeric BatchID reruns an existing batch: only its positions are deleted,
			// so its header and stored ProposalParams stay and are what later steps reload.
			if (DataTypeFunctions.IsNumeric(sBatchID) && DataTypeFunctions.glCInt(sBatchID) > 0)
			{
				DataMethods2.glDBDelete(oClientInfo, "tdDebitAdviceBatchPos", "BatchID=" + sBatchID);
				ClientValues.gbSetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", DataTypeFunctions.glCInt(sBatchID));
			}
			else
			{
				DebitAdviceProposalParams oParam = new DebitAdviceProposalParams(oClientInfo,sParams);
				int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdDebitAdviceBatches");
				PublicEnums.wfEnumBatchStates nBatchState = PublicEnums.wfEnumBatchStates.Created;

				string sBatchNo = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "DebitAdviceBatches");
				string sBatchDesc = User.gsGetUserDesc(oClientInfo);
				// Example description: the user text, then " / " and today's short date, then " /
				// CHF" when a currency filter was given.
				sBatchDesc = sBatchDesc + " / " + DateTime.Now.ToShortDateString();
				if (oParam.sCurrUnit.Length > 0)
					sBatchDesc = sBatchDesc + " / " + oParam.sCurrUnit;

				DynamicObject oDO = new DynamicObject();
				oDO.set_Prop("BatchID", lBatchID);
				oDO.set_Prop("BatchDesc", sBatchDesc);
				oDO.set_Prop("BatchNumber", sBatchNo);
				oDO.set_Prop("BankAccountID", oParam.lBankAccountID);
				oDO.set_Prop("DivisionNumber", oClientInfo.oClientProperties.lDivisionNr);
				oDO.set_Prop("CreationDate", DateTime.Now);
				oDO.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
				oDO.set_Prop("BatchState", DataTypeFunctions.glCInt(nBatchState));
				oDO.set_Prop("BookingDate", oParam.dtBookingDate);
				oDO.set_Prop("DueDate", oParam.dtDueDate);
				oDO.set_Prop("DueToDate", oParam.dtDueToDate);

				// The whole parameter string is kept on the batch so that bGetItemList and
				// bProcessItem can rebuild DebitAdviceProposalParams from the batch ID alone.
				oDO.set_Prop("ProposalParams", sParams);
				oDO.set_Prop("SEPAAdviceType", oParam.lSEPAAdviceType);
				oDO.set_Prop("SEPASequenceType", oParam.lSEPASequenceType);
				// If the insert fails, 0 is stored, and bCloseServerProcess turns that into an
				// ERROR result.
				if (PaymentProposalTools.bInsertDynamicObject(oClientInfo, oDO, "tdDebitAdviceBatches"))
					ClientValues.gbSetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", lBatchID);
				else
					ClientValues.gbSetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", 0);
			}
			// Clears the result so that nothing from an earlier run can be read before
			// bCloseServerProcess sets a new one.
			ClientValues.gbClearClientValue(oClientInfo, "CreatedDebitAdviceProposalsResult");
			return true;
		}

		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			string sResult;
			sResult = "OK";
			// Results use "$;$" as separator, for example "OK$;$57" or "ERROR$;$" followed by a
			// message.
			int lBatchID = ClientValues.glGetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", 0);
			if (lBatchID > 0)
			{
				// A batch that ended with no positions is deleted, so an empty proposal leaves no
				// header row.
				if (DataMethods.glGetDBCount(oClientInfo, "tdDebitAdviceBatchPos", "BatchID=" + lBatchID.ToString()) > 0)
					sResult = "OK$;$" + lBatchID.ToString();
				else
				{
					DataMethods2.glDBDelete(oClientInfo, "tdDebitAdviceBatches", "BatchID=" + lBatchID.ToString());
					sResult = "ERROR$;$Es konnten keine passenden Vorschläge ermittelt werden.";
				}
			}
			else
				sResult = "ERROR$;$Vorschlag konnte nicht erzeugt werden";

			ClientValues.gbSetClientValue(oClientInfo, "CreatedDebitAdviceProposalsResult", sResult);
			return true;
		}

		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			FastString oList = new FastString();
			string msWhere = "";
			string msTables;
			int lBatchID = ClientValues.glGetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", 0);
			FastRecordset oFrs;
			bool bFirst = false;
			System.DateTime dtDate;
			string sDateClause;
			// Parameters come from the stored batch row, not from sParams.
			DebitAdviceProposalParams oParam = new DebitAdviceProposalParams(oClientInfo, lBatchID);
			if (!oParam.bValid)
				return false;
			// The third argument says whether a bound was given, so an empty From or To leaves
			// that side of the customer range open.
			msWhere = DataTools.gsClauseAnd(msWhere, " s.CustomerNumber>=" + DataTools.gsStr2Sql(oParam.sCustomerFrom), oParam.sCustomerFrom.bIsNotNullOrEmpty());
			msWhere = DataTools.gsClauseAnd(msWhere, " s.CustomerNumber<=" + DataTools.gsStr2Sql(oParam.sCustomerTo), oParam.sCustomerTo.bIsNotNullOrEmpty());
			if (oParam.bSubGroups)
			{
				string sTree;
				// With subgroups, the group's tree path is matched as a prefix, so the chosen
				// group and every group whose tree starts with it are included.
				sTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + oParam.sCustomerGroup.gs2Sql());
				if (sTree.bIsNotNullOrEmpty())
					msWhere = DataTools.gsClauseAnd(msWhere, " s.CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE CustomerGroup IN " + " (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sTree + "%").gs2Sql() + "))");
				else
					msWhere = DataTools.gsClauseAnd(msWhere, " s.CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE CustomerGroup " + DataTools.gsStr2SqlClause(oParam.sCustomerGroup) + ")", oParam.sCustomerGroup.bIsNotNullOrEmpty());
			}
			else
				msWhere = DataTools.gsClauseAnd(msWhere, " s.CustomerID IN (SELECT Customerid FROM tdCustomers WHERE CustomerGroup " + DataTools.gsStr2SqlClause(oParam.sCustomerGroup) + ")", oParam.sCustomerGroup.bIsNotNullOrEmpty());
			msWhere = DataTools.gsClauseAnd(msWhere, "	oi.CurrUnit= " + DataTools.gsStr2Sql(oParam.sCurrUnit), oParam.sCurrUnit.bIsNotNullOrEmpty());
			msWhere = DataTools.gsClauseAnd(msWhere, "	oi.CollectionType= " + DataTools.gsStr2Sql(oParam.sCollectionType), oParam.sCollectionType.bIsNotNullOrEmpty());
			// Only open items that are neither completed nor waiting are proposed.
			msWhere = DataTools.gsClauseAnd(msWhere, " oi.Completed=0");
			msWhere = DataTools.gsClauseAnd(msWhere, " oi.WaitState=0");
			if (!oParam.bAllDivisions)
				msWhere = DataTools.gsClauseAnd(msWhere, " oi.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

			// Drops open items that already sit in a position of any batch whose OpenItemChanged
			// is 0; because a rerun deleted its own positions first, that batch's items qualify
			// again.
			msWhere = DataTools.gsClauseAnd(msWhere, " NOT EXISTS " + " (SELECT pb.BatchID " + " FROM tdDebitAdviceBatches pb " + " INNER JOIN tdDebitAdviceBatchPos pbp ON pb.BatchID=pbp.BatchID " + " WHERE pbp.OpenItemID=oi.OpenItemID AND OpenItemChanged=0 )");
			// An invalid due date stops the list with a translated error and false.
			if (!DataTypeFunctions.gbDate(oParam.dtDueDate))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ungültige Datumsangabe."));
				return false;
			}
			// The cutoff is DueToDate when it is valid and DueDate otherwise; for example, a due
			// date of the 5th with no DueToDate gives a cutoff of the 5th.
			if (!DataTypeFunctions.gbDate(oParam.dtDueToDate))
				dtDate = oParam.dtDueDate;
			else
				dtDate = oParam.dtDueToDate;

			// With wfDiscount1, an item due on the 30th but with a 2% first discount date on the
			// 3rd is picked for a cutoff of the 5th; wfDiscount2 also accepts the second discount
			// date, and the default uses only DueDate.
			switch (DebitAdviceBaseData.lDateMethod(oClientInfo))
			{
				case wfEnumDebitAdviceDateMethod.wfDiscount1:
					sDateClause = " ( (oi.DueDateCashDiscount1<=" + DataTools.gsDate2Sql(dtDate) + " AND " + " oi.CashDiscountPercentage1>0) " + " OR " + " (oi.DueDate<=" + DataTools.gsDate2Sql(dtDate) + ") )";
					break;
				case wfEnumDebitAdviceDateMethod.wfDiscount2:
					sDateClause = " ( (oi.DueDateCashDiscount2<=" + DataTools.gsDate2Sql(dtDate) + " AND " + " oi.CashDiscountPercentage2>0) " + " OR " + " (oi.DueDateCashDiscount1<=" + DataTools.gsDate2Sql(dtDate) + " AND " + " oi.CashDiscountPercentage1>0) " + " OR " + " (oi.DueDate<=" + DataTools.gsDate2Sql(dtDate) + ") )";
					break;
				default:
					sDateClause = " oi.DueDate<=" + DataTools.gsDate2Sql(dtDate);
					break;
			}
			msWhere = DataTools.gsClauseAnd(msWhere, sDateClause);
			// Only collection types with DebitAdviceAllowed=-1 qualify.
			msWhere = DataTools.gsClauseAnd(msWhere, "oi.CollectionType IN (SELECT CollectionTypeID FROM tdCollectionTypes WHERE DebitAdviceAllowed=-1)");
			// restriction by SEPA
			var bankClause = "EXISTS(SELECT 1 FROM tdBankData b WHERE (b.BankCollection=-1 AND b.DefaultBank=-1 "
				+ "AND (BankDataID=oi.OPBankDataID OR CustomerID=s.CustomerID)";
			// The base clause needs a default collecting bank record of the customer or of the
			// item's bank data; type 1 narrows it to SEPAAdviceType 1, other values besides 0 to
			// 0, 2 or NULL, and a sequence type above -1 adds that filter too.
			switch (oParam.lSEPAAdviceType)
			{
				case 0:
				{
					// For advice type 0, a bank record is required only when a sequence type is
					// set; otherwise the clause is cleared and no bank condition is added.
					if (oParam.lSEPASequenceType > -1)
						bankClause += " AND b.SEPASequenceType=" + oParam.lSEPASequenceType + "))";
					else
						bankClause = string.Empty;
				}
				break;
				case 1:
				{
					bankClause += " AND b.SEPAAdviceType=1";
					if (oParam.lSEPASequenceType > -1)
						bankClause += " AND b.SEPASequenceType=" + oParam.lSEPASequenceType;
					bankClause += "))";
				}
				break;
				default:
				{
					bankClause += " AND (b.SEPAAdviceType=0 OR b.SEPAAdviceType=2 OR b.SEPAAdviceType IS NULL)";
					if (oParam.lSEPASequenceType > -1)
						bankClause += " AND b.SEPASequenceType=" + oParam.lSEPASequenceType;
					bankClause += "))";
				}
				break;
			}
			msWhere = msWhere.gsClauseAnd(bankClause);

			msTables = "tdOpenItemsDebtMain oi " + "INNER JOIN tdCustomers s ON oi.CustomerID=s.CustomerID";

			oFrs = DataMethods.gfrsGetFastRecordset(oClientInfo, "oi.OpenItemID", msTables, msWhere);
			// bFirst turns true after the first ID, so a separator goes only between IDs, as in
			// "17;42;58".
			while (!oFrs.EOF)
			{
				if (bFirst)
					oList.bAppend(";");
				bFirst = true;
				oList.bAppend(oFrs[0].lValue);
				oFrs.MoveNext();
			}
			sItemList = oList.sString;
			// The running limit is seeded with MaxAmount only when items were found and a nonzero
			// maximum was set.
			if (!string.IsNullOrEmpty(sItemList))
				if (oParam.cMaxAmount != 0)
					ClientValues.gbSetClientValue(oClientInfo, "DebitAdviceProposalBatchLimit", oParam.cMaxAmount);
			return true;
		}


		/// <summary>
		/// Adds one batch position for an open item; it returns true for skipped items, so the run
		/// goes on, and false only when the batch parameters are invalid.
		/// </summary>
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			Recordset oRs;
			int lItemID = DataTypeFunctions.glCInt(sItemID);
			int lBatchID = ClientValues.glGetClientValue(oClientInfo, "CreatedDebitAdviceProposalBatchID", 0);
			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsDebtMain", "OpenItemID=" + lItemID.ToString(), "", "");

			decimal cOpenItemAmount;
			decimal cDebitAdviceAmount;
			decimal cCashDiscountAmount;
			decimal cDebitAdviceAmountCurrency;
			decimal cCashDiscountAmountCurrency;
			decimal cDiscount;
			string sCurrUnit;

			// An item that no longer exists is skipped.
			if (oRs.EOF)
				return true;

			DebitAdviceProposalParams oParam = new DebitAdviceProposalParams(oClientInfo, lBatchID);
			if (!oParam.bValid)
				return false;

			sCurrUnit = oRs["CurrUnit"].sValue;
			// For example, 1000 invoiced, 200 paid and 0 discount give an open amount of 800;
			// items with nothing open are skipped without a position.
			cOpenItemAmount = oRs["SumInvoiced"].cValue - oRs["SumPayed"].cValue - oRs["SumCashDiscount"].cValue;
			if (cOpenItemAmount == 0)
				return true;

			// The discount date is the parameter DueDate, not the DueToDate cutoff used for
			// selection.
			System.DateTime dtDiscountDate = oParam.dtDueDate;
			cDiscount = 0;

			// lDiscountMethod is a separate setting from lDateMethod; the fixed methods take their
			// percentage whatever the date, and the default takes discount 1 if DueDate is not
			// after its date, else discount 2, else none.
			switch (DebitAdviceBaseData.lDiscountMethod(oClientInfo))
			{
				case wfEnumDebitAdviceDateMethod.wfDiscount1:
					cDiscount = oRs["CashDiscountPercentage1"].cValue;
					break;
				case wfEnumDebitAdviceDateMethod.wfDiscount2:
					cDiscount = oRs["CashDiscountPercentage2"].cValue;
					break;
				default:
					if (dtDiscountDate <= oRs["DueDateCashDiscount1"].dtValue)
						cDiscount = oRs["CashDiscountPercentage1"].cValue;
					else if (dtDiscountDate <= oRs["DueDateCashDiscount2"].dtValue)
						cDiscount = oRs["CashDiscountPercentage2"].cValue;
					break;
			}
			// Skonto ermitteln
			decimal cCashDiscountableFactor = 1m;   // skontofähige Rechnungen hundertprozentig skontieren
			// Only the discountable share gets the discount: 800 open with 500 of 1000 invoiced
			// discountable and 2% gives 800 × 0.5 × 2 / 100 = 8, so 792 is debited.
			if (cDiscount != 0 && oRs["HasSumCashDiscountable"].bValue)
			{
				if (oRs["SumInvoiced"].cValue != 0)
					cCashDiscountableFactor = oRs["SumInvoicedCashDiscountable"].cValue / oRs["SumInvoiced"].cValue;
			}
			cCashDiscountAmount = Currencies.gcCurrRound(oClientInfo, cOpenItemAmount * cCashDiscountableFactor * cDiscount / 100, sCurrUnit);
			cDebitAdviceAmount = cOpenItemAmount - cCashDiscountAmount;
			// Both amounts are converted at today's rate, and the converted debit amount is what
			// counts against the limit.
			cDebitAdviceAmountCurrency = Currencies.gcCurrConvert(oClientInfo, cDebitAdviceAmount, DateTime.Today, sCurrUnit, 0, "", 0, true);
			cCashDiscountAmountCurrency = Currencies.gcCurrConvert(oClientInfo, cCashDiscountAmount, DateTime.Today, sCurrUnit, 0, "", 0, true);
			int lPosID = DebitAdviceProposalTools.glAddOP(oClientInfo, lBatchID,
				lItemID, 0,
				oRs["CustomerID"].lValue, oParam.sDebitAdviceDesc,
				oParam.sBookingText, "",
				cDebitAdviceAmount, cCashDiscountAmount,
				cDebitAdviceAmountCurrency, cCashDiscountAmountCurrency,
				sCurrUnit, 0, 0);

			// Positions that exceed the limit, or whose open amount is not positive, stay in the
			// batch but get ProcessFlag=0.
			if (lPosID > 0)
			{
				int lResult = 1;
				if (cOpenItemAmount > 0)
				{
					if (oParam.cMaxAmount != 0)
					{
						decimal cAmountLimit = ClientValues.gcGetClientValue(oClientInfo, "DebitAdviceProposalBatchLimit", 0m);
						if (cAmountLimit <= 0)
							lResult = 0;
						else
						{
							// With a remaining limit of 1000, items of 600, 500 and 300 leave 400,
							// then flag the 500 without lowering the limit, then leave 100.
							cAmountLimit = cAmountLimit - cDebitAdviceAmountCurrency;
							if (cAmountLimit < 0)
								lResult = 0;
							else
								ClientValues.gbSetClientValue(oClientInfo, "DebitAdviceProposalBatchLimit", cAmountLimit);
						}
					}
				}
				else
					lResult = 0;
				if (lResult == 0)
					DataMethods2.glDBUpdate(oClientInfo, "tdDebitAdviceBatchPos", "ProcessFlag=0", "PosID=" + lPosID.ToString());
			}
			return true;
		}

	}
}
