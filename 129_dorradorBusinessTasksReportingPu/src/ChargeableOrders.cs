/*
 * Builds a report of open purchase orders and the values still left to charge, in one of two
 * layouts chosen by the cboPrintMode parameter: "1" gives one row per order and "2" gives one row
 * per order position. The page count, body and footer queries share one join of orders, positions
 * and main positions and one WHERE text from msGetClause, so they all cover the same set of
 * records. Remaining amounts are computed in SQL from internal-currency values and scaled to the
 * chosen currency by the factor from msGetCurrencyMultiplier. Document-currency amounts are
 * converted row by row in C# after the fetch. Every member reads its settings from the same XML
 * string sParams.
 */
using System.Collections.Generic;
using System.Web;

using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Base.ProductUnits;

using RptEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
    {
    /// <summary>
    /// Holds no fields: each interface member rebuilds its SQL from sParams, so the members share
    /// no state and can be called in any order.
    /// </summary>
    public class ChargeableOrders : IRptInterface
        {
        #region  IRptInterface Members

        /// <summary>
        /// Composes the title, then " (in &lt;currency&gt;", then " - Kurs: &lt;rate&gt;" only when
        /// rate info exists, then ")". For example, currency EUR with no rate info gives
        /// "&lt;title&gt; (in EUR)".
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
            {
            string sCaption = "";
            sCaption = Dictionary.gsTranslate(oClientInfo, "Abzurechende Vorgänge");

            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Rate info is looked up for the client's current period; an empty result leaves the
            // rate part out of the caption.
            string sRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
            sCaption += " (" +
                Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (!string.IsNullOrEmpty(sRateInfo)) sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;
            sCaption += ")";

            // The fully composed caption goes through translation once more, after its pieces were
            // translated one by one.
            return Dictionary.gsTranslate(oClientInfo, sCaption);
            }

        /// <summary>
        /// Only the group-title info string is filled; every other kind returns an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, RptEnums.wfEnumRptInfoStrings nInfoString)
            {
            Recordset rs;
            string sClause;
            string sReturn = "";

            if (nInfoString == RptEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                {
                // The group value in RptGroupValue is read as an OrderID, which is what the body's
                // rptGroupOrderID column supplies in position mode.
                sClause = "SELECT tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderTypeDesc, " +
                    "tdPurchaseOrders.OrderNumber, tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, tdProjects.ProjectNumber " +
                    "FROM tdPurchaseOrders LEFT JOIN tdProjects ON (tdPurchaseOrders.ProjectID=tdProjects.ProjectID) " +
                    "WHERE OrderID=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString();
                rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);

                // The title has the form "$EntityPurchaseOrders$<date>; <type> <number>;
                // <supplier> - <matchcode>", with the project appended after it when one exists.
                sReturn = "$EntityPurchaseOrders$" + rs.get_Fields("BookingDate").sValue + "; " + rs.get_Fields("OrderTypeDesc").sValue + " " +
                    rs.get_Fields("OrderNumber").sValue + "; ";
                sReturn += rs.get_Fields("SupplierNumber").sValue + " - " + rs.get_Fields("Matchcode").sValue;
                // The LEFT JOIN yields a NULL ProjectNumber for orders without a project, and then
                // no project part is added.
                if (!DataTypeFunctions.IsDBNull(rs.get_Fields("ProjectNumber").Value))
                    sReturn += " (" + Dictionary.gsTranslate(oClientInfo, "Projektnr.") + " " + rs.get_Fields("ProjectNumber").sValue + ")";
                }
            return sReturn;
            }

        /// <summary>
        /// Header items must match the visible body columns in order. Mode 1 has eleven and mode 2
        /// has twelve, which is the body's SELECT list without its Entity*, rptGroup* and hidden*
        /// columns. Adding a body column therefore needs a header item at the same position.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
            {
            clsRptHeader oRptHeader = new clsRptHeader();
            // Any print mode other than "1" or "2" gives a header with no items.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode"))
                {
                case "1":
                    oRptHeader.gAddItem("50", "Belegnr.", RptEnums.wfEnumAligns.nLeft, "", 2);
                    oRptHeader.gAddItem("50", "Projektnr.", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Belegart", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Datum", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Lieferantennr.", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("*", "Matchcode", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("150", "Betreff", RptEnums.wfEnumAligns.nLeft, "", 512);
                    oRptHeader.gAddItem("50", "Vertreternr.", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Liefertermin", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Belegsumme", RptEnums.wfEnumAligns.nRight);
                    // The last column holds Remainder2, the part of the order value still left to
                    // charge.
                    oRptHeader.gAddItem("50", "Restwert <nobr>zu berechnen</nobr>", RptEnums.wfEnumAligns.nRight);
                    break;

                case "2":
                    oRptHeader.gAddItem("50", "Artikelnr.", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("*", "Bezeichnung", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("150", "Bezeichnung(Z)", RptEnums.wfEnumAligns.nLeft, "", 512);
                    oRptHeader.gAddItem("150", "Artikel-Bez.", RptEnums.wfEnumAligns.nLeft, "", 512);
                    oRptHeader.gAddItem("150", "Artikel-Bez.(Z)", RptEnums.wfEnumAligns.nLeft, "", 512);
                    oRptHeader.gAddItem("50", "Vertreternr.", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Liefertermin", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("30", "ME", RptEnums.wfEnumAligns.nLeft);
                    oRptHeader.gAddItem("50", "Auftragsmenge", RptEnums.wfEnumAligns.nRight);
                    // Holds QuantityRem2, which the body converts into the position's unit when
                    // that unit differs from the base unit.
                    oRptHeader.gAddItem("50", "Restmenge <nobr>zu berechnen</nobr>", RptEnums.wfEnumAligns.nRight);
                    oRptHeader.gAddItem("50", "Auftragswert", RptEnums.wfEnumAligns.nRight);
                    oRptHeader.gAddItem("50", "Restwert <nobr>zu berechnen</nobr>", RptEnums.wfEnumAligns.nRight);
                    break;
                }
            // Descriptions are stored untranslated above and translated in one pass here.
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
            }

        /// <summary>
        /// Returns one page of rows. The remaining value of a position is (State2 - State3) *
        /// InternalTurnover / BaseQuantity, followed by the currency factor. For example, with
        /// State2 10, State3 4, InternalTurnover 200 and BaseQuantity 10, the result is 6 * 200 /
        /// 10 = 120 in internal currency, and with a factor of 1.1 it becomes 132. msGetClause
        /// excludes BaseQuantity 0, which keeps the division defined.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
            {
            Recordset rsTemp, rsBody;
            string sClause, sOrder, sCurrency, sCurrencyMultiplier;
            int lPageSize;
            double dCurrentRate;
            // Both layouts decide between order rows and position rows on this flag, which is
            // computed the same way in the footer.
            bool bItem = (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode") == "2");
            decimal QuantityTemp = 0;

            lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Appended after the remaining-value expression, so those amounts leave SQL already in
            // the chosen currency and are not converted again in the loop below.
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            if (bItem)
                {
                // Turnover is fetched in document currency and converted later. TurnoverRem2 is
                // already scaled, and hiddenBaseUnit is compared with Unit to decide on quantity
                // conversion.
                sClause = "SELECT tdPurchaseOrders.OrderID as rptGroupOrderID, tdPurchaseOrderPos.ProductID AS EntityProducts, tdPurchaseOrderPos.ProductNumber, tdPurchaseOrderPos.Name1 AS ProductName,tdPurchaseOrderPos.Name2, p.Name1, p.Name2, tdRepresentatives.RepresentativeNumber, tdPurchaseOrderPos.DeliveryDate, tdPurchaseOrderPos.Unit, tdPurchaseOrderPos.Quantity,";
                sClause += " (tdPurchaseOrderMainPos.State2-tdPurchaseOrderMainPos.State3) AS QuantityRem2,";
                sClause += " tdPurchaseOrders.CurrUnit AS hiddenCurrUnit, tdPurchaseOrderPos.Turnover,";
                sClause += " (tdPurchaseOrderMainPos.State2-tdPurchaseOrderMainPos.State3)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity" + sCurrencyMultiplier + " AS TurnoverRem2,";
                sClause += " tdPurchaseOrders.CurrRate AS hiddenCurrRate, tdPurchaseOrders.BookingDate AS hiddenBookingDate,  tdPurchaseOrderPos.BaseUnit AS hiddenBaseUnit ";
                sClause += " FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON " +
                    "(tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON " +
                    "tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID)" +
                     " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID INNER JOIN tdSuppliers ON tdPurchaseOrders.SupplierID=tdSuppliers.SupplierID " +
                     "LEFT JOIN tdProducts p ON tdPurchaseOrderPos.ProductID=p.ProductID WHERE " + msGetClause(oClientInfo, sParams);
                }
            else
                {
                // Order mode sums the remaining value over all of an order's positions. OrderSum
                // is gross minus tax, and the GROUP BY lists every non-aggregated column so that
                // each order yields one row.
                sClause = "SELECT tdPurchaseOrders.OrderID AS EntityPurchaseOrders, tdPurchaseOrders.OrderNumber, tdProjects.ProjectNumber, tdPurchaseOrders.OrderTypeInitials, " +
                    "tdPurchaseOrders.BookingDate, tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, tdPurchaseOrders.ReferenceText, " +
                    "tdRepresentatives.RepresentativeNumber, tdPurchaseOrders.DeliveryDate, tdPurchaseOrders.CurrUnit AS hiddenCurrUnit, " +
                    " tdPurchaseOrders.OrderSumGross-tdPurchaseOrders.TaxSum AS OrderSum, tdPurchaseOrders.CurrRate AS hiddenCurrRate, tdPurchaseOrders.BookingDate AS hiddenBookingDate,";
                sClause += " SUM((tdPurchaseOrderMainPos.State2-tdPurchaseOrderMainPos.State3)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity)" + sCurrencyMultiplier + " AS Remainder2";
                sClause += " FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON " +
                    "(tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON " +
                    "tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID)" +
                     " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID INNER JOIN tdSuppliers ON tdPurchaseOrders.SupplierID=tdSuppliers.SupplierID " +
                    " WHERE " + msGetClause(oClientInfo, sParams);

                sClause += " GROUP BY tdPurchaseOrders.OrderNumber, tdProjects.ProjectNumber, tdPurchaseOrders.OrderTypeInitials, " +
                    "tdPurchaseOrders.BookingDate, tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, tdPurchaseOrders.ReferenceText, " +
                    "tdRepresentatives.RepresentativeNumber, tdPurchaseOrders.DeliveryDate, tdPurchaseOrders.CurrUnit, " +
                    "tdPurchaseOrders.OrderSumGross, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderID," +
                    " tdPurchaseOrders.TaxSum";
                }

            // Sort text containing anything other than word characters, dots, whitespace, commas
            // or brackets is replaced by an empty string, which leaves only the default order.
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";
            // The short names are qualified so that they pick the order's column. DeliveryDate
            // follows the layout, the same way msGetClause filters it.
            if (sOrder == "SupplierNumber") sOrder = "tdPurchaseOrders.SupplierNumber";
            if (sOrder == "DeliveryDate")
                {
                if (bItem)
                    sOrder = "tdPurchaseOrderPos.DeliveryDate";
                else
                    sOrder = "tdPurchaseOrders.DeliveryDate";
                }
            // The ordering always ends with OrderID so that rows keep a fixed order across pages.
            // For example, an empty sOrder gives "ORDER BY  OrderNumber,
            // tdPurchaseOrders.OrderID", while "OrderNumber" gives "ORDER BY OrderNumber,
            // tdPurchaseOrders.OrderID".
            sClause += " ORDER BY " + sOrder;
            if (!string.IsNullOrEmpty(sOrder)) sClause += ",";
            if (sOrder == "OrderNumber") sClause += " tdPurchaseOrders.OrderID";
            else sClause += " OrderNumber, tdPurchaseOrders.OrderID";

            // The page number and reporting page size go to the paged fetch. The loop below writes
            // into fields of rsBody, the copy returned by grsCopyRecordset.
            rsTemp = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sClause);
            rsBody = DataTools.grsCopyRecordset(rsTemp);
            rsTemp = null;


            // Umrechnung in die gewählte Währung:
            while (!rsBody.EOF)
                {
                // Only rows whose document currency differs from the chosen one are converted. A
                // NULL stored rate is passed as 0, and the booking date goes along with it.
                if (rsBody.get_Fields("hiddenCurrUnit").sValue != sCurrency)
                    {
                    if (DataTypeFunctions.IsDBNull(rsBody.get_Fields("hiddenCurrRate").Value))
                        dCurrentRate = 0;
                    else
                        dCurrentRate = rsBody.get_Fields("hiddenCurrRate").dValue;
                    if (bItem)
                        {
                        // A NULL Turnover stays NULL instead of being converted.
                        if (!DataTypeFunctions.IsDBNull(rsBody.get_Fields("Turnover").Value))
                            rsBody.get_Fields("Turnover").Value = Currencies.gcCurrConvert(oClientInfo, rsBody.get_Fields("Turnover").cValue,
                                rsBody.get_Fields("hiddenBookingDate").dtValue, rsBody.get_Fields("hiddenCurrUnit").sValue, dCurrentRate, sCurrency, 0);
                        }
                    else
                        rsBody.get_Fields("OrderSum").Value = Currencies.gcCurrConvert(oClientInfo, rsBody.get_Fields("OrderSum").cValue,
                            rsBody.get_Fields("hiddenBookingDate").dtValue, rsBody.get_Fields("hiddenCurrUnit").sValue, dCurrentRate, sCurrency, 0);
                    // The row's currency unit is set to the target, so the rows now state the
                    // currency their amounts are in.
                    rsBody.get_Fields("hiddenCurrUnit").Value = sCurrency;
                    }
                if (bItem)
                    {
                    // The remaining quantity comes from main-position states and is converted into
                    // the position's unit only when that unit differs from the base unit.
                    // QuantityTemp is shared by all rows and takes each call's result.
                    if (rsBody.get_Item("Unit").sValue != rsBody.get_Item("hiddenBaseUnit").sValue)
                        {
                        ProductUnit.gbConvertToTargetUnit(oClientInfo, rsBody.get_Item("QuantityRem2").cValue, rsBody.get_Item("Unit").sValue,
                            rsBody.get_Item("EntityProducts").lValue, ref QuantityTemp);
                        rsBody.get_Item("QuantityRem2").Value = QuantityTemp;
                        }
                    }
                rsBody.MoveNext();
                }

            return rsBody;
            }

        /// <summary>
        /// Empty group value: the footer covers every order matching the filters and is captioned
        /// as the grand total.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
            {
            return moGetRptFooters(oClientInfo, sParams, "");
            }

        /// <summary>
        /// Group footer for one order. The group value is taken as its OrderID.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
            {
            return moGetRptFooters(oClientInfo, sParams, vntGroupValue);
            }

        /// <summary>
        /// Fetches one row per order, because OrderID is in every GROUP BY, and adds the rows up in
        /// C#. In order mode, each order's gross-minus-tax sum is therefore counted once even
        /// though the join repeats it over positions. In position mode, the order sum is the SUM of
        /// position Turnover.
        /// </summary>
        private clsRptFooter moGetRptFooters(ClientInfo oClientInfo, string sParams, object vntGroupValue)
            {
            clsRptFooter oRptFooter;
            Recordset rs;
            string sClause, sCurrency, sCaption, sCurrencyMultiplier;
            bool bItem = (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode") == "2");
            double dCurrentRate;
            decimal cSum = 0, cOrderSum, cSumRow2 = 0;

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            if (bItem)
                sClause = "SELECT Sum(tdPurchaseOrderPos.Turnover) as OrderSum, tdPurchaseOrders.CurrUnit, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate,";
            else
                sClause = "SELECT tdPurchaseOrders.OrderSumGross, tdPurchaseOrders.TaxSum, tdPurchaseOrders.CurrUnit, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate,";
            // Same remaining-value expression and currency factor as the body, so the footer total
            // matches the summed column.
            sClause += " SUM((tdPurchaseOrderMainPos.State2-tdPurchaseOrderMainPos.State3)*tdPurchaseOrderPos.InternalTurnover/tdPurchaseOrderPos.BaseQuantity)" + sCurrencyMultiplier + " AS Remainder2";
            sClause += " FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON " +
                "(tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON " +
                "tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID)" +
                 " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID INNER JOIN tdSuppliers ON tdPurchaseOrders.SupplierID=tdSuppliers.SupplierID " +
                " WHERE " + msGetClause(oClientInfo, sParams);

            // A non-empty group value limits the totals to that one order; an empty one keeps all
            // filtered orders.
            if (!string.IsNullOrEmpty(DataTypeFunctions.gsCStr(vntGroupValue)))
                sClause += " AND tdPurchaseOrders.OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString();

            if (bItem)
                sClause += " GROUP BY tdPurchaseOrders.CurrUnit, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderID";
            else
                sClause += " GROUP BY tdPurchaseOrders.OrderSumGross, tdPurchaseOrders.TaxSum, tdPurchaseOrders.CurrUnit, tdPurchaseOrders.CurrRate, tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderID";
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);

            while (!rs.EOF)
                {
                // Remainder2 is already in the target currency through the SQL factor and is added
                // as it is.
                cSumRow2 += rs.get_Fields("Remainder2").cValue;
                if (bItem)
                    cOrderSum = rs.get_Item("OrderSum").cValue;
                else
                    cOrderSum = rs.get_Item("OrderSumGross").cValue - rs.get_Item("TaxSum").cValue;
                // Orders with a zero sum skip the currency lookup, since they add nothing.
                if (cOrderSum != 0)
                    {
                    if (rs.get_Fields("CurrUnit").sValue == sCurrency)
                        cSum += cOrderSum;
                    else
                        {
                        if (DataTypeFunctions.IsDBNull(rs.get_Fields("CurrRate").Value))
                            dCurrentRate = 0;
                        else
                            dCurrentRate = rs.get_Fields("CurrRate").dValue;
                        // Foreign-currency sums are converted using the order's booking date and
                        // stored rate, with 0 passed when the rate is NULL.
                        cSum += Currencies.gcCurrConvert(oClientInfo, cOrderSum, rs.get_Fields("BookingDate").dtValue,
                            rs.get_Fields("CurrUnit").sValue, dCurrentRate, sCurrency, 0, true);
                        }
                    }
                rs.MoveNext();
                }

            oRptFooter = new clsRptFooter();
            // Blank cells push the caption and the two totals under the last three columns: 9 + 3
            // = 12 in position mode and 8 + 3 = 11 in order mode, matching the header.
            if (bItem)
                {
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                }
            else
                {
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                oRptFooter.gAddItem("", RptEnums.wfEnumAligns.nRight);
                }
            // The caption follows the group value: the grand total has none, and a single order's
            // footer has one.
            if (string.IsNullOrEmpty(DataTypeFunctions.gsCStr(vntGroupValue)))
                sCaption = "Gesamtsumme";
            else
                sCaption = "Belegsumme";
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, sCaption), RptEnums.wfEnumAligns.nRight);
            // cSum sits under the order sum or turnover column, and cSumRow2 under the
            // remaining-value column.
            oRptFooter.gAddItem(StringFunctions.Format(cSum, "#,##0.00"), RptEnums.wfEnumAligns.nRight);
            oRptFooter.gAddItem(StringFunctions.Format(cSumRow2, "#,##0.00"), RptEnums.wfEnumAligns.nRight);

            return oRptFooter;
            }

        /// <summary>
        /// Counts distinct orders in mode 1 or distinct positions in mode 2 under the same filters,
        /// then rounds up to whole pages. For example, 45 records with page size 20 give (44 / 20)
        /// + 1 = 3 pages, and 0 records give 0 pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
            {
            Recordset rs;
            string sClause = "";
            int lRecords, lPageSize;

            switch (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode"))
                {
                case "1":
                    sClause = "SELECT COUNT(DISTINCT tdPurchaseOrders.OrderID) FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON " +
                        "(tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON " +
                        "tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID)" +
                         " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID INNER JOIN tdSuppliers ON tdPurchaseOrders.SupplierID=tdSuppliers.SupplierID WHERE ";
                    break;

                case "2":
                    sClause = "SELECT COUNT(DISTINCT tdPurchaseOrderPos.OrderPosID) FROM ((tdPurchaseOrders INNER JOIN (tdPurchaseOrderPos INNER JOIN tdPurchaseOrderMainPos ON " +
                        "(tdPurchaseOrderMainPos.InitialOrderID=tdPurchaseOrderPos.OrderID) AND (tdPurchaseOrderPos.MainPosID=tdPurchaseOrderMainPos.MainPositionID)) ON " +
                        "tdPurchaseOrders.OrderID=tdPurchaseOrderMainPos.InitialOrderID) LEFT JOIN tdRepresentatives ON tdPurchaseOrders.RepresentativeID=tdRepresentatives.RepresentativeID)" +
                         " LEFT JOIN tdProjects ON tdPurchaseOrders.ProjectID=tdProjects.ProjectID INNER JOIN tdSuppliers ON tdPurchaseOrders.SupplierID=tdSuppliers.SupplierID WHERE ";
                    break;
                }
            sClause += msGetClause(oClientInfo, sParams);
            rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sClause);
            // The count is read from the first column of the single result row.
            lRecords = DataTypeFunctions.glCInt(rs.get_Fields(0).Value);
            if (lRecords > 0)
                {
                lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
                return ((lRecords - 1) / lPageSize) + 1;
                }
            else
                return 0;
            }

        #endregion

        /// <summary>
        /// Builds the WHERE text shared by every query. It starts with orders that are not
        /// completed and positions with a nonzero BaseQuantity. It adds the user's division unless
        /// chkAllDivisions is "-1". It keeps only main positions with State2 above State3 and
        /// Completed2 = 0, so every remaining quantity is positive. User filters, permission
        /// clauses and an event handler's changes are then added, in that order.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
            {
            string sClause = "tdPurchaseOrders.Completed=0 AND tdPurchaseOrderPos.BaseQuantity<>0", sFixClause;
            string sFrom, sTo, sSearch;
            bool bAllDivisions = XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions") == "-1";
            if (!bAllDivisions)
                sClause += " AND tdPurchaseOrders.DivisionNr = " + oClientInfo.oClientProperties.lDivisionNr.ToString();
            sClause += " AND tdPurchaseOrderMainPos.State2>tdPurchaseOrderMainPos.State3 AND tdPurchaseOrderMainPos.Completed2=0";

            // The two entries pair parameter names with range conditions on the order's supplier
            // number, with $1 in each condition. The result is ANDed in through
            // gsBuildClauseFromXML.
            sFixClause = "txtSupplierFromExt:tdPurchaseOrders.SupplierNumber>='$1';txtSupplierToExt:tdPurchaseOrders.SupplierNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFixClause, sParams));

            sSearch = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");
            if (!string.IsNullOrEmpty(sSearch))
                {
                // Without the subgroup checkbox, only the exact supplier group matches.
                if (string.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups")))
                    sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sSearch.gs2Sql());
                else
                    {
                    // With subgroups, the group's tree path is looked up and every group whose
                    // path starts with it is matched through LIKE path%. If no path is found, the
                    // filter falls back to the exact group.
                    sFrom = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSearch.gs2Sql());
                    if (!string.IsNullOrEmpty(sFrom))
                        sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup IN " +
                            "(SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sFrom + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.SupplierGroup=" + sSearch.gs2Sql());
                    }
                }
            // Product filters apply only to position mode, since only there does each row carry
            // one product.
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode") == "2")
                {
                sFixClause = "txtProductFromExt:tdPurchaseOrderPos.ProductNumber>='$1';txtProductToExt:tdPurchaseOrderPos.ProductNumber<='$1'";
                sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFixClause, sParams));

                sSearch = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
                if (!string.IsNullOrEmpty(sSearch))
                    {
                    if (string.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups")))
                        sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sSearch.gs2Sql());
                    else
                        {
                        sFrom = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sSearch.gs2Sql());
                        if (!string.IsNullOrEmpty(sFrom))
                            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup IN " +
                                "(SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sFrom + "%").gs2Sql() + ")");
                        else
                            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.ProductGroup=" + sSearch.gs2Sql());
                        }
                    }
                }

            // Each booking-date bound is passed along with an IsDate check of its text, so a date
            // that does not parse adds no bound.
            sFrom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom");
            sTo = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo");
            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate>=" + DataTools.gsDate2Sql(sFrom), DataTypeFunctions.IsDate(sFrom));
            sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.BookingDate<=" + DataTools.gsDate2Sql(sTo), DataTypeFunctions.IsDate(sTo));

            sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDateFrom");
            sTo = XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDateTo");
            // Delivery dates are filtered on the position in position mode and on the order
            // otherwise, the same choice the body makes for sorting.
            if (XmlFunctions.gsGetXMLText(sParams, "cboPrintMode") == "2")
                {
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.DeliveryDate>=" + DataTools.gsDate2Sql(sFrom), DataTypeFunctions.IsDate(sFrom));
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrderPos.DeliveryDate<=" + DataTools.gsDate2Sql(sTo), DataTypeFunctions.IsDate(sTo));
                }
            else
                {
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DeliveryDate>=" + DataTools.gsDate2Sql(sFrom), DataTypeFunctions.IsDate(sFrom));
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.DeliveryDate<=" + DataTools.gsDate2Sql(sTo), DataTypeFunctions.IsDate(sTo));
                }

            sFixClause = "txtProjectFromExt:tdProjects.ProjectNumber>='$1';txtProjectToExt:tdProjects.ProjectNumber<='$1';" +
                "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber>='$1';txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFixClause, sParams));

            // The AttributeClause text from the parameters is ANDed in exactly as given.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));

            // Entity permission clauses for purchase orders and for suppliers are ANDed in only
            // when they are not empty.
            sFixClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders");
            if (!string.IsNullOrEmpty(sFixClause))
                sClause = DataTools.gsClauseAnd(sClause, sFixClause);

            sFixClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
            if (!string.IsNullOrEmpty(sFixClause))
                sClause = DataTools.gsClauseAnd(sClause, sFixClause);

            // The finished clause and the parameters are handed to the "ReportClause" event for
            // this report name. The Clause property read back afterwards is what every query of
            // the report uses.
            DynamicObject oEventClause = new DynamicObject();
            oEventClause.set_Prop("Params", sParams);
            oEventClause.set_Prop("Clause", sClause);

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oEventClause);
            sClause = oEventClause.get_sProp("Clause");

            return sClause;
            }

        /// <summary>
        /// Returns "" when the chosen currency equals the internal currency of the current period.
        /// Otherwise it returns "*" plus the conversion factor, to be appended after a SQL
        /// expression. For example, a factor of 1.1 turns "...)/tdPurchaseOrderPos.BaseQuantity"
        /// into "...)/tdPurchaseOrderPos.BaseQuantity*1.1".
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
            {
            var sCurrencyTarget = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sCurrencyFrom;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyFrom = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrencyTarget == sCurrencyFrom)
                return "";
            else
                return "*" + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyFrom, 0, sCurrencyTarget, 0));
            }
        }
    }
