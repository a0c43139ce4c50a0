/*
 * Builds a paged web-shop order report, either one row per order or, when products are requested,
 * one row per order position with per-order subtotals. glGetRptPageCount must run first on an
 * instance, because it sets mbWithProducts and msFrom, which the header, body, footer and filter
 * code then read. msGetClause turns the XML parameters into a shared WHERE clause that the count,
 * body and group footer all use, so each of them sees the same rows.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using Main = dorrador.Sys.Main;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using wfEnumAligns = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.Reporting.WebPortal
{
	/// <summary>
	/// Implements IRptInterface, so the report host drives it through these public methods and
	/// keeps the product mode as instance state between calls.
	/// </summary>
	public class WPWebShopOrders : IRptInterface
	{
		/// <summary>
		/// True when chkWithProducts holds any non-empty text; it switches columns, joins and
		/// filters in every later call.
		/// </summary>
		private bool mbWithProducts;

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// Both this flag and msFrom are set only here, so the other methods depend on this
			// call coming first.
			this.mbWithProducts = XmlFunctions.gsGetXMLText(sParams, "chkWithProducts", "").bIsNullOrEmpty() == false;

			if (!this.mbWithProducts)
			{
				this.msFrom = " tdSalesOrders ";
			}
			else
			{
				this.msFrom = " tdSalesOrders INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderId=tdSalesOrders.OrderId ";
			}

			long lSize;

			// Counts rows over the same FROM and clause the body uses, so with products this
			// counts positions, not orders.
			lSize = DataMethods.glGetDBCount(oClientInfo, this.msFrom, this.msGetClause(oClientInfo, sParams), "*", wfEnumDataSources.wfDataSourceData);

			if (lSize > 0)
			{
				long lPageSize;

				lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

				// Ceiling division on longs: 101 rows at page size 50 gives (100)/50+1 = 3 pages,
				// and 100 rows gives 99/50+1 = 2.
				return Convert.ToInt32((lSize - 1) / lPageSize + 1);
			}
			else
			{
				return 0;
			}
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// No report-wide footer is produced; only group footers carry totals.
			return null;
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			clsRptFooter oRptFooter = new clsRptFooter();
			Recordset rs;
			// The group value is converted to an integer before it is put into the SQL text, then
			// ANDed with the report filters so the subtotal covers only the positions shown.
			string sClause = "tdSalesOrders.OrderID = " + DataTypeFunctions.glCInt(vntGroupValue).ToString();

			sClause = DataTools.gsClauseAnd(sClause, this.msGetClause(oClientInfo, sParams));

			// Sums position columns, so this depends on msFrom holding the product join.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(tdSalesOrderPos.InternalTurnover) AS Turnover, SUM(tdSalesOrderPos.InternalRevenue) AS Revenue", this.msFrom, sClause, "", "", wfEnumDataSources.wfDataSourceData);

			if (rs.EOF == true)
			{
				return null;
			}

			// Five blank cells fill the position, number, name, quantity and unit columns of the
			// product header, so the two sums line up under Umsatz and Roherlös.
			oRptFooter.gAddItem("", wfEnumAligns.eRight);
			oRptFooter.gAddItem("", wfEnumAligns.eRight);
			oRptFooter.gAddItem("", wfEnumAligns.eRight);
			oRptFooter.gAddItem("", wfEnumAligns.eRight);
			oRptFooter.gAddItem("", wfEnumAligns.eRight);
			oRptFooter.gAddItem(rs["Turnover"].cValue.ToString("#,##0.00"), wfEnumAligns.eRight);
			oRptFooter.gAddItem(rs["Revenue"].cValue.ToString("#,##0.00"), wfEnumAligns.eRight);

			return oRptFooter;
		}

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oRptHeader = new clsRptHeader();

			// The column count and order here must match the fields selected in grsGetRptBody for
			// the same mode.
			if (this.mbWithProducts)
			{
				oRptHeader.gAddItem("40", "Posnr.", wfEnumAligns.eRight);
				oRptHeader.gAddItem("80", "Artikelnr.");
				oRptHeader.gAddItem("*", "Artikelbezeichnung");
				oRptHeader.gAddItem("60", "Menge", wfEnumAligns.eRight);
				oRptHeader.gAddItem("40", "ME");
				oRptHeader.gAddItem("80", "Umsatz", wfEnumAligns.eRight);
				oRptHeader.gAddItem("80", "Roherlös", wfEnumAligns.eRight);
			}
			else
			{
				oRptHeader.gAddItem("80", "Datum");
				oRptHeader.gAddItem("100", "Belegnummer");
				oRptHeader.gAddItem("80", "Kundennummer");
				oRptHeader.gAddItem("*", "Kundenbezeichnung");
				oRptHeader.gAddItem("80", "Netto", wfEnumAligns.eRight);
				oRptHeader.gAddItem("80", "Steuer", wfEnumAligns.eRight);
				oRptHeader.gAddItem("80", "Brutto", wfEnumAligns.eRight);
				oRptHeader.gAddItem("40", "Wkz");
			}

			return oRptHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			int lPageSize;
			string sSelect;
			string sClause;
			string sOrder;

			if (this.mbWithProducts)
			{
				// Only this mode selects an RptGroup-named column; the aliases rename columns for
				// the report.
				sSelect = "tdSalesOrderPos.OrderID AS RptGroupOrderID,tdSalesOrderPos.PosNumber,tdSalesOrderPos.ProductID AS EntityProducts,tdSalesOrderPos.ProductNumber,tdSalesOrderPos.Name1,tdSalesOrderPos.Quantity,tdSalesOrderPos.Unit,tdSalesOrderPos.InternalTurnover,tdSalesOrderPos.InternalRevenue";
			}
			else
			{
				// Netto is derived as gross sum minus tax sum rather than read from a stored
				// column.
				sSelect = "tdSalesOrders.BookingDate,tdSalesOrders.OrderID AS EntitySalesOrders,tdSalesOrders.OrderNumber,tdSalesOrders.CustomerID AS EntityCustomers,tdSalesOrders.CustomerNumber,tdSalesOrders.Matchcode,(tdSalesOrders.OrderSumGross - tdSalesOrders.TaxSum) AS Netto,tdSalesOrders.TaxSum,tdSalesOrders.OrderSumGross,tdSalesOrders.CurrUnit";
			}

			lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sClause = this.msGetClause(oClientInfo, sParams);
			sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// Order text containing anything besides word characters, whitespace, dots, commas or
			// square brackets is discarded entirely.
			if (sOrder != null && !Regex.IsMatch(sOrder, @"^[\w\s\.,\[\]]*$"))
			{
				sOrder = "";
			}
			// The order ID is always appended as a tiebreaker so that paging stays stable and the
			// positions of one order stay together for grouping. When no sort order was chosen,
			// the order ID stands alone.
			sOrder += (sOrder.Trim().bIsNotNullOrEmpty() ? ", " : "") + "tdSalesOrders.OrderID";

			if (this.mbWithProducts)
			{
				if (sOrder.bIsNotNullOrEmpty())
				{
					// Position index is appended last, so positions keep their sequence within
					// each order.
					sOrder += ", PosIndex";
				}
			}

			// Fetches only the requested page using the settings page size, matching the page
			// count computed earlier.
			rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, this.msFrom, sClause, "", sOrder, wfEnumDataSources.wfDataSourceData);
			return rs;
		}

		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Webshopbestellungen");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{

			string sReturn = "";
			Recordset rs;
			string sClause = "";

			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				sReturn = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");

				// Looks up the order by its converted ID; a missing order makes the whole title
				// null.
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "BookingDate,OrderNumber,CustomerNumber,Matchcode", "tdSalesOrders", "tdSalesOrders.OrderID = " + DataTypeFunctions.glCInt(sReturn).ToString(), "", "", wfEnumDataSources.wfDataSourceData);
			
				if (rs.EOF == true)
				{
					return null;
				}
				// Each field is appended with a trailing ", ", so the title ends in a separator.
				for (int lRow=0; lRow <= rs.Fields.Count()-1; lRow++) {
					sClause = sClause + rs[lRow].ToString() + ", ";
				}
				// The "$EntitySalesOrders$" prefix is put before the field list; any other
				// info-string request returns an empty string.
				sReturn = "$EntitySalesOrders$" + sClause;
			}

			return sReturn;
		}

		/// <summary>
		/// Private Functions
		/// </summary>

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			string sRangeClause;
			string sPosGrp;
			string sGrp;
			string sGrpTree;
			var sCustomerGrp = "";
			var sPosGrpClause = "";

			// The template pairs each parameter name with a condition containing $1 and is passed
			// with the parameters to gsBuildClauseFromXML.
			sRangeClause = "txtCustomerFrom: tdSalesOrders.CustomerID >='$1';txtCustomerTo: tdSalesOrders.CustomerID <='$1';";

			sGrp = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");

			if (sGrp.bIsNotNullOrEmpty())
			{
                // Without the subgroup checkbox, only the exact group name matches.
                if (XmlFunctions.gsGetXMLText(sParams, "chkCustomerSubGroup", "").bIsNullOrEmpty())
                {
	                sCustomerGrp = "CustomerGroup=" + DataTools.gsStr2Sql(sGrp);
                }
                else
                {
	                // Reads the group's tree value so that subgroups can be matched by prefix.
	                sGrpTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sGrp), "", wfEnumDataSources.wfDataSourceData);

	                if (sGrpTree.bIsNotNullOrEmpty())
	                {
		                // LIKE on the tree value plus "%" matches every group whose tree value
		                // starts with the chosen one; if no tree value is found, the code falls
		                // back to an exact match.
		                sCustomerGrp = "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + DataTools.gsStr2Sql(sGrpTree + "%") + ")";
	                }
	                else
	                {
		                sCustomerGrp = "CustomerGroup=" + DataTools.gsStr2Sql(sGrp);
	                }
                }
			}

			if (sCustomerGrp.bIsNotNullOrEmpty())
			{
				sClause = DataTools.gsClauseAnd(sClause, sCustomerGrp);
			}

			if (this.mbWithProducts)
			{
				// Product range filters are added only in product mode, because tdSalesOrderPos is
				// joined only then.
				sRangeClause = sRangeClause + "txtProductFrom: tdSalesOrderPos.ProductID >='$1';txtProductTo: tdSalesOrderPos.ProductID <='$1';";

				sPosGrp = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");

				if (sPosGrp.bIsNotNullOrEmpty())
				{
					if (XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
					{
						sPosGrpClause = "tdSalesOrderPos.ProductGroup=" + DataTools.gsStr2Sql(sPosGrp);
					}
					else
					{
						// Same prefix-matching scheme as for customer groups, applied to product
						// groups.
						sGrpTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + DataTools.gsStr2Sql(sPosGrp), "", wfEnumDataSources.wfDataSourceData);

						if (sGrpTree.bIsNotNullOrEmpty())
						{
							sPosGrpClause =
								"tdSalesOrderPos.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGrpTree + "%").gs2Sql() + ")";
						}
						else
						{
							sPosGrpClause = "tdSalesOrderPos.ProductGroup=" + DataTools.gsStr2Sql(sPosGrp);
						}
					}
				}

				if (sPosGrpClause.bIsNotNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, sPosGrpClause);
				}
			}

			// Group filters come first, then the ranges; gsClauseAnd combines the parts with AND.
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sRangeClause, sParams));
			// Every query is restricted to OrderType 7, whatever the parameters.
			sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.OrderType = 7");

			// Unless all divisions are requested, rows are limited to the division in the client
			// properties.
			if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
			{
				sClause = DataTools.gsClauseAnd(sClause, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			}

			string sFromDate;
			string sToDate;
			DateTime dtFromDate;
			DateTime dtToDate;

			sFromDate = XmlFunctions.gsGetXMLText(sParams, "txtFromDate", "");
			sToDate = XmlFunctions.gsGetXMLText(sParams, "txtToDate", "");

			if (DataTypeFunctions.gbDate(sFromDate))
			{
				dtFromDate = DataTypeFunctions.gdtCDate(sFromDate);
				sClause = sClause.gsClauseAnd(" tdSalesOrders.OrderDate >= " + dtFromDate.gs2Sql());
			}

			if (DataTypeFunctions.gbDate(sToDate))
			{
				dtToDate = DataTypeFunctions.gdtCDate(sToDate);
				// The end date is exclusive of the following day: a to-date of the 10th becomes
				// OrderDate < the 11th, so orders at any time on the 10th still match.
				sClause = sClause.gsClauseAnd(" tdSalesOrders.OrderDate < " + dtToDate.AddDays(1).gs2Sql());
			}

			return sClause;
		}

		/// <summary>
		/// Holds the FROM text that glGetRptPageCount sets; it stays empty until that call.
		/// </summary>
		private string msFrom = "";
	}
}
