/*
 * Lists purchase orders whose order type has StateOutput 2 or 6 and whose MainReferenceNumber has
 * no order of type 5 or 8, as a paged report with amounts shown in the currency chosen in the XML
 * parameters. The host calls the caption, header, body, footer and page count members separately,
 * and each one reads sParams again. The body, footer and page count queries all repeat the same
 * base filter and add msGetClause's optional booking-date range, so the pages, the totals and the
 * page count cover the same set of orders. Rows booked in another currency are converted in the
 * body and again in the footer.
 */
using System.Collections.Generic;

using dorrador.Sys.Data;
using static dorrador.Sys.Main.Tools;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Main = dorrador.Sys.Main;
using Permissions = dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
	/// <summary>
	/// No fields are kept, so every member works only from its arguments and the database.
	/// </summary>
	public class DeliveryJournalBill : wfIRptInterface.IRptInterface
	{
		#region IRptInterface Member

		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string capt = string.Empty;
			string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			// The rate text is looked up for the client's current period and not for each order's
			// booking date. If it is empty, the caption leaves out the rate part and reads like
			// "(in EUR)".
			string sCurrRate = Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);

			capt = Main.Dictionary.gsTranslate(oClientInfo, "Wareneingang ohne Rechnung");
			capt += " (" + Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrRate.bIsNotNullOrEmpty()) capt += " - " + Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
			capt += ")";

			return capt;
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Returns an empty string for every kind of info string.
			return "";
		}

		public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader header;
			// With the WWS edition the header has nine columns: project number and document type
			// follow the order number, and representative number follows the short name. Without
			// it the header has six columns.
			bool bWWS = Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS");

			header = new wfIRptInterface.clsRptHeader();

			header.gAddItem("50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			if (bWWS == true) 
			{
				header.gAddItem("30", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
				header.gAddItem("30", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			}
			header.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			header.gAddItem("50", "Lieferantennr.", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			header.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			if (bWWS == true) header.gAddItem("30", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			header.gAddItem("50", "Netto", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
			header.gAddItem("50", "Brutto", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");

			// Column descriptions are translated after all columns are added.
			header.gbTranslateDescriptions(oClientInfo, "", "*");

			return header;
		}

		public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Sys.Data.Recordset rstTemp1, rstTemp2;
			string sSQL, sCurrency;
			int lPageSize;

			lPageSize = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");

			// The WWS query adds project, order-type initials and representative columns through
			// left outer joins, so a missing project or representative still returns the order.
			// The other branch returns only the columns the six-column header needs.
			if (Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS"))
				sSQL = "SELECT tdPO.OrderID AS EntityPurchaseOrders, tdPO.OrderNumber, tdProjects.ProjectNumber, " +
						"tdPO.OrderTypeInitials, tdPO.BookingDate, " +
						"tdPO.SupplierNumber, tdPO.Matchcode, dbo.tdRepresentatives.RepresentativeNumber, " +
						"tdPO.CurrUnit AS hiddenCurrUnit, tdPO.OrderSumGross - tdPO.TaxSum AS OrderSum, tdPO.OrderSumGross, " +
						"tdPO.CurrRate AS hiddenCurrRate, tdPO.BookingPeriod AS hiddenBookingPeriod " +
						"FROM tdPurchaseOrders AS tdPO " +
						"INNER JOIN tdPurchaseOrderTypes ON tdPO.OrderType = tdPurchaseOrderTypes.OrderType " +
						"LEFT OUTER JOIN tdProjects " +
						"ON tdPO.ProjectID = tdProjects.ProjectID " +
						"LEFT OUTER JOIN tdRepresentatives " +
						"ON tdPO.RepresentativeID = tdRepresentatives.RepresentativeID " +
						"WHERE (tdPurchaseOrderTypes.StateOutput IN (2,6)) " +
						"AND ((SELECT COUNT(OrderID) FROM tdPurchaseOrders AS tdPO_2 WHERE " +
						"(MainReferenceNumber = tdPO.MainReferenceNumber) AND (OrderType IN (5,8))) = 0) ";
			else
				sSQL = "SELECT tdPO.OrderID AS EntityPurchaseOrders, tdPO.OrderNumber, tdPO.BookingDate, " +
						"tdPO.SupplierNumber, tdPO.Matchcode, tdPO.CurrUnit AS hiddenCurrUnit, " +
						"tdPO.OrderSumGross-tdPO.TaxSum AS OrderSum, tdPO.OrderSumGross,tdPO.CurrRate AS hiddenCurrRate, " +
						"tdPO.BookingPeriod AS hiddenBookingPeriod " +
						"FROM tdPurchaseOrders AS tdPO, tdPurchaseOrderTypes " +
						"WHERE (tdPO.OrderType=tdPurchaseOrderTypes.OrderType) " +
						"AND ((tdPurchaseOrderTypes.StateOutput = 2) OR (tdPurchaseOrderTypes.StateOutput = 6)) " +
						"AND ((SELECT COUNT(OrderID) FROM tdPurchaseOrders AS tdPO_2 WHERE " +
						"(MainReferenceNumber = tdPO.MainReferenceNumber) AND (OrderType IN (5,8))) = 0) ";

			// The optional date range is ANDed onto the base filter. The ORDER BY comes after it,
			// so the clause stays inside the WHERE part.
			sSQL = DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));
			// A fixed sort order keeps pages consistent between calls for different lPage values.
			sSQL += " ORDER BY tdPO.BookingDate, tdPO.OrderNumber";

			rstTemp1 = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			// The fetched page is copied, and the converted amounts are written into the copy,
			// which is the recordset returned.
			rstTemp2 = DataTools.grsCopyRecordset(rstTemp1);
			rstTemp1 = null;

			while (!rstTemp2.EOF)
			{
				// Rows already in the target currency are left as stored. For example, with
				// cboCurrency "EUR", only rows whose CurrUnit differs from "EUR" are converted.
				if (rstTemp2.get_Fields("hiddenCurrUnit").sValue != sCurrency)
				{
					double dblCurrRate;
					// A NULL stored rate is passed to the converter as 0.
					if (DataTypeFunctions.IsDBNull(rstTemp2.get_Fields("hiddenCurrRate").Value) == true) dblCurrRate = 0;
					else dblCurrRate = rstTemp2.get_Fields("hiddenCurrRate").dValue;
					// Net and gross are both converted with the row's own booking date, currency
					// and stored rate, so the two columns stay consistent with each other.
					rstTemp2.get_Fields("OrderSum").Value = Main.Currencies.gcCurrConvert(oClientInfo, rstTemp2.get_Fields("OrderSum").cValue, rstTemp2.get_Fields("BookingDate").dtValue, rstTemp2.get_Fields("hiddenCurrUnit").sValue, dblCurrRate, sCurrency);
					rstTemp2.get_Fields("OrderSumGross").Value = Main.Currencies.gcCurrConvert(oClientInfo, rstTemp2.get_Fields("OrderSumGross").cValue, rstTemp2.get_Fields("BookingDate").dtValue, rstTemp2.get_Fields("hiddenCurrUnit").sValue, dblCurrRate, sCurrency);
				}
				rstTemp2.MoveNext();
			}

			// After the loop, the cursor of the returned recordset is at EOF.
			return rstTemp2;
		}

		public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			wfIRptInterface.clsRptFooter footer;
			Sys.Data.Recordset rstTemp;
			string sSQL, sCurrency;
			double dblCurrRate;
			decimal cSum, cVatSum;

			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");

			cSum = 0;
			cVatSum = 0;

			// Unlike the body, this query is not paged, so the totals cover every matching order
			// and not just the current page. It uses the non-WWS join form in both editions, but
			// it keeps the same filter.
			sSQL = "SELECT tdPO.CurrUnit, tdPO.OrderSumGross-tdPO.TaxSum AS OrderSum, tdPO.OrderSumGross, tdPO.CurrRate, tdPO.BookingPeriod, tdPO.BookingDate FROM tdPurchaseOrders AS tdPO, tdPurchaseOrderTypes WHERE (tdPO.OrderType=tdPurchaseOrderTypes.OrderType) AND ((tdPurchaseOrderTypes.StateOutput = 2) OR (tdPurchaseOrderTypes.StateOutput = 6))AND ((SELECT COUNT(OrderID) FROM tdPurchaseOrders AS tdPO_2 WHERE (MainReferenceNumber = tdPO.MainReferenceNumber) AND (OrderType IN (5,8))) = 0) ";
			sSQL = DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));

			rstTemp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			while (rstTemp.EOF == false)
			{
				// Amounts are summed in the target currency. Matching rows are added as they are,
				// and other rows are converted with the same arguments the body uses, so the
				// totals agree with the converted row values.
				if (rstTemp.get_Fields("CurrUnit").sValue == sCurrency)
				{
					cSum += rstTemp.get_Fields("OrderSum").cValue;
					// Despite its name, cVatSum accumulates the gross amounts.
					cVatSum += rstTemp.get_Fields("OrderSumGross").cValue;
				}
				else
				{
					if (DataTypeFunctions.IsDBNull(rstTemp.get_Fields("CurrRate").Value) == true) dblCurrRate = 0;
					else dblCurrRate = rstTemp.get_Fields("CurrRate").dValue;
					cSum += Main.Currencies.gcCurrConvert(oClientInfo, rstTemp.get_Fields("OrderSum").cValue, rstTemp.get_Fields("BookingDate").dtValue, rstTemp.get_Fields("CurrUnit").sValue, dblCurrRate, sCurrency);
					cVatSum += Main.Currencies.gcCurrConvert(oClientInfo, rstTemp.get_Fields("OrderSumGross").cValue, rstTemp.get_Fields("BookingDate").dtValue, rstTemp.get_Fields("CurrUnit").sValue, dblCurrRate, sCurrency);
				}
				rstTemp.MoveNext();
			}

			footer = new wfIRptInterface.clsRptFooter();
			// For WWS, three extra blank cells go in front of the total cells to account for the
			// three extra header columns.
			if (Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS"))
			{
				footer.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
				footer.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
				footer.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
			}
			footer.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
			footer.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
			footer.gAddItem(Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
			footer.gAddItem(sCurrency, wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNNONE, "");
			// Totals get thousands grouping and two decimals, so 1234.5 is shown as 1,234.50 with
			// the culture's separators.
			footer.gAddItem(StringFunctions.Format(cSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");
			footer.gAddItem(StringFunctions.Format(cVatSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.WFALIGNRIGHT, "");

			return footer;
		}

		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// This report has no group footers.
			return null;
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			string sSQL;
			Sys.Data.Recordset rstTemp;
			int lCount, lPageSize;

			// The count uses the same base filter and date clause as the body, so the page count
			// matches the rows the body pages through.
			sSQL = "SELECT COUNT(*) FROM tdPurchaseOrders AS tdPO, tdPurchaseOrderTypes WHERE (tdPO.OrderType=tdPurchaseOrderTypes.OrderType) AND ((tdPurchaseOrderTypes.StateOutput = 2) OR (tdPurchaseOrderTypes.StateOutput = 6)) AND ((SELECT COUNT(OrderID) FROM tdPurchaseOrders AS tdPO_2 WHERE (MainReferenceNumber = tdPO.MainReferenceNumber) AND (OrderType IN (5,8))) = 0) ";
			sSQL = DataTools.gsClauseAnd(sSQL, msGetClause(oClientInfo, sParams));

			rstTemp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

			// The single COUNT(*) value is read by position, because the column has no alias.
			lCount = DataTypeFunctions.glCInt(rstTemp.get_Fields(0).Value);
			if (lCount > 0)
			{
				lPageSize = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// This is ceiling division. With a page size of 50, 100 rows give (99)/50+1 = 2
				// pages and 101 rows give (100)/50+1 = 3 pages. When there are no rows, the method
				// returns 0 without reading the page size.
				return (lCount - 1) / lPageSize + 1;
			}
			else return 0;
		}

		#endregion

		#region Member Functions

		/// <summary>
		/// Builds the shared booking-date filter from txtBookingDateFrom and txtBookingDateTo. Both
		/// bounds are inclusive, and each bound is added only when its text passes IsDate. If
		/// neither bound is valid, the method returns the empty starting string. The column name is
		/// not qualified, so it is resolved against the tables of the calling query.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			string sBookingDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom");
			string sBookingDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo");

			sClause = DataTools.gsClauseAnd(sClause, "BookingDate>=" + DataTools.gsDate2Sql(sBookingDateFrom), DataTypeFunctions.IsDate(sBookingDateFrom));
			sClause = DataTools.gsClauseAnd(sClause, "BookingDate<=" + DataTools.gsDate2Sql(sBookingDateTo), DataTypeFunctions.IsDate(sBookingDateTo));

			return sClause;
		}

		#endregion
	}
}
