/*
 * Builds a purchase turnover report per supplier group: a caption, a column header, a paged body,
 * a totals footer and a page count, each rebuilt from the same XML parameter string with no state
 * kept between calls. Every method reads keys such as cboPeriodFrom/To, cboComparePeriodFrom/To,
 * cboCompareValues ("0" none, "1" actuals, "2" plan), cboCompareMode and cboCurrency. The body and
 * page-count queries share the same FROM and WHERE shape, so the page count fits the rows the body
 * returns. msGetClause builds the shared WHERE text, msGetCurrencyMultiplier scales turnover into
 * the chosen currency, and mcCompare works out the footer percentages.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat {
   public class TurnoverSuppGr : IRptInterface {
      public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) {
         // The caption is built up in steps: the title, then the main period range, then an
         // optional comparison line after an HTML line break, and finally the currency and rate in
         // brackets.
         string sTitle = Dictionary.gsTranslate(oClientInfo, "Lieferantengruppenumsätze");
         // Add PeriodFrom-PeriodTo-Selection
         int nPeriodFrom = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom"));
         int nPeriodTo = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo"));
         string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
         // Now add description
         sTitle += Period.gsGetPeriodsCaption(oClientInfo, nPeriodFrom, nPeriodTo);
         // The comparison line appears only when cboCompareValues is not "0". A value of "1"
         // labels it as actuals, and any other non-zero value labels it as plan values.
         if (sCompareMode != "0") {
            // Now add Compare-Period
            nPeriodFrom = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom"));
            nPeriodTo = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo"));
            // Now add description
            sTitle += "<BR>";
            if (sCompareMode == "1") {
               sTitle = sTitle + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
            }
            else {
               sTitle = sTitle + " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
            }
            sTitle += Period.gsGetPeriodsCaption(oClientInfo, nPeriodFrom, nPeriodTo);
         }

         // Add Currency-Selection
         string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
         // The rate info is looked up for the client's current period, not for the report periods.
         // If it is empty, only the currency code is shown.
         string sRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
         sTitle = sTitle + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
         if (sRate.bIsNotNullOrEmpty()) sTitle = sTitle + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
         sTitle += " )";

         return sTitle;
      }

      /// <summary>
      /// Returns an empty string for every kind of info string.
      /// </summary>
      public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) {
         return "";
      }

      public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) {
         wfIRptInterface.clsRptHeader oRptHeader;
         // The "%" columns depend on cboCompareMode, while the choice of column set below depends
         // on cboCompareValues. This matches the body query, which only adds CompQuantity and
         // CompTurnover when the compare mode is "1" or "2".
         bool bComparison = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";

         // Now build the Headerlines Headings and Alignment
         oRptHeader = new wfIRptInterface.clsRptHeader();

         // The column order here has to match the field order that grsGetRptBody selects after its
         // leading EntitySupplierGroups field. It also has to match the cell order in
         // goGetRptFooter.
         switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0")) {
            case "0":  // No Comparison
               oRptHeader.gAddItem("100", "Lieferantengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignNear);
               oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignNear);
               // Quantity columns get the style from mnQuantityStyle. It returns 8 exactly when
               // the SingleQuantities property is 0, which is also when goGetRptFooter leaves out
               // its quantity cells.
               oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               break;
            case "1":  // Actuals
               oRptHeader.gAddItem("70", "LieferantenGr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignNear);
               oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignNear);
               oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               if (bComparison) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               if (bComparison) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               break;
            case "2":  // Plan
               oRptHeader.gAddItem("70", "LieferantenGr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignNear);
               oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignNear);
               oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               if (bComparison) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar, "", mnQuantityStyle(oClientInfo));
               oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               if (bComparison) oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               break;
         }

         // Now translate the captions
         oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

         return oRptHeader;
      }

      /// <summary>
      /// Returns one page of grouped rows. The page size comes from the same reporting setting that
      /// glGetRptPageCount uses, so both agree on where page boundaries fall.
      /// </summary>
      public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) {
         Recordset oDynaset;
         int nPageSize;
         string sSQL, sCompareValues, sCompareMode, sFilter;
         string sSelect = "";

         nPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
         sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
         sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
         // These period filters go into the ON clause of the outer join, not the WHERE clause. The
         // s side is limited to the report periods and the b side to the comparison periods.
         sFilter = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
         // A sort order that is empty, or that holds any character outside the pattern checked in
         // msGetSafeOrder, is replaced by p.SupplierGroupName.
         string sOrder = msGetSafeOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));
         // Empty when the chosen currency is the internal one. Otherwise it is a " * factor"
         // suffix placed inside each CONVERT(Money, SUM(...)) so that totals are scaled before
         // rounding to money.
         string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

         // Now set the Select according to the Parameters
         switch (sCompareValues) {
            case "0":   // No Comparison
               // Without a comparison, the statistics table is joined to the groups through the
               // s.SupplierGroup=p.SupplierGroupName condition that msGetClause adds when it is
               // called with bComparePeriods false.
               sSelect = "SELECT p.SupplierGroupName AS EntitySupplierGroups, p.SupplierGroupName, p.SupplierGroupDesc, " +
                  "SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover " +
                  "FROM tdStatPurchaseSupplierGroups AS s, tdSupplierGroups AS p WHERE " +
                  msGetClause(oClientInfo, sParams, false, true) +
                  " GROUP BY p.SupplierGroupName, p.SupplierGroupDesc ORDER BY " + sOrder;
               break;
            case "1":  // Actuals
            case "2":  // Plan
               // Actuals and plan share one query text. For plan, the b columns and table are
               // swapped afterwards, further down.
               sSelect = "SELECT p.SupplierGroupName AS EntitySupplierGroups, p.SupplierGroupName, p.SupplierGroupDesc, " +
                  "SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
               switch (sCompareMode) {
                  case "1":  // /
                     // Ratio mode: actual as a percentage of the comparison value. For example,
                     // actual 80 against 100 gives 80. A comparison sum of 0 yields NULL instead
                     // of a division error.
                     sSelect += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                     break;
                  case "2":  // -
                     // Difference mode: the change relative to the comparison value. For example,
                     // actual 80 against 100 gives -20, and actual 150 against 100 gives 50.
                     sSelect += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                     break;
               }
               sSelect += " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, " +
                  "CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget";
               switch (sCompareMode) {
                  case "1":  // /
                     sSelect += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover";
                     break;
                  case "2":  // -
                     sSelect += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover";
                     break;
               }
               // A FULL OUTER JOIN keeps groups that only have rows on one side. ISNULL then picks
               // whichever side's SupplierGroup is present to match the group table.
               sSelect += " FROM tdSupplierGroups as p " +
                  "INNER JOIN (tdStatPurchaseSupplierGroups AS s " +
                  "FULL OUTER JOIN tdStatPurchaseSupplierGroups AS b " +
                  "ON (s.SupplierGroup=b.SupplierGroup AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
               // The parameter period filters are attached to the open ON condition with
               // gsClauseAnd before the brackets are closed.
               sSelect = sSelect.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams)) +
                  ")) ON p.SupplierGroupName=ISNULL(s.SupplierGroup, b.SupplierGroup) WHERE " +
                  msGetClause(oClientInfo, sParams, true, true) +
                  " GROUP BY p.SupplierGroupName, p.SupplierGroupDesc ORDER BY " + sOrder;
               break;
         }

         // Build the From-Clause for a Plan
         if (sCompareValues == "2") {
            // For plan comparison, every b.Quantity and b.Turnover in the finished text becomes
            // its budget column, and the b table becomes the budget table. This runs after
            // msGetClause, whose b.PurchasePeriod and b.DivisionNr references are not touched by
            // these replacements.
            sSelect = StringFunctions.Replace(sSelect, "b.Quantity", "b.QuantityBudget", true);
            sSelect = StringFunctions.Replace(sSelect, "b.Turnover", "b.TurnoverBudget", true);
            sSelect = StringFunctions.Replace(sSelect, "tdStatPurchaseSupplierGroups AS b", "tdBudgetPurchaseSupplierGroups AS b", true);
         }

         // Runs the complete statement and returns only the requested page, lPage, of size
         // nPageSize.
         oDynaset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, nPageSize, sSelect);

         return oDynaset;
      }

      /// <summary>
      /// Builds one totals row. The main totals always use the report periods. A second set of
      /// totals, from the statistics or the budget table, is queried only for comparison modes "1"
      /// and "2".
      /// </summary>
      public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) {
         wfIRptInterface.clsRptFooter oRptFooter;
         Recordset oDynaset, oDynasetComp=null;
         string sSelect;
         string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
         string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
         string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

         // Now set the Select according to the Parameters
         sSelect = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover " +
            "FROM tdStatPurchaseSupplierGroups AS s, tdSupplierGroups AS p WHERE " + msGetClause(oClientInfo, sParams, false, false);
         // Uses the non-comparison clause form with bBody false, so no subgroup-style outer join
         // is involved, just the plain join with period and division filters.
         oDynaset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSelect);
         switch (sCompareValues) {
            case "1":  // Actuals
               sSelect = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover " +
                  "FROM tdStatPurchaseSupplierGroups AS s, tdSupplierGroups AS p WHERE " + msGetClause(oClientInfo, sParams, true, false);
               oDynasetComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSelect);
               break;
            case "2":  // Plan
               // The budget table is aliased as s, so the s.SupplierGroup and s.DivisionNr
               // conditions from msGetClause still apply to it.
               sSelect = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover " +
                  "FROM tdBudgetPurchaseSupplierGroups AS s, tdSupplierGroups AS p WHERE " + msGetClause(oClientInfo, sParams, true, false);
               oDynasetComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSelect);
               break;
         }

         // Now build the Footerlines Headings and Alignment
         oRptFooter = new wfIRptInterface.clsRptFooter();
         // The two leading cells fill the group and description columns, with "Gesamt" in the
         // description column.
         oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
         oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
         // Quantity cells are added only when SingleQuantities is non-zero, in the same order as
         // the header: quantity, comparison quantity, then the percentage.
         if (mbQuantity(oClientInfo)) {
            oRptFooter.gAddItem(StringFunctions.Format(oDynaset.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
            if (sCompareValues != "0") {
               oRptFooter.gAddItem(StringFunctions.Format(oDynasetComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               if (sCompareMode != "0") {
                  // The footer percentage comes from the totals through mcCompare rather than SQL.
                  // For example, 150 against 120 gives 125 in mode "1" and 25 in mode "2".
                  oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oDynaset.get_Fields("SumQuantity").cValue, oDynasetComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
               }
            }
         }
         oRptFooter.gAddItem(StringFunctions.Format(oDynaset.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
         if (sCompareValues != "0") {
            oRptFooter.gAddItem(StringFunctions.Format(oDynasetComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
            if (sCompareMode != "0") {
               oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oDynaset.get_Fields("SumTurnover").cValue, oDynasetComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignFar);
            }
         }
         return oRptFooter;
      }

      /// <summary>
      /// Counts distinct supplier group names, which the body groups by. It uses the same FROM and
      /// WHERE as the body for each compare value, then rounds the page count up.
      /// </summary>
      public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) {
         int nPageSize, nCountRecords;
         Recordset oDynaset;
         string sSelect = "", sFilter;
         string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

         nPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

         sFilter = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
         switch (sCompareValues) {
            case "0":  // No Comparison
               sSelect = "SELECT COUNT(DISTINCT p.SupplierGroupName) FROM tdStatPurchaseSupplierGroups AS s, tdSupplierGroups AS p WHERE " +
                  msGetClause(oClientInfo, sParams, false, true);
               break;
            case "1":
               sSelect = "SELECT COUNT(DISTINCT p.SupplierGroupName) FROM tdSupplierGroups as p " +
                  "INNER JOIN (tdStatPurchaseSupplierGroups AS s " +
                  "FULL OUTER JOIN tdStatPurchaseSupplierGroups AS b " +
                  "ON (s.SupplierGroup=b.SupplierGroup AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
               sSelect = sSelect.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams)) +
                  ")) ON p.SupplierGroupName=ISNULL(s.SupplierGroup, b.SupplierGroup) WHERE " +
                  msGetClause(oClientInfo, sParams, true, true);
               break;
            case "2":  // Plan
               sSelect = "SELECT COUNT(DISTINCT p.SupplierGroupName) FROM tdSupplierGroups as p " +
                  "INNER JOIN (tdStatPurchaseSupplierGroups AS s " +
                  "FULL OUTER JOIN tdBudgetPurchaseSupplierGroups AS b " +
                  "ON (s.SupplierGroup=b.SupplierGroup AND s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
               sSelect = sSelect.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams)) +
                  ")) ON p.SupplierGroupName=ISNULL(s.SupplierGroup, b.SupplierGroup) WHERE " +
                  msGetClause(oClientInfo, sParams, true, true);
               break;
         }

         oDynaset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSelect);
         // Only the first field of the single-row result is read. The recordset is closed straight
         // away.
         nCountRecords = DataTypeFunctions.glCInt(oDynaset.get_Fields(0).Value);
         oDynaset.Close();
         oDynaset = null;

         // Ceiling division: 45 records with a page size of 20 gives 44/20 + 1 = 3 pages, and 40
         // records gives 39/20 + 1 = 2. Zero records gives 0 pages.
         if (nCountRecords > 0)
            return ((nCountRecords - 1) / nPageSize) + 1;
         else
            return 0;
      }

      /// <summary>
      /// No group footers are produced; null is always returned.
      /// </summary>
      public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) {
         return null;
      }

      /// <summary>
      /// Returns the WHERE text in one of two forms. The outer-join form is used only when both
      /// flags are true. The plain join form is used otherwise, with bComparePeriods choosing which
      /// period range is applied.
      /// </summary>
      private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody) {
         string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
         // A free filter clause from the parameters may name tdSupplierGroups columns. It is
         // rewritten to the p alias used by every query here.
         sClause = StringFunctions.Replace(sClause, "tdSupplierGroups.", "p.", true);
         string sFilter, sTmp;

         // BUILD THE CLAUSE
         sTmp = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");
         if (sTmp.bIsNotNullOrEmpty()) {
            // Without chkSubGroups, only the chosen group matches. With it, every group whose
            // SupplierGroupTree starts with the chosen group's tree value matches, so a tree value
            // of 01.03 also takes in 01.03.07.
            if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
               sClause = sClause.gsClauseAnd("p.SupplierGroupName=" + sTmp.gs2Sql());
            else {
               string sActTree;
               sActTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups",
                                                    "SupplierGroupName=" + sTmp.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
               // If the chosen group has no tree value, the filter falls back to an exact match on
               // its name.
               if (sActTree.bIsNotNullOrEmpty())
                  sClause = sClause.gsClauseAnd("p.SupplierGroupName IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sActTree + "%").gs2Sql() + ")");
               else
                  sClause = sClause.gsClauseAnd("p.SupplierGroupName=" + sTmp.gs2Sql());
            }
         }
         // Both bools are tested with the non-short-circuit &, which gives the same result as &&
         // here.
         if (bComparePeriods & bBody) {
            sFilter = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1";
            sTmp = XmlFunctions.gsBuildClauseFromXML(sFilter, sParams);
            // Each side's period filter also accepts NULL periods. Rows that exist on only one
            // side of the full outer join have NULLs on the other side and would otherwise be
            // dropped. The filter is added only when the parameters produce a non-empty range.
            sClause = sClause.gsClauseAnd("((" + sTmp + ") OR s.PurchasePeriod IS NULL)", sTmp.bIsNotNullOrEmpty());
            sFilter = "cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
            sTmp = XmlFunctions.gsBuildClauseFromXML(sFilter, sParams);
            sClause = sClause.gsClauseAnd("((" + sTmp + ") OR b.PurchasePeriod IS NULL)", sTmp.bIsNotNullOrEmpty());
            // Unless chkAllDivisions is set, both sides are limited to the client's division,
            // again letting NULL through for one-sided rows.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty()) {
               sClause = sClause.gsClauseAnd("(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR s.DivisionNr IS NULL)");
               sClause = sClause.gsClauseAnd("(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR b.DivisionNr IS NULL)");
            }
         }
         else {
            sClause = sClause.gsClauseAnd("(s.SupplierGroup=p.SupplierGroupName)");
            // The period column is unqualified here. It works because each caller's FROM has only
            // one table with PurchasePeriod, s, alongside p.
            if (bComparePeriods) sFilter = "cboComparePeriodFrom:PurchasePeriod>=$1;cboComparePeriodTo:PurchasePeriod<=$1";
            else sFilter = "cboPeriodFrom:PurchasePeriod>=$1;cboPeriodTo:PurchasePeriod<=$1";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
               sClause = sClause.gsClauseAnd("s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
         }

         return sClause;
      }

      /// <summary>
      /// The pattern allows letters, digits, underscore, dot, comma, square brackets and space.
      /// Anything else, or an empty value, gives the default sort by group name.
      /// </summary>
      private string msGetSafeOrder(string sOrder) {
         if (string.IsNullOrEmpty(sOrder) || !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_.,\[\] ]+$"))
            return "p.SupplierGroupName";
         return sOrder;
      }

      /// <summary>
      /// The conversion factor is taken for the client's current period. The internal currency is
      /// also taken for that period, not for the report periods.
      /// </summary>
      private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams) {
         string sActCurrency, sCurrency;
         int lPeriod;
         sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
         lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
         sActCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
         // Choosing the internal currency adds no multiplication at all, so the SQL keeps the raw
         // sums.
         if (sCurrency == sActCurrency) return "";
         else return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sActCurrency, 0, sCurrency));
      }

      /// <summary>
      /// Returns 0 for an unknown mode. Dividing a decimal by zero throws, and the empty catch
      /// turns that into 0 as well, so a zero comparison total shows as 0.00 in the footer.
      /// </summary>
      private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode) {
         try {
            switch (sCompareMode) {
               case "1":
                  return cData * 100 / cDataComp;
               case "2":
                  return (cData - cDataComp) * 100 / cDataComp;
            }
         }
         catch {
         }
         return 0;
      }

      /// <summary>
      /// True when the SingleQuantities property read from tdGeneralProperties is non-zero, with 0
      /// used as the default in that lookup.
      /// </summary>
      private bool mbQuantity(ClientInfo oClientInfo) {
         if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
            return true;
         else
            return false;
      }

      /// <summary>
      /// The exact opposite of mbQuantity for the same property: 8 when SingleQuantities is 0,
      /// otherwise 0.
      /// </summary>
      private int mnQuantityStyle(ClientInfo oClientInfo) {
         if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
            return 8;
         else
            return 0;
      }
   }
}
