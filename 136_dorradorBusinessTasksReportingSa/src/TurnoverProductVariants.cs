/*
 * Builds a paged sales report of quantity, turnover and gross revenue per product variant from
 * vwStatSalesVariants joined to tdProducts, optionally set against a comparison period. Every
 * public method reads the same XML parameter string and recomputes the compare flag itself. The
 * flag is on only when both cboComparePeriodFrom and cboComparePeriodTo are non-empty, which keeps
 * header columns, body columns and footer cells in step. msGetClause builds the shared WHERE
 * clause and lets an event rewrite it, msGetCurrencyMultiplier scales money sums into the chosen
 * currency, and mcCompare turns actual and comparison values into percentages. Body rows are
 * grouped by product and variant, and the group footer and info string both treat their group
 * value as a ProductID, matching the rptGroupValue column.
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
  /// Implements IRptInterface; it keeps no fields, so every call works only from the ClientInfo and
  /// the parameter XML passed in.
  /// </summary>
  public class TurnoverProductVariants : IRptInterface
  {
    /// <summary>
    /// Composes the caption from the translated title and the main period text. When both compare
    /// bounds are set it adds a line break, a translated "compared to actual values" note and the
    /// compare period text. It then appends the currency in brackets, with the rate when one is
    /// reported.
    /// </summary>
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      // muss zwingend gesetzt werden
      string sCaption = Dictionary.gsTranslate(oClientInfo, "Artikelvariantenumsätze");

      string sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
      string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
      string sComparePeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
      string sComparePeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

      // Only "0" (no comparison) or "1" (comparison) is ever produced here; the same flag logic is
      // repeated in the header, body and footer methods.
      string sCompareInfo = "0";

      // use periodinfo to caption
      sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));

      // Both bounds must be present; a single compare bound leaves the comparison switched off.
      if (!string.IsNullOrEmpty(sComparePeriodFrom) && !string.IsNullOrEmpty(sComparePeriodTo))
        sCompareInfo = "1";

      if (sCompareInfo != "0")
      {
        sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
        sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

        sCaption += "<BR>";

        // use periodinfo to Caption
        switch (sCompareInfo)
        {
          // Only the "1" case exists, matching the two values the flag can take.
          case "1": sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten"); break;
        }

        // The compare period caption is built from the raw compare parameters, converted to
        // integers with glCInt.
        sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sComparePeriodFrom), DataTypeFunctions.glCInt(sComparePeriodTo));
      }

      string sCurr = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
      // The rate info is looked up for the client's current period, not for the report's selected
      // periods.
      string sCurrInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurr, 0.0);

      sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurr;
      // The rate part is added only when gsCurrRateInfo returns text, so the caption ends as "(in
      // X)" or "(in X - Kurs: ...)".
      if (sCurrInfo.bIsNotNullOrEmpty())
        sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrInfo;
      sCaption += ")";

      return sCaption;
    }

    /// <summary>
    /// Returns "ProductNumber $EntityProducts$, Matchcode" for the product whose ID is in
    /// RptGroupValue, or an empty string when no such product row exists; the $EntityProducts$
    /// token is left in the text unchanged.
    /// </summary>
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      string sInfoString = string.Empty;
      // Converting through int means only an integer's digits reach the SQL condition built on the
      // next line.
      int lGroupID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));

      FastRecordset frsData = DataMethods.gfrsGetFastRecordset(oClientInfo, "ProductNumber,Matchcode", "tdProducts", "ProductID=" + lGroupID.ToString(), string.Empty, string.Empty, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (!frsData.EOF)
        sInfoString = frsData[0].sValue + " $EntityProducts$, " + frsData[1].sValue;
      // The recordset is closed whether or not a row was found.
      frsData.Close();

      return sInfoString;
    }

    /// <summary>
    /// Builds the column header whose order mirrors the body's selected columns after
    /// rptGroupValue. Without a comparison there are five columns; with one, every measure gets a
    /// compare column, and each gets a percent column when a compare mode other than "0" is chosen.
    /// </summary>
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oRptHeader;
      // Stays 0 unless the user lacks the SalesRevenue task permission, in which case the revenue
      // columns get the responsive Max600 style.
      wfIRptInterface.PublicEnums.wfEnumStyles nRespStyle = 0;

      string sComparePeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
      string sComparePeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

      string sCompareInfo = "0";

      if (!string.IsNullOrEmpty(sComparePeriodFrom) && !string.IsNullOrEmpty(sComparePeriodTo))
        sCompareInfo = "1";

      // Missing cboCompareMode defaults to "0", so percent columns appear only when a mode such as
      // "1" or "2" is explicitly selected.
      bool bShowPercent = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";

      if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", string.Empty))
        nRespStyle = PublicEnums.wfEnumStyles.etsResponsive_Max600;

      oRptHeader = new clsRptHeader();

      // Widths are narrower in compare mode (70 instead of 100) to fit the extra columns; "*"
      // gives the description column the remaining width.
      switch (sCompareInfo)
      {
        case "0":
          oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.taLeftAlign);
          oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          oRptHeader.gAddItem("40", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.taLeftAlign);
          oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          oRptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign, "", (int)nRespStyle);
          break;

        case "1":
          oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.taLeftAlign);
          oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          oRptHeader.gAddItem("40", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.taLeftAlign);
          // This percent column sits after BME, matching the QuantityCompare column that the body
          // places after BaseUnit.
          if (bShowPercent)
            oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          if (bShowPercent)
            oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          // Only the revenue columns carry nRespStyle, so the permission check affects just these
          // three cells.
          oRptHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign, "", (int)nRespStyle);
          oRptHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign, "", (int)nRespStyle);
          if (bShowPercent)
            oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign, "", (int)nRespStyle);
          break;
      }

      // Descriptions are added as German keys and translated in one pass here, so new columns must
      // be added before this call.
      oRptHeader.gbTranslateDescriptions(oClientInfo);

      return oRptHeader;
    }

    /// <summary>
    /// Returns one page of rows, one per product and main variant, with quantity, turnover and
    /// revenue sums and, in compare mode, comparison sums and formatted percentages. The row set
    /// comes from a SQL template whose $...$ placeholders are filled according to the compare flag
    /// and mode, and it is post-processed in memory before being rewound.
    /// </summary>
    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      Recordset rsData;

      int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      // Defaults to "0", meaning no percent columns.
      string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
      string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
      // Everything except letters, digits, underscore, whitespace, comma and period is stripped
      // before the value is concatenated into ORDER BY; for example "Turnover DESC;--" becomes
      // "Turnover DESC".
      sOrder = Regex.Replace(sOrder, @"[^\w\s,\.]", string.Empty);
      // Either empty or a string like " * 1.1" that is inserted inside the money CONVERT after
      // each SUM.
      string sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

      string sComparePeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
      string sComparePeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

      string sCompareInfo = "0";

      if (!string.IsNullOrEmpty(sComparePeriodFrom) && !string.IsNullOrEmpty(sComparePeriodTo))
        sCompareInfo = "1";

      // artikel und variante gruppieren
      // die gesamtmenge = window function


      string sSumQuantityWindowFunction = "(SELECT Sum(v5.Quantity) FROM vwStatSalesVariants v5 LEFT JOIN tdProducts p ON p.ProductID=v5.PosProductID " +
                                           "WHERE v5.PosProductID=v1.PosProductID AND v5.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, false, "v5.", false) + ")";

      // These three correlated subqueries sum quantity, turnover and revenue for the outer row's
      // PosProductID and MainVariantID over the main period only (bComparePeriods false). Turnover
      // and revenue are scaled by sCurrMult, while quantity is not.
      string sSumTurnoverWindowFunction = "(SELECT CONVERT(Money,Sum(v6.TurnOver) " + sCurrMult + ") FROM vwStatSalesVariants v6 LEFT JOIN tdProducts p ON p.ProductID=v6.PosProductID " +
                                           "WHERE v6.PosProductID=v1.PosProductID AND v6.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, false, "v6.", false) + ")";

      string sSumRevenueWindowFunction = "(SELECT CONVERT(Money,Sum(v7.Revenue) " + sCurrMult + ") FROM vwStatSalesVariants v7 LEFT JOIN tdProducts p ON p.ProductID=v7.PosProductID " +
                                           "WHERE v7.PosProductID=v1.PosProductID AND v7.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, false, "v7.", false) + ")";


      // A sort on Quantity, Turnover or Revenue is prefixed by the product's total over all its
      // variants, descending, so all variants of a product stay together and products are ranked
      // by their total. For example, product A with variants 5 and 3 (total 8) sorts after product
      // B with one variant of 10. Any other sort text is used unchanged.
      if (sOrder.StartsWith("Quantity"))
      {
        sOrder = "SUM(" + sSumQuantityWindowFunction + ") OVER(Partition by PosProductID) DESC," + sOrder;
      }
      else
      {
        if (sOrder.StartsWith("Turnover"))
        {
          sOrder = "SUM(" + sSumTurnoverWindowFunction + ") OVER(Partition by PosProductID) DESC," + sOrder;
        }
        else
        {
          if (sOrder.StartsWith("Revenue"))
          {
            sOrder = "SUM(" + sSumRevenueWindowFunction + ") OVER(Partition by PosProductID) DESC," + sOrder;
          }
        }
      }



      // The outer WHERE uses bBothPeriods, so a variant appears if it has rows in the main or the
      // compare period; a variant sold only in the compare period still gets a row, with its
      // main-period sums coming from the subqueries above. The GROUP BY has to match
      // glGetRptPageCount so the page count fits the rows.
      string sSql = "SELECT PosProductID As rptGroupValue,VariantDesc," + sSumQuantityWindowFunction + " AS Quantity,$QuantityCompare$p.BaseUnit,$QuantityCompare2$" +
                    sSumTurnoverWindowFunction + " AS Turnover,$TurnoverCompare$" + sSumRevenueWindowFunction + " AS Revenue$RevenueCompare$ FROM vwStatSalesVariants v1 " +
                    "LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v1.", true) +
                    " GROUP BY v1.PosProductID,p.ProductNumber,p.Matchcode,v1.MainVariantID,v1.VariantDesc,p.BaseUnit ORDER BY " + sOrder;

      string sQuantityCompare;
      string sQuantityCompare2;
      string sTurnoverCompare;
      string sRevenueCompare;

      // Every placeholder must be replaced in both branches, otherwise literal $...$ text would
      // remain in the SQL.
      switch (sCompareInfo)
      {
        case "0":
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$QuantityCompare$", string.Empty, true);
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$QuantityCompare2$", string.Empty, true);
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$TurnoverCompare$", string.Empty, true);
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$RevenueCompare$", string.Empty, true);
          break;

        case "1":
          // Compare subqueries pass bComparePeriods true and bBothPeriods false, so they sum the
          // compare period only, per product and main variant.
          sQuantityCompare = "(SELECT Sum(Quantity) FROM vwStatSalesVariants v2 LEFT JOIN tdProducts p ON p.ProductID=v2.PosProductID " +
                             "WHERE v2.PosProductID=v1.PosProductID AND v2.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, true, "v2.", false) + ") As SumQuantityCompare,";
          sTurnoverCompare = "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrMult + ") FROM vwStatSalesVariants v3 LEFT JOIN tdProducts p ON p.ProductID=v3.PosProductID " +
                             "WHERE v3.PosProductID=v1.PosProductID AND v3.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, true, "v3.", false) + ") As SumTurnoverCompare,$Compare$";
          sRevenueCompare = ",(SELECT CONVERT(Money,Sum(Revenue) " + sCurrMult + ") FROM vwStatSalesVariants v4 LEFT JOIN tdProducts p ON p.ProductID=v4.PosProductID " +
                            "WHERE v4.PosProductID=v1.PosProductID AND v4.MainVariantID=v1.MainVariantID AND " + msGetClause(oClientInfo, sParams, true, "v4.", false) + ") As SumRevenueCompare$Compare$";
          // Stays empty in mode "0" so no extra quantity column is selected.
          sQuantityCompare2 = string.Empty;
          // Mode "0" selects the comparison sums without percent columns; modes "1" and "2" add
          // empty QuantityCompare, TurnoverCompare and RevenueCompare columns that the loop below
          // fills with formatted percentages.
          switch (sCompareMode)
          {
            case "0":
              sTurnoverCompare = dorrador.Sys.Tools.StringFunctions.Replace(sTurnoverCompare, "$Compare$", string.Empty, true);
              sRevenueCompare = dorrador.Sys.Tools.StringFunctions.Replace(sRevenueCompare, "$Compare$", string.Empty, true);
              break;
            case "1":
            case "2":
              sQuantityCompare2 = "'' As QuantityCompare,";
              sTurnoverCompare = dorrador.Sys.Tools.StringFunctions.Replace(sTurnoverCompare, "$Compare$", "'' As TurnoverCompare,", true);
              // The leading comma is needed because RevenueCompare follows SumRevenueCompare as
              // the last select item, with no trailing comma after it.
              sRevenueCompare = dorrador.Sys.Tools.StringFunctions.Replace(sRevenueCompare, "$Compare$", ",'' As RevenueCompare", true);
              break;
          }

          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$QuantityCompare$", sQuantityCompare, true);
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$QuantityCompare2$", sQuantityCompare2, true);
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$TurnoverCompare$", sTurnoverCompare, true);
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$RevenueCompare$", sRevenueCompare, true);
          break;
      }

      // Fetches only page lPage of lPageSize rows directly from the assembled SQL.
      rsData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

      // Translated once, outside the loop, and used for every row without a variant description.
      string sNoVariantDesc = Dictionary.gsTranslate(oClientInfo, "keine Variante");

      while (!rsData.EOF)
      {
        // Rows with no variant description get the translated "keine Variante" text.
        if (string.IsNullOrEmpty(rsData["VariantDesc"].sValue))
          rsData["VariantDesc"].Value = sNoVariantDesc;

        // The QuantityCompare column exists only in compare mode "1" or "2", so its presence
        // decides whether percentages are filled. For example, Quantity 120 against a compare sum
        // of 100 gives "120.00" in mode "1" and "20.00" in mode "2".
        if (rsData.Fields.get_bItemExists("QuantityCompare"))
        {
          rsData["QuantityCompare"].Value = StringFunctions.Format(mcCompare(rsData["Quantity"].cValue, rsData["SumQuantityCompare"].cValue, sCompareMode), "#,##0.00");
          rsData["TurnoverCompare"].Value = StringFunctions.Format(mcCompare(rsData["Turnover"].cValue, rsData["SumTurnoverCompare"].cValue, sCompareMode), "#,##0.00");
          rsData["RevenueCompare"].Value = StringFunctions.Format(mcCompare(rsData["Revenue"].cValue, rsData["SumRevenueCompare"].cValue, sCompareMode), "#,##0.00");
        }

        rsData.MoveNext();
      }

      // Rewinds after the fill loop so the caller reads from the first row.
      rsData.MoveFirst();

      return rsData;
    }

    /// <summary>
    /// Builds the grand-total footer over the main period clause, plus compare totals and
    /// percentages. Its cell order follows the header: label, quantity, compare quantity, an empty
    /// BME cell, a percent cell, then turnover and revenue with their compare and percent cells.
    /// </summary>
    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      clsRptFooter oRptFooter = new clsRptFooter();

      // Berechnungsgrundlage -> Istwert/Istwert
      //                      -> Istwert/Vergleichswert
      //                      -> Vergleichswert/Istwert
      // und zusätzlich Prozentstring: K0=Prozent,1=zum Istwert,2=zum Vergleichswert
      string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

      // in Nebenwährung?-> string mit Faktor zur stelligen Verrechnung ermitteln
      string sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

      // welcher Vergleichsmodus ist aktiv?
      string sComparePeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
      string sComparePeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

      string sCompareInfo = "0";

      if (!string.IsNullOrEmpty(sComparePeriodFrom) && !string.IsNullOrEmpty(sComparePeriodTo))
        sCompareInfo = "1";


      // Sums the main period only (bComparePeriods false), unlike the body's outer query, which
      // includes both periods; quantity is not scaled by the currency factor.
      string sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMult + ") AS SumTurnover,CONVERT(Money,SUM(Revenue) " + sCurrMult + ") AS SumRevenue $Compare$ " +
                    "FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, false, "v1.", false);

      string sCompareClause;

      switch (sCompareInfo)
      {
        case "0":
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", string.Empty, true);
          break;

        case "1":
          // Compare totals are uncorrelated subqueries over the whole compare-period clause, each
          // yielding one value for the single footer row.
          sCompareClause = ",(SELECT Sum(Quantity) FROM vwStatSalesVariants v2 LEFT JOIN tdProducts p ON p.ProductID=v2.PosProductID " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, "v2.", false) + ") As SumQuantityCompare,$QuantityCompare$" +
                           "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrMult + ") FROM vwStatSalesVariants v3 LEFT JOIN tdProducts p ON p.ProductID=v3.PosProductID " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, "v3.", false) + ") As SumTurnoverCompare,$TurnoverCompare$" +
                           "(SELECT CONVERT(Money,Sum(Revenue) " + sCurrMult + ") FROM vwStatSalesVariants v4 LEFT JOIN tdProducts p ON p.ProductID=v4.PosProductID " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, "v4.", false) + ") As SumRevenueCompare$RevenueCompare$ ";

          switch (sCompareMode)
          {
            case "0":
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$QuantityCompare$", string.Empty, true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$TurnoverCompare$", string.Empty, true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$RevenueCompare$", string.Empty, true);
              break;
            case "1":
            case "2":
              // These empty columns only keep the select list in the same shape as the body; the
              // footer computes its percentages directly with mcCompare.
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$QuantityCompare$", "'' As QuantityCompare,", true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$TurnoverCompare$", "'' As TurnoverCompare,", true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$RevenueCompare$", ",'' As RevenueCompare", true);
              break;
          }

          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", sCompareClause, true);
          break;
      }

      // The aggregate query returns exactly one row, so fields are read without moving the cursor.
      Recordset rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

      // The label fills the description column.
      oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      oRptFooter.gAddItem(StringFunctions.Format(rsData["SumQuantity"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      if (sCompareInfo != "0")
      {
        oRptFooter.gAddItem(StringFunctions.Format(rsData["SumQuantityCompare"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      }
      // Blank cell under the BME unit column.
      oRptFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      if ((sCompareInfo != "0") && (sCompareMode != "0"))
      {
        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsData["SumQuantity"].cValue, rsData["SumQuantityCompare"].cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      }
      oRptFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);

      if (sCompareInfo != "0")
      {
        oRptFooter.gAddItem(StringFunctions.Format(rsData["SumTurnoverCompare"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
        if (sCompareMode != "0")
        {
          oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsData["SumTurnover"].cValue, rsData["SumTurnoverCompare"].cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
        }
      }

      // Revenue cells are added only with the SalesRevenue permission; without it the footer ends
      // after the turnover cells.
      if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", string.Empty))
      {
        oRptFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
        if (sCompareInfo != "0")
        {
          oRptFooter.gAddItem(StringFunctions.Format(rsData["SumRevenueCompare"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          if (sCompareMode != "0")
          {
            oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsData["SumRevenue"].cValue, rsData["SumRevenueCompare"].cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          }
        }
      }
      return oRptFooter;
    }

    /// <summary>
    /// Counts the groups produced by the same WHERE and GROUP BY as the body and divides with
    /// rounding up. For example, 45 groups at a page size of 20 give (45 - 1) / 20 + 1 = 3 pages,
    /// 40 groups give 2, and 0 groups give 0.
    /// </summary>
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

      Recordset rsData = null;
      int lCount = 0;
      // Must stay in step with the body's WHERE clause and GROUP BY, or the page count will not
      // match the rows returned per page.
      string sSql = "SELECT 1 FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, true, "v1.", true) +
                    " GROUP BY v1.PosProductID,p.ProductNumber,p.Matchcode,v1.MainVariantID,v1.VariantDesc,p.BaseUnit";
      rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
      lCount = rsData.RecordCount;
      rsData.Close();
      if (lCount > 0)
        return (lCount - 1) / lPageSize + 1;
      else
        return 0;
    }

    /// <summary>
    /// Same totals as goGetRptFooter, restricted to a single product by the group value, and
    /// labelled "Summe" instead of "Gesamt". The cell order is identical, so changes to one footer
    /// have to be mirrored in the other.
    /// </summary>
    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      // The group value is forced to an integer, and that integer is concatenated into every query
      // below.
      int lGroupID = DataTypeFunctions.glCInt(vntGroupValue);
      clsRptFooter oRptFooter = new clsRptFooter();

      // Berechnungsgrundlage -> Istwert/Istwert
      //                      -> Istwert/Vergleichswert
      //                      -> Vergleichswert/Istwert
      // und zusätzlich Prozentstring: K0=Prozent,1=zum Istwert,2=zum Vergleichswert
      string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

      // in Nebenwährung?-> string mit Faktor zur stelligen Verrechnung ermitteln
      string sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

      // welcher Vergleichsmodus ist aktiv?
      string sComparePeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
      string sComparePeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");

      string sCompareInfo = "0";

      if (!string.IsNullOrEmpty(sComparePeriodFrom) && !string.IsNullOrEmpty(sComparePeriodTo))
        sCompareInfo = "1";


      // The product filter is appended after the shared clause, so it applies to the main-period
      // sums.
      string sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMult + ") AS SumTurnover,CONVERT(Money,SUM(Revenue) " + sCurrMult + ") AS SumRevenue $Compare$ " +
                    "FROM vwStatSalesVariants v1 LEFT JOIN tdProducts p ON p.ProductID=v1.PosProductID WHERE " + msGetClause(oClientInfo, sParams, false, "v1.", false) + " AND v1.PosProductID=" + lGroupID.ToString();

      string sCompareClause;

      switch (sCompareInfo)
      {
        case "0":
          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", string.Empty, true);
          break;

        case "1":
          // Each compare subquery repeats the product filter with its own alias, because these
          // subqueries are not correlated with v1.
          sCompareClause = ",(SELECT Sum(Quantity) FROM vwStatSalesVariants v2 LEFT JOIN tdProducts p ON p.ProductID=v2.PosProductID " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, "v2.", false) + " AND v2.PosProductID=" + lGroupID.ToString() + ") As SumQuantityCompare,$QuantityCompare$" +
                           "(SELECT CONVERT(Money,Sum(TurnOver) " + sCurrMult + ") FROM vwStatSalesVariants v3 LEFT JOIN tdProducts p ON p.ProductID=v3.PosProductID " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, "v3.", false) + " AND v3.PosProductID=" + lGroupID.ToString() + ") As SumTurnoverCompare,$TurnoverCompare$" +
                           "(SELECT CONVERT(Money,Sum(Revenue) " + sCurrMult + ") FROM vwStatSalesVariants v4 LEFT JOIN tdProducts p ON p.ProductID=v4.PosProductID " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, "v4.", false) + " AND v4.PosProductID=" + lGroupID.ToString() + ") As SumRevenueCompare$RevenueCompare$ ";

          switch (sCompareMode)
          {
            case "0":
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$QuantityCompare$", string.Empty, true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$TurnoverCompare$", string.Empty, true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$RevenueCompare$", string.Empty, true);
              break;
            case "1":
            case "2":
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$QuantityCompare$", "'' As QuantityCompare,", true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$TurnoverCompare$", "'' As TurnoverCompare,", true);
              sCompareClause = dorrador.Sys.Tools.StringFunctions.Replace(sCompareClause, "$RevenueCompare$", ",'' As RevenueCompare", true);
              break;
          }

          sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$Compare$", sCompareClause, true);
          break;
      }

      Recordset rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

      // Label for the per-product subtotal row.
      oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      oRptFooter.gAddItem(StringFunctions.Format(rsData["SumQuantity"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      if (sCompareInfo != "0")
      {
        oRptFooter.gAddItem(StringFunctions.Format(rsData["SumQuantityCompare"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      }
      // Blank cell under the BME unit column.
      oRptFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      if ((sCompareInfo != "0") && (sCompareMode != "0"))
      {
        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsData["SumQuantity"].cValue, rsData["SumQuantityCompare"].cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
      }
      oRptFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);

      if (sCompareInfo != "0")
      {
        oRptFooter.gAddItem(StringFunctions.Format(rsData["SumTurnoverCompare"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
        if (sCompareMode != "0")
        {
          oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsData["SumTurnover"].cValue, rsData["SumTurnoverCompare"].cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
        }
      }

      // As in the grand total, revenue cells depend on the SalesRevenue permission.
      if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", string.Empty))
      {
        oRptFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
        if (sCompareInfo != "0")
        {
          oRptFooter.gAddItem(StringFunctions.Format(rsData["SumRevenueCompare"].cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          if (sCompareMode != "0")
          {
            oRptFooter.gAddItem(StringFunctions.Format(mcCompare(rsData["SumRevenue"].cValue, rsData["SumRevenueCompare"].cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.taRightAlign);
          }
        }
      }
      return oRptFooter;
    }

    // das SQL der Queries
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
      // Shortcut with defaults: main period only, no column prefix, and no combined periods.
      return msGetClause(oClientInfo, sParams, false, string.Empty, false);
    }

    // das SQL der Queries
    private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, string sComparePrefix, bool bBothPeriods)
    {
      // SQL-Clause-String anlegen
      string sClause = string.Empty;

      // Assembles the WHERE clause in a fixed order: free filter, product number range, product
      // group, period, division, set marking, entity permission, and finally the ReportClause
      // event. sComparePrefix is the alias put before view columns such as "v2.". bComparePeriods
      // selects the compare period range, and together with bBothPeriods it ORs the main and
      // compare ranges.
      string sClause1 = string.Empty;
      string sClause2 = string.Empty;
      string sColumnPrefix;

      // haben wir eine freie Filterung? -> siehe Dateneingabefilter in der RptClient_zoom
      sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

      // da die Parameter aus der tdSalesRevenue-Tabelle kommen,
      // müssen die Aliase umgewandelt werden
      if (!string.IsNullOrEmpty(sClause))
        sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdProducts.", "p.", true);

      // Selektivfilter
      sClause1 = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1'";

      // Each entry of the spec string pairs a parameter name with a condition in which $1 stands
      // for that parameter's value, and the result is ANDed to the free filter.
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClause1, sParams));

      sClause1 = string.Empty;

      // Warengruppen-Filter
      sColumnPrefix = "p.";

      // The group filter targets tdProducts through "p." unless historic groups are requested
      // below.
      string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
      if (sProductGroup.bIsNotNullOrEmpty())
      {
        // Without chkSubGroups the filter is an exact match. With it, the group's ProductGroupTree
        // value is used as a LIKE prefix so every group whose tree starts with it is included,
        // falling back to an exact match when no tree value is found.
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", string.Empty).bIsNullOrEmpty())
          sClause1 = sColumnPrefix + "ProductGroup=" + sProductGroup.gs2Sql();
        else
        {
          string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), string.Empty, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
          if (sProductGroupTree.bIsNotNullOrEmpty())
            sClause1 = sColumnPrefix + "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")";
          else
            sClause1 = sColumnPrefix + "ProductGroup=" + sProductGroup.gs2Sql();
        }

        // With chkHistoricGroups, the filter is moved from the product master's ProductGroup to
        // the view row's own ProductGroup column via sComparePrefix.
        if (XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups", string.Empty).bIsNotNullOrEmpty())
          sClause1 = dorrador.Sys.Tools.StringFunctions.Replace(sClause1, sColumnPrefix + "ProductGroup", sComparePrefix + "ProductGroup", true);

        if (!string.IsNullOrEmpty(sClause1))
        {
          sClause = DataTools.gsClauseAnd(sClause, sClause1);
        }
      }

      // Zeitraum-Filter (unbedingt auch NULL-Werte finden)
      if (bComparePeriods && bBothPeriods)
      {
        // Combined mode keeps rows in the main period, rows in the compare period (when compare
        // bounds give a condition), and rows with no SalesPeriod at all.
        sClause2 = "cboComparePeriodFrom:" + sComparePrefix + "SalesPeriod>=$1;cboComparePeriodTo:" + sComparePrefix + "SalesPeriod<=$1";
        string sClause3 = "cboPeriodFrom:" + sComparePrefix + "SalesPeriod>=$1;cboPeriodTo:" + sComparePrefix + "SalesPeriod<=$1";
        sClause1 = XmlFunctions.gsBuildClauseFromXML(sClause3, sParams);
        if (!string.IsNullOrEmpty(XmlFunctions.gsBuildClauseFromXML(sClause2, sParams)))
          sClause1 = "((" + sClause1 + ") OR (" + XmlFunctions.gsBuildClauseFromXML(sClause2, sParams) + ") OR (" + sComparePrefix + "SalesPeriod IS NULL))";
        else
          sClause1 = "((" + sClause1 + ") OR " + sComparePrefix + "SalesPeriod IS NULL)";

        // The combined period condition is wrapped in brackets so its ORs cannot bind to the
        // surrounding ANDs.
        sClause = DataTools.gsClauseAnd(sClause, sClause1, sClause1.bIsNotNullOrEmpty());
      }
      else
      {
        // Single-period mode picks the compare or the main bounds depending on bComparePeriods.
        if (bComparePeriods)
          sClause2 = "cboComparePeriodFrom:" + sComparePrefix + "SalesPeriod>=$1;cboComparePeriodTo:" + sComparePrefix + "SalesPeriod<=$1";
        else
          sClause2 = "cboPeriodFrom:" + sComparePrefix + "SalesPeriod>=$1;cboPeriodTo:" + sComparePrefix + "SalesPeriod<=$1";
        sClause1 = XmlFunctions.gsBuildClauseFromXML(sClause2, sParams);

        // Rows with a NULL SalesPeriod always pass the period filter; the third argument carries
        // whether any period bound was given at all.
        sClause = DataTools.gsClauseAnd(sClause, "((" + sClause1 + ") OR " + sComparePrefix + "SalesPeriod IS NULL)", sClause1.bIsNotNullOrEmpty());
      }

      // falls Mandantenübergreifende Auswertung gewünscht ist, darf natürlich dieser Clause nicht sein!
      if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", string.Empty).bIsNullOrEmpty())
        sClause = DataTools.gsClauseAnd(sClause, "(" + sComparePrefix + "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR " + sComparePrefix + "DivisionNr IS NULL)");

      // Without chkSplitSets, rows with CombinationsMark 0, 1 or NULL are kept; with it, 0, 2 or
      // NULL are kept, so mark 1 and mark 2 are never counted together.
      if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", string.Empty).bIsNullOrEmpty())
        sClause = DataTools.gsClauseAnd(sClause, "(" + sComparePrefix + "CombinationsMark=0 OR " + sComparePrefix + "CombinationsMark=1 OR " + sComparePrefix + "CombinationsMark IS NULL)");
      else
        sClause = DataTools.gsClauseAnd(sClause, "(" + sComparePrefix + "CombinationsMark=0 OR " + sComparePrefix + "CombinationsMark=2 OR " + sComparePrefix + "CombinationsMark IS NULL)");

      // und den kundenseitig vergebenen EntityPermission-Clause auf tdProducts anhängen,
      // da unbedingt sichergestellt sein muss, dass ein jedweder Datensatz nur dann 
      // ausgewertet wird, wenn auch die realen Stammdaten-Satzrechtsgrenzen beachtet worden sind!

      sClause2 = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", string.Empty);
      // The permission clause refers to tdProducts, so its alias is rewritten to "p." to match the
      // joins in every query above.
      if (sClause2.bIsNotNullOrEmpty())
      {
        sClause2 = dorrador.Sys.Tools.StringFunctions.Replace(sClause2, "tdProducts.", "p.", true);
        sClause = DataTools.gsClauseAnd(sClause, sClause2);
      }

      // before returning the clause, trigger the according event
      DynamicObject oParams = new DynamicObject();
      // Parameters and the finished clause are passed to the ReportClause event under the report's
      // name; a handler may replace the Clause property, which is read back and returned.
      oParams.set_Prop("Params", sParams);
      oParams.set_Prop("Clause", sClause);
      Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", string.Empty), string.Empty, oParams);
      // An empty string is returned if the Clause property is absent after the event.
      sClause = oParams.get_sProp("Clause", string.Empty); ;

      return sClause;
    }

    /// <summary>
    /// Returns an empty string when the selected currency equals the internal currency of the
    /// client's current period. Otherwise it returns " * " followed by the conversion factor, which
    /// callers put inside CONVERT(Money, SUM(...) ...) so the sum is converted before rounding to
    /// money.
    /// </summary>
    private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
    {
      string sCurr = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
      int lPeriodNr = oClientInfo.oClientProperties.lCurrentPeriod;
      string sCurrIntern = Currencies.gsCurrUnitInternal(oClientInfo, lPeriodNr);
      if (sCurr == sCurrIntern)
        return string.Empty;
      else
        return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriodNr, sCurrIntern, 0.0, sCurr, 0.0));
    }

    /// <summary>
    /// Mode "1" gives the actual value as a percentage of the comparison value, and mode "2" gives
    /// the percentage change; any other mode returns 0. For example, 150 against 120 gives 125 in
    /// mode "1" and 25 in mode "2". A zero comparison value throws on decimal division, and the
    /// catch turns that into 0.
    /// </summary>
    private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
    {
      try
      {
        switch (sCompareMode)
        {
          case "1": return cData * 100 / cDataComp;
          case "2": return (cData - cDataComp) * 100 / cDataComp;
          default: return 0;
        }
      }
      catch
      {
        return 0;
      }
    }
  }
}
