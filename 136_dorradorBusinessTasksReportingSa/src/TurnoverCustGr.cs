/*
 * Builds a paged turnover report grouped by customer group for the reporting framework, through
 * the IRptInterface members that supply the caption, column header, body rows, page count and
 * totals footer. Every member reads its options from the same XML parameter string: period range,
 * comparison source (none, actual values or plan values), comparison mode, currency, sort order
 * and filters. The body, page count and footer share the WHERE clause from msGetClause and the
 * currency factor from msGetCurrencyMultiplier, so paging, rows and totals use the same filter.
 * With a comparison source, actual rows are matched against comparison rows through a full outer
 * join or, for the footer, through a separate totals query.
 */
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	/// <summary>
	/// Turnover Report by Customer Group
	/// </summary>
	public class TurnoverCustGr : IRptInterface
  {
    /// <summary>
    /// Builds the caption from the translated title and the main period range. When
    /// cboCompareValues is not "0", it adds a line break, a comparison label and the comparison
    /// period range. It ends with the target currency and, if one is returned, the exchange rate.
    /// </summary>
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      string sCaption = Dictionary.gsTranslate(oClientInfo, "Kundengruppenumsätze");
      string FromPeriod = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
      string ToPeriod = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
      // "0" means no comparison, "1" compares with actual values and "2" with plan values; any
      // other non-zero value gets the plan label.
      string CompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

      // Period values are converted with glCInt before being passed, so an empty cboPeriodFrom or
      // cboPeriodTo reaches gsGetPeriodsCaption as whatever glCInt returns for an empty string.
      sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(FromPeriod), DataTypeFunctions.glCInt(ToPeriod));
      if (CompareValues != "0")
      {
        // The local period variables are reused, so from here on they hold the comparison range.
        FromPeriod = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
        ToPeriod = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");
        sCaption += "<BR>";
        if (CompareValues == "1")
          sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
        else
          sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
        sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(FromPeriod), DataTypeFunctions.glCInt(ToPeriod));
      }
      string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
      // The rate is looked up for the client's current period, not for the report period.
      string sRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
      sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
      // The rate part is left out when gsCurrRateInfo returns null or empty.
      if (sRate.bIsNotNullOrEmpty()) sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
      sCaption += " )";
      return sCaption;
    }

    /// <summary>
    /// No info strings are supplied; every nInfoString value gets an empty string.
    /// </summary>
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      return "";
    }

    /// <summary>
    /// Declares the columns for the chosen comparison source, in the same order as the SELECT
    /// columns of grsGetRptBody from CustomerGroupName on. Any column added here needs a matching
    /// column in the body query, or the values end up under the wrong headings.
    /// </summary>
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oRptHeader;
      bool bCompareMargins;
      // Default style values for the margin and margin-percentage columns; both are replaced by 8
      // below when the user lacks the permission.
      int bStyleMargin = 0;
      int bStylePercentage = 512;

      // Any cboCompareMode other than "0" adds a "%" column after each compared pair, matching the
      // CompQuantity, CompTurnover and CompRevenue columns that the body adds for modes "1" and
      // "2".
      bCompareMargins = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

      // Without the "SalesRevenue" task permission, both margin-related column kinds get style 8
      // instead of 0 and 512.
      if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
      {
        bStyleMargin = 8;
        bStylePercentage = 8;
      }

      oRptHeader = new clsRptHeader();
      switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
      {
        // Without a comparison there are six columns: group, description, quantity, turnover,
        // margin and margin percentage.
        case "0":
          oRptHeader.gAddItem("100", "Kundengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.TextLeft);
          oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.TextLeft);
          // The quantity style comes from the SingleQuantities property through mnQuantityStyle.
          oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          oRptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          oRptHeader.gAddItem("100", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStylePercentage);
          break;

        // With comparison there are ten columns, or thirteen when a comparison mode is set: each
        // value is followed by its comparison value and, optionally, the "%" column.
        case "1":
          oRptHeader.gAddItem("70", "KundenGr", wfIRptInterface.PublicEnums.wfEnumAligns.TextLeft);
          oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.TextLeft);
          oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          if (bCompareMargins) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          if (bCompareMargins) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          oRptHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          oRptHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          if (bCompareMargins) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          oRptHeader.gAddItem("70", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStylePercentage);
          oRptHeader.gAddItem("90", "Vergl.Erlös %", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStylePercentage);
          break;

        // Same layout as case "1", with the plan captions; the last column keeps the "Vergl.Erlös
        // %" caption.
        case "2":
          oRptHeader.gAddItem("70", "KundenGr", wfIRptInterface.PublicEnums.wfEnumAligns.TextLeft);
          oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.TextLeft);
          oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          if (bCompareMargins) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", mnQuantityStyle(oClientInfo));
          oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          if (bCompareMargins) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          oRptHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          oRptHeader.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          if (bCompareMargins) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStyleMargin);
          oRptHeader.gAddItem("70", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStylePercentage);
          oRptHeader.gAddItem("90", "Vergl.Erlös %", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight, "", bStylePercentage);
          break;
      }

      // Captions are added as untranslated keys and translated in one pass here, just before
      // returning.
      oRptHeader.gbTranslateDescriptions(oClientInfo);
      return oRptHeader;
    }

    /// <summary>
    /// Builds one page of rows with SQL that is assembled from the parameters, then fetches page
    /// lPage with the reporting page size.
    /// </summary>
    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      Recordset oRecordset;
      int nPageSize;
      string sCompValues, sCompMode;
      string SQL, sCurrencyMultiplier;

      SQL = "";
      nPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
      sCompMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
      string sPeriodExpression;
      // Because the sort order is pasted into ORDER BY, it is kept only if it consists of word
      // characters, dots, square brackets, commas and spaces; otherwise sorting falls back to the
      // group name. For example "p.CustomerGroupDesc DESC" passes, while any value with a quote or
      // semicolon is replaced.
      string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
      if (!Regex.IsMatch(sOrder, @"^[\w\.\[\], ]+$"))
        sOrder = "p.CustomerGroupName";
      // Either empty or a " * factor" suffix that is placed inside each CONVERT(Money, SUM(...))
      // so that monetary sums are converted in SQL.
      sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
      // Each "param:condition" pair adds its condition with $1 replaced by that parameter's value.
      // The main range applies to alias s and the comparison range to alias b.
      sPeriodExpression = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";

      switch (sCompValues)
      {
        // Plain comma join of statistics and groups; msGetClause with bComparePeriods=false
        // supplies the join condition s.CustomerGroup=p.CustomerGroupName and the main period
        // range. The CASE returns NULL when turnover is 0 instead of dividing by zero; revenue 30
        // over turnover 120 gives 25.
        case "0":
          SQL = "SELECT p.CustomerGroupName AS EntityCustomerGroups, p.CustomerGroupName, p.CustomerGroupDesc, SUM(Quantity) AS SumQuantity, " +
            "CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, " +
            "CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent " +
            " FROM tdStatSalesCustomerGroups AS s, tdCustomerGroups AS p " +
            "WHERE " + msGetClause(oClientInfo, sParams, false, true) + " GROUP BY p.CustomerGroupName, p.CustomerGroupDesc ORDER BY " + sOrder;
          break;

        // Both comparison sources use one query shape built for actual values; case "2" is
        // switched to the plan table after the switch.
        case "1":
        case "2":
          SQL = "SELECT p.CustomerGroupName AS EntityCustomerGroups, p.CustomerGroupName, p.CustomerGroupDesc, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";

          // Mode "1" gives actual as a share of comparison, mode "2" the deviation. Quantity 150
          // against 120 gives 125 in mode "1" and 25 in mode "2". Mode "0" adds no column,
          // matching the header.
          switch (sCompMode)
          {
            case "1":
              SQL = SQL + " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
              break;

            case "2":
              SQL = SQL + " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
              break;
          }

          SQL = SQL + " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";

          switch (sCompMode)
          {
            case "1":
              SQL = SQL + " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
              break;

            case "2":
              SQL = SQL + " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
              break;
          }

			  // The revenue part ends without a trailing comma, so the optional CompRevenue column
			  // and the two percentage columns each start with their own comma.
			  SQL = SQL + " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sCurrencyMultiplier + ") AS SumRevenueBudget";
			  switch (sCompMode)
			  {
				  case "1":
					  SQL += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
					  break;

				  case "2":
					  SQL += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
					  break;
			  }
			  // Margin percentage for each side, NULL when that side's turnover sums to 0.
			  SQL += " ,CASE SUM(s.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(s.Turnover) END AS RevenuePercent1 ";
			  SQL += " ,CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(b.Revenue)*100)/SUM(b.Turnover) END AS RevenuePercent2 ";
			  // The full outer join keeps groups that have values in only one of the two periods.
			  // The join matches group, division and sales period, and the period ranges are added
			  // into the ON condition before it is closed.
			  SQL += " FROM tdCustomerGroups as p INNER JOIN (tdStatSalesCustomerGroups AS s FULL OUTER JOIN tdStatSalesCustomerGroups AS b ON (s.CustomerGroup=b.CustomerGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";

          // The group table is joined on whichever side is not NULL, so a group with only
          // comparison rows still gets a row. msGetClause with both flags true allows a NULL
          // period or division on either side, so these one-sided rows are not filtered out.
          SQL = SQL.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodExpression, sParams)) + ")) ON p.CustomerGroupName=ISNULL(s.CustomerGroup, b.CustomerGroup) " +
            "WHERE " + msGetClause(oClientInfo, sParams, true, true) + " GROUP BY p.CustomerGroupName, p.CustomerGroupDesc ORDER BY " + sOrder;
          break;
      }

      // For plan comparison, the b columns are renamed to their Budget names and the b table is
      // switched to the plan table. The column renames run before the table rename and match only
      // names with the "b." prefix.
      if (sCompValues == "2")
      {
        SQL = StringFunctions.Replace(SQL, "b.Quantity", "b.QuantityBudget", true);
        SQL = StringFunctions.Replace(SQL, "b.Turnover", "b.TurnoverBudget", true);
        SQL = StringFunctions.Replace(SQL, "b.Revenue", "b.RevenueBudget", true);
        SQL = StringFunctions.Replace(SQL, "tdStatSalesCustomerGroups AS b", "tdBudgetSalesCustomerGroups AS b", true);
      }

      // Fetches only page lPage, with nPageSize rows per page.
      oRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, nPageSize, SQL);
      return oRecordset;
    }

    /// <summary>
    /// Builds the totals row with separate total queries, with no GROUP BY, for the actual and the
    /// comparison side, then adds cells in the same column order as the header.
    /// </summary>
    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      clsRptFooter oRptFooter;
      Recordset oRecordSetTotalsActual;
      Recordset oRecordSetTotalsBudget = null;
      string sCompValues, sCompMode;
      string SQL, sCurrencyMultiplier;

      sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
      sCompMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

      sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
      // msGetClause with bBody=false and bComparePeriods=false gives the plain join and the main
      // period range.
      SQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
        "FROM tdStatSalesCustomerGroups AS s, tdCustomerGroups AS p WHERE " + msGetClause(oClientInfo, sParams, false, false);
      oRecordSetTotalsActual = DataMethods.grsGetDBRecordsetDirect(oClientInfo, SQL);

      // For "0" the comparison recordset stays null; every later access to it is inside a check
      // that sCompValues is not "0".
      switch (sCompValues)
      {
        // Actual-value comparison: same table, but msGetClause with bComparePeriods=true applies
        // the comparison period range.
        case "1":
          SQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
            "FROM tdStatSalesCustomerGroups AS s, tdCustomerGroups AS p WHERE " + msGetClause(oClientInfo, sParams, true, false);
          oRecordSetTotalsBudget = DataMethods.grsGetDBRecordsetDirect(oClientInfo, SQL);
          break;

        // Plan comparison reads the Budget columns from the plan table but aliases them to the
        // same result names, so the cell code below can use one set of field names for both
        // sources.
        case "2":
          SQL = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue " +
            "FROM tdBudgetSalesCustomerGroups AS s, tdCustomerGroups AS p WHERE " + msGetClause(oClientInfo, sParams, true, false);
          oRecordSetTotalsBudget = DataMethods.grsGetDBRecordsetDirect(oClientInfo, SQL);
          break;
      }

      // The first two cells fill the group and description columns; the second shows the
      // translated total caption.
      oRptFooter = new clsRptFooter();
      oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
      oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
      // Quantity cells are added only when SingleQuantities is non-zero, which mnQuantityStyle
      // also uses for the quantity header style.
      if (mbQuantity(oClientInfo))
      {
        oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsActual.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
        if (sCompValues != "0")
        {
          oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsBudget.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          // The "%" cells appear only when a comparison mode is set, matching the optional header
          // columns; mcCompare returns 0 when the comparison total is 0.
          if (sCompMode != "0")
            oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRecordSetTotalsActual.get_Fields("SumQuantity").cValue, oRecordSetTotalsBudget.get_Fields("SumQuantity").cValue, sCompMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
        }
      }
      oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsActual.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
      if (sCompValues != "0")
      {
        oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsBudget.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
        if (sCompMode != "0")
          oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRecordSetTotalsActual.get_Fields("SumTurnover").cValue, oRecordSetTotalsBudget.get_Fields("SumTurnover").cValue, sCompMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
      }
      // Revenue totals are added only with the "SalesRevenue" permission; without it, the footer
      // ends after the turnover cells.
      if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
      {
        oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsActual.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
        if (sCompValues != "0")
        {
          oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsBudget.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          if (sCompMode != "0")
            oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRecordSetTotalsActual.get_Fields("SumRevenue").cValue, oRecordSetTotalsBudget.get_Fields("SumRevenue").cValue, sCompMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          // Each margin-percentage cell depends on a column visibility setting. When turnover is 0
          // the cell is left blank instead of dividing, so the cell count stays the same.
          if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverCustomerGroups", "Roherlös %"))
          {
            if (oRecordSetTotalsActual.get_Item("SumTurnover").cValue != 0)
              oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsActual.get_Item("SumRevenue").cValue * 100 / (oRecordSetTotalsActual.get_Item("SumTurnover").cValue), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
            else
              oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          }
          // Comparison margin percentage, from the comparison recordset's revenue and turnover.
          if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverCustomerGroups", "Vergl.Erlös %"))
          {
            if (oRecordSetTotalsBudget.get_Item("SumTurnover").cValue != 0)
              oRptFooter.gAddItem(StringFunctions.Format((oRecordSetTotalsBudget.get_Item("SumRevenue").cValue * 100) / (oRecordSetTotalsBudget.get_Item("SumTurnover").cValue), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
            else
              oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          }
        }
        else if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverCustomerGroups", "Roherlös %"))
        {
          // Without a comparison, only the actual margin percentage can follow.
          if (oRecordSetTotalsActual.get_Item("SumTurnover").cValue != 0)
            oRptFooter.gAddItem(StringFunctions.Format(oRecordSetTotalsActual.get_Item("SumRevenue").cValue * 100 / (oRecordSetTotalsActual.get_Item("SumTurnover").cValue), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
          else
            oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.NumbersRight);
        }
      }
      return oRptFooter;
    }

    /// <summary>
    /// Counts the distinct customer groups the body query returns, using the same joins and
    /// clauses, and converts that count into a page count.
    /// </summary>
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      int nCount, nPageSize;
      string SQL, sCompValues;

      SQL = "";
      sCompValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

      nPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      string sPeriodExpression = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";

      // The three cases repeat the FROM and WHERE parts of grsGetRptBody. For "2" the plan table
      // is named directly, since no renaming step follows. Any other value leaves SQL empty.
      switch (sCompValues)
      {
        case "0":
          SQL = "SELECT COUNT(DISTINCT p.CustomerGroupName) FROM tdStatSalesCustomerGroups AS s, tdCustomerGroups AS p " + 
            "WHERE " + msGetClause(oClientInfo, sParams, false, true);
          break;

        case "1":
          SQL = "SELECT COUNT(DISTINCT p.CustomerGroupName) FROM tdCustomerGroups as p INNER JOIN (tdStatSalesCustomerGroups AS s FULL OUTER JOIN tdStatSalesCustomerGroups AS b ON (s.CustomerGroup=b.CustomerGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
          SQL = SQL.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodExpression, sParams)) + ")) ON p.CustomerGroupName=ISNULL(s.CustomerGroup, b.CustomerGroup) " +
            "WHERE " + msGetClause(oClientInfo, sParams, true, true);
          break;

        case "2":
          SQL = "SELECT COUNT(DISTINCT p.CustomerGroupName) FROM tdCustomerGroups as p INNER JOIN (tdStatSalesCustomerGroups AS s FULL OUTER JOIN tdBudgetSalesCustomerGroups AS b ON (s.CustomerGroup=b.CustomerGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
          SQL = SQL.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodExpression, sParams)) + ")) ON p.CustomerGroupName=ISNULL(s.CustomerGroup, b.CustomerGroup) " +
            "WHERE " + msGetClause(oClientInfo, sParams, true, true);
          break;
      }

      Recordset oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, SQL);
      // The count is read from the first column of the single result row.
      nCount = oRecordset.get_Fields(0).lValue;
      oRecordset.Close();

      // Rounds up: 45 groups with a page size of 20 give (44 / 20) + 1 = 3 pages. A count of 0
      // gives 0 pages.
      if (nCount > 0)
        return ((nCount - 1) / nPageSize) + 1;
      else
        return 0;
    }

    /// <summary>
    /// No group footers are produced; null is returned for every group value.
    /// </summary>
    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      return null;
    }

    /// <summary>
    /// Builds the WHERE clause shared by the body, page count and footer queries. It combines the
    /// user filter, the customer group filter, the period and division conditions, then lets
    /// "ReportClause" event handlers change the result. bComparePeriods with bBody selects the
    /// NULL-tolerant full-outer-join form; otherwise it gives the plain join form for either the
    /// main or the comparison period.
    /// </summary>
    private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
    {
      string clause;
      string sPeriodParam;

      // The free filter from the parameters is taken as written, after the table prefix is
      // replaced with the alias p so it fits the queries' aliases.
      clause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

      // convert table names
      clause = StringFunctions.Replace(clause, "tdCustomerGroups.", "p.", true);

      // An empty cboCustomerGroup adds no group condition.
      string sCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
      if (sCustomerGroup.bIsNotNullOrEmpty())
      {
        // Is the hierarchy enabled?
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
          clause = clause.gsClauseAnd("p.CustomerGroupName=" + sCustomerGroup.gs2Sql());
        else
        {
          // Hierarchy enabled
          string sTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
          // With subgroups selected, every group whose CustomerGroupTree starts with the chosen
          // group's tree value is included; if the chosen group has no tree value, only that group
          // matches.
          if (sTree.bIsNotNullOrEmpty())
            clause = clause.gsClauseAnd("p.CustomerGroupName IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
          else
            clause = clause.gsClauseAnd("p.CustomerGroupName=" + sCustomerGroup.gs2Sql());
        }
      }

      string sClause;
      // Both flags are plain bools, so & gives the same result as &&; this branch serves the
      // full-outer-join body and page count queries.
      if (bComparePeriods & bBody)
      {
        sPeriodParam = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
        sClause = XmlFunctions.gsBuildClauseFromXML(sPeriodParam, sParams);
        // A side whose period is NULL is one-sided in the outer join and is kept; if no period
        // parameters are set, the empty clause is not added at all.
        clause = clause.gsClauseAnd("((" + sClause + ") OR s.SalesPeriod IS NULL)", sClause.bIsNotNullOrEmpty());

        sPeriodParam = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
        sClause = XmlFunctions.gsBuildClauseFromXML(sPeriodParam, sParams);
        clause = clause.gsClauseAnd("((" + sClause + ") OR b.SalesPeriod IS NULL)", sClause.bIsNotNullOrEmpty());

        // Unless all divisions are chosen, both sides are limited to the client's division, again
        // letting a NULL side through.
        if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
        {
          clause = clause.gsClauseAnd("(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR s.DivisionNr IS NULL)");
          clause = clause.gsClauseAnd("(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR b.DivisionNr IS NULL)");
        }
      }
      else
      {
        // The plain form supplies the join condition itself, because the footer and the uncompared
        // body list their tables with commas.
        clause = clause.gsClauseAnd("(s.CustomerGroup=p.CustomerGroupName)");
        // Period columns are unqualified here, since in these queries only alias s has
        // SalesPeriod.
        if (bComparePeriods)
          sPeriodParam = "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1";
        else
          sPeriodParam = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
        clause = clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodParam, sParams));

        // Unless all divisions are chosen, the plain form is limited to the client's division.
        if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
        {
          clause = clause.gsClauseAnd("s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
        }
      }

      // The parameters and the current clause are passed to "ReportClause" event handlers for the
      // report named in the parameters. The clause is read back afterwards, so a handler can
      // replace it; if the property comes back missing, it is read as empty.
      DynamicObject oRequest = new DynamicObject();
      oRequest.set_Prop("Params", sParams); // Parameters
      oRequest.set_Prop("Clause", clause); // SQL WHERE-conditions
      SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oRequest);
      clause = oRequest.get_sProp("Clause", "");

      return clause;
    }

    /// <summary>
    /// Returns the currency conversion constant required to express monetary values in the requested currency
    /// </summary>
    /// <param name="oClientInfo">Information on the client</param>
    /// <param name="sParams">Parameters</param>
    /// <returns></returns>
    private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
    {
      // Returns an empty string when the requested currency equals the internal currency, so the
      // SQL keeps raw sums. Otherwise it returns " * " plus the multiplier for the current period,
      // which is placed inside the CONVERT(Money, ...) calls.
      string sRequestCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
      string sInputCurrency = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
      if (sRequestCurrency == sInputCurrency)
        return "";
      else
        return " * " + (DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sInputCurrency, 0, sRequestCurrency, 0)));
    }

    /// <summary>
    /// Calculates the comparison value of two values by using a comparison mode
    /// </summary>
    /// <param name="cData">Actual value</param>
    /// <param name="cDataComp">Comparison value</param>
    /// <param name="sCompareMode">Comparison mode (1: Percentage share, 2: Percentage deviation)</param>
    /// <returns></returns>
    private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
    {
      try
      {
        // A comparison value of 0 makes the decimal division throw DivideByZeroException, which
        // the empty catch turns into the result 0.
        switch (sCompareMode)
        {
          case "1":
            // Share: actual 150 against comparison 120 gives 125.
            return cData * 100 / cDataComp;

          case "2":
            // Deviation: actual 150 against comparison 120 gives 25; actual 90 gives -25.
            return ((cData - cDataComp) * 100) / cDataComp;
        }
      }
      catch
      {
      }
      // Reached for mode "0", any unknown mode, or a failed division.
      return 0;
    }

    /// <summary>
    /// Determines if quantities should be displayed
    /// </summary>
    private bool mbQuantity(ClientInfo oClientInfo)
    {
      // Quantities are shown when the general property SingleQuantities is non-zero; a missing
      // property counts as 0.
      if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0)
        return true;
      else
        return false;
    }

    /// <summary>
    /// Style for the quantity header columns, read from the same property as mbQuantity.
    /// </summary>
    private int mnQuantityStyle(ClientInfo oClientInfo)
    {
      // A property value of 0 gives style 8; any other value gives 0.
      if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) == 0)
        return 8;
      else
        return 0;
    }
  }
}
