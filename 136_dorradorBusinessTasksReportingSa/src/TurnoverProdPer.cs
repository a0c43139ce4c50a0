/*
 * Builds a per-period product sales report for one year. It can cover a single product and can
 * compare each period with the previous year or with plan values. The caption, header, body and
 * footer each read the same XML parameter string (cboYear, cboCompareValues, cboCompareMode,
 * cboCurrency, txtProduct, chkAllDivisions, chkSplitSets), so their columns line up only while
 * each method branches on those values in the same way. The body returns one row per period from
 * tdPeriods, filled by correlated subqueries against the statistics or budget table. The footer
 * sums those tables directly for the whole year. Private helpers share the SQL fragments for the
 * year range, the row filter and the currency factor.
 */
using System;
using System.Net;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;



namespace dorrador.BusinessTasks.Reporting.SalesStat
{
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

public class TurnoverProdPer : IRptInterface
{
	/// <summary>
	/// Returns HTML text made of a title, an optional comparison line after a &lt;BR&gt;, then the
	/// currency in brackets and, for a single product, its base unit. User-entered values are
	/// HTML-encoded before they are appended.
	/// </summary>
	public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
	{
		string sCaption;
		string sProductExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt");
		string sProduct = XmlFunctions.gsGetXMLText(sParams, "txtProduct");
		string sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

		// An empty txtProductExt gives the generic title; otherwise the product text is placed
		// inside the title.
		if (sProductExt.bIsNullOrEmpty())
			sCaption = Dictionary.gsTranslate(oClientInfo, "Artikelumsätze nach Perioden");
		else
		{
			sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze für Artikel");
			sCaption += " " + WebUtility.HtmlEncode(sProductExt) + " " + Dictionary.gsTranslate(oClientInfo, "nach Perioden");
		}

		// Any nonzero value other than "1" is captioned as a plan comparison, which matches how
		// the header and body treat "2".
		if (sCompare != "0")
		{
			sCaption += "<BR>";
			if (sCompare == "1")
				sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Vorjahreswerten");
			else
				sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
		}

		// Add Currency Unit
		string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
		// The rate information uses the client's current period, not the report year chosen in
		// cboYear.
		string sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
		sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + WebUtility.HtmlEncode(sCurrency);
		if (sCurrRateInfo.bIsNotNullOrEmpty())
			sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;

		// With no product the bracket closes as " )". Otherwise BaseUnit is looked up in
		// tdProducts by the product ID converted to an integer, and the bracket is closed after
		// it.
		if (sProduct.bIsNullOrEmpty())
			sCaption += " )";
		else
			sCaption += ", " + Dictionary.gsTranslate(oClientInfo, "Basismengeneinheit ") +
				" " +
				WebUtility.HtmlEncode(DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + DataTypeFunctions.glCInt(sProduct), "")) + ")";

		return sCaption;
	}

	/// <summary>
	/// No info strings are provided; every request gets an empty string.
	/// </summary>
	public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
	{
		return "";
	}

	/// <summary>
	/// Column count and order here must match the fields of the body recordset and the items of the
	/// footer, because all three follow the same cboCompareValues and cboCompareMode branches.
	/// </summary>
	public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
	{
		clsRptHeader oObjR;
		bool bShowDeviation;
		wfIRptInterface.PublicEnums.wfEnumStyles nStyleRevenue = 0;

		// Any nonzero compare mode adds a "%" column after each value/comparison pair. These
		// columns correspond to the Comp* fields that the body appends.
		bShowDeviation = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

		// Without the SalesRevenue task permission, the revenue columns stay in the layout but get
		// the hidden style. The default style value is 0.
		if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			nStyleRevenue = wfIRptInterface.PublicEnums.wfEnumStyles.cfmStHidden;

		oObjR = new clsRptHeader();

		// A cboCompareValues value outside "0", "1" and "2" adds no columns at all.
		switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
		{
			case "0":
				oObjR.gAddItem("100", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignLeft);
				// The "*" width lets the description column take the remaining space.
				oObjR.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignLeft);
				oObjR.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", 0);
				oObjR.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
				oObjR.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight,"", (int)nStyleRevenue);
				break;

