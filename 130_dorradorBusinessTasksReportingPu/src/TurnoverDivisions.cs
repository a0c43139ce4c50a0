/*
 * Builds a purchase turnover report per division (tdDivisions joined to vwStatPurchaseDivisions)
 * through the IRptInterface members: caption, column header, one page of body rows, a totals
 * footer and a page count, all read from the same XML parameter string. cboCompareValues picks the
 * comparison: "0" none, "1" actual figures of a second period range, "2" plan figures from
 * tdBudgetPurchaseDivisions. cboCompareMode adds percentage columns. Header, body and footer are
 * built separately from these parameters, so a column change has to be made in each of them.
 * msGetClause supplies the shared WHERE filters and msGetCurrencyMultiplier the conversion factor
 * that SQL applies to every turnover sum.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
    public class TurnoverDivisions : IRptInterface
    {
        /// <summary>
        /// The caption is the translated title plus the main period range. If a comparison is
        /// chosen, an HTML line break, the "compared to actual" or "compared to plan" wording and
        /// the compare range follow. The currency comes last in parentheses, for example "(in X -
        /// Kurs: r )", or "(in X )" when no rate text is returned.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sResult = Dictionary.gsTranslate(oClientInfo, "Betriebsstättenumsätze");
            string val1 = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
            string val2 = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
            // Defaults to "0", so if the element is missing the caption has no comparison part.
            string sComparemode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");

            sResult += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(val1), DataTypeFunctions.glCInt(val2));
            if (sComparemode != "0")
            {
                string val3 = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom");
                string val4 = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo");
                sResult += "<BR>";
                // Every value other than "0" and "1" gets the plan wording, not only "2".
                if (sComparemode == "1")
                    sResult += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sResult += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                sResult += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(val3), DataTypeFunctions.glCInt(val4));
            }
            string currency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // The rate is looked up for the client's current period, not for the report's period
            // range.
            string swrk4 = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, currency, 0);
            sResult += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + currency;
            if (swrk4.bIsNotNullOrEmpty())
                sResult += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + swrk4;
            sResult += " )";
            return sResult;
        }

        /// <summary>
        /// Returns an empty string for every kind of info string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Widths shrink from 100 to 70 when comparison columns are added. A cboCompareValues other
        /// than "0", "1" or "2" produces a header with no columns.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            clsRptHeader oRptHeader;
            // Reads cboCompareMode, which is a different element from cboCompareValues. Any value
            // other than "0" adds a "%" column after the quantity pair and another after the
            // turnover pair, matching CompQuantity and CompTurnover in the body query.
            bool bPercent = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");
            oRptHeader = new clsRptHeader();
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    oRptHeader.gAddItem("100", "Betriebsstätte");
                    oRptHeader.gAddItem("*", "Beschreibung");
                    // Only quantity columns get the style from mnQuantityStyle. Turnover columns
                    // keep the default.
                    oRptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    break;
                case "1":
                    oRptHeader.gAddItem("70", "Betriebsst.");
                    oRptHeader.gAddItem("*", "Beschreibung");
                    oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    break;
                case "2":
                    oRptHeader.gAddItem("70", "Betriebsst.");
                    oRptHeader.gAddItem("*", "Beschreibung");
                    oRptHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oRptHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    oRptHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    if (bPercent)
                        oRptHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    break;
            }
            // Descriptions are given as German dictionary keys and translated in one pass at the
            // end.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRst;
            int lPageSize;
            string sSql, sSort;
            string sCompareValues, sCompareMode;
            string sCurrencyMul;

            // Uses the same reporting page size as glGetRptPageCount, so the page numbers and the
            // page count agree.
            lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sSort = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "DivisionID");
            // cboOrder is pasted into ORDER BY. Only word characters, dots, commas and spaces are
            // allowed, so "DivisionDesc DESC" passes, while a value containing a quote or a
            // parenthesis falls back to DivisionID.
            if (sSort == null || !System.Text.RegularExpressions.Regex.IsMatch(sSort, @"^[\w\., ]+$"))
                sSort = "DivisionID";
            // Either empty or " * factor", added inside every SUM(Turnover) so amounts are
            // converted before CONVERT(Money, ...).
            sCurrencyMul = msGetCurrencyMultiplier(oClientInfo, sParams);
            // Each semicolon-separated entry pairs an XML element with a condition template that
            // has $1 in it. The main range filters alias s and the compare range filters alias b.
            string sPeriodClause = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
            switch (sCompareValues)
            {
                case "0": //Ohne Vergleichswerte
                    // With no comparison, the division is matched through the WHERE text from
                    // msGetClause (s.DivisionNr=c.DivisionID plus the main periods). Only
                    // divisions that have statistics rows are listed.
                    sSql = "SELECT c.DivisionID AS EntityDivisions, c.DivisionID, c.DivisionDesc, SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMul + ") AS SumTurnover ";
                    sSql += "FROM vwStatPurchaseDivisions AS s, tdDivisions AS c ";
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, false, true);
                    sSql += " GROUP BY c.DivisionID, c.DivisionDesc ORDER BY " + sSort;
                    break;
                case "1": //Istwerte
                case "2": //Planwerte
                    // For both comparison kinds, the actual rows (s) and the compare rows (b) are
                    // full-outer-joined on division and period. A division with data on only one
                    // side still shows up, and it is attached to tdDivisions through
                    // isnull(s.DivisionNr, b.DivisionNr).
                    sSql = "SELECT  c.DivisionID AS EntityDivisions, c.DivisionID, c.DivisionDesc, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
                    // No CompQuantity column is added when cboCompareMode is "0". This keeps the
                    // column count in line with the header's bPercent.
                    switch (sCompareMode)
                    {
                        case "1": //Prozent
                            // Mode "1" is a ratio: actual 150 against compare 120 gives 125. The
                            // CASE returns NULL when the compare sum is 0 instead of dividing by
                            // zero.
                            sSql += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                        case "2":
                            // Mode "2" is the change: (150-120)*100/120 = 25.
                            sSql += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                    }
                    sSql += " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMul + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMul + ") AS SumTurnoverBudget";
                    switch (sCompareMode)
                    {
                        case "1": //Prozent
                            sSql += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover";
                            break;
                        case "2":
                            sSql += ", CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover";
                            break;
                    }
                    sSql += " FROM tdDivisions as c ";
                    // The period conditions go into the ON clause of the outer join, so a row
                    // without a partner in the other range is kept with NULLs rather than dropped.
                    sSql += " INNER JOIN (vwStatPurchaseDivisions AS s FULL OUTER JOIN vwStatPurchaseDivisions AS b ON (s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
                    // Appends the built period conditions inside the still-open ON parentheses,
                    // then closes the join and attaches the division table.
                    sSql = sSql.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodClause, sParams)) + ")) ON c.DivisionID=isnull(s.DivisionNr, b.DivisionNr) ";
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    sSql += " GROUP BY c.DivisionID, c.DivisionDesc ORDER BY " + sSort;
                    break;
                // An unknown compare value leaves the SQL empty.
                default:
                    sSql = "";
                    break;
            }
            // For plan comparison, the compare side is switched by text replacement: the columns
            // become QuantityBudget and TurnoverBudget, and the table becomes
            // tdBudgetPurchaseDivisions. The replaced strings must match the SQL built above
            // exactly.
            if (sCompareValues == "2")
            {
                sSql = StringFunctions.Replace(sSql, "b.Quantity", "b.QuantityBudget", true);
                sSql = StringFunctions.Replace(sSql, "b.Turnover", "b.TurnoverBudget", true);
                sSql = StringFunctions.Replace(sSql, "vwStatPurchaseDivisions AS b", "tdBudgetPurchaseDivisions AS b", true);
            }
            // Fetches only page lPage of the grouped result.
            oRst = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
            return oRst;
        }

        /// <summary>
        /// Totals come from separate non-grouped queries. One sums the main periods from the actual
        /// view. A second one, run only when a comparison is chosen, sums the compare periods from
        /// either the actual view or the budget table.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter;
            Recordset oRst;
            // Stays null when cboCompareValues is "0". The footer reads it only when
            // cboCompareValues is not "0".
            Recordset oRstComp = null;
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sSql;
            string sCurrencyMul = msGetCurrencyMultiplier(oClientInfo, sParams);
            sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMul + ") AS SumTurnover ";
            sSql += "FROM vwStatPurchaseDivisions AS s, tdDivisions AS c ";
            // msGetClause with false,false takes its plain branch: division join, division range
            // and main periods on an unqualified PurchasePeriod.
            sSql += "WHERE " + msGetClause(oClientInfo, sParams, false, false);

            oRst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            switch (sCompareValues)
            {
                case "1":
                    sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMul + ") AS SumTurnover ";
                    sSql += "FROM vwStatPurchaseDivisions AS s, tdDivisions AS c ";
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    oRstComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                    break;
                case "2":
                    sSql = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMul + ") AS SumTurnover ";
                    sSql += "FROM tdBudgetPurchaseDivisions AS s, tdDivisions AS c ";
                    // The budget query aliases its sums as SumQuantity and SumTurnover, so the
                    // code below can read both comparison kinds the same way.
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    oRstComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                    break;
            }

            oRptFooter = new clsRptFooter();
            // The first two cells sit under the division and description columns, leaving the
            // first one empty and putting the translated "Gesamt" in the second.
            oRptFooter.gAddItem("");
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"));
            // Quantity totals are added only when SingleQuantities is nonzero.
            if (mbQuantity(oClientInfo))
            {
                oRptFooter.gAddItem(StringFunctions.Format(oRst.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    oRptFooter.gAddItem(StringFunctions.Format(oRstComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    if (sCompareMode != "0")
                        oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRst.get_Fields("SumQuantity").cValue, oRstComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }
            oRptFooter.gAddItem(StringFunctions.Format(oRst.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            if (sCompareValues != "0")
            {
                oRptFooter.gAddItem(StringFunctions.Format(oRstComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareMode != "0")
                    oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRst.get_Fields("SumTurnover").cValue, oRstComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            }
            return oRptFooter;
        }

        /// <summary>
        /// Counts the distinct divisions with the same joins and filters as the body, then rounds
        /// up to whole pages. With 45 divisions and a page size of 20, (44/20)+1 = 3 pages. Zero
        /// divisions give 0 pages. sInfoText is not changed.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            string sSql = "";
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sPeriodClause = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1;cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
            switch (sCompareValues)
            {
                case "0":
                    sSql = "SELECT COUNT(DISTINCT c.DivisionID) ";
                    sSql += "FROM vwStatPurchaseDivisions AS s, tdDivisions AS c ";
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, false, true);
                    break;
                case "1":
                    sSql = "SELECT COUNT(DISTINCT c.DivisionID) ";
                    sSql += "FROM tdDivisions as c ";
                    sSql += "INNER JOIN (vwStatPurchaseDivisions AS s FULL OUTER JOIN vwStatPurchaseDivisions AS b ON (s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
                    sSql = sSql.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodClause, sParams)) + ")) ON c.DivisionID=isnull(s.DivisionNr, b.DivisionNr) ";
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
                case "2":
                    sSql = "SELECT COUNT(DISTINCT c.DivisionID) ";
                    sSql += "FROM tdDivisions as c ";
                    // For plan comparison this query names the budget table directly, while the
                    // body switches to it by text replacement.
                    sSql += "INNER JOIN (vwStatPurchaseDivisions AS s FULL OUTER JOIN tdBudgetPurchaseDivisions AS b ON (s.DivisionNr=b.DivisionNr AND s.PurchasePeriod=b.PurchasePeriod";
                    sSql = sSql.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodClause, sParams)) + ")) ON c.DivisionID=isnull(s.DivisionNr, b.DivisionNr) ";
                    sSql += "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
            }
            Recordset oRst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            // The count is the only column of the result.
            int nRecs = DataTypeFunctions.glCInt(oRst.get_Fields(0).Value);
            oRst.Close();
            oRst = null;

            if (nRecs > 0)
                return ((nRecs - 1) / lPageSize) + 1;
            else
                return 0;
        }

        /// <summary>
        /// Returns null, so there are no group footers.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Starts from "1=1" so every condition can be ANDed onto it. The division range from
        /// txtDivisionFromExt and txtDivisionToExt is compared as a quoted string.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
        {
            string sClause;
            string sPeriodClause;
            string sClauseWrk;

            sClause = "1=1";
            string sClientClause = "txtDivisionFromExt:DivisionID>='$1';txtDivisionToExt:DivisionID<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClientClause, sParams));
            // The body of a compared report relies on the outer join. Each period range is
            // therefore combined with "OR alias.PurchasePeriod IS NULL", so a division with data
            // on only one side survives the WHERE. Each range is added only when its built clause
            // is not empty.
            if (bComparePeriods & bBody)
            {
                sPeriodClause = "cboPeriodFrom:s.PurchasePeriod>=$1;cboPeriodTo:s.PurchasePeriod<=$1";
                sClauseWrk = XmlFunctions.gsBuildClauseFromXML(sPeriodClause, sParams);
                sClause = sClause.gsClauseAnd("((" + sClauseWrk + ") OR s.PurchasePeriod IS NULL)", sClauseWrk.bIsNotNullOrEmpty());
                sPeriodClause = "cboComparePeriodFrom:b.PurchasePeriod>=$1;cboComparePeriodTo:b.PurchasePeriod<=$1";
                sClauseWrk = XmlFunctions.gsBuildClauseFromXML(sPeriodClause, sParams);
                sClause = sClause.gsClauseAnd("((" + sClauseWrk + ") OR b.PurchasePeriod IS NULL)", sClauseWrk.bIsNotNullOrEmpty());
            }
            else
            {
                // In every other case the division join is written into WHERE, and one period
                // range (compare or main) is applied to an unqualified PurchasePeriod.
                sClause = sClause.gsClauseAnd("(s.DivisionNr=c.DivisionID)");
                if (bComparePeriods)
                    sPeriodClause = "cboComparePeriodFrom:PurchasePeriod>=$1;cboComparePeriodTo:PurchasePeriod<=$1";
                else
                    sPeriodClause = "cboPeriodFrom:PurchasePeriod>=$1;cboPeriodTo:PurchasePeriod<=$1";
                sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sPeriodClause, sParams));
            }
            return sClause;
        }

        /// <summary>
        /// Returns "" when the chosen currency equals the internal currency unit of the current
        /// period. Otherwise it returns " * factor" from gdCurrConvertMultiplier, so a factor of
        /// 1.1 turns SUM(Turnover) into SUM(Turnover)  * 1.1.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency;
            int lPeriod;
            string sCurrencyReference;

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyReference = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrency == sCurrencyReference)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyReference, 0, sCurrency));
        }

        /// <summary>
        /// Uses the same formulas as the body SQL. A compare value of 0 throws
        /// DivideByZeroException, which the empty catch turns into a result of 0 instead of SQL's
        /// NULL. For example, 200 against 160 gives 125 in mode "1" and 25 in mode "2".
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {

            try
            {
                switch (sCompareMode)
                {
                    case "1":
                        return (cData * new decimal(100)) / cDataComp;
                    case "2":
                        return ((cData - cDataComp) * new decimal(100)) / cDataComp;
                }
            }
            catch
            {
            }

            // Also reached for any compare mode other than "1" or "2".
            return new decimal(0);
        }

        private bool mbQuantity(ClientInfo oClientInfo)
        {
            // Reads the SingleQuantities general property. Any nonzero value counts as true.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
                return true;
            else
                return false;
        }

        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            // Reads the same property with the opposite test: style 8 when it is 0, otherwise
            // style 0. This matches mbQuantity, which leaves the footer quantity cells out in the
            // same case.
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return 8;
            else
                return 0;
        }
    }
}
