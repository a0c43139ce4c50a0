/*
 * Builds a paged purchase invoice journal report for one year and one order number range, with a
 * caption, column header, body rows, tax-key footers and a page count. The body and the page count
 * share the join from msTables and the filter from msGetClause, and the footer reuses that filter.
 * goGetRptHeader fills the two attribute fragments that grsGetRptBody appends to its SQL and that
 * goGetRptFooter uses to pad its cells, so until the header has run those fragments are empty and
 * no attribute columns appear. The footer is called again and again through sRepeatParam, once for
 * the grand total and then once per tax key, until it returns null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class InvoiceJournalInfo : IRptInterface
    {
        /// <summary>
        /// SELECT fragment for attribute columns, written by ReportingTools.gAddAttributeColumns in
        /// goGetRptHeader and appended to the body's column list; the footer counts its
        /// "av4000.Attr_" occurrences to add one empty cell per attribute column.
        /// </summary>
        private string sAttrFieldsPurchaseOrders = "";
        /// <summary>
        /// Join fragment for those attribute columns, appended after the supplier and address joins
        /// in the body query.
        /// </summary>
        private string sAttrTablesPurchaseOrders = "";

        /// <summary>
        /// Builds the caption as &lt;br&gt;-separated lines: the year and number range read from
        /// the XML parameters, a division line only when the range's IncludeDivision flag is set,
        /// then the translated closing word.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRet;
            string sDivisionDesc;
            int lYear;
            int lDivisionNr;
            string sNumberRange;

            lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear",""));
            sNumberRange = XmlFunctions.gsGetXMLText(sParams, "cboNumberRange","");
            sRet = Dictionary.gsTranslate(oClientInfo, "Rechnungseingangsbuch") + " " + lYear.ToString() + "<br>";
            sRet = sRet + Dictionary.gsTranslate(oClientInfo, "Nummernkreis") + " " + sNumberRange + "<br>";
            // Uses the same tdOrderNumberRanges lookup as msGetClause (OrderType 0 and this
            // range), so the caption names a division exactly when the rows are filtered by the
            // client's division.
            bool IncludeDivision = DataMethods.gbGetDBValue(oClientInfo, "IncludeDivision", "tdOrderNumberRanges", "OrderType=0 AND NumberRange=" + DataTools.gsStr2Sql(sNumberRange), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!IncludeDivision)
            {
                lDivisionNr = 0;
            }
            else
            {
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
                sDivisionDesc = DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID=" + lDivisionNr.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                sRet = sRet + Dictionary.gsTranslate(oClientInfo, "Betriebsstätte") + " " + sDivisionDesc + "<br>";
            }
            sRet = sRet + Dictionary.gsTranslate(oClientInfo, "Infodruck");
            return sRet;
        }

        /// <summary>
        /// Every info string is empty for this report.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Declares 18 fixed columns before any attribute columns; goGetRptFooter emits the same 18
        /// cells, so its label falls under Kurzbezeichnung, its currency under WKZ and its three
        /// sums under Netto, Steuer and Brutto.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            oRptHeader.gAddItem( "50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "50", "Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "30", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "20", "Art", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "50", "Lieferantennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "30", "Umsatzsteuer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem( "30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "50", "Netto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem( "50", "Steuer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem( "50", "Brutto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem( "30", "Wkz. Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem( "50", "Netto Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem( "50", "Steuer Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem( "50", "Brutto Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            // Fälligkeit and Betreff are added with the hidden style; they line up with the
            // PaymentTargetDate and ReferenceText columns of the body query.
            oRptHeader.gAddItem( "50", "Fälligkeit", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden);
            oRptHeader.gAddItem( "50", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden);
            // Fills sAttrFieldsPurchaseOrders and sAttrTablesPurchaseOrders by reference, keyed on
            // tdPurchaseOrders.OrderID; body and footer read these fields later.
            ReportingTools.gAddAttributeColumns(oClientInfo, 4000, oRptHeader, true, "tdPurchaseOrders.OrderID", ref sAttrFieldsPurchaseOrders, ref sAttrTablesPurchaseOrders);
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        /// <summary>
        /// Returns page lPage of the journal: one row per tax line of each order, ordered by order
        /// number. Foreign-currency amounts are then converted to the internal currency, and the
        /// order fields are blanked on continuation rows of the same order.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody;
            string sSql;
            string sOrderNumber = "";
            string sCurrUnitInternal;
            double dConversionRate;
            int lPageSize;
            // When this column setting is off, the payment subquery is replaced by an empty string
            // column, so the column count and order stay the same.
            bool showPaymentTargetDate = ReportingTools.gbSettingShowCol(oClientInfo, "PurchaseOrdersInvoiceJournalInfo", "Fälligkeit", true);

            sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            sSql = "SELECT tdPurchaseOrders.OrderID AS EntityPurchaseOrders, tdPurchaseOrders.OrderNumber, ";
            sSql += "ReferenceOrderNumber, ";
            sSql += "CASE tdPurchaseOrders.OrderState WHEN 3 THEN 'OK' END AS State, ";
            sSql += "tdPurchaseOrders.OrderTypeInitials, ";
            // Amounts are multiplied by -1*Sign(Fincancials), which turns the sign around for
            // types with positive Fincancials and keeps it for negative ones. With PriceType -1
            // net is TaxBase-TaxValue and gross is TaxBase; otherwise net is TaxBase and gross is
            // TaxBase+TaxValue. Example: PriceType -1, TaxBase 119, TaxValue 19, Fincancials -1
            // gives net 100, tax 19, gross 119. SupplierNumber and Matchcode start as empty
            // placeholders and are filled in the loop below.
            sSql += "tdPurchaseOrders.BookingDate, '' AS SupplierNumber, '' AS Matchcode, CONVERT(VARCHAR,tdPurchaseOrderTaxes.TaxKey) + ' (' +  CONVERT(VARCHAR,tdPurchaseOrderTaxes.TaxRate) + '%)',  tdPurchaseOrders.CurrUnit,  CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase-tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBase,    tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValue,  CASE tdPurchaseOrders.PriceType WHEN -1 THEN tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE (tdPurchaseOrderTaxes.TaxBase+tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS SumGross";
            // The same amounts again as the document-currency columns; the conversion loop never
            // touches these, so they keep the order's own currency.
            sSql += ", tdPurchaseOrders.CurrUnit AS CurrUnitOrder,  CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase-tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBaseOrder,  tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValueOrder,  CASE tdPurchaseOrders.PriceType WHEN -1 THEN tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE (tdPurchaseOrderTaxes.TaxBase+tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS SumGrossOrder";
            sSql += ", tdPurchaseOrders.BookingPeriod AS hiddenBookingPeriod, tdPurchaseOrders.CurrRate AS hiddenCurrRate";
            sSql += ", c1.SupplierNumber AS hiddenC1Number, a1.Matchcode AS hiddenC1Matchcode";
            // Earliest ValutaDate plus PaymentTarget days over all payment rows of the order; SQL
            // MIN gives NULL when the order has no payments.
            if (showPaymentTargetDate)
                sSql += ", (SELECT MIN(DATEADD(d, p.PaymentTarget, p.ValutaDate)) FROM tdPurchaseOrderPayments p WHERE p.OrderID = tdPurchaseOrders.OrderID) AS PaymentTargetDate";
            else
                sSql += ", '' AS PaymentTargetDate";
            sSql += ", ReferenceText " + sAttrFieldsPurchaseOrders;

            sSql += " FROM " + msTables(oClientInfo, sParams);
            sSql += " LEFT JOIN tdSuppliers c1 ON tdPurchaseOrders.SupplierID=c1.SupplierID LEFT JOIN tdAddresses a1 ON c1.AddressID=a1.AddressID " + sAttrTablesPurchaseOrders;
            // Only order types with non-zero Fincancials count, which also keeps the sign factor
            // above from being zero.
            sSql += " WHERE (tdPurchaseOrderTypes.Fincancials <> 0) ";

            sSql += msGetClause(oClientInfo, sParams);

            sSql += " ORDER BY tdPurchaseOrders.OrderNumber";

            // Fetches only the rows of the requested page, using the reporting page size that
            // glGetRptPageCount also uses.
            rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

            while (!rsBody.EOF)
            {
                // Rows already in the internal currency are left alone. Otherwise TaxValue and
                // TaxBase are converted with the order's stored rate, or 0 when that rate is NULL,
                // at the booking date, and the currency column is set to the internal unit.
                if (rsBody["CurrUnit"].sValue != sCurrUnitInternal)
                {
                    if (DataTypeFunctions.IsDBNull(rsBody["hiddenCurrRate"].Value))
                        dConversionRate = 0;
                    else
                        dConversionRate = rsBody["hiddenCurrRate"].dValue;

                    rsBody["TaxValue"].Value = Currencies.gcCurrConvert(oClientInfo, rsBody["TaxValue"].cValue, rsBody["BookingDate"].dtValue, rsBody["CurrUnit"].sValue, dConversionRate, sCurrUnitInternal, 0, true);
                    rsBody["TaxBase"].Value = Currencies.gcCurrConvert(oClientInfo, rsBody["TaxBase"].cValue, rsBody["BookingDate"].dtValue, rsBody["CurrUnit"].sValue, dConversionRate, sCurrUnitInternal, 0, true);
                    // Gross is rebuilt from the two converted values instead of being converted on
                    // its own, so on each converted row net plus tax equals gross.
                    rsBody["SumGross"].Value = rsBody["TaxValue"].cValue + rsBody["TaxBase"].cValue;
                    rsBody["CurrUnit"].Value = sCurrUnitInternal;
                }

                // Rows of one order arrive next to each other because of ORDER BY OrderNumber;
                // only the first keeps its order fields. sOrderNumber starts empty on every call,
                // so the first row of each page always shows them.
                if (rsBody["OrderNumber"].sValue == sOrderNumber)
                {
                    rsBody["OrderNumber"].Value = "";
                    rsBody["EntityPurchaseOrders"].Value = 0;
                    rsBody["State"].Value = "";
                    rsBody["OrderTypeInitials"].Value = "";
                    rsBody["BookingDate"].Value = 0;
                    rsBody["SupplierNumber"].Value = "";
                    rsBody["Matchcode"].Value = "";
                }
                else
                    sOrderNumber = rsBody["OrderNumber"].sValue;

                // Weitergabe der versteckten Spalten
                rsBody["SupplierNumber"].Value = rsBody["hiddenC1Number"].sValue;
                // This copy runs after the blanking above, so supplier number and matchcode appear
                // on every row, continuation rows included.
                rsBody["Matchcode"].Value = rsBody["hiddenC1Matchcode"].sValue;

                rsBody.MoveNext();
            }

            return rsBody;
        }

        /// <summary>
        /// Footer protocol: an empty sRepeatParam makes the method set it to "-1" and return the
        /// grand total over all tax keys. Each later call picks the smallest TaxKey greater than
        /// sRepeatParam, stores it back and returns the subtotal for that key. When none is left it
        /// sets sRepeatParam to "" and returns null. With keys 1 and 9 the calls return the total,
        /// key 1, key 9, then null.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset rsSum;
            string sSql;
            string sWhere;
            string sTaxKey;
            string sTaxRate;
            string sCurrUnitInternal;
            decimal cTaxValue = default(decimal);
            decimal cTaxBase = default(decimal);
            double dConversionRate;

            sTaxKey = "";
            sTaxRate = "";

            sCurrUnitInternal = Currencies.gsCurrUnitInternal(oClientInfo, -1);
            sWhere = msGetClause(oClientInfo, sParams);

            if (sRepeatParam.bIsNullOrEmpty())
            {
                // Keine Summen überspringen
                sRepeatParam = "-1";
            }
            else
            {
                // Finds the next tax key among orders that pass the report filter; the key is
                // compared as a number and ordered ascending, so only the first row is read.
                sSql = "SELECT DISTINCT tdPurchaseOrderTaxes.TaxKey, tdPurchaseOrderTaxes.TaxRate FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials <> 0) AND tdPurchaseOrderTaxes.TaxKey>" + sRepeatParam;
                sSql = sSql + sWhere;
                sSql += " ORDER BY tdPurchaseOrderTaxes.TaxKey";
                rsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                if (rsSum.EOF)
                {
                    sRepeatParam = "";
                    return null;
                }
                else
                {
                    sTaxKey = rsSum["TaxKey"].sValue;
                    sTaxRate = rsSum["TaxRate"].sValue;
                    sRepeatParam = sTaxKey;
                }
            }
            // Joins the tax table as an inner join, unlike the body's LEFT JOIN, so orders with no
            // tax lines add nothing to the sums; the amount formulas match the body's net and tax
            // columns.
            sSql = "SELECT tdPurchaseOrders.CurrUnit,   CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase - tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBase,  tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValue,  tdPurchaseOrders.BookingDate, tdPurchaseOrders.CurrRate FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials <> 0)";
            sSql += sWhere;
            // The TaxKey condition is added only for subtotal calls; the grand total call leaves
            // sTaxKey empty.
            sSql = DataTools.gsClauseAnd(sSql, "tdPurchaseOrderTaxes.TaxKey=" + DataTypeFunctions.glCInt(sTaxKey).ToString(), sTaxKey.bIsNotNullOrEmpty());
            rsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            // Adds up every matching tax line in the internal currency, converting foreign rows
            // the same way the body does.
            while (!rsSum.EOF)
            {
                // Beträge umrechnen
                if (rsSum["CurrUnit"].sValue == sCurrUnitInternal)
                {
                    cTaxValue += rsSum["TaxValue"].cValue;
                    cTaxBase += rsSum["TaxBase"].cValue;
                }
                else
                {
                    if (DataTypeFunctions.IsDBNull(rsSum["CurrRate"].Value))
                        dConversionRate = 0;
                    else
                        dConversionRate = rsSum["CurrRate"].dValue;

                    cTaxValue += Currencies.gcCurrConvert(oClientInfo, rsSum["TaxValue"].cValue, rsSum["BookingDate"].dtValue, rsSum["CurrUnit"].sValue, dConversionRate, sCurrUnitInternal, 0, true);
                    cTaxBase += Currencies.gcCurrConvert(oClientInfo, rsSum["TaxBase"].cValue, rsSum["BookingDate"].dtValue, rsSum["CurrUnit"].sValue, dConversionRate, sCurrUnitInternal, 0, true);
                }
                rsSum.MoveNext();
            }

            oFooter = new clsRptFooter();
            // Six empty cells before the label, so the label lands in the seventh column, under
            // Kurzbezeichnung.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            if (sTaxKey.bIsNullOrEmpty())
                oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            else
                oFooter.gAddItem("(" + Dictionary.gsTranslate(oClientInfo, "davon mit Steuerschlüssel") + " " + sTaxKey + "/" + sTaxRate + "%)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(sCurrUnitInternal, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);

            // Sums are formatted with two decimals and group separators; gross is shown as net
            // plus tax.
            oFooter.gAddItem(StringFunctions.Format(cTaxBase, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(StringFunctions.Format(cTaxValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(StringFunctions.Format(cTaxBase + cTaxValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);

            // Six trailing empty cells fill the columns from Wkz. Beleg to Betreff, bringing the
            // fixed footer to 18 cells like the header.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);

            if (sAttrFieldsPurchaseOrders.Length > 0)
            {
                // Splitting on the attribute prefix gives one more part than there are
                // occurrences; a fragment with two attribute fields splits into three parts and
                // adds two empty cells.
                for (int i = 1; i <= (sAttrFieldsPurchaseOrders.Split(new[] { "av4000.Attr_" }, StringSplitOptions.None).Length - 1); i++)
                {
                    oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }

            return oFooter;
        }

        /// <summary>
        /// The report has no group footers.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the rows the body query would return, using the same join and filter, and turns
        /// the count into pages by rounded-up division: 101 rows at page size 50 give (100/50)+1 =
        /// 3 pages, 100 rows give 2 pages, 0 rows give 0. sInfoText is left unchanged.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            Recordset rsCount;
            string sSql;

            sSql = "SELECT COUNT(*) FROM " + msTables(oClientInfo, sParams) + " WHERE (tdPurchaseOrderTypes.Fincancials <> 0)";
            sSql += msGetClause(oClientInfo, sParams);

            rsCount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

            int lSum = DataTypeFunctions.glCInt(rsCount.get_Fields(0).Value);
            if (lSum > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return ((lSum - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
        }


        /// <summary>
        /// Returns a string that begins with " AND", meant to be appended after an existing WHERE
        /// condition. It restricts to the chosen year, OrderState above 0, the client's division
        /// when the number range asks for it, and the optional order number and booking date
        /// bounds.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sWhere;
            string sOrderNrFrom;
            string sOrderNrTo;
            string sBookingDateFrom;
            string sBookingDateTo;

            string sNumberRange;

            bool IncludeDivision;

            // BookingPeriod divided by 1000 is integer division, so the year is compared with the
            // period's digits above its last three.
            sWhere = " AND tdPurchaseOrders.BookingPeriod/" + 1000 + "=" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear", "")).ToString() + " AND OrderState>0 ";

            sNumberRange = XmlFunctions.gsGetXMLText(sParams, "cboNumberRange", "");
            IncludeDivision = DataMethods.gbGetDBValue(oClientInfo, "IncludeDivision", "tdOrderNumberRanges", "OrderType=0 AND NumberRange=" + DataTools.gsStr2Sql(sNumberRange), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (IncludeDivision)
            {
                sWhere = DataTools.gsClauseAnd(sWhere, "tdPurchaseOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            }

            sOrderNrFrom = XmlFunctions.gsGetXMLText(sParams, "txtOrderNrFromExt", "");
            sOrderNrTo = XmlFunctions.gsGetXMLText(sParams, "txtOrderNrToExt", "");
            // A general property decides whether the lower order number bound is inclusive or
            // exclusive; the upper bound, added further down, is always inclusive. Each bound is
            // added only when its text is not empty.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "InvoiceJournalInfoIncludeFromNumber", false))
            {
                sWhere = DataTools.gsClauseAnd(sWhere, "OrderNumber>=" + sOrderNrFrom.gs2Sql(), sOrderNrFrom.bIsNotNullOrEmpty());
            }
            else
            {
                sWhere = DataTools.gsClauseAnd(sWhere, "OrderNumber>" + sOrderNrFrom.gs2Sql(), sOrderNrFrom.bIsNotNullOrEmpty());
            }

            sBookingDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
            sBookingDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");
            // Date bounds are added only when the parameter parses as a date, so an invalid date
            // leaves that side open.
            sWhere = DataTools.gsClauseAnd(sWhere, "BookingDate>=" + DataTools.gsDate2Sql(sBookingDateFrom), DataTypeFunctions.IsDate(sBookingDateFrom));
            sWhere = DataTools.gsClauseAnd(sWhere, "BookingDate<=" + DataTools.gsDate2Sql(sBookingDateTo), DataTypeFunctions.IsDate(sBookingDateTo));

            sWhere = DataTools.gsClauseAnd(sWhere, "OrderNumber<=" + sOrderNrTo.gs2Sql(), sOrderNrTo.bIsNotNullOrEmpty());

            return sWhere;
        }

        /// <summary>
        /// The tax table is LEFT JOINed, so an order with no tax lines still gives one row with
        /// NULL tax columns in both the body and the count, while an order with three tax lines
        /// gives three rows.
        /// </summary>
        private string msTables(ClientInfo oClientInfo, string sParams)
        {
            return " tdPurchaseOrders "
                        + " INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType "
                        + " LEFT JOIN tdPurchaseOrderTaxes ON tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID";
        }
    }
}
