/*
 * Stores, on each sales-order commission row, the percentage of the customer's invoices that has
 * been paid. The parameter string is split on semicolons into application name, date from, date to
 * and a flag, and each method parses it again through the private helpers. bGetItemList yields the
 * customer IDs that bProcessItem takes one at a time. For "officeline", bOpenBatch starts a
 * BatchTransfer open-items session and copies its properties into oParams, bProcessItem hands
 * oParams back when it fetches a customer's items, and bCloseBatch ends the session; "fms" and
 * "dorrador" read the local open-item tables instead.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.OpenItems.TransferAccounting;
namespace dorrador.BusinessTasks.Sales.OrderComm
{
	public class CheckPayments : IServerProcess
	{
		/// <summary>
		/// Only the "officeline" path has a batch to close; other applications succeed without
		/// work.
		/// </summary>
		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			if (msApp(sParams) == "officeline")
				return BatchTransfer.gbCloseOpenItemsBatch(oClientInfo, oParams);
			else
				return true;
		}
		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			return true;
		}
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			Recordset oRs = null;
			FastString sbIL = new FastString();
			bool bFirst = false;
			string sWhereClause = "";
			if (msApp(sParams) != "officeline")
			{
				// Outside "officeline" the customers are limited to open-item documents dated
				// within the requested range; for "officeline" every customer with commissions and
				// a local open item is listed.
				sWhereClause += "oids.DocumentDate>=" + DataTools.gsDate2Sql(mdtDateFrom(sParams)) + " AND " + " oids.DocumentDate<=" + DataTools.gsDate2Sql(mdtDateTo(sParams));
			}

			// The invoice recipient is InvoiceTo when it is set and non-zero, otherwise the
			// ordering customer, so open items are matched to whoever was billed.
			oRs = DataMethods.grsGetDBRecordset(oClientInfo,  "oidm.CustomerID", "tdSalesOrderPosCommissions com " + 
					" INNER JOIN tdSalesOrders s ON com.OrderID=s.OrderID " + 
					" INNER JOIN tdOpenItemsDebtMain oidm ON oidm.CustomerID= CASE ISNULL(s.InvoiceTO,0) WHEN 0 THEN s.CustomerID ELSE s.InvoiceTo END " + 
					" INNER JOIN tdOpenItemsDebtSub oids ON oids.OpenItemID=oidm.OpenItemID " , sWhereClause, "oidm.CustomerID", "oidm.CustomerID", wfEnumDataSources.wfDataSourceData);
			// bFirst turns true once an ID has been written, so the separator goes before every
			// later ID: customers 5 and 9 give "5;9".
			while (!(oRs.EOF))
			{
				if (bFirst)
				{
					sbIL.bAppend(";");
				}
				else
				{
					bFirst = true;
				}
				sbIL.bAppend(oRs.get_Item(0).sValue);
				oRs.MoveNext();
			}
			oRs.Close();
			sItemList = sbIL.sString;
			return true;
		}
		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			if (msApp(sParams) == "officeline")
			{
				// A null result means the open-items session did not start, and the batch fails.
				DynamicObject oOpenItemParams = BatchTransfer.goStartOpenItemsBatch(oClientInfo);
				if (oOpenItemParams == null)
					return false;
				//Den Outputparami überschreiben
				for (int i = 0; i <= oOpenItemParams.lPropertyCount - 1; i++)
				{
					// Each session property is copied by name into the caller's parameter object,
					// which is how later bProcessItem calls reach the session.
					oParams.set_Prop(oOpenItemParams.get_oProperty(i).sName, oOpenItemParams.get_vntProp(oOpenItemParams.get_oProperty(i).sName));
				}
			}
			return true;
		}
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			bool bOpenServerProcess = default(bool);
			string sError = "";

			// Only the three known application names open the process; anything else records a
			// translated error and returns false.
			switch (msApp(sParams))
			{
				case "dorrador":
					bOpenServerProcess = true;
					break;
				case "officeline":
					bOpenServerProcess = true;
					break;
				case "fms":
					bOpenServerProcess = true;
					break;
				default:
					sError = "Keine unterstützte Anwendung definiert.";
					bOpenServerProcess = false;
					break;
			}
			if (sError.bIsNotNullOrEmpty())
				oClientInfo.oErrors.bAdd(00, Dictionary.gsTranslate(oClientInfo, sError), "", wfEnumErrorTypes.wfErrorTypeError);

			return bOpenServerProcess;
		}
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			bool bProcessItem = false;
			if ((msApp(sParams) == "fms") | (msApp(sParams) == "dorrador"))
			{
				Recordset oRs = default(Recordset);
				string sSql = "";
				string sWhereExists = "";
				string sPaidValue = "";

				// PaidValue is the paid share in percent over the customer's matching open items,
				// or 100 when nothing was invoiced. With the property set, only real payments
				// count; otherwise cash discount counts as paid and completed items count in full.
				// For example, invoiced 1000, paid 950, discount 20 and not completed gives 97
				// instead of 95.
				if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "CommisionPaymentWithoutCashDiscount", false))
					sPaidValue = "CASE WHEN SUM(oidm.SumInvoiced)=0 THEN 100 " + " ELSE SUM(oidm.SumPayed) * 100 / SUM(oidm.SumInvoiced) END AS PaidValue ";
				else
					sPaidValue = "CASE WHEN SUM(oidm.SumInvoiced)=0 THEN 100 " + " ELSE SUM(CASE WHEN oidm.Completed<>0 THEN oidm.SumInvoiced ELSE " + " oidm.SumPayed+oidm.SumCashDiscount END) * 100 / SUM(oidm.SumInvoiced) END AS PaidValue ";
				// With the flag set, one paid entry of the customer inside the date range
				// qualifies all of that customer's open items; without it, each open item needs
				// its own paid entry in the range.
				if (mbCheckAllOpenItems(sParams))
				{
					sWhereExists += " EXISTS(SELECT * FROM tdOpenItemsDebtSub os INNER JOIN tdOpenItemsDebtMain om2 ON os.OpenItemID=om2.OpenItemID " + " WHERE om2.CustomerID=oidm.CustomerID " + " AND os.DocumentDate>=" + DataTools.gsDate2Sql(mdtDateFrom(sParams)) + " AND os.DocumentDate<=" + DataTools.gsDate2Sql(mdtDateTo(sParams)) + " AND os.Payed<>0 ) ";
				}
				else
				{
					sWhereExists += " EXISTS(SELECT * FROM tdOpenItemsDebtSub os " + " WHERE os.OpenItemID=oidm.OpenItemID " + " AND os.DocumentDate>=" + DataTools.gsDate2Sql(mdtDateFrom(sParams)) + " AND os.DocumentDate<=" + DataTools.gsDate2Sql(mdtDateTo(sParams)) + " AND os.Payed<>0 ) ";
				}

				// Orders are linked to open items by document number equal to order number, for
				// either the ordering or the invoiced customer; the result holds one PaidValue per
				// commission row.
				sSql = "SELECT sopc.CommissionID, " + sPaidValue + "FROM tdOpenItemsDebtMain oidm " + " INNER JOIN tdOpenItemsDebtSub oids ON oids.OpenItemID=oidm.OpenItemID " + " INNER JOIN tdSalesOrders so ON (oidm.CustomerID=so.CustomerID OR oidm.CustomerID=so.InvoiceTo) AND oids.DocumentNr=so.OrderNumber " + " INNER JOIN tdSalesOrderPosCommissions sopc ON so.OrderID = sopc.OrderID" + " WHERE oidm.CustomerID=" + glCInt(sItemID).ToString() + " AND " + sWhereExists + " GROUP BY sopc.CommissionID";
				oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
				while (!oRs.EOF)
				{
					// An update that touches no row stops the item with an error, and rows updated
					// earlier in the loop keep their new rate.
					if (!(DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderPosCommissions", "CustomerPaymentRate=" + Str(oRs.get_Fields("PaidValue").cValue), "CommissionID=" + oRs.get_Fields("CommissionID").lValue.ToString()) > 0))
					{
						oClientInfo.oErrors.bAdd(00, Dictionary.gsTranslate(oClientInfo, "Es konnten nicht alle offenen Posten übertragen werden."), "", wfEnumErrorTypes.wfErrorTypeError);
						return false;
					}
					oRs.MoveNext();
				}
				bProcessItem = true;
			}
			else if ((msApp(sParams) == "officeline"))
			{
				XmlDocument oXmlOpenItems = new XmlDocument();
				// If the XML returned for the customer does not load, nothing is changed and the
				// item still reports success.
				if (oXmlOpenItems.loadXML(BatchTransfer.gsXmlGetCustomerOpenItemsBatch(oClientInfo, oParams, glCInt(sItemID))))
				{
					foreach (XmlNode oOi in oXmlOpenItems.selectNodes("//OLOpenItems/OpenItem"))
					{
						decimal cInvoice = System.Convert.ToDecimal(Val(oOi.selectSingleNode(("Invoice")).text));
						decimal cPayment = System.Convert.ToDecimal(Val(oOi.selectSingleNode(("Payment")).text));
						int iStatus = glCInt((Val(oOi.selectSingleNode(("Completed")).text)));
						decimal cPayRate = 0;
						// Completed items count as fully paid, as do items with no positive
						// invoice amount; otherwise payment over invoice gives the percentage,
						// e.g. 300 of 1200 gives 25.
						if (iStatus != 0)
							cPayRate = 100;
						else
							if (cInvoice > 0)
								cPayRate = (cPayment * 100) / cInvoice;
							else
								cPayRate = 100;
						string sDocNo = oOi.selectSingleNode(("Number")).text;
						// The order is found by number and customer ID alone, unlike the local
						// path, which also accepts InvoiceTo. A result of 0 skips the item;
						// otherwise the rate is written to every commission row of that order.
						int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrders", "OrderNumber=" + sDocNo.gs2Sql() + " AND CustomerID=" + glCInt(sItemID).ToString(), 0, wfEnumDataSources.wfDataSourceData);
						if (lOrderID > 0)
						{
							DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderPosCommissions", "CustomerPaymentRate=" + Str(cPayRate), "OrderID=" + lOrderID.ToString());
						}
					}
				}
			}
			// Applications other than the three accepted ones reach here without doing any work
			// and also report success.
			return true;
		}
		private string msApp(string sParams)
		{
			// Lower-casing makes the comparison of application names case-insensitive.
			string[] sParamArray = StringFunctions.Split(sParams, ";");
			if (sParamArray.Length != 0)
				return StringFunctions.LCase(sParamArray[0]);
			else
				return "";
		}
		private DateTime mdtDateFrom(string sParams)
		{
			string[] sParamArray = StringFunctions.Split(sParams, ";");
			// Missing dates default to one year on either side of today, so a string holding only
			// an application name yields a range of two years.
			if ((sParamArray.Length > 1))
				return gdtCDate(sParamArray[1]);
			else
				return DateTime.Today.AddYears(-1);
		}
		private DateTime mdtDateTo(string sParams)
		{
			string[] sParamArray = StringFunctions.Split(sParams, ";");
			if ((sParamArray.Length > 2))
				return gdtCDate(sParamArray[2]);
			else
				return DateTime.Today.AddYears(1);
		}
		private bool mbCheckAllOpenItems(string sParams)
		{
			// Padding with separators makes index 3 exist even when fewer than four parameters are
			// given.
			string[] sParamArray = StringFunctions.Split(sParams + ";;;;", ";");
			return gbCBool(sParamArray[3]);
		}
	}

}
