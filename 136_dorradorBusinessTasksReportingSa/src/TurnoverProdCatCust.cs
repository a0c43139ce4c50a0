/*
 * Builds a paged sales statistics report of turnover per customer. It counts only products in one
 * chosen product catalog, optionally with its subcatalogs, and converts amounts into a chosen
 * currency. Every interface method reads its settings from the same XML parameter string.
 * msGetClause builds the one WHERE clause that the body query, the footer totals and the page
 * count all use, so the rows, the totals and the page numbers match. msGetCurrencyMultiplier
 * supplies the factor that both the body and the footer apply to the turnover and revenue sums.
 * With no catalog chosen, the page count is zero and the info string asks for a catalog.
 */
namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	public class TurnoverProdCatCust : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Builds the title from the selected catalog's description and the display currency. The
		/// catalog ID comes from the same txtProductCatalog parameter that msGetClause uses for
		/// filtering.
		/// </summary>
		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string functionReturnValue = null;
			string sCaption = null;
			string sCurrency = null;
			string sCurrRateInfo = null;
			int lSelectedCatalog = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			
			// Reads CatalogDesc from tdProductCatalogs by ID. The result replaces the $1
			// placeholder in the translated title text.
			sCaption = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CatalogDesc", "tdProductCatalogs", "CatalogID=" + lSelectedCatalog.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			sCaption = dorrador.Sys.Tools.StringFunctions.Replace(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze Artikelkatalog $1 nach Kunden "), "$1", sCaption, true);
			
			//Fremdwährung
			sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			sCurrRateInfo = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
			
			// Appends the currency part. For example, description "Tools", currency "USD" and rate
			// info "1.10" give "... Tools nach Kunden  (in USD - Kurs: 1.10 )" before translation.
			// With no rate info, the " - Kurs" part is left out, but the closing bracket is still
			// added.
			sCaption = sCaption + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCurrRateInfo))
			{
				sCaption = sCaption + " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
			}
			sCaption += " )";
			
			functionReturnValue = sCaption;
			
			return functionReturnValue;
			
		}
		
		/// <summary>
		/// Returns the translated "choose a catalog" prompt when the catalog ID is 0, otherwise an
		/// empty string. nInfoString does not change the result. This matches glGetRptPageCount,
		/// which returns zero pages in the same case.
		/// </summary>
		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			int lCatalogID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			if (lCatalogID == 0)
			{
				return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Artikelkatalog aus");
			}
			else
			{
				return "";
			}
		}
		
		
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader functionReturnValue = null;
			dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles lRevenueStyle = 0;
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = null;
			// The revenue column is always added, so the header keeps five columns. Without the
			// SalesRevenue task permission it only gets the invisible style.
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
			{
				lRevenueStyle = 0;
			}
			else
			{
				lRevenueStyle = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles.wcStyleInvisible;
			}
			oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
			oRptHeader.gAddItem("100", "Kundennummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignLeft);
			oRptHeader.gAddItem("*", "Kurzbezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignLeft);
			// The quantity column's style comes from the SingleQuantities property, the same
			// property that mbQuantity checks when deciding whether the footer gets a quantity
			// cell.
			oRptHeader.gAddItem("100", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight, "", mnQuantityStyle(oClientInfo));
			oRptHeader.gAddItem("100", "Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight);
			oRptHeader.gAddItem("100", "Roherlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight, "", (int)lRevenueStyle);
			
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			
			functionReturnValue = oRptHeader;
			
			return functionReturnValue;
		}
		
		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			dorrador.Sys.Data.Recordset functionReturnValue = null;
			string sSQLSelect = null;
			int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sCurrencyMulitplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			
			string sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(CustomerNumber)");
			// Falls back to MIN(CustomerNumber) unless the whole value is made of word characters,
			// dots, whitespace, commas and square brackets, or of MIN/MAX/SUM/AVG/COUNT calls on a
			// bracketed or dotted column name. For example, "MIN(Matchcode), SumTurnover DESC" is
			// kept, while "SumTurnover;X" is replaced.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder = "MIN(CustomerNumber)";
			// Each row is one CustomerID. Customer number and matchcode are wrapped in MIN because
			// they are not in GROUP BY. The multiplier string lands right after each SUM, for
			// example "CONVERT(Money,SUM(Turnover)  * 1.1)". With an empty multiplier the sums
			// stay in the internal currency.
			sSQLSelect = "SELECT tdStatSalesDetail.CustomerID AS EntityCustomers," + 
							"   MIN(CustomerNumber),MIN(Matchcode)," + 
							"   SUM(Quantity) AS SumQuantity," + 
							"  CONVERT(Money,SUM(Turnover) " + sCurrencyMulitplier + ") AS SumTurnover," + 
							"  CONVERT(Money,SUM(Revenue) " + sCurrencyMulitplier + ") AS SumRevenue" + 
							" FROM tdStatSalesDetail LEFT JOIN tdCustomers ON " +
							"       tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
							"        LEFT JOIN tdAddresses ON " +
							"        tdCustomers.AddressID=tdAddresses.AddressID " +
							" WHERE " + msGetClause(oClientInfo, sParams) +
							" GROUP BY tdStatSalesDetail.CustomerID" +
							" ORDER BY " + sOrder;
			
			// Fetches only page lPage, using the reporting page size that glGetRptPageCount also
			// uses. Both must use the same clause for the page numbers to line up.
			functionReturnValue = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQLSelect);
			
			return functionReturnValue;
		}
		
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter functionReturnValue = null;
			dorrador.Sys.Data.Recordset rsTemp = null;
			string sSQL = null;
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oRptFoot = null;
			string sCurrencyMulitplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			
			// Computes totals over all matching rows, not just the current page. There is no GROUP
			// BY, so the result is a single row, and the joins and the clause are the same as in
			// the body.
			sSQL = "SELECT SUM(Quantity) AS SumQuantity," + 
			"  CONVERT(Money,SUM(Turnover) " + sCurrencyMulitplier + ") AS SumTurnover," + 
			"  CONVERT(Money,SUM(Revenue) " + sCurrencyMulitplier + ") AS SumRevenue FROM tdStatSalesDetail" + 
			" LEFT JOIN tdCustomers ON " +
			"       tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
			"        LEFT JOIN tdAddresses ON " +
			"        tdCustomers.AddressID=tdAddresses.AddressID " +
			" WHERE " + msGetClause(oClientInfo, sParams);
			rsTemp = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			
			oRptFoot = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();
			// The cells follow the header columns: an empty cell under the customer number, then
			// the "Gesamt" label under the short name, then the sums.
			oRptFoot.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight);
			oRptFoot.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight);
			// The quantity total is added only when SingleQuantities is non-zero. Otherwise the
			// footer has one cell fewer than the header, whose quantity column then gets style 8
			// from mnQuantityStyle.
			if (mbQuantity(oClientInfo))
			{
				oRptFoot.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsTemp.get_Fields("SumQuantity").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight);
			}
			oRptFoot.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsTemp.get_Fields("SumTurnover").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight);
			
			// The revenue total is added only with the SalesRevenue permission, the same check
			// that makes the header's revenue column invisible.
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
			{
				oRptFoot.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsTemp.get_Fields("SumRevenue").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wcAlignRight);
			}
			
			functionReturnValue = oRptFoot;
			
			return functionReturnValue;
		}
		
		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int functionReturnValue = 0;
			int lPageSize = 0;
			int lRecCount = 0;
			
			int lSelectedCatalog = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			// With no catalog chosen there is nothing to report, so zero pages are returned before
			// any count query runs.
			if (lSelectedCatalog == 0) {
				return 0;
			}
			
			//Seitenumbruch falls max. Zeilenzahl pro Seite überschritten
			lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// Counts distinct CustomerIDs with the same joins and the same clause as the body.
			// This equals the number of rows that the GROUP BY in grsGetDBRecordsetPageDirect's
			// query produces.
			lRecCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail" +
					" LEFT JOIN tdCustomers ON " +
					"  tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
					"   LEFT JOIN tdAddresses ON " +
					"        tdCustomers.AddressID=tdAddresses.AddressID ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.CustomerID");
			if (lRecCount > 0)
			{
				// Rounds up to whole pages. For example, 51 customers with page size 25 give
				// (51-1)/25+1 = 3 pages, and exactly 50 customers give 49/25+1 = 2 pages.
				functionReturnValue = (lRecCount - 1) / lPageSize + 1;
			}
			else
			{
				functionReturnValue = 0;
			}
			
			return functionReturnValue;
		}
		
		/// <summary>
		/// Always returns null; no per-group footer is built for this report.
		/// </summary>
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		
		/// <summary>
		/// Joins the filter conditions with AND, in this order: the caller's FilterClause, the
		/// customer number and period ranges, catalog membership, division, customer group, set
		/// handling and the Customers entity permission clause.
		/// </summary>
		private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string functionReturnValue = null;
			string sClause = null;
			string sXMLClause = null;
			string sCustGroup = null;
			string sCustGroupTree = null;
			int lCatalogID = 0;
			string sCatalogTree = null;
			
			sClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			
			
			// Each entry has the form "control:column condition", separated by ';'.
			// gsBuildClauseFromXML puts the value of the named parameter control in place of $1.
			sXMLClause = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1';cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
			sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sXMLClause, sParams));
			
			//Katalog
			lCatalogID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
			// Catalog filter, applied only when a non-zero catalog ID was given.
			if (lCatalogID != 0)
			{
				// Without chkSubCatalogs, a sales row qualifies only if its product is directly in
				// the chosen catalog.
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "")))
				{
					
					sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, " EXISTS(SELECT * FROM tdProductCatalogProducts pcp" + 
						" WHERE tdStatSalesDetail.ProductID=pcp.ProductID" + 
						" AND pcp.CatalogID=" + lCatalogID.ToString() + ")");
				}
				else
				{
					//Untereinge-Hierarchie beachten
					sCatalogTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatalogID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					//Untereinge-Hierarchie beachten
					if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sCatalogTree))
					{
						// No CatalogTree value is stored for the catalog, so the subcatalog option
						// falls back to direct membership.
						sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, " EXISTS(SELECT * FROM tdProductCatalogProducts pcp" + 
							" WHERE tdStatSalesDetail.ProductID=pcp.ProductID" + 
							" AND pcp.CatalogID=" + lCatalogID.ToString() + ")");
					}
					else
					{
						// Matches the chosen catalog and every catalog whose CatalogTree starts
						// with its tree. For example, tree "0102" selects catalogs with trees
						// "0102", "010201" and so on. gs2Sql formats the pattern as an SQL
						// literal.
						sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, " EXISTS(SELECT * FROM tdProductCatalogProducts pcp " + 
							" INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " + 
							" WHERE tdStatSalesDetail.ProductID=pcp.ProductID" + 
							" AND pc.CatalogID IN " +  
							"    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + dorrador.Sys.Data.Extensions.gs2Sql(sCatalogTree + "%") + "))");
					}
				}
			}
			
			
			//Mandantnummer
			sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")));
			
			
			//Kundengruppe
			sCustGroup = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			// Customer group filter, used only when a group name was chosen. Without chkSubGroups
			// it is a plain equality test on tdCustomers.CustomerGroup.
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustGroup))
			{
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "")))
				{
					sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustGroup));
				}
				else
				{
					// Looks up the group's CustomerGroupTree by group name. If no tree is stored,
					// the equality test below is used instead.
					sCustGroupTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustGroup), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustGroupTree))
					{
						// Includes every group whose tree starts with the chosen group's tree, so
						// subgroups at any depth count.
						sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + dorrador.Sys.Data.Extensions.gs2Sql(sCustGroupTree + "%") + ")");
					}
					else
					{
						sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustGroup));
					}
				}
			}
			
			// CombinationsMark 0 is always included. Mark 1 is added by default, and mark 2
			// replaces it when chkSplitSets is set, so the two kinds of set rows are never summed
			// together.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "")))
			{
				sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
			}
			else
			{
				sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");
			}
			
			// The entity permission clause for Customers is appended last, and only when it is
			// non-empty.
			string sAdrClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sAdrClause))
			{
				sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, sAdrClause);
			}
			
			functionReturnValue = sClause;
			
			return functionReturnValue;
		}
		
		/// <summary>
		/// Returns an SQL fragment to append after SUM(...). It is empty when the selected currency
		/// equals the internal currency unit for the client's current period. Otherwise it is " *
		/// factor", where the factor converts from internal to selected currency.
		/// </summary>
		private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			//Fremdwährung
			string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sCurrencyInternal = null;
			int lFiscalYear = oClientInfo.oClientProperties.lCurrentPeriod;
			
			sCurrencyInternal = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lFiscalYear);
			if (sCurrency == sCurrencyInternal)
			{
				return "";
			}
			else
			{
				// Str formats the factor as text for the SQL. For example, a factor of 1.1 gives "
				// * 1.1".
				return " * " + dorrador.Sys.Tools.DataTypeFunctions.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lFiscalYear, sCurrencyInternal, 0, sCurrency, 0));
			}
		}
		
		
		/// <summary>
		/// True when the SingleQuantities property in tdGeneralProperties is non-zero. A missing
		/// property reads as 0 through the default argument.
		/// </summary>
		private bool mbQuantity(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			bool functionReturnValue = false;
			if (dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
			{
				functionReturnValue = true;
			}
			else
			{
				functionReturnValue = false;
			}
			return functionReturnValue;
		}
		
		/// <summary>
		/// The opposite test to mbQuantity: style 8 when SingleQuantities is 0 or missing, else 0.
		/// Header and footer therefore follow the same setting.
		/// </summary>
		private int mnQuantityStyle(dorrador.Sys.Data.ClientInfo oClientInfo)
		{
			int functionReturnValue = 0;
			if (dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
			{
				functionReturnValue = 8;
			}
			else
			{
				functionReturnValue = 0;
			}
			return functionReturnValue;
		}
	}
}
