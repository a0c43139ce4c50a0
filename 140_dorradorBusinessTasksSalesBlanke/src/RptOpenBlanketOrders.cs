/*
 * Produces the open blanket orders report: one row per blanket order product that still has
 * unfinished quantity, grouped by blanket order. Each row shows summed state quantities, an open
 * quantity and a prorated remaining value, and footers total that value per blanket order and
 * overall. msGetTables and msGetClause supply the same joins and filter to the body, the footers
 * and the page count, so all of them see the same rows. goGetRptHeader stores attribute column SQL
 * in two instance fields that grsGetRptBody appends. The body therefore gets those columns only if
 * the header was built first on the same instance.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.FrontendApp.AspSalesTools;
using SalesOrderInfo = dorrador.FrontendApp.AspSalesTools.SalesOrderInfo;
using Main = dorrador.Sys.Main;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Sales.BlanketOrders
{
    public class RptOpenBlanketOrders : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Offene Rahmenaufträge");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.ReportInfo)
            {
                return "";
            }
            else if (nInfoString == PublicEnums.wfEnumRptInfoStrings.GroupValueInfo)
            {
                // The group value is the BlanketOrderID selected as rptGroupValue in the body. The
                // line starts with the $EntityBlanketOrders$ marker and the number, then the
                // address matchcode. Each period bound is added only when gbDate accepts it, and a
                // missing blanket order yields "".
                int lGroupValue = sParams.gsGetXMLText("RptGroupValue").glCInt();
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "bo.BlanketOrderNumber,a.Matchcode,bo.OrderDateFrom,bo.OrderDateTo", "tdBlanketOrders bo INNER JOIN tdCustomers c ON bo.CustomerID=c.CustomerID INNER JOIN tdAddresses a ON c.AddressID=a.AddressID", "BlanketOrderID=" + lGroupValue.ToString());
                string sInfo = "";
                if (!rs.EOF)
                {
                    sInfo = "$EntityBlanketOrders$" + rs["BlanketOrderNumber"].sValue + ", " + rs["Matchcode"].sValue + " ";
                    if (DataTypeFunctions.gbDate(rs["OrderDateFrom"].dtValue))
                        sInfo += Dictionary.gsTranslate(oClientInfo, "von") + " " + rs["OrderDateFrom"].dtValue.ToShortDateString() + " ";
                    if (DataTypeFunctions.gbDate(rs["OrderDateTo"].dtValue))
                        sInfo += Dictionary.gsTranslate(oClientInfo, "bis") + " " + rs["OrderDateTo"].dtValue.ToShortDateString() + " ";
                }
                return sInfo;
            }
            return "";
        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            // The ten fixed columns match the ten items that moGetFooter adds, so its last item
            // falls under the "Restwert (gem. Beleg)" column. The variants column is hidden by
            // default.
            oRptHeader.gAddItem("80", "Artikel", PublicEnums.wfEnumAligns.AlignLeft);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.AlignLeft);
            oRptHeader.gAddItem("250", "Varianten", PublicEnums.wfEnumAligns.AlignLeft, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.Hidden);
            oRptHeader.gAddItem("40", "ME", PublicEnums.wfEnumAligns.AlignLeft);
            oRptHeader.gAddItem("80", "Menge", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum);
            oRptHeader.gAddItem("80", "Auftrag", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum);
            oRptHeader.gAddItem("80", "Lieferschein", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum);
            oRptHeader.gAddItem("80", "Rechnung", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum);
            oRptHeader.gAddItem("150", "Offen Auftrag", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum | (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.Hidden);
            oRptHeader.gAddItem("135", "Restwert (gem. Beleg)", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum | (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.Hidden);
            // Besides adding attribute columns for bo.BlanketOrderID to the header, this fills the
            // two instance fields below through ref with the extra field and table SQL.
            ReportingTools.gAddAttributeColumns(oClientInfo, 3230, oRptHeader, true, "bo.BlanketOrderID", ref sAttrFieldsBlanketOrders, ref sAttrTablesBlanketOrders);

            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        /// <summary>
        /// Both stay empty until goGetRptHeader runs, and grsGetRptBody appends them as they are.
        /// </summary>
        private string sAttrFieldsBlanketOrders = "";
        private string sAttrTablesBlanketOrders = "";

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sFields, sTables, sClause, sGroupBy;
            Recordset rs;

            string sReport = sParams.gsGetXMLText("Report");
            // The show-column setting for the variants column, defaulting to true, decides whether
            // the per-row variants lookup below runs at all.
            bool bShowVariants = ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Varianten", true);

            int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.Rpt);

            // Each State sum covers the sales order main positions linked to this blanket order
            // product's positions. OpenState1 and MainVariantsText are placeholders filled in the
            // loop. Price starts as the InternalTurnover of the initial order position.
            sFields = "bo.BlanketOrderID as rptGroupValue " +
                ",bop.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, '' AS MainVariantsText " +
                ",p.BaseUnit, sop.BaseQuantity, so.OrderID AS HiddenOrderID, sop.OrderPosID as HiddenOrderPosID " +
                ",(SELECT SUM(State1) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State1 " +
                ",(SELECT SUM(State2) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State2 " +
                ",(SELECT SUM(State3) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State3 " +
                ", 0.00 AS OpenState1 " +
                ", sop.InternalTurnover AS Price" + sAttrFieldsBlanketOrders;
            sTables = msGetTables(oClientInfo, sParams) + sAttrTablesBlanketOrders;
            sClause = msGetClause(oClientInfo, sParams);
            // Rows are grouped by the group value, which is the BlanketOrderID.
            sGroupBy = " rptGroupValue";

            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sGroupBy);

            while (!rs.EOF)
            {
                // The open quantity is the base quantity minus delivered state 1, never below
                // zero: 100 - 30 = 70, and 100 - 120 becomes 0.
                rs["OpenState1"].Value = rs["BaseQuantity"].cValue - rs["State1"].cValue;
                if (rs["OpenState1"].cValue < 0)
                    rs["OpenState1"].Value = 0;

                // The variants lookup runs once per row, so hiding the column skips it.
                if (bShowVariants)
                {
                    rs["MainVariantsText"].Value = SalesOrderInfo.gsGetMainVariantsText(oClientInfo, rs["HiddenOrderID"].lValue, rs["HiddenOrderPosID"].lValue);

                }

                // The remaining value prorates the turnover by the open share: 500 * 70 / 100 =
                // 350. With a zero base quantity the division is skipped and the value stays
                // turnover times open quantity.
                decimal cPrice = rs["Price"].cValue;
                cPrice *= rs["OpenState1"].cValue;
                if (rs["BaseQuantity"].cValue != 0)
                    cPrice /= rs["BaseQuantity"].cValue;
                rs["Price"].Value = cPrice;
                rs.MoveNext();
            }
            return rs;
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Passing 0 selects the overall footer, with the "Gesamt" label and no blanket order
            // filter.
            return moGetFooter(oClientInfo, sParams, 0);
        }

        /// <summary>
        /// Each group footer covers just the blanket order of its group.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // The group value is the BlanketOrderID selected as rptGroupValue (a string from the
            // print engine), read as a number.
            return moGetFooter(oClientInfo, sParams, DataTypeFunctions.glCInt(vntGroupValue));
        }

        /// <summary>
        /// The body computes the remaining value per row; this method repeats that computation
        /// without paging, over every row that matches the shared clause, and sums it. For an ID
        /// other than 0 it first narrows the rows to that blanket order.
        /// </summary>
        private clsRptFooter moGetFooter(ClientInfo oClientInfo, string sParams, int lBlanketOrderID)
        {
            string sFields, sTables, sClause;
            decimal cSumOpenValue;
            Recordset rs;

            cSumOpenValue = 0;

            sFields = "sop.BaseQuantity " +
                ",(SELECT SUM(State1) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State1 " +
                ", sop.InternalTurnover AS Price";
            sTables = msGetTables(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            if (lBlanketOrderID != 0)
            {
                sClause = sClause.gsClauseAnd("bo.BlanketOrderID=" + lBlanketOrderID.ToString());
            }

            rs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause);

            while (!rs.EOF)
            {
                // The clamp and proration match grsGetRptBody, so the sum equals the total of the
                // body's remaining value column. For example, two rows worth 350 and 120 sum to
                // 470.
                decimal cOpenState1 = rs["BaseQuantity"].cValue - rs["State1"].cValue;
                if (cOpenState1 < 0)
                    cOpenState1 = 0;

                decimal cPrice = rs["Price"].cValue;
                cPrice *= cOpenState1;
                if (rs["BaseQuantity"].cValue != 0)
                    cPrice /= rs["BaseQuantity"].cValue;
                cSumOpenValue += cPrice;

                rs.MoveNext();
            }

            clsRptFooter oRptFooter = new clsRptFooter();
            // The first footer item sits under the product column and the label under the short
            // description, followed by seven blanks, placing the sum under the remaining value
            // column.
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            // The label tells the overall total (0) apart from a per-blanket-order sum.
            if (lBlanketOrderID == 0)
            {
                oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.AlignRight);
            }
            else
            {
                oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), PublicEnums.wfEnumAligns.AlignRight);
            }
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.AlignRight);
            // The open value sum is formatted with two decimals in the tenth footer item.
            oRptFooter.gAddItem(cSumOpenValue.gsFormatNumber(2), PublicEnums.wfEnumAligns.AlignRight);

            return oRptFooter;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // The count uses the same joins and clause as the footer query and is rounded up the
            // same way: 51 rows at a page size of 25 gives 3 pages.
            int lRowCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams));
            if (lRowCount > 0)
            {
                //report pagesize setting
                int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.Rpt);
                return (lRowCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }

        /// <summary>
        /// With inner joins only, a blanket order product appears only when its customer, address,
        /// product, initial sales order position and the blanket order's sales order all exist.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            //tables
            string sTables = "tdBlanketOrders bo " +
                " INNER JOIN tdCustomers c ON bo.CustomerID=c.CustomerID " +
                " INNER JOIN tdAddresses a ON c.AddressID=a.AddressID " +
                " INNER JOIN tdBlanketOrderProducts bop ON bop.BlanketOrderID=bo.BlanketOrderID " +
                " INNER JOIN tdProducts p ON bop.ProductID=p.ProductID " +
                " INNER JOIN tdSalesOrderPos sop ON bop.InitialSalesOrderPosID=sop.OrderPosID " +
                " INNER JOIN tdSalesOrders so ON bo.SalesOrderID=so.OrderID";

            return sTables;
        }
        
        /// <summary>
        /// The shared filter: open products only, an uncompleted sales order, the optional range,
        /// period and group filters, and then the ReportClause event.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            //always filter for open products
            sClause = "(sop.BaseQuantity >" +
                " (SELECT ISNULL(SUM(State1),0) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) " +
                " OR" +
                " (SELECT ISNULL(SUM(State1),0) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID))" +
                " >" +
                " (SELECT ISNULL(SUM(State2),0) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID))" +
                " OR" +
                " (SELECT ISNULL(SUM(State2),0) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID))" +
                " > (SELECT ISNULL(SUM(State3),0) FROM tdSalesOrderMainPos mp " +
                " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID))) ";
            // Only blanket orders whose sales order is not marked completed remain.
            sClause = sClause.gsClauseAnd("so.OrderCompleted=0");

            // From/to ranges on customer number, product number and address matchcode, each tied
            // to its own parameter, are turned into a clause by gsBuildClauseFromXML and ANDed in.
            string sParamsFilter = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1'" +
                ";txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1'" +
                ";txtMatchcodeFrom:a.Matchcode>='$1';txtMatchcodeTo:a.Matchcode<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sParamsFilter, sParams));

            // A null bound counts as open-ended. The order is kept when its validity period
            // overlaps the requested range, so it must not end before txtDateFrom nor start after
            // txtDateTo. Each bound applies only when it parses as a date.
            string sDateFrom = sParams.gsGetXMLText("txtDateFrom");
            string sDateTo = sParams.gsGetXMLText("txtDateTo");
            if (sDateFrom.IsDate())
                sClause = sClause.gsClauseAnd("(bo.OrderDateTo IS NULL OR bo.OrderDateTo>=" + DataTools.gsDate2Sql(sDateFrom) + ")");
            if (sDateTo.IsDate())
                sClause = sClause.gsClauseAnd("(bo.OrderDateFrom IS NULL OR bo.OrderDateFrom<=" + DataTools.gsDate2Sql(sDateTo) + ")");

            string sTree;
            // Without the subgroup checkbox only the exact customer group matches. With it, every
            // group whose tree path starts with the chosen group's path matches, which includes
            // the group itself. An empty path falls back to the exact match.
            string sID = sParams.gsGetXMLText("cboCustomerGroup");
            if (sID.bIsNotNullOrEmpty())
            {
                if (sParams.gsGetXMLText("chkCustomerSubGroups").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("c.CustomerGroup=" + DataTools.gsStr2Sql(sID));
                else
                {
                    sTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sID));
                    if (sTree.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + DataTools.gsStr2Sql(sTree + "%") + ")");
                    else
                        sClause = sClause.gsClauseAnd("c.CustomerGroup=" + DataTools.gsStr2Sql(sID));
                }
            }

            // The blanket order group filter works like the customer group filter, with its own
            // checkbox and tree column.
            sID = sParams.gsGetXMLText("cboBlanketOrderGroup");
            if (sID.bIsNotNullOrEmpty())
            {
                if (sParams.gsGetXMLText("chkOrderSubGroups").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("bo.BlanketOrderGroup=" + DataTools.gsStr2Sql(sID));
                else
                {
                    sTree = DataMethods.gsGetDBValue(oClientInfo, "BlanketOrderGroupTree", "tdBlanketOrderGroups", "BlanketOrderGroupName=" + DataTools.gsStr2Sql(sID));
                    if (sTree.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("bo.BlanketOrderGroup IN (SELECT BlanketOrderGroupName FROM tdBlanketOrderGroups WHERE BlanketOrderGroupTree LIKE " + DataTools.gsStr2Sql(sTree + "%") + ")");
                    else
                        sClause = sClause.gsClauseAnd("bo.BlanketOrderGroup=" + DataTools.gsStr2Sql(sID));
                }
            }

            // Handlers of the ReportClause event receive the params and the built clause and may
            // replace it. The result is read back with "" as the default.
            DynamicObject oClause = new DynamicObject();
            oClause.set_Prop("Params", sParams);
            oClause.set_Prop("Clause", sClause);
            string sReport = sParams.gsGetXMLText("Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oClause);
            sClause = oClause.get_sProp("Clause", "");

            return sClause;
        }
    }
}
