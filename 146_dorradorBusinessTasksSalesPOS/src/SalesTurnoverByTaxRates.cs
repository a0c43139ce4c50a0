/*
 * Builds a report of point-of-sale turnover for one till close, grouped by currency and by tax key
 * and rate, with net, tax and gross columns. The close ID is read from the txtCloseID element of
 * the XML parameter string. msGetTables and msGetClause supply the shared FROM and WHERE text for
 * the body query, the per-currency footer query and the page count, so all three see the same
 * joined rows. The footer repeats the body's aggregate expressions with an extra currency filter,
 * so its totals match the grouped body lines.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Sales.POS
{
	// Umsätze gruppiert nach Steuersatz
	public class SalesTurnoverByTaxRates : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze nach Steuersatz");

            // LEFT JOINs keep the close row even when its employee, address or point of sale is
            // missing, in which case those caption fields come back empty.
            Recordset rstClose = DataMethods.grsGetDBRecordset(oClientInfo, "ka.CloseDate, a.Matchcode, pos.PointOfSaleDesc, ka.CloseNumber", 
								    "tdPOSClose ka   LEFT JOIN tdEmployees e ON e.EmployeeID=ka.EmployeeID" +
								    "   LEFT JOIN tdAddresses a ON a.AddressID=e.AddressID" +
                                    "   LEFT JOIN tdPOSPointOfSales pos ON pos.PointOfSaleID=ka.PointOfSaleID",
									"ka.CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// With no matching close, the caption is only the translated title.
			if (!rstClose.EOF)
			{
				sCaption += "<br><br>" + Dictionary.gsTranslate(oClientInfo, "Kassenabschluss");
				sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Datum") + ": " + rstClose["CloseDate"].dtValue.ToString();
				sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Mitarbeiter") + ": " + rstClose["Matchcode"].sValue;
				sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Kasse") + ": " + rstClose["PointOfSaleDesc"].sValue;
                sCaption += "<br>" + Dictionary.gsTranslate(oClientInfo, "Kassenabschluss-Nr") + ": " + rstClose["CloseNumber"].sValue;
            }
			return sCaption;
		}

		/// <summary>
		/// Every info string kind gets the same value, the RptGroupValue text from the parameters;
		/// nInfoString is not consulted.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
		}

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();
			oHeader.gAddItem("30", "Umsatzsteuer", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 2);
			oHeader.gAddItem("50", "Netto", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oHeader.gAddItem("50", "Steuer", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oHeader.gAddItem("50", "Brutto", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);

			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rstRptBody;


			int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeLarge);

			// The currency is the first column, aliased rptGroupValue, and the tax column is built
			// as key plus rate, e.g. key 1 with rate 19.00 gives "1 (19.00%)".
			string sColumns = "so.CurrUnit AS rptGroupValue,CONVERT(VARCHAR,sotx.TaxKey) + ' (' +  CONVERT(VARCHAR,sotx.TaxRate) + '%)', ";

			// Amounts are multiplied by -1*Sign(Fincancials), so an order type with Fincancials -1
			// counts positive and one with +1 counts negative. For PriceType -1, TaxBase is used
			// as the gross amount, so TaxBase 119 with TaxValue 19 gives net 100 and gross 119.
			// Otherwise TaxBase is net, so 100 and 19 give net 100 and gross 119.
			sColumns += " SUM(CASE so.PriceType WHEN -1 THEN (sotx.TaxBase-sotx.TaxValue)*-1*Sign(sot.Fincancials) ELSE sotx.TaxBase*-1*Sign(sot.Fincancials) END) AS TaxBaseOrder," +
				" SUM(sotx.TaxValue*-1*Sign(sot.Fincancials)) AS TaxValueOrder," +
				" SUM(CASE so.PriceType WHEN -1 THEN sotx.TaxBase*-1*Sign(sot.Fincancials) ELSE (sotx.TaxBase+sotx.TaxValue)*-1*Sign(sot.Fincancials) END) AS SumGrossOrder";

			string sTables = msGetTables(oClientInfo, sParams);
			string sClause = msGetClause(oClientInfo, sParams);

			string sOrderBy = "so.CurrUnit, sotx.TaxKey, sotx.TaxRate";
			// Grouping must stay identical to the GROUP BY in glGetRptPageCount, or the page count
			// will not match the paged body rows.
			string sGroup = "so.CurrUnit, sotx.TaxKey, sotx.TaxRate";

			rstRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sColumns, sTables, sClause, sOrderBy, sGroup, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			return rstRptBody;

		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
            // No overall report footer is produced; totals appear only per currency group.
            return null;
        }

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			clsRptFooter oFooter = new clsRptFooter();
			Recordset rstRptBody;

			string sColumns = " SUM(CASE so.PriceType WHEN -1 THEN (sotx.TaxBase-sotx.TaxValue)*-1*Sign(sot.Fincancials) ELSE sotx.TaxBase*-1*Sign(sot.Fincancials) END) AS TaxBaseOrder," +
				" SUM(sotx.TaxValue*-1*Sign(sot.Fincancials)) AS TaxValueOrder," +
				" SUM(CASE so.PriceType WHEN -1 THEN sotx.TaxBase*-1*Sign(sot.Fincancials) ELSE (sotx.TaxBase+sotx.TaxValue)*-1*Sign(sot.Fincancials) END) AS SumGrossOrder";

			string sTables = msGetTables(oClientInfo, sParams);
			string sClause = msGetClause(oClientInfo, sParams);

			// Narrows the shared clause to the currency of the group being closed, so each footer
			// totals just that currency.
			sClause = DataTools.gsClauseAnd(sClause, "so.CurrUnit=" + DataTools.gsStr2Sql(vntGroupValue.ToString()));

			// The query has no GROUP BY, so it returns one aggregate row for the filtered set.
			rstRptBody = DataMethods.grsGetDBRecordset(oClientInfo, sColumns, sTables, sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The translation key includes the currency value itself, e.g. "Total EUR".
			oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Total " + vntGroupValue.ToString()), Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oFooter.gAddItem(StringFunctions.Format(rstRptBody["TaxBaseOrder"].cValue, "#,##0.00"), Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oFooter.gAddItem(StringFunctions.Format(rstRptBody["TaxValueOrder"].cValue, "#,##0.00"), Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			oFooter.gAddItem(StringFunctions.Format(rstRptBody["SumGrossOrder"].cValue, "#,##0.00"), Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
			return oFooter;
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// Counts the grouped rows, not the raw order lines, by wrapping the same grouping in a
			// subquery.
			int lRecordCount = DataMethods.glGetDBCount(oClientInfo, "(SELECT so.CurrUnit FROM " + msGetTables(oClientInfo, sParams) + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY so.CurrUnit, sotx.TaxKey, sotx.TaxRate) AS SubQuery", "", "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (lRecordCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeLarge);
				// Rounds up: 45 grouped rows with a page size of 20 gives (44 / 20) + 1 = 3 pages.
				return ((lRecordCount - 1) / lPageSize + 1);
			}
			else
				return 0;
		}

		private static string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			// The inner joins drop orders that have no order type or no tax rows. The customer and
			// address joins add no columns or filters used here.
			string sTables = "tdPOSClose pc INNER JOIN tdPOSCloseSalesOrders pcso ON pcso.CloseID=pc.CloseID " +
                    " INNER JOIN tdSalesOrders so ON so.OrderID=pcso.OrderID" +
					" INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType" +
					" INNER JOIN tdSalesOrderTaxes sotx ON so.OrderID=sotx.OrderID" +
					" LEFT JOIN tdCustomers c1 ON so.CustomerID=c1.CustomerID" +
					" LEFT JOIN tdAddresses a1 ON c1.AddressID=a1.AddressID" +
					" LEFT JOIN tdCustomers c2 ON so.InvoiceTo=c2.CustomerID" +
					" LEFT JOIN tdAddresses a2 ON c2.AddressID=a2.AddressID";
			return sTables;
		}

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Order types with Fincancials 0 are excluded, since Sign(0) would zero their amounts
            // anyway.
            string sClause = "sot.Fincancials<>0";
            sClause = DataTools.gsClauseAnd(sClause, "pc.CloseID=" + mlGetAbschlussIDFromParams(sParams).ToString());
            return sClause;
        }

        private int mlGetAbschlussIDFromParams(string sParams)
        {
            // The close ID comes from the txtCloseID element and is converted with glCInt before
            // being concatenated into the SQL filters.
            return DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCloseID"));
        }
    }
}
