/*
 * Serves the single blanket order report: its caption, info lines, a five-column header and paged
 * body rows listing each scheduled position with its effective date, quantity, text and linked
 * order numbers. The body and the page count both build their filter through msGetClause, so they
 * work on the same blanket order's rows. That clause comes from the txtBlanketOrderID parameter in
 * the XML params. Handlers of the ReportClause event may then replace it. Neither footer method
 * returns a footer.
 */
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using Main = dorrador.Sys.Main;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Sales.BlanketOrders
{
    public class RptBlanketOrder : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Rahmenauftragsübersicht");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.ReportInfo)
            {
                // The prompt is returned only when no blanket order is chosen; with an ID the
                // branch falls through to the final empty string.
                string sBlanketOrderID = sParams.gsGetXMLText("txtBlanketOrderID");
                if (sBlanketOrderID.bIsNullOrEmpty())
                {
                    return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Rahmenauftrag aus!");
                }
            }
            else if (nInfoString == PublicEnums.wfEnumRptInfoStrings.GroupValueInfo)
            {
                // The group value is the BlanketOrderProductID selected as rptGroupValue in the
                // body. It yields the product and its initial sales order position, giving a line
                // of the form "ProductNumber, Matchcode, BaseQuantity BaseUnit".
                int lGroupValue = sParams.gsGetXMLText("RptGroupValue").glCInt();
                int lPorductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + lGroupValue.ToString());
                int lOrderPosID = DataMethods.glGetDBValue(oClientInfo, "InitialSalesOrderPosID", "tdBlanketOrderProducts", "BlanketOrderProductID=" + lGroupValue.ToString());
                string sInfo = "";
                sInfo += DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lPorductID.ToString());
                sInfo += ", " + DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProducts", "ProductID=" + lPorductID.ToString());
                sInfo += ", " + DataMethods.gsGetDBValue(oClientInfo, "BaseQuantity", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID.ToString());
                sInfo += " " + DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + lPorductID.ToString());
                return sInfo;
            }
            return "";
        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            // The five columns follow the body fields after rptGroupValue: date, quantity, text,
            // order number and delivery order number. Only the quantity column carries the
            // FooterSum flag.
            oRptHeader.gAddItem("80", "Termin", PublicEnums.wfEnumAligns.AlignLeft);
            oRptHeader.gAddItem("80", "Menge", PublicEnums.wfEnumAligns.AlignRight, "", (int)PublicEnums.wfEnumRptHeaderItemParameterFlags.FooterSum);
            oRptHeader.gAddItem("*", "Bemerkung", PublicEnums.wfEnumAligns.AlignLeft);
            oRptHeader.gAddItem("80", "Auftrag", PublicEnums.wfEnumAligns.AlignLeft);
            oRptHeader.gAddItem("80", "Lieferschein", PublicEnums.wfEnumAligns.AlignLeft);

            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sFields, sTables, sClause, sGroupBy;

            int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.Rpt);

            // The date falls back from the delivery position to the order position to the
            // position's own date, and the quantity from the order position to the position's own
            // quantity. The LEFT JOINs keep positions that have no linked orders; their order
            // number columns are then null.
            sFields = "bopp.BlanketOrderProductID as rptGroupValue, ISNULL(sop2.DeliveryDate,ISNULL(sop1.DeliveryDate,bopp.DeliveryDate)), ISNULL(sop1.BaseQuantity,bopp.Quantity), bopp.TextDesc, so1.OrderNumber, so2.OrderNumber ";
            sTables = "tdBlanketOrderProductPos bopp " +
                " LEFT JOIN tdSalesOrderPos sop1 ON bopp.SalesOrderPosIDOrder=sop1.OrderPosID " +
                " LEFT JOIN tdSalesOrderPos sop2 ON bopp.SalesOrderPosIDDelivery=sop2.OrderPosID " +
                " LEFT JOIN tdSalesOrders so1 ON so1.OrderID=sop1.OrderID " +
                " LEFT JOIN tdSalesOrders so2 ON so2.OrderID=sop2.OrderID ";
            sClause = msGetClause(oClientInfo, sParams);
            // The grouping uses the group value and the same effective-date expression as the
            // select list.
            sGroupBy = " rptGroupValue, ISNULL(sop2.DeliveryDate,ISNULL(sop1.DeliveryDate,bopp.DeliveryDate))";

            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sGroupBy);
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Rounds up to whole pages: 101 rows at a page size of 50 gives (101 - 1) / 50 + 1 = 3
            // pages, and 0 rows gives 0 pages.
            int lRowCount = DataMethods.glGetDBCount(oClientInfo, "tdBlanketOrderProductPos", msGetClause(oClientInfo, sParams));
            if (lRowCount > 0)
            {
                //report pagesize setting
                int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.Rpt);
                return (lRowCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            //build clause

            string sClause = sParams.gsGetXMLText("txtBlanketOrderID");
            // The ID passes through glCInt before it enters the SQL. When no ID is given, "1=2"
            // keeps the statement valid but matches no rows.
            if (sClause.bIsNotNullOrEmpty()) sClause = "BlanketOrderID=" + sClause.glCInt().ToString();
            else sClause = "1=2";


            // Event handlers get the params and the clause in this object and may rewrite Clause.
            // Whatever is stored there afterwards becomes the clause, with "" as the default when
            // the property is missing.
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
