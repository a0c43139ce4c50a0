/*
 * Builds a paged sales report of offers made to prospects, in one of two layouts picked by the
 * chkPositions parameter: one row per offer, or one row per offer line grouped by order.
 * grsGetRptBody and glGetRptPageCount share msGetClause, so the row count behind the page count is
 * filtered like the body. In line mode the body emits the order ID as rptGroupValue, and
 * gsGetRptInfoString and goGetRptGroupFooter take that value back to build each group's title and
 * its order total. Every column list in goGetRptHeader has nine items, one for each selected
 * column not aliased rptGroupValue or Entity….
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;
namespace dorrador.BusinessTasks.Reporting.SalesHistory
{
    public class ProspectOffers : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Angebote für Interessenten");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title in line mode gets text; every other info string, and every call
            // in offer mode, returns an empty string.
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle && XmlFunctions.gsGetXMLText(sParams, "chkPositions", "") == "-1")
            {
                // RptGroupValue carries the so.OrderID that grsGetRptBody selects as
                // rptGroupValue; glCInt turns it into an integer, so only a number goes into the
                // SQL text, and "0" is used when the element is missing.
                string sIDs = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "0");
                string sSQL = "SELECT so.OrderID, so.BookingDate, so.OrderNumber, so.Matchcode, p.ProspectNumber, a.Matchcode AS ProspMatch FROM tdSalesOrders so INNER JOIN tdProspects p ON so.ProspectID = p.ProspectID INNER JOIN tdAddresses a ON p.AddressID = a.AddressID WHERE so.OrderID = " + DataTypeFunctions.glCInt(sIDs).ToString();
                var oRst = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                // The title joins booking date, order number and order matchcode with "; ", then
                // prospect number and the address matchcode with " - ", after the
                // $EntitySalesOrders$ prefix.
                string RptGroupValue = "$EntitySalesOrders$" + oRst.get_Fields("BookingDate").sValue + "; " + oRst.get_Fields("OrderNumber").sValue + "; " + oRst.get_Fields("Matchcode").sValue + "; " + oRst.get_Fields("ProspectNumber").sValue + " - " + oRst.get_Fields("ProspMatch").sValue;
                oRst = null;

                return RptGroupValue;
            }
            else
                return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            var oHeader = new clsRptHeader();
            // The two header layouts must keep the column order of the matching SELECT in
            // grsGetRptBody, because header items and data columns pair up by position.
            if (XmlFunctions.gsGetXMLText(sParams, "chkPositions", "") == "-1")
            {
                // Header für Artikelpositionen
                oHeader.gAddItem("50", "ArtikelNr.", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("*", "Bezeichnung", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("30", "ME", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("50", "Menge", wfEnumAligns.RightAligned, "", 0);
                oHeader.gAddItem("30", "WKZ", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("50", "Einzelpreis", wfEnumAligns.RightAligned, "", 0);
                oHeader.gAddItem("30", "PE", wfEnumAligns.RightAligned, "", 0);
                oHeader.gAddItem("50", "Rabatt", wfEnumAligns.RightAligned, "", 0);
                oHeader.gAddItem("50", "Gesamtpreis", wfEnumAligns.RightAligned, "", 0);
            }
            else
            {
                oHeader.gAddItem("50", "BelegNr.", wfEnumAligns.LeftAligned, "", 2);
                oHeader.gAddItem("50", "Datum", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("50", "Interessent", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("50", "Vertreter", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("30", "WKZ", wfEnumAligns.LeftAligned, "", 0);
                oHeader.gAddItem("50", "Nettobetrag", wfEnumAligns.RightAligned, "", 0);
                oHeader.gAddItem("50", "Bruttobetrag", wfEnumAligns.RightAligned, "", 0);
                oHeader.gAddItem("50", "<nobr>Gültig bis</nobr>", wfEnumAligns.RightAligned, "", 0);
            }
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // "-1" is the checked value of chkPositions, the same test used by the other methods,
            // so all of them switch layout together.
            bool bPositions = XmlFunctions.gsGetXMLText(sParams, "chkPositions", "") == "-1";
            string sSQL;
            if(bPositions)
                sSQL = "SELECT so.OrderID AS rptGroupValue, sop.ProductID AS EntityProducts, sop.ProductNumber, pr.Matchcode, sop.Unit, sop.Quantity " +
                                ", so.CurrUnit, sop.Price, sop.PriceUnit, sop.Discount, sop.PriceS + ISNULL(sop.DiscountS, 0) AS PriceComplete " +
                                "FROM tdSalesOrders so " +
                                    "INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType " +
                                    "INNER JOIN tdProspects p ON so.ProspectID = p.ProspectID " +
                                    "INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID " +
                                    "INNER JOIN tdProducts pr ON sop.ProductID = pr.ProductID ";
            else
                sSQL = "SELECT so.OrderID AS EntitySalesOrders, so.OrderNumber, so.BookingDate, so.ProspectID AS EntityProspects " +
                                ", p.ProspectNumber, a.Matchcode " +
                                ", r.RepresentativeID AS EntityRepresentative, r.RepresentativeNumber " +
                                ", so.CurrUnit, so.OrderSumGross-so.TaxSum, so.OrderSumGross, so.ValidTo " +
                                "FROM tdSalesOrders so " +
                                    "INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType " +
                                    "INNER JOIN tdProspects p ON so.ProspectID = p.ProspectID " +
                                    "INNER JOIN tdAddresses a ON p.AddressID = a.AddressID " +
                                    "LEFT OUTER JOIN tdRepresentatives r ON so.RepresentativeID = r.RepresentativeID";
            string sClause = msGetClause(oClientInfo, sParams);
            // An empty clause adds no WHERE at all.
            sSQL += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");
            
            string Order = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text comes from the request, so only letters, digits, underscores, dots,
            // whitespace and commas may pass; for example "so.BookingDate DESC" is kept, while
            // anything with a quote or semicolon, or an empty value, falls back to so.OrderNumber.
            if (!Regex.IsMatch(Order ?? "", @"^[\w\.\s,]+$"))
                Order = "so.OrderNumber";
            // In line mode the rows of one order must stay next to each other for grouping, so
            // so.OrderNumber is put first, e.g. "so.BookingDate" becomes "so.OrderNumber,
            // so.BookingDate".
            if(bPositions && Order != "so.OrderNumber")
                Order = "so.OrderNumber" + BasicFunctions.IIf(Order.bIsNotNullOrEmpty(), ", " + Order, "");
            sSQL += " ORDER BY " + Order;  

            // lPage and the reporting page size pick which slice of the sorted result is returned.
            Recordset oRst = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            
            return oRst;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// vntGroupValue is the rptGroupValue of the group just finished, i.e. the order ID.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            if (XmlFunctions.gsGetXMLText(sParams, "chkPositions", "") == "-1")
            {
                // The footer total is summed again over all lines of the order, not only those on
                // the current page; 0 is passed as the default value of the lookup.
                decimal OrderSum = DataMethods.gcGetDBValue(oClientInfo, "SUM(tdSalesOrderPos.PriceS+ISNULL(tdSalesOrderPos.DiscountS,0)) AS OrderSum", 
                    "tdSalesOrderPos", "OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString() + " GROUP BY OrderID", 0, wfEnumDataSources.wfDataSourceData);
                // The currency comes from the order head, with "EUR" passed as the default.
                string CurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdSalesOrders", 
                    "OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString(), "EUR", wfEnumDataSources.wfDataSourceData);

                var oFooter = new clsRptFooter();
                
                // The footer has nine cells so it lines up with the nine header columns: the label
                // sits under the quantity column, the currency under the currency column and the
                // total under the total-price column.
                oFooter.gAddItem("", wfEnumAligns.RightAligned, "");
                oFooter.gAddItem("", wfEnumAligns.RightAligned, "");
                oFooter.gAddItem("", wfEnumAligns.RightAligned, "");
                oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Belegsumme"), wfEnumAligns.RightAligned, "");
                oFooter.gAddItem(CurrUnit, wfEnumAligns.LeftAligned, "");
                oFooter.gAddItem("", wfEnumAligns.RightAligned, "");
                oFooter.gAddItem("", wfEnumAligns.RightAligned, "");
                oFooter.gAddItem("", wfEnumAligns.RightAligned, "");
                // The total is formatted with thousands separators and two decimals, e.g. 12345.5
                // becomes "12,345.50" under an invariant-style culture.
                oFooter.gAddItem(StringFunctions.Format(OrderSum, "#,##0.00"), wfEnumAligns.RightAligned, "");

                return oFooter;
            }
            else
                return null;
        }
        
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lItemCount;
            if(XmlFunctions.gsGetXMLText(sParams, "chkPositions", "") == "-1")
                lItemCount = DataMethods.glGetDBCount(oClientInfo, "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType " +
                    "INNER JOIN tdProspects p ON so.ProspectID = p.ProspectID " +
                    "INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID " +
                    "INNER JOIN tdProducts pr ON sop.ProductID = pr.ProductID " +
                    "LEFT OUTER JOIN tdRepresentatives r ON sop.RepresentativeID = r.RepresentativeID",
                     msGetClause(oClientInfo, sParams));
            else
                lItemCount = DataMethods.glGetDBCount(oClientInfo, "tdSalesOrders so INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType " +
                     "INNER JOIN tdProspects p ON so.ProspectID = p.ProspectID INNER JOIN tdAddresses a ON p.AddressID = a.AddressID " +
                     "LEFT OUTER JOIN tdRepresentatives r ON so.RepresentativeID = r.RepresentativeID",
                     msGetClause(oClientInfo, sParams));
            if (lItemCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                // Rounds up by integer division: 45 rows at a page size of 20 give (44 / 20) + 1 =
                // 3 pages, 40 rows give (39 / 20) + 1 = 2.
                return ((lItemCount - 1) / lPageSize) + 1;
            }
            else
                return 0;
        }
        
        /// <summary>
        /// Returns one AND-joined condition set shared by the body and the count; it uses only the
        /// aliases so, sot and p, which both layouts join.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            // Each entry names a request field and a condition in which $1 stands for that field's
            // value; the prospect number range uses it for the from and to bounds.
            string sFields = "txtProspectFromExt:p.ProspectNumber>='$1';txtProspectToExt:p.ProspectNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            string sDate1 = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
            string sDate2 = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");
            // The IsDate result is passed with each bound, so a date condition is only meant to
            // apply when the text reads as a date.
            sClause = DataTools.gsClauseAnd(sClause, "so.BookingDate>=" + DataTools.gsDate2Sql(sDate1), DataTypeFunctions.IsDate(sDate1));
            sClause = DataTools.gsClauseAnd(sClause, "so.BookingDate<=" + DataTools.gsDate2Sql(sDate2), DataTypeFunctions.IsDate(sDate2));

            // Without the all-divisions box checked, only offers of the client's current division
            // are shown.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "") != "-1")
                sClause = DataTools.gsClauseAnd(sClause, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Restricts the report to order types flagged as offers.
            sClause = DataTools.gsClauseAnd(sClause, "sot.IsOffer=-1");

            string sAccessClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Prospects", "");
            if (sAccessClause.bIsNotNullOrEmpty())
            {
                // Permission clauses are written against full table names, so "tdProspects." is
                // rewritten to the alias "p." that this query uses.
                sAccessClause = StringFunctions.Replace(sAccessClause, "tdProspects.", "p.", false);
                sClause = DataTools.gsClauseAnd(sClause, sAccessClause);
            }
            sAccessClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrders", "");
            if (sAccessClause.bIsNotNullOrEmpty())
            {
                sAccessClause = StringFunctions.Replace(sAccessClause, "tdSalesOrders.", "so.", false);
                sClause = DataTools.gsClauseAnd(sClause, sAccessClause);
            }

            return sClause;
       }
    }
}
