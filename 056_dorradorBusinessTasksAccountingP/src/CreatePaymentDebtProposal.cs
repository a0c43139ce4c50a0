/*
 * Builds a debit payment proposal batch in the steps of a server process. bOpenServerProcess
 * either reuses the batch whose BatchID is in the parameter XML, after clearing its positions, or
 * inserts a new batch header. It stores the batch ID in the client value
 * CreatedPaymentDebtProposalBatchID, which bGetItemList, bProcessItem and bCloseServerProcess all
 * read back. bGetItemList selects open debt items as a semicolon-separated ID list, and
 * bProcessItem adds one batch position per item. bCloseServerProcess then prunes positions,
 * removes an empty batch and stores an OK or ERROR result string.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.ClientValues;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataMethods2;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Xml.XmlFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.BusinessTasks.Accounting.PaymentProposal.PaymentDebtProposalTools;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
	public class CreatePaymentDebtProposal : IServerProcess
	{
		/// <summary>
		/// server processes are able to process items open batch
		/// </summary>
		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			// The batch hooks do no work and always report success.
			return true;
		}

		/// <summary>
		/// server processes are able to process items close batch
		/// </summary>
		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		/// <summary>
		/// server processes are able to process items open server process
		/// </summary>
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			string sBatchParams;
			// A numeric BatchID above zero means an existing batch is rerun; anything else creates
			// a new batch.
			string sBatchID = gsGetXMLText(sParams, "//BatchID");
			if (IsNumeric(sBatchID) && glCInt(sBatchID) > 0)
			{
				// Only the positions are deleted, so the batch header is kept and refilled by the
				// later steps.
				glDBDelete(oClientInfo, "tdPaymentDebtBatchPos", "BatchID=" + sBatchID);
				gbSetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID", glCInt(sBatchID));
            }
            else
            {
                sBatchParams = sParams;
				// The parameters are parsed from the raw XML here, while later steps build them
				// from the stored batch ID.
				var oParam = new ProposalDebtParams(oClientInfo, sBatchParams);

				int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentDebtBatches");
				string sBatchDesc = "";
				string sBatchNumber = "";
				PublicEnums.wfEnumBatchStates lBatchState = PublicEnums.wfEnumBatchStates.Created;

				// The "*" argument and the "PaymentDebtBatches" key go to the number formatter
				// unchanged.
				sBatchNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "PaymentDebtBatches");

				// Text Batch        
				sBatchDesc = User.gsGetUserDesc(oClientInfo);
				// The description becomes user, date and, when a currency is set, currency, such
				// as "<user> / <date> / EUR".
				sBatchDesc += " / " + DateTime.Now.ToShortDateString();
				if (oParam.sCurrUnit.Length > 0) sBatchDesc += " / " + oParam.sCurrUnit;

				var oBatchRecord = new DynamicObject();
				oBatchRecord.set_Prop("BatchID", lBatchID);
				oBatchRecord.set_Prop("BatchDesc", sBatchDesc);
				oBatchRecord.set_Prop("BatchNumber", sBatchNumber);
				oBatchRecord.set_Prop("BankAccountID", oParam.lBankAccountID);
				oBatchRecord.set_Prop("DivisionNumber", oClientInfo.oClientProperties.lDivisionNr);
				oBatchRecord.set_Prop("CreationDate", DateTime.Now);
				oBatchRecord.set_Prop("CreationUser", oClientInfo.oClientProperties.sCurrentUser);
				oBatchRecord.set_Prop("BatchState", glCInt(lBatchState));
				oBatchRecord.set_Prop("BookingDate", oParam.dtBookingDate);
				oBatchRecord.set_Prop("DueDate", oParam.dtDueDate);
				// The full raw parameter XML is kept on the batch in the ProposalParams column.
				oBatchRecord.set_Prop("ProposalParams", sParams);

				// If the insert fails, 0 is stored, so bCloseServerProcess takes its "not created"
				// branch.
				if (PaymentProposalTools.bInsertDynamicObject(oClientInfo, oBatchRecord, "tdPaymentDebtBatches"))
					gbSetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID", lBatchID);
				else
					gbSetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID", 0);
			}
			// The result is cleared so that a result from an earlier run is not read as this run's
			// result.
			gbClearClientValue(oClientInfo, "CreatedPaymentDebtProposalsResult");
			return true;
		}


		/// <summary>
		/// server processes are able to process items close server process
		/// </summary>
		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			string sResult;
			int lBatchID = glGetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID");
			if(lBatchID > 0)
			{
				// Keeps only the positions of customers who have at least one position with a
				// negative PaymentAmount in this batch. If customer 7 has positions of 100 and -30
				// they stay, but customer 8 with only 50 loses that position.
				string sDelCmd = "DELETE FROM tdPaymentDebtBatchPos WHERE BatchID = " + lBatchID + " AND OpenItemID IN (SELECT pbp.OpenItemID FROM tdPaymentDebtBatchPos pbp " +
					"INNER JOIN tdOpenItemsDebtMain oi ON pbp.OpenItemID=oi.OpenItemID WHERE pbp.BatchID = " + lBatchID + " AND NOT EXISTS(SELECT pbp2.PosID FROM tdPaymentDebtBatchPos pbp2 INNER JOIN tdOpenItemsDebtMain oi2 ON pbp2.OpenItemID=oi2.OpenItemID WHERE pbp2.BatchID=" + lBatchID + " AND pbp2.PaymentAmount<0 AND oi.CustomerID=oi2.CustomerID))";

				glDBExecute(oClientInfo, sDelCmd);

				// The result has the form "OK$;$<BatchID>" or "ERROR$;$<message>", split by the
				// "$;$" marker.
				if (glGetDBCount(oClientInfo, "tdPaymentDebtBatchPos", "BatchID=" + lBatchID) > 0)
					sResult = "OK$;$" + lBatchID.ToString();
				else
				{
					// A batch left with no positions is deleted, so no empty header remains.
					glDBDelete(oClientInfo, "tdPaymentDebtBatches", "BatchID=" + lBatchID);
					sResult = "ERROR$;$Es konnten keine passenden Vorschläge ermittelt werden.";
				}

			}
			else
				sResult = "ERROR$;$Vorschlag konnte nicht erzeugt werden";
			gbSetClientValue(oClientInfo, "CreatedPaymentDebtProposalsResult", sResult);
			return true;
		}

		/// <summary>
		/// server processes are able to process items get item list
		/// </summary>
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			// Reads the batch ID that bOpenServerProcess stored, and fails when the parameters
			// loaded for it are not valid.
			int lBatchID = glGetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID");
			var oParams = new ProposalDebtParams(oClientInfo, lBatchID);
			if (oParams.bValid == false) return false;
			string sFilter = string.Empty;

			// Each optional clause passes its value's non-empty check as gsClauseAnd's condition
			// argument, so an empty bound adds no restriction.
			sFilter = gsClauseAnd(sFilter, " s.CustomerNumber>=" + gsStr2Sql(oParams.sCustomerFrom), oParams.sCustomerFrom.bIsNotNullOrEmpty());
			sFilter = gsClauseAnd(sFilter, " s.CustomerNumber<=" + gsStr2Sql(oParams.sCustomerTo), oParams.sCustomerTo.bIsNotNullOrEmpty());
			if (oParams.bSubGroups)
			{	// Hauptgruppe mit Subgroups
				// CustomerGroupTree is used as a path prefix: LIKE '<tree>%' matches the group and
				// all groups below it. If no tree value is found, only the exact group name is
				// matched.
				var sParentID = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + gsStr2Sql(oParams.sCustomerGroup));
				if (sParentID.bIsNotNullOrEmpty())
					sFilter = gsClauseAnd(sFilter,
						"s.CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE CustomerGroup IN " +
						" (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +
						(sParentID + "%").gs2Sql() + "))");
				else
					sFilter = gsClauseAnd(sFilter, "s.CustomerID IN (SELECT CustomerID FROM tdCustomers WHERE CustomerGroup " + gsStr2SqlClause(oParams.sCustomerGroup) + ")", oParams.sCustomerGroup.bIsNotNullOrEmpty());
			}
			else
			{	// nur Ebene 1, ohne Subgroups           
				sFilter = gsClauseAnd(sFilter, "s.CustomerID IN (SELECT Customerid FROM tdCustomers WHERE CustomerGroup " + gsStr2SqlClause(oParams.sCustomerGroup) + ")", oParams.sCustomerGroup.bIsNotNullOrEmpty());
			}
			sFilter = gsClauseAnd(sFilter, "oi.CurrUnit= " + gsStr2Sql(oParams.sCurrUnit), oParams.sCurrUnit.bIsNotNullOrEmpty());
			sFilter = gsClauseAnd(sFilter, "oi.CollectionType= " + gsStr2Sql(oParams.sCollectionType), oParams.sCollectionType.bIsNotNullOrEmpty());
			// Only items that are not completed are selected, and only from the current division
			// unless all divisions are requested.
			sFilter = gsClauseAnd(sFilter, "oi.Completed=0");
			if (oParams.bAllDivisions == false)
				sFilter = gsClauseAnd(sFilter, "oi.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			if (oParams.bIncludeWaitState == false)
				sFilter = gsClauseAnd(sFilter, "oi.WaitState=0");
			// offene OPs, die in keinen bisherigen Vorschlag eingeflossen sind
			sFilter = gsClauseAnd(sFilter, "NOT EXISTS (SELECT pb.BatchID " +
			" FROM tdPaymentDebtBatches pb " +
			" INNER JOIN tdPaymentDebtBatchPos pbp ON pb.BatchID=pbp.BatchID WHERE pbp.OpenItemID=oi.OpenItemID AND OpenItemChanged=0)");

			DateTime dt;
			// The reference date is the next payment date if valid, otherwise the due date; with
			// neither, an error is added and no list is produced.
			if (gbDate(oParams.dtNextPayment))
				dt = oParams.dtNextPayment;
			else if (gbDate(oParams.dtDueDate))
				dt = oParams.dtDueDate;
			else
			{
				oClientInfo.oErrors.bAdd (Dictionary.gsTranslate (oClientInfo, "Ungültige Datumsangabe."));
				return false;
			}
			// The lead time moves the reference date forward: due date of the 10th plus 5 days
			// lets in items due up to the 15th.
			dt = dt.AddDays(PaymentDebtBaseData.lPreliminaryLeadTime(oClientInfo));
			// An item qualifies if it has an open balance above zero or if it is due by the
			// reference date.
			sFilter = gsClauseAnd(sFilter, "((SumInvoiced-SumPayed-SumCashDiscount > 0) OR (oi.DueDate<=" + gsDate2Sql(dt) + "))");
			// With no collection type given and the check enabled, items that are not positive
			// need a collection type with PaymentAllowed=-1.
			if (oParams.sCollectionType.bIsNullOrEmpty() && PaymentDebtBaseData.bCollectionTypeCheck(oClientInfo))
				sFilter = gsClauseAnd(sFilter, "((SumInvoiced-SumPayed-SumCashDiscount > 0) OR (oi.CollectionType IN (SELECT CollectionTypeID FROM tdCollectionTypes WHERE PaymentAllowed=-1) )) ");

			// Datensätze in result auflisten
			var sFrom = "tdOpenItemsDebtMain oi INNER JOIN tdCustomers s ON oi.CustomerID=s.CustomerID";
			// Sorting by customer and then due date sets the order in which bProcessItem receives
			// the IDs.
			var rs = gfrsGetFastRecordset(oClientInfo, "oi.OpenItemID" , sFrom, sFilter, "" , "oi.CustomerID,oi.DueDate");

			var osData = new FastString();
			// The flag turns true after the first ID, so ";" goes before every later ID, giving
			// "12;15;20".
			bool bFirst = false;
			while (rs.EOF == false)
			{
				if (bFirst) osData.bAppend(";");
				bFirst = true;
				osData.bAppend(rs[0].lValue);
				rs.MoveNext();
			}

			sItemList = osData.sString;

			// Stapel-Limit festlegen
			if (string.IsNullOrEmpty(sItemList) == false && oParams.cMaxAmount != 0)
				gbSetClientValue(oClientInfo, "PaymentDebtProposalBatchLimit", oParams.cMaxAmount);

			return true;
		}

		/// <summary>
		/// server processes are able to process items process item
		/// </summary>
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			int lOpenItemID = glCInt(sItemID);
			
			var rsOI = grsGetDBRecordset(oClientInfo, "*", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID);
			// An item that is not found counts as processed, so the run goes on.
			if (rsOI.EOF) return true; // nicht gefunden?

			int lBatchID = glGetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID");
			var oBatchParams = new ProposalDebtParams(oClientInfo, lBatchID);
		    if (oBatchParams.bValid == false) return false;

			// The open amount is invoiced minus paid minus cash discount already taken; a result
			// of zero needs no position.
			decimal cPaymentAmount = rsOI["SumInvoiced"].cValue - rsOI["SumPayed"].cValue - rsOI["SumCashDiscount"].cValue;

			if (cPaymentAmount == 0) return true; // done; nothing to do here

			decimal cPercHelper = 1;
			var nCashDedSettingPayment = PaymentDebtBaseData.oCashDiscountDeduction(oClientInfo);
			decimal cCashDiscountPercentage;
			// Cash discount is deducted only under the "Generally" setting, and with any other
			// setting the percentage is 0.
			if (nCashDedSettingPayment == PublicEnums.wfEnumCashDiscountDeductions.Generally)
			{
				cCashDiscountPercentage = rsOI["CashDiscountPercentage1"].cValue;
				if (cCashDiscountPercentage != 0 && rsOI["HasSumCashDiscountable"].bValue)
				{
					// The discount is applied only to the discountable share. With 1000 invoiced,
					// 800 of it discountable and 2%, the discount is 1000 × 0.8 × 2 / 100 = 16 and
					// the payment is 984.
					if (rsOI["SumInvoiced"].cValue != 0)
						cPercHelper = rsOI["SumInvoicedCashDiscountable"].cValue / rsOI["SumInvoiced"].cValue;
				}
			}
			else
			{
				cCashDiscountPercentage = 0;
			}
			
			string sCurrUnit = rsOI["CurrUnit"].sValue;				

			decimal cDiscount = Currencies.gcCurrRound(oClientInfo, cPaymentAmount * cPercHelper * cCashDiscountPercentage / 100, sCurrUnit);

			decimal cPaymentNormalAmount = cPaymentAmount - cDiscount;

			// The CC amounts are converted from the item's currency at today's date, and the limit
			// check below uses them.
			decimal cPaymentNormalAmountCC = Currencies.gcCurrConvert(oClientInfo, cPaymentNormalAmount, DateTime.Today, sCurrUnit, 0, "", 0, true);
			decimal cDiscountCC = Currencies.gcCurrConvert(oClientInfo, cDiscount, DateTime.Today, sCurrUnit, 0, "", 0, true);

			// glAddOP returns the new position's ID, and only a non-zero ID is flagged below.
			int lPosID = glAddOP(oClientInfo, lBatchID, lOpenItemID, 0, rsOI["CustomerID"].lValue, oBatchParams.sPaymentDebtDesc, oBatchParams.sBookingText, "",
				cPaymentNormalAmount, cDiscount,
				cPaymentNormalAmountCC, cDiscountCC
				, sCurrUnit, 0, 0
				);
			if (lPosID != 0) // check
			{
				int lOK = 1;
				// Only credits, which have a negative amount, can stay flagged for processing, and
				// positions with a positive amount always get ProcessFlag=0. When a maximum is
				// set, each credit uses up part of the limit.
				if (cPaymentAmount < 0) // Gutschrift
				{
					if (oBatchParams.cMaxAmount != 0) // max Grenze bestimmt
					{
						// With a limit of 500, a credit of -200 leaves 300, which is stored. A
						// next credit of -400 would give -100, so that position is unflagged and
						// the limit stays 300.
						decimal cBatchAmount = ClientValues.gcGetClientValue (oClientInfo, "PaymentDebtProposalBatchLimit");
						if (cBatchAmount <= 0) // bereits aufgebraucht
							lOK = 0;
						else
						{
							cBatchAmount = cBatchAmount + cPaymentNormalAmountCC;
							if (cBatchAmount < 0) // Überschreitung, unzulässig
								lOK = 0;
							else
								gbSetClientValue (oClientInfo, "PaymentDebtProposalBatchLimit", cBatchAmount);
						}
					}
				} else {
					lOK = 0;
				} // end if negative
				
                // A position that is refused is kept but marked ProcessFlag=0 instead of being
                // deleted.
                if (lOK == 0)
					glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "ProcessFlag=0", "PosID=" + lPosID);
			}
			return true;
		}

		/// <summary>
		/// Converts an int value into a wfEnumOrderPaymentStates value; an undefined value yields oDefault.
		/// </summary>
		static bool ParseEnum(int lValue,
		                   ref wfEnumOrderPaymentStates oResult,
		                   wfEnumOrderPaymentStates oDefault = wfEnumOrderPaymentStates.DuePayments)
		{
			
			// Enum.IsDefined checks against the type of oResult. Value 2 gives CashDiscount1, 7
			// gives the default, and only an exception returns false.
			try
			{
				
				if (Enum.IsDefined(oResult.GetType(), lValue)) {
					oResult = (wfEnumOrderPaymentStates)lValue;
				} else {
					oResult = oDefault; // fallback
				}

				return true;
			}
			catch
			{
				oResult = oDefault;
				return false;
			}
		}

		/// <summary>
		/// The values start at 1, so 0 is undefined and ParseEnum maps it to the default.
		/// </summary>
		public enum wfEnumOrderPaymentStates
		{
			DuePayments = 1,
			CashDiscount1 = 2,
			CashDiscount2 = 3,
		};
	}
}
