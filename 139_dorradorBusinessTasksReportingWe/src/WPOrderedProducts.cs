/*
 * Lists ordered products by aggregating order positions of OrderType 7 per product, with summed
 * quantity, turnover and revenue, and adds a grand-total footer. msGetClause builds the single
 * WHERE clause from product group, booking-date range and division, and the page count, body and
 * footer all use it. The fixed join in msFrom makes each source row one order position.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using System;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Xml.XmlFunctions;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Data.DataTools;

namespace dorrador.BusinessTasks.Reporting.WebPortal
{
    public class WPOrderedProducts : IRptInterface
    {
        /// <summary>
        /// Joins each position to its order, so order-level filters such as type, date and division
        /// can apply to positions.
        /// </summary>
        private string msFrom = " tdSalesOrders"
                    + " INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderId=tdSalesOrders.OrderId ";

        /// <summary>
        /// Counts joined position rows matching msGetClause and converts them to pages by ceiling
        /// division, e.g. 51 rows with page size 25 give 3; zero rows give zero.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            long lCount = glGetDBCount(oClientInfo, msFrom, msGetClause(oClientInfo, sParams), "*", nDataSource: wfEnumDataSources.wfDataSourceData);

            if (lCount > 0)
            {
                long lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                return Convert.ToInt32((lCount - 1) / lPageSize + 1);
            }
            else
                return 0;
        }
        /// <summary>
        /// Sums turnover and revenue over all filtered positions, and returns null when the query
        /// yields no row.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oReportFooter = new clsRptFooter();
            decimal nRevenue;
            decimal nTurnover;

            Recordset rs = grsGetDBRecordset(oClientInfo, "SUM(tdSalesOrderPos.InternalTurnover) AS SumTurnover, SUM(tdSalesOrderPos.InternalRevenue) AS SumRevenue ", msFrom, msGetClause(oClientInfo, sParams), "", "", nDataSource: wfEnumDataSources.wfDataSourceData);
            if (rs.EOF)
                return null;

            nRevenue = rs["SumRevenue"].cValue;
            nTurnover = rs["SumTurnover"].cValue;

            // Four empty cells fill Artikelnummer, Kurzbezeichnung, Menge and BME, so the totals
            // sit under Umsatz and Roherlös.
            oReportFooter.gAddItem("", wfEnumAligns.Right);
            oReportFooter.gAddItem("", wfEnumAligns.Right);
            oReportFooter.gAddItem("", wfEnumAligns.Right);
            oReportFooter.gAddItem("", wfEnumAligns.Right);
            oReportFooter.gAddItem(nTurnover.ToString("#,##0.00"), wfEnumAligns.Right);
            oReportFooter.gAddItem(nRevenue.ToString("#,##0.00"), wfEnumAligns.Right);
            return oReportFooter;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oReportHeader = new clsRptHeader();
            oReportHeader.gAddItem("80", "Artikelnummer", wfEnumAligns.Left, "");
            oReportHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.Left, "");
            oReportHeader.gAddItem("80", "Menge", wfEnumAligns.Right, "");
            oReportHeader.gAddItem("40", "BME", wfEnumAligns.Left, "");
            oReportHeader.gAddItem("80", "Umsatz", wfEnumAligns.Right, "");
            oReportHeader.gAddItem("80", "Roherlös", wfEnumAligns.Right, "");
            oReportHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oReportHeader;
        }

        /// <summary>
        /// Returns one page of product rows with summed quantity, turnover and revenue. The body's
        /// columns follow the header's order.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            int lPageSize;
            string sClause;
            string sOrderBy;
            string sFields;

            lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            sClause = msGetClause(oClientInfo, sParams);
            sOrderBy = gsGetXMLText(sParams, "cboOrder", "");
            // These four columns serve both as the grouping list and as the only sort values
            // allowed.
            sFields = "tdSalesOrderPos.ProductID, tdSalesOrderPos.ProductNumber, tdSalesOrderPos.Name1, tdSalesOrderPos.BaseUnit";
            // only a column of the report's grouping sorts it
            if (!Array.Exists(sFields.Split(','), sField => sField.Trim().Equals(sOrderBy, StringComparison.OrdinalIgnoreCase))) sOrderBy = "";
            // sFields is passed before the sort order, so the summed columns are aggregated per
            // distinct combination of product ID, number, name and base unit.
            rs = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "tdSalesOrderPos.ProductID AS EntityProducts, tdSalesOrderPos.ProductNumber, tdSalesOrderPos.Name1, SUM(tdSalesOrderPos.Quantity), tdSalesOrderPos.BaseUnit, SUM(tdSalesOrderPos.InternalTurnover), SUM(tdSalesOrderPos.InternalRevenue)", msFrom, sClause, sFields, sOrderBy, nDataSource: wfEnumDataSources.wfDataSourceData);
            return rs;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return gsTranslate(oClientInfo, "Bestellte Artikel");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Builds the clause from an optional product group with optional subgroups, the
        /// booking-date range, the fixed order type and, unless chkAllDivisions is set, the
        /// client's division.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sDate;
            string sProductGroup;
            string sProductGroupClause;
            string sProductGroupTree;

            // The spec pairs the parameters txtDateFrom and txtDateTo with BookingDate conditions
            // using the $Date$ placeholder, and is handed to gsBuildClauseFromXML below.
            sDate = "txtDateFrom: tdSalesOrders.BookingDate >=$Date$;txtDateTo: tdSalesOrders.BookingDate <=$Date$;";
            sProductGroup = gsGetXMLText(sParams, "cboProductGroup", "");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                if (gsGetXMLText(sParams, "chkProductSubGroup", "").bIsNullOrEmpty())
                    sProductGroupClause = "tdSalesOrderPos.ProductGroup=" + gsStr2Sql(sProductGroup);
                else
                {
                    // With subgroups, every group whose tree starts with the selected group's tree
                    // value matches; if no tree value is found, only the exact group matches.
                    sProductGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + gsStr2Sql(sProductGroup), "", wfEnumDataSources.wfDataSourceData);
                    if (sProductGroupTree.bIsNotNullOrEmpty())
                        sProductGroupClause = "tdSalesOrderPos.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")";
                    else
                        sProductGroupClause = "tdSalesOrderPos.ProductGroup=" + gsStr2Sql(sProductGroup);
                }
                // sClause is still empty here, so plain assignment is enough.
                sClause = sProductGroupClause;
            }

            sClause = sClause.gsClauseAnd(gsBuildClauseFromXML(sDate, sParams));
            // Every count, row and total is limited to OrderType 7.
            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "tdSalesOrders.OrderType = 7");
            // alle Mandanten (Toggle)
            if (gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            return sClause;
        }

    }
}
