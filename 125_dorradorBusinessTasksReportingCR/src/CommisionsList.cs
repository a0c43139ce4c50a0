/*
 * Builds a paged commission report for sales representatives, either one row per representative
 * or, when chkShowOrders has any value, one row per sales order grouped under its representative.
 * The report host passes its settings as the XML string sParams. The caption, header, page count
 * and body each branch on chkShowOrders. All queries share the WHERE text from msGetClause, and
 * the amount sums are scaled inside SQL by the fragment from msGetCurrencyMultiplier. Body rows
 * and group footers choose turnover or revenue as the commission base from CommissionBase, then
 * apply CommissionRate as a percentage.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Collections.Generic;
using System.Linq;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// Keeps no fields, so each interface call works only from its oClientInfo and sParams
    /// arguments and can be called in any order.
    /// </summary>
    public class CommisionsList : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sText;
            // An empty or missing chkShowOrders selects the per-representative variant, and any
            // other value selects the per-order variant; every method here uses this same test.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNullOrEmpty() == true)
            {
                sText = Dictionary.gsTranslate(oClientInfo, "Vertreterprovisionsliste");
            }
            else
            {
                sText = Dictionary.gsTranslate(oClientInfo, "Vertreterprovisionsliste mit Belegen");
            }
            var sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            var sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            // The period range comes from cboPeriodFrom and cboPeriodTo, converted with glCInt,
            // and is appended directly after the translated title.
            sText += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
            var sCurCode = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate info is looked up for the client's current period, not for the selected
            // period range, and is shown only when it is non-empty.
            var sRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurCode, 0);
            // With currency code USD and a rate text r, the suffix becomes " (in USD - Kurs: r )",
            // with both labels translated; without rate info it is " (in USD )".
            sText += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurCode;
            if (sRateInfo.bIsNotNullOrEmpty() == true)
            {
                sText += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;
            }
            sText += " )";
            return sText;
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // $PageBreak$ as return string will cause a PageBreak before the info string will be printed.
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue carries the representative ID of the group being printed; glCInt
                // turns it into an integer before it is placed in the SQL text.
                var rsTmp = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo,
                    "SELECT tdRepresentatives.RepresentativeNumber, tdRepresentatives.MatchcodeAdd, tdCommissionGroups.CommissionGroupDesc, tdCommissionGroups.CommissionBase " +
                    "FROM tdRepresentatives INNER JOIN tdCommissionGroups ON tdRepresentatives.CommissionGroup = tdCommissionGroups.CommissionGroupName " +
                    "WHERE tdRepresentatives.RepresentativeID=" + DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""))
                    );
                string sBaseDesc;
                // A CommissionBase of zero means the base is turnover ("Umsatz"), and any other
                // value means revenue ("Roherlös"); grsGetRptBody and goGetRptGroupFooter apply
                // the same rule.
                if (rsTmp.get_Fields("CommissionBase").cValue == default(decimal))
                {
                    sBaseDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsatz");
                }
                else
                {
                    sBaseDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Roherlös");
                }
                // Produces a title such as "Vertreter: 1001; Smith; mit Provisionsgruppe:
                // Standard; und Prov.Basis: Umsatz", with each label translated.
                string sRetVal = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Vertreter") + ": " + rsTmp.get_Fields("RepresentativeNumber").sValue + "; " +
                rsTmp.get_Fields("MatchcodeAdd").sValue + "; " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "mit Provisionsgruppe") + ": " + rsTmp.get_Fields("CommissionGroupDesc").sValue +
                "; " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "und Prov.Basis") + ": " + sBaseDesc;
                // The checkbox value "-1" means checked; the default "0" leaves out the page-break
                // marker, so groups then follow each other on the same page.
                if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkOnePage", "0") == "-1")
                {
                    sRetVal = "$PageBreak$" + sRetVal;
                }
                return sRetVal;
            }
            else
            {
                // Only group titles get text; every other info string kind yields an empty string.
                return "";
            }
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // Neue Liste erstellen, in diese die Infos eintragen, die im Header stehen sollen
            clsRptHeader oReport = new clsRptHeader();
            // Spalten des Berichts in den Header schreiben, SQL Name immer in ""
            // Der Header z.B. "Best-Nr." und das Feld aus der Datenbank "OrderNumber"
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNullOrEmpty() == true)
            {
                // These seven items match, in order, the seven body columns whose names do not
                // start with "hidden": RepresentativeNumber, MatchcodeAdd, CommissionGroupDesc,
                // CommissionBaseDesc, BaseValue, CommissionRate and CommissionValue. Adding or
                // reordering a SELECT column needs a matching change here.
                oReport.gAddItem("100", "Vertreternummer", PublicEnums.wfEnumAligns.Left);
                oReport.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.Left);
                oReport.gAddItem("150", "Provisionsgruppe", PublicEnums.wfEnumAligns.Left);
                oReport.gAddItem("100", "Prov.Basis", PublicEnums.wfEnumAligns.Right);
                oReport.gAddItem("100", "Basiswert", PublicEnums.wfEnumAligns.Right);
                oReport.gAddItem("60", "Prov.Satz", PublicEnums.wfEnumAligns.Right);
                oReport.gAddItem("100", "Provision", PublicEnums.wfEnumAligns.Right);
            }
            else
            {
                // The per-order layout has five items for OrderNumber, Matchcode, BaseValue,
                // CommissionRate and CommissionValue. No item is added for
                // rptGroupRepresentativeID or the hidden columns. The group footer also fills
                // exactly five cells in this order.
                oReport.gAddItem("100", "BelegNr", PublicEnums.wfEnumAligns.Left);
                oReport.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.Left);
                oReport.gAddItem("100", "Basiswert", PublicEnums.wfEnumAligns.Right);
                oReport.gAddItem("60", "Prov.Satz", PublicEnums.wfEnumAligns.Right); 
                oReport.gAddItem("100", "Provision", PublicEnums.wfEnumAligns.Right);
            }
            oReport.gbTranslateDescriptions(oClientInfo, "", "*");
            return oReport;
        }

        dorrador.Sys.Data.Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            dorrador.Sys.Data.Recordset rsPage;
            // The body and glGetRptPageCount both read the reporting page size, so the page
            // numbers the host asks for fit the count it was given.
            var lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(
                oClientInfo,
                dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting
                );
            string sSQL;
            // Computed once and inserted after both Sum expressions, so turnover and revenue are
            // converted by the same factor.
            var sMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNullOrEmpty() == true)
            {
                // BaseValue and CommissionValue are selected as copies of CommissionRate, and
                // CommissionBaseDesc as a copy of CommissionGroupDesc. These copies only create
                // the columns; the loop below overwrites them. Grouping by RepresentativeID gives
                // one row per representative and commission group, sorted by representative
                // number.
                sSQL = 
                    "SELECT tdRepresentatives.RepresentativeNumber, tdRepresentatives.MatchcodeAdd, tdCommissionGroups.CommissionGroupDesc, tdCommissionGroups.CommissionBase AS hiddenBase, " +
                    "tdCommissionGroups.CommissionGroupDesc AS CommissionBaseDesc, CONVERT(Money,Sum(tdStatSalesRepresentatives.Turnover) " + sMult + ") AS hiddenSumTurnover, " +
                    "CONVERT(Money,Sum(tdStatSalesRepresentatives.Revenue) " + sMult + ") AS hiddenSumRevenue, tdCommissionGroups.CommissionRate AS BaseValue, " +
                    "tdCommissionGroups.CommissionRate, tdCommissionGroups.CommissionRate AS CommissionValue FROM tdStatSalesRepresentatives INNER JOIN (tdRepresentatives INNER JOIN " +
                    "tdCommissionGroups ON tdRepresentatives.CommissionGroup = tdCommissionGroups.CommissionGroupName) ON " +
                    "tdStatSalesRepresentatives.RepresentativeID = tdRepresentatives.RepresentativeID  WHERE " + msGetClause(oClientInfo, sParams) +
                    " GROUP BY tdRepresentatives.RepresentativeNumber,  tdRepresentatives.MatchcodeAdd,  tdCommissionGroups.CommissionGroupDesc,  tdCommissionGroups.CommissionBase,  " +
                    "tdCommissionGroups.CommissionRate,  tdRepresentatives.RepresentativeID  ORDER BY tdRepresentatives.RepresentativeNumber ";
                // das Recordset, wo die Ausgabe besteht
                var rsTmp =
                    dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
                // das Recordset wo die Felder bearbeitet werden sollen (ReadOnly ist falsch)
                rsPage = dorrador.Sys.Data.DataTools.grsCopyRecordset(rsTmp);
                // Only the writable copy is kept; the loop below changes its fields, not the
                // fetched page.
                rsTmp = null;
                // Walks every row of the page once and replaces the placeholder columns with the
                // real base, description and commission.
                while (!(rsPage.EOF == true))
                {
                    if (rsPage.get_Fields("hiddenBase").cValue == default(decimal))
                    {
                        rsPage.get_Fields("CommissionBaseDesc").Value = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Umsatz");
                        rsPage.get_Fields("BaseValue").Value = rsPage.get_Fields("hiddenSumTurnover").Value;
                    }
                    else
                    {
                        rsPage.get_Fields("CommissionBaseDesc").Value = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Roherlös");
                        rsPage.get_Fields("BaseValue").Value = rsPage.get_Fields("hiddenSumRevenue").Value;
                    }
                    if (rsPage.get_Fields("CommissionRate").cValue > 0)
                    {
                        // For example, a BaseValue of 12,000.00 at a CommissionRate of 2.5 gives
                        // 12,000 × 0.025 = 300.00. A rate of zero or below always yields 0.
                        rsPage.get_Fields("CommissionValue").Value = rsPage.get_Fields("BaseValue").cValue * (rsPage.get_Fields("CommissionRate").cValue / 100);
                    }
                    else
                    {
                        rsPage.get_Fields("CommissionValue").Value = 0;
                    }
                    rsPage.MoveNext();
                }
            }
            else
            {
                // One row per representative and order number, summed over the detail statistics.
                // Sorting by RepresentativeNumber keeps each representative's orders together. The
                // same placeholder columns are selected, but there is no base description column
                // in this variant.
                sSQL =
                    "SELECT tdStatSalesDetail.RepresentativeID AS rptGroupRepresentativeID, tdSalesOrders.OrderNumber, " +
                    "tdSalesOrders.Matchcode, CONVERT(Money,Sum(tdStatSalesDetail.Turnover) " + sMult + ") AS hiddenSumTurnover, CONVERT(Money,Sum(tdStatSalesDetail.Revenue) " + sMult + ") AS hiddenSumRevenue, " +
                    "tdCommissionGroups.CommissionRate AS BaseValue, " +
                    "tdCommissionGroups.CommissionBase AS hiddenBase, tdCommissionGroups.CommissionRate, tdCommissionGroups.CommissionRate AS CommissionValue " +
                    "FROM (tdStatSalesDetail INNER JOIN tdSalesOrders ON tdStatSalesDetail.OrderID = tdSalesOrders.OrderID) INNER JOIN (tdRepresentatives " +
                    "INNER JOIN tdCommissionGroups ON tdRepresentatives.CommissionGroup = tdCommissionGroups.CommissionGroupName)  ON " +
                    "tdStatSalesDetail.RepresentativeID = tdRepresentatives.RepresentativeID  WHERE " + msGetClause(oClientInfo, sParams) +
                    " GROUP BY tdStatSalesDetail.RepresentativeID, tdSalesOrders.OrderNumber, tdSalesOrders.Matchcode, tdCommissionGroups.CommissionBase, tdCommissionGroups.CommissionRate, " +
                    "tdRepresentatives.RepresentativeNumber  ORDER BY tdRepresentatives.RepresentativeNumber ";
                var rsTmp =
                    dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
                // As in the other branch, edits go to a copy of the page and not to the fetched
                // recordset.
                rsPage = dorrador.Sys.Data.DataTools.grsCopyRecordset(rsTmp);
                rsTmp = null;

                while (!(rsPage.EOF == true))
                {
                    if (rsPage.get_Fields("hiddenBase").cValue == default(decimal))
                    {
                        // Same base rule as the per-representative branch, applied per order: zero
                        // CommissionBase takes the turnover sum, any other value takes the revenue
                        // sum.
                        rsPage.get_Fields("BaseValue").Value = rsPage.get_Fields("hiddenSumTurnover").Value;
                    }
                    else
                    {
                        rsPage.get_Fields("BaseValue").Value = rsPage.get_Fields("hiddenSumRevenue").Value;
                    }
                    if (rsPage.get_Fields("CommissionRate").cValue > 0)
                    {
                        // The rate is applied per order row, for example an order base of 500.00
                        // at 4 gives 20.00.
                        rsPage.get_Fields("CommissionValue").Value = rsPage.get_Fields("BaseValue").cValue * (rsPage.get_Fields("CommissionRate").cValue / 100);
                    }
                    else
                    {
                        rsPage.get_Fields("CommissionValue").Value = 0;
                    }
                    rsPage.MoveNext();
                }
            }
            return rsPage;
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // This report has no overall footer, so null is returned for every parameter set.
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            var lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sSQL;
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNullOrEmpty() == true)
            {
                // The per-representative count is a single scalar row, read through field index 0
                // below.
                sSQL = "SELECT COUNT(DISTINCT tdRepresentatives.RepresentativeID) FROM tdStatSalesRepresentatives, tdRepresentatives " +
                    " WHERE " + msGetClause(oClientInfo, sParams);
            }
            else
            {
                // The per-order count query returns one row per distinct order number, and
                // RecordCount below supplies the number of rows.
                sSQL =
                    "SELECT tdSalesOrders.OrderNumber FROM (tdStatSalesDetail INNER JOIN tdSalesOrders ON tdStatSalesDetail.OrderID = tdSalesOrders.OrderID) INNER JOIN " +
                    "(tdRepresentatives INNER JOIN tdCommissionGroups ON tdRepresentatives.CommissionGroup = tdCommissionGroups.CommissionGroupName) ON " +
                    "tdStatSalesDetail.RepresentativeID = tdRepresentatives.RepresentativeID  WHERE " + msGetClause(oClientInfo, sParams) +
                    " GROUP BY tdSalesOrders.OrderNumber ";
            }

            var rsTmp =
                dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(
                    oClientInfo,
                    sSQL
                    );
            int lOrdersCount;
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNullOrEmpty() == true)
            {
                lOrdersCount = System.Convert.ToInt32(rsTmp.get_Fields(0).Value);
            }
            else
            {
                lOrdersCount = rsTmp.RecordCount;
            }
            rsTmp.Close();
            rsTmp = null;

            // wenn es gar nichts gibt, gibt es sowieso keine Seiten
            if (lOrdersCount > 0)
            {
                // Rounds up by integer division. For example, 45 rows with a page size of 20 give
                // (44 / 20) + 1 = 3 pages, and 40 rows give (39 / 20) + 1 = 2 pages.
                return ((lOrdersCount - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
        }

        // Gruppenfußzeile, der Gruppenwert (die Vertreter-ID) ist als Object übergeben.
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            clsRptFooter oGrpFooter;
            dorrador.Sys.Data.Recordset rsGrpFooter;
            string sSQL;
            // The group totals are scaled with the same currency fragment as the body rows, so the
            // footer sums match the selected currency.
            var sMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            // Sums the detail statistics for the filtered data, and the HAVING condition then
            // keeps only the group whose RepresentativeID equals vntGroupValue. The commission is
            // computed once from these totals rather than added up from the body rows.
            sSQL =
                "SELECT tdStatSalesDetail.RepresentativeID, CONVERT(Money,Sum(tdStatSalesDetail.Turnover) " + sMult + ") AS SumTurnover, CONVERT(Money,Sum(tdStatSalesDetail.Revenue) " + sMult + ") AS SumRevenue, tdCommissionGroups.CommissionBase, tdCommissionGroups.CommissionRate " +
                "FROM tdStatSalesDetail INNER JOIN (tdRepresentatives INNER JOIN tdCommissionGroups ON tdRepresentatives.CommissionGroup = tdCommissionGroups.CommissionGroupName) ON tdStatSalesDetail.RepresentativeID = tdRepresentatives.RepresentativeID  WHERE " + msGetClause(oClientInfo, sParams) +
                " GROUP BY tdStatSalesDetail.RepresentativeID, tdCommissionGroups.CommissionBase, tdCommissionGroups.CommissionRate, tdRepresentatives.RepresentativeNumber " +
                " Having (((tdStatSalesDetail.RepresentativeID) = " + DataTypeFunctions.glCInt(vntGroupValue) + "))  ORDER BY tdRepresentatives.RepresentativeNumber ";
            // Only the current row of the result is read below, which holds the totals for this
            // one representative.
            rsGrpFooter =
                dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            decimal decBase;
            // Zero CommissionBase means turnover, as in the body and group title.
            if (rsGrpFooter.get_Fields("CommissionBase").cValue == default(decimal))
            {
                decBase = rsGrpFooter.get_Fields("SumTurnover").cValue;
            }
            else
            {
                decBase = rsGrpFooter.get_Fields("SumRevenue").cValue;
            }

            decimal decProvVal;
            if (rsGrpFooter.get_Fields("CommissionRate").cValue > default(decimal))
            {
                // For example, a revenue total of 8,400.00 at a rate of 3 gives 8,400 × 0.03 =
                // 252.00.
                decProvVal = decBase * (rsGrpFooter.get_Fields("CommissionRate").cValue / 100);
            }
            else
            {
                decProvVal = default(decimal);
            }

            // nun die neue Gruppenfußzeile erzeugen und die Daten eintragen
            oGrpFooter = new clsRptFooter();
            // The five cells line up with the five per-order header columns: blank under BelegNr,
            // the "Summe" label under Kurzbezeichnung, the base total under Basiswert, blank under
            // Prov.Satz and the commission under Provision.
            oGrpFooter.gAddItem(
                "",
                PublicEnums.wfEnumAligns.Right
                );
            oGrpFooter.gAddItem(
                Dictionary.gsTranslate(oClientInfo, "Summe"),
                PublicEnums.wfEnumAligns.Right
                );
            // The format string gives thousands grouping and two decimals, for example 1234.5
            // becomes 1,234.50.
            oGrpFooter.gAddItem(
                StringFunctions.Format(decBase, "#,##0.00"),
                PublicEnums.wfEnumAligns.Right
                );
            oGrpFooter.gAddItem(
                "",
                PublicEnums.wfEnumAligns.Right
                );
            oGrpFooter.gAddItem(
                StringFunctions.Format(decProvVal, "#,##0.00"),
                PublicEnums.wfEnumAligns.Right
                );
            return oGrpFooter;

        }

        // it returns this part of the where clause "Select * from ... Where <this>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Starts from the filter that the host passes in FilterClause; every further condition
            // is joined to it with gsClauseAnd.
            var sFilterClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            string sTxtList;
            // values from the formular
            sTxtList =
                "txtRepresentativeFromExt:RepresentativeNumber>='$1';" +
                "txtRepresentativeToExt:RepresentativeNumber<='$1'";
            sFilterClause =
                DataTools.gsClauseAnd(sFilterClause, XmlFunctions.gsBuildClauseFromXML(sTxtList, sParams));

            // only the any SalesPeriod from/to
            sTxtList =
                "cboPeriodFrom:SalesPeriod>=$1;" +
                "cboPeriodTo:SalesPeriod<=$1";
            // Hänge die Where-Klausel dafür an  
            sFilterClause =
                DataTools.gsClauseAnd(sFilterClause, XmlFunctions.gsBuildClauseFromXML(sTxtList, sParams));
            // An empty chkAllDivisions limits the data to the client's division. The column is
            // qualified with the statistics table that the chosen mode queries:
            // tdStatSalesRepresentatives for the summary and tdStatSalesDetail for orders.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty() == true)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNullOrEmpty() == true)
                {
                    sFilterClause = DataTools.gsClauseAnd(sFilterClause, "tdStatSalesRepresentatives.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
                }
                else
                {
                    sFilterClause = DataTools.gsClauseAnd(sFilterClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
                }
            }
            
            // with orders only combinations marks 0 and 1 are taken
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrders", "").bIsNotNullOrEmpty() == true)
                sFilterClause = sFilterClause.gsClauseAnd("tdStatSalesDetail.CombinationsMark IN (0,1)");

            // Returns only the condition text, without the WHERE keyword, because the callers add
            // that keyword themselves.
            return sFilterClause;
        }

        // it returns currency multiplier for conversion between internal and selected currencies
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            // The selected currency is compared with the internal currency of the client's current
            // period.
            var sCurCode = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurr = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
            if (sCurCode == sCurr)
            {
                // An empty fragment leaves the SQL sums unscaled when the report currency is the
                // internal one.
                return "";
            }
            else
            {
                // Produces a fragment such as " * 1.1", which the callers place inside
                // CONVERT(Money, Sum(...) fragment), so each sum is multiplied by the conversion
                // factor from the internal to the selected currency for the current period.
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurr, 0, sCurCode, 0));
            }
        }
    }
}
