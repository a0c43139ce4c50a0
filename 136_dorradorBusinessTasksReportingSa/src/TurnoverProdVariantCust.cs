/*
 * Builds a sales report of turnover for one product, or one product variant, broken down by
 * customer, through the reporting interface. The report host passes the same XML parameter string
 * to every method. msGetClause turns it into the WHERE clause shared by the body, footer and
 * page-count queries, so all three cover the same rows. msGetCurrencyMultiplier adds the
 * conversion from the internal currency to the selected one to the body and footer sums. The body
 * loads one page of per-customer rows; the page count counts distinct customers; the footer totals
 * the whole filtered set.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	public class TurnoverProdVariantCust : IRptInterface
	{
		# region "IRptInterface Members"

		/// <summary>
		/// Example result: "Umsätze Artikel X nach Kunden (in CUR - Kurs: r )", translated. The
		/// rate part is left out when gsCurrRateInfo returns nothing.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo,string sParams)
		{
			string	sCaption;
			string	sProduct, sCurrency, sCurrRateInfo;

			sProduct = XmlFunctions.gsGetXMLText(sParams, "txtProductExt");
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);

			if (sProduct.bIsNotNullOrEmpty()) 
				sCaption = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Umsätze Artikel $1 nach Kunden "), "$1", sProduct,true);
			else
				sCaption = Dictionary.gsTranslate(oClientInfo,"Umsätze aller Artikel nach Kunden");
			sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo,"in") +  " " + sCurrency;
			if (sCurrRateInfo.bIsNotNullOrEmpty())
				sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo,"Kurs") + ": " + sCurrRateInfo;
			sCaption += " )";

			return sCaption;
		}

		/// <summary>
		/// nInfoString is ignored. The prompt is returned whenever txtProduct is missing or 0, the
		/// case where msGetClause adds "1=2" and the report stays empty.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			int	lPosProductID;

			lPosProductID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams,"txtProduct","0"));
			if (lPosProductID==0)
				return Dictionary.gsTranslate(oClientInfo,"Bitte geben Sie einen Artikel ein!");
			else
				return string.Empty;
		}

		/// <summary>
		/// There are five columns, and goGetRptFooter fills footer cells in the same order. Without
		/// the SalesRevenue permission, the gross-profit column is still added but gets the hide
		/// style.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo,string sParams)
		{
			clsRptHeader	oRptHeader;
			var 	nStyles = default(wfIRptInterface.PublicEnums.wfEnumStyles);

			oRptHeader = new clsRptHeader();

			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
				nStyles = wfIRptInterface.PublicEnums.wfEnumStyles.lHide;

			oRptHeader.gAddItem("100", "Kundennummer");
			oRptHeader.gAddItem("*", "Kurzbezeichnung");
			oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
			oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
			oRptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.lRight, "", (int) nStyles);
			oRptHeader.gbTranslateDescriptions(oClientInfo);

			return oRptHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo,string sParams, int lPage)
		{
			// The same page size is used in glGetRptPageCount, so the page numbers passed in here
			// match the count reported there.
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Any sort value with characters other than word characters, dots, whitespace or
			// commas is replaced by the customer-number default before it is put into ORDER BY.
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "c.CustomerNumber");
			if (sOrder == null || !Regex.IsMatch(sOrder, @"^[\w\.\s,]+$"))
				sOrder = "c.CustomerNumber";

			// Grouping gives one row per customer, the same unit that glGetRptPageCount counts
			// with DISTINCT CustomerID. sCurrencyMultiplier is placed inside CONVERT, so converted
			// sums become Money.
			string sSQL = "SELECT v1.CustomerID AS EntityCustomers,c.CustomerNumber,a.Matchcode,SUM(Quantity) As SumQuantity," +
										"CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") As SumTurnover," +
										"CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") As SumRevenue FROM " +
										"vwStatSalesVariants v1 " +
										"LEFT JOIN tdCustomers c ON c.CustomerID=v1.CustomerID " +
										"LEFT JOIN tdAddresses a ON a.AddressID=c.AddressID " +
										"WHERE " + msGetClause(oClientInfo, sParams) +
										" GROUP BY v1.CustomerID,c.CustomerNumber,a.Matchcode ORDER BY " + sOrder;

			// Nur bestimmte Seite aus Datenbank laden also "effiziente" Methode nutzen, da keine Summen gebraucht werden
			// Durch die erfolgte Sortierung erhalten wir im Fast RS nicht die gewünschten Daten
			return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
		}

		/// <summary>
		/// sRepeatParam is not used. The totals cover the whole filtered set, not just the current
		/// page.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo,string sParams, ref string sRepeatParam)
		{
			clsRptFooter oRptFooter = new clsRptFooter();
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			string sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover," +
										"CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM " +
										"vwStatSalesVariants v1 " +
										"LEFT JOIN tdCustomers c ON c.CustomerID=v1.CustomerID " +
										"LEFT JOIN tdAddresses a ON a.AddressID=c.AddressID " +
										"WHERE " + msGetClause(oClientInfo, sParams);

			// Summen aus Datenbank holen
			var oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

			// aus Summenfelder füllen
			oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
			// The first cell is blank under the customer number, so the label lines up under the
			// short description.
			oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
			// The quantity sum goes under "Menge" and the turnover sum under "Umsatz", in header
			// column order.
			oRptFooter.gAddItem(StringFunctions.Format(oRs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
			oRptFooter.gAddItem(StringFunctions.Format(oRs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
			// hier Permission-Abfrage für den Footer, je nachdem ob der User Sicht auf die Spalte hat.
			if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
				oRptFooter.gAddItem(StringFunctions.Format(oRs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.lRight);

			return oRptFooter;
		}

		/// <summary>
		/// Example with a page size of 20: 45 customers give (44/20)+1 = 3 pages, and 40 customers
		/// give 39/20+1 = 2 pages. No matching rows give 0 pages.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo,string sParams, ref string sInfoText)
		{
			// Ermittlung der Anzahl der Bilder
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			FastRecordset oRs = DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, "SELECT DISTINCT v1.CustomerID FROM "
																											+ "vwStatSalesVariants v1 "
																											+ "LEFT JOIN tdCustomers c ON c.CustomerID=v1.CustomerID "
																											+ "LEFT JOIN tdAddresses a ON a.AddressID=c.AddressID "
																											+ "WHERE " + msGetClause(oClientInfo, sParams));
			int lRec = oRs.RecordCount;
			oRs.Close();

			if (lRec > 0)
				return ((lRec - 1) / lPageSize) + 1;
			else
				return 0;
		}
		/// <summary>
		/// The report has no grouping, so there is never a group footer.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo,string sParams, object vntGroupValue)
		{
			return null;
		}

		#endregion

		/// <summary>
		/// Terms are appended to the clause in a fixed order. The host's FilterClause comes first,
		/// with table names rewritten to the aliases c and a used in the joins. Then come range
		/// filters, product, division, customer group, the set mark and finally entity permissions.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo,string sParams)
		{
			string	sClause, sCustomerGroup;
			int		lPosProductID, lProductVariantID;

			sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			sClause = StringFunctions.Replace(sClause, "tdCustomers", "c");
			sClause = StringFunctions.Replace(sClause, "tdAddresses", "a");

			// Filter Clause
			string sKeyclauses = "txtCustomerFromExt:c.CustomerNumber>='$1';"
													+ "txtCustomerToExt:c.CustomerNumber<='$1';"
													+ "cboPeriodFrom:v1.SalesPeriod>='$1';"
													+ "cboPeriodTo:v1.SalesPeriod<='$1'";

			// Each entry is a key and an expression, where $1 stands for that key's XML value. The
			// result is ANDed onto the filter clause.
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sKeyclauses, sParams));

			// * Filter

			lPosProductID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0"));

			lProductVariantID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboMainVariantID", "0"));
			// The variant filter applies only together with a product. Without a product, "1=2"
			// makes every query return no rows.
			if (lPosProductID != 0)
			{
				sClause = sClause.gsClauseAnd("v1.PosProductID=" + lPosProductID);

				// evt. Variante dazu
				if (lProductVariantID != 0)
					sClause = sClause.gsClauseAnd("v1.MainVariantID=" + lProductVariantID);
			}
			else
				// keine PosProdukt eingegeben also keine Ergebnisse
				sClause = sClause.gsClauseAnd("1=2");

			// alle Divisions bzw. nur die aktuelle
			sClause = sClause.gsClauseAnd("v1.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
															XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty());

			// Kundengruppe mit oder ohne Untergruppen
			sCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
			if (sCustomerGroup.bIsNotNullOrEmpty())
			{
				// Without chkSubGroups, only the exact group matches. With it, the group's tree
				// path is looked up, and LIKE path% matches that group and every group below it in
				// the tree.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("v1.CustomerGroup=" + DataTools.gsStr2Sql(sCustomerGroup));
				else
				{
					string sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
																															 "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup),
																															 "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// If no tree path is found, the code falls back to the exact group match.
					if (sCustomerGroupTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("v1.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups " +
																					"WHERE CustomerGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("v1.CustomerGroup=" + DataTools.gsStr2Sql(sCustomerGroup));
				}
			}

			// also use also the sets consituations ti calculate
			if (XmlFunctions.gsGetXMLText(sParams,"chkSplitSets").bIsNullOrEmpty())
				sClause = sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=1)");
			else
				sClause = sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=2)");

			// Entityberechtigung
			string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
			if (sEntityPermissionClause.bIsNotNullOrEmpty())
			{
				// The permission clause refers to full table names, so they are rewritten to the
				// query aliases, just like the filter clause above.
				sEntityPermissionClause = StringFunctions.Replace(sEntityPermissionClause, "tdCustomers.", "c.", false);
				sEntityPermissionClause = StringFunctions.Replace(sEntityPermissionClause, "tdAddresses.", "a.", false);
				sClause = sClause.gsClauseAnd(sEntityPermissionClause);
			}

			return sClause;
		}

		/// <summary>
		/// It returns an empty string when the selected currency is the internal unit, leaving the
		/// sums unchanged. Otherwise it returns " * m", where m is the conversion multiplier for
		/// the current period. The result is placed after SUM(...) inside CONVERT in the body and
		/// footer queries.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sSelectedCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			string sCurrInternalUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

			if (sSelectedCurrency == sCurrInternalUnit)
				return "";
			else
				return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrInternalUnit, 0, sSelectedCurrency, 0));
		}

	}
}
