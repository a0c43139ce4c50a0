/*
 * Produces a paged report of due sales commissions, one row per order-position commission, grouped
 * by representative or by sales order according to the cboGrouping option. The report host calls
 * the interface members: glGetRptPageCount counts matching rows, goGetRptHeader defines the
 * columns, grsGetRptBody fetches one page and computes payable amounts row by row,
 * gsGetRptInfoString builds each group title and goGetRptGroupFooter totals a group. msGetQuery
 * and msGetClause are shared so that page count, body and footer filter the same rows, each
 * reading the SalesOrderCommCompletedRate general property with 100 used when it is zero. Filter
 * and layout options arrive as XML in sParams.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.SalesCommissions
{
    /// <summary>
    /// Report plug-in: every public member gets the client context plus the same XML parameter
    /// string, and the class keeps no state between calls.
    /// </summary>
    public class MaturityList : IRptInterface
    {
        /// <summary>
        /// The caption is the dictionary translation of a fixed German text, independent of
        /// sParams.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Fällige Provisionen");
        }

        /// <summary>
        /// Only the group title info string is handled; any other nInfoString value falls through
        /// and returns an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sSql = "";

            string sName = "";
            string sOrderTarget = "";
            string[] aLabels = null;

            switch (nInfoString)
            {
                case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
                {
                    long lGroupValue;
                    // RptGroupValue is the group's key taken from the RptGroupValue column of
                    // msGetQuery; if it does not parse as an integer, lGroupValue stays 0 and the
                    // lookup below finds no record.
                    long.TryParse(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""), NumberStyles.Integer, CultureInfo.InvariantCulture, out lGroupValue);

                    // Any grouping other than these two leaves sSql empty, so no title is built.
                    switch (System.Convert.ToString(XmlFunctions.gsGetXMLText(sParams, "cboGrouping", "")))
                    {                        
                        case "Representative":
                        {
                            sOrderTarget = "$EntityRepresentatives$";
                            // The single space is a marker meaning no label is printed before the
                            // second field; see the check on aLabels[1] below.
                            aLabels = new string[] { "Vertreternummer", " " };

                            // Selects the representative number and address matchcode as fields 0
                            // and 1, matching the first two labels.
                            sSql = "SELECT r.RepresentativeNumber, a.Matchcode " +
                                   "FROM tdRepresentatives r " +
                                   "INNER JOIN tdAddresses a " +
                                   "ON r.AddressID = a.AddressID " +
                                   "WHERE r.RepresentativeID = " + lGroupValue.ToString(CultureInfo.InvariantCulture);
                            break;
                        }
                        case "SalesOrder":
                        {
                            sOrderTarget = "$EntitySalesOrders$";
                            aLabels = new string[] { "Belegnummer", "Beleg", "Bruttobetrag" };

                            // Fields 0 to 2 match the three labels in order: order number, order
                            // type plus matchcode, and gross sum.
                            sSql = "SELECT " +
                                   "so.OrderNumber, " +
                                   "so.OrderTypeDesc + ' ' + so.Matchcode AS OrderName, " +
                                   "so.OrderSum " +
                                   "FROM tdSalesOrders so " +
                                   "WHERE so.OrderID = " + lGroupValue.ToString(CultureInfo.InvariantCulture);
                            break;
                        }
                    }

                    // Only runs the lookup when one of the grouping cases above built a statement.
                    if (sSql.bIsNotNullOrEmpty())
                    {
                        Recordset rsRec = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
                        if (!rsRec.EOF)
                        {
                            // Labels are translated only when a record exists, and they are
                            // translated in place, so the index positions still match the fields.
                            Dictionary.gbTranslateArray(oClientInfo, ref aLabels);
                            sName = aLabels[0] + ": " + rsRec.get_Fields(0).sValue;
                            // The space marker skips the second label; for a representative the
                            // title becomes, say, "Vertreternummer: 17 ABC" after translation.
                            if (aLabels[1] != " ") sName += "; " + aLabels[1] + ":";
                            sName += " " + rsRec.get_Fields(1).sValue;
                            // Only the sales order case has a third label, giving for example
                            // "Belegnummer: 4711; Beleg: Auftrag ABC; Bruttobetrag: 500.00 EUR".
                            if (aLabels.Length > 2) sName += "; " + aLabels[2] + ": " + rsRec.get_Fields(2).sValue + " EUR";
                            rsRec = null;

                            // The entity marker goes in front of the text, and the page break
                            // marker, when added, goes in front of both.
                            sName = sOrderTarget + sName;
                            // The checkbox value -1 is compared as text; any other value,
                            // including a missing one, adds no page break.
                            if (XmlFunctions.gsGetXMLText(sParams, "chkPageBreak", "") == "-1") sName = "$pageBreak$" + sName;
                        }
                    }
                    break;
                }
            }

            // sName stays empty when no grouping matched or the group record was not found.
            if (sName.bIsNotNullOrEmpty()) return sName;
            else return "";
        }

        /// <summary>
        /// The column order matches the visible fields selected in msGetQuery: the
        /// grouping-specific block first, then the position and commission columns, skipping the
        /// Entity, Hidden and RptGroupValue columns.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();

            // With an unknown grouping only the common columns are added, while msGetQuery selects
            // no grouping-specific fields either.
            switch (System.Convert.ToString(XmlFunctions.gsGetXMLText(sParams, "cboGrouping", "")))
            {
                case "Representative":
                {
                    // These ten columns correspond to order number, date, matchcode, customer
                    // number, name, street, country, postal code, city and source description, in
                    // that order.
                    oHeader.gAddItem("60", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
                    oHeader.gAddItem("40", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
                    oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
                    oHeader.gAddItem("60", "Kundennr.", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    oHeader.gAddItem("120", "Kunden-Name", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    oHeader.gAddItem("120", "Straße", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    oHeader.gAddItem("60", "Land", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    oHeader.gAddItem("60", "PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    oHeader.gAddItem("120", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    oHeader.gAddItem("100", "Belegherkunft", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 512);
                    break;
                }
                case "SalesOrder":
                {
                    // Under sales order grouping the only extra column is the representative
                    // number.
                    oHeader.gAddItem("*", "Vertreter", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
                    break;
                }
            }

            // The thirteen common columns follow ProductNumber through CommisionPercentage;
            // "gezahlt" shows PaymentSum and "fällig" shows the computed Payment.
            oHeader.gAddItem("60", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
            oHeader.gAddItem("150", "Artikelbez.", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
            oHeader.gAddItem("60", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 512);
            oHeader.gAddItem("40", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 512);
            oHeader.gAddItem("50", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("40", "Bezahlt&nbsp;(%)", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("80", "Fälligkeit", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", 0);
            oHeader.gAddItem("50", "Provision&nbsp;(gesamt)", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("50", "Provision&nbsp;(gezahlt)", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("50", "Provision&nbsp;(fällig)", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("40", "Faktor&nbsp;(%)", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("40", "zu&nbsp;zahlen", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 0);
            oHeader.gAddItem("80", "Provisionsanteil&nbsp;(%)", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", 512);

            // Descriptions are added in German and translated here in one pass, just before the
            // header is returned.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        /// <summary>
        /// lPage selects which page of the ordered result is fetched; computed columns are filled
        /// in on a copy before it is returned.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sSql;
            int lPageSize;

            decimal cCompletedRate = 0;
            string sRptGroupOrder = string.Empty;

            // The same reporting page size is used by glGetRptPageCount, so page numbers line up
            // with the page count.
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sSql = msGetQuery(oClientInfo, sParams, ref cCompletedRate, ref sRptGroupOrder);
            // Sorting by the group field first keeps each group's rows together, so group titles
            // and footers see consecutive rows.
            sSql += " ORDER BY " + sRptGroupOrder + ",so.MatchCode, so.OrderDate, so.OrderNumber, sop.PosIndex";            

            Recordset rsOut = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
            // The page is copied, and the loop below writes the computed values into the copy.
            Recordset rsRet = DataTools.grsCopyRecordset(rsOut);
            rsOut = null;

            // Every row goes through the same Payment rule as goGetRptGroupFooter, so a change to
            // one must be repeated in the other for row values and group totals to agree.
            while (!rsRet.EOF)
            {
                // A negative commission is taken in full as a deduction whatever its due type.
                if (rsRet.get_Fields("Commission").cValue < 0)
                {
                    rsRet.get_Fields("Payment").Value = rsRet.get_Fields("Commission").Value;
                    rsRet.get_Fields("DueType").Value = "Abzug";
                }
                else
                {
                    // A due type other than 0, 1 or 2 leaves Payment at the query's 0 and DueType
                    // empty.
                    switch (rsRet.get_Fields("HiddenDueType").lValue)
	                {
                        case 0:
                            rsRet.get_Fields("Payment").Value = rsRet.get_Fields("Commission").Value;
                            rsRet.get_Fields("DueType").Value = "sofort";
                            break;
                        case 1:                     
                            // Payment on receipt is all or nothing: with a completed rate of 100,
                            // a position paid 99 percent yields 0 and one paid 100 percent yields
                            // the full commission.
                            rsRet.get_Fields("Payment").Value = (rsRet.get_Fields("CustomerPaymentRate").cValue >= cCompletedRate ? rsRet.get_Fields("Commission").cValue : 0);
                            rsRet.get_Fields("DueType").Value = "Zahlungseingang";
                            break;
                        case 2:
                            decimal cPaymentRate = rsRet.get_Fields("CustomerPaymentRate").cValue;
                            // Capping at 100 means an overpaid position never yields more than its
                            // full commission.
                            if (cPaymentRate > 100) cPaymentRate = 100;

                            // Pro rata example: commission 200 and payment rate 60 give 60 * 200 /
                            // 100 = 120.
                            rsRet.get_Fields("Payment").Value = cPaymentRate * rsRet.get_Fields("Commission").cValue / 100;
                            rsRet.get_Fields("DueType").Value = "anteilig";
                            break;
                    }
                }

                // Commission already paid is subtracted, so the 120 above with PaymentSum 50
                // leaves 70 due.
                rsRet.get_Fields("Payment").Value = rsRet.get_Fields("Payment").cValue - rsRet.get_Fields("PaymentSum").cValue;
                // The representative's factor is stored as a fraction and shown as a percentage:
                // 0.5 becomes "50.00".
                rsRet.get_Item("Factor").Value = StringFunctions.Format(rsRet.get_Item("hiddenFactor").cValue * 100, "0.00");
                // Amount to pay is the due amount times the factor, so 70 at 0.5 gives 35.
                rsRet.get_Item("PaymentTotal").Value = rsRet.get_Item("Payment").cValue * rsRet.get_Item("hiddenFactor").cValue;

                // Commission share of turnover: 30 on 600 gives "5.00"; zero turnover leaves the
                // cell empty instead of dividing by zero.
                if (rsRet.get_Item("IntTurnover").cValue != 0) rsRet.get_Item("CommisionPercentage").Value = StringFunctions.Format(rsRet.get_Item("Commission").cValue / rsRet.get_Item("IntTurnover").cValue * 100, "0.00");
                else rsRet.get_Item("CommisionPercentage").Value = "";
                
                // DueType is set above as a German key and translated last, after all the
                // branches.
                rsRet.get_Fields("DueType").Value = Dictionary.gsTranslate(oClientInfo, rsRet.get_Fields("DueType").sValue);
                rsRet.MoveNext();
            }

            return rsRet;
        }

        /// <summary>
        /// No report-wide footer is produced; totals exist only per group.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Totals are recomputed from the database for the whole group rather than from the page
        /// shown, so they cover rows on every page.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboGrouping", "");

            switch (sGroup)
            {
                case "SalesOrder":
                case "Representative":
                {
                    decimal cCompletedRate = 0;
                    decimal cTurnoverSum = 0;
                    decimal cCommissionSum = 0;
                    decimal cPaymentSum = 0;
                    decimal cPaymentSumSum = 0;
                    decimal cPaymentTotalSum = 0;
                    string sRptGroupField = string.Empty;

                    // Rebuilds the unpaged body query; the ref arguments return the completed rate
                    // and the column to filter on.
                    string sSql = msGetQuery(oClientInfo, sParams, ref cCompletedRate, ref sRptGroupField);
                    long lGroupValue;
                    // A group value that does not parse becomes 0, which matches no representative
                    // or order.
                    long.TryParse(DataTypeFunctions.gsCStr(vntGroupValue), NumberStyles.Integer, CultureInfo.InvariantCulture, out lGroupValue);
                    // The group condition is added after the WHERE clause that msGetQuery already
                    // appended.
                    sSql = DataTools.gsClauseAnd(sSql, sRptGroupField + "=" + lGroupValue.ToString(CultureInfo.InvariantCulture));
                    Recordset rsRec = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                    // Repeats the body's Payment rule without the DueType text, which the footer
                    // does not show.
                    while (!rsRec.EOF)
                    {
                        if (rsRec.get_Fields("Commission").cValue < 0)
                            rsRec.get_Fields("Payment").Value = rsRec.get_Fields("Commission").Value;
                        else
                        {
                            switch (rsRec.get_Fields("HiddenDueType").lValue)
                            {
                                case 0:
                                    rsRec.get_Fields("Payment").Value = rsRec.get_Fields("Commission").Value;
                                    break;
                                case 1:
                {
                    rsRec.get_Fields("Payment").Value = (rsRec.get_Fields("CustomerPaymentRate").cValue >= cCompletedRate ? rsRec.get_Fields("Commission").cValue : 0);
                    break;
                }
                                case 2:
                                    decimal cPaymentRate = rsRec.get_Fields("CustomerPaymentRate").cValue;
                                    if (cPaymentRate > 100) cPaymentRate = 100;

                                    rsRec.get_Fields("Payment").Value = cPaymentRate * rsRec.get_Fields("Commission").cValue / 100;
                                    break;
                            }
                        }
                        
                        // As in the body, the amount already paid is subtracted before the factor
                        // is applied.
                        rsRec.get_Fields("Payment").Value = rsRec.get_Fields("Payment").cValue - rsRec.get_Fields("PaymentSum").cValue;
                        rsRec.get_Item("PaymentTotal").Value = rsRec.get_Item("Payment").cValue * rsRec.get_Item("hiddenFactor").cValue;

                        // Sums use the computed per-row values, so the footer's due total equals
                        // the sum of the body's due column over the whole group.
                        cTurnoverSum += rsRec.get_Fields("IntTurnover").cValue;
                        cCommissionSum += rsRec.get_Fields("Commission").cValue;
                        cPaymentSum += rsRec.get_Fields("Payment").cValue;
                        cPaymentTotalSum += rsRec.get_Item("PaymentTotal").cValue;
                        cPaymentSumSum += rsRec.get_Fields("PaymentSum").cValue;

                        rsRec.MoveNext();
                    }

                    // Footer cells are added left to right and must line up one for one with the
                    // header columns.
                    clsRptFooter oFooter = new clsRptFooter();

                    // Eight blanks plus the label and one blank below cover the ten
                    // representative-specific columns, putting "Summe" under the ninth.
                    switch (sGroup)
                    {
                        case "Representative":
                        {
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            break;
                        }
                    }

                    // Under sales order grouping "Summe" sits under the single representative
                    // column.
                    oFooter.gAddItem("Summe", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");

                    switch (sGroup)
                    {
                        case "Representative":
                        {
                            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                            break;
                        }
                    }

                    // Blanks for product number, name, quantity and unit come before the turnover
                    // total.
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    // Totals fall under Umsatz, Provision gesamt, gezahlt, fällig and zu zahlen;
                    // the payment rate, due type, factor and share columns stay blank.
                    oFooter.gAddItem(StringFunctions.Format(cTurnoverSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem(StringFunctions.Format(cCommissionSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem(StringFunctions.Format(cPaymentSumSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
    		        oFooter.gAddItem(StringFunctions.Format(cPaymentSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem(StringFunctions.Format(cPaymentTotalSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");

                    return oFooter;
                }
            }

            // Groupings other than the two handled cases get no group footer.
            return null;
        }

        /// <summary>
        /// sInfoText is left unchanged; only the page count is returned.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lOutCount;
            int lPageSize;
            string sClause;
            decimal cCompletedRate;
            
            // The completed rate is read and defaulted exactly as in msGetQuery, so the count
            // filters the same rows as the body.
            cCompletedRate = DataTypeFunctions.gcCCur(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "SalesOrderCommCompletedRate", null));
            if (cCompletedRate == 0) cCompletedRate = 100;

            sClause = msGetClause(oClientInfo, sParams, cCompletedRate);
            // The joins match msGetQuery's inner joins; the left join to order sources is not
            // repeated.
            lOutCount = DataMethods.glGetDBCount(oClientInfo, "tdSalesOrders so " +
                "INNER JOIN tdSalesOrderPosCommissions sopc ON so.OrderID = sopc.OrderID " +
                "INNER JOIN tdRepresentatives r ON sopc.Representative = r.RepresentativeID " +
                "INNER JOIN tdSalesOrderPos sop ON sopc.OrderPosID = sop.OrderPosID " +
                "INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType ", sClause, "*");

            if (lOutCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Integer division rounds up: 101 rows at a page size of 50 give (100 / 50) + 1 =
                // 3 pages.
                return ((lOutCount - 1) / lPageSize) + 1;
            }
            else return 0;
        }

        /// <summary>
        /// Builds the WHERE text shared by the count and the body queries; cCompletedRate must
        /// already have been defaulted by the caller.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, decimal cCompletedRate)
        {
            string sClause;
            string sConversion;

            // Zahlungsbedingung nur berücksichtigen, wenn sofort abgerechnet oder zahlung vollständig eigegangen ist
            sClause = "((sopc.CommissionDueType = 0 AND sopc.PaymentCompleted = 0) OR " +
                    "(sopc.CommissionDueType = 1 AND sopc.PaymentCompleted = 0 AND sopc.CustomerPaymentRate >= " + DataTypeFunctions.Str(cCompletedRate) + ") OR " +
                    "(sopc.CommissionDueType = 2 AND sopc.PaymentCompleted = 0 AND (((sopc.Commission * sopc.CustomerPaymentRate) / 100) - sopc.PaymentSum) <> 0))";
                    
            // positionen mit keiner Provision ausblenden
            if (!DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowNullValues", ""))) sClause = sClause.gsClauseAnd("sopc.Commission<>0");
            // Provision darf nur im Beleg enthalten sein, wenn die Belegart zur Berechnung herangezogen wird
            sClause = DataTools.gsClauseAnd(sClause, "sot.CommissionType<>0");

            // Each entry pairs a parameter name with a condition in which $1 stands for the
            // parameter's value, here bounding the representative number.
            sConversion = "txtRepresentativeFromExt:r.RepresentativeNumber>='$1';" +
                    "txtRepresentativeToExt:r.RepresentativeNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sConversion, sParams));
            
            sConversion = "txtOrderFromExt:so.OrderNumber>='$1';" +
                "txtOrderToExt:so.OrderNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sConversion, sParams));

            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

            // The third argument makes each date bound apply only when its parameter is a valid
            // date.
            sClause = DataTools.gsClauseAnd(sClause, "so.BookingDate>=" + DataTools.gsDate2Sql(sDateFrom), DataTypeFunctions.IsDate(sDateFrom));
            sClause = DataTools.gsClauseAnd(sClause, "so.BookingDate<=" + DataTools.gsDate2Sql(sDateTo), DataTypeFunctions.IsDate(sDateTo));

            // eingeschränkten Vertreterzugriff berücksichtigen
            string sPermission = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", "");
            // The permission clause names the full representatives table, so it is rewritten to
            // the alias r used in these queries.
            if (sPermission.bIsNotNullOrEmpty()) sClause = sClause.gsClauseAnd(StringFunctions.Replace(sPermission, "tdRepresentatives.", "r.", false));

            // Beschränkung auf mandanten der Prozessinstanz
            bool blnShowForAllDivision = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", ""));
            // Unless chkAllDivisions is set, only orders of the client's current division are
            // included.
            if (!blnShowForAllDivision) sClause = sClause.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return sClause;
        }

        /// <summary>
        /// The grouping decides the extra leading columns and, through sRptGroupField, the column
        /// returned as RptGroupValue that callers sort and filter on.
        /// </summary>
        private string msGetQuery(ClientInfo oClientInfo, string sParams, ref decimal cCompletedRate, ref string sRptGroupField)
        {
            string sSql = string.Empty;

            // Each grouping selects the details of the other entity: order and customer fields per
            // representative, representative fields per order.
            switch (System.Convert.ToString(XmlFunctions.gsGetXMLText(sParams, "cboGrouping", "")))
            {               
                case "Representative":
                {
                    sSql = "so.OrderID AS EntitySalesOrders, so.OrderNumber, so.OrderDate, so.Matchcode, so.CustomerID AS EntityCustomers, so.CustomerNumber";
                    sSql += ", so.Name1, so.Street, so.Country, so.PostalCode, so.City, sos.SourceDesc";
                    sRptGroupField = "r.RepresentativeID";
                    break;
                }
                case "SalesOrder":
                {
                    sSql = "r.RepresentativeID AS EntityRepresentatives, r.RepresentativeNumber";
                    sRptGroupField = "so.OrderID";
                    break;
                }
            }

            // Placeholder columns such as DueType, Payment, Factor, PaymentTotal and
            // CommisionPercentage are selected empty or zero so that callers can fill them row by
            // row; turnover and commission are multiplied by the order type's CommissionType.
            string sRet = "SELECT " + sRptGroupField + " AS RptGroupValue" +
                ", " + sSql + ", sop.ProductID AS EntityProducts, sop.ProductNumber, sop.Name1 , sop.Quantity, sop.Unit" +
                ",(sop.InternalTurnover * sot.CommissionType) AS IntTurnover, sopc.CustomerPaymentRate, CAST('' AS NVARCHAR(100)) AS DueType, sopc.Commission * sot.CommissionType AS Commission, sopc.PaymentSum" +
                ", CAST(0 AS MONEY) AS Payment, sopc.CommissionDueType AS HiddenDueType, CAST('' AS NVARCHAR(100)) AS Factor, r.CommissionFactor AS HiddenFactor, CAST(0 AS MONEY) AS PaymentTotal" +
                ", CAST('' AS NVARCHAR(100)) AS CommisionPercentage " +
                "FROM tdSalesOrders so " +
                "INNER JOIN tdSalesOrderPosCommissions sopc ON so.OrderID = sopc.OrderID " +
                "INNER JOIN tdRepresentatives r ON sopc.Representative = r.RepresentativeID " +
                "INNER JOIN tdSalesOrderPos sop ON sopc.OrderPosID = sop.OrderPosID " +
                "INNER JOIN tdSalesOrderTypes sot ON so.OrderType = sot.OrderType " +
                "LEFT JOIN tdSalesOrderSources sos ON so.OrderSource = sos.SourceName ";

            // A stored rate of zero is treated as 100, so payment on receipt then requires full
            // payment.
            cCompletedRate = DataTypeFunctions.gcCCur(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "SalesOrderCommCompletedRate", null));
            if (cCompletedRate == 0) cCompletedRate = 100;
                        
            // The rate passed in becomes part of the due-type filter, so the same value governs
            // both the filter and the callers' per-row rules.
            string sClause = msGetClause(oClientInfo, sParams, cCompletedRate);
            // WHERE is added only when the clause is non-empty, although the fixed due-type part
            // always gives it content.
            sRet = BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), sRet + " WHERE " + sClause, sRet);
    
            return sRet;
        }
    }
}
