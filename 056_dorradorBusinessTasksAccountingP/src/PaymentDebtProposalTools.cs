/*
 * Manages debit payment-proposal batches. A header row in tdPaymentDebtBatches holds the batch
 * state, and each open item in the batch is a position row in tdPaymentDebtBatchPos with a
 * ProcessFlag and an ErrorText. A caller creates a batch, adds open items as positions, can narrow
 * the selection to an amount limit, checks the batch, and then books it. The batch state decides
 * whether a batch may be deleted, booked or executed. Inserts and updates pass through two helpers
 * that match a property bag against the table's columns, and several steps raise after-events so
 * handlers can add or replace error text.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Accounting.PaymentSEPA;

using dorrador.BusinessTasks.OpenItems.TransferAccounting.FMS;
namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
	/// <summary>
	/// Summary description for PaymentDebtProposalTools.
	/// </summary>
	public class PaymentDebtProposalTools
	{
		/// <summary>
		/// All members are static, so an instance carries no state.
		/// </summary>
		public PaymentDebtProposalTools()
		{
		}

		/// <summary>
		/// Creates a header row in the Created state, with the creation and due date set to now and
		/// empty ProposalParams. It returns the drawn BatchID whether or not the insert succeeded.
		/// The client value CreatedPaymentDebtProposalBatchID receives the ID on success and 0 on
		/// failure, so callers can tell the two cases apart.
		/// </summary>
		public static int glCreateBatch(ClientInfo oClientInfo, string sBatchDesc)
		{
			
			try
			{
				// The ID is drawn before the insert so that it can be written into the row and
				// into the client value.
				int lBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentDebtBatches");
				string sBatchNumber = "";
				PublicEnums.wfEnumBatchStates nState = PublicEnums.wfEnumBatchStates.Created;
				// The batch number comes from the number format named PaymentDebtBatches.
				sBatchNumber = BaseNumberFormat.gsFormatBaseNumberNew(oClientInfo, "*", "PaymentDebtBatches");
				DynamicObject oObj = new DynamicObject();
				oObj.set_Prop("BatchID",lBatchID);
				oObj.set_Prop("BatchDesc",sBatchDesc);
				oObj.set_Prop("BatchNumber",sBatchNumber);
				oObj.set_Prop("DivisionNumber",oClientInfo.oClientProperties.lDivisionNr);
				oObj.set_Prop("CreationDate",System.DateTime.Now);
				oObj.set_Prop("CreationUser",oClientInfo.oClientProperties.sCurrentUser);
				oObj.set_Prop("BatchState",(int)nState);
				oObj.set_Prop("DueDate",System.DateTime.Now);
				oObj.set_Prop("ProposalParams","");

				bool bOk = bInsertDynamicObject(oClientInfo, oObj, "tdPaymentDebtBatches");
				if (bOk)
					ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID", lBatchID);
				else
					ClientValues.gbSetClientValue(oClientInfo, "CreatedPaymentDebtProposalBatchID", 0);
				return lBatchID;

			}
			catch(Exception ex)
			{
				oClientInfo.LogSysEvent("PaymentDebtProposalTools.gbCreateBatch:" + ex.Message);
				// On an exception the message is logged, a rollback is requested on the
				// connection, and 0 is returned instead of an ID.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				return 0;
			}
		}


		/// <summary>
		/// Deletes a batch only while it is in the Created or WithErrors state. Any other state,
		/// including a missing batch, adds a translated error and returns false.
		/// </summary>
		public static bool gbDeleteBatch(ClientInfo oClientInfo, int lBatchID)
		{
			try 
			{

				if (DataMethods.gbDBExists(oClientInfo, "BatchState", "tdPaymentDebtBatches", "BatchID=" + lBatchID + " AND (BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.Created) + " OR BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.WithErrors) + ")"))
				{
				
					if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo))
					{
						oClientInfo.oErrors.bAdd(0,Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen der Transaktion"),"",dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
						return false;
					}

					// Positions are deleted before their header, inside the same transaction, so
					// no position is left pointing at a deleted batch.
					DataMethods2.glDBDelete(oClientInfo,"tdPaymentDebtBatchPos", "BatchID=" + lBatchID);
					DataMethods2.glDBDelete(oClientInfo, "tdPaymentDebtBatches", "BatchID=" + lBatchID);
					oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
					return true;
				}
				else
				{
					oClientInfo.oErrors.bAdd(0,Dictionary.gsTranslate(oClientInfo, "Vorschlag kann nicht gelöscht werden: ungültiger Status zum Löschen"),"", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
					return false;
				}
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("PaymentDebtProposalTools.bAddOP:" + ex.Message);
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				return false;
			}
		}
		/// <summary>
		/// Returns true when glAddOP produced a position ID. An open item that is already in the
		/// batch yields 0 there, so it also gives false here.
		/// </summary>
		public static bool gbAddOP(ClientInfo oClientInfo, int lBatchID, int  lOpenItemID , int  lLinkPosID , int  lCustomerID , string sPaymentDesc , string sBookingText , string sErrorText,decimal  cPaymentAmount, decimal  cCashDiscountAmount, decimal  cPaymentAmountInternal, decimal  cCashDiscountAmountInternal, string sCurrUnit, int  lSetCompleted, int  lCompletedAccountID)
		{
			
			int lPosID = glAddOP( oClientInfo,  lBatchID,  lOpenItemID,  lLinkPosID,  lCustomerID, sPaymentDesc, sBookingText, sErrorText, cPaymentAmount,  cCashDiscountAmount, cPaymentAmountInternal,cCashDiscountAmountInternal, sCurrUnit, 
				lSetCompleted, lCompletedAccountID);
			return (lPosID != 0);
		}

		/// <summary>
		/// Returns the first BankDataID among the customer's bank rows with BankCollection=-1,
		/// ordered ascending by DefaultBank. Returns 0 when the customer has no such row.
		/// </summary>
		static int mlGetCustomerBank(ClientInfo oClientInfo, int lCustomerID)
		{
			return DataMethods.glGetDBValue(oClientInfo, "BankDataID", "tdBankData", "BankCollection=-1 AND CustomerID=" + lCustomerID + " ORDER BY DefaultBank", 0);

		}

		/// <summary>
		/// Adds one open item as a position and returns the new PosID. It returns 0 if the item is
		/// already in the batch, if the insert fails, or on an exception. A missing customer bank
		/// does not block the insert; it only adds a message to the position's error text.
		/// </summary>
		public static int glAddOP(ClientInfo oClientInfo, int  lBatchID, int  lOpenItemID , int  lLinkPosID , int  lCustomerID , string sPaymentDesc , string sBookingText , string sErrorText, decimal  cPaymentAmount, decimal  cCashDiscountAmount, decimal cPaymentAmountInternal, decimal  cCashDiscountAmountInternal,  string sCurrUnit, 
			int lSetCompleted, int lCompletedAccountID)
		{
			try
			{
				int lPosID = 0;

				int lCustomerBankID = mlGetCustomerBank(oClientInfo, lCustomerID);

				if (lCustomerBankID == 0)
				{
					// A separator is added only when text is already present, so "X" becomes "X;"
					// followed by the message, and an empty text gets the message alone.
					if (sErrorText.Length > 0)
						sErrorText += ";";
					sErrorText += Dictionary.gsTranslate(oClientInfo, "Keine Kundenbank definiert");
				}


				PublicEnums.wfEnumBatchPosProcessFlags nFlag = PublicEnums.wfEnumBatchPosProcessFlags.Process;
				// One position per open item per batch; a repeated add does nothing and returns 0.
				if (!DataMethods.gbDBExists(oClientInfo, "PosID", "tdPaymentDebtBatchPos", "BatchID=" + lBatchID + " AND OpenItemID=" + lOpenItemID))
				{
					lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdPaymentDebtBatchPos");
					// An empty description defaults to the open item number. A given description
					// has its placeholders replaced by msReplaceText.
					if (sPaymentDesc.bIsNullOrEmpty())
					{
						sPaymentDesc = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID);
					}
					else
					{
						sPaymentDesc = msReplaceText(oClientInfo, sPaymentDesc, lOpenItemID, cCashDiscountAmount);
					}
					// The booking text always passes through msReplaceText, which also cuts it to
					// 200 characters.
					sBookingText = msReplaceText(oClientInfo, sBookingText, lOpenItemID, cCashDiscountAmount);
					DynamicObject oObject = new DynamicObject();
					oObject.set_Prop("PosID", lPosID);
					oObject.set_Prop("PaymentAmount", cPaymentAmount);
					oObject.set_Prop("BatchID", lBatchID);
					oObject.set_Prop("OpenItemID", lOpenItemID);
					oObject.set_Prop("ProcessFlag", (int)nFlag);
					oObject.set_Prop("ProcessFlag", nFlag);
					oObject.set_Prop("ErrorText", sErrorText);
					oObject.set_Prop("CashDiscountAmount", cCashDiscountAmount);
					oObject.set_Prop("PaymentAmountInternal", cPaymentAmountInternal);
					oObject.set_Prop("CashDiscountAmountInternal", cCashDiscountAmountInternal);
					oObject.set_Prop("CurrUnit", sCurrUnit);
					oObject.set_Prop("SetCompleted", lSetCompleted);
					oObject.set_Prop("CompletedAccountID", lCompletedAccountID);
					oObject.set_Prop("PaymentDesc", sPaymentDesc);
					oObject.set_Prop("CustomerBankID", lCustomerBankID);
					oObject.set_Prop("BookingText", sBookingText);
					oObject.set_Prop("LinkPosID", lLinkPosID);

					
					// When the insert fails, 0 is returned and the AddOP event is not raised.
					if (!bInsertDynamicObject(oClientInfo, oObject, "tdPaymentDebtBatchPos"))
						return 0;
					// Handlers of the AddOP after-event receive only the new PosID. Their result
					// does not change the return value.
					DynamicObject oEventObject = new DynamicObject();
					oEventObject.set_Prop("PosID", lPosID);
					bool bSuccess = SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentDebtProposal", "AddOP", "", oEventObject);
	
				}
				return lPosID;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("PaymentDebtProposalTools.bAddOP:" + ex.Message);
				return 0;
			}
		}
		/// <summary>
		/// Reads a zero-row recordset (filter 1=2) to get the table's columns and passes it to the
		/// expression builder with the property bag. It then runs a single INSERT and returns true
		/// only when exactly one row was affected. Exceptions are logged and give false.
		/// </summary>
		public static bool bInsertDynamicObject(ClientInfo oClientInfo, DynamicObject oDynObj, string sTablename)
		{
			try
			{

				string sNames = string.Empty;
				string sValues = string.Empty;

				// create a recordset for ensuring valid columns
				Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTablename, "1=2");

				DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynObj, rs, "", ref sNames, ref sValues);

                rs.Close();

                //build insert-statement
               string sSQL = "INSERT INTO " + sTablename + "(" + sNames + ") VALUES(" + sValues + ")";

                //execute insert
                return (DataMethods2.glDBExecute(oClientInfo, sSQL) == 1);
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent(ex.Message);
				return false;
			}
		}
		/// <summary>
		/// Uses the same empty-recordset step to build the SET list. The UPDATE runs only when that
		/// list is not empty. It returns true whether or not any row changed; false comes only from
		/// an exception.
		/// </summary>
		static bool bUpdateDynamicObject(ClientInfo oClientInfo, DynamicObject oDynObj,  string sUpdateClause, string sTablename)
		{
			try
			{
				// create a recordset for ensuring valid columns
				Recordset rs;
				string sValueList = "";
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTablename, "1=2");

				DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oDynObj, rs, "", ref sValueList);

                rs.Close();

                if (sValueList.bIsNotNullOrEmpty())
					DataMethods2.glDBUpdate(oClientInfo, sTablename, sValueList, sUpdateClause);

				return true;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent(ex.Message);
				return false;
			}
		}
		/// <summary>
		/// Deletes one position by PosID. Returns true even when no row matched; false only on an
		/// exception.
		/// </summary>
		public static bool gbRemoveOP(ClientInfo oClientInfo,  int lBatchPosID)
		{
			try
			{
			
				DataMethods2.glDBDelete(oClientInfo, "tdPaymentDebtBatchPos", "PosID=" + lBatchPosID);
				return true;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("PaymentDebtProposalTools.bRemoveOP:" + ex.Message);
				return false;
			}
		}
		/// <summary>
		/// Returns the batch header fields and formatted amounts as the XML of a property bag. For
		/// a BatchID of 0 or less, or after an exception, the empty XmlValues document is returned.
		/// </summary>
		public static string gsGetBatchData(ClientInfo oClientInfo, int lBatchID)
		{
			decimal cMaxAmount;
			decimal cTotalAmount = decimal.Zero;
			decimal cDifference;
			decimal cUnconsidered;

			string sDynObj = "<XmlValues></XmlValues>";
			try
			{
				if (lBatchID > 0)
				{
					ProposalDebtParams oPropParams = new ProposalDebtParams(oClientInfo, lBatchID);
					DynamicObject oBatchData = new DynamicObject();
					Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BatchID,BatchDesc,BatchNumber,BankAccountID,BookingDate,BatchState", "tdPaymentDebtBatches", "BatchID=" + lBatchID);
					DynamicObjectTools.gbInit(oBatchData, rs);
					cMaxAmount = oPropParams.cMaxAmount;
					// Sums PaymentAmount over selected positions only (ProcessFlag=1).
					cTotalAmount = DataMethods.gcGetDBValue(oClientInfo, "sum(PaymentAmount) as TotalAmount", "tdPaymentDebtBatchPos", "BatchID=" + lBatchID + " AND ProcessFlag=1");

					// Debit positions hold negative amounts, so the sum is negated for display.
					// Example: positions of -100 and -50 give a sum of -150 and a total of 150.
					// With a maximum of 500, the difference shown is 350.
					cTotalAmount = cTotalAmount * (-1);

					cDifference = cMaxAmount - cTotalAmount;
					cUnconsidered = mcUnconsideredAmount(oClientInfo, oPropParams);
					// When the proposal parameters are invalid or the maximum is negative, the
					// maximum and the difference show "---". The total and the unconsidered amount
					// are still shown.
					if (!oPropParams.bValid || cMaxAmount < decimal.Zero)
					{
						oBatchData.set_Prop("MaxAmount","---");
						oBatchData.set_Prop("DifAmount","---");
					}
					else
					{
						oBatchData.set_Prop("MaxAmount",Currencies.gsCurrFormat(oClientInfo,cMaxAmount, oPropParams.sCurrUnit) + " " + oPropParams.sCurrUnit);
						oBatchData.set_Prop("DifAmount",Currencies.gsCurrFormat(oClientInfo,cDifference, oPropParams.sCurrUnit) + " " + oPropParams.sCurrUnit);
					}
					oBatchData.set_Prop("TotalAmount",Currencies.gsCurrFormat(oClientInfo,cTotalAmount, oPropParams.sCurrUnit) + " " + oPropParams.sCurrUnit);
					oBatchData.set_Prop("UnconsideredAmount", 
						Currencies.gsCurrFormat(oClientInfo,cUnconsidered, oPropParams.sCurrUnit) + " " + oPropParams.sCurrUnit);

					sDynObj = DynamicObjectTools.gsXml(oBatchData);
				}
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + ex.Message);
			}
			return sDynObj;
		}
		/// <summary>
		/// Sums the open balances (SumInvoicedInternal-SumPayedInternal) of debit open items that
		/// are not part of the proposal. An item counts when it is in the proposal's currency, is
		/// not completed, is in the client's division, has a negative balance, is due before the
		/// next payment date, and does not appear in any batch's positions. The sum is returned
		/// without changing its sign.
		/// </summary>
		static decimal mcUnconsideredAmount(ClientInfo oClientInfo, ProposalDebtParams oProposalParams)
		{

			string sSQLAdd = "";
			sSQLAdd = DataTools.gsClauseAnd(sSQLAdd," CurrUnit=" + DataTools.gsStr2Sql(oProposalParams.sCurrUnit));
			sSQLAdd = DataTools.gsClauseAnd(sSQLAdd," Completed=0");
            sSQLAdd = DataTools.gsClauseAnd(sSQLAdd," DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			sSQLAdd = DataTools.gsClauseAnd(sSQLAdd," OpenItemID not in (select openitemid from tdPaymentDebtBatchPos)");
			sSQLAdd = DataTools.gsClauseAnd(sSQLAdd," (SumInvoicedInternal-SumPayedInternal)<0");
			System.DateTime dtMaxDueDate;
			dtMaxDueDate = oProposalParams.dtNextPayment;
			sSQLAdd = DataTools.gsClauseAnd(sSQLAdd," DueDate < " + DataTools.gsDate2Sql(dtMaxDueDate));
			return DataMethods.gcGetDBValue(oClientInfo, "sum(SumInvoicedInternal-SumPayedInternal)", "tdOpenItemsDebtMain", sSQLAdd);
		}
		/// <summary>
		/// Builds a property bag from the DlgParams node and adds BookingDate and BankAccountID
		/// from the dialog fields. It updates an existing batch, or inserts one with a new BatchID
		/// when lBatchID is not positive or not found. Returns true unless an exception occurs
		/// inside the try; the helpers' results are not checked.
		/// </summary>
		public static bool gbSaveBatchData(ClientInfo oClientInfo, int lBatchID, XmlDocument oXML)
		{
			DynamicObject oObj = new DynamicObject();
			oObj.gbNew(oXML.selectSingleNode("//DlgParams").xml);

			string sDlgXml = oXML.xml;
			oObj.set_Prop("BookingDate", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtBookingDate"));
			oObj.set_Prop("BankAccountID", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtBankAccountID"));
			
			try
			{
				if ((lBatchID > 0) &&  DataMethods.gbDBExists(oClientInfo, "BatchID", "tdPaymentDebtBatches", "BatchID=" + lBatchID) )
					bUpdateDynamicObject(oClientInfo, oObj, "BatchID=" + lBatchID, "tdPaymentDebtBatches");
				else 
				{
					oObj.set_Prop("BatchID", RecordID.glGetNextRecordID(oClientInfo, "tdPaymentDebtBatches"));
					bInsertDynamicObject(oClientInfo, oObj, "tdPaymentDebtBatches");
				}
				return true;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + ex.Message);
				return false;
			}
		}
		/// <summary>
		/// Saves a position from dialog XML in the same way. A new position gets a fresh PosID and
		/// the given BatchID.
		/// </summary>
		public static bool gbSaveBatchPosData(ClientInfo oClientInfo, int lBatchID, int lBatchPosID, XmlDocument oXML)
		{
			DynamicObject oObj = new DynamicObject();
			string sDlgXml = oXML.xml;
			oObj.gbNew(oXML.selectSingleNode("//DlgParams").xml);

			oObj.set_Prop("PaymentDesc", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtPaymentDesc"));
			oObj.set_Prop("BookingText", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtBookingText"));
			oObj.set_Prop("CustomerBankID", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtCustomerBankID"));
			oObj.set_Prop("SetCompleted", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//chkSetCompleted"));
			oObj.set_Prop("CompletedAccountID", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtCompletedAccountID"));


			string sAmount = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtPaymentAmount");
			// An amount is written only when its text is numeric. On update, a blank or invalid
			// amount therefore leaves the stored value as it is.
			if (DataTypeFunctions.IsNumeric(sAmount))
				oObj.set_Prop("PaymentAmount", DataTypeFunctions.gcCCur(sAmount));

			sAmount = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText( sDlgXml,  "//txtCashDiscountAmount");
			if (DataTypeFunctions.IsNumeric(sAmount))
				oObj.set_Prop("CashDiscountAmount",  DataTypeFunctions.gcCCur(sAmount));

			// The error text is recomputed from the dialog's CustomerBankID, which counts as 0
			// when absent and then yields the no-bank message.
			string sErrorText = gsCheckPaymentPrososalPos(oClientInfo, lBatchPosID, oObj.get_lProp("CustomerBankID", 0));

			oObj.set_Prop("ErrorText", sErrorText);

			try
			{
				if ((lBatchPosID > 0) &&  DataMethods.gbDBExists(oClientInfo, "PosID", "tdPaymentDebtBatchPos", "PosID=" + lBatchPosID)) 
					bUpdateDynamicObject(oClientInfo, oObj, "PosID=" + lBatchPosID, "tdPaymentDebtBatchPos");
				else 
				{
					oObj.set_Prop("PosID", RecordID.glGetNextRecordID(oClientInfo, "tdPaymentDebtBatchPos"));
					oObj.set_Prop("BatchID", lBatchID);
					bInsertDynamicObject(oClientInfo, oObj, "tdPaymentDebtBatchPos");
				}
				return true;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("EditBatchProcess.msGetBatchData:" + ex.Message);
				return false;
			}
		}
		
		/// <summary>
		/// Books the selected, not-yet-booked positions of a batch in the Created, PaymentExecuted
		/// or WithErrors state. The header supplies the division, the payment date (DueDate) and
		/// the batch number. The batch becomes PaymentBooked only when no position fails. A batch
		/// already in PaymentBooked, or in any state not listed, returns false.
		/// </summary>
		public static bool gbBookPaymentDebt(ClientInfo oClientInfo,  int lBatchID)
		{
			System.DateTime dtPayment = System.DateTime.MinValue;
			int lOpenItemID;
			string sCurrUnit;
			decimal cAmount;
			decimal cCashDiscountAmount;
			int lCompAccountID;
			bool bSetCompleted;
			int lPaymAccountID;
			string sBatchNumber = "";
			int lDivisionNumber = 0;

			try
			{
				PublicEnums.wfEnumBatchStates nState 
					= PublicEnums.ParseBatchStates(DataMethods.glGetDBValue( oClientInfo, "BatchState", "tdPaymentDebtBatches", "BatchID=" + lBatchID));
				switch ( nState )
				{
					case PublicEnums.wfEnumBatchStates.Created:
					case PublicEnums.wfEnumBatchStates.PaymentExecuted:
					case PublicEnums.wfEnumBatchStates.WithErrors:
						// get header data
						Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatches", "BatchID=" + lBatchID);
						if (!rs.EOF)
						{
							lDivisionNumber = rs["DivisionNumber"].lValue;
							dtPayment = rs["DueDate"].dtValue;
							sBatchNumber = rs["BatchNumber"].sValue;
						}
						rs.Close();

						rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatchPos", "BatchID=" + lBatchID);
						bool bPosErrorsFound = false;
						while (!rs.EOF)
						{
						
							// A position is skipped when ProcessFlag is 0 (not selected) or
							// already ProcessedWithoutErrors. A repeated run after errors
							// therefore books only the positions that are still open.
							PublicEnums.wfEnumBatchPosProcessFlags nPosProcessFlag = PublicEnums.ParseBatchPosProcessFlags(rs["ProcessFlag"].lValue);
							//only if selected and not already booked
							if (nPosProcessFlag != PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithoutErrors && rs["ProcessFlag"].lValue != 0)
							{
								//get data in local variables
								lOpenItemID = rs["OpenItemID"].lValue;
								sCurrUnit = rs["CurrUnit"].sValue;
								cCashDiscountAmount = rs["CashDiscountAmount"].cValue;
								// The cash discount is taken off the payment amount: a
								// PaymentAmount of 100 with a discount of 2 books an amount of 98
								// plus a discount of 2.
								cAmount = rs["PaymentAmount"].cValue - cCashDiscountAmount;
								lCompAccountID = rs["CompletedAccountID"].lValue;
								bSetCompleted = rs["SetCompleted"].bValue;
								// The payment account is the impersonal account whose description
								// is 'Bank'. It is looked up again for each position.
								lPaymAccountID = DataMethods.glGetDBValue( oClientInfo, "accountid", "tdImpersonalAccounts", "accountdesc='Bank'");

								if (OpenItemBooking.gbBookPaymentDebt(oClientInfo, lOpenItemID, dtPayment, 
									sCurrUnit, cAmount, cCashDiscountAmount, bSetCompleted,
									lPaymAccountID, 
									sBatchNumber, lDivisionNumber, lCompAccountID, false, rs["BookingText"].sValue))
									DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", 
										"ProcessFlag=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithoutErrors) + " ,ErrorText=''", "PosID=" + rs["PosID"].lValue);
								else
								{
									// On failure, the client's collected error text is stored on
									// the position and then cleared, so the next failing position
									// does not inherit it. The batch gets a translated note that
									// at least one item has errors, but its state is left
									// unchanged.
									bPosErrorsFound = true;
									DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "ProcessFlag=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchPosProcessFlags.ProcessedWithErrors) + ",ErrorText=" + DataTools.gsStr2Sql(oClientInfo.oErrors.sErrText()) , "PosID=" + rs["PosID"].lValue);
									oClientInfo.oErrors.bClear();
									DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "ErrorText=" + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "mind. 1 OP enthält Fehler;")),"BatchID=" + lBatchID);
								
								}
							}
							rs.MoveNext();
						}
						rs.Close();

						if (bPosErrorsFound)
							return false;

						DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", 
							"BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.PaymentBooked) + " ,ErrorText=''", "BatchID=" + lBatchID);
						return true;
					case PublicEnums.wfEnumBatchStates.PaymentBooked:
						// already executed
						return false;
				}

			}
			catch (Exception ex)
			{
				// An exception sets the batch to WithErrors and stores the exception message as
				// its error text.
				DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", 
					"BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.WithErrors) + " , ErrorText=" + DataTools.gsStr2Sql(ex.Message), "BatchID=" + lBatchID);
				oClientInfo.LogSysEvent("ExecutePaymentProcess.mbBookPaymentCred:" + ex.Message);
				return false;
			}

			return false;
		}
		/// <summary>
		/// Validates a batch and writes error texts to the header and to each selected position. It
		/// returns true when no batch error remains, and also when the header row is not found.
		/// With bFinal, a missing house bank account or an empty booking date counts as a batch
		/// error.
		/// </summary>
		public static bool gbCheckPaymentPrososal(ClientInfo oClientInfo, int lBatchID, bool bFinal)
		{
			try
			{
				bool bHasBatchErrors = false;
				bool bExistingPosErr = false;
				string sErrorText = string.Empty;
				string sErrorText2 = string.Empty;

			
				// get header data
				Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatches", "BatchID=" + lBatchID);
				if (!rs.EOF)
				{
					if (bFinal)
					{
						if (rs["BankAccountID"].lValue == 0)
						{
							sErrorText += Dictionary.gsTranslate(oClientInfo, "keine Hausbank;");
							bHasBatchErrors = true;
						}
						if (rs["BookingDate"].sValue.Length == 0)
						{
							sErrorText += Dictionary.gsTranslate(oClientInfo, "kein Buchungsdatum;");
							bHasBatchErrors = true;
						}
					}

					DynamicObject oEventObject = new DynamicObject();
					oEventObject.set_Prop("HasBatchErrors", bHasBatchErrors);
					oEventObject.set_Prop("ErrorTextBatch", sErrorText);
					oEventObject.set_Prop("Final", bFinal);
					oEventObject.set_Prop("BatchID", lBatchID);
					// The Check event receives the open header recordset and the SEPA.CheckBIC
					// setting along with the current error state. Its handlers may change both
					// HasBatchErrors and ErrorTextBatch, which are read back below.
					oEventObject.set_Prop("rs", rs);
					oEventObject.set_Prop("CheckBIC", GeneralProperties.gbGetGeneralProperty(oClientInfo, "SEPA.CheckBIC", false,oClientInfo.oClientProperties.lDivisionNr, 0));
					SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentDebtProposal", "Check", "", oEventObject);

					bHasBatchErrors = oEventObject.get_bProp("HasBatchErrors", false);
					sErrorText = oEventObject.get_sProp("ErrorTextBatch", "");


					string sFields = "pbp.PosID,pbp.CustomerBankID,oi.OpenItemID,oi.CustomerID,oi.Completed";
					string sTables = "tdPaymentDebtBatchPos pbp LEFT JOIN tdOpenItemsDebtMain oi ON pbp.OpenItemID=oi.OpenItemID";
					// Only selected positions (ProcessFlag<>0) are checked.
					string sFilter = "ProcessFlag<>0 AND BatchID=" + lBatchID;

					// for normal proposals without definet custumer bank; insert default bank
						
					Recordset rsPos = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sFilter);

					int lOutPutType = PaymentDebtBaseData.lOutputType(oClientInfo);

					while (!rsPos.EOF)
					{
						int lBatchPosID = rsPos["PosID"].lValue;
						int lCustomerBankID = rsPos["CustomerBankID"].lValue;
						// A position without a customer bank gets the customer's bank from
						// mlGetCustomerBank, and the ID is saved. If none is found, it stays 0 and
						// the position check reports it.
						if (lCustomerBankID == 0)
						{
							lCustomerBankID = mlGetCustomerBank(oClientInfo, rsPos["CustomerID"].lValue);
							if (lCustomerBankID != 0)
							{
								DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "CustomerBankID=" + lCustomerBankID, "PosID=" +lBatchPosID);
							}
						}
						sErrorText2 = gsCheckPaymentPrososalPos(oClientInfo, lBatchPosID, lCustomerBankID);

						// Bank data is checked for SEPA only when output type 2 is configured and
						// the position has no error yet. The event object passes on the CheckBIC
						// setting.
						if (sErrorText2.bIsNullOrEmpty() && lOutPutType == 2) // SEPA proposal; bank data has to be checked
						{
							// check bank data for SEPA
							Recordset rsCustomerBank = SEPADebtPayment.grsGetCustomerBank(oClientInfo, lCustomerBankID);
							string sErrorBank = SEPADebtPayment.gsCheckBankData(oClientInfo, rsCustomerBank , oEventObject);
							if (!sErrorBank.bIsNullOrEmpty())
							{
								// error bank data
								string sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + rsPos["CustomerID"].lValue);
								// The bank error is followed by the customer number, for example
								// "<bank error> <customer number>;".
								sErrorText2 = sErrorBank + " " + sCustomerNumber + ";";
							}
						}


						if (sErrorText2.bIsNullOrEmpty())
						{
							// The LEFT JOIN yields an OpenItemID of 0 when the open item row is
							// missing, which is reported as a read error. A completed open item is
							// reported separately.
							if (rsPos["OpenItemID"].lValue == 0)
								sErrorText2 = Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der OP-Daten.");
							else if (rsPos["Completed"].bValue)
								sErrorText2 = Dictionary.gsTranslate(oClientInfo, "Der OP bereits ausgeglichen wurde");
						}


						if (sErrorText2.Length > 0)
							bExistingPosErr = true;

						// ErrorText is written for every checked position, so an empty result
						// clears an error stored earlier.
						DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatchPos", "ErrorText=" + sErrorText2.gs2Sql(), "PosID=" + lBatchPosID);
					
						rsPos.MoveNext();
					}

					if (bExistingPosErr)
					{
						sErrorText += Dictionary.gsTranslate(oClientInfo, "mind. 1 OP enthält Fehler;");
						bHasBatchErrors = true;
					}

					// The header error text is overwritten with this run's result, not appended.
					DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "ErrorText=" + DataTools.gsStr2Sql(sErrorText), "BatchID=" + lBatchID);
				}

				return (!bHasBatchErrors);

			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("ExecutePaymentProcess.gbCheckPaymentCred:" + ex.Message);
				return false;
			}
		}


		/// <summary>
		/// Starts with the no-customer-bank message when lCustomerBankID is 0. It then raises the
		/// CheckPos event, whose handlers may replace the text, and returns whatever text the event
		/// object holds afterwards.
		/// </summary>
		public static string gsCheckPaymentPrososalPos(ClientInfo oClientInfo, int lBatchPosID, int lCustomerBankID)
		{
			string sErrorText = "";

			if (lCustomerBankID == 0)
				sErrorText += Dictionary.gsTranslate(oClientInfo, "Keine Kundenbank definiert") + ";";


			DynamicObject oEventObject = new DynamicObject();
			oEventObject.set_Prop("ErrorTextBatchPos", sErrorText);
			oEventObject.set_Prop("BatchPosID", lBatchPosID);
			oEventObject.set_Prop("CustomerBankID", lCustomerBankID);

			SysEvents.gbRaiseAfterEventObject(oClientInfo, "PaymentDebtProposal", "CheckPos", "", oEventObject);

			sErrorText = oEventObject.get_sProp("ErrorTextBatchPos", "");
			

			return sErrorText;
		}


		/// <summary>
		/// For a batch in the Created, PaymentExecuted or WithErrors state, it reads the header and
		/// walks the positions, then sets the batch state to PaymentExecuted and returns true.
		/// PaymentBooked returns true without changes, and any other state returns false.
		/// </summary>
		public static  bool gbExecutePaymentCred(ClientInfo oClientInfo, int lBatchID)
		{
			int lOpenItemCred;
			System.DateTime dtPayment; 
			string sCurrUnit = "";
			decimal cAmount;
			decimal cCashDiscountAmount;
			int lCompAccountID;
			int lDivisionNumber = 0;
			try
			{
				PublicEnums.wfEnumBatchStates nState 
					= PublicEnums.ParseBatchStates (DataMethods.glGetDBValue( oClientInfo, "BatchState", "tdPaymentDebtBatches", "BatchID=" + lBatchID));
				switch ( nState )
				{
					case PublicEnums.wfEnumBatchStates.Created:
					case PublicEnums.wfEnumBatchStates.PaymentExecuted:
					case PublicEnums.wfEnumBatchStates.WithErrors:
						// get header data
						Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatches", "BatchID=" + lBatchID);
						if (!rs.EOF)
						{
							lDivisionNumber = rs["DivisionNumber"].lValue;
							dtPayment = rs["DueDate"].dtValue;
					
						}
						rs.Close();

						rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdPaymentDebtBatchPos", "BatchID=" + lBatchID);
					
						while (!rs.EOF)
						{
							
							lOpenItemCred = rs["OpenItemID"].lValue;
							sCurrUnit = rs["CurrUnit"].sValue;
							cAmount = rs["PaymentAmount"].cValue;
							cCashDiscountAmount = rs["CashDiscountAmount"].cValue;
							lCompAccountID = rs["CompletedAccountID"].lValue;

							rs.MoveNext();
							
						}
						rs.Close();
						DataMethods2.glDBUpdate(oClientInfo, "tdPaymentDebtBatches", "BatchState=" + DataTypeFunctions.glCInt(PublicEnums.wfEnumBatchStates.PaymentExecuted), "BatchID=" + lBatchID);
						return true;
					case PublicEnums.wfEnumBatchStates.PaymentBooked:
						// already executed
						return true;
				}
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent("ExecutePaymentProcess.gbExecutePaymentCred:" + ex.Message);
				return false;
			}
			return false;
		}
		/// <summary>
		/// The limit is the cMaxAmount of the batch's proposal parameters.
		/// </summary>
		public static decimal gcGetBatchLimit(ClientInfo oClientInfo, int lBatchID)
		{
			ProposalDebtParams oPropParams = new ProposalDebtParams(oClientInfo, lBatchID);
			return oPropParams.cMaxAmount;
		}

		/// <summary>
		/// Selects positions in order until their combined amount reaches the limit. Only positions
		/// with a negative PaymentAmountInternal are considered, sorted by due date and then by
		/// PaymentAmountInternal descending, so -10 comes before -50 on the same date. Returns
		/// true; exceptions reach the caller.
		/// </summary>
		public static bool gbSelectLimitItems(ClientInfo oClientInfo, int lBatchID)
		{
			string sFields;
			string sTables;
			string sFilter;
			string sOrderBy;

			decimal cPosAmount;
			decimal cActAmount;

			cActAmount = decimal.Zero;

			decimal cLimit = gcGetBatchLimit(oClientInfo, lBatchID);

			sFields = "p.PosID,p.PaymentAmountInternal,o.DueDate";
			sTables = "tdPaymentDebtBatchPos p INNER JOIN tdOpenItemsDebtMain o ON p.OpenItemID=o.OpenItemID";
			sFilter = "PaymentAmountInternal<0 AND p.BatchID=" + lBatchID;
			sOrderBy = "o.DueDate,p.PaymentAmountInternal DESC";



			Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sFilter, "", sOrderBy);
			string sSQL;
			while (!rs.EOF)
			{
				
				// The negative stored amount is turned positive so it can be compared with the
				// limit.
				cPosAmount = -rs["PaymentAmountInternal"].cValue;
				// Positions that do not fit a set limit are reset from 1 to 0, so a flag set earlier is
				// removed.
				if (cPosAmount + cActAmount <= cLimit)
				{
					// Example with a limit of 150 and amounts 100, 80 and 40 in that order: 100 is
					// selected (total 100), 80 would reach 180 and is cleared, and 40 is selected
					// (total 140). A later, smaller item can therefore still fit.
					sSQL = "UPDATE tdPaymentDebtBatchPos SET ProcessFlag=1 WHERE PosID=" + rs["PosID"].lValue;
					DataMethods2.glDBExecute(oClientInfo, sSQL);
					cActAmount = cActAmount + cPosAmount;
				}
				else if (cLimit != 0)
				{
					// With a limit of 0, no position fits and this branch is skipped, so existing
					// flags stay as they are.
					sSQL = "UPDATE tdPaymentDebtBatchPos SET ProcessFlag=0 WHERE ProcessFlag=1 AND PosID=" + rs["PosID"].lValue;
					DataMethods2.glDBExecute(oClientInfo, sSQL);
				}
				rs.MoveNext();
			}
			return true;
		}
		/// <summary>
		/// Replaces placeholders for an open item: $1 with the open item number, $2 with the
		/// customer number, $3 with the address matchcode, and $4 with the cash discount formatted
		/// to two decimals. When lOpenItemID is 0, the text is returned unchanged and is not
		/// shortened.
		/// </summary>
		static string msReplaceText(ClientInfo oClientInfo, string sText, int lOpenItemID, decimal cCashDiscountAmount)
		{
			if (lOpenItemID == 0)
				return sText;
			else
			{
				string sCode;
				int lCustomerID = 0;
				if (StringFunctions.InStr(-1,sText,"$1",true) > 0)
				{
					sCode = DataMethods.gsGetDBValue(oClientInfo, "OpenItemNr", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID);
					sText = StringFunctions.Replace(sText, "$1",sCode, true);
				}
				if (StringFunctions.InStr(-1,sText,"$2",true) > 0)
				{
					lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID);
					sCode = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID);
					sText = StringFunctions.Replace(sText, "$2",sCode, true);
				}
				if (StringFunctions.InStr(-1,sText,"$3",true) > 0)
				{
					// The CustomerID read for $2 is reused here, so the open item is queried only
					// once when both placeholders occur.
					if (lCustomerID == 0)
						lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdOpenItemsDebtMain", "OpenItemID=" + lOpenItemID);
					int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID);
					sCode = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses", "AddressID=" + lAddressID);
					sText = StringFunctions.Replace(sText, "$3", sCode, true);
				}
		
				if (StringFunctions.InStr(0,sText,"$4",true) > 0)
				{
					sCode = DataTypeFunctions.gsFormatNumber(cCashDiscountAmount, 2);
					sText = StringFunctions.Replace(sText, "$4",sCode, true);
				}

				// The 200-character cut also applies to payment descriptions that pass through
				// here.
				sText = StringFunctions.Left(sText, 200); // limit for BookingText

				return sText;
			}
		}
	}
}
