/*
 * Produces a report of blanket purchase orders whose products still have open quantities, grouped
 * per blanket order with one row per blanket order product. goGetRptHeader adds attribute columns
 * and stores their extra SELECT and JOIN text in two instance fields that grsGetRptBody appends to
 * its query. The header therefore has to be built on the same instance before the body, or the
 * body lacks those columns. msGetTables and msGetClause are shared by the body and the page count,
 * so both see the same filtered join. After loading a page, the body computes each row's open
 * quantity and, if the report setting allows, its variant text.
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
    public class RptOpenBlanketOrders : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Both stay empty until goGetRptHeader passes them by ref to gAddAttributeColumns with
        /// bo.BlanketOrderID as key. grsGetRptBody appends the field text after OpenState1 and the
        /// table text after msGetTables, so attribute columns follow the fixed ones.
        /// </summary>
        string sAttrFieldsBlanketOrders = "";
        string sAttrTablesBlanketOrders = "";

        string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Offene Rahmenaufträge");
        }


        string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)            
            {
            int lBlanketOrderID = 0;
            string sBlanketOrderNumber = "";
            string sBlanketOrderDateFrom = "";
            string sBlanketOrderDateTo = "";
            string sInfoText = "";

            // No no-data text is given; this branch falls through to the empty string returned at
            // the end.
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoNoData)
            {
            }
            else if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                //Gruppen-Inforeihe soll gefüllt werden
                lBlanketOrderID = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                // One query joins the blanket order to its supplier and to the supplier's address,
                // which supplies the matchcode shown in the title.
                Recordset rsBlanketOrder = DataMethods.grsGetDBRecordset(oClientInfo, "bo.BlanketOrderNumber,a.Matchcode,bo.OrderDateFrom,bo.OrderDateTo", 
                    "tdBlanketPurchaseOrders bo INNER JOIN tdSuppliers c ON bo.SupplierID=c.SupplierID INNER JOIN tdAddresses a ON c.AddressID=a.AddressID",  
                    "BlanketOrderID=" + lBlanketOrderID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // Without a matching row the title is empty. Otherwise it is
                // "$EntityBlanketPurchaseOrders$" plus number and matchcode, then optional
                // translated "von" and "bis" parts, with dates in the current culture's short
                // format. A trailing space remains.
                if (!rsBlanketOrder.EOF)
                {
                    //Zeile 1:   $EntityBlanketPurchaseOrders$Nummer, Matchcode, Zeitraum
                    sBlanketOrderNumber = rsBlanketOrder["BlanketOrderNumber"].sValue;
                    // gbDate decides whether a date is set. An unset date leaves its string empty,
                    // which suppresses the matching part below, so an order with only an end date
                    // shows just "bis" and that date.
                    sBlanketOrderDateFrom = DataTypeFunctions.gbDate(rsBlanketOrder["OrderDateFrom"].dtValue)?rsBlanketOrder["OrderDateFrom"].dtValue.ToShortDateString():"";
                    sBlanketOrderDateTo = DataTypeFunctions.gbDate(rsBlanketOrder["OrderDateTo"].dtValue)?rsBlanketOrder["OrderDateTo"].dtValue.ToShortDateString():"";
                    sInfoText = "$EntityBlanketPurchaseOrders$" + sBlanketOrderNumber + ", " + rsBlanketOrder["Matchcode"].sValue +" ";
                    //Zeitspanne gewählt
                    if (sBlanketOrderDateFrom.Length > 0 || sBlanketOrderDateTo.Length > 0)
                    {
                        if(sBlanketOrderDateFrom.Length>0)
                        {
                            sInfoText += Dictionary.gsTranslate(oClientInfo, "von") + " " + rsBlanketOrder["OrderDateFrom"].dtValue.ToShortDateString() + " ";
                        }
                        if (sBlanketOrderDateTo.Length > 0)
                        {
                            sInfoText += Dictionary.gsTranslate(oClientInfo, "bis") + " " + rsBlanketOrder["OrderDateTo"].dtValue.ToShortDateString() + " ";
                        }
                    }
                }
                return sInfoText;
            }
            return "";
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            // The ten columns follow the body fields ProductNumber, Matchcode, ManufacturerNumber,
            // MainVariantsText, BaseUnit, BaseQuantity, State1, State2, State3 and OpenState1 in
            // that order. rptGroupValue, EntityProducts and the two Hidden fields have no column
            // here.
            oRptHeader.gAddItem("80", "Artikel", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("100", "HSt-Nummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oRptHeader.gAddItem("250", "Varianten", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oRptHeader.gAddItem("40", "ME", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("80", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            oRptHeader.gAddItem("80", "Auftrag", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            oRptHeader.gAddItem("80", "Lieferschein", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            oRptHeader.gAddItem("80", "Rechnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
            oRptHeader.gAddItem("150", "Offen Auftrag", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 516);

            //Attributspalten hinzufügen
            wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 4230,
                oRptHeader, true, "bo.BlanketOrderID", ref sAttrFieldsBlanketOrders, ref sAttrTablesBlanketOrders);

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }


        Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // The Varianten column setting for this report name, true when unset, decides whether
            // the loop below fetches variant text. When it is off, MainVariantsText stays empty.
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            bool bThisReportOptionOrderVariants = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Varianten", true);

            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sFields;
            string sTables;
            string sClause;
            // State1 to State3 are sums over all purchase order main positions linked to any
            // position of the row's blanket order product; these are the same subqueries
            // msGetClause compares. MainVariantsText and OpenState1 are selected as constants so
            // the columns exist to be overwritten in the loop.
            string sGroupFields;

            //Reihenfolge ist ganz wichtig: BlanketOrderID muss als erstes genannt werden, da es später referenziert wird
            sFields = "bo.BlanketOrderID as rptGroupValue "
                + " ,bop.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, p.ManufacturerNumber, '' AS MainVariantsText "
                + " ,p.BaseUnit, sop.BaseQuantity, so.OrderID AS HiddenOrderID, sop.OrderPosID as HiddenOrderPosID "
                + " ,(SELECT SUM(State1) FROM tdPurchaseOrderMainPos mp " 
                    + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State1 "
                + " ,(SELECT SUM(State2) FROM tdPurchaseOrderMainPos mp "
                    + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State2 "
                + " ,(SELECT SUM(State3) FROM tdPurchaseOrderMainPos mp "
                    + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) AS State3 "
                + " , 0.00 AS OpenState1"
                + sAttrFieldsBlanketOrders;

            sTables = msGetTables(oClientInfo, sParams) + sAttrTablesBlanketOrders;

            sClause = msGetClause(oClientInfo, sParams);
            // Grouping is by blanket order ID only, so each blanket order forms one group whose
            // title gsGetRptInfoString builds from that ID.
            sGroupFields = " rptGroupValue";
            Recordset rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sGroupFields, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Only the rows of the fetched page are processed. The open quantity is base quantity
            // minus State1, floored at 0: base 500 with State1 320 gives 180, while State1 600
            // gives -100, which is set to 0.
            while(!rsBody.EOF)
            {
                //Offene Menge berechnen
                rsBody["OpenState1"].Value = rsBody["BaseQuantity"].cValue - rsBody["State1"].cValue;
                if (rsBody["OpenState1"].cValue < 0)
                    rsBody["OpenState1"].Value = 0;
                //Varianten setzen
                if (bThisReportOptionOrderVariants)
                {
                    // Variant text comes from the blanket order's own purchase order
                    // (HiddenOrderID) and the product's initial position (HiddenOrderPosID), with
                    // one call per row.
                    rsBody["MainVariantsText"].Value = PurchaseOrderInfo.gsGetMainVariantsText(oClientInfo, rsBody["HiddenOrderID"].lValue, rsBody["HiddenOrderPosID"].lValue);
                }
                rsBody.MoveNext();
            }
            return rsBody;
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            //Ermitteln der Anzahl der Datensaetze
            int lRecCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams),
                msGetClause(oClientInfo, sParams), "*",
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The count uses the same joined tables and clause as the body, without the attribute
            // tables. Pages round up: 21 rows at page size 10 give (20 / 10) + 1 = 3.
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
        /// The inner joins drop blanket orders lacking a supplier or address, products without an
        /// initial purchase order position, and blanket orders whose PurchaseOrderID matches no
        /// purchase order. The alias so is the blanket order's own purchase order, while sop is the
        /// product's initial position.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables = "tdBlanketPurchaseOrders bo "
                + " INNER JOIN tdSuppliers c ON bo.SupplierID=c.SupplierID "
                + " INNER JOIN tdAddresses a ON c.AddressID=a.AddressID "
                + " INNER JOIN tdBlanketPurchaseOrderProducts bop ON bop.BlanketOrderID=bo.BlanketOrderID "
                + " INNER JOIN tdProducts p ON bop.ProductID=p.ProductID "
                + " INNER JOIN tdPurchaseOrderPos sop ON bop.InitialPurchaseOrderPosID=sop.OrderPosID "
                + " INNER JOIN tdPurchaseOrders so ON bo.PurchaseOrderID=so.OrderID";
            return sTables;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // A product counts as open when any stage lags the one before it: base quantity above
            // the State1 sum, State1 above State2, or State2 above State3. ISNULL turns missing
            // sums into 0. With base 500, State1 500, State2 300 and State3 300, the second test
            // keeps the row; with all four at 500 the row is dropped.
            string sClause = "";
            //Offen-Bedingung
            sClause = "(sop.BaseQuantity > "
                        + " (SELECT ISNULL(SUM(State1),0) FROM tdPurchaseOrderMainPos mp "
                            + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) "
                        + "  OR "
                        + " (SELECT ISNULL(SUM(State1),0) FROM tdPurchaseOrderMainPos mp "
                            + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) "
                        + " > "
                        + " (SELECT ISNULL(SUM(State2),0) FROM tdPurchaseOrderMainPos mp "
                            + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) "
                        + " OR "
                        + " (SELECT ISNULL(SUM(State2),0) FROM tdPurchaseOrderMainPos mp "
                            + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID)) "
                            + "> (SELECT ISNULL(SUM(State3),0) FROM tdPurchaseOrderMainPos mp "
                                + " WHERE mp.MainPositionID IN (SELECT MainPosID FROM tdBlanketPurchaseOrderProductPos bopp WHERE bopp.BlanketOrderProductID=bop.BlanketOrderProductID))) " ;

            //Auftrag muss noch nicht komplett abgewickelt sein
            sClause = sClause.gsClauseAnd("so.OrderCompleted=0");

            //Klausel aus Einzelbedingungen aufbauen
            string sCriteria = "txtSupplierFromExt:c.SupplierNumber>='$1';txtSupplierToExt:c.SupplierNumber<='$1';"
                                + "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';"
                                + "txtMatchcodeFrom:a.Matchcode>='$1';txtMatchcodeTo:a.Matchcode<='$1'";
            // Each criteria entry pairs a parameter name with a condition template using $1. The
            // conditions built from it are ANDed onto the open test and the so.OrderCompleted=0
            // test.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sCriteria, sParams));
            //Termine zusammenbauen
            string sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            // An unset or non-date txtDateFrom or txtDateTo adds no condition. Otherwise a blanket
            // order is kept unless it ends before the chosen start or begins after the chosen end.
            // A null OrderDateFrom or OrderDateTo counts as open-ended on that side.
            string sTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            //Zeitraum des Rahmenauftrags muss sich mit dem gewählten Zeitraum überschneiden
            if (DataTypeFunctions.IsDate(sFrom))
                sClause = DataTools.gsClauseAnd(sClause, "(bo.OrderDateTo IS NULL OR bo.OrderDateTo>=" + DataTools.gsDate2Sql(sFrom) + ")");
            if (DataTypeFunctions.IsDate(sTo))
                sClause = DataTools.gsClauseAnd(sClause, "(bo.OrderDateFrom IS NULL OR bo.OrderDateFrom<=" + DataTools.gsDate2Sql(sTo) + ")");

            //Lieferantengruppe auswerten incl. Untergruppenbeachtung
            string sSupplierGroup;
            string sSupplierGroupTree;
            // Any non-empty chkSupplierSubGroups value includes subgroups. The group's
            // SupplierGroupTree value T is looked up, and every group whose tree starts with T is
            // matched, the group itself included. Without a tree value, or without the checkbox,
            // only the exact group name matches.
            sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (sSupplierGroup.bIsNotNullOrEmpty())
            {
                if(XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups", "").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + DataTools.gsStr2Sql(sSupplierGroup));
                }
                else
                {
                    sSupplierGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", 
                                "SupplierGroupName=" + DataTools.gsStr2Sql(sSupplierGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if(sSupplierGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups "
                            + "WHERE SupplierGroupTree LIKE " + DataTools.gsStr2Sql(sSupplierGroupTree + "%") + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "c.SupplierGroup=" + DataTools.gsStr2Sql(sSupplierGroup));
                }
            }
            //Rahmenauftragsgruppe auswerten incl. Untergruppenbeachtung
            string sOrderGroup;
            string sOrderGroupTree;
            // Blanket order groups follow the same pattern, using chkOrderSubGroups,
            // BlanketOrderGroupTree and tdBlanketPurchaseOrderGroups.
            sOrderGroup = XmlFunctions.gsGetXMLText(sParams, "cboBlanketPurchaseOrderGroup", "");
            if (sOrderGroup.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkOrderSubGroups", "").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "bo.BlanketOrderGroup=" + DataTools.gsStr2Sql(sOrderGroup));
                }
                else
                {
                    sOrderGroupTree = DataMethods.gsGetDBValue(oClientInfo, "BlanketOrderGroupTree", "tdBlanketPurchaseOrderGroups",
                                "BlanketOrderGroupName=" + DataTools.gsStr2Sql(sOrderGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sOrderGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "bo.BlanketOrderGroup IN (SELECT BlanketOrderGroupName FROM tdBlanketPurchaseOrderGroups "
                            + "WHERE BlanketOrderGroupTree LIKE " + DataTools.gsStr2Sql(sOrderGroupTree + "%") + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "bo.BlanketOrderGroup=" + DataTools.gsStr2Sql(sOrderGroup));
                }
            }

            // Handlers of the "ReportClause" event receive the parameters and the finished clause,
            // with the Report parameter as argument, and may replace it. Clause as it stands
            // afterwards, or "" if unset, is what the body and the page count use.
            DynamicObject oClauseObject = new DynamicObject();
            oClauseObject.set_Prop("Params", sParams);
            oClauseObject.set_Prop("Clause", sClause);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oClauseObject);
            sClause = oClauseObject.get_sProp("Clause", "");

            return sClause;
        }
    }
}
