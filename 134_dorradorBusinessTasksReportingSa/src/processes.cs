/*
 * Produces the generation log for contract batches through the IRptInterface members: caption,
 * header, body rows, group titles and page count. The chkDetails parameter switches every member
 * between a summary with one row per batch and a detail list with one row per contract result.
 * Header columns, SELECT list and row count therefore have to change together. msGetClause
 * supplies the shared filter for grsGetRptBody and glGetRptPageCount. After paging, the detail
 * body converts order amounts into the currency chosen in cboCurrency. No totals or group footers
 * are produced.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
    public class Processes : IRptInterface
    {
        #region IRptInterface Members

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {

            string sRet;
            // An empty or missing chkDetails selects the caption without positions; any non-empty
            // value, whatever its content, selects the detailed caption.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Generierungsprotokoll ohne Positionen");
            }
            else
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Generierungsprotokoll mit Positionen");
            }
            return sRet;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Info String der Berichtsfussleiste
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                Recordset rs;
                // RptGroupValue carries the batch ID of the current group, which the detail body
                // exposes as RptGroupBatchID; it goes through glCInt before it is put into the SQL
                // text.
                string sSQL = "SELECT BatchDesc,CreationDate,DueDate FROM tdSalesOrderContractBatches WHERE ContractBatchID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "").glCInt().ToString();
                rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                //Gruppenbezeichnung, Datum, fälligkeit
                string sRet = rs.get_Fields("BatchDesc").sValue;
                // The title is built from the first returned row: description, translated creation
                // label, creation date, translated due label and due date, with the parts
                // separated by " ; ".
                return sRet + " ; " + Dictionary.gsTranslate(oClientInfo, " erstellt am: ") + " " + rs.get_Fields("CreationDate").sValue +
                    " ; " + Dictionary.gsTranslate(oClientInfo, " für die Fälligkeit am: ") + " " + rs.get_Fields("DueDate").sValue;
            }
            else
            {
                // Every other info string is left empty.
                return "";
            }

        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader;
            oHeader = new clsRptHeader();

            // Each header item below stands for one visible body column of grsGetRptBody, in the
            // same order. In this branch the four items match the four SELECT columns of the
            // summary query, so a column added on one side needs its twin on the other.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                oHeader.gAddItem("100", "Beschreibung");
                oHeader.gAddItem("50", "erstellt am");
                oHeader.gAddItem("50", "Fälligkeit");
                oHeader.gAddItem("100", "Anzahl an Belegen");
            }
            else
            {
                oHeader.gAddItem("20", "Beleg-Nr");
                oHeader.gAddItem("20", "Datum");
                oHeader.gAddItem("20", "KundenNr");
                oHeader.gAddItem("*", "Kurzbezeichnung");
                oHeader.gAddItem("20", "VertragsNr", wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_LEFT, "", 2);
                oHeader.gAddItem("50", "Vertragskreis");
                oHeader.gAddItem("30", "WKZ");
                oHeader.gAddItem("50", "Netto", nAlign: wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_RIGHT);
                oHeader.gAddItem("50", "Steuer", nAlign: wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_RIGHT);
                oHeader.gAddItem("50", "Brutto", nAlign: wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_RIGHT);
                // chkShowOrderCurr takes precedence over chkShowIntervall, exactly as in the
                // body's SELECT; with both set, only the order-currency columns appear.
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderCurr", "").bIsNotNullOrEmpty())
                {
                    oHeader.gAddItem("30", "Wkz. Beleg");
                    oHeader.gAddItem("50", "Netto Beleg", nAlign: wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_RIGHT);
                    oHeader.gAddItem("50", "Steuer Beleg", nAlign: wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_RIGHT);
                    oHeader.gAddItem("50", "Brutto Beleg", nAlign: wfIRptInterface.PublicEnums.wfEnumAligns.RPT_ALIGN_RIGHT);
                }
                else if (XmlFunctions.gsGetXMLText(sParams, "chkShowIntervall", "").bIsNotNullOrEmpty())
                {
                    oHeader.gAddItem("50", "Von");
                    oHeader.gAddItem("50", "Bis");
                }
                // The processing status column always comes last, matching the COALESCE column
                // that the body appends last.
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowError", "").bIsNotNullOrEmpty())
                {
                    oHeader.gAddItem("250", "Verarbeitungsstatus");
                }

            }
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs, rs2;
            string strSQL;
            int lPageSize;
            string strSort = "";
            // cboCurrency is the target currency for the Wish amounts in detail mode; it is used
            // only in the conversion loop after paging.
            string sCurrWish = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");

            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Summary mode gives one row per batch with the count of its contract results.
            // ContractBatchID is in the GROUP BY so that two batches with equal description,
            // creation date and due date stay separate rows.
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                strSQL = "SELECT tdSalesOrderContractBatches.BatchDesc, tdSalesOrderContractBatches.CreationDate, " +
                    "tdSalesOrderContractBatches.DueDate, Count(tdSalesOrderContractResults.ContractBatchID) AS Anzahl " +
                    "FROM tdSalesOrderContractBatches INNER JOIN tdSalesOrderContractResults ON " +
                    "tdSalesOrderContractBatches.ContractBatchID = tdSalesOrderContractResults.ContractBatchID " +
                    " WHERE " + msGetClause(oClientInfo, sParams) +
                    " GROUP BY tdSalesOrderContractBatches.BatchDesc, " +
                    " tdSalesOrderContractBatches.CreationDate, " +
                    " tdSalesOrderContractBatches.DueDate, " +
                        " tdSalesOrderContractBatches.ContractBatchID " +
                    " ORDER BY tdSalesOrderContractBatches.BatchDesc DESC ";

            }
            else
            {
                // Belegnummer, Belegdatum, kundennummer, suchbegriff , nettobetrag, bruttobetrag
                strSQL =
               "SELECT " +
                    " tdSalesOrderContractBatches.ContractBatchID AS RptGroupBatchID, tdSalesOrderContractResults.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber," +
                    " tdSalesOrders.BookingDate, tdSalesOrders.CustomerNumber, tdSalesOrders.Matchcode, tdSalesOrderContractResults.ContractID AS EntityContracts," +
                    " tdSalesOrderContracts.ContractNumber,tdSalesOrderContracts.ContractTypeName, ";
                // Don't touch in the first select list - we rely on here on this "bad" return order 
                //i.S.Einheitlichkeit mit der Berechnung des Vertragscontrollings . . 

                strSQL = strSQL + "tdSalesOrders.CurrUnit AS CurrUnitWish, (tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum) AS OrderSumWish, " +
                    "tdSalesOrders.TaxSum AS TaxSumWish, tdSalesOrders.OrderSumGross AS OrderSumGrossWish ";

                // Booking date and exchange rate are fetched only as inputs for the currency
                // conversion loop below.
                strSQL += ", tdSalesOrders.BookingDate AS hiddenBookingDate, tdSalesOrders.CurrRate AS hiddenCurrRate ";
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowOrderCurr", "").bIsNotNullOrEmpty())
                    strSQL = strSQL + ", tdSalesOrders.CurrUnit AS CurrUnitOrder, (tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum) AS OrderSumOrder, " +
                        "tdSalesOrders.TaxSum AS TaxSumOrder, tdSalesOrders.OrderSumGross AS OrderSumGrossOrder ";
                else if (XmlFunctions.gsGetXMLText(sParams, "chkShowIntervall", "").bIsNotNullOrEmpty())
                    strSQL = strSQL + ", tdSalesOrderContractResults.StartDate, tdSalesOrderContractResults.EndDate ";
                // Result rows without error text show the translated word OK, which is quoted
                // through gs2Sql.
                if (XmlFunctions.gsGetXMLText(sParams, "chkShowError", "").bIsNotNullOrEmpty())
                    strSQL = strSQL + ", COALESCE(tdSalesOrderContractResults.ErrorText," + dorrador.Sys.Data.Extensions.gs2Sql(Dictionary.gsTranslate(oClientInfo, "OK")) + ") ";

                // The LEFT JOIN keeps contract results that have no matching sales order, such as
                // the OrderID = 0 rows that cboError can select; their order columns come back
                // null.
                strSQL = strSQL + "FROM ((tdSalesOrderContractBatches INNER JOIN tdSalesOrderContractResults ON tdSalesOrderContractBatches.ContractBatchID = tdSalesOrderContractResults.ContractBatchID) LEFT JOIN tdSalesOrders ON tdSalesOrderContractResults.OrderID = tdSalesOrders.OrderID) INNER JOIN tdSalesOrderContracts ON tdSalesOrderContractResults.ContractID = tdSalesOrderContracts.ContractID ";


                // With an unknown or empty cboSort strSort stays empty and the ORDER BY ends
                // after BatchDesc DESC.
                switch (XmlFunctions.gsGetXMLText(sParams, "cboSort", ""))
                {
                    case "0":
                        strSort = "tdSalesOrders.OrderNumber ";
                        break;
                    case "1":
                        strSort = "tdSalesOrders.CustomerNumber, tdSalesOrders.OrderNumber ";
                        break;
                    case "2":
                        strSort = "tdSalesOrders.Matchcode, tdSalesOrders.OrderNumber ";
                        break;
                    case "3":
                        strSort = "tdSalesOrderContracts.ContractNumber, tdSalesOrders.OrderNumber ";
                        break;
                }
                // Batches are always ordered by description descending first, so cboSort only
                // orders rows inside a batch. For example, cboSort "1" gives ORDER BY
                // tdSalesOrderContractBatches.BatchDesc DESC, tdSalesOrders.CustomerNumber,
                // tdSalesOrders.OrderNumber.
                strSQL = strSQL + " WHERE " + msGetClause(oClientInfo, sParams) + " ORDER BY tdSalesOrderContractBatches.BatchDesc DESC" + (strSort.bIsNullOrEmpty() ? "" : ", " + strSort);

            }


            // Paging happens in the database, so the conversion below touches only the rows of the
            // requested page.
            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, strSQL);

            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                return rs;
            }
            else
            {

                // The converted amounts are written into the copy rs2, and rs2 is what gets
                // returned.
                rs2 = DataTools.grsCopyRecordset(rs);
                rs = null;
                while (rs2.EOF == false)
                {
                    // Rows already in the target currency are left unchanged. In every other row,
                    // net, tax and gross are converted from the row's own currency at its booking
                    // date, passing the stored order rate, or 0 when that rate is null.
                    if (rs2.get_Fields("CurrUnitWish").sValue != sCurrWish)
                    {
                        double dRate;
                        if (rs2.get_Fields("hiddenCurrRate").Value.IsDBNull())
                            dRate = 0.0D;
                        else
                            dRate = rs2.get_Fields("hiddenCurrRate").dValue;
                        rs2.get_Fields("OrderSumWish").Value =
                            Currencies.gcCurrConvert(oClientInfo, rs2.get_Fields("OrderSumWish").cValue, rs2.get_Fields("hiddenBookingDate").dtValue,
                                                     rs2.get_Fields("CurrUnitWish").sValue, dRate,
                                                     sCurrWish, 0.0, true);
                        rs2.get_Fields("TaxSumWish").Value =
                            Currencies.gcCurrConvert(oClientInfo, rs2.get_Fields("TaxSumWish").cValue, rs2.get_Fields("hiddenBookingDate").dtValue,
                                                     rs2.get_Fields("CurrUnitWish").sValue, dRate,
                                                     sCurrWish, 0.0, true);
                        rs2.get_Fields("OrderSumGrossWish").Value =
                            Currencies.gcCurrConvert(oClientInfo, rs2.get_Fields("OrderSumGrossWish").cValue, rs2.get_Fields("hiddenBookingDate").dtValue,
                                                     rs2.get_Fields("CurrUnitWish").sValue, dRate,
                                                     sCurrWish, 0.0, true);
                        // The unit is overwritten last because each conversion call above reads
                        // CurrUnitWish as its source currency. Moving this line up would make the
                        // later calls convert from the target currency into itself. The Order
                        // columns are never changed, so they keep the order currency.
                        rs2.get_Fields("CurrUnitWish").Value = sCurrWish;
                    }
                    rs2.MoveNext();
                }
                return rs2;
            }

        }

        /// <summary>
        /// This report produces no totals footer.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Gesamt-Summenfussleiste
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {


            int lPageSize;
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lCount;
            if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNullOrEmpty())
            {
                // Summary mode counts distinct batch IDs, which equals the number of grouped rows
                // the summary body returns.
                lCount = DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderContractBatches INNER JOIN tdSalesOrderContractResults ON tdSalesOrderContractBatches.ContractBatchID = tdSalesOrderContractResults.ContractBatchID ",
                    msGetClause(oClientInfo, sParams), "Distinct tdSalesOrderContractBatches.ContractBatchID", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                // Detail mode counts result rows. tdSalesOrders is joined here because in this
                // mode msGetClause's customer range refers to its columns directly.
                string sSQL = "SELECT Count(tdSalesOrderContractBatches.ContractBatchID) AS Anzahl FROM (tdSalesOrderContractBatches INNER JOIN tdSalesOrderContractResults ON tdSalesOrderContractBatches.ContractBatchID = tdSalesOrderContractResults.ContractBatchID) LEFT JOIN tdSalesOrders ON tdSalesOrderContractResults.OrderID = tdSalesOrders.OrderID ";

                sSQL = sSQL + " WHERE " + msGetClause(oClientInfo, sParams);

                Recordset rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

                lCount = rs.get_Fields("Anzahl").lValue;
            }

            // Rounds up to whole pages: 101 rows at page size 50 give (100 / 50) + 1 = 3, 100 rows
            // give 2, and no rows give 0 pages.
            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;

        }



        /// <summary>
        /// This report produces no group footer.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        #endregion


        #region local  Functions
        /// <summary>
        /// Builds the WHERE text shared by body and page count; returns 1=1 when no filter is
        /// set, because the callers always append WHERE.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string strSQL = "";

            string sCreator = XmlFunctions.gsGetXMLText(sParams, "cboCreatorName", "");
            // The creator condition is added only when cboCreatorName is set, with the name quoted
            // through gs2Sql.
            strSQL = strSQL.gsClauseAnd("tdSalesOrderContractBatches.UserName = " + sCreator.gs2Sql(), sCreator.bIsNotNullOrEmpty());
            // Each entry pairs a parameter name with a condition in which $1 stands for that
            // parameter's value; gsBuildClauseFromXML turns the entries that are set into the
            // customer number range.
            string strHelp = "txtCustomerFromExt:tdSalesOrders.CustomerNumber>='$1';txtCustomerToExt:tdSalesOrders.CustomerNumber<='$1'";
            string strTmp = XmlFunctions.gsBuildClauseFromXML(strHelp, sParams);
            if (strTmp.bIsNotNullOrEmpty())
            {
                // In detail mode tdSalesOrders is in the FROM list, so the range is used directly.
                // The summary query does not join tdSalesOrders, so there the range is checked
                // through a subquery on OrderID.
                if (XmlFunctions.gsGetXMLText(sParams, "chkDetails", "").bIsNotNullOrEmpty())
                {
                    strSQL = strSQL.gsClauseAnd(strTmp);
                }
                else
                {
                    strSQL = strSQL.gsClauseAnd("tdSalesOrderContractResults.OrderID IN (SELECT OrderID FROM tdSalesOrders WHERE " +
                        strTmp + ")");
                }
            }
            if (XmlFunctions.gsGetXMLText(sParams, "txtContractBatchesDescExt", "").bIsNotNullOrEmpty())
                strSQL = strSQL.gsClauseAnd("tdSalesOrderContractBatches.ContractBatchID = " + XmlFunctions.gsGetXMLText(sParams, "txtContractBatchesDesc", "").glCInt().ToString());
            string strFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            string strTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

            // Both bounds are inclusive, and each is applied only when its text parses as a date;
            // anything else adds no condition.
            if (strFrom.IsDate())
                strSQL = strSQL.gsClauseAnd("tdSalesOrderContractBatches.CreationDate >=" + DataTools.gsDate2Sql(strFrom));
            if (strTo.IsDate())
                strSQL = strSQL.gsClauseAnd("tdSalesOrderContractBatches.CreationDate <=" + DataTools.gsDate2Sql(strTo));

            // sollen fehlerhaftet contracts mit angezeigt werden
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowError", "").bIsNotNullOrEmpty())
                switch (XmlFunctions.gsGetXMLText(sParams, "cboError", ""))
                {
                    case "0":
                        break;
                    case "1":
                        //where als OrderID zulässig aber mit OrderID=0.

                        strSQL = strSQL.gsClauseAnd("tdSalesOrderContractResults.OrderID =0");
                        break;
                    case "2":
                        strSQL = strSQL.gsClauseAnd("tdSalesOrderContractResults.OrderID > 0");

                        break;
                }

            if (strSQL.bIsNullOrEmpty())
                strSQL = "1=1";

            return strSQL;

        }

        #endregion
    }
}
