/*
 * Builds the online-shop order report over sales orders that have a shopping-cart row. It shows
 * one row per order, or, when chkWithProducts is set, one row per order position with per-order
 * sums of turnover and revenue. glGetRptPageCount chooses the join and sets mbWithProducts. The
 * header, body, group footer and clause builder all read that state, so the page count must run
 * first on the same instance. msGetClause turns the XML parameters into one WHERE clause that the
 * count, the body and the group footer share, so all three cover the same rows.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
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
using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.BusinessTasks.Reporting.WebPortal
{
    public class WPOnlineShopOrders : IRptInterface
    {
        /// <summary>
        /// FROM expression chosen in glGetRptPageCount; it stays empty until that call, so the body
        /// and group-footer queries depend on that call having run.
        /// </summary>
        private string msTables = "";
        /// <summary>
        /// True when position rows are reported; the header, body and msGetClause read it to switch
        /// columns and to add product filters.
        /// </summary>
        private bool mbWithProducts;
        /// <summary>
        /// Picks the join from chkWithProducts, counts the rows matching msGetClause and returns
        /// the page count by ceiling division; zero rows give zero pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            //Tabellen bestimmen
            if (gsGetXMLText(sParams, "chkWithProducts", "").bIsNullOrEmpty())
            {
                mbWithProducts = false;
                // The inner join keeps only orders with a shopping-cart row, and the left join
                // keeps orders that have no representative.
                msTables = " tdSalesOrders "
                    + " inner join tdWPShoppingCarts sc on tdSalesOrders.OrderID=sc.OrderID "
                    + " INNER JOIN tdSalesOrderTypes sot ON tdSalesOrders.OrderType=sot.OrderType"
                    + " LEFT JOIN tdRepresentatives ON tdSalesOrders.RepresentativeID=tdRepresentatives.RepresentativeID";
            }
            else
            {
                mbWithProducts = true;
                // Adds the positions so each row is one order position; msGetClause's
                // product-number and product-group conditions need tdSalesOrderPos in the FROM.
                msTables = " tdSalesOrders "
                    + " INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderId=tdSalesOrders.OrderId "
                    + " inner join tdWPShoppingCarts sc on tdSalesOrders.OrderID=sc.OrderID"
                    + " INNER JOIN tdSalesOrderTypes sot ON tdSalesOrders.OrderType=sot.OrderType"
                    + " LEFT JOIN tdRepresentatives ON tdSalesOrders.RepresentativeID=tdRepresentatives.RepresentativeID";
            }
            // Counts with the same tables and clause as the body, so the page count matches what
            // grsGetRptBody pages through.
            long lCount = glGetDBCount(oClientInfo, msTables, msGetClause(oClientInfo, sParams), "*", nDataSource: wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
            {
                long lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division, e.g. 101 rows with page size 50 gives (101 - 1) / 50 + 1 = 3
                // pages, and 100 rows give 2.
                return Convert.ToInt32((lCount - 1) / lPageSize + 1);
            }
            else
                return 0;
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // This report has no overall footer.
            return null;
        }
        /// <summary>
        /// Sums InternalTurnover and InternalRevenue of tdSalesOrderPos for one order. It relies on
        /// product mode, where msTables joins the positions, and applies the report filters so the
        /// sums cover only the rows shown.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            clsRptFooter oGroupFooter = new clsRptFooter();
            // The group value is converted with glCInt, so it enters the SQL as an integer.
            string sClause = "tdSalesOrders.OrderID = " + glCInt(vntGroupValue).ToString();

            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, msGetClause(oClientInfo, sParams));
            Recordset rs=grsGetDBRecordset(oClientInfo, "SUM(tdSalesOrderPos.InternalTurnover) AS Turnover, SUM(tdSalesOrderPos.InternalRevenue) AS Revenue", msTables, sClause, nDataSource: wfEnumDataSources.wfDataSourceData);
            // With no result row the group gets no footer.
            if (rs.EOF)
                return null;

            // Six empty cells fill Posnr. through ME, the first six product-mode header columns,
            // so the two sums land under Umsatz and Roherlös.
            oGroupFooter.gAddItem("", wfEnumAligns.Right);
            oGroupFooter.gAddItem("", wfEnumAligns.Right);
            oGroupFooter.gAddItem("", wfEnumAligns.Right);
            oGroupFooter.gAddItem("", wfEnumAligns.Right);
            oGroupFooter.gAddItem("", wfEnumAligns.Right);
            oGroupFooter.gAddItem("", wfEnumAligns.Right);
            // Formatted with group separators and two decimals in the current culture, e.g. 1234.5
            // becomes 1,234.50.
            oGroupFooter.gAddItem(rs["Turnover"].cValue.ToString("#,##0.00"), wfEnumAligns.Right);
            oGroupFooter.gAddItem(rs["Revenue"].cValue.ToString("#,##0.00"), wfEnumAligns.Right);
            return oGroupFooter;
        }
        /// <summary>
        /// The column set follows mbWithProducts, so the header matches the body only after
        /// glGetRptPageCount has set the mode.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oReportHeader = new clsRptHeader();
            if (mbWithProducts)
            {
                oReportHeader.gAddItem("40", "Posnr.", wfEnumAligns.Right, "");
                oReportHeader.gAddItem("80", "Artikelnr.");
                oReportHeader.gAddItem("*", "Artikelbezeichnung");
                oReportHeader.gAddItem("60", "Vertreternr.", wfEnumAligns.Right, "", 512);
                oReportHeader.gAddItem("60", "Menge", wfEnumAligns.Right, "");
                oReportHeader.gAddItem("40", "ME");
                oReportHeader.gAddItem("80", "Umsatz", wfEnumAligns.Right, "");
                oReportHeader.gAddItem("80", "Roherlös", wfEnumAligns.Right, "");
            }
            else
            {
                oReportHeader.gAddItem("80", "Datum");
                oReportHeader.gAddItem("100", "Belegnummer");
                oReportHeader.gAddItem("100", "Belegart");
                oReportHeader.gAddItem("80", "Kundennummer");
                oReportHeader.gAddItem("*", "Kundenbezeichnung");
                oReportHeader.gAddItem("60", "Vertreternr.", wfEnumAligns.Right, "", 512);
                oReportHeader.gAddItem("80", "Netto", wfEnumAligns.Right, "");
                oReportHeader.gAddItem("80", "Steuer", wfEnumAligns.Right, "");
                oReportHeader.gAddItem("80", "Brutto", wfEnumAligns.Right, "");
                oReportHeader.gAddItem("40", "Wkz");
                oReportHeader.gAddItem("150", "Memotext", wfEnumAligns.Left, "", 512);
            }
            return oReportHeader;
        }

        /// <summary>
        /// Returns one page of rows. The fields follow the mode, and the sort comes from cboOrder
        /// plus fixed tie-breakers.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            int lPageSize;
            string sFields;
            lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            string sClause = msGetClause(oClientInfo, sParams);

            string sOrderby = gsGetXMLText(sParams, "cboOrder", "");
            // cboOrder is kept only if it consists of word characters, dots, whitespace, commas
            // and brackets; otherwise it is cleared before being appended to ORDER BY.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderby ?? "", @"^[\w\.\s,\[\]]*$")) sOrderby = "";
            // OrderID is always the final sort key, so rows of one order stay together, e.g.
            // "BookingDate" becomes "BookingDate, tdSalesOrders.OrderID" and an empty value
            // becomes just "tdSalesOrders.OrderID".
            sOrderby += (sOrderby.Trim() == "" ? "" : ", ") + "tdSalesOrders.OrderID";
            if (mbWithProducts)
            {
                // OrderID is aliased as RptGroupOrderID and ProductID as EntityProducts. The two
                // sums the group footer adds up are the last two fields here.
                sFields = "tdSalesOrderPos.OrderID AS RptGroupOrderID,tdSalesOrderPos.PosNumber,tdSalesOrderPos.ProductID AS EntityProducts,tdSalesOrderPos.ProductNumber,tdSalesOrderPos.Name1,tdRepresentatives.RepresentativeNumber,"
                    + "tdSalesOrderPos.Quantity,tdSalesOrderPos.Unit,tdSalesOrderPos.InternalTurnover,tdSalesOrderPos.InternalRevenue";
                // sOrderby is never empty after the line above, so in product mode PosIndex is
                // always appended and positions sort within their order.
                if (sOrderby.bIsNotNullOrEmpty())
                    sOrderby += ", PosIndex";
            }
            else
                sFields = "tdSalesOrders.BookingDate,tdSalesOrders.OrderID AS EntitySalesOrders,tdSalesOrders.OrderNumber, sot.TypeDesc, tdSalesOrders.CustomerID AS EntityCustomers,tdSalesOrders.CustomerNumber,tdSalesOrders.Matchcode,tdRepresentatives.RepresentativeNumber,"
                    + "(tdSalesOrders.OrderSumGross - tdSalesOrders.TaxSum) AS Netto,tdSalesOrders.TaxSum,tdSalesOrders.OrderSumGross,tdSalesOrders.CurrUnit, tdSalesOrders.MemoText";

            // Fetches page lPage of lPageSize rows with no grouping, since the empty argument sits
            // before the sort order.
            rs = grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, msTables, sClause, "", sOrderby, nDataSource: wfEnumDataSources.wfDataSourceData);
            return rs;
        }

        /// <summary>
        /// The caption follows the Report parameter; an unknown or missing value yields an empty
        /// caption.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sReturn = "";
            string sReport = gsGetXMLText(sParams, "Report", "");
            switch (sReport)
            {
                case "OnlineShopOpenOrders":
                    sReturn = gsTranslate(oClientInfo, "Offene Onlineshopbelege");
                    break;
                case "OnlineShopOrders":
                    sReturn = gsTranslate(oClientInfo, "Onlineshopbelege");
                    break;
                default:
                    break;
            }
            return sReturn;
        }

        /// <summary>
        /// Handles only the group title: it looks up the order whose ID is RptGroupValue and lists
        /// its booking date, number, customer number and matchcode. Every other info string yields
        /// an empty string, and an unknown order yields null.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            string sOutValue;
            Recordset rs;
            string sClause = "";

            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                sOutValue = gsGetXMLText(sParams, "RptGroupValue", "");
                rs = grsGetDBRecordset(oClientInfo, "BookingDate,OrderNumber,CustomerNumber,Matchcode", "tdSalesOrders", "tdSalesOrders.OrderID = " + glCInt(sOutValue).ToString(), "", "", nDataSource: wfEnumDataSources.wfDataSourceData);
                if (rs.EOF)
                    return null;
                //' alle DB-Felder
                int i;
                // Each field value is followed by ", ", so the list always ends with a trailing
                // separator.
                for (i = 0; i <= rs.Fields.Count() - 1; i++)
                    sClause = sClause + rs[i].ToString() + ", ";
                // The marker is prefixed after the loop, so it comes before all field values.
                sClause = "$EntitySalesOrders$" + sClause;
            }
            return sClause;
        }

        /// <summary>
        /// Collects conditions joined with gsClauseAnd: customer group, product filters in product
        /// mode, customer, product and representative ranges, division, order type, order-date
        /// range and, for the open-orders report, the open conditions. It reads mbWithProducts, so
        /// it must run after glGetRptPageCount.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            var sClause = "";
            string sCustomerFromTo;
            string sCustomerGroup;
            string sCustomerGroupClause;
            string sCustomerGroupTree;
            string sProductGroup;
            string sProductGroupTree;
            string sProductGroupClause;
            string sOrderType;
            string sReport;
            System.DateTime dtFrom;
            System.DateTime dtTo;
            // Kunde von - bis
            sCustomerFromTo = "txtCustomerFromExt: tdSalesOrders.CustomerNumber >='$1';txtCustomerToExt: tdSalesOrders.CustomerNumber <='$1';";
            // Kundengruppe
            sCustomerGroup = gsGetXMLText(sParams, "cboCustomerGroup", "");
            if (sCustomerGroup.bIsNotNullOrEmpty())
            {
                // Without chkCustomerSubGroup only the exact group matches.
                if (gsGetXMLText(sParams, "chkCustomerSubGroup", "").bIsNullOrEmpty())
                    sCustomerGroupClause = "CustomerGroup=" + gsStr2Sql(sCustomerGroup);
                else
                {
                    // With subgroups, the group's tree value T is looked up and every group whose
                    // tree starts with T matches. If no tree value is found, it falls back to the
                    // exact group.
                    sCustomerGroupTree = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + gsStr2Sql(sCustomerGroup), "", wfEnumDataSources.wfDataSourceData);
                    if (sCustomerGroupTree.bIsNotNullOrEmpty())
                        sCustomerGroupClause = "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + gsStr2Sql(sCustomerGroupTree + "%") + ")";
                    else
                        sCustomerGroupClause = "CustomerGroup=" + gsStr2Sql(sCustomerGroup);
                }
                if (sCustomerGroupClause.bIsNotNullOrEmpty())
                    sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sCustomerGroupClause);
            }

            // Product filters are added only when positions are joined, since they reference
            // tdSalesOrderPos.
            if (mbWithProducts)
            {
                // Artikel von - bis
                sCustomerFromTo += "txtProductFromExt: tdSalesOrderPos.ProductNumber >='$1';txtProductToExt: tdSalesOrderPos.ProductNumber <='$1';";
                sProductGroup = gsGetXMLText(sParams, "cboProductGroup", "");
                if (sProductGroup.bIsNotNullOrEmpty())
                {
                    if (gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
                        sProductGroupClause = "tdSalesOrderPos.ProductGroup=" + gsStr2Sql(sProductGroup);
                    else
                    {
                        sProductGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + gsStr2Sql(sProductGroup), "", wfEnumDataSources.wfDataSourceData);
                        if (sProductGroupTree.bIsNotNullOrEmpty())
                            sProductGroupClause = "tdSalesOrderPos.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")";
                        else
                            sProductGroupClause = "tdSalesOrderPos.ProductGroup=" + gsStr2Sql(sProductGroup);
                    }
                    if (sProductGroupClause.bIsNotNullOrEmpty())
                        sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sProductGroupClause);
                }
            }

            // Vertreter von - bis
            sCustomerFromTo += "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber >= '$1';txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber <= '$1';";

            // The accumulated spec pairs each parameter name with a condition holding $1, and it
            // is passed whole to gsBuildClauseFromXML together with sParams.
            sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, gsBuildClauseFromXML(sCustomerFromTo, sParams));

            // alle Mandanten (Toggle)
            if (gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "tdSalesOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            sOrderType = gsGetXMLText(sParams, "cboOrderType", "");
            if (sOrderType.bIsNotNullOrEmpty())
            {
                // The order type goes in as an integer via glCInt.
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "tdSalesOrders.OrderType =" + glCInt(sOrderType).ToString());
            }

            string sFromDate = gsGetXMLText(sParams, "txtFromDate", "");
            string sToDate = gsGetXMLText(sParams, "txtToDate", "");
            // Each date bound applies only when gbDate accepts the text, so an empty or invalid
            // date adds no condition.
            if (gbDate(sFromDate))
            {
                dtFrom = gdtCDate(sFromDate);
                sClause = sClause.gsClauseAnd(" tdSalesOrders.OrderDate >= " + dtFrom.gs2Sql());
            }
            if (gbDate(sToDate))
            {
                dtTo = gdtCDate(sToDate);
                // The upper bound is exclusive at the next day, so every order timestamped during
                // the to-date itself is included.
                sClause = sClause.gsClauseAnd(" tdSalesOrders.OrderDate < " + dtTo.AddDays(1).gs2Sql());
            }

            sReport = gsGetXMLText(sParams, "Report", "");
            if (sReport.Equals("OnlineShopOpenOrders"))
            {
                // Excludes orders where any position is referenced by another position's
                // ReferencePosID, and requires both completion flags to be 0.
                sClause = sClause.gsClauseAnd("NOT EXISTS (SELECT sop2.OrderPosID FROM tdSalesOrderPos sop2 INNER JOIN tdSalesOrderPos sop ON sop.OrderPosID=sop2.ReferencePosID WHERE sop.OrderID=tdSalesOrders.OrderID)");
                sClause = sClause.gsClauseAnd(" tdSalesOrders.Completed=0 AND tdSalesOrders.OrderCompleted=0 ");
            }
            return sClause;
        }

    }
}
