/*
 * Builds an "open purchase orders" report by answering the report host's calls for a caption,
 * column header, group title, body rows per page, page count and footers. Print mode "1" lists one
 * aggregated row per open order, and print mode "2" lists one row per open position, optionally
 * repeating the order columns on each row. msGetTables and msGetClause give the body, the page
 * count and the footers the same join and filter, so row counts, pages and totals cover the same
 * set of positions. The three attribute strings are filled by goGetRptHeader in mode 1 and read
 * back by grsGetRptBody, so the header call must come first on the same instance. Header captions,
 * body fields and footer cells are matched by position, so a column change has to be made in all
 * three places.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    /// <summary>
    /// Implements the reporting interface with no constructor logic; the only per-instance state is
    /// the three attribute strings at the end of the class, so one instance should serve one report
    /// run.
    /// </summary>
    public class OpenOffers : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        //'----------------------------------------------------------------------------'
        //' open purchase order report                                                '
        //'----------------------------------------------------------------------------'
        #region IRptInterface_Members

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The German text is the dictionary key; gsTranslate returns it in the client's
            // language.
            return Dictionary.gsTranslate(oClientInfo, "Offene Bestellungen");
        }

        /// <summary>
        /// Only the group-title string is produced; every other nInfoString value returns an empty
        /// string. The group value is an OrderID read from RptGroupValue, and the title is built
        /// from that single order row. Example: date D, order B100, reference R7, supplier 70001
        /// with matchcode MC, project P5 and PriceType 0 give "$EntityPurchaseOrders$D; B100; R7;
        /// 70001 - MC (ProjektNr. P5); Bearbeiter: name, (netto)", with the German words
        /// translated.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams,
            wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            Recordset rs;
            string sSql;
            string functionReturnValue = "";
            string sDescr;

            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The "WWS" edition branch also joins projects and database users, so the title
                // can carry the project number and the processor's name; the other branch selects
                // from the order table alone.
                if (Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                {
                    sSql = "SELECT tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderNumber, tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, tdProjects.ProjectNumber, tdPurchaseOrders.PriceType, tdPurchaseOrders.ReferenceOrderNumber AS RefOrderNr, du.UserName ";
                    sSql += " FROM tdPurchaseOrders  LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID ";
                    sSql += " LEFT JOIN tsDatabaseUsers du ON tdPurchaseOrders.UserName=du.UserInitials ";
                    // The group value is converted with glCInt before it is concatenated, so only
                    // an integer reaches the WHERE term.
                    sSql += " WHERE OrderID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
                    rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                    string sRef = "";
                    // The reference segment is added only when the field has text, so an order
                    // without a reference gives "D; B100; 70001 - MC" with no empty "; ;" part.
                    if (rs[("RefOrderNr")].sValue.bIsNotNullOrEmpty())
                        sRef = "; " + rs[("RefOrderNr")].sValue;

                    sDescr = rs.get_Fields("BookingDate").sValue + "; " + rs.get_Fields("OrderNumber").sValue + sRef + "; ";
                    sDescr += rs.get_Fields("SupplierNumber").sValue + " - " + rs.get_Fields("Matchcode").sValue;

                    // tdProjects is left-joined, so an order without a project yields DBNull here
                    // and the project part is left out.
                    if (!(DataTypeFunctions.IsDBNull(rs.get_Fields("ProjectNumber").Value)))
                        sDescr += " (" + Dictionary.gsTranslate(oClientInfo, "ProjektNr.") + " " + rs.get_Fields("ProjectNumber").sValue + ")";

                    sDescr += "; " + Dictionary.gsTranslate(oClientInfo, "Bearbeiter") + ": " + rs[("UserName")].sValue;
                }
                else
                {
                    sSql = "SELECT BookingDate, OrderNumber, SupplierNumber, Matchcode, tdPurchaseOrders.PriceType, tdPurchaseOrders.ReferenceOrderNumber AS RefOrderNr ";
                    sSql += " FROM tdPurchaseOrders WHERE OrderID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
                    rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                    string sRef = "";
                    if (rs[("RefOrderNr")].sValue.bIsNotNullOrEmpty())
                        sRef = "; " + rs[("RefOrderNr")].sValue;

                    sDescr = rs.get_Fields("BookingDate").sValue + "; " + rs.get_Fields("OrderNumber").sValue + sRef + "; " +
                        rs.get_Fields("SupplierNumber").sValue + " - " + rs.get_Fields("Matchcode").sValue;
                }

                // Both SELECT branches include PriceType, so this check works for either edition:
                // 0 marks net prices, and any other value is shown as gross.
                if (rs.get_Fields("PriceType").cValue == 0m)
                    sDescr += ", (" + Dictionary.gsTranslate(oClientInfo, "netto") + ")";
                else
                    sDescr += ", (" + Dictionary.gsTranslate(oClientInfo, "brutto") + ")";

                functionReturnValue = "$EntityPurchaseOrders$" + sDescr;
            }

            return functionReturnValue;
        }

        /// <summary>
        /// Picks the column set from cboPrintMode and records a layout name in the session cache
        /// before the columns are built. Mode 1 also fills the attribute field, table and group
        /// strings that grsGetRptBody later puts into its summary query.
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            string sDetail = "";
            bool bGroupSingle;

            // chkNoGrouping matters only in mode 2, where it puts five order columns in front of
            // the position columns instead of grouping rows by order.
            bGroupSingle = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));

            // The layout name depends on the mode: "1" stores "PurchaseOrdersOpenOffersNoPos", "2"
            // stores "PurchaseOrdersOpenOffersWithPos", and any other value stores the bare base
            // name.
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
                sDetail += "NoPos";
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
                sDetail += "WithPos";
            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", "PurchaseOrdersOpenOffers" + sDetail);

            switch (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", ""))
            {
                // There are 18 fixed captions. In order they match the 18 columns of the summary
                // SELECT in grsGetRptBody that are not aliased Entity…, and the mode 1 footer pads
                // to the same 18 positions.
                case "1":
                    oRptHeader.gAddItem("50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", 2);
                    oRptHeader.gAddItem("120", "Ihr Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("120", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("50", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("50", "Lieferantennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("50", "Datum der Terminbestätigung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("50", "Lieferdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("50", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("50", "Belegbetrag", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Offen", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("120", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("100", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("250", "Beleg-Memotext", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("250", "Referenz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    // The three attribute strings are passed by reference. Whatever they hold
                    // afterwards is appended to the SELECT, FROM and GROUP BY of the summary
                    // query, so adding attribute columns here changes both the header and the
                    // body.
                    wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 4000, oRptHeader, true, "tdPurchaseOrders.OrderID", ref sAttrFieldsPurchaseOrders, ref sAttrTablesPurchaseOrders, ref sAttrFieldsPurchaseOrdersGroup);
                    break;
                case "2":
                    // These five captions line up with the five non-entity order fields that
                    // grsGetRptBody adds under the same flag, and with the five extra blank cells
                    // in the group footer.
                    if (bGroupSingle)
                    {
                        oRptHeader.gAddItem("50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                        oRptHeader.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                        oRptHeader.gAddItem("50", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                        oRptHeader.gAddItem("150", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                        oRptHeader.gAddItem("120", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    }
                    // The 32 position captions run in the same order as the detail field list in
                    // grsGetRptBody. The footer places its currency under the 24th ("WKZ") and its
                    // sum under the 25th ("Offen").
                    oRptHeader.gAddItem("50", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("150", "Bezeichnung (Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("250", "Art. Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("250", "Art. Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("250", "Art. Bezeichnung (Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("100", "Hst.-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    // "Hauptvarianten" is also the setting key that grsGetRptBody checks before it
                    // fills MainVariantsText row by row, so this caption and that key must stay
                    // identical.
                    oRptHeader.gAddItem("250", "Hauptvarianten", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("50", "Lieferdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("60", "Ld. best.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignCenter, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("60", "Wunschtermin", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("85", "Anz. Terminv.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("150", "Bestätigungstext", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("50", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft);
                    oRptHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Geliefert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Offen", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Gesamtpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptHeader.gAddItem("50", "Offen", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    // "KSt.", "KTr.", "Sachkonto" and "Beleg-ZKD" double as the keys grsGetRptBody
                    // passes to gbSettingShowCol to decide whether to join their tables. Renaming
                    // a caption means renaming the key there as well.
                    oRptHeader.gAddItem("80", "KSt.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("80", "KTr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("80", "Sachkonto", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("120", "Beleg-ZKD", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("100", "Bestellnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("50", "Posnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    oRptHeader.gAddItem("150", "Lagerort", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignLeft, "", (int) (wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden));
                    break;
            }

            // Runs after every item is added, so the attribute columns pass through the same
            // translation call as the fixed captions.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oRptHeader;
        }

        /// <summary>
        /// Returns one page of rows. Print mode "2" builds a per-position query and any other mode
        /// builds the per-order summary grouped by OrderID; both use the shared tables and clause.
        /// In detail mode, when the Hauptvarianten column is set to show, the method fills that
        /// text on each fetched row and rewinds the recordset.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;
            string sSql = "";
            string sFields, sFrom;
            string sOrder;
            int lPageSize;
            bool bDetails;
            string sCurrInternal;
            string sReportName;
            bool bHauptvarianten;

            // The base join can gain extra LEFT JOINs below in detail mode. The internal currency
            // code is put into the SELECT as a string literal, so every row carries it.
            sFrom = msGetTables();
            sCurrInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
            sReportName = XmlFunctions.gsGetXMLText(sParams, "Report");

            // This uses the same page-size setting as glGetRptPageCount, so the page numbers the
            // host asks for match the count it was given.
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            bDetails = (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2");
            if (bDetails)
            {
                sFields = "";
                bool bGroupSingle = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));

                // With chkNoGrouping set, the order identity is repeated on every position row.
                // Otherwise rptGroupOrderID carries the OrderID as the group value, which
                // gsGetRptInfoString and goGetRptGroupFooter both read as an OrderID.
                if (bGroupSingle)
                {
                    sFields = sFields + " tdPurchaseOrders.OrderID AS EntityPurchaseOrders, tdPurchaseOrders.OrderNumber, " +
                        " tdPurchaseOrders.BookingDate, " +
                        " tdPurchaseOrders.SupplierID as EntitySuppliers, tdPurchaseOrders.SupplierNumber, " +
                        " tdPurchaseOrders.Matchcode, (SELECT UserName FROM tsDatabaseUsers du WHERE du.UserInitials=tdPurchaseOrders.UserName),";
                }
                else
                {
                    sFields += " tdPurchaseOrders.OrderID as rptGroupOrderID, ";
                }

                // MainVariantsText starts as an empty literal and is overwritten after the fetch.
                // DeliveryDateConfirmed -1 is shown as "x", and the discount is turned into text
                // with " %" appended. The last computed column scales internal turnover by the
                // open share of the position: turnover 500, State1 10, State2 4 and BaseQuantity
                // 10 give 500 * (6 / 10) = 300.
                sFields = sFields + " tdPurchaseOrderPos.ProductID AS EntityProducts, tdPurchaseOrderPos.ProductNumber, " +
                    " tdPurchaseOrderPos.Name1, tdPurchaseOrderPos.Name2, tdProducts.Matchcode, tdProducts.Name1 AS ProductName1, " +
                    " tdProducts.Name2 AS ProductName2, tdProducts.ManufacturerNumber,  '' AS MainVariantsText, " +
                    " tdPurchaseOrderPos.DeliveryDate AS DeliveryDate, " +
                    " (CASE DeliveryDateConfirmed WHEN -1 THEN 'x' ELSE '' END) AS DeliveryDateConfirmed, " +
                    " tdPurchaseOrderPos.DeliveryRequestDate, " +
                    " tdPurchaseOrderPos.CountDeliveryDateChange, " +
                    " tdPurchaseOrderPos.DeliveryDateConfirmationText, " +
                    " tdRepresentatives.RepresentativeNumber, tdPurchaseOrderPos.BaseUnit, tdPurchaseOrderPos.BaseQuantity, " +
                    " tdPurchaseOrderMainPos.State2, tdPurchaseOrderMainPos.State1 - tdPurchaseOrderMainPos.State2, " +
                    " tdPurchaseOrders.CurrUnit, tdPurchaseOrderPos.Price, tdPurchaseOrderPos.PriceUnit, " +
                    " CONVERT(CHAR,tdPurchaseOrderPos.Discount) + ' %', " +
                    " tdPurchaseOrderPos.PriceS+ISNULL(tdPurchaseOrderPos.DiscountS,0) ,"
                    + sCurrInternal.gs2Sql() + " AS InternalCurr " +
                    ",tdPurchaseOrderPos.InternalTurnover * ((tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)/tdPurchaseOrderPos.BaseQuantity)" +
                    "";

                // Each optional column either joins its table and selects the real field, or
                // selects an empty literal under the same alias. Either way the column count and
                // position stay fixed, and the join is skipped when the column is hidden.
                if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, sReportName, "KSt."))
                {
                    sFields += ",cc.CostCenterNumber";
                    // ISNULL lets a position's own cost center override the order's one; the order
                    // value is used only when the position has none. The cost object join below
                    // follows the same rule.
                    sFrom += " LEFT JOIN tdCostCenter cc ON cc.CostCenterID=ISNULL(tdPurchaseOrderPos.CostCenter,tdPurchaseOrders.CostCenter)";
                }
                else
                    sFields += ",'' AS CostCenterNumber";
                if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, sReportName, "KTr."))
                {
                    sFields += ",co.CostObjectiveNumber";
                    sFrom += " LEFT JOIN tdCostObjectives co ON co.CostObjectiveID=ISNULL(tdPurchaseOrderPos.CostObjective,tdPurchaseOrders.CostObjective)";
                }
                else
                    sFields += ",'' AS CostObjectiveNumber";

                if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, sReportName, "Sachkonto"))
                {
                    sFields += ",ia.AccountNumber";
                    sFrom += " LEFT JOIN tdImpersonalAccounts ia ON ia.AccountID=tdPurchaseOrderPos.PurchaseAccountID";
                }
                else
                    sFields += ",'' AS AccountNumber";

                if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, sReportName, "Beleg-ZKD"))
                {
                    sFields += ",pc.ConditionDesc";
                    // The payment condition comes from the order's payment row marked
                    // IsDefault=-1, then from the condition that row points to.
                    sFrom += " LEFT JOIN tdPurchaseOrderPayments popay ON popay.IsDefault=-1 AND popay.OrderID=tdPurchaseOrderPos.OrderID";
                    sFrom += " LEFT JOIN tdPaymentConditions pc ON popay.PaymentCondition=pc.ConditionID";
                }
                else
                    sFields += ",'' AS ConditionDesc";

                sFields += ", tdPurchaseOrderPos.PurchaseNumber";
                sFields += ", tdPurchaseOrderPos.PosNumber";

                // The loop after the fetch reads these two IDs to look up each row's main-variant
                // text.
                sFields += ", tdPurchaseOrders.OrderID as HiddenOrderID, tdPurchaseOrderPos.OrderPosID AS HiddenOrderPosID ";

                // The order's default warehouse (w1) takes precedence over the position's
                // warehouse (w2). The warehouse filter in msGetClause uses the same COALESCE
                // order.
                sFields += ", COALESCE(w1.WarehouseDesc,w2.WarehouseDesc)";

                // The same msGetClause result also feeds glGetRptPageCount and the footer sums, so
                // rows, counts and totals agree.
                sSql = " SELECT " + sFields + " FROM " + sFrom + " WHERE " + msGetClause(oClientInfo, sParams);

                //' order statement                                                          '
                sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
                // "PosDeliveryDate" sorts orders by the earliest delivery date among their
                // still-open positions (Completed1 = 0 and State1 > State2), with OrderNumber
                // breaking ties.
                if (sOrder == "PosDeliveryDate")
                {
                    //' avoid min for dates cause of SQL server bug                              '
                    sSql = sSql + " ORDER BY (SELECT MIN(DeliveryDate) "+
                    " FROM tdPurchaseOrderPos sp2 "+
                    " INNER JOIN tdPurchaseOrderMainPos mp2 ON sp2.MainPosID=mp2.MainPositionID "+
                    " WHERE sp2.OrderID=tdPurchaseOrders.OrderID "+
                    " AND mp2.Completed1=0 AND mp2.State1>mp2.State2), OrderNumber";
                }
                else
                {
                    // A sort value made only of letters, digits, underscores and dots is used as a
                    // column name. For example "tdPurchaseOrders.BookingDate" passes, while
                    // "BookingDate DESC" contains a space and falls back to OrderNumber.
                    if (!Regex.IsMatch(sOrder, @"^[\w.]+$"))
                        sOrder = "OrderNumber";
                    sSql += " ORDER BY " + sOrder;
                    // OrderNumber is added as the second sort key only when it is not already the
                    // first one.
                    if (sOrder != "OrderNumber")
                        sSql += ", OrderNumber";
                }
            }
            else
            {
                // Grouping by OrderID gives one row per order, so every other column is wrapped in
                // MIN or SUM; MIN simply returns the order's own header value. OrderSum and the
                // internal-turnover sum cover only the positions that pass the clause, meaning the
                // open part of the order rather than its full amount.
                sSql = "SELECT tdPurchaseOrders.OrderID AS EntityPurchaseOrders, " +
                    " MIN(tdPurchaseOrders.OrderNumber), " +
                    " MIN(tdPurchaseOrders.ReferenceOrderNumber), " +
                    " MIN(tdPurchaseOrders.ReferenceText), " +
                    " MIN(tdProjects.ProjectNumber), MIN(tdPurchaseOrders.BookingDate), " +
                    " MIN(tdPurchaseOrders.SupplierID) AS EntitySuppliers, MIN(tdPurchaseOrders.SupplierNumber), " +
                    " MIN(tdPurchaseOrders.Matchcode), " +
                    " MIN(tdPurchaseOrders.DeliveryDateConfirmation) as DeliveryDateConfirmation, " +
                    " MIN(tdPurchaseOrders.DeliveryDate) AS DeliveryDate, " +
                    " MIN(tdRepresentatives.RepresentativeNumber), MIN(tdPurchaseOrders.CurrUnit), " +
                    " SUM(tdPurchaseOrderPos.PriceS+ISNULL(tdPurchaseOrderPos.DiscountS,0)) AS OrderSum " +
                    "," + sCurrInternal.gs2Sql()+" AS InternalCurr "+
                    ",SUM(tdPurchaseOrderPos.InternalTurnover * ((tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)/tdPurchaseOrderPos.BaseQuantity)) "+
                    ", MIN(du.UserName) " +
                    ", MIN(ps.StateDesc) " +
                    ", MIN(CONVERT(nvarchar(max),tdPurchaseOrders.MemoText)) " +
                    ", MIN(tdPurchaseOrders.MainReferenceNumber) "+
                    "" + sAttrFieldsPurchaseOrders + "" +
                    " FROM " + sFrom + sAttrTablesPurchaseOrders +
                    " WHERE " + msGetClause(oClientInfo, sParams) +
                    " GROUP BY tdPurchaseOrders.OrderID" + sAttrFieldsPurchaseOrdersGroup;

                //' order statement                                                          '
                sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
                // This matches the detail ordering, except that the final tie-break is
                // MIN(OrderNumber), because ORDER BY in a grouped query may only use aggregates or
                // grouped columns.
                if (sOrder == "PosDeliveryDate")
                {
                    //' avoid min for dates cause of SQL server bug                              '
                    sSql = sSql + " ORDER BY (SELECT MIN(DeliveryDate) "+
                    " FROM tdPurchaseOrderPos sp2 "+
                    " INNER JOIN tdPurchaseOrderMainPos mp2 ON sp2.MainPosID=mp2.MainPositionID "+
                    " WHERE sp2.OrderID=tdPurchaseOrders.OrderID "+
                    " AND mp2.Completed1=0 AND mp2.State1>mp2.State2), MIN(OrderNumber)";
                }
                else
                {
                    if (!Regex.IsMatch(sOrder, @"^[\w.]+$"))
                        sOrder = "OrderNumber";
                    // Example: cboOrder "BookingDate" gives "ORDER BY MIN(BookingDate),
                    // MIN(OrderNumber)"; an empty value becomes "ORDER BY MIN(OrderNumber)" alone.
                    sSql += " ORDER BY MIN(" + sOrder + ")";
                    if (sOrder != "OrderNumber")
                        sSql += ", MIN(OrderNumber)";
                }
            }

            // Reads the same per-report column setting as the header caption "Hauptvarianten".
            bHauptvarianten = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, sReportName, "Hauptvarianten");

            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
            // Only the detail query contains MainVariantsText, HiddenOrderID and HiddenOrderPosID,
            // so the fill runs only when bDetails is true. It makes one lookup per row on the
            // current page, then rewinds so the caller reads from the first row.
            if (!rs.EOF & bDetails & bHauptvarianten)
            {
                while (!rs.EOF)
                {
                    rs[("MainVariantsText")].Value = dorrador.FrontendApp.AspPurchaseTools.PurchaseOrderInfo.gsGetMainVariantsText(oClientInfo, rs[("HiddenOrderID")].lValue, rs[("HiddenOrderPosID")].lValue);
                    rs.MoveNext();
                }

                //'reset recordset                                                           '
                rs.MoveFirst();
            }

            return rs;

        }

        /// <summary>
        /// Passing null as the group value makes the shared builder sum over the whole filtered set
        /// and label it as the grand total.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return moGetRptGroupFooter(oClientInfo, sParams, null);
        }
        /// <summary>
        /// The group value is the OrderID that grsGetRptBody emits as rptGroupOrderID, so the sum
        /// is restricted to that one order.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, Object vntGroupValue)
        {
            return moGetRptGroupFooter(oClientInfo, sParams, vntGroupValue);
        }
        /// <summary>
        /// Sums the open internal turnover over the shared tables and clause, restricted to one
        /// order when vntGroupValue is set. It then lays out blank cells so the caption, the
        /// internal currency code and the formatted sum land under the right header columns for the
        /// current print mode.
        /// </summary>
        private wfIRptInterface.clsRptFooter moGetRptGroupFooter(ClientInfo oClientInfo, string sParams, Object vntGroupValue)
        {
            wfIRptInterface.clsRptFooter oRptFooter;
            Recordset rs;
            string sSql, sCaption;
            string sFrom;
            string sCurrInternal;

            sFrom = msGetTables();
            sCurrInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);

            // This is the same expression as the body's open internal-turnover column, so a group
            // footer equals the sum of that column over the order's rows.
            sSql = "SELECT SUM(tdPurchaseOrderPos.InternalTurnover * ((tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)/tdPurchaseOrderPos.BaseQuantity)) AS OrderSum ";
            sSql += " FROM " + sFrom + " WHERE " + msGetClause(oClientInfo, sParams);

            if (vntGroupValue == null)
            {
                sCaption = "Gesamtsumme";
            }
            else
            {
                // Example: group value 42 appends " AND tdPurchaseOrders.OrderID=42" and switches
                // the caption to "Belegsumme".
                sSql = sSql + " AND tdPurchaseOrders.OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString();
                sCaption = "Belegsumme";
            }

            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            oRptFooter = new wfIRptInterface.clsRptFooter();

            //'assign columns'
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
            {
                //'assign columns'
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                // In mode 1 there are 12 leading cells with the caption seventh. The currency then
                // lands in cell 13, under the second "WKZ", and the sum in cell 14, under "Offen";
                // four more blanks bring the row to 18 cells.
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, sCaption), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
            }
            else
            {
                //'assign columns'
                bool bGroupSingle = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));
                // Five extra blanks when chkNoGrouping is set, one for each order column the
                // header adds. After them come one blank, the caption under "Bezeichnung" and 21
                // blanks, so the currency and sum fall on position columns 24 and 25.
                if (bGroupSingle)
                {
                    oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                    oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                }
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, sCaption), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
            }

            // The sum is in the internal currency, because the summed column is InternalTurnover,
            // so the internal currency code is shown here rather than the order's own currency.
            oRptFooter.gAddItem(sCurrInternal, wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);

            //'assign results'
            oRptFooter.gAddItem(StringFunctions.Format(rs.get_Fields("OrderSum").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);

            // Trailing blanks fill the row to the full column count: four more for mode 1, seven
            // more for mode 2.
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
            {
                //'assign columns'
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
            }
            else
            {
                //'assign columns'
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
                oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRptiAlignRight);
            }

            return oRptFooter;
        }

        /// <summary>
        /// Counts rows in the same unit the body returns (orders in mode 1, positions in mode 2)
        /// and turns the count into pages. Example: 101 rows with page size 50 give (101 - 1) / 50
        /// + 1 = 3 pages, 100 rows give 2, and zero rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            Recordset rs;
            string sSql="";
            int lCount, lPageSize;
            string sFrom;

            sFrom = msGetTables();

            switch (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", ""))
            {
                case "1":
                    // COUNT(DISTINCT) is needed because the joins produce one row per position,
                    // while mode 1 returns one body row per order.
                    sSql = "SELECT COUNT(DISTINCT tdPurchaseOrders.OrderID) FROM " + sFrom + " WHERE ";
                    break;
                case "2":
                    sSql = "SELECT COUNT(DISTINCT tdPurchaseOrderPos.OrderPosID) FROM " + sFrom + " WHERE ";
                    break;
            }

            sSql = sSql + msGetClause(oClientInfo, sParams);
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            lCount = DataTypeFunctions.glCInt(rs.get_Fields(0).Value);
            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return (lCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }

        #endregion

        #region Private methods

        /// <summary>
        /// The FROM clause shared by body, footer and page count. The aliases du, ps, w1 and w2 are
        /// referenced by name in grsGetRptBody and msGetClause, so they must not be renamed here
        /// alone.
        /// </summary>
        private string msGetTables()
        {
                string sTables;
                // The main-position join also requires InitialOrderID to equal the order, so each
                // main position is counted only under the order that created it. The inner joins
                // drop positions that have no main position or no known order type.
                sTables = "tdPurchaseOrders  INNER JOIN tdPurchaseOrderPos ON tdPurchaseOrders.OrderID=tdPurchaseOrderPos.OrderID " + " INNER JOIN tdPurchaseOrderMainPos ON tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID " + " AND tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrders.OrderID " + " INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType " + " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID " + " LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID " + " LEFT JOIN tdProducts ON tdPurchaseOrderPos.ProductID = tdProducts.ProductID " + " LEFT JOIN tsDatabaseUsers du ON tdPurchaseOrders.UserName = du.UserInitials " + " LEFT JOIN tdPurchaseOrderStates ps ON tdPurchaseOrders.ManualOrderState = ps.StateID"+
                " LEFT JOIN tdWarehouses w1 ON w1.WarehouseID=tdPurchaseOrders.DefaultWarehouse " +
                " LEFT JOIN tdWarehouses w2 ON w2.WarehouseID=tdPurchaseOrderPos.WarehouseID";

            return sTables;
        }

        /// <summary>
        /// Starts from a fixed open-order filter: none of the order's completion flags set, order
        /// type StateOutput=1, main position not completed with State1 &gt; State2, and
        /// BaseQuantity &gt; 0. It then ANDs on the optional filters from sParams, the division and
        /// the entity permissions, and finally lets "ReportClause" event handlers replace the whole
        /// clause.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sKey;
            string sValue;

            //' first part of query equal between PO and IPO                             '
            sClause = "(tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) " + " AND tdPurchaseOrders.Completed=0 AND tdPurchaseOrders.OrderCompleted1=0 AND tdPurchaseOrders.OrderCompleted=0 " + " AND tdPurchaseOrderTypes.StateOutput=1 " + " AND tdPurchaseOrderMainPos.State1>tdPurchaseOrderMainPos.State2 " + " AND tdPurchaseOrderMainPos.Completed1 = 0 " + " AND tdPurchaseOrderPos.BaseQuantity>0";

            //'Suppliers'
            sKey = "txtSupplierFromExt:tdPurchaseOrders.SupplierNumber>='$1';txtSupplierToExt:tdPurchaseOrders.SupplierNumber<='$1'";

            // The key string pairs each parameter name with a comparison in which $1 stands for
            // the parameter's value. Here the two entries give a from/to range on SupplierNumber.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sKey, sParams));

            //'Supplier Groups'
            sValue = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            // Without chkSupplierSubGroups the group must match exactly. With it, every group
            // whose tree value starts with the chosen group's tree value is accepted, and the
            // filter falls back to an exact match when that tree value is empty.
            if (sValue.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sValue.gs2Sql());
                else
                {
                    string sTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sValue.gs2Sql());
                    if (sTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sValue.gs2Sql());
                }
            }

            // Product filters and the position-type restriction apply only in mode 2. In mode 1,
            // rows, totals and the count are not narrowed by product.
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
            {
                //' only trading goods and materials                                         '
                sClause += " AND (tdPurchaseOrderPos.PosType=1 OR tdPurchaseOrderPos.PosType=2)";

                //'Products'
                sKey = "txtProductFromExt:tdPurchaseOrderPos.ProductNumber>='$1';txtProductToExt:tdPurchaseOrderPos.ProductNumber<='$1'";

                sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sKey, sParams));

                //'Product Groups'
                sValue = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
                if (sValue.bIsNotNullOrEmpty())
                {
                    if (XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sValue.gs2Sql());
                    else
                    {
                        string sTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sValue.gs2Sql());
                        if (sTree.bIsNotNullOrEmpty())
                            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
                        else
                            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sValue.gs2Sql());
                    }
                }
            }

            //' Order Date Clause                                                         '
            string bookingDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
            string bookingDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");

            // Each bound is added only when its text parses as a date, so a blank From or To
            // leaves that side of the range open.
            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate>=" + DataTools.gsDate2Sql(bookingDateFrom), DataTypeFunctions.IsDate(bookingDateFrom));
            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate<=" + DataTools.gsDate2Sql(bookingDateTo), DataTypeFunctions.IsDate(bookingDateTo));

            //' Delivery Date Clause                                                      '
            string deliveryDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDateFrom", "");
            string deliveryDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDateTo", "");

            // Mode 1 filters on the order header's delivery date, while mode 2 filters on each
            // position's own delivery date.
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
            {
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DeliveryDate>=" + DataTools.gsDate2Sql(deliveryDateFrom), DataTypeFunctions.IsDate(deliveryDateFrom));
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DeliveryDate<=" + DataTools.gsDate2Sql(deliveryDateTo), DataTypeFunctions.IsDate(deliveryDateTo));
            }
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
            {
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.DeliveryDate>=" + DataTools.gsDate2Sql(deliveryDateFrom), DataTypeFunctions.IsDate(deliveryDateFrom));
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.DeliveryDate<=" + DataTools.gsDate2Sql(deliveryDateTo), DataTypeFunctions.IsDate(deliveryDateTo));
            }

            // Project and representative ranges are applied only for users with the "WWS" edition,
            // the same edition that adds the project to the group title.
            if (Editions.gbCheckUserEditions(oClientInfo, "WWS"))
            {
                //'Projects'
                sKey = "txtProjectFromExt:tdProjects.ProjectNumber>='$1';txtProjectToExt:tdProjects.ProjectNumber<='$1';" + 

                    //'Representatives'
                    "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber>='$1';txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber<='$1'";

                sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sKey, sParams));
            }

            //'Warehouse'
            int lWarehouse = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtWarehouse", ""));

            // A warehouse value of 0, which is what an empty field converts to, applies no
            // warehouse filter. Without chkWithSubWarehouses the effective warehouse must match
            // exactly.
            if (lWarehouse != 0)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkWithSubWarehouses", "").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "COALESCE(w1.WarehouseID,w2.WarehouseID)=" + lWarehouse.ToString());
                }
                else
                {
                    bool bok = false;

                    // A warehouse with no parent (0) or that is its own parent counts as a
                    // top-level one, so its whole subtree is matched through MainParentID without
                    // walking the tree.
                    int parentWH = DataMethods.glGetDBValue(oClientInfo, "ParentID", "tdWarehouses", "WarehouseID=" + lWarehouse.ToString());
                    if (parentWH == 0 || parentWH == lWarehouse)
                    {
                        // Matches the top-level warehouse itself or any warehouse whose
                        // MainParentID points to it, again preferring the order's warehouse over
                        // the position's.
                        sClause = DataTools.gsClauseAnd(sClause, "(COALESCE(w1.WarehouseID,w2.WarehouseID)=" + lWarehouse.ToString() + 
                            " OR COALESCE(w1.MainParentID,w2.MainParentID)=" + lWarehouse.ToString() + ")");
                        bok = true;
                    }

                    if (!bok)
                    {
                        // For a non-top-level warehouse, the list holds the warehouse and all its
                        // descendants in depth-first order. Example: warehouse 5 with children 7
                        // and 8, where 7 has child 12, gives "5,7,12,8".
                        FastString osVal = new FastString();
                        osVal.bAppend(lWarehouse);

                        mGetSubWarehouses(oClientInfo, lWarehouse, osVal);

                        //'check for empty tree'
                        if (osVal.sString.bIsNullOrEmpty())
                            osVal.bAppend("-9999");

                        // The list string goes through gsHandleINStatementInt under the key
                        // "RptPurchaseOpenOffers", and the result is placed inside IN (...).
                        string allowedWH = DataTools.gsHandleINStatementInt(oClientInfo, "RptPurchaseOpenOffers", osVal.sString);

                        sClause = DataTools.gsClauseAnd(sClause, "COALESCE(w1.WarehouseID,w2.WarehouseID) in (" + allowedWH + ")");
                    }
                }
            }

            //'Division Nr'
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            //'Attributes'
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));

            //'User'
            string userNameVal = XmlFunctions.gsGetXMLText(sParams, "txtUserName", "");
            // tdPurchaseOrders.Username is the value joined to tsDatabaseUsers.UserInitials
            // elsewhere in this class, so txtUserName must carry initials, not a full user name.
            if (userNameVal.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.Username = " + userNameVal.gs2Sql());

            //'Permissions'
            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders");
            // The permission clause is ANDed in last among the built-in filters, so every filter
            // above is narrowed further by what the user may see.
            if (sPermClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sPermClause);

            // Handlers receive both the raw parameters and the finished clause under the report
            // name, and whatever they leave in "Clause" becomes the returned clause.
            DynamicObject dynParams = new DynamicObject();
            dynParams.set_Prop("Params", sParams);
            dynParams.set_Prop("Clause", sClause);
            string sReportName = XmlFunctions.gsGetXMLText(sParams, "Report");
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReportName, "", dynParams);
            sClause = dynParams.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// Walks the warehouse tree depth-first through ParentID and appends ",id" for every
        /// descendant to osVal. Each child is followed by its own subtree before the next sibling
        /// is read.
        /// </summary>
        private void mGetSubWarehouses(ClientInfo oClientInfo, int lWarehouse, FastString osVal)
        {
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "ParentID=" + lWarehouse.ToString());
            while (!rs.EOF)
            {
                osVal.bAppend("," + rs[0].lValue.ToString());

                mGetSubWarehouses(oClientInfo, rs[0].lValue, osVal);

                rs.MoveNext();
            }
        }

        #endregion

        #region Variables

        /// <summary>
        /// These three strings are filled by reference in goGetRptHeader for mode 1 and appended to
        /// the summary SELECT, FROM and GROUP BY in grsGetRptBody. They stay empty, and add nothing
        /// to the query, until the header has been built on this instance.
        /// </summary>
        private string sAttrFieldsPurchaseOrders = "";
        private string sAttrFieldsPurchaseOrdersGroup = "";
        private string sAttrTablesPurchaseOrders = "";

        #endregion
    }
}
