/*
 * Produces a purchase turnover report per product, one row per product id with summed quantity and
 * turnover. It can be limited by supplier, period and product-number ranges, purchase numbers, a
 * product group and the user's product permissions. Body, footer and page count share msGetClause
 * and the same joins of tdStatPurchaseDetail to tdProducts and tdPurchaseOrderPos, so their
 * filters and row counts agree. Turnover is converted to the selected currency with the fragment
 * from msGetCurrencyMultiplier.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys;
using static dorrador.Sys.Data.Extensions;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{


	[System.Runtime.InteropServices.ProgId("TurnoverSuppProd_NET.TurnoverSuppProd")]
	public class TurnoverSuppProd : IRptInterface
	{

		/// <summary>
		/// Returns "" when the selected currency is the internal one for the current period.
		/// Otherwise it returns " * " plus the conversion multiplier, which is appended to the
		/// turnover sum inside the SQL.
		/// </summary>
		private string msGetCurrencyMultiplier(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sCurrSelected = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sCurrInternal;

			int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sCurrInternal = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
			if (sCurrSelected == sCurrInternal)
			{
				return "";
			}
			else
			{
				return " * " + Sys.Tools.DataTypeFunctions.Str(Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrInternal, 0, sCurrSelected, 0));
			}
		}


		/// <summary>
		/// With supplier text, the $1 placeholder in the translated template is replaced by that
		/// text; otherwise the all-suppliers title is used. Currency and any rate info are then
		/// appended in brackets.
		/// </summary>
		public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sTemp = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtSupplierExt", "");
			string sCaption;
			if (sTemp.bIsNotNullOrEmpty())
			{
				sCaption = Sys.Tools.StringFunctions.Replace(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze Lieferant $1 nach Artikeln "), "$1", sTemp, true);
			}
			else
			{
				sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsätze aller Lieferanten nach Artikeln");
			}
			string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sRateInfo = Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
			sCaption = sCaption + " (" + Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sRateInfo.bIsNotNullOrEmpty())
			{
				sCaption = sCaption + " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;
			}
			sCaption += " )";
			return sCaption;
		}


		public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}


		/// <summary>
		/// Five columns that match the aliased SELECT list of the body and the footer's five items.
		/// </summary>
		public Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{

			Reporting.wfIRptInterface.clsRptHeader oRptHeader = new Reporting.wfIRptInterface.clsRptHeader();
			oRptHeader.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
			oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
			oRptHeader.gAddItem("100", "Bestellnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
			oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
			oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oRptHeader;
		}


		public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{

			Sys.Data.Recordset rsResult = default(Sys.Data.Recordset);
			string sSQL;
			int lPageSize = 0;
			lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			// cboOrder is spliced into ORDER BY, so only values made of word characters, dots,
			// commas, spaces and square brackets are kept; any other or missing value falls back
			// to Artikelnummer.
			string sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "Artikelnummer");
			if (sOrder == null || !Regex.IsMatch(sOrder, @"^[\w\., \[\]]+$"))
				sOrder = "Artikelnummer";
			// Grouping by ProductID merges all statistic rows of a product, and MIN picks one
			// product number, matchcode and purchase number per group. With several orders, only
			// the smallest purchase number shows. The LEFT JOINs keep statistic rows whose product
			// or order position has no match, with nulls in those columns.
			sSQL = "SELECT tdStatPurchaseDetail.ProductID AS EntityProducts," + " MIN(tdProducts.ProductNumber) as Artikelnummer," + "MIN(tdProducts.Matchcode) as Kurzbezeichnung,MIN(tdPurchaseOrderPos.PurchaseNumber) as Bestellnummer," + " SUM(tdStatPurchaseDetail.Quantity) AS SumQuantity," + "CONVERT(Money,SUM(tdStatPurchaseDetail.Turnover) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdStatPurchaseDetail LEFT JOIN tdProducts ON tdStatPurchaseDetail.ProductID=tdProducts.ProductID" + " LEFT JOIN tdPurchaseOrderPos ON tdPurchaseOrderPos.OrderPosID= tdStatPurchaseDetail.OrderPosID" + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY tdStatPurchaseDetail.ProductID ORDER BY " + sOrder;
			rsResult = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			return rsResult;
		}


		/// <summary>
		/// Sums every row that matches msGetClause, regardless of page. The two blanks place the
		/// translated total label under Bestellnummer and the sums under Menge and Umsatz.
		/// </summary>
		public Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{

			Reporting.wfIRptInterface.clsRptFooter oRptFooter = default(Reporting.wfIRptInterface.clsRptFooter);
			Sys.Data.Recordset rsSumData = default(Sys.Data.Recordset);
			string sSQL;
			string sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			sSQL = "SELECT SUM(tdStatPurchaseDetail.Quantity) AS SumQuantity," + " CONVERT(Money,SUM(tdStatPurchaseDetail.Turnover) " + sCurrMultiplier + ") AS SumTurnover" + " FROM tdStatPurchaseDetail LEFT JOIN tdProducts ON tdStatPurchaseDetail.ProductID=tdProducts.ProductID" + " LEFT JOIN tdPurchaseOrderPos ON tdPurchaseOrderPos.OrderPosID = tdStatPurchaseDetail.OrderPosID" + " WHERE " + msGetClause(oClientInfo, sParams);
			rsSumData = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			oRptFooter = new Reporting.wfIRptInterface.clsRptFooter();
			oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			oRptFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSumData.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSumData.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
			return oRptFooter;
		}


		/// <summary>
		/// Counts distinct ProductID values over the same joins and clause as the body, to match
		/// its GROUP BY. For example, 21 products with a page size of 20 give (21 - 1) / 20 + 1 = 2
		/// pages.
		/// </summary>
		public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			int lRecordCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdStatPurchaseDetail LEFT JOIN tdProducts ON tdStatPurchaseDetail.ProductID=tdProducts.ProductID LEFT JOIN tdPurchaseOrderPos ON tdPurchaseOrderPos.OrderPosID = tdStatPurchaseDetail.OrderPosID", msGetClause(oClientInfo, sParams), "DISTINCT tdStatPurchaseDetail.ProductID");
			if (lRecordCount > 0)
				return (lRecordCount - 1) / lPageSize + 1;
			else
				return 0;
		}


		public Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}


		/// <summary>
		/// Joins with AND, through gsClauseAnd, the caller's FilterClause and the filters built
		/// from sParams. Each semicolon-separated control:condition pair in sControls names a
		/// parameter and a condition with a $1 placeholder for its value. The supplier condition is
		/// added only for a non-zero id, and the division condition only when chkAllDivisions is
		/// empty.
		/// </summary>
		private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
		{

			string sClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			string sControls = "txtProductFromExt:" + "tdProducts.ProductNumber>='$1';" + "txtProductToExt:" + "tdProducts.ProductNumber<='$1';" + "cboPeriodFrom:" + "PurchasePeriod>='$1';" + "cboPeriodTo:" + "PurchasePeriod<='$1'";
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sControls, sParams));
			sControls = "txtPurchaseNumberFrom:" + "tdPurchaseOrderPos.PurchaseNumber>='$1';" + "txtPurchaseNumberTo:" + "tdPurchaseOrderPos.PurchaseNumber<='$1';";
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sControls, sParams));
			int lTemp = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtSupplier", Convert.ToString(0)));
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.SupplierID = " + lTemp.ToString(), lTemp != 0);
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());
			string sProductGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			// With chkSubGroups set, the group's ProductGroupTree is looked up and every group
			// whose tree starts with it is included; if no tree is found, only the exact group is
			// matched.
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
					sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
				else
				{
					string sProductGroupTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
					if (sProductGroupTree.bIsNotNullOrEmpty())
						sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
					else
						sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
				}
			}
			// Permission restrictions on Products are added last, whenever the permission lookup
			// returns a non-empty clause.
			string sEntityClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
			if (sEntityClause.bIsNotNullOrEmpty())
				sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sEntityClause);
			return sClause;
		}
	}
}
