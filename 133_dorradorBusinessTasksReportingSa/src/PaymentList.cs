/*
 * Builds a paged commission payment report, grouped by representative, payment batch or sales
 * order according to the "cboGrouping" value in the XML parameter string. The body, group footer
 * and page count all query the same join of payment batches, payments, order position commissions,
 * order positions, sales orders and representatives. They all take their WHERE filter from
 * msGetClause, so they see the same set of rows. The header columns, the body SELECT list and the
 * group footer cells each vary with the grouping, and the grouping-specific columns always come
 * first. The body returns the grouping key as its first column, RptGroupValue, and the group title
 * and group footer look up that value again for each group.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.SalesCommissions
{
    /// <summary>
    /// Keeps no fields; every method reads its options from the sParams XML string on each call.
    /// </summary>
    public class PaymentList : IRptInterface
    {

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption = "";

            // The caption is a fixed German term passed through the client's translation
            // dictionary.
            sCaption = Dictionary.gsTranslate(oClientInfo, "Zahlungsprotokoll");

            return sCaption;
        }

        /// <summary>
        /// Only the group title info string produces text; any other nInfoString value, and any
        /// group whose lookup finds no row, returns an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfoString = "";
            string sSQL = "";
            
            string sGroupID = "";
            string sGroupPosData = "";
            string[] arrGroupPosDescs = null;

            // Gruppierung
            if (nInfoString == Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // Each grouping picks an entity marker prefix, two label captions and a lookup
                // query keyed by RptGroupValue. The value goes through glCInt, so it reaches the
                // SQL as a number rather than as raw text.
                switch (XmlFunctions.gsGetXMLText(sParams, "cboGrouping"))
                {
                    case "Representative":
                        sGroupID = "$EntityRepresentatives$";
                        arrGroupPosDescs = new string[] { "Vertreternummer", "Kurzbez." };

                        sSQL = "SELECT r.RepresentativeNumber, a.Matchcode FROM tdRepresentatives r INNER JOIN tdAddresses a ON r.AddressID = a.AddressID WHERE r.RepresentativeID = " + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")).ToString();
                        break;
                    case "PaymentBatch":
                        // A payment batch title gets no entity marker, so nothing is prefixed to
                        // it at the step below.
                        sGroupID = "";
                        arrGroupPosDescs = new string[] { "Stapelbeschreibung", "Datum" };

                        sSQL = "SELECT cpb.BatchDesc, cpb.BatchDate FROM tdCommissionPaymentBatches cpb WHERE cpb.BatchID = " + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")).ToString();
                        break;
                    case "SalesOrder":
                        sGroupID = "$EntitySalesOrders$";
                        arrGroupPosDescs = new string[] { "Belegnummer", "Beleg" };

                        // This lookup returns three columns, while the other two groupings return
                        // two columns each; the formatting below depends on that.
                        sSQL = "SELECT so.OrderNumber, so.OrderTypeDesc, so.Matchcode FROM tdSalesOrders so WHERE so.OrderID = " + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue")).ToString();
                        break;
                    // With an unknown or missing grouping, sSQL stays empty, no lookup runs and
                    // the method returns "".
                    default:
                        break;
                }

                if (sSQL.bIsNotNullOrEmpty())
                {
                    Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    if (!rs.EOF)
                    {
                        // The labels are translated only when the lookup found a row, because that
                        // is the only case in which they are used.
                        Dictionary.gbTranslateArray(oClientInfo, ref arrGroupPosDescs);

                        // Sales orders are shown without labels as type, number and matchcode. For
                        // example, OrderNumber "1001", OrderTypeDesc "Invoice" and Matchcode "M1"
                        // give "Invoice 1001; M1". The other groupings give "label: value; label:
                        // value".
                        if (XmlFunctions.gsGetXMLText(sParams, "cboGrouping") == "SalesOrder")
                            sGroupPosData = rs.get_Fields(1).sValue + " " + rs.get_Fields(0).sValue + "; " + rs.get_Fields(2).sValue;
                        else
                            sGroupPosData = arrGroupPosDescs[0] + ": " + rs.get_Fields(0).sValue + "; " + arrGroupPosDescs[1] + ": " + rs.get_Fields(1).sValue;

                        rs = null;

                        // The entity marker goes in front of the text, and any page break marker
                        // goes in front of both. A representative title with a page break
                        // therefore starts with "$pageBreak$$EntityRepresentatives$", followed by
                        // the translated "Vertreternummer" label.
                        sGroupPosData = sGroupID + sGroupPosData;

                        // sollen die Daten jeweils auf einer neuen Seite ausgegeben werden? Dann vorne "$pageBreak$" anhängen
                        if (XmlFunctions.gsGetXMLText(sParams, "chkPageBreak") == "-1")
                            sGroupPosData = "$pageBreak$" + sGroupPosData;
                    }
                }
            }

            // Return String
            if (sGroupPosData.bIsNotNullOrEmpty())
                return sGroupPosData;
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Lists the grouping-specific columns first, four for representative or batch and two for
        /// sales order, then 14 shared columns. Each item lines up, in order, with a body column
        /// that is not RptGroupValue, not an Entity... column and not a Hidden... column. Changing
        /// the body SELECT list therefore means changing this list too.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oReportHeader = new clsRptHeader();

            switch (XmlFunctions.gsGetXMLText(sParams, "cboGrouping"))
            {
                case "Representative":
                    oReportHeader.gAddItem("80", "Belegnummer");
                    oReportHeader.gAddItem("90", "Belegdatum", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    oReportHeader.gAddItem("150", "Kurzbez. Beleg", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    oReportHeader.gAddItem("*", "Stapel");
                    break;
                case "PaymentBatch":
                    oReportHeader.gAddItem("80", "Belegnummer");
                    oReportHeader.gAddItem("90", "Belegdatum", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    oReportHeader.gAddItem("150", "Kurzbez. Beleg", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    oReportHeader.gAddItem("*", "Vertreter");
                    break;
                case "SalesOrder":
                    oReportHeader.gAddItem("*", "Stapel");
                    oReportHeader.gAddItem("*", "Vertreter");
                    break;
                default:
                    break;
            }

            oReportHeader.gAddItem("80", "Artikelnummer");
            oReportHeader.gAddItem("80", "Name1", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oReportHeader.gAddItem("80", "Name2", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oReportHeader.gAddItem("50", "Menge", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512);
            oReportHeader.gAddItem("40", "ME", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
            oReportHeader.gAddItem("40", "Bezahlt&nbsp;(%)", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oReportHeader.gAddItem("80", "Fälligkeit");
            oReportHeader.gAddItem("40", "Datum");
            oReportHeader.gAddItem("50", "Provision", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oReportHeader.gAddItem("40", "Zahlung", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oReportHeader.gAddItem("40", "Gesamt", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oReportHeader.gAddItem("40", "Faktor", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oReportHeader.gAddItem("40", "Auszahlung", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oReportHeader.gAddItem("40", "Fertig", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter);

            // All column descriptions are translated in one pass after every item has been added.
            oReportHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oReportHeader;
        }

        /// <summary>
        /// Returns one page of detail rows. The raw SQL values are copied into a recordset so that
        /// the due type text and the completion image can be written into each row.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sqlQuery;
            int lPageSize;
            string sClause;
            string sSelect = "";
            string sGroupBy = "";
            string sOrderBy = "";

            // Pagesize
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Each case leaves out the columns of its own grouping entity. That entity is already
            // named in the group title, so, for example, representative grouping lists the batch
            // but not the representative. The sort order starts with the grouping key so that rows
            // of one group stay together.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboGrouping"))
            {
                case "Representative":
                    sSelect = "sopc.OrderID AS EntitySalesOrders, so.OrderNumber, so.OrderDate, so.Matchcode, cpb.BatchDesc";
                    sGroupBy = "sopc.Representative";
                    sOrderBy = "sopc.Representative, so.OrderID, sop.OrderPosID, sopc.CommissionID";
                    break;
                case "PaymentBatch":
                    sSelect = "sopc.OrderID AS EntitySalesOrders, so.OrderNumber, so.OrderDate, so.Matchcode, r.RepresentativeID AS EntityRepresentatives, r.RepresentativeNumber";
                    sGroupBy = "cpb.BatchID";
                    sOrderBy = "cpb.BatchID, so.OrderID, sop.OrderPosID, sopc.CommissionID";
                    break;
                case "SalesOrder":
                    sSelect = "cpb.BatchDesc, r.RepresentativeID AS EntityRepresentatives, r.RepresentativeNumber";
                    sGroupBy = "so.OrderID";
                    sOrderBy = "so.OrderID, cpb.BatchID, sop.OrderPosID, sopc.CommissionID";
                    break;
                default:
                    break;
            }

            // Query
            sqlQuery = "SELECT " + sGroupBy + " AS RptGroupValue, " + sSelect + ", sop.ProductID AS EntityProducts, sop.ProductNumber, sop.Name1, sop.Name2, sop.Quantity, sop.Unit, sopc.CustomerPaymentRate, sopc.CommissionDueType AS HiddenDueType, CAST('' AS NVARCHAR(50)) AS CommDueType, cp.PaymentDate, sopc.Commission, cp.CommissionValue, sopc.PaymentSum, sopc.PaymentCompleted AS HiddenCompleted, cp.CommissionFactor, cp.PaymentValue, CAST('' AS NVARCHAR(100)) AS Completed " +
                       "FROM tdCommissionPaymentBatches cpb INNER JOIN tdCommissionPayments cp ON cpb.BatchID = cp.BatchID INNER JOIN tdSalesOrderPosCommissions sopc INNER JOIN tdSalesOrderPos sop ON sopc.OrderPosID = sop.OrderPosID INNER JOIN tdSalesOrders so ON sopc.OrderID = so.OrderID ON cp.CommissionID = sopc.CommissionID INNER JOIN tdRepresentatives r ON sopc.Representative = r.RepresentativeID";

            // Where
            sClause = msGetClause(oClientInfo, sParams);
            // WHERE is appended only when msGetClause returned a condition, so a report with no
            // filters reads every joined row.
            sqlQuery = BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), sqlQuery + " WHERE " + sClause, sqlQuery);

            // Order by
            sqlQuery = sqlQuery + " ORDER BY " + sOrderBy;

            // Datenbankzugriff
            Recordset rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sqlQuery);

            // Kopie erstellen, da GetRows auf Server- Recordsets nicht zulässig ist
            Recordset rsClone = DataTools.grsCopyRecordset(rs);
            rs = null;

            // The image URL is built once, outside the loop, and reused in every row marked
            // complete.
            string sImageUrl = SysOptions.get_sWebRootName(oClientInfo.bSSLRequest, oClientInfo.sAppName) + "/images/Stock/Position_Processed.gif";

            // Datensatzaufbereitung
            while (!rsClone.EOF)
            {
                // CommDueType and Completed come from the query as empty NVARCHAR placeholders and
                // are filled in here. Due type codes 0, 1 and 2 map to German terms; any other
                // code leaves the empty string.
                switch (rsClone.get_Fields("HiddenDueType").lValue)
                {
                    case 0:
                        rsClone.get_Fields("CommDueType").Value = "sofort";
                        break;
                    case 1:
                        rsClone.get_Fields("CommDueType").Value = "Zahlungseingang";
                        break;
                    case 2:
                        rsClone.get_Fields("CommDueType").Value = "anteilig";
                        break;
                    default:
                        break;
                }

                // Translation runs after the mapping, so the stored value is always the translated
                // term, or an empty string for unmapped codes.
                rsClone.get_Fields("CommDueType").Value = Dictionary.gsTranslate(oClientInfo, rsClone.get_Fields("CommDueType").sValue);

                // A HiddenCompleted value of -1 marks the commission as paid out; it gets an img
                // tag, and every other value gets an empty cell.
                rsClone.get_Fields("Completed").Value = BasicFunctions.IIf(rsClone.get_Fields("HiddenCompleted").lValue == -1, String.Format("<img src=\"{0}\">", sImageUrl), "");

                rsClone.MoveNext();
            }

            // After the loop the clone's cursor stands past its last row.
            return rsClone;
        }

        /// <summary>
        /// The report has no overall footer, so null is returned.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }


        /// <summary>
        /// Builds one footer cell per header column, leaving all of them empty except the
        /// Auszahlung column, which gets the sum of PaymentValue for the group. For representative
        /// grouping, 1 + 14 + 1 empty cells come before the sum, putting it at position 17 of 18.
        /// Header column 17 is Auszahlung, after the 4 group columns and 13 shared columns. For
        /// sales order grouping, 14 empty cells put it at position 15 of 15.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            string sqlQuery;
            string sClause;
            clsRptFooter oReportFooter = new clsRptFooter();

            switch (XmlFunctions.gsGetXMLText(sParams, "cboGrouping"))
            {
                case "Representative":
                    oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    break;
                case "PaymentBatch":
                    oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    break;
                case "SalesOrder":
                    break;
                default:
                    break;
            }

            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");

            // Uses the same joins as the body, so the sum covers exactly the rows that the filters
            // and group condition select.
            sqlQuery = "SELECT SUM(PaymentValue) FROM tdCommissionPaymentBatches cpb INNER JOIN tdCommissionPayments cp ON cpb.BatchID = cp.BatchID INNER JOIN tdSalesOrderPosCommissions sopc INNER JOIN tdSalesOrderPos sop ON sopc.OrderPosID = sop.OrderPosID INNER JOIN tdSalesOrders so ON sopc.OrderID = so.OrderID ON cp.CommissionID = sopc.CommissionID INNER JOIN tdRepresentatives r ON sopc.Representative = r.RepresentativeID";
            sClause = msGetClause(oClientInfo, sParams);

            // Adds the current group's key to the shared filter. The representative and batch
            // cases also add the second padding cell that their four-column header needs.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboGrouping"))
            {
                case "Representative":
                    // The body's RptGroupValue for this grouping is sopc.Representative, which the
                    // join equates with r.RepresentativeID, so filtering on r.RepresentativeID
                    // selects the same group.
                    sClause = sClause.gsClauseAnd("r.RepresentativeID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString());
                    oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    break;
                case "PaymentBatch":
                    sClause = sClause.gsClauseAnd("cpb.BatchID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString());
                    oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
                    break;
                case "SalesOrder":
                    sClause = sClause.gsClauseAnd("so.OrderID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString());
                    break;
                default:
                    break;
            }

            Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sqlQuery + " WHERE " + sClause);
            // The sum cell is added only when a row comes back, and it is formatted with thousands
            // grouping and two decimals.
            if (!rs.EOF)
                oReportFooter.gAddItem(StringFunctions.Format(rs[0].cValue, "#,##0.00"), Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");

            // The trailing empty cell sits under the Fertig column.
            oReportFooter.gAddItem("", Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");

            return oReportFooter;
        }
        

        /// <summary>
        /// Counts the filtered joined rows and converts that count to a number of pages using the
        /// reporting page size, which grrsGetRptBody's paging also uses.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            int lPageSize;
            
            // Clause bauen
            String sClause = msGetClause(oClientInfo, sParams);

            // Count
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdCommissionPaymentBatches cpb INNER JOIN tdCommissionPayments cp ON cpb.BatchID = cp.BatchID INNER JOIN tdSalesOrderPosCommissions sopc INNER JOIN tdSalesOrderPos sop ON sopc.OrderPosID = sop.OrderPosID INNER JOIN tdSalesOrders so ON sopc.OrderID = so.OrderID ON cp.CommissionID = sopc.CommissionID INNER JOIN tdRepresentatives r ON sopc.Representative = r.RepresentativeID", msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Pagesize
            if (lCount > 0)
            {
                // Server- Einstellungen
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

                // This is a rounding-up division. For example, with a page size of 50, 101 rows
                // give 100 / 50 + 1 = 3 pages and 100 rows give 99 / 50 + 1 = 2 pages.
                return (lCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }


        /// <summary>
        /// Combines every active filter with AND. Each definition pairs a parameter field name with
        /// a SQL condition template, using $1 for text values and $Date$ for dates. The body, group
        /// footer and page count all call this, so a change here affects all three in the same way.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sSqlClauseDef;

            // Bereichsfilter Stapel
            sSqlClauseDef = "txtBatchFromExt:cpb.BatchDesc>='$1';txtBatchToExt:cpb.BatchDesc<='$1';";
            // Batch, representative and order ranges compare text values, so "From" and "To"
            // limits are applied as string comparisons on the description or number columns.
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSqlClauseDef, sParams));

            // Bereichsfilter Vertreter
            sSqlClauseDef = "txtRepresentativeFromExt:r.RepresentativeNumber>='$1';txtRepresentativeToExt:r.RepresentativeNumber<='$1';";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSqlClauseDef, sParams));

            // Bereichsfilter Belegnummer
            sSqlClauseDef = "txtOrderFromExt:so.OrderNumber>='$1';txtOrderToExt:so.OrderNumber<='$1';";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSqlClauseDef, sParams));

            // Zeitraum
            sSqlClauseDef = "txtDateFrom:cp.PaymentDate>=$Date$;txtDateTo:cp.PaymentDate<=$Date$;";
            // The date range applies to the payment date, not to the order date or the batch date.
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSqlClauseDef, sParams));

            // Divisionsfilter wenn Checkbox nicht angehakt ist
            bool bAllDivisions = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions"));
            // Unless "all divisions" is checked, only orders from the client's current division
            // number are included.
            if (!bAllDivisions)
                sClause = sClause.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // The result is empty only when no filter field is set and all divisions are selected.
            return sClause;
        }
    }
}
