/*
 * Builds a paged report of one customer's sales history line by line, with product, price and
 * optional weight, variant and attribute columns, for the reporting framework's report interface.
 * The parameter XML passed to every method drives the report: caption, prompt, column choice, sort
 * order and filter. goGetRptHeader records the purchase-price column caption and the attribute
 * field and table fragments in instance fields, and grsGetRptBody reads them back. The header must
 * therefore be built on the same instance before the body. msGetClause supplies the shared filter
 * to both grsGetRptBody and glGetRptPageCount. The header, body and clause each raise an
 * after-event whose handlers can rewrite the pieces before they are used.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.SalesHistory {
    ///--------------------------------------------------------------------------------
    ///   <summary>
    ///     Report Kunden-Artikel/VK
    ///   </summary>
    ///--------------------------------------------------------------------------------
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2211:NonConstantFieldsShouldNotBeVisible"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling"), System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity")]
    public class CustomerProducts : wfIRptInterface.IRptInterface {

        public CustomerProducts() {
        }

        /// <summary>
        /// Caption of the hidden purchase-price column, set by goGetRptHeader with the internal
        /// currency unit. grsGetRptBody passes it to gbSettingShowCol, so the check uses an empty
        /// name until the header has been built on this instance.
        /// </summary>
        private string msColDescEK = "";
        /// <summary>
        /// Extra select list for attribute columns, filled through a ref argument by
        /// gAddAttributeColumns in goGetRptHeader and appended to the field list in grsGetRptBody.
        /// </summary>
        private string sAttrFields = "";
        /// <summary>
        /// Extra joins matching sAttrFields. They are inserted into the body's FROM list before the
        /// sales order group join and stay empty until the header has been built.
        /// </summary>
        private string sAttrTables = "";

        /// <summary>
        /// Caption des Reports zurückgeben
        /// </summary>
        public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams) {
            string sCaption;
            // A customer ID of 0 selects the "all customers" wording, although msGetClause returns
            // "1=2" in that case, so such a report has no rows.
            int nCustomer = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCustomer", ""));
            sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Artikelkartei");
            if(nCustomer != 0)
                sCaption += " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "für Kunden") + " " + Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "Customers", nCustomer);
            else
                sCaption += " " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "für alle Kunden");
            return sCaption;
        }

        /// <summary>
        ///  Informationen liefern, die zur Anzeige im Report benötigt werden
        ///  !! ACHTUNG: Die FilterStrings müssen auch erkannt werden in wfReportingTools.gsCheckReportParams() !!
        /// </summary>
        public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) {
            string sCustomer;
            // Tests the customer display field txtCustomerExt rather than the ID. nInfoString is
            // not consulted, so every info kind gets the same prompt, or an empty string once a
            // customer is entered.
            sCustomer = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCustomerExt", "");
            if(sCustomer.bIsNullOrEmpty())
                return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Kunden aus.");
            else
                return "";
        }

        /// <summary>
        /// Kundpendefinierten Kopfbereich liefern
        /// </summary>
        public wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams) {
            // Header items follow the order of the data fields selected in grsGetRptBody. The WWS
            // project column and the description column are switched by the same tests there, so a
            // column added or moved here needs the matching field change in the body.
            wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
            wfIRptInterface.clsRptHeaderItem oItem;
            oRptHeader.gAddItem("70", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("70", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("70", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // The project column exists only for users with the WWS edition, matching the
            // ProjectID/ProjectNumber fields added under the same check in grsGetRptBody.
            if(Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS")) {
                oRptHeader.gAddItem("70", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            }
            oRptHeader.gAddItem("70", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // A non-empty chkUsePosDesc shows the position's own description instead of the
            // product short name. The same test picks hp.PosDesc or p.Matchcode for the field list
            // and for the txtPosDesc filter.
            if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty())
                oRptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            else
                oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // Hidden columns can be switched on by the user. grsGetRptBody asks gbSettingShowCol
            // by these exact captions whether to join extra tables, so renaming a caption here
            // changes that lookup.
            oRptHeader.gAddItem("150", "Varianten", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("150", "Hauptvarianten", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Beleggruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gAddItem("50", "Einheit", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // goAddItem returns the item so its number format can be set. "#,##0.00##" shows two
            // to four decimals, e.g. 12.5 as "12.50" and 1.23456 as "1.2346".
            oItem = oRptHeader.goAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderCentRound);
            oItem.sNumberFormat = "#,##0.00##";
            oRptHeader.gAddItem("40", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oItem = oRptHeader.goAddItem("30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderCentRound);
            // "#,##0.####" drops trailing zeros, so a price unit of 1 shows as "1" and 0.25 as
            // "0.25".
            oItem.sNumberFormat = "#,##0.####";
            oRptHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderCentRound);
            oItem = oRptHeader.goAddItem("100", "VK (" + Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oItem.sNumberFormat = "#,##0.00##";
            // The caption is kept in msColDescEK because grsGetRptBody decides whether to read
            // ValuationPrice by checking visibility under exactly this text.
            msColDescEK = "EK (in " + Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")";
            oRptHeader.gAddItem("100", msColDescEK, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "HSt.Nr", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Zolltarifnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Gewicht", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn | wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderCentRound | wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderZeroRound);
            oRptHeader.gAddItem("180", "Artikel-Nettogewicht", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn | wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderCentRound | wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderZeroRound);
            oRptHeader.gAddItem("50", "GE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("50", "EAN", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            // Differs from the "Bezeichnung" caption added above only by the trailing space, so
            // the two columns keep distinct names.
            oRptHeader.gAddItem("100", "Bezeichnung ", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Bezeichnung (Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Gesamtgewicht", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn | wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderCentRound | wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderZeroRound);
            oRptHeader.gAddItem("50", "GE(Pos)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            oRptHeader.gAddItem("100", "Kunden-Artnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", wfIRptInterface.PublicEnums.wfEnumRptHeaderFlags.wfRptHeaderHiddenColumn);
            // Attribute columns go after the fixed ones, keyed on p.ProductID. Their SQL pieces
            // come back in sAttrFields and sAttrTables for the body query.
            wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 2000, oRptHeader, true, "p.ProductID", ref sAttrFields, ref sAttrTables);
            // Event handlers receive the header and the parameters and may add or change columns
            // before the descriptions are translated.
            Sys.Tools.DynamicObject oEventArgs = new Sys.Tools.DynamicObject();
            oEventArgs.set_Prop("Params", sParams);
            oEventArgs.set_Prop("Header", oRptHeader);
            string sReportName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReportName, "", oEventArgs);
            // Translation runs after the event, so captions added by handlers are translated as
            // well.
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        /// <summary>
        ///   Recordset für die Daten des Andruckes liefern
        /// </summary>
        public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage) {
            Sys.Data.Recordset oRs;
            int lPageSize;
            string sFields;
            string sTables;
            string sClause;
            string sOrder;
            bool bPrice = false;
            // The same reporting page size is used by glGetRptPageCount, so page numbers and the
            // page count agree.
            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Inner joins drop history lines without a matching product or order type. The live
            // sales order and its group are left-joined, so history lines whose order no longer
            // exists remain with null group and reference text.
            sTables = " tdStatSalesOrderHistory AS h    INNER JOIN tdStatSalesOrderPosHistory AS hp ON h.OrderID = hp.OrderID   INNER JOIN tdProducts AS p ON hp.ProductID = p.ProductID   INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType   LEFT JOIN tdSalesOrders AS sales ON sales.OrderId = hp.OrderID" + sAttrTables + "   LEFT JOIN tdSalesOrderGroups sg ON sg.SalesOrderGroupName = sales.SalesOrderGroup";
            sFields = "h.SalesDate, t.TypeInitials, h.OrderID AS EntitySalesOrders, h.OrderNumber,";
            if(Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS")) {
                sFields += "   h.ProjectID AS EntityProjects, h.ProjectNumber, ";
            }
            sFields += " p.ProductID AS EntityProducts, p.ProductNumber, ";
            if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty())
                sFields += "   hp.PosDesc, ";
            else
                sFields += "   p.Matchcode, ";
            // Empty placeholders that the loop after the query fills per row with variant texts
            // when those columns are shown.
            sFields += " '' AS VariantText, ";
            sFields += " '' AS MainVariantText, ";
            // The currency unit is given only for lines with OrderPosCombID 0. InternalPrice is
            // negated when the order type's StateOutput or RevenueStat is negative, e.g. 100
            // becomes -100 for a type with RevenueStat -1.
            sFields += " sg.SalesOrderGroupDesc,sales.ReferenceText, hp.Quantity, hp.Unit, hp.Price,   CASE hp.OrderPosCombID WHEN 0 THEN h.CurrencyUnit ELSE NULL END AS CurrencyUnit,    CONVERT(float,hp.PriceUnit), hp.Discount,    CASE  WHEN SIGN(t.StateOutput)<0 OR SIGN(t.RevenueStat)<0 THEN hp.InternalPrice * -1 ELSE hp.InternalPrice END AS InternalPrice ";
            // ValuationPrice is read from the combination row when one exists and otherwise from
            // the sales order position. The sop alias is joined further down because bPrice is set
            // here.
            if(wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryCustomerProducts", msColDescEK)) {
                sTables += " LEFT JOIN tdSalesOrderPosCombinations sopc ON hp.OrderPosCombID=sopc.OrderPosCombID ";
                sFields += " ,ISNULL(sopc.ValuationPrice, sop.ValuationPrice) AS ValuationPrice";
                bPrice = true;
            }
            else {
                // The placeholder keeps the column present when the purchase price is hidden, so
                // the field order still matches the header.
                sFields += " ,'' AS ValuationPrice";
            }
            sFields += "   ,p.ManufacturerNumber, p.DutyRateNumber, p.ProductWeight, p.ProductNetWeight, p.WeightUnit, p.EANNumber,p.Name1, p.Name2 ";
            // Either weight column needs the position's weight, which comes from the sop join
            // added below.
            bool gesamtgewicht = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryCustomerProducts", "Gesamtgewicht") || wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryCustomerProducts", "GE(Pos)");
            if(gesamtgewicht) {
                                sFields += ",sop.WeightS AS PosWeightS, sop.WeightUnit AS PosWeightUnit";
            }else {
                                sFields += ",'' AS PosWeightS, '' AS PosWeightUnit";
            }            if(wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryCustomerProducts", "Kunden-Artnr.")) {
                // The customer's own article number is matched on both the product and the
                // customer of the history order.
                sFields += ",pc.ReferenceNumber";
                sTables += " LEFT JOIN tdProductCustomers pc ON pc.ProductID=p.ProductID AND pc.CustomerID=h.CustomerID";
            } else
                sFields += ",'' AS ReferenceNumber";
            // Appends the attribute fields prepared by goGetRptHeader. They are empty if the
            // header was not built first.
            sFields += sAttrFields;
            bool bCallVariants = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryCustomerProducts", "Varianten");
            bool bCallMainVariants = wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryCustomerProducts", "Hauptvarianten");
            // The sales order position is joined at most once, whichever of variants, main
            // variants, weight or purchase price needs it. HiddenHasVariants takes any single
            // variant ID of the position and is null when it has none.
            if(bCallVariants | bCallMainVariants | gesamtgewicht | bPrice) {
                sTables += " LEFT JOIN tdSalesOrderPos sop ON hp.OrderPosID=sop.OrderPosID";
                sFields += " ,sop.OrderPosID AS HiddenOrderPosID, (SELECT TOP 1 VariantID FROM tdSalesOrderPosVariants sopv WHERE sopv.OrderPosID=sop.OrderPosID) AS HiddenHasVariants";
            }
            // The sort defaults to SalesDate. The pattern admits only word characters, dots,
            // whitespace, commas and square brackets, so "h.SalesDate DESC" is kept, while
            // "SalesDate;x" is discarded and only the tie-breaker remains.
            sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "SalesDate");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";
            if(sOrder.bIsNotNullOrEmpty())
                sOrder += ",";
            // h.OrderID DESC is always appended as the final key, so "SalesDate" becomes
            // "SalesDate,h.OrderID DESC".
            sOrder += "h.OrderID DESC";
            // Same filter as glGetRptPageCount. It can reference the h, hp, p, t and sg aliases,
            // which both FROM lists define.
            sClause = msGetClause(oClientInfo, sParams);
            string sReportName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // GetReportBody handlers may rewrite fields, tables, clause and order. All four are
            // read back, and a removed property becomes an empty string.
            Sys.Tools.DynamicObject oEventArgs = new Sys.Tools.DynamicObject();
            oEventArgs.set_Prop("Fields", sFields);
            oEventArgs.set_Prop("Tables", sTables);
            oEventArgs.set_Prop("Clause", sClause);
            oEventArgs.set_Prop("Order", sOrder);
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReportName, "", oEventArgs);
            sFields = oEventArgs.get_sProp("Fields", "");
            sTables = oEventArgs.get_sProp("Tables", "");
            sClause = oEventArgs.get_sProp("Clause", "");
            sOrder = oEventArgs.get_sProp("Order", "");
            // Fetches only page lPage of lPageSize rows from the data source.
            oRs = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Jetzt bei Bedarf die Varianten Zeilenweise holen und einfügen
            if(bCallVariants | bCallMainVariants) {
                while(!oRs.EOF) {
                    if(oRs.get_Item("HiddenHasVariants").bValue) {
                        if(bCallVariants) {
                            // Writes into the fetched row, using the history order ID and the
                            // position ID selected as hidden fields.
                            oRs.get_Item("VariantText").Value = FrontendApp.AspSalesTools.SalesOrderInfo.gsGetVariantsText(oClientInfo, oRs.get_Item("EntitySalesOrders").lValue, oRs.get_Item("HiddenOrderPosID").lValue);
                        }
                        if(bCallMainVariants) {
                            oRs.get_Item("MainVariantText").Value = FrontendApp.AspSalesTools.SalesOrderInfo.gsGetMainVariantsText(oClientInfo, oRs.get_Item("EntitySalesOrders").lValue, oRs.get_Item("HiddenOrderPosID").lValue);
                        }
                    }
                    oRs.MoveNext();
                }
            }
            return oRs;
        }

        /// <summary>
        ///   Kundenspezifischen Fußbereich liefern
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam) {
            // This report has no footer, so null is returned.
            return null;
        }

        /// <summary>
        ///   Gesamtanzahl der Seiten des Reports
        /// </summary>
        public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText) {
            int lPageSize;
            int lRecordCount;
            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Counts over its own fixed join list, without the attribute, customer-article and
            // position joins. The sales order is aliased o here, and sg is joined so a sales order
            // group condition in the clause still resolves. With 0 rows the result is 0 pages.
            // With 101 rows and a page size of 50, (101-1)/50+1 gives 3.
            lRecordCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, " tdStatSalesOrderHistory AS h    INNER JOIN tdStatSalesOrderPosHistory AS hp ON h.OrderID = hp.OrderID   INNER JOIN tdProducts AS p ON hp.ProductID = p.ProductID   INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType LEFT JOIN tdSalesOrders AS o ON h.OrderID = o.OrderID LEFT JOIN tdSalesOrderGroups sg ON sg.SalesOrderGroupName = o.SalesOrderGroup", msGetClause(oClientInfo, sParams));
            if(lRecordCount > 0)
                return (lRecordCount - 1) / lPageSize + 1;
            else
                return 0;
        }

        /// <summary>
        ///   Kundenspezifischen Fußbereich für die aktuelle Gruppe liefern
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue) {
            // No per-group footer, so null is returned.
            return null;
        }

        /// <summary>
        ///   Create SQL-Clause for filtering of report data
        /// </summary>
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams) {
            string sClause;
            // Conditions from the filter dialog use full table names and are rewritten to the
            // aliases p, hp and h used in the FROM lists.
            sClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdProducts.", "p.", true);
            sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdStatSalesOrderPosHistory.", "hp.", true);
            sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdStatSalesOrderHistory.", "h.", true);
            // Maps each parameter name to a condition with $1 standing for that parameter's value:
            // the product number range and the sales period range.
            string sClauseIn = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';cboPeriodFrom:h.SalesPeriod>='$1';cboPeriodTo:h.SalesPeriod<='$1'";
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClauseIn, sParams));
            // The customer defaults to 0. The customer condition is added only when it is
            // non-zero, and a zero customer returns "1=2" at once, before any other filter or the
            // ReportClause event.
            int lCustomer = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtCustomer", "0"));
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "h.CustomerID = " + lCustomer.ToString(), lCustomer != 0);
            if(lCustomer == 0)
                return "1=2";
            // Unless chkCombinations is set, only lines with OrderPosCombID 0 are reported.
            if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCombinations", "").bIsNullOrEmpty())
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "hp.OrderPosCombID=0");
            // Filters on the group through the sg alias, which both the body and the count join.
            if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderGroup", "").bIsNotNullOrEmpty()) {
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "sg.SalesOrderGroupName=" + Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderGroup", "").gs2Sql());
            }
            
            // Without chkSubGroups only the chosen product group matches. With it, the group's
            // ProductGroupTree path P is looked up and every group whose tree starts with P
            // matches, including the group itself. If no path is found, it falls back to the exact
            // match.
            if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "").bIsNotNullOrEmpty()) {
                if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "").gs2Sql());
                else {
                    string sProductGroupTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "").gs2Sql());
                    if(sProductGroupTree.bIsNotNullOrEmpty())
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "").gs2Sql());
                }
            }

            // Product catalogs are filtered the same way: membership in the chosen catalog, or
            // with chkSubCatalogs in any catalog whose CatalogTree starts with the chosen
            // catalog's path.
            int lCatalogID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText((sParams), "txtProductCatalog", ""));
            if(lCatalogID != 0) {
                if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE p.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID.ToString() + ")");
                else {
                    string sCatalogTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatalogID.ToString());
                    if(sCatalogTree.bIsNullOrEmpty())
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE p.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatalogID.ToString() + ")");
                    else
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp " + " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " + " WHERE p.ProductID=pcp.ProductID AND pc.CatalogID IN " + "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sCatalogTree + "%").gs2Sql() + "))"
                            );
                }
            }      
            // Without chkAllDivisions only orders of the user's current division are included.
            if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            // Order type 0 or any other unlisted value adds no condition.
            int lOrderType = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrderType", "0"));
            switch(lOrderType) {
                case 1: // nur Angebote
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "t.IsOffer = -1 AND t.StateOutput = 0");
                    break;
                case 2: // nur Bestellungen
                    // Cases 2 to 4 treat StateOutput as flags: dividing by 1, 2 or 4 and taking
                    // the remainder of 2 tests bit 0, 1 or 2. For StateOutput 6 the bit-0 test
                    // fails and the bit-1 and bit-2 tests pass. ABS lets negative values test the
                    // same way.
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/1) % 2 = 1");
                    break;
                case 3: // nur Auftragsbestätigungen
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/2) % 2 = 1");
                    break;
                case 4: // nur Rechnungen und Gutschriften
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
                    break;
            }
            string cFilterAttr;
            // The attribute filter names tdProducts in full and is rewritten to the p alias before
            // being joined with AND.
            cFilterAttr = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "AttributeClause", "");
            if(cFilterAttr.bIsNotNullOrEmpty()) {
                cFilterAttr = dorrador.Sys.Tools.StringFunctions.Replace(cFilterAttr, "tdProducts.", "p.", false);
                sClause = sClause.gsClauseAnd(cFilterAttr);
            }
            // Description search: "*" becomes "%" and the pattern is wrapped in "%" unless it
            // already starts or ends with one. "Schraube" gives "%Schraube%", and "M8*" gives
            // "%M8%".
            cFilterAttr = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtPosDesc", "");
            if(cFilterAttr.bIsNotNullOrEmpty()) {
                cFilterAttr = dorrador.Sys.Tools.StringFunctions.Replace(cFilterAttr, "*", "%", true);
                if(cFilterAttr.Left(1) != "%")
                    cFilterAttr = "%" + cFilterAttr;
                if(dorrador.Sys.Tools.StringFunctions.Right(cFilterAttr, 1) != "%")
                    cFilterAttr = cFilterAttr + "%";
                // Searches the same column that is displayed: the position description with
                // chkUsePosDesc, otherwise the product short name.
                if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty())
                    sClause = sClause.gsClauseAnd("hp.PosDesc like " + cFilterAttr.gs2Sql());
                else
                    sClause = sClause.gsClauseAnd("p.Matchcode like " + cFilterAttr.gs2Sql());
            }
            // Product permissions for the user are added as a further condition, with the table
            // name rewritten to the p alias.
            string sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if(sPermissionClause.bIsNotNullOrEmpty()) {
                sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdProducts.", "p.", false);
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sPermissionClause);
            }

            // Gives a condition that is always true if nothing has been added, so the clause is
            // never empty.
            if(sClause.bIsNullOrEmpty())
                sClause = " 1=1 ";

            // ReportClause handlers receive the parameters and the clause and may replace it. The
            // clause is read back, and its result is used by both the body and the page count.
            Sys.Tools.DynamicObject oEventArgs = new Sys.Tools.DynamicObject();
            oEventArgs.set_Prop("Params", sParams);
            oEventArgs.set_Prop("Clause", sClause);
            Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oEventArgs);
            sClause = oEventArgs.get_sProp("Clause", "");

            return sClause;
        }
    }
}
