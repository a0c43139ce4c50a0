/*
 * Builds a purchase-statistics report that lists quantity and turnover per product, optionally
 * limited to one supplier group, in the currency the user picked. The report host reads the
 * parameter XML through the interface methods here: caption, column header, one page of body rows,
 * grand-total footer and page count. Body, footer and page count all use the same filter from
 * msGetClause, so totals and paging match the listed rows. Body and footer also append the same
 * multiplier from msGetCurrencyMultiplier to SUM(Turnover), so both show turnover in the same
 * currency.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
	public class TurnoverSuppGrPro : IRptInterface
	{

		#region Methods

		// ##################################################################################
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string gsGetRptCaptionRet = default;
			string sCaption = default;
			string sCurrency = default;
			string sCurrRateInfo = default;
			string sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");
			// With a supplier group chosen, its name replaces $1 in the translated text; otherwise
			// the caption covers all groups.
			if (sSupplierGroup.bIsNotNullOrEmpty())
			{
				sCaption = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Lieferantengruppe $1 nach Artikeln "), "$1", sSupplierGroup);
			}
			else
			{
				sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Lieferantengruppen nach Artikeln");
			}
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			// Rate text comes from the current period and the chosen currency; it is added to the
			// caption only when not empty.
			sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
			sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrRateInfo.bIsNotNullOrEmpty())
			{				sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;			}
			sCaption = sCaption + " )";
			gsGetRptCaptionRet = sCaption;
			return gsGetRptCaptionRet;
		}

		// ################################################################################
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// No info strings are offered; every info request gets an empty string.
			string sInfoString = default;
			sInfoString = "";
			return sInfoString;
		}

		// #######################################################################################
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader goGetRptHeaderRet = default;
			clsRptHeader oHeader;
			oHeader = new clsRptHeader();

			// die Spaltenboxen muessen genauso aufgebaut sein wie die Tabletboxen
			oHeader.gAddItem("100", "Artikelnummer");
			// The "*" width is used only for the short-description column.
			oHeader.gAddItem("*", "Kurzbezeichnung");
			// Quantity and turnover are right-aligned; these four columns line up with the four
			// columns the body query selects after EntityProducts.
			oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
			oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
			oHeader.gbTranslateDescriptions(oClientInfo);
			goGetRptHeaderRet = oHeader;
			return goGetRptHeaderRet;

		}

		// ###############################################################################
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsBody = default;
			Recordset oRs;
			// The page size here and in glGetRptPageCount comes from the same reporting setting,
			// so the page numbers the host asks for line up with the computed page count.
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sSql = default;
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// identifizieren, noetige Werte in die Klammern(aggregierte Feldnamen muessen identifiziert sein, 
			// sonst wird als Grund die doppelte Felddeklaration(SumQuantity) angegeben)

			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(ProductNumber)");
			// The sort text comes from the parameters and is put straight into the SQL. It is kept
			// only if it is a comma-separated list of plain column names or single
			// MIN/MAX/SUM/COUNT/AVG calls, each optionally followed by ASC or DESC. Anything else,
			// including null, falls back to MIN(ProductNumber).
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^\s*((MIN|MAX|SUM|COUNT|AVG)\(\s*[\w\.\[\]]+\s*\)|[\w\.\[\]]+)(\s+(ASC|DESC))?(\s*,\s*((MIN|MAX|SUM|COUNT|AVG)\(\s*[\w\.\[\]]+\s*\)|[\w\.\[\]]+)(\s+(ASC|DESC))?)*\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder = "MIN(ProductNumber)";
			// Grouping by ProductID gives one row per product, so product number and matchcode
			// must be wrapped in MIN to be selectable; the multiplier is added inside CONVERT
			// after SUM(Turnover).
			sSql = "SELECT tdStatPurchaseDetail.ProductID AS EntityProducts,    MIN(ProductNumber),MIN(Matchcode),    SUM(Quantity) AS SumQuantity,   CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover FROM tdStatPurchaseDetail LEFT JOIN tdProducts ON       tdStatPurchaseDetail.ProductID=tdProducts.ProductID  WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY "
			+ "tdStatPurchaseDetail.ProductID ORDER BY " + sOrder;

			// Only the requested page of lPageSize rows is read, not the whole result.
			oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

			rsBody = oRs;
			return rsBody;


		}

		// ##############################################################################################						 
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter goGetRptFooterRet = default;
			clsRptFooter oFooter;
			Recordset oRs;
			string sSql;
			string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// identifizieren(aggregierter Felder muessen mit "AS" identifiziert werden
			sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover FROM tdStatPurchaseDetail LEFT JOIN tdProducts ON       tdStatPurchaseDetail.ProductID=tdProducts.ProductID  WHERE " + msGetClause(oClientInfo, sParams);

			// Same join, filter and multiplier as the body, but without GROUP BY, so one row holds
			// the grand totals over all pages.
			oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			oFooter = new clsRptFooter();
			// The first cell is blank under the product-number column, and "Gesamt" sits under the
			// short description, so the totals fall under Menge and Umsatz.
			oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
			oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
			oFooter.gAddItem(StringFunctions.Format(oRs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
			oFooter.gAddItem(StringFunctions.Format(oRs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);

			goGetRptFooterRet = oFooter;
			return goGetRptFooterRet;
		}

		// ############################################################################################
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageCount = default;
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			int lCount;

			// Counts distinct ProductID over the same join and filter as the body, which matches
			// the number of grouped body rows.
			lCount = DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail LEFT JOIN tdProducts ON " + " tdStatPurchaseDetail.ProductID=tdProducts.ProductID ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatPurchaseDetail.ProductID");

			if (lCount > 0)
			{
				// Rounds up: with 45 products and a page size of 20, (45 - 1) / 20 + 1 = 3 pages;
				// with 40 products, 39 / 20 + 1 = 2.
				lPageCount = (lCount - 1) / lPageSize + 1;
			}
			else
			{
				// No matching products gives zero pages rather than one empty page.
				lPageCount = 0;
			}

			return lPageCount;
		}

		// ###################################################################
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// This report has no group footers, so it always returns null.
			return default;
		}

		// ##################################################################################
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			// Builds the WHERE text shared by body, footer and page count: free filter, range
			// fields, supplier group, division, product group and product permissions, all joined
			// with AND.
			string msGetClauseRet = default;
			string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
			string sSupplierGroupBase = default;

			#region BaseClauses

			// gemeinsamer Clauseblock
			string sClauseBase = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1';cboPeriodFrom:PurchasePeriod>='$1';cboPeriodTo:PurchasePeriod<='$1'";

			#endregion

			// Each pair in sClauseBase maps a parameter field to a condition template, with $1
			// standing for that field's value; the product-number and period ranges come from
			// here.
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseBase, sParams));

			// ---- ############################################################################################
			string sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");

			// Supplier Clause;auswerten
			if (sSupplierGroup.bIsNotNullOrEmpty())
			{
				// Without the subgroup box, only rows whose supplier group equals the chosen name
				// are kept.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSuppSubGroups").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierGroup=" + sSupplierGroup.gs2Sql());
				}
				else
				{
					// With subgroups, the group's tree value is read and every group whose tree
					// value starts with it is included, for example a base of "01.03" matches
					// "01.03" and "01.03.02".
					sSupplierGroupBase = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSupplierGroup.gs2Sql());
					if (sSupplierGroupBase.bIsNotNullOrEmpty())
					{						sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierGroup IN " + "(SELECT SupplierGroupName FROM tdSupplierGroups WHERE " + "SupplierGroupTree LIKE " + (sSupplierGroupBase + "%").gs2Sql() + ")");					}
					else
					{
						// If the group has no tree value, the filter falls back to the exact name.
						sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierGroup=" + sSupplierGroup.gs2Sql());
					}
				}
			}


			// ---- ##############################################################################################################################################
			// Divissionnr immer verwenden, wenn keine Mandantenübergreifendes Reporting gewuescht ist

			sClause = DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty());

			// ---- ############################################################################################
			string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");

			// ProductGroup Clause;auswerten
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
				}
				else
				{
					// The product group works like the supplier group, with the same prefix match
					// on ProductGroupTree; the tree value is held in sSupplierGroupBase here as
					// well.
					sSupplierGroupBase = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
					if (sSupplierGroupBase.bIsNotNullOrEmpty())
					{						sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN " + "(SELECT ProductGroupName FROM tdProductGroups WHERE " + "ProductGroupTree LIKE " + (sSupplierGroupBase + "%").gs2Sql() + ")");					}
					else
					{
						sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
					}
				}
			}

			//'---- ############################################################################################
			string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
			// The product permission clause is added only when one exists, so users see only
			// products they may access, in rows, totals and page count alike.
			if (sPermissionClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);

			msGetClauseRet = sClause;
			return msGetClauseRet;
		}

		// #########################################################################################
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sCurrencyMultiplier = default;
			string sOrigCurrUnit;
			string sInternalCurrUnit;
			// The current period serves as the year for both the internal currency unit and the
			// conversion factor.
			int lYear = oClientInfo.oClientProperties.lCurrentPeriod;
			sOrigCurrUnit = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
			sInternalCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, lYear);
			// No multiplier is needed when the chosen currency is the internal one, so the SQL
			// sums turnover unchanged.
			if (sOrigCurrUnit == sInternalCurrUnit)
			{				sCurrencyMultiplier = "";			}
			else
			{				sCurrencyMultiplier = " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lYear, sInternalCurrUnit, 0d, sOrigCurrUnit, 0d));			}
			// A non-empty result starts with " * " and is placed right after SUM(Turnover), for
			// example CONVERT(Money,SUM(Turnover) * factor).
			return sCurrencyMultiplier;
		}
		#endregion

	}
}
