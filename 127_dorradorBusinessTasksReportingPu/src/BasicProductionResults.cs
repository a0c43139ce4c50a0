/*
 * Builds a report on one basic production result, chosen by the txtResultID value in the XML
 * parameter string. The caption query reads the result's order, product and per-variant quantities
 * and formats them as HTML lines. The body pages through the result positions with their variants,
 * warehouse and product texts. msGetTables and msGetClause supply the tables and filter to both
 * the body and glGetRptPageCount, so both count the same rows. Before and after events let
 * handlers override the caption, header columns, SQL parts and the fetched recordset.
 */
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    public class BasicProductionResults : IRptInterface
    {
        #region BasicProductionResults Members

        /// <summary>
        /// Builds an HTML caption for the result. If a before-event handler sets Return to true,
        /// its Caption is returned at once and the query is skipped. Otherwise the after-event can
        /// still replace the caption built here.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRetVal = "";
            int lResultID;
            string sFields;
            string sTables;
            Recordset oRS;
            bool bFirst = true;


            lResultID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtResultID"));

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("ResultID", lResultID);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ReportBasicProductionResults", "GetCaption", "", oParams);
            if (oParams.get_bProp("Return", false))
                return oParams.get_sProp("Caption", "");

            // The variant join gives one row per result variant, so a result with two variants
            // returns two rows that repeat the order and product columns. A result without
            // variants still returns one row with empty variant fields.
            sTables = " tdBasicProductionOrders bpo \n" +
                    "   LEFT JOIN tdBasicProductionResults bpr ON bpr.OrderID=bpo.OrderID \n" +
                    "   LEFT JOIN tdBasicProductionResultVariants bprv ON bpr.ResultID=bprv.ResultID \n" +
                    "   LEFT JOIN tdProducts pm ON bpo.ProductID=pm.ProductID \n" +

                    "   LEFT JOIN tdProductVariants pvm ON bprv.VariantID=pvm.VariantID \n";
            sFields = "bpr.ProductionDate, pm.ProductNumber, pm.Matchcode, pvm.VariantDesc,  bpr.Quantity, bpr.Unit, bprv.Quantity AS VQuantity, bpo.MemoText, bpo.BPOrderNumber, pm.Name1, pm.Name2 ";

            oRS = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, "bpr.ResultID=" + lResultID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
            while (!oRS.EOF)
            {
                // The order, product, quantity and memo lines are written from the first row only,
                // because they repeat on every row.
                if (bFirst)
                {
                    sRetVal = Dictionary.gsTranslate(oClientInfo, "Fertigungslos") + " " + oRS.get_Item("BPOrderNumber").sValue + " - " + oRS.get_Item("ProductionDate").sValue +
                                "<br>" + oRS.get_Item("ProductNumber").sValue + ", " + oRS.get_Item("Matchcode").sValue + " - " + oRS.get_Item("Name1").sValue + " " + oRS.get_Item("Name2").sValue +
                                "<br>" + oRS.get_Item("Quantity").sValue + " " + oRS.get_Item("Unit").sValue + "<br>";
                    if (oRS.get_Item("MemoText").sValue.bIsNotNullOrEmpty())
                    {
                        sRetVal += "<br>";
                        sRetVal += oRS.get_Item("MemoText").sValue; sRetVal += "<br>";
                    }
                }
                // Each row with a variant adds its own line, so two variants give two lines below
                // the header block. Each line shows the variant quantity VQuantity with the
                // result's unit.
                if (oRS.get_Item("VariantDesc").sValue.bIsNotNullOrEmpty())
                    sRetVal += "<br>" + Dictionary.gsTranslate(oClientInfo, "Ausprägung") + " " + oRS.get_Item("VariantDesc").sValue + ": " + oRS.get_Item("VQuantity").sValue + " " + oRS.get_Item("Unit").sValue;

                bFirst = false;
                oRS.MoveNext();
            }

            oParams.set_Prop("Caption", sRetVal);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportBasicProductionResults", "GetCaption", "", oParams);
            sRetVal = oParams.get_sProp("Caption", "");

            return sRetVal;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Declares nine columns, and the three wide ones are marked optional. The GetReportHeader
        /// event gets the header before gbTranslateDescriptions runs, so any columns a handler adds
        /// are translated as well.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRetVal = new clsRptHeader();
            oRetVal.gAddItem("70", "Bestandteil");
            oRetVal.gAddItem("100", "Kurzbezeichnung");
            oRetVal.gAddItem("70", "Ausprägung");
            oRetVal.gAddItem("70", "Menge", wfEnumAligns.wfAlignNone, "", 0);
            oRetVal.gAddItem("70", "ME");
            oRetVal.gAddItem("70", "Lagerort");
            oRetVal.gAddItem("180", "Lagerbestände", wfEnumAligns.wfAlignNone, "", (int)wfEnumStyles.wfStyleOptional);
            oRetVal.gAddItem("180", "Memotext", wfEnumAligns.wfAlignNone, "", (int)wfEnumStyles.wfStyleOptional);
            oRetVal.gAddItem("180", "Langtext", wfEnumAligns.wfAlignNone, "", (int)wfEnumStyles.wfStyleOptional);

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("Params", sParams);
            oParams.set_Prop("Header", oRetVal);

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oParams);

            oRetVal.gbTranslateDescriptions(oClientInfo, "");
            return oRetVal;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRetVal;
            string sFields, sClause, sTables, sOrder;
            int lPageSize;
            int lLastResultPosID = -1;
            // Read once per call. The stock column is filled only when the Lagerbestände column is
            // shown, because each fill runs a further query.
            bool bShowWarehouseStock = ReportingTools.gbSettingShowCol(oClientInfo, "BasicProductionResults", "Lagerbestände");

            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting); ;

            // Quantity takes the variant quantity where a variant row exists and otherwise falls
            // back to the position quantity. WarehouseStock starts as an empty string and is
            // filled in the loop below, which uses the hidden ID columns.
            sFields = " ps.ProductID AS EntityProducts, ps.ProductNumber, ps.Matchcode,  pvs.VariantDesc, ISNULL(bprpv.Quantity, bprp.Quantity) as Quantity, bprp.Unit, w.WarehouseDesc, " +
                                "  '' AS WarehouseStock, ps.MemoText, pd.DescriptionText,  bprp.OrderPosID AS hiddenOrderPosID, pvs.VariantID as hiddenVariantID";
            sTables = msGetTables(oClientInfo, sParams);
            sClause = msGetClause(oClientInfo, sParams);
            sOrder = "bprp.OrderPosID";

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("Params", sParams);
            oParams.set_Prop("Fields", sFields);
            oParams.set_Prop("Tables", sTables);
            oParams.set_Prop("Clause", sClause);
            oParams.set_Prop("Order", sOrder);

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            // GetReportBody handlers may rewrite any SQL part, and the values are read back from
            // oParams. glGetRptPageCount does not raise this event, so its count does not include
            // such changes.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oParams);

            sFields = oParams.get_sProp("Fields", "");
            sTables = oParams.get_sProp("Tables", "");
            sClause = oParams.get_sProp("Clause", "");
            sOrder = oParams.get_sProp("Order", "");

            oRetVal = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, wfEnumDataSources.wfDataSourceData);

            oParams.set_Prop("rs", oRetVal);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBodyRS", sReport, "", oParams);

            // With the default OrderPosID sort, the rows of one position arrive together. On the
            // second and later variant rows of a position, the product columns are blanked.
            // Example: position 7 with variants A and B gives two rows, and the B row keeps only
            // its variant, quantity, unit and warehouse.
            while (!oRetVal.EOF)
            {
                if (oRetVal.get_Item("hiddenOrderPosID").lValue == lLastResultPosID)
                {
                    oRetVal.get_Item("EntityProducts").Value = 0;
                    oRetVal.get_Item("ProductNumber").Value = "";
                    oRetVal.get_Item("Matchcode").Value = "";
                    oRetVal.get_Item("MemoText").Value = "";
                    oRetVal.get_Item("DescriptionText").Value = "";
                }
                else
                {
                    lLastResultPosID = oRetVal.get_Item("hiddenOrderPosID").lValue;

                    if (bShowWarehouseStock)
                    {
                        // Stock is looked up with the variant of the position's first row. The
                        // blanked rows keep an empty WarehouseStock.
                        oRetVal.get_Item("WarehouseStock").Value = msStockInfo(oClientInfo, oRetVal.get_Item("EntityProducts").lValue, oRetVal.get_Item("hiddenVariantID").lValue);
                    }
                }
                oRetVal.MoveNext();
            }
            return oRetVal;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts rows with the same tables and clause as the body and rounds up to whole pages. At
        /// a page size of 20, 45 rows give 44/20+1 = 3 pages, 40 rows give 2, and no rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount, lPageSize;
            string sTables = msGetTables(oClientInfo, sParams);
            lCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "*", wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting); ;
                return (lCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }
        #endregion

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sRetVal, sInternalCountry;
            // With no InternalLanguage the tdProductDesc join matches no row, so the pd columns the
            // body selects are empty.
            sInternalCountry = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage");

            // Every join is a LEFT join from the positions, so a position keeps its row even
            // without a product, variant or warehouse.
            sRetVal = " tdBasicProductionResultPos bprp \n" +
                        "   LEFT JOIN tdBasicProductionResultPosVariants bprpv ON bprp.OrderPosID=bprpv.OrderPosID \n" +
                        "   LEFT JOIN tdProducts ps ON bprp.ProductID=ps.ProductID \n" +

                        "   LEFT JOIN tdProductVariants pvs ON bprpv.VariantID=pvs.VariantID\n" +
                        "   LEFT JOIN tdWarehouses w ON bprp.WarehouseID=w.WarehouseID \n";

            //Language-Condition
            if (sInternalCountry.bIsNotNullOrEmpty())
            {
                // Limiting pd to one language avoids getting one row per stored description
                // language.
                sRetVal += " LEFT JOIN tdProductDesc pd ON ps.ProductID=pd.ProductID AND pd.Language=" + sInternalCountry.gs2Sql();
            }
            else
            {
                // The join stays in place with a condition that never holds. This keeps the alias
                // pd defined, so pd.DescriptionText in the body's field list still resolves.
                sRetVal += " LEFT JOIN tdProductDesc pd ON ps.ProductID=pd.ProductID AND 1=0";
            }

            return sRetVal;

        }

        /// <summary>
        /// Filters positions to the requested result. The ReportClause event lets handlers change
        /// the clause. Both the body and the page count call this method, so those changes apply to
        /// both.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sRetVal = "";
            int lResultID;

            lResultID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtResultID" ));

            sRetVal = "bprp.ResultID = " + lResultID.ToString();

            //Manuell Anpassungen
            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("Params", sParams);
            oParams.set_Prop("Clause", sRetVal);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report"), "", oParams);
            sRetVal = oParams.get_sProp("Clause", "");

            return sRetVal;
        }

        /// <summary>
        /// Returns a borderless HTML table of the product's summed stock per base unit and
        /// warehouse, sorted by warehouse description. A variant ID of 0 adds no variant filter, so
        /// quantities of all variants are summed. Example: 5 and 3 units in warehouse A and 2 in B
        /// give two rows, 8 and 2. With no stock rows it returns an empty string.
        /// </summary>
        private string msStockInfo(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            string sTables = "tdStockMain sm" +
                                " INNER JOIN tdStockWarehouses sw ON sm.StockMainID=sw.StockMainID" +
                                " INNER JOIN tdWarehouses w ON sw.WarehouseID=w.WarehouseID" +
                                " INNER JOIN tdProducts p ON sm.ProductID=p.ProductID";
            string sClause = "sm.ProductID=" + lProductID.ToString();
            string sGroupBy = "p.BaseUnit, w.WarehouseDesc";
            string sFields = "SUM(sw.WarehouseQuantity) AS SumQuantity, p.BaseUnit, w.WarehouseDesc";

            if (lVariantID != 0)
            {
                sClause = sClause.gsClauseAnd("sw.VariantID=" + lVariantID.ToString());
            }

            FastString sResult = new FastString();
            sResult.bAppend("<table style='border:0px;' >");
            Recordset oRS = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, sGroupBy, "w.WarehouseDesc");
            if (oRS.EOF)
                return "";
            else
            {
                while (!oRS.EOF)
                {
                    sResult.bAppend("<tr>");
                    sResult.bAppend("<td style='border:0px;text-align:right;' >");
                    sResult.bAppend(oRS.get_Item("SumQuantity").sValue);
                    sResult.bAppend("</td>");
                    sResult.bAppend("<td style='border:0px;' >");
                    sResult.bAppend(oRS.get_Item("BaseUnit").sValue);
                    sResult.bAppend("</td>");
                    sResult.bAppend("<td style='border:0px;' >");
                    sResult.bAppend(oRS.get_Item("WarehouseDesc").sValue);
                    sResult.bAppend("</td>");
                    sResult.bAppend("</tr>");
                    oRS.MoveNext();
                }
                sResult.bAppend("</table>");
                return sResult.sString;
            }
        }
    }
}
