/*
 * Lists the sales orders whose positions reference numbers of one coupon, as a paged report with a
 * signed net and gross total in the footer. The parameter XML flows through msGetClause and
 * msGetTables. Those two methods feed the row count, the totals query and each body page, so all
 * three always see the same rows. Without txtCouponID the clause matches nothing, and the info
 * string then asks the user to pick a coupon.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
namespace dorrador.BusinessTasks.Sales.Coupons
{

	/// <summary>
	/// Implements the report contract; holds no state, so every call rebuilds its SQL from sParams.
	/// </summary>
	internal class RptCouponSalesOrderList : IRptInterface
	{
		/// <summary>
		/// Counts the rows matching the shared tables and clause, then turns that count into a page
		/// count.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lRecords = DataMethods.glGetDBCount(oClientInfo, this.msGetTables(oClientInfo, sParams), this.msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lRecords > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division without floating point: 45 rows at a page size of 20 gives 44 /
				// 20 + 1 = 3 pages, while 0 rows skips the division and returns 0.
				lRecords = (lRecords - 1) / lPageSize + 1;
			}
			return lRecords;
		}

		/// <summary>
		/// Sums net and gross over every matching row, not just the current page, and lays the
		/// totals out under the last three header columns.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			string sFields = "";
			Recordset rsBody;
			clsRptFooter oRptFooter;
			decimal dNetto = default(decimal);
			decimal dBrutto = default(decimal);

			// The sign follows the order type's Fincancials value: 0 counts nothing, a negative
			// value adds the amount as is, and a positive value subtracts it.
			sFields = "sum(case ";
			sFields = sFields + " when t.Fincancials= 0 then 0 ";
			sFields = sFields + " when t.Fincancials < 0 then so.OrderSumGross-so.TaxSum";
			// In this branch the net (gross minus tax) is negated as a whole.
			sFields = sFields + " when t.Fincancials > 0 then -(so.OrderSumGross-so.TaxSum)";
			// A NULL Fincancials, for example when the left join finds no order type, fails every
			// comparison, so the amount is counted unsigned.
			sFields = sFields + " else so.OrderSumGross-so.TaxSum";
			sFields = sFields + " end) as SumNetto ";
			sFields = sFields + " , ";
			sFields = sFields + " Sum(case ";
			sFields = sFields + " when t.Fincancials= 0 then 0 ";
			sFields = sFields + " when t.Fincancials < 0 then so.OrderSumGross ";
			sFields = sFields + " when t.Fincancials > 0 then -so.OrderSumGross";
			sFields = sFields + " else  so.OrderSumGross";
			sFields = sFields + " end) as SumBrutto ";

			rsBody = DataMethods.grsGetDBRecordset(oClientInfo, sFields, this.msGetTables(oClientInfo, sParams), this.msGetClause(oClientInfo, sParams), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// An empty result leaves both totals at zero.
			if (rsBody.RecordCount > 0 )
			{
				dNetto = rsBody.get_Fields("SumNetto").cValue;
				dBrutto = rsBody.get_Fields("SumBrutto").cValue;
			}
			oRptFooter = new clsRptFooter();
			// Six blank cells pad the footer so that the label sits under the representative
			// column and the two sums sit under the net and gross columns of the nine-column
			// header.
			oRptFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oRptFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			// When the net total is negative, the footer keeps only the six blank cells and shows
			// no totals.
			if (dNetto >= 0)
			{
				oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe Rechnungsbelege:"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oRptFooter.gAddItem(StringFunctions.Format(dNetto, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oRptFooter.gAddItem(StringFunctions.Format(dBrutto, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			}
			return oRptFooter;
		}

		/// <summary>
		/// The report has no grouping, so there is no group footer.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Each column takes a width, a caption and an alignment; the captions are translated
		/// together once all columns are added.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();
			oHeader.gAddItem("80", "Gutschein", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("150", "Gutscheincode", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("80", "Kundennummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("80", "Belegnummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("150", "Belegart", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("80", "Belegdatum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("150", "Vertreter", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
			oHeader.gAddItem("80", "Belegsumme(Netto)", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oHeader.gAddItem("80", "Belegsumme(Brutto)", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oHeader.gbTranslateDescriptions(oClientInfo);
			return oHeader;
		}

		/// <summary>
		/// Fetches one page of rows, sorted by booking date, using the same tables and clause as
		/// the count and the footer.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sFields, sTables, sClause, sOrder;
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			sFields = "c.CouponDesc, cn.CouponNumber";
			sFields = sFields + ",so.CustomerID as EntityCustomers, so.CustomerNumber";
			sFields = sFields + ",so.OrderID as EntitySalesOrders,so.OrderNumber, so.OrderTypeDesc, so.BookingDate";
			// Leaving out the three Entity-aliased ID columns, the nine remaining fields match the
			// header columns in order, with the net amount computed as gross minus tax.
			sFields = sFields + ",r.RepresentativeID as EntityRepresentatives ,a.Matchcode, so.OrderSumGross-so.TaxSum, so.OrderSumGross";
			sTables = this.msGetTables(oClientInfo, sParams);
			sClause = this.msGetClause(oClientInfo, sParams);
			sOrder = " so.BookingDate";
			return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		}
		/// <summary>
		/// Builds the WHERE text from the parameter XML; each optional filter is ANDed onto the
		/// mandatory coupon filter.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string functionReturnValue = null;
			string sValue = null;
			sValue = XmlFunctions.gsGetXMLText(sParams, "txtCouponID");
			if (sValue.bIsNotNullOrEmpty())
			{
				functionReturnValue = "c.CouponID =" + DataTypeFunctions.glCInt(sValue).ToString();
			}
			else
			{
				// Without a coupon ID the method returns a clause that is never true at once,
				// skipping all other filters, so the report is empty.
				return "0=1";
			}

			sValue = XmlFunctions.gsGetXMLText(sParams, "txtCouponNumber");
			if (sValue.bIsNotNullOrEmpty())
				functionReturnValue = functionReturnValue.gsClauseAnd("cn.CouponNumber =" + sValue.Trim().gsStr2Sql());
			int lValue;
			DateTime dtmValue;
			// Both booking-date bounds are inclusive and are applied only when the text parses as
			// a date.
			dtmValue = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom"));
			if (DataTypeFunctions.gbDate(dtmValue))
				functionReturnValue = functionReturnValue.gsClauseAnd("so.BookingDate >=" + dtmValue.gsDate2Sql());
			dtmValue = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtDateTo"));
			if (DataTypeFunctions.gbDate(dtmValue))
				functionReturnValue = functionReturnValue.gsClauseAnd("so.BookingDate <=" + dtmValue.gsDate2Sql());
			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCustomerID"));
			if (lValue != 0)
				functionReturnValue = functionReturnValue.gsClauseAnd("so.CustomerID=" + lValue.ToString());

			// Missing input defaults to "0", and 0 or any value outside 1 to 4 adds no state
			// filter.
			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderType", "0")); ;
			switch (lValue)
			{
				case 1:
					functionReturnValue = functionReturnValue.gsClauseAnd("t.IsOffer = -1 AND t.StateOutput = 0");
					break;
				case 2:
					// Cases 2 to 4 read StateOutput as bit flags by dividing by 1, 2 or 4 and
					// testing for odd; under integer division, 6 passes cases 3 and 4 but not case
					// 2.
					functionReturnValue = functionReturnValue.gsClauseAnd("ABS(t.StateOutput/1) % 2 = 1");
					break;

				case 3:
					functionReturnValue = functionReturnValue.gsClauseAnd("ABS(t.StateOutput/2) % 2 = 1");
					break;
				case 4:
					// Case 4 also accepts any order type whose Fincancials value is nonzero,
					// whatever its output state.
					functionReturnValue = functionReturnValue.gsClauseAnd("(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
					break;
			}

			// An order type of 0 adds no filter.
			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrderType"));
			if (lValue != 0)
				functionReturnValue = functionReturnValue.gsClauseAnd("so.OrderType=" + lValue.ToString());
			return functionReturnValue;
		}
		/// <summary>
		/// Starts from coupon numbers and left-joins coupon, order position, order, representative,
		/// the representative's address and the order type.
		/// </summary>
		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			// The AddressID condition sits in the ON clause, so numbers without an address get a
			// NULL coupon and are then dropped by the c.CouponID filter.
			return "tdCouponNumbers  cn left join tdCoupons  c on c.CouponID = cn.CouponID and cn.AddressID is not null" + " left join tdSalesOrderPos sop on sop.CouponNumberID = cn.NumberID" + " left join tdSalesOrders so on so.OrderID = sop.OrderID" + " left join tdRepresentatives r on r.RepresentativeID = so.RepresentativeID" + " left join tdAddresses a on a.AddressID = r.AddressID" + " left JOIN tdSalesOrderTypes t ON so.OrderType = t.OrderType ";
		}
		/// <summary>
		/// Appends the coupon's description, after a space, to the translated title when a nonzero
		/// coupon ID is given.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			int lValue;
			string sValue = "";
			lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCouponID", ""));
			if (lValue != 0)
			{
				sValue = " " + Entities.gsGetEntityDesc(oClientInfo, "Coupons", lValue);
			}
			return Dictionary.gsTranslate(oClientInfo, "Verkaufsbelege für ") + sValue;

		}
		/// <summary>
		/// Only the no-data message is customised, and only when no coupon was chosen; every other
		/// case returns an empty string.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)

			{
				if (XmlFunctions.gsGetXMLText(sParams, "txtCouponID").bIsNullOrEmpty())
				{
					return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Gutschein aus!");
				}
			}
			return "";
		}
	}
}
