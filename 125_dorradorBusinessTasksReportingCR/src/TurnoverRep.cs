/*
 * Builds a paged report of sales representatives' quantity, turnover and margin, either alone or
 * beside a comparison period or budget, through the IRptInterface members that the host calls for
 * caption, header, body rows, footer totals and page count. Every member re-reads its settings
 * from the same XML parameter string, so cboCompareValues ("0" off, "1" actuals of another period,
 * "2" budget) and cboCompareMode ("1" ratio, "2" difference, in percent) must shape the header,
 * body, footer and page count in step. Shared helpers build the WHERE clause, the currency factor
 * and the percent figures. Columns and totals for margin depend on the SalesRevenue task
 * permission, and quantity columns depend on the SingleQuantities property.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// Has no fields, so each call depends only on its ClientInfo and parameter XML, and calls can
    /// come in any order.
    /// </summary>
    public class TurnoverRep : IRptInterface
    {
        /// <summary>
        /// Joins the translated title, main period range, optional comparison line and currency
        /// part into one string; with from period 1 and to period 3 the periods caption is appended
        /// straight after the title.
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            const int lCompareIntern = 1;

            string sCurrency;
            string sCaption, sFromPeriod, sToPeriod, sCompareMode;

            sCaption = Dictionary.gsTranslate(oClientInfo, "Vertreterumsätze");
            sFromPeriod = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            sToPeriod = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCaption += Period.gsGetPeriodsCaption(oClientInfo, glCInt(sFromPeriod), glCInt(sToPeriod));
            // Any comparison value other than "0" adds a second line; "1" reads as actuals and
            // every other value, such as "2", as budget.
            if (sCompareMode != "0")
            {
                sFromPeriod = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
                sToPeriod = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");
                sCaption += "<BR>";
                if (sCompareMode == lCompareIntern.ToString())
                    sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sCaption += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                sCaption += Period.gsGetPeriodsCaption(oClientInfo, glCInt(sFromPeriod), glCInt(sToPeriod));
            }
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate is looked up for the client's current period, the same period
            // msGetCurrencyMultiplier uses, so the rate shown matches the factor applied to the
            // sums.
            string sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrRateInfo.bIsNotNullOrEmpty())
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
            sCaption += " )";
            return sCaption;
        }

        /// <summary>
        /// Returns a message only when the user lacks SalesRevenue permission and mbOrderByRevenue
        /// finds a sort on the margin column; otherwise it returns an empty string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sOrder;
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                if (mbOrderByRevenue(sParams))
                    return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
            }
            return "";
        }

        /// <summary>
        /// Column order here must match the SELECT list of grsGetDBRecordsetPageDirect's query
        /// after its first column, which this header does not list: with comparison "1" and mode
        /// "2" that is 3 fixed plus 9 value columns, against 3 plus 6 without percent.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            const string lCompareOff = "0";
            const string lCompareIntern = "1";
            const string lCompareBudget = "2";

            clsRptHeader oHeader;
            int lDefStyle = 0;
            bool bShowPercent;

            // Without SalesRevenue permission the margin columns are still added, only styled with
            // strikeout, so column counts stay the same for every user.
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                lDefStyle = (int)wfIRptInterface.PublicEnums.wfEnumFormatStyle.wsStrikeout;

            // Percent columns are added for any mode other than "0", while the body adds percent
            // columns only for modes "1" and "2".
            bShowPercent = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";

            oHeader = new clsRptHeader();

            // A comparison value outside "0", "1" and "2" matches no case and leaves the header
            // without columns.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                // Widths are strings, and "*" appears to give the name column the space the fixed
                // columns leave.
                case lCompareOff:
                    oHeader.gAddItem("100", "Vertreternummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                    oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                    oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    break;
                // Actuals and budget comparisons lay out the same nine or twelve columns and
                // differ only in captions.
                case lCompareIntern:
                    oHeader.gAddItem("70", "VertreterNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                    oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                    oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bShowPercent)
                        oHeader.gAddItem("70", "% Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    oHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    if (bShowPercent)
                        oHeader.gAddItem("70", "% Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    oHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    if (bShowPercent)
                        oHeader.gAddItem("70", "% Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    break;
                case lCompareBudget:
                    oHeader.gAddItem("70", "VertreterNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                    oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
                    oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bShowPercent)
                        oHeader.gAddItem("70", "% Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    oHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    if (bShowPercent)
                        oHeader.gAddItem("70", "% Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    oHeader.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    if (bShowPercent)
                        oHeader.gAddItem("70", "% Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", lDefStyle);
                    break;
            }
            // Handlers of GetReportHeader receive the header object and can add or change columns
            // before the captions are translated.
            DynamicObject oEventParams = new DynamicObject();
            oEventParams.set_Prop("Params", sParams);
            oEventParams.set_Prop("Header", oHeader);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oEventParams);
            // Translation runs after the event, so captions that handlers add are translated too.
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        /// <summary>
        /// Returns one page of rows grouped by representative; lPage and the reporting page size go
        /// to the paging call, and glGetRptPageCount must count the same representatives for the
        /// page numbers to match.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            const string lCompareOff = "0";
            const string lCompareIntern = "1";
            const string lCompareBudget = "2";
            const string lCompareMode1 = "1";
            const string lCompareMode2 = "2";

            Recordset rs;
            int lPageSize;
            string sQry = "";
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sCompareValue, sCompareMode;
            sCompareValue = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            // Each entry maps a parameter name to a condition with $1 replaced by its value; here
            // it becomes part of the join condition of the comparison query.
            string sClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "RepresentativeNumber");
            // The sort text is inserted into the SQL as it is, so anything beyond letters, digits,
            // underscore, dot, comma and space falls back to sorting by representative number.
            if (string.IsNullOrEmpty(sOrder) || !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_., ]+$"))
                sOrder = "RepresentativeNumber";
            // Either empty or text like " * 1.1", placed inside CONVERT(Money, SUM(x) ...) so the
            // sum is converted before the cast.
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            switch (sCompareValue)
            {
                case lCompareOff:
                    // Plain mode joins the statistics, representative and address tables through
                    // the WHERE clause that msGetClause builds with bComparePeriods false.
                    sQry = "SELECT c.RepresentativeID AS EntityRepresentatives, c.RepresentativeNumber, a.Matchcode, " +
                           "SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " +
                           sCurrencyMultiplier + ") AS SumRevenue " +
                           "FROM tdStatSalesRepresentatives AS s, tdRepresentatives AS c, tdAddresses AS a " +
                           "WHERE " + msGetClause(oClientInfo, sParams, false, true) + " " +
                           "GROUP BY c.RepresentativeID, c.RepresentativeNumber, a.Matchcode " +
                           "ORDER BY " + sOrder;
                    break;
                case lCompareIntern:
                case lCompareBudget:
                    // Aliases s (main) and b (comparison) both start as the statistics table; the
                    // budget case swaps b later by text replacement.
                    sQry = "SELECT c.RepresentativeID AS EntityRepresentatives, c.RepresentativeNumber, a.Matchcode, " +
                           "SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
                    switch (sCompareMode)
                    {
                        case lCompareMode1:
                            // Mode "1" gives actual as a percent of comparison, e.g. 120 against
                            // 100 gives 120; CASE returns NULL for a zero comparison sum instead
                            // of dividing by zero.
                            sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                        case lCompareMode2:
                            // Mode "2" gives the percent change, e.g. 120 against 100 gives 20;
                            // any other mode adds no percent column, so that the SELECT list still
                            // matches the header only if it also shows none.
                            sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                    }
                    sQry += " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier +
                            ") AS SumTurnoverBudget,";
                    switch (sCompareMode)
                    {
                        case lCompareMode1:
                            sQry += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                        case lCompareMode2:
                            sQry += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                    }
                    sQry += " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " +
                            sCurrencyMultiplier + ") AS SumRevenueBudget";
                    switch (sCompareMode)
                    {
                        case lCompareMode1:
                            sQry += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                        case lCompareMode2:
                            sQry += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                    }
                    // The join needs equal representative, division and period and, after the next
                    // line, each side within its own range. Rows with no partner keep NULLs on the
                    // other side, and SUM skips NULLs, so SUM(s.x) totals the main range and
                    // SUM(b.x) the comparison range even when the ranges do not overlap.
                    sQry +=
                        " FROM (tdAddresses AS a INNER JOIN tdRepresentatives as c ON a.AddressID=c.AddressID) INNER JOIN (tdStatSalesRepresentatives AS s FULL OUTER JOIN tdStatSalesRepresentatives AS b ON (s.RepresentativeID=b.RepresentativeID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    // ISNULL links the representative through whichever side of the outer join
                    // holds a row, so representatives with only comparison figures are listed too.
                    sQry = sQry.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams)) + ")) ON c.RepresentativeID=ISNULL(s.RepresentativeID, b.RepresentativeID) " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, true) + " " +
                           "GROUP BY c.RepresentativeID, c.RepresentativeNumber, a.Matchcode " +
                           "ORDER BY " + sOrder;
                    break;
            }
            // Renaming columns and the b table after the query is built lets budget reuse the
            // actuals SQL; only names with the b. prefix change, so s.Quantity and the output
            // aliases stay.
            if (sCompareValue == lCompareBudget)
            {
                sQry = StringFunctions.Replace(sQry, "b.Quantity", "b.QuantityBudget", true);
                sQry = StringFunctions.Replace(sQry, "b.Turnover", "b.TurnoverBudget", true);
                sQry = StringFunctions.Replace(sQry, "b.Revenue", "b.RevenueBudget", true);
                sQry = StringFunctions.Replace(sQry, "tdStatSalesRepresentatives AS b", "tdBudgetSalesRepresentatives AS b", true);
            }
            // Handlers of GetReportBody may rewrite the SQL, and the rewritten text read back from
            // the event object is what runs.
            DynamicObject oEventParams = new DynamicObject();
            oEventParams.set_Prop("Params", sParams);
            oEventParams.set_Prop("Qry", sQry);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oEventParams);
            sQry = oEventParams.get_sProp("Qry");
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry);
            oEventParams.set_Prop("rs", rs);
            // A second event passes the fetched recordset to handlers after the query has run.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBodyRS", sReport, "", oEventParams);
            return rs;
        }

        /// <summary>
        /// Totals come from separate ungrouped queries rather than from the body rows, and cells
        /// are added in the same order as the header columns.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            const string lCompareOff = "0";
            const string lCompareIntern = "1";
            const string lCompareBudget = "2";

            clsRptFooter oFooter;
            Recordset rsFooter, rsCompare = null;
            string sQry;
            string sCompareValue, sCompareMode;
            sCompareValue = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // msGetClause with both flags false filters on the main period range through the plain
            // joins.
            sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, " +
                   "CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
                   "FROM tdStatSalesRepresentatives AS s, tdRepresentatives AS c, tdAddresses AS a " +
                   "WHERE " + msGetClause(oClientInfo, sParams, false, false);
            rsFooter = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
            // Comparison totals use the compare period keys; the budget query aliases its budget
            // columns to the same names so the cell code below reads both recordsets alike.
            switch (sCompareValue)
            {
                case lCompareIntern:
                    sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, " +
                           "CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
                           "FROM tdStatSalesRepresentatives AS s, tdRepresentatives AS c, tdAddresses AS a  " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    rsCompare = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
                    break;
                case lCompareBudget:
                    sQry = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier +
                           ") AS SumTurnover, " + "CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue " +
                           "FROM tdBudgetSalesRepresentatives AS s, tdRepresentatives AS c, tdAddresses AS a " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, false);
                    rsCompare = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
                    break;
            }
            oFooter = new clsRptFooter();
            // The empty cell sits under the representative number and the second under the name.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            // Quantity cells appear only when the SingleQuantities property is nonzero; with
            // comparison on they come after the main sum, followed by the mcCompare percent when a
            // mode is set.
            if (mbQuantity(oClientInfo))
            {
                oFooter.gAddItem(Format(rsFooter.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                if (sCompareValue != lCompareOff)
                {
                    oFooter.gAddItem(Format(rsCompare.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    // Unlike the body, the footer computes its percent in C# through mcCompare; a
                    // mode other than "1" or "2" shows 0.
                    if (sCompareMode != lCompareOff)
                        oFooter.gAddItem(Format(mcCompare(rsFooter.get_Fields("SumQuantity").cValue, rsCompare.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                }
            }
            oFooter.gAddItem(Format(rsFooter.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            if (sCompareValue != lCompareOff)
            {
                oFooter.gAddItem(Format(rsCompare.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                if (sCompareMode != lCompareOff)
                    oFooter.gAddItem(Format(mcCompare(rsFooter.get_Fields("SumTurnover").cValue, rsCompare.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            }
            // Margin totals are left out completely without SalesRevenue permission, while the
            // header keeps those columns with strikeout.
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oFooter.gAddItem(Format(rsFooter.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                if (sCompareValue != lCompareOff)
                {
                    oFooter.gAddItem(Format(rsCompare.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    if (sCompareMode != lCompareOff)
                        oFooter.gAddItem(Format(mcCompare(rsFooter.get_Fields("SumRevenue").cValue, rsCompare.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                }
            }
            return oFooter;
        }

        /// <summary>
        /// Returns 0 pages when a user without SalesRevenue permission sorts by margin, which
        /// matches the message from gsGetRptInfoString.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            const string lCompareOff = "0";
            const string lCompareIntern = "1";
            const string lCompareBudget = "2";

            string sOrder;
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // This check comes before any query runs, so the report body is never paged for that
            // sort.
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                if (mbOrderByRevenue(sParams))
                    return 0;
            }
            int lPageSize, lRecordCount;
            string sQry = "";
            string sCompareValue = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            switch (sCompareValue)
            {
                case lCompareOff:
                    sQry = "SELECT COUNT(DISTINCT c.RepresentativeID) FROM tdStatSalesRepresentatives AS s, tdRepresentatives AS c, tdAddresses AS a " +
                           "WHERE " + msGetClause(oClientInfo, sParams, false, true);
                    break;
                case lCompareIntern:
                    // Counts with the same joins and clause as the body so the page count matches
                    // the grouped rows; the budget case writes the budget table in directly
                    // instead of replacing text.
                    sQry = "SELECT COUNT(DISTINCT c.RepresentativeID) FROM tdRepresentatives as c INNER JOIN tdAddresses a ON c.AddressID=a.AddressID INNER JOIN (tdStatSalesRepresentatives AS s FULL OUTER JOIN tdStatSalesRepresentatives AS b ON (s.RepresentativeID=b.RepresentativeID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sQry = sQry.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams)) + ")) ON c.RepresentativeID=ISNULL(s.RepresentativeID, b.RepresentativeID) " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
                case lCompareBudget:
                    sQry = "SELECT COUNT(DISTINCT c.RepresentativeID) FROM tdRepresentatives as c INNER JOIN tdAddresses a ON c.AddressID=a.AddressID INNER JOIN (tdStatSalesRepresentatives AS s FULL OUTER JOIN tdBudgetSalesRepresentatives AS b ON (s.RepresentativeID=b.RepresentativeID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sQry = sQry.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams)) + ")) ON c.RepresentativeID=ISNULL(s.RepresentativeID, b.RepresentativeID) " +
                           "WHERE " + msGetClause(oClientInfo, sParams, true, true);
                    break;
            }
            Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
            // COUNT returns a single row with one column, read by index 0.
            lRecordCount = Convert.ToInt32(rs.get_Fields(0).Value);
            rs.Close();rs = null;
            // Rounds up, e.g. 45 representatives at page size 20 gives (44 / 20) + 1 = 3 pages; no
            // rows gives 0.
            if (lRecordCount > 0)
                return ((lRecordCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        /// <summary>
        /// The report has no groups, so there is no group footer.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        // Whether the sort names the margin column SumRevenue, in any case, after another column or
        // by its position in the body (6, or 8 and 10 beside a comparison).
        private static bool mbOrderByRevenue(string sParams)
        {
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            // Picks the margin column's position from the body layout: plain 6, comparison with
            // modes "1" or "2" 10, otherwise 8. With position 10, "RepresentativeNumber, 10" and
            // "sumrevenue desc" match, but "100" and "SumRevenueBudget" do not because of \b.
            string sPosition = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0") == "0" ? "6" : sCompareMode == "1" || sCompareMode == "2" ? "10" : "8";
            return Regex.IsMatch(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""), @"(^|,)\s*(SumRevenue|0*" + sPosition + @")\b", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Builds the WHERE text shared by body, footer and page count. bComparePeriods with bBody
        /// selects the outer-join form with both ranges; any other combination gives the plain-join
        /// form for either the main or the comparison range.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
        {
            string sEntityClause;
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // The filter from the parameters names full table names; rewriting them to the aliases
            // c and a lets it work in every query here.
            sClause = StringFunctions.Replace(sClause, "tdRepresentatives.", "c.", true);
            sClause = StringFunctions.Replace(sClause, "tdAddresses.", "a.", true);

            string sSingleParams;
            // Quotes around $1 make the representative number range a string comparison.
            string sQryClauseParams = "txtRepresentativeFromExt:RepresentativeNumber>='$1';txtRepresentativeToExt:RepresentativeNumber<='$1'";
            sClause = (sClause).gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sQryClauseParams, sParams));

            // With subgroups selected, the group's tree value is looked up and every group whose
            // tree starts with it is matched by LIKE prefix; an empty tree falls back to the exact
            // group.
            string sGrp = XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup", "");
            if (sGrp.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("c.RepresentativeGroup=" + sGrp.gs2Sql());
                else
                {
                    string groupTree = DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroupTree", "tdRepresentativeGroups", "RepresentativeGroupName=" + sGrp.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (groupTree.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("c.RepresentativeGroup IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups WHERE RepresentativeGroupTree LIKE " + (groupTree + "%").gs2Sql() + ")");
                    else
                        sClause = sClause.gsClauseAnd("c.RepresentativeGroup=" + sGrp.gs2Sql());
                }
            }

            // The non-short-circuit & still only gives true when both flags are set.
            if (bComparePeriods & bBody)
            {
                sQryClauseParams = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
                sSingleParams = XmlFunctions.gsBuildClauseFromXML(sQryClauseParams, sParams);
                // The range goes in only if a bound was given, and IS NULL keeps outer-join rows
                // that have only a comparison side, which would otherwise be dropped.
                sClause = sClause.gsClauseAnd(("((" + sSingleParams + ") OR s.SalesPeriod IS NULL)"), sSingleParams.bIsNotNullOrEmpty());
                sQryClauseParams = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
                sSingleParams = XmlFunctions.gsBuildClauseFromXML(sQryClauseParams, sParams);
                sClause = sClause.gsClauseAnd(("((" + sSingleParams + ") OR b.SalesPeriod IS NULL)"), sSingleParams.bIsNotNullOrEmpty());
                // Unless all divisions are checked, both sides are limited to the client's
                // division, again allowing NULL for the missing side.
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                {
                    sClause = sClause.gsClauseAnd("(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR s.DivisionNr IS NULL)");
                    sClause = sClause.gsClauseAnd("(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR b.DivisionNr IS NULL)");
                }
            }
            else
            {
                // These conditions are the join for the comma-separated table lists in the plain
                // and footer queries.
                sClause = sClause.gsClauseAnd("(s.RepresentativeID=c.RepresentativeID AND c.AddressID=a.AddressID)");
                if (bComparePeriods)
                    sQryClauseParams = "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1";
                else
                    sQryClauseParams = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
                sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sQryClauseParams, sParams));
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            }
            // Limits rows to the representatives the user may see, with the table prefix rewritten
            // to alias c.
            sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", "");
            if (sEntityClause.bIsNotNullOrEmpty())
            {
                sEntityClause = StringFunctions.Replace(sEntityClause, "tdRepresentatives.", "c.", false);
                sClause = sClause.gsClauseAnd(sEntityClause);
            }
            // Handlers of ReportClause may replace the clause, and the text read back is returned,
            // so every query built from this method uses it.
            DynamicObject oEventParams = new DynamicObject();
            oEventParams.set_Prop("Params", sParams);
            oEventParams.set_Prop("Clause", sClause);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oEventParams);
            sClause = oEventParams.get_sProp("Clause");
            return sClause;
        }

        /// <summary>
        /// Returns an empty string when the chosen currency is the internal one for the client's
        /// current period, so sums stay unscaled; otherwise it returns " * " and the conversion
        /// factor as text for the SQL.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency, sIntCurrency;
            int lPeriod;

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sIntCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrency == sIntCurrency)
                return "";
            else
                return " * " + Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sIntCurrency, 0, sCurrency, 0));
        }

        /// <summary>
        /// Footer counterpart of the SQL percent columns, e.g. 150 against 120 gives 125 in mode
        /// "1" and 25 in mode "2".
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            const string lIntern = "1";
            const string lBudget = "2";

            // Dividing a decimal by zero throws DivideByZeroException, and the empty catch turns
            // that into 0 where the body shows NULL.
            try
            {
                switch (sCompareMode)
                {
                    case lIntern:
                        return (cData) * 100 / (cDataComp);
                    case lBudget:
                        return ((cData) - (cDataComp)) * 100 / (cDataComp);
                }
            }
            catch
            {
            }
            return 0;
        }

        /// <summary>
        /// A nonzero SingleQuantities property means quantities are shown, and the footer adds
        /// quantity cells.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            return DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
        }

        /// <summary>
        /// Same property as mbQuantity read the other way: zero gives strikeout for the header's
        /// quantity columns and otherwise no extra style.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
                return (int)wfIRptInterface.PublicEnums.wfEnumFormatStyle.wsStrikeout;
            else
                return 0;
        }
    }
}
