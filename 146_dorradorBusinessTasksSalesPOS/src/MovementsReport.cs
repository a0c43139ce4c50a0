/*
 * Builds a point-of-sale movements report from sales orders, pay-ins and pay-outs, and open-item
 * payments, and serves it through the report interface. msGetTables assembles one UNION ALL
 * derived table from the XML parameters; the page count, the paged body and the group footers all
 * query it, so they see the same rows and filters. The cboGroup parameter ("1", "2" or "3") groups
 * by point of sale, then currency, then payment condition, and it drives the body's group key and
 * sort order, the header's columns, the group heading text and the footer totals. A sales order or
 * open item with several payments yields one row per payment, so the body blanks repeated order
 * values and the footer counts them only once per run of rows.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Sales.POS
{
    public class MovementsReport : IRptInterface
    {
        #region wfIRptInterface Funktionen

        /// <summary>
        /// The caption ignores sParams; the fixed text is passed through Dictionary for the client.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Kassenbewegungen");
        }

        /// <summary>
        /// Only Header1 produces text: the group heading. Every other info string returns an empty
        /// string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sInfoString = "";

            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfenRIS_Header1)
            {
                // Expects the semicolon-separated key in the form the body's rptGroupValue column
                // builds, e.g. "12;EUR;3" for point of sale 12, currency EUR and condition 3.
                string sRptGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
                string[] sGroupValues = sRptGroupValue.Split(';');

                // The first key part is always the point-of-sale ID, so the heading starts with
                // that point of sale's description in every grouping.
                sInfoString = DataMethods.gsGetDBValue(oClientInfo, "PointOfSaleDesc", "tdPOSPointOfSales", 
                    "PointOfSaleID=" + DataTypeFunctions.glCInt(sGroupValues[0]).ToString());

                string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboGroup");
                switch (sGroup)
                {
                    case "1":
                        // Nach Kasse
                        break;
                    case "2":
                        // Nach Kasse und Währung
                        sInfoString = sInfoString + " (" + sGroupValues[1] + ")";
                        break;
                    case "3":
                        // Nach Kasse, Währung und Zahlungsart
                        sInfoString = sInfoString + " (" + sGroupValues[1] + ")";
                        sInfoString = sInfoString + ": " + DataMethods.gsGetDBValue(oClientInfo, "ConditionDesc", "tdPaymentConditions",
                            "ConditionID=" + DataTypeFunctions.glCInt(sGroupValues[2]).ToString());
                        break;
                }
            }

            return sInfoString;
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // Column order must match the visible body fields ChangeDate, TypeDesc, OrderNumber,
            // EmployeeName, ConditionDesc, PaymentSum, CurrUnit, Net, TaxValue, Gross,
            // SumCashDiscount.
            clsRptHeader clsRptHeader = new clsRptHeader();
            clsRptHeader.gAddItem("200", "Datum", PublicEnums.wfEnumAligns.wfenRIS_Left, "", 32);
            clsRptHeader.gAddItem("100", "Bewegungsart");
            clsRptHeader.gAddItem("*", "Bewegungsinformation");
            clsRptHeader.gAddItem("100", "Mitarbeiter");
            clsRptHeader.gAddItem("100", "Zahlungsart");

            clsRptHeader.gAddItem("100", "Betrag", PublicEnums.wfEnumAligns.wfenRIS_Right, "", 16);
            clsRptHeader.gAddItem("50", "Währung");
            string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboGroup");
            // Grouping 3 drops the net, tax, gross and discount columns. This matches
            // goGetRptGroupFooter, which adds those totals only for grouping 2.
            if (sGroup != "3")
            {
                clsRptHeader.gAddItem("100", "Netto", PublicEnums.wfEnumAligns.wfenRIS_Right, "", 16);
                clsRptHeader.gAddItem("100", "Steuer", PublicEnums.wfEnumAligns.wfenRIS_Right, "", 16);
                clsRptHeader.gAddItem("100", "Brutto", PublicEnums.wfEnumAligns.wfenRIS_Right, "", 16);
                clsRptHeader.gAddItem("100", "Skonto", PublicEnums.wfEnumAligns.wfenRIS_Right, "", 16);
            }

            // Runs after all items are added, so every caption text is translated.
            clsRptHeader.gbTranslateDescriptions(oClientInfo);
            return clsRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody;

            // Uses the same page-size setting as glGetRptPageCount, so the page count and the
            // pages fetched here agree.
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfenPS_DataGrid);
            string sOrder = "";

            string sRptGroupValue = "";
            string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboGroup");
            // Each grouping sets both the group key and the sort. The sort starts with the same
            // parts, by description rather than ID, and ends with ChangeDate.
            switch (sGroup)
            {
                case "1":
                    // Nach Kasse
                    sRptGroupValue = "m.PointOfSaleID";
                    sOrder = "m.PointOfSaleDesc, m.ChangeDate";
                    break;
                case "2":
                    // Nach Kasse und Währung
                    sRptGroupValue = "(CAST(m.PointOfSaleID AS nvarchar) + ';' + m.CurrUnit)";
                    sOrder = "m.PointOfSaleDesc, m.CurrUnit, m.ChangeDate";
                    break;
                case "3":
                    // Nach Kasse, Währung und Zahlungsart
                    sRptGroupValue = "(CAST(m.PointOfSaleID AS nvarchar) + ';' + m.CurrUnit + ';' + CAST(m.ConditionID AS nvarchar))";
                    sOrder = "m.PointOfSaleDesc, m.CurrUnit, m.ConditionDesc, m.ChangeDate";
                    break;
            }

            // rptGroupValue carries the group key. The hidden fields give the loop below each
            // row's source and record, and they are also exposed to the report.
            string sFields = sRptGroupValue + " AS rptGroupValue, m.Entity AS hiddenEntity, m.RecordID as hiddenRecordID, m.ConditionID as hiddenConditionID, m.ChangeDate, m.TypeDesc, m.OrderNumber, m.EmployeeName, m.ConditionDesc, m.PaymentSum, m.CurrUnit, m.Net, m.TaxValue, m.Gross, m.SumCashDiscount";

            string sTables = msGetTables(oClientInfo, sParams);
            string sFilter = "";
            string sGroupBy = "";

            // No extra filter or GROUP BY is applied; all filtering lives inside the derived table
            // from msGetTables.
            rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sFilter, sGroupBy, sOrder);

            // This tracking state lives only for this page. The first row of every page is never
            // blanked, even if it continues an order from the previous page.
            int lLastPOS = 0;
            int lLastOrderID = 0;
            string sLastEntity = "";
            while (!rsBody.EOF)
            {
                // Only the point-of-sale part of the key is compared, not the currency or
                // condition parts.
                int lGroup = DataTypeFunctions.glCInt(rsBody.get_Fields("rptGroupValue").sValue.Split(';')[0]);
                // A row counts as a repeat only when it matches the previous row's point of sale,
                // source entity and record ID. PayingInOut rows are never altered.
                if (lLastPOS == lGroup && sLastEntity == rsBody.get_Fields("hiddenEntity").sValue)
                {
                    // Blank fields and numbers for double values in a group
                    if (rsBody.get_Fields("hiddenEntity").sValue == "SalesOrders")
                    {
                        // Sales orders join their payments, so each payment row repeats the
                        // order's totals. Example: order 17 paid 30 cash and 70 card, gross 100.
                        // The second row keeps PaymentSum 70, but its Gross becomes 0, so the
                        // column still sums to 100.
                        if (lLastOrderID == rsBody.get_Fields("hiddenRecordID").lValue)
                        {
                            // Sales orders
                            if (sGroup != "3")
                            {
                                rsBody.get_Fields("ChangeDate").Value = "";
                                rsBody.get_Fields("TypeDesc").Value = "";
                                rsBody.get_Fields("OrderNumber").Value = "";
                                rsBody.get_Fields("EmployeeName").Value = "";
                            }
                            rsBody.get_Fields("Net").Value = 0;
                            rsBody.get_Fields("TaxValue").Value = 0;
                            rsBody.get_Fields("Gross").Value = 0;
                        }
                    }
                    else if (rsBody.get_Fields("hiddenEntity").sValue == "OpenItemPayments")
                    {
                        // Every payment row of one open item carries that item's cash discount, so
                        // only the first row in a run keeps it.
                        if (lLastOrderID == rsBody.get_Fields("hiddenRecordID").lValue)
                        {
                            // Open item payments
                            if (sGroup != "3")
                            {
                                rsBody.get_Fields("ChangeDate").Value = "";
                                rsBody.get_Fields("TypeDesc").Value = "";
                                rsBody.get_Fields("OrderNumber").Value = "";
                                rsBody.get_Fields("EmployeeName").Value = "";
                            }
                            rsBody.get_Fields("SumCashDiscount").Value = 0;
                        }
                    }
                }
                // The previous-row state is updated after the check, so each row is compared with
                // the row directly before it.
                lLastOrderID = rsBody.get_Fields("hiddenRecordID").lValue;
                sLastEntity = rsBody.get_Fields("hiddenEntity").sValue;
                lLastPOS = lGroup;
                rsBody.MoveNext();
            }
            // Rewinds the page so the caller reads it from the first row.
            rsBody.MoveFirst();

            return rsBody;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // This report has no overall footer.
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Without a group value no footer is produced.
            if (vntGroupValue == null) return null;

            clsRptFooter clsRptFooter = new clsRptFooter();

            string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboGroup");
            // Grouping 1 gets an empty footer with no items. Only groupings 2 and 3 total their
            // group.
            if (sGroup != "1")
            {
                // Sums are computed over all rows of the group, not just the current page.
                string sFields = "m.Entity AS hiddenEntity, m.RecordID as hiddenRecordID, m.PaymentSum, m.Net, m.TaxValue, m.Gross, m.SumCashDiscount";

                string sTables = msGetTables(oClientInfo, sParams);

                string sGroupValues = Convert.ToString(vntGroupValue);
                string[] sGroupValuesArr = sGroupValues.Split(';');
                // The group key is split back into filters: the point of sale always, the currency
                // when there is a second part, the condition when there is a third.
                string sFilter = "m.PointOfSaleID=" + DataTypeFunctions.glCInt(sGroupValuesArr[0]).ToString();
                if (sGroupValuesArr.Length > 1)
                {
                    sFilter = DataTools.gsClauseAnd(sFilter, "m.CurrUnit=" + sGroupValuesArr[1].gs2Sql());
                }
                if (sGroupValuesArr.Length > 2)
                {
                    sFilter = DataTools.gsClauseAnd(sFilter, "m.ConditionID=" + DataTypeFunctions.glCInt(sGroupValuesArr[2]).ToString());
                }

                // No sort order is requested, so the de-duplication below works on runs of rows in
                // the order the database returns them.
                Recordset rsSums = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sFilter);
                decimal cSumAmount = 0;
                decimal cSumNet = 0;
                decimal cSumTax = 0;
                decimal cSumGross = 0;
                decimal cSumCashDiscount = 0;
                int lLastOrderID = 0;
                string sLastEntity = "";
                while (!rsSums.EOF)
                {
                    // The payment amount counts on every row.
                    cSumAmount += rsSums.get_Fields("PaymentSum").cValue;
                    // Order or open-item totals count only on the first row of each run with the
                    // same entity and record ID. With the order 17 example, Gross adds 100 once
                    // while the amount adds 30 + 70.
                    if (lLastOrderID != rsSums.get_Fields("hiddenRecordID").lValue 
                        || sLastEntity != rsSums.get_Fields("hiddenEntity").sValue)
                    {
                        cSumNet += rsSums.get_Fields("Net").cValue;
                        cSumTax += rsSums.get_Fields("TaxValue").cValue;
                        cSumGross += rsSums.get_Fields("Gross").cValue;
                        cSumCashDiscount += rsSums.get_Fields("SumCashDiscount").cValue;
                    }
                    sLastEntity = rsSums.get_Fields("hiddenEntity").sValue;
                    lLastOrderID = rsSums.get_Fields("hiddenRecordID").lValue;
                    rsSums.MoveNext();
                }

                // Builds the same description text as gsGetRptInfoString's Header1 heading, this
                // time from the footer's group value.
                string sInfoString = DataMethods.gsGetDBValue(oClientInfo, "PointOfSaleDesc", "tdPOSPointOfSales",
                    "PointOfSaleID=" + DataTypeFunctions.glCInt(sGroupValuesArr[0]).ToString());

                switch (sGroup)
                {
                    case "1":
                        // Nach Kasse
                        break;
                    case "2":
                        // Nach Kasse und Währung
                        sInfoString = sInfoString + " (" + sGroupValuesArr[1] + ")";
                        break;
                    case "3":
                        // Nach Kasse, Währung und Zahlungsart
                        sInfoString = sInfoString + " (" + sGroupValuesArr[1] + ")";
                        sInfoString = sInfoString + ": " + DataMethods.gsGetDBValue(oClientInfo, "ConditionDesc", "tdPaymentConditions",
                            "ConditionID=" + DataTypeFunctions.glCInt(sGroupValuesArr[2]).ToString());
                        break;
                }

                // The whole composed label, including "Total ", is passed to translation. The four
                // blank items fill the Bewegungsart to Zahlungsart columns so the sum lands under
                // Betrag.
                clsRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Total " + sInfoString), PublicEnums.wfEnumAligns.wfenRIS_Right);
                clsRptFooter.gAddItem("", PublicEnums.wfEnumAligns.wfenRIS_Right);
                clsRptFooter.gAddItem("", PublicEnums.wfEnumAligns.wfenRIS_Right);
                clsRptFooter.gAddItem("", PublicEnums.wfEnumAligns.wfenRIS_Right);
                clsRptFooter.gAddItem("", PublicEnums.wfEnumAligns.wfenRIS_Right);
                clsRptFooter.gAddItem(StringFunctions.Format(cSumAmount, "#,##0.00"), PublicEnums.wfEnumAligns.wfenRIS_Right);
                // The currency total goes under Währung. Groupings 2 and 3 always have this second
                // key part.
                clsRptFooter.gAddItem(sGroupValuesArr[1], PublicEnums.wfEnumAligns.wfenRIS_Left);

                // Only grouping 2 adds the four totals, because the grouping 3 header has no such
                // columns.
                if (sGroup == "2")
                {
                    clsRptFooter.gAddItem(StringFunctions.Format(cSumNet, "#,##0.00"), PublicEnums.wfEnumAligns.wfenRIS_Right);
                    clsRptFooter.gAddItem(StringFunctions.Format(cSumTax, "#,##0.00"), PublicEnums.wfEnumAligns.wfenRIS_Right);
                    clsRptFooter.gAddItem(StringFunctions.Format(cSumGross, "#,##0.00"), PublicEnums.wfEnumAligns.wfenRIS_Right);
                    clsRptFooter.gAddItem(StringFunctions.Format(cSumCashDiscount, "#,##0.00"), PublicEnums.wfEnumAligns.wfenRIS_Right);
                }
            }

            return clsRptFooter;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sTables = msGetTables(oClientInfo, sParams);
            // Counts every row of the derived table, with the same filters the body uses.
            int lRecordsTotal = DataMethods.glGetDBCount(oClientInfo, sTables);

            if (lRecordsTotal > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfenPS_DataGrid);
                // Rounds up to whole pages: 45 rows at page size 20 gives 44 / 20 + 1 = 3, and 40
                // rows gives 2.
                return ((lRecordsTotal - 1) / lPageSize + 1);
            }
            else return 0;
        }

        #endregion

        /// <summary>
        /// Returns a parenthesized UNION ALL subquery aliased "m". All callers reference its
        /// columns as m.&lt;name&gt;.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables = string.Empty;
            string sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            sTables += "(" + Environment.NewLine;

            // In a UNION the first SELECT names the columns, so m.ChangeDate, m.OrderNumber and
            // m.PaymentSum also hold the other branches' dates, descriptions and amounts. Every
            // branch must keep these 16 columns in this order.
            sTables += "    SELECT 'SalesOrders' AS Entity, so.OrderID AS RecordID, pos.PointOfSaleID, pos.PointOfSaleDesc, so.ChangeDate, sot.TypeDesc, so.OrderNumber, a.Matchcode AS EmployeeName," + Environment.NewLine;
            // Amounts are multiplied by -1 * Sign(Fincancials). With Fincancials = -1, gross 100
            // stays 100; with 1 it becomes -100; with 0 it becomes 0.
            sTables += "        pc.ConditionID, pc.ConditionDesc, (sop.PaymentSum*-1*Sign(sot.Fincancials)) AS PaymentSum, so.CurrUnit, " + Environment.NewLine;
            sTables += "        ((so.OrderSumGross-so.TaxSum)*-1*Sign(sot.Fincancials)) AS Net," + Environment.NewLine;
            sTables += "        (so.TaxSum*-1*Sign(sot.Fincancials)) AS TaxValue," + Environment.NewLine;
            sTables += "        (so.OrderSumGross*-1*Sign(sot.Fincancials)) AS Gross," + Environment.NewLine;
            sTables += "        0 AS SumCashDiscount " + Environment.NewLine;
            sTables += "    FROM tdSalesOrders so " + Environment.NewLine;
            sTables += "        INNER JOIN tdSalesOrderTypes sot ON sot.OrderType=so.OrderType" + Environment.NewLine;
            // The LEFT JOIN yields one row per payment and repeats the order totals on each. An
            // order with no payment rows appears once, with NULL payment and condition.
            sTables += "        LEFT JOIN tdSalesOrderPayments sop ON sop.OrderID=so.OrderID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdPaymentConditions pc ON pc.ConditionID=sop.PaymentCondition" + Environment.NewLine;
            sTables += "        LEFT JOIN tdEmployees e ON e.EmployeeID=so.EmployeeID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdAddresses a ON a.AddressID=e.AddressID" + Environment.NewLine;
            sTables += "        INNER JOIN tdPOSPointOfSales pos ON pos.PointOfSaleID=so.POSPointOfSaleID " + Environment.NewLine;
            // This base condition is always present, so this branch always gets a WHERE clause.
            string sFilter = "so.OrderState IN (1,3) AND so.POSPointOfSaleID IS NOT NULL";
            sFilter = DataTools.gsClauseAnd(sFilter, msGetClause(oClientInfo, sParams));
            if (DataTypeFunctions.IsDate(sDateFrom) || DataTypeFunctions.IsDate(sDateTo))
            {
                // Dates are compared after casting to DATE, so both bounds are inclusive whole
                // days. A bound that is not a valid date is left out.
                if (DataTypeFunctions.IsDate(sDateFrom)) sFilter = DataTools.gsClauseAnd(sFilter, "CAST(so.ChangeDate AS DATE)>=" + DataTools.gsDate2Sql(sDateFrom));
                if (DataTypeFunctions.IsDate(sDateTo)) sFilter = DataTools.gsClauseAnd(sFilter, "CAST(so.ChangeDate AS DATE)<=" + DataTools.gsDate2Sql(sDateTo));
            }
            sTables += "    WHERE " + sFilter + Environment.NewLine;

            sTables += "UNION ALL" + Environment.NewLine;

            // A row with IsPayingOut = -1 is labelled as a pay-out and its amount is negated. Any
            // other value is a pay-in with a positive amount.
            sTables += "    SELECT 'PayingInOut' AS Entity, pio.PayingInOutID AS RecordID, pos.PointOfSaleID, pos.PointOfSaleDesc, pio.CreationDate, (CASE WHEN pio.IsPayingOut=-1 THEN 'Auszahlung' ELSE 'Einzahlung' END) AS TypeDesc," + Environment.NewLine;
            sTables += "        COALESCE(pio.ManualDescription, piot.PayingInOutTypeDesc) AS PayingInOutDesc, a.Matchcode AS EmployeeName, " + Environment.NewLine;
            sTables += "        pc.ConditionID, pc.ConditionDesc, (CASE WHEN pio.IsPayingOut=-1 THEN pio.Amount*-1 ELSE pio.Amount END) AS Amount, pio.CurrUnit, " + Environment.NewLine;
            sTables += "        0 AS Net, 0 AS TaxValue, 0 AS Gross, 0 AS SumCashDiscount" + Environment.NewLine;
            sTables += "    FROM tdPOSPayingInOut pio " + Environment.NewLine;
            sTables += "        LEFT JOIN tdPOSPayingInOutTypes piot ON piot.PayingInOutTypeID=pio.PayingInOutTypeID" + Environment.NewLine;
            sTables += "        INNER JOIN tdPOSPointOfSales pos ON pos.PointOfSaleID=pio.PointOfSaleID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdEmployees e ON e.EmployeeID=pio.EmployeeID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdAddresses a ON a.AddressID=e.AddressID" + Environment.NewLine;
            // The payment condition is reached through the point of sale's account for this
            // currency. Rows with no matching mapping keep a NULL condition.
            sTables += "        LEFT JOIN tdPOSPointOfSaleCurrencies posc ON posc.PointOfSaleID=pos.PointOfSaleID AND posc.CurrUnit=pio.CurrUnit" + Environment.NewLine;
            sTables += "        LEFT JOIN tdPOSPaymentConditionImpersonalAccounts pcia ON pcia.ImpersonalAccount=posc.ImpersonalAccountPOS AND pcia.CurrUnit=pio.CurrUnit" + Environment.NewLine;
            sTables += "        LEFT JOIN tdPaymentConditions pc ON pc.ConditionID=pcia.ConditionID" + Environment.NewLine;
            // This branch has no base condition, so the filter can be empty. The WHERE clause is
            // therefore added only when something was collected.
            sFilter = msGetClause(oClientInfo, sParams);
            if (DataTypeFunctions.IsDate(sDateFrom) || DataTypeFunctions.IsDate(sDateTo))
            {
                if (DataTypeFunctions.IsDate(sDateFrom)) sFilter = DataTools.gsClauseAnd(sFilter, "CAST(pio.CreationDate AS DATE)>=" + DataTools.gsDate2Sql(sDateFrom));
                if (DataTypeFunctions.IsDate(sDateTo)) sFilter = DataTools.gsClauseAnd(sFilter, "CAST(pio.CreationDate AS DATE)<=" + DataTools.gsDate2Sql(sDateTo));
            }
            if (sFilter.bIsNotNullOrEmpty())
            {
                sTables += "    WHERE " + sFilter + Environment.NewLine;
            }

            sTables += "UNION ALL" + Environment.NewLine;

            // RecordID is the open item ID, so all payments on one open item share it. The body
            // and footer use this to show the item's discount once.
            sTables += "    SELECT 'OpenItemPayments' AS Entity, oip.OpenItemID AS RecordID, pos.PointOfSaleID, pos.PointOfSaleDesc, oip.PaymentDate, 'OP-Zahlung' AS TypeDesc, " + Environment.NewLine;
            sTables += "        oidm.OpenItemNr, a.Matchcode AS EmployeeName, " + Environment.NewLine;
            sTables += "        pc.ConditionID, pc.ConditionDesc, oip.AmountPayed, oip.CurrUnit," + Environment.NewLine;
            sTables += "        0 AS Net, 0 AS TaxValue, 0 AS Gross, oidm.SumCashDiscount" + Environment.NewLine;
            sTables += "    FROM tdPOSOpenItemPayments oip " + Environment.NewLine;
            sTables += "        INNER JOIN tdOpenItemsDebtMain oidm ON oidm.OpenItemID=oip.OpenItemID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdPaymentConditions pc ON pc.ConditionID=oip.PaymentConditionID" + Environment.NewLine;
            sTables += "        INNER JOIN tdPOSPointOfSales pos ON pos.PointOfSaleID=oip.PointOfSaleID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdEmployees e ON e.EmployeeID=oip.EmployeeID" + Environment.NewLine;
            sTables += "        LEFT JOIN tdAddresses a ON a.AddressID=e.AddressID" + Environment.NewLine;
            // Only payments flagged IsPaymentComplete = -1 appear.
            sFilter = "oip.IsPaymentComplete=-1";
            sFilter = DataTools.gsClauseAnd(sFilter, msGetClause(oClientInfo, sParams));
            if (DataTypeFunctions.IsDate(sDateFrom) || DataTypeFunctions.IsDate(sDateTo))
            {
                if (DataTypeFunctions.IsDate(sDateFrom)) sFilter = DataTools.gsClauseAnd(sFilter, "CAST(oip.PaymentDate AS DATE)>=" + DataTools.gsDate2Sql(sDateFrom));
                if (DataTypeFunctions.IsDate(sDateTo)) sFilter = DataTools.gsClauseAnd(sFilter, "CAST(oip.PaymentDate AS DATE)<=" + DataTools.gsDate2Sql(sDateTo));
            }
            sTables += "    WHERE " + sFilter + Environment.NewLine;

            sTables += ") AS m" + Environment.NewLine;

            return sTables;
        }

        /// <summary>
        /// Builds the optional point-of-sale and employee restriction. Every SELECT in msGetTables
        /// defines the aliases pos and e, so the same clause fits all three. IDs of zero or less
        /// add no condition, and with neither set the result is empty.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sFilter = "";
            int lPointOfSaleID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtPointOfSaleID"));
            if (lPointOfSaleID > 0) sFilter = DataTools.gsClauseAnd(sFilter, "pos.PointOfSaleID=" + lPointOfSaleID.ToString());
            int lEmployeeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtEmployeeID"));
            // e comes from a LEFT JOIN, so when an employee is chosen, rows without an employee
            // drop out.
            if (lEmployeeID > 0) sFilter = DataTools.gsClauseAnd(sFilter, "e.EmployeeID=" + lEmployeeID.ToString());
            return sFilter;
        }


    }
}
