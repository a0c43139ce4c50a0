/*
 * Supplies the reporting framework with a schedule report for one blanket purchase order: a
 * translated caption, a five-column header, paged body rows, a page count and info strings, but no
 * footers. Body rows are the order's product positions, left-joined to their ordering and delivery
 * purchase order positions, and each row carries its BlanketOrderProductID as rptGroupValue.
 * gsGetRptInfoString reads a group's value from the RptGroupValue parameter and treats it as such
 * an ID. Body and page count both filter through msGetClause, so its clause has to work on the
 * plain position table as well as on the joined query.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting;
using dorrador.FrontendApp.AspPurchaseTools;
using dorrador.Sys.Tools;
using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Purchase.BlanketOrders
{
    public class RptBlanketOrder : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Rahmenauftragsübersicht");
        }


        string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)            
            {
            // Only two info kinds are answered here: the no-data text and the group title. The
            // no-data text is blank once a blanket order is chosen. Every other kind falls through
            // to the empty string at the end.
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)
            {
                //Wenn nichts gewählt ist, wird Aufforderung angezeigt
                if (XmlFunctions.gsGetXMLText(sParams, "txtBlanketOrderID", "").bIsNullOrEmpty())
                    return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Rahmenauftrag aus!");
                else
                    return "";
            }
            else if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The group value is used as a BlanketOrderProductID, matching the body's
                // rptGroupValue column. The product and the initial purchase order position are
                // then read with one lookup each, with 0 passed as the fallback.
                int lRow = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                int lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdBlanketPurchaseOrderProducts",
                    "BlanketOrderProductID=" + lRow.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                int lOrderPosID = DataMethods.glGetDBValue(oClientInfo, "InitialPurchaseOrderPosID", "tdBlanketPurchaseOrderProducts",
                    "BlanketOrderProductID=" + lRow.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                string sInfoText = "";
                // Each part is a separate lookup with an empty fallback. A missing product or
                // position blanks only its own part and keeps the separators, so a fully missing
                // row yields just ", , " and a space.
                sInfoText += DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts",
                        "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sInfoText += ", " + DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProducts",
                    "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The group line shows the base quantity of the initial purchase order position
                // followed by the product's base unit, e.g. "4711, Schraube, 500 Stk".
                sInfoText += ", " + DataMethods.gsGetDBValue(oClientInfo, "BaseQuantity", "tdPurchaseOrderPos",
                    "OrderPosID=" + lOrderPosID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sInfoText += " " + DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts",
                    "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                return sInfoText;
            }
            
            return "";
        }

        /// <summary>
        /// The five columns follow the five body fields after rptGroupValue in order: date,
        /// quantity, text, ordering order number and delivery order number. Changing one list
        /// without the other shifts the columns.
        /// </summary>
        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            oRptHeader.gAddItem("80", "Termin", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("80", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            oRptHeader.gAddItem("*", "Bemerkung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("80", "Bestellung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("80", "Wareneingang", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }


        Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // This is the same page-size setting the page count divides by, so page numbers from
            // glGetRptPageCount match the pages fetched here.
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sFields;
            string sTables;
            string sClause;
            string sGroupFields;

            //Reihenfolge ist ganz wichtig: BlanketOrderProductID muss als erstes genannt werden, da es später referenziert wird
            sFields = "bopp.BlanketOrderProductID as rptGroupValue, bopp.DeliveryDate, "
                + " ISNULL(sop1.BaseQuantity,bopp.Quantity), bopp.TextDesc, so1.OrderNumber, so2.OrderNumber ";

            // LEFT JOINs keep positions that have no ordering or delivery position yet; their
            // order numbers come back null. The quantity then falls back to bopp.Quantity: 100
            // planned with no ordering position shows 100, while an ordering position with base
            // quantity 80 shows 80.
            sTables = "tdBlanketPurchaseOrderProductPos bopp "
                + " LEFT JOIN tdPurchaseOrderPos sop1 ON bopp.PurchaseOrderPosIDOrder=sop1.OrderPosID "
                + " LEFT JOIN tdPurchaseOrderPos sop2 ON bopp.PurchaseOrderPosIDDelivery=sop2.OrderPosID "
                + " LEFT JOIN tdPurchaseOrders so1 ON so1.OrderID=sop1.OrderID "
                + " LEFT JOIN tdPurchaseOrders so2 ON so2.OrderID=sop2.OrderID ";

            sClause = msGetClause(oClientInfo, sParams);

            // The second expression picks the most concrete date known for a row: the delivery
            // position's date, else the ordering position's date, else the planned date.
            sGroupFields = " rptGroupValue, ISNULL(sop2.DeliveryDate,ISNULL(sop1.DeliveryDate,bopp.DeliveryDate))";

            Recordset rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sGroupFields, PublicEnums.wfEnumDataSources.wfDataSourceData);

            return rsBody;
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Neither a report footer nor a group footer is produced.
            return null;
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            //Ermitteln der Anzahl der Datensaetze
            int lRecCount = DataMethods.glGetDBCount(oClientInfo, "tdBlanketPurchaseOrderProductPos", msGetClause(oClientInfo, sParams), "*",
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The count runs on tdBlanketPurchaseOrderProductPos alone, without the body's joins,
            // but with the same clause. Pages round up: 25 rows at page size 10 give (24 / 10) + 1
            // = 3, exactly 20 give 2, and 0 rows give 0 pages.
            if (lRecCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                //Umrechnung in Anzahl Seiten
                return (lRecCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }

        /// <summary>
        /// txtBlanketOrderID "17" gives "BlanketOrderID=17", and glCInt makes the inserted value a
        /// number. With no selection, "1=2" matches no rows, so the page count is 0 and the body is
        /// empty.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            if (XmlFunctions.gsGetXMLText(sParams, "txtBlanketOrderID", "").bIsNotNullOrEmpty())
                sClause = "BlanketOrderID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtBlanketOrderID", "")).ToString();
            else
                sClause = "1=2";
            //Jetzt Sonderklausel holen, falls es welche gibt
            DynamicObject oClauseObject = new DynamicObject();
            // Handlers of the "ReportClause" event get the parameters and the clause through this
            // object, with the Report parameter as argument, and may replace Clause. Whatever
            // Clause holds afterwards is returned, with "" as the fallback.
            oClauseObject.set_Prop("Params", sParams);
            oClauseObject.set_Prop("Clause", sClause);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oClauseObject);
            sClause = oClauseObject.get_sProp("Clause", "");
            //Fertig
            return sClause;
        }
    }
}