			case "1":
				// The comparison layouts narrow the columns to 70 and 60 because up to eleven
				// columns must fit: Periode, Bezeichnung, and three groups of value, comparison
				// and optional %.
				oObjR.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignLeft);
				oObjR.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignLeft);
				oObjR.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", 0);
				oObjR.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", 0);
				if (bShowDeviation)
					oObjR.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);

				oObjR.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
				oObjR.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
				if (bShowDeviation)
					oObjR.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);

				oObjR.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", (int)nStyleRevenue);
				oObjR.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", (int)nStyleRevenue);
				if (bShowDeviation)
					oObjR.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", (int)nStyleRevenue);

				break;

			case "2":
				oObjR.gAddItem("70", "Periode", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignLeft);
				oObjR.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignLeft);
				oObjR.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", 0);
				oObjR.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", 0);
				if (bShowDeviation)
					oObjR.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);

				oObjR.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
				oObjR.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
				if (bShowDeviation)
					oObjR.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);

				oObjR.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", (int)nStyleRevenue);
				oObjR.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", (int)nStyleRevenue);
				if (bShowDeviation)
					oObjR.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight, "", (int)nStyleRevenue);
				break;
		}

		oObjR.gbTranslateDescriptions(oClientInfo, "", "*");
		return oObjR;
	}


	/// <summary>
	/// Returns one page of rows, one row per period of the chosen year. Each sum comes from a
	/// correlated subquery on tdPeriods.Period.
	/// </summary>
	public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
	{
		// read from database
		string sQuery = "";
		int lPageSize;
		Recordset rs;
		Recordset rsCopy;
		string sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
		string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
		lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

		// An empty string when the selected currency is the internal one; otherwise " * factor".
		// It is appended inside each money CONVERT so turnover and revenue are converted in SQL,
		// while quantities are not.
		string sCurrMultiplicator = msGetCurrencyMultiplier(oClientInfo, sParams);
		switch (sCompare)
		{
			case "0":
				// A period without matching sales rows still appears, because SUM over no rows
				// yields NULL rather than dropping the period.
				sQuery = "SELECT Period,PeriodDesc,  " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrMultiplicator + ") AS SumTurnover, " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrMultiplicator + ") AS SumRevenue " +
					"FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) +
					" ORDER BY Period";
				break;

			// Modes 1 and 2 share this query. Convert.ToInt16(sCompare) is passed as nMode, so "1"
			// reads the previous year from the statistics table and "2" reads the budget table.
			case "1":
			case "2":
				// Menge
				sQuery = "SELECT Period,PeriodDesc,  " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ") ) AS SumQuantity, " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", Convert.ToInt16(sCompare)) + ") ) AS SumQuantityBudget,";
				// Placeholder columns of 0.0 reserve the Comp* fields that the loop below fills.
				// They sit directly after each pair to match the "%" columns in the header.
				if (sCompareMode != "0")
					sQuery += " CONVERT(Money,0.0) AS CompQuantity,";
				// Turnover
				sQuery += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrMultiplicator + ") AS SumTurnover, " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", Convert.ToInt16(sCompare)) + ") " + sCurrMultiplicator + ") AS SumTurnoverBudget,";
				if (sCompareMode != "0")
					sQuery += " CONVERT(Money,0.0) AS CompTurnover,";

				// Revenue
				sQuery += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrMultiplicator + ") AS SumRevenue, " +
					"CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", Convert.ToInt16(sCompare)) + ") " + sCurrMultiplicator + ") AS SumRevenueBudget";
				if (sCompareMode != "0")
					sQuery += ", CONVERT(Money,0.0) AS CompRevenue";
				sQuery += " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) +
					" ORDER BY Period";
				break;
		}

		rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQuery);

		if ((sCompare != "0") && (sCompareMode != "0"))
		{
			// For page -1 the fetched recordset is replaced by a copy, and the Comp* fields are
			// then written into that copy.
			if (lPage == -1)
			{
				rsCopy = dorrador.Sys.Data.DataTools.grsCopyRecordset(rs);
				rs = null;
				rs = rsCopy;
			}

			// Fills each row's comparison values and then rewinds so the caller reads from the
			// first row. Example: SumQuantity 120 against SumQuantityBudget 100 gives 120 in mode
			// "1" and 20 in mode "2".
			while (!rs.EOF)
			{
				rs.get_Fields("CompQuantity").Value = mcCompare(rs.get_Fields("SumQuantity").cValue, rs.get_Fields("SumQuantityBudget").cValue, sCompareMode);
				rs.get_Fields("CompTurnover").Value = mcCompare(rs.get_Fields("SumTurnover").cValue, rs.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
				rs.get_Fields("CompRevenue").Value = mcCompare(rs.get_Fields("SumRevenue").cValue, rs.get_Fields("SumRevenueBudget").cValue, sCompareMode);
				rs.MoveNext();
			}
			rs.MoveFirst();
		}

		return rs;
	}

	/// <summary>
	/// Totals are queried directly from the sales tables for the whole year rather than added up
	/// from the body pages, so they cover every page. The filter uses SalesPeriod instead of
	/// tdPeriods.Period.
	/// </summary>
	public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
	{
		clsRptFooter oObjF;
		Recordset rsRes;
		Recordset rsResBudget = null;
		string sCompare = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
		string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
		string sQuery;

		string sCurrMultiplicator = msGetCurrencyMultiplier(oClientInfo, sParams);
		sQuery = "SELECT " +
			"CONVERT(Money,SUM(Quantity) ) AS SumQuantity, " +
			"CONVERT(Money,SUM(Turnover) " + sCurrMultiplicator + ") AS SumTurnover, " +
			"CONVERT(Money,SUM(Revenue) " + sCurrMultiplicator + ") AS SumRevenue " +
			"FROM tdStatSalesProducts AS tdSub " +
			" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) +
			msGetClauseSub(oClientInfo, sParams);

		rsRes = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);

		if (sCompare != "0")
		{
			// For mode "1" the same query runs over the previous year's SalesPeriod range.
			// Otherwise the Budget columns of tdBudgetSalesProducts are aliased to the same names,
			// so the code below reads SumQuantity, SumTurnover and SumRevenue from either source.
			if (sCompare == "1")
				sQuery = "SELECT " +
					"CONVERT(Money,SUM(Quantity) ) AS SumQuantity, " +
					"CONVERT(Money,SUM(Turnover) " + sCurrMultiplicator + ") AS SumTurnover, " +
					"CONVERT(Money,SUM(Revenue) " + sCurrMultiplicator + ") AS SumRevenue " +
					"FROM tdStatSalesProducts AS tdSub " +
					" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, true) +
					msGetClauseSub(oClientInfo, sParams);
			else
				sQuery = "SELECT " +
					"CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, " +
					"CONVERT(Money,SUM(TurnoverBudget) " + sCurrMultiplicator + ") AS SumTurnover, " +
					"CONVERT(Money,SUM(RevenueBudget) " + sCurrMultiplicator + ") AS SumRevenue " +
					"FROM tdBudgetSalesProducts AS tdSub " +
					" WHERE " + msGetPeriodClause(oClientInfo, sParams, true, false) +
					msGetClauseSub(oClientInfo, sParams);

			rsResBudget = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQuery);
		}


		// Footer items follow the header order: an empty cell under Periode, then "Gesamt" under
		// Bezeichnung.
		oObjF = new clsRptFooter();
		oObjF.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
		oObjF.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
		// Quantity
		oObjF.gAddItem(rsRes.get_Fields("SumQuantity").cValue.Format("#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
		// rsResBudget is only read inside branches where sCompare is not "0", which is the only
		// case in which it was fetched.
		if (sCompare != "0")
		{
			oObjF.gAddItem(rsResBudget.get_Fields("SumQuantity").cValue.Format("#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
			if (sCompareMode != "0")
				oObjF.gAddItem(mcCompare(rsRes.get_Fields("SumQuantity").cValue, rsResBudget.get_Fields("SumQuantity").cValue, sCompareMode).Format("#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
		}
		// Turnover
		oObjF.gAddItem(rsRes.get_Fields("SumTurnover").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
		if (sCompare != "0")
		{
			oObjF.gAddItem(rsResBudget.get_Fields("SumTurnover").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
			if (sCompareMode != "0")
				oObjF.gAddItem(mcCompare(rsRes.get_Fields("SumTurnover").cValue, rsResBudget.get_Fields("SumTurnover").cValue, sCompareMode).Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
		}
		// Revenue 
		if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
		{
			oObjF.gAddItem(rsRes.get_Fields("SumRevenue").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
			if (sCompare != "0")
			{
				oObjF.gAddItem(rsResBudget.get_Fields("SumRevenue").cValue.Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
				if (sCompareMode != "0")
					oObjF.gAddItem(mcCompare(rsRes.get_Fields("SumRevenue").cValue, rsResBudget.get_Fields("SumRevenue").cValue, sCompareMode).Format("#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.cfmAlignRight);
			}
		}

		return oObjF;
	}


	/// <summary>
	/// Pages are counted as a rounded-up division of the number of periods in the year. Example: 12
	/// periods with a page size of 10 gives (12-1)/10+1 = 2; 10 periods gives 1; none gives 0.
	/// </summary>
	public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
	{
		int lRows;
		int lCount;

		lRows = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
		lCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods", msGetPeriodClause(oClientInfo, sParams, false, false));

		if (lCount > 0)
			return (lCount - 1) / lRows + 1;
		else
			return 0;
	}

	/// <summary>
	/// The report has no groups, so no group footer is produced.
	/// </summary>
	public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
	{
		return null;
	}


	/// <summary>
	/// Period numbers span one year per block of 1000. For a year value Y the clause is "&gt;=Y000
	/// AND &lt;(Y+1)000", so (Y+1)000 is excluded. bPrevYear moves the range back one year, and
	/// bSalesPeriods picks the SalesPeriod column of the sales tables instead of tdPeriods.Period.
	/// </summary>
	private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bSalesPeriods, bool bPrevYear)
	{
		int lYear = XmlFunctions.gsGetXMLText(sParams, "cboYear").glCInt();

		if (bPrevYear)
			lYear--;

		if (bSalesPeriods)
			return " SalesPeriod>=" + lYear.ToString() + "000 AND SalesPeriod<" + (lYear + 1).ToString() + "000";
		else
			return " Period>=" + lYear.ToString() + "000 AND Period<" + (lYear + 1).ToString() + "000";
	}


	/// <summary>
	/// Builds the correlated subquery for one summed field. Mode 2 switches to the Budget field of
	/// tdBudgetSalesProducts for the same period. Mode 1 matches SalesPeriod+1000 to the row's
	/// Period, so sales from the same period one year earlier land on this year's row.
	/// </summary>
	private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode)
	{
		string sQuery;
		string sTable;

		if (nMode == 2)
		{
			sField += "Budget";
			sTable = "tdBudgetSalesProducts";
		}
		else
			sTable = "tdStatSalesProducts";

		sQuery = " SELECT SUM(" + sField + ") " +
			"FROM " + sTable + " AS tdSub";

		if (nMode == 1)
			sQuery += " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
		else
			sQuery += " WHERE tdPeriods.Period = tdSub.SalesPeriod ";

		sQuery += msGetClauseSub(oClientInfo, sParams);
		return sQuery;
	}


	/// <summary>
	/// Returns a filter in which every condition starts with " AND", so it must follow an existing
	/// WHERE condition. A product ID of 0 (or none given) means all products. An unchecked
	/// chkAllDivisions limits rows to the client's division. chkSplitSets picks CombinationsMark 2
	/// instead of 1, alongside 0.
	/// </summary>
	private string msGetClauseSub(ClientInfo oClientInfo, string sParams)
	{
		int lProductID;
		string sCondition = "";

		lProductID = XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0").glCInt();

		if (lProductID != 0)
			sCondition = " AND tdSub.ProductID = " + lProductID;

		if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
			sCondition = sCondition + " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

		if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets").bIsNullOrEmpty())
			sCondition += " AND (CombinationsMark=0 OR CombinationsMark=1)";
		else
			sCondition += " AND (CombinationsMark=0 OR CombinationsMark=2)";

		return sCondition;
	}


	/// <summary>
	/// The factor converts from the internal currency unit of the client's current period into the
	/// selected currency. It is written into the SQL text through Str().
	/// </summary>
	private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
	{
		string sCurrCode = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
		string sCurrCodeSystem;
		int lCurrentPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

		sCurrCodeSystem = Currencies.gsCurrUnitInternal(oClientInfo, lCurrentPeriod);
		if (sCurrCode == sCurrCodeSystem)
			return "";
		else
			return " * " + (Currencies.gdCurrConvertMultiplier(oClientInfo, lCurrentPeriod, sCurrCodeSystem, 0, sCurrCode, 0)).Str();
	}


	/// <summary>
	/// Mode "1" gives the value as a percentage of the comparison value, and mode "2" gives the
	/// percentage deviation from it; any other mode gives 0. Example: 150 against 120 gives 125 in
	/// mode "1" and 25 in mode "2".
	/// </summary>
	private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
	{
		try
		{
			switch (sCompareMode)
			{
				case "1":
					return cData * 100 / cDataComp;
				case "2":
					return (cData - cDataComp) * 100 / cDataComp;
			}
		}
		catch { } // prevent dividing by zero
		return 0;
	}

}
}
