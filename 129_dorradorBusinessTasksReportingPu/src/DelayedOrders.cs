/*
 * Builds a paged report of purchase-order positions on open orders whose main position still has a
 * remaining quantity (State1 greater than State2), filtered by the report parameters read from the
 * sParams XML. The header defines the columns and, as a side effect, fills the attribute field and
 * table fragments that the body query and the footers later splice in, so it must run on the same
 * instance before them. Body, footers and page count all build their WHERE part through
 * msGetClause, so totals and page numbers match the rows listed. Turnover is converted row by row
 * into the currency chosen in cboCurrency, while remaining values are scaled inside SQL by the
 * factor from msGetCurrencyMultiplier. Users with the WWS edition get extra joins, columns and
 * range filters.
 */
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using System;
using dorrador.FrontendApp.AspPurchaseTools;
using System.Data;
using Main = dorrador.Sys.Main;
using Xml = dorrador.Sys.Xml;
using Tools = dorrador.Sys.Tools;
using Permissions = dorrador.Sys.Permissions;
using Data = dorrador.Sys.Data;
using Enums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    
    /// <summary>
    /// Apart from the attribute fragments below, every method recomputes its state from oClientInfo
    /// and sParams on each call.
    /// </summary>
    public class DelayedOrders:IRptInterface
    {
        
        private const string csReportName = "PurchaseOrdersDelayedOrders";
        
        /// <summary>
        /// Produces the report title from the translated base caption, the chosen currency and,
        /// when one is found, that currency's rate text for the current period.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRet = Main.Dictionary.gsTranslate(oClientInfo, "Bestellungen mit Lieferverzug");
            string sCurrency = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sRate = Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            // With currency EUR and an empty rate text the result reads "<title> (in EUR)". A rate
            // text adds " - <Kurs>: <rate>" before the closing bracket.
            sRet = sRet + " (" + Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sRate.bIsNotNullOrEmpty())
                sRet = sRet + " - " + Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
            sRet = sRet + ")";
            // The assembled string, already holding translated parts, goes through gsTranslate
            // once more before it is returned.
            return Main.Dictionary.gsTranslate(oClientInfo, sRet);
        }
        
        /// <summary>
        /// Only the group title is answered. Every other info-string kind returns an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, Enums.wfEnumRptInfoStrings nInfoString)
        {
            Recordset oRec;
            string sSql;
            string sRet;
            bool bWWSAllowed;
            // The edition check decides how rich the title is. Without WWS only the booking date,
            // order number and supplier are shown.
            bWWSAllowed = Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS");
            if (nInfoString == Enums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                if (bWWSAllowed)
                {
                    sSql = "SELECT po.BookingDate, po.OrderTypeDesc, po.OrderNumber, po.SupplierNumber, po.Matchcode, p.ProjectNumber, r.RepresentativeNumber ";
                    sSql = sSql + ", po.DeliveryDate, du.UserName ";
                    sSql = sSql + " FROM tdPurchaseOrders po ";
                    sSql = sSql + " LEFT JOIN tdProjects p ON po.ProjectID=p.ProjectID ";
                    sSql = sSql + " LEFT JOIN tdRepresentatives r ON po.RepresentativeID=r.RepresentativeID ";
                    sSql = sSql + " LEFT JOIN tsDatabaseUsers du ON po.UserName=du.UserInitials";
                    // RptGroupValue is parsed to an integer before it goes into the SQL, so the
                    // value is used as a numeric OrderID. The recordset is read as if exactly one
                    // order matches.
                    sSql = sSql + " WHERE OrderID=" + Tools.DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                    oRec = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                    sRet = oRec.get_Fields("BookingDate").sValue + "; " + oRec.get_Fields("OrderTypeDesc").sValue + " " + oRec.get_Fields("OrderNumber").sValue + "; ";
                    sRet = sRet + oRec.get_Fields("SupplierNumber").sValue + " - " + oRec.get_Fields("Matchcode").sValue;
                    // Project and representative come from LEFT JOINs. Each part is appended only
                    // when its joined value is not DBNull, so orders without them get no empty
                    // brackets.
                    if (!Tools.DataTypeFunctions.IsDBNull(oRec.get_Fields("ProjectNumber").Value))
                        sRet = sRet + " (" + Main.Dictionary.gsTranslate(oClientInfo, "Projektnr.") + " " + oRec.get_Fields("ProjectNumber").sValue + ")";
                    if (!Tools.DataTypeFunctions.IsDBNull(oRec.get_Fields("RepresentativeNumber").Value))
                        sRet = sRet + " (" + Main.Dictionary.gsTranslate(oClientInfo, "Vertreternr.") + " " + oRec.get_Fields("RepresentativeNumber").sValue + ")";
                    // The delivery date is taken from the order header here, not from a position,
                    // and is printed in the short date format of the running culture.
                    sRet = sRet + "; " + Main.Dictionary.gsTranslate(oClientInfo, "Beleg-Liefertermin") + ": " + oRec.get_Item("DeliveryDate").dtValue.ToShortDateString();
                    sRet = sRet + "; " + Main.Dictionary.gsTranslate(oClientInfo, "Bearbeiter") + ": " + oRec.get_Item("UserName").sValue;
                }
                else
                {
                    sSql = "SELECT BookingDate, OrderNumber, SupplierNumber, Matchcode FROM tdPurchaseOrders WHERE OrderID=" + Tools.DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
                    oRec = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                    sRet = oRec.get_Fields("BookingDate").sValue + "; " + oRec.get_Fields("OrderNumber").sValue + "; " + oRec.get_Fields("SupplierNumber").sValue + " - " + oRec.get_Fields("Matchcode").sValue;
                }
                // Both branches prefix the text with the literal "$EntityPurchaseOrders$" marker.
                return "$EntityPurchaseOrders$" + sRet;
            }
            else
                return "";
        }
        
        /// <summary>
        /// When chkNoGrouping is set, four order-level columns are added in front. These match the
        /// order and supplier fields the body selects in that mode and the four extra blank cells
        /// the footer adds.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;
            bool bNoGrouping = Tools.DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));
            oRptHeader = new clsRptHeader();
            if (bNoGrouping)
            {
                oRptHeader.gAddItem("50", "Belegnr.", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
                oRptHeader.gAddItem("50", "Lieferant", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
                oRptHeader.gAddItem("150", "Kurzbezeichnung", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
                oRptHeader.gAddItem("120", "Bearbeiter", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            }
            // The 16 columns from here on are always present. The footer mirrors them: 12 blank
            // cells, then the label, currency, turnover sum and remainder sum, which fall under
            // the last four columns.
            oRptHeader.gAddItem("40", "Posnr.", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("50", "Artikelnr.", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
            oRptHeader.gAddItem("*", "Bezeichnung", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
            oRptHeader.gAddItem("150", "Bezeichnung (Zusatz)", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("40", "Herstellernr.", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("60", "Bestellnr.", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("120", "Beleg-Name1", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("120", "Beleg-Name2", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("250", "Hauptvarianten", Enums.wfEnumAligns.wfTabStrLeft, "", 512);
            oRptHeader.gAddItem("50", "Liefertermin", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
            oRptHeader.gAddItem("30", "ME", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
            oRptHeader.gAddItem("50", "Bestellmenge", Enums.wfEnumAligns.wfTabStrRight, "", 0);
            oRptHeader.gAddItem("50", "Restmenge offen", Enums.wfEnumAligns.wfTabStrRight, "", 0);
            oRptHeader.gAddItem("30", "WKZ", Enums.wfEnumAligns.wfTabStrLeft, "", 0);
            oRptHeader.gAddItem("50", "Bestellwert", Enums.wfEnumAligns.wfTabStrRight, "", 0);
            oRptHeader.gAddItem("50", "Restwert offen", Enums.wfEnumAligns.wfTabStrRight, "", 0);
            // Both calls add attribute columns to the header and write SQL fragments into the four
            // fields below through ref. grsGetRptBody and moGetRptFooters read these fields, so
            // they see attribute columns only after this method has run on the same instance.
            ReportingTools.gAddAttributeColumns(oClientInfo, 4000, oRptHeader, true, "tdPurchaseOrders.OrderID", ref sAttrFieldsPurchaseOrders, ref sAttrTablesPurchaseOrders);
            ReportingTools.gAddAttributeColumns(oClientInfo, 4100, oRptHeader, true, "tdPurchaseOrderPos.OrderPosID", ref sAttrFieldsPurchaseOrdersPos, ref sAttrTablesPurchaseOrdersPos);
            // The descriptions are passed in as dictionary keys and are translated in one step
            // once all columns, attributes included, are in place.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }
        /// <summary>
        /// These hold the attribute field list and the join text produced by goGetRptHeader. They
        /// start empty, so a body built before any header call selects no attribute columns.
        /// </summary>
        private string sAttrFieldsPurchaseOrders = "";
        private string sAttrTablesPurchaseOrders = "";
        private string sAttrFieldsPurchaseOrdersPos = "";
        private string sAttrTablesPurchaseOrdersPos = "";
        
        /// <summary>
        /// Returns one page of position rows. The SQL selects the visible columns in header order
        /// plus hidden helper fields, and the loop then adjusts currency, quantity unit and
        /// main-variant text in the recordset before it is handed back.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRet;
            string sSql;
            string sOrder;
            string sCurrency;
            int lPageSize;
            double dCurrTurnover;
            string sMultiplier;
            decimal dMenge;
            bool bShowMainVariants;
            dMenge = 0M;
            bool bNoGrouping = Tools.DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));
            lPageSize = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sCurrency = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // An empty multiplier leaves the remainder in the internal currency. Otherwise a text
            // such as "*1.1" is appended to the TurnoverRem1 expression below.
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            if (Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS"))
            {
                sSql = "SELECT ";
                // In ungrouped mode the order, supplier and user columns appear on each row. In
                // grouped mode only the order ID is selected, under the alias rptGroupOrderID.
                if (bNoGrouping)
                    sSql = sSql + " tdPurchaseOrders.OrderID as EntityPurchaseOrders,  tdPurchaseOrders.OrderNumber,  tdPurchaseOrders.SupplierID as EntitySuppliers, tdPurchaseOrders.SupplierNumber,  tdPurchaseOrders.Matchcode  ,du.UserName ";
                else
                    sSql = sSql + " tdPurchaseOrders.OrderID as rptGroupOrderID ";
                sSql = sSql + " , tdPurchaseOrderPos.PosNumber ";
                sSql = sSql + " , tdPurchaseOrderPos.ProductID AS EntityProducts, tdPurchaseOrderPos.ProductNumber, tdPurchaseOrderPos.Name1 AS ProductName, ";
                sSql = sSql + " tdPurchaseOrderPos.Name2 AS ProductName2,  tdProducts.ManufacturerNumber,  tdPurchaseOrderPos.PurchaseNumber, ";
                sSql = sSql + "tdPurchaseOrderPos.Name1, tdPurchaseOrderPos.Name2, " + "\'\'" + " AS MainVariantsText, ";
                sSql = sSql + " tdPurchaseOrderPos.DeliveryDate, tdPurchaseOrderPos.Unit, tdPurchaseOrderPos.Quantity, (tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2) AS QuantityRem1, ";
                sSql = sSql + "tdPurchaseOrders.CurrUnit, tdPurchaseOrderPos.Turnover, ";
                // The remaining value is the open quantity times the internal turnover per base
                // quantity. For example, State1=10, State2=4, InternalTurnover=120 and
                // BaseQuantity=10 give 6*120/10 = 72, then times the multiplier. The clause
                // filters BaseQuantity<>0, which this division relies on.
                sSql = sSql + "(tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity" + sMultiplier + " AS TurnoverRem1, ";
                sSql = sSql + " tdPurchaseOrders.CurrRate AS hiddenCurrRate, tdPurchaseOrders.BookingDate AS hiddenBookingDate, ";
                sSql = sSql + " tdPurchaseOrderPos.BaseUnit AS hiddenBaseUnit ";
                // The attribute fragments are inserted between the visible columns and the hidden
                // ID fields, matching the attribute columns the header placed after the fixed
                // ones.
                sSql = sSql + sAttrFieldsPurchaseOrders + sAttrFieldsPurchaseOrdersPos + ", tdPurchaseOrders.OrderID as HiddenOrderID,";
                sSql = sSql + " tdPurchaseOrderPos.OrderPosID AS HiddenOrderPosID ";
                sSql = sSql + " FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON (tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) ";
                sSql = sSql + " AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID) LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID ";
                sSql = sSql + " LEFT JOIN tdProducts ON tdPurchaseOrderPos.ProductID=tdProducts.ProductID ";
                sSql = sSql + " LEFT JOIN tsDatabaseUsers du ON tdPurchaseOrders.UserName = du.UserInitials ";
                // The attribute join text from goGetRptHeader goes after the fixed joins and
                // before WHERE.
                sSql = sSql + sAttrTablesPurchaseOrders + sAttrTablesPurchaseOrdersPos;
                sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);
            }
            else
            {
                // Without WWS the query uses implicit joins with the join conditions in WHERE, and
                // it has no project, representative, product or user tables. This is why
                // msGetClause adds project and representative ranges only for WWS.
                sSql = "SELECT tdPurchaseOrders.OrderID as rptGroupOrderID, tdPurchaseOrderPos.ProductID AS EntityProducts, tdPurchaseOrderPos.ProductNumber, tdPurchaseOrderPos.Name1 AS ProductName ," + "tdPurchaseOrderPos.Name2 AS ProductName2, tdPurchaseOrderPos.DeliveryDate, tdPurchaseOrderPos.Unit, tdPurchaseOrderPos.BaseQuantity,";
                sSql = sSql + "(tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2) AS QuantityRem1, tdPurchaseOrders.CurrUnit, ";
                sSql = sSql + "tdPurchaseOrderPos.Turnover, ";
                sSql = sSql + "(tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity" + sMultiplier + " AS TurnoverRem1, ";
                sSql = sSql + "tdPurchaseOrders.CurrRate AS hiddenCurrRate, tdPurchaseOrders.BookingDate AS hiddenBookingDate";
                // The fields the loop below reads from every row.
                sSql = sSql + ", tdPurchaseOrderPos.BaseUnit AS hiddenBaseUnit, '' AS MainVariantsText, tdPurchaseOrders.OrderID AS HiddenOrderID, tdPurchaseOrderPos.OrderPosID AS HiddenOrderPosID";
                sSql = sSql + " FROM tdPurchaseOrders, tdPurchaseOrderPos, tdPurchaseOrderMainPos WHERE (tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) AND " + msGetClause(oClientInfo, sParams);
            }
            sOrder = Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text from cboOrder is spliced into the SQL as is, so it first goes through
            // msGetSafeOrder.
            sOrder = msGetSafeOrder(sOrder);
            sSql = sSql + " ORDER BY " + sOrder;
            // OrderID is added as a final tie-breaker so that positions of different orders with
            // equal sort keys are not mixed. If the sort is already OrderNumber, it is not
            // repeated.
            if (sOrder == "OrderNumber")
                sSql = sSql + ", tdPurchaseOrders.OrderID";
            else
                sSql = sSql + ", OrderNumber, tdPurchaseOrders.OrderID";
            string sReport;
            sReport = Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // The main-variant lookup runs once per row. It is skipped entirely when the report
            // setting hides the "Hauptvarianten" column, whose default is shown.
            bShowMainVariants = ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Hauptvarianten", true);
            // Only the requested page is fetched, using the same page size that glGetRptPageCount
            // divides by.
            oRet = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
            while (!oRet.EOF)
            {
                // Rows in another currency get their Turnover converted with the order's own rate,
                // or rate 0 when none is stored, and its booking date. CurrUnit is then
                // overwritten so the row shows the target currency.
                if (oRet.get_Fields("CurrUnit").sValue != sCurrency)
                {
                    if (Tools.DataTypeFunctions.IsDBNull(oRet.get_Fields("hiddenCurrRate").Value))
                        dCurrTurnover = 0;
                    else
                        dCurrTurnover = oRet.get_Fields("hiddenCurrRate").dValue;
                    if (!Tools.DataTypeFunctions.IsDBNull(oRet.get_Fields("Turnover").Value))
                        oRet.get_Fields("Turnover").Value = Main.Currencies.gcCurrConvert(oClientInfo, oRet.get_Fields("Turnover").cValue, oRet.get_Fields("hiddenBookingDate").dtValue, oRet.get_Fields("CurrUnit").sValue, dCurrTurnover, sCurrency, 0, true);
                    oRet.get_Fields("CurrUnit").Value = sCurrency;
                }
                // When the position unit differs from its base unit, the remaining quantity is
                // passed through the unit conversion and the result written back from dMenge. Rows
                // already in the base unit keep the SQL value.
                if (oRet.get_Item("Unit").sValue != oRet.get_Item("hiddenBaseUnit").sValue)
                {
                    Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo, oRet.get_Item("QuantityRem1").cValue, oRet.get_Item("Unit").sValue, oRet.get_Item("EntityProducts").lValue, ref dMenge);
                    oRet.get_Item("QuantityRem1").Value = dMenge;
                }
                if (bShowMainVariants)
                {
                    // This fills the empty MainVariantsText placeholder that the SQL selected as a
                    // literal, using the hidden order and position IDs.
                    oRet.get_Item("MainVariantsText").Value = PurchaseOrderInfo.gsGetMainVariantsText(oClientInfo, oRet.get_Item("HiddenOrderID").lValue, oRet.get_Item("HiddenOrderPosID").lValue);
                }
                oRet.MoveNext();
            }
            // The recordset is returned after the loop has moved to its end, carrying the edited
            // values.
            return oRet;
        }
        
        /// <summary>
        /// Returns the sort text unchanged only if it contains nothing but letters, digits,
        /// underscore, dot, comma and space. Any other character, and null, empty or blank input,
        /// falls back to OrderNumber.
        /// </summary>
        private string msGetSafeOrder(string sOrder)
        {
            if (string.IsNullOrWhiteSpace(sOrder))
                return "OrderNumber";
            foreach (char ch in sOrder)
            {
                // For example, "OrderNumber DESC" and "tdPurchaseOrders.BookingDate, OrderNumber"
                // pass, while any text containing a semicolon, quote or bracket is rejected as a
                // whole.
                if (!char.IsLetterOrDigit(ch) && ch != '_' && ch != '.' && ch != ',' && ch != ' ')
                    return "OrderNumber";
            }
            return sOrder;
        }
        
        /// <summary>
        /// The report-level footer passes an empty group value, so it sums over all matching rows
        /// and is labelled as the grand total. sRepeatParam is not touched.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return moGetRptFooters(oClientInfo, sParams, "");
        }
        
        /// <summary>
        /// The group footer passes the group value, which moGetRptFooters turns into an OrderID
        /// filter.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return moGetRptFooters(oClientInfo, sParams, vntGroupValue);
        }
        
        /// <summary>
        /// Builds one footer row. The SQL returns partial sums, and this method adds them up:
        /// turnover is converted per row into the target currency, and remainders are summed as
        /// they come because the multiplier is already applied in SQL.
        /// </summary>
        private clsRptFooter moGetRptFooters(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            clsRptFooter oRet;
            Recordset oRec;
            string sSql;
            string sCurrency;
            string sMultiplier;
            bool bWWSAllowed;
            double dCurrTurnover;
            decimal dSumTurnover;
            decimal dSumRemainder;
            dSumTurnover = 0M;
            dSumRemainder = 0M;
            bool bNoGrouping = Tools.DataTypeFunctions.gbCBool(Xml.XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));
            sCurrency = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            bWWSAllowed = Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS");
            sSql = "SELECT SUM(tdPurchaseOrderPos.Turnover) AS Turnover, ";
            // Here the multiplier follows SUM(...), so it scales each grouped sum, not each
            // position.
            sSql = sSql + " tdPurchaseOrders.CurrUnit, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate, SUM((tdPurchaseOrderMainPos.State1-tdPurchaseOrderMainPos.State2)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity)" + sMultiplier + " AS Remainder1";
            if (bWWSAllowed)
                sSql = sSql + " FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON (tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID) LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID WHERE " + msGetClause(oClientInfo, sParams);
            else
                sSql = sSql + " FROM tdPurchaseOrders, tdPurchaseOrderPos, tdPurchaseOrderMainPos WHERE (tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) AND " + msGetClause(oClientInfo, sParams);
            // A non-empty group value restricts the sums to one order. It is parsed to an integer
            // like RptGroupValue in the title.
            if (Tools.DataTypeFunctions.gsCStr(vntGroupValue).bIsNotNullOrEmpty())
                sSql = sSql + " AND tdPurchaseOrders.OrderID=" + Tools.DataTypeFunctions.glCInt(vntGroupValue);
            // Grouping by order, currency, rate and booking date keeps each result row in a single
            // currency with a single rate and date, which the per-row conversion below needs.
            sSql = sSql + " GROUP BY tdPurchaseOrderPos.Turnover, tdPurchaseOrders.CurrUnit, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderID";
            oRec = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            while (!oRec.EOF)
            {
                // The remainder is added even when Turnover is DBNull. Only the turnover sum skips
                // such rows.
                dSumRemainder = dSumRemainder + oRec.get_Item("Remainder1").cValue;
                if (!Tools.DataTypeFunctions.IsDBNull(oRec.get_Fields("Turnover").Value))
                {
                    if (oRec.get_Fields("CurrUnit").sValue == sCurrency)
                        dSumTurnover = dSumTurnover + oRec.get_Fields("Turnover").cValue;
                    else
                    {
                        // A missing order rate is passed to the conversion as 0, the same as in
                        // the body loop.
                        if (Tools.DataTypeFunctions.IsDBNull(oRec.get_Fields("CurrRate").Value))
                            dCurrTurnover = 0;
                        else
                            dCurrTurnover = oRec.get_Fields("CurrRate").dValue;
                        dSumTurnover = dSumTurnover + Main.Currencies.gcCurrConvert(oClientInfo, oRec.get_Fields("Turnover").cValue, oRec.get_Fields("BookingDate").dtValue, oRec.get_Fields("CurrUnit").sValue, dCurrTurnover, sCurrency, 0, true);
                    }
                }
                oRec.MoveNext();
            }
            oRet = new clsRptFooter();
            // The four leading blanks mirror the extra ungrouped header columns, so the totals
            // line up under their columns in both modes.
            if (bNoGrouping)
            {
                oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
                oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
                oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
                oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            }
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem(string.Empty, Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
            string sTmp;
            // An empty group value means the grand total, and any order value means a per-order
            // total. Both label keys are translated before display.
            if (Tools.DataTypeFunctions.gsCStr(vntGroupValue).bIsNullOrEmpty())
                sTmp = "Gesamtsumme";
            else
                sTmp = "Belegsumme";
            oRet.gAddItem(Main.Dictionary.gsTranslate(oClientInfo, sTmp), Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem(sCurrency, Enums.wfEnumAligns.wfTabStrLeft, "");
            // Both sums are formatted with thousands separators and two decimals, for example
            // 1234.5 becomes "1,234.50" under an invariant-style culture.
            oRet.gAddItem(Tools.StringFunctions.Format(dSumTurnover, "#,##0.00"), Enums.wfEnumAligns.wfTabStrRight, "");
            oRet.gAddItem(Tools.StringFunctions.Format(dSumRemainder, "#,##0.00"), Enums.wfEnumAligns.wfTabStrRight, "");
            if (sAttrFieldsPurchaseOrders.Length > 0)
            {
                // Splitting on the prefix yields one more piece than the prefix has occurrences. A
                // field list holding "av4000.Attr_" twice gives three pieces and so two blank
                // cells, one per attribute column the header added with 4000.
                for (int I = 1; I <= (sAttrFieldsPurchaseOrders.Split(new string[] { "av4000.Attr_" }, System.StringSplitOptions.None).Length - 1); I++)
                {
                    oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
                }
            }
            if (sAttrFieldsPurchaseOrdersPos.Length > 0)
            {
                // The same count is done for the position attributes using the "av4100.Attr_"
                // prefix, which pairs with the 4100 call in goGetRptHeader.
                for (int I = 1; I <= (sAttrFieldsPurchaseOrdersPos.Split(new string[] { "av4100.Attr_" }, System.StringSplitOptions.None).Length - 1); I++)
                {
                    oRet.gAddItem("", Enums.wfEnumAligns.wfTabStrRight, "");
                }
            }
            return oRet;
        }
        
        /// <summary>
        /// Counts distinct positions matching the shared clause and turns that count into a number
        /// of pages. sInfoText is not set.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            Recordset oRec;
            string sSql;
            bool bWWSAllowed;
            bWWSAllowed = Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS");
            if (bWWSAllowed)
            {
                sSql = "SELECT COUNT(DISTINCT tdPurchaseOrderPos.OrderPosID) FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON (tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID) LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID WHERE ";
            }
            else
            {
                sSql = "SELECT COUNT(DISTINCT tdPurchaseOrderPos.OrderPosID)";
                sSql = sSql + " FROM tdPurchaseOrders, tdPurchaseOrderPos, tdPurchaseOrderMainPos WHERE (tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) AND ";
            }
            sSql = sSql + msGetClause(oClientInfo, sParams);
            oRec = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            // The first column of the single result row holds the count, and it is parsed to an
            // integer.
            int lCnt = Tools.DataTypeFunctions.glCInt(oRec.get_Fields(0).Value);
            if (lCnt > 0)
            {
                int lPageSize = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // This is ceiling division. With a page size of 50, 100 rows give (99/50)+1 = 2
                // pages and 101 rows give (100/50)+1 = 3. A count of zero returns 0 pages.
                return ((lCnt - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
        }
        
        /// <summary>
        /// Builds the WHERE text shared by body, footers and page count. It starts from fixed
        /// conditions, ANDs in each parameter that is set, and finally lets event handlers replace
        /// the result.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sTemp;
            string sGroup;
            string sDate;
            Tools.DynamicObject oPar;
            // Fixed rules: the order is not completed, the position has a non-zero base quantity,
            // and the main position still has open quantity and is not marked Completed1.
            sClause = "tdPurchaseOrders.Completed=0 AND tdPurchaseOrderPos.BaseQuantity<>0";
            sClause = sClause + " AND tdPurchaseOrderMainPos.State1>tdPurchaseOrderMainPos.State2 AND tdPurchaseOrderMainPos.Completed1=0";
            sDate = Xml.XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDate", "");
            // The delivery-date bound is built from txtDeliveryDate, and IsDate of that text is
            // passed to gsClauseAnd as its flag.
            sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.DeliveryDate<=" + Data.DataTools.gsDate2Sql(sDate), Tools.DataTypeFunctions.IsDate(sDate));
            // Each entry maps a parameter name to a condition in which $1 stands for the parameter
            // value. Entries are separated by semicolons, and gsBuildClauseFromXML builds the
            // clause from the entries whose parameters are set.
            sTemp = "txtSupplierFromExt:tdPurchaseOrders.SupplierNumber>=\'$1\';";
            sTemp = sTemp + "txtSupplierToExt:tdPurchaseOrders.SupplierNumber<=\'$1\'";
            sClause = Data.DataTools.gsClauseAnd(sClause, Xml.XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));
            sGroup = Xml.XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (sGroup.bIsNotNullOrEmpty())
            {
                // Without chkSupplierSubGroups only the exact group matches. With it, the group's
                // tree path is looked up and every group whose tree path starts with it is matched
                // through LIKE 'path%'.
                if (Xml.XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups", "").bIsNullOrEmpty())
                    sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sGroup.gs2Sql());
                else
                {
                    sTemp = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sGroup.gs2Sql(), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sTemp.bIsNotNullOrEmpty())
                        sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sTemp + "%").gs2Sql() + ")");
                    else
                        sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sGroup.gs2Sql());
                }
            }
            // Product number ranges and product groups follow the same pattern as the supplier
            // filters above, applied to position columns.
            sTemp = "txtProductFromExt:tdPurchaseOrderPos.ProductNumber>=\'$1\';";
            sTemp = sTemp + "txtProductToExt:tdPurchaseOrderPos.ProductNumber<=\'$1\'";
            sClause = Data.DataTools.gsClauseAnd(sClause, Xml.XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));
            sGroup = Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sGroup.bIsNotNullOrEmpty())
            {
                if (Xml.XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
                    sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sGroup.gs2Sql());
                else
                {
                    sTemp = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroup.gs2Sql(), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sTemp.bIsNotNullOrEmpty())
                        sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTemp + "%").gs2Sql() + ")");
                    else
                        sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sGroup.gs2Sql());
                }
            }
            string sBooking = Xml.XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
            sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate>=" + Data.DataTools.gsDate2Sql(sBooking), Tools.DataTypeFunctions.IsDate(sBooking));
            sBooking = Xml.XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");
            sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate<=" + Data.DataTools.gsDate2Sql(sBooking), Tools.DataTypeFunctions.IsDate(sBooking));
            // Project and representative ranges are added only for WWS, because only the WWS
            // queries join tdProjects and tdRepresentatives.
            if (Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS"))
            {
                sTemp = "txtProjectFromExt:tdProjects.ProjectNumber>=\'$1\';txtProjectToExt:tdProjects.ProjectNumber<=\'$1\';";
                sTemp = sTemp + "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber>=\'$1\';txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber<=\'$1\'";
                sClause = Data.DataTools.gsClauseAnd(sClause, Xml.XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));
            }
            // Unless chkAllDivisions is set, only orders of the user's current division are
            // included.
            if (Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            if (Xml.XmlFunctions.gsGetXMLText(sParams, "txtUserName", "").bIsNotNullOrEmpty())
                sClause = Data.DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.UserName=" + Xml.XmlFunctions.gsGetXMLText(sParams, "txtUserName", "").gs2Sql());
            // The entity permission clause for purchase orders is ANDed in whenever it is
            // non-empty.
            sTemp = Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", "");
            if (sTemp.bIsNotNullOrEmpty())
                sClause = Data.DataTools.gsClauseAnd(sClause, sTemp);
            // The parameters and the clause built so far are passed to the ReportClause event for
            // this report name. The clause is read back afterwards, so a handler may change or
            // replace it.
            oPar = new Tools.DynamicObject();
            oPar.set_Prop("Params", sParams);
            oPar.set_Prop("Clause", sClause);
            string sReport;
            sReport = Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oPar);
            sClause = oPar.get_sProp("Clause", "");
            return sClause;
        }
        
        /// <summary>
        /// Returns a SQL suffix that converts internal-currency values into the requested currency
        /// for the current period. It returns an empty string when the two currencies are the same.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency;
            string sCurrencyIntern;
            int lPeriodCurrent;
            sCurrency = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            lPeriodCurrent = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyIntern = Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriodCurrent);
            if (sCurrency == sCurrencyIntern)
                return "";
            else
                return "*" + Tools.DataTypeFunctions.Str(Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriodCurrent, sCurrencyIntern, 0, sCurrency, 0));
        }
    }
}
