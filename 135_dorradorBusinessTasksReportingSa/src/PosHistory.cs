/*
 * Builds a sales position history report from the sales statistics history tables: the header
 * defines the columns, the body runs one paged query and fills in computed totals per row, and the
 * page count runs a count over a smaller join. goGetRptHeader fills sAttrFields, sAttrTables and
 * msColDescEK, and grsGetRptBody reads them. If the body runs on an instance whose header was
 * never built, the attribute columns are absent and the EK setting check uses an empty caption.
 * msGetClause supplies one WHERE filter to both the body and the page count. The header, the body
 * query and the clause each pass through an after-event whose handlers may change them.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Xml.XmlFunctions;
using DataTools = dorrador.Sys.Data.DataTools;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesHistory
{
    /// <summary>
    /// Report provider for this interface. Only the header, the body and the page count do real
    /// work here; both footer methods return null and the info string is always empty.
    /// </summary>
    public class PosHistory : IRptInterface
    {
        /// <summary>
        /// Select-list fragment for attribute columns, filled by gAddAttributeColumns in
        /// goGetRptHeader. Both branches of the body append it to extraFields.
        /// </summary>
        private string sAttrFields = "";
        /// <summary>
        /// Caption of the EK column, including the internal currency unit. The body passes this
        /// exact text to gbSettingShowCol, so it must stay identical to the caption added in the
        /// header.
        /// </summary>
        private string msColDescEK = "";
        /// <summary>
        /// Join fragment for the attribute columns, filled together with sAttrFields. The body
        /// appends it after extraJoins, so it can refer to any alias joined before it.
        /// </summary>
        private string sAttrTables = "";
        /// <summary>
        /// The caption is a fixed German text run through gsTranslate; sParams is not used.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return gsTranslate(oClientInfo, "Positionskartei - Verkauf");
        }

        /// <summary>
        /// Returns an empty string for every kind of info string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Builds the column list, adds the configurable attribute columns, and lets event handlers
        /// extend the list. Translation runs last.
        /// </summary>
        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("70", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("70", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("70", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // HRF_HIDDEN_STD columns are hidden by default. For many of them the body asks
            // gbSettingShowCol whether they are shown, and only then joins the extra tables their
            // data needs.
            oRptHeader.gAddItem("70", "Kundengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("70", "Kundennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("70", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("50", "Pos-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("70", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "",
                PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("70", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            // Uses the same chkUsePosDesc test as the body query. A non-empty value selects
            // hp.PosDesc under the caption "Bezeichnung"; otherwise p.Matchcode is shown as
            // "Kurzbezeichnung".
            oRptHeader.gAddItem("*", gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty() ? "Bezeichnung" : "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("150", "Pos-Bez.1", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("150", "Pos-Bez.2", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("250", "Positionslangtext", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "",
                PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            // Quantity is the only column in the price block flagged HRF_SUM. The computed totals
            // further down carry no sum flag.
            oRptHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_SUM);
            oRptHeader.gAddItem("50", "Einheit", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            oRptHeader.gAddItem("40", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            oRptHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            // The VK caption takes the internal currency unit of the client's current period. The
            // body shows InternalPrice here, with its sign flipped for order types whose
            // Fincancials value is positive.
            oRptHeader.gAddItem("100", "VK (in " + dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            // These four totals follow VK in the same order as PriceS, DiscountS, PriceS2 and
            // InternalPriceS follow InternalPrice in the body query. The body loop computes those
            // values.
            oRptHeader.gAddItem("50", "Gesamtpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            oRptHeader.gAddItem("50", "Gesamtrabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            oRptHeader.gAddItem("100", "Gesamt P-R", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            oRptHeader.gAddItem("130", "Gesamt-VK", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL);
            // The caption is kept in a field because the body needs the same text to look up this
            // column's visibility setting.
            msColDescEK = "EK (in " + dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")";
            oRptHeader.gAddItem("100", msColDescEK, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("80", "Liefertermin", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("80", "Kostenstelle", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("80", "Kostenträger", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("90", "HSt.-Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("90", "Artikeleinzelwert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("90", "Hersteller", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("90", "Zolltarifnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("90", "Lieferland", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("90", "Herkunftsland", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            // Both weight columns are summed and formatted as weights. They read p.ProductWeight
            // and p.ProductNetWeight, which the body selects whether or not the extra columns are
            // shown.
            oRptHeader.gAddItem("50", "Einzelgewicht", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", PublicEnums.wfEnumHeadersRptFlags.HRF_SUM | PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL | PublicEnums.wfEnumHeadersRptFlags.HRF_FORMAT_WEIGHT);
            oRptHeader.gAddItem("30", "GE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_FORMAT_WEIGHT);
            oRptHeader.gAddItem("50", "Nettogewicht", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "",
                PublicEnums.wfEnumHeadersRptFlags.HRF_SUM | PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD | PublicEnums.wfEnumHeadersRptFlags.HRF_METHOD_MANUAL | PublicEnums.wfEnumHeadersRptFlags.HRF_FORMAT_WEIGHT);
            oRptHeader.gAddItem("80", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("100", "Vertreter", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("50", "Belegherkunft", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            // The delivery address columns come from tdSalesOrderAddresses (soa). That table is
            // joined only when one of the hidden columns checked in the body is shown.
            oRptHeader.gAddItem("150", "Lief. Name", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("150", "Lief. Name2", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("150", "Lief. Straße", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("150", "Lief. Straße2", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("80", "Lief. PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);
            oRptHeader.gAddItem("150", "Lief. Ort", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", PublicEnums.wfEnumHeadersRptFlags.HRF_HIDDEN_STD);

            // Adds the attribute columns for entity 3100, keyed on sop.OrderPosID. Through the two
            // ref fields it also produces the field and join fragments the body query appends.
            ReportingTools.gAddAttributeColumns(oClientInfo, 3100, oRptHeader, true, "sop.OrderPosID", ref sAttrFields, ref sAttrTables);

            // Handlers of GetReportHeader receive the params and the header object itself. They
            // can add or change columns for the report named in the Report parameter.
            DynamicObject oEventObject = new DynamicObject();
            oEventObject.set_Prop("Params", sParams);
            oEventObject.set_Prop("Header", oRptHeader);

            string sReport = gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oEventObject);

            // Translation runs after the event, so captions added by handlers are translated as
            // well.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        /// <summary>
        /// Builds the SELECT, lets handlers replace it, fetches one page, and then writes PriceS,
        /// DiscountS, PriceS2 and InternalPriceS into each row of that page.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs = null;
            string sQry = "";
            string extraFields = "";
            string extraJoins = "";
            bool showExtraColumns = false;
            // Settings key for column visibility. The EK check further down repeats the same
            // literal, so both must change together.
            string reportName = "SalesHistoryPosHistory";

            // showExtraColumns becomes true when any of these hidden columns is shown; the else-if
            // chain stops at the first one that is. The EK column is not in this list because it
            // has its own check. Hersteller, Zolltarifnr., Herkunftsland and the weights are not
            // in it because their joins are always present.
            if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Pos-Bez.1", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Pos-Bez.2", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Positionslangtext", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Liefertermin", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Kostenstelle", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Kostenträger", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "HSt.-Nummer", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Artikeleinzelwert", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lieferland", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Kundengruppe", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Artikelgruppe", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lief. Name", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lief. Name2", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lief. PLZ", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lief. Ort", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lief. Straße", true)) showExtraColumns = true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, reportName, "Lief. Straße2", true)) showExtraColumns = true;

            // The same reporting page size is used here and in glGetRptPageCount, so page numbers
            // agree with the page count.
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sQry = "SELECT h.SalesDate, t.TypeInitials, h.OrderID AS EntitySalesOrders, h.OrderNumber,";
            // Without the extra columns, cg is never joined. The NULL placeholder keeps a
            // CustomerGroupDesc column in the result, so the recordset has the same columns in
            // both cases; the same holds for ProductGroupDesc below.
            sQry += (showExtraColumns) ? "cg.CustomerGroupDesc," : "NULL AS CustomerGroupDesc,";
            sQry += "   h.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode,  " +
                        "   h.ProjectID AS EntityProjects, h.ProjectNumber, sop.PosNumber,  ";

            sQry += (showExtraColumns) ? "pg.ProductGroupDesc," : "NULL AS ProductGroupDesc,";

            sQry += " p.ProductID AS EntityProducts, p.ProductNumber, ";
            // The description column comes from the history position text or from the product
            // matchcode, matching the caption chosen in the header.
            sQry += (gsGetXMLText(sParams, "chkUsePosDesc", "").bIsNotNullOrEmpty()) ? "   hp.PosDesc, " : "   p.Matchcode, ";
            if (showExtraColumns)
            {
                sQry += " sop.Name1, sop.Name2, sop.PosText, ";

                // The cost center and cost objective of the position win over those of the order
                // through ISNULL. The delivery country prefers the country of the order address
                // (c3) over the order's own country (c2).
                extraFields = " ,sop.DeliveryDate, ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), ISNULL(co1.CostObjectiveNumber,co2.CostObjectiveNumber), sop.ManufacturerNumber,sop.ValuationPrice ";
                extraFields += ", m.ManufacturerName, p.DutyRateNumber, ISNULL(c3.CountryDesc,c2.CountryDesc), c1.CountryDesc,  p.ProductWeight, p.WeightUnit, p.ProductNetWeight, r.RepresentativeNumber, adr.Matchcode, so.OrderSource ";
                extraFields += ", soa.SAName1, soa.SAName2, soa.SAStreet, soa.SAStreet2, soa.SAPostalCode, soa.SACity";
                extraFields += sAttrFields;

                // These joins exist only in this branch and refer to so and sop. Those aliases are
                // joined in the main FROM before extraJoins is appended, so the order of
                // concatenation matters.
                extraJoins = " LEFT JOIN tdSalesOrderAddresses soa ON soa.OrderID=so.OrderID  LEFT JOIN tdCountries c2 ON so.Country=c2.CountryID  LEFT JOIN tdCountries c3 ON soa.SACountry=c3.CountryID  LEFT JOIN tdCostcenter cc1 ON sop.CostCenter=cc1.CostCenterID  LEFT JOIN tdCostcenter cc2 ON so.CostCenter=cc2.CostCenterID  LEFT JOIN tdCostObjectives co1 ON sop.CostObjective=co1.CostObjectiveID  LEFT JOIN tdCostObjectives co2 ON so.CostObjective=co2.CostObjectiveID  LEFT JOIN tdCustomerGroups cg ON so.CustomerGroup=cg.CustomerGroupName  LEFT JOIN tdProductGroups pg ON sop.ProductGroup=pg.ProductGroupName ";
            }
            else
            {
                sQry += " NULL AS Name1, NULL AS Name2, NULL AS PosText, ";

                // NULL placeholders in the same positions, so the result keeps the same columns
                // when the extra joins are skipped.
                extraFields = " ,NULL as DeliveryDate, NULL as CostCenterNumber, NULL as CostObjectiveNumber, NULL As ManufacturerNumber, NULL AS ValuationPrice ";
                extraFields += ", m.ManufacturerName, p.DutyRateNumber, NULL AS DeliveryCountry, c1.CountryDesc, p.ProductWeight, p.WeightUnit, p.ProductNetWeight, r.RepresentativeNumber, adr.Matchcode, so.OrderSource";
                extraFields += ", NULL AS SAName1, NULL AS SAName2, NULL AS SAStreet, NULL AS SAStreet2, NULL AS SAPostalCode, NULL AS SACity";
                extraFields += sAttrFields;
            }

            // The EK column adds its own join and a ValuationPrice field in front of the others.
            // The position-combination price is preferred, with the position's price as the
            // fallback.
            if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryPosHistory", msColDescEK, true))
            {
                extraJoins += " LEFT JOIN tdSalesOrderPosCombinations sopc ON hp.OrderPosCombID=sopc.OrderPosCombID ";
                extraFields = " ,ISNULL(sopc.ValuationPrice, sop.ValuationPrice) AS ValuationPrice" + extraFields;
            }
            else
            {
                // An empty-string ValuationPrice keeps the column present when EK is hidden.
                extraFields = " ,'' AS ValuationPrice" + extraFields;
            }

            // cboOrder goes straight into ORDER BY, so only letters, digits, underscores, dots,
            // whitespace, commas and brackets are accepted. For example, "h.SalesDate DESC,
            // c.CustomerNumber" passes, while "SalesDate;" is replaced by SalesDate.
            string sOrder = gsGetXMLText(sParams, "cboOrder", "SalesDate");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "SalesDate";
            // CurrencyUnit is set only for rows that are not combinations (OrderPosCombID 0).
            // InternalPriceS starts as a sign factor, -1 when t.fincancials is positive and 1
            // otherwise, which the row loop multiplies in. PriceS, DiscountS and PriceS2 start as
            // money 0 so the loop has typed columns to overwrite.
            sQry += " hp.Quantity, hp.Unit, hp.Price, " +
                      "  CASE hp.OrderPosCombID WHEN 0 THEN h.CurrencyUnit ELSE NULL END AS CurrencyUnit,  " +
                      "  CONVERT(float,hp.PriceUnit) AS PriceUnit, hp.Discount,  " +
                      "  CASE Sign(t.fincancials) WHEN 1 THEN hp.InternalPrice * -1 ELSE hp.InternalPrice END AS InternalPrice  " +
                      "  , convert(money,0) AS PriceS    , convert(money,0) AS DiscountS    , convert(money,0) AS PriceS2    , CASE Sign(t.fincancials) WHEN 1 THEN convert(money,-1) ELSE convert(money,1) END AS InternalPriceS "
                      + extraFields +
                      " FROM tdStatSalesOrderHistory AS h  " +
                        "  INNER JOIN tdStatSalesOrderPosHistory AS hp ON h.OrderID = hp.OrderID  " +
                        " INNER JOIN tdProducts AS p ON hp.ProductID = p.ProductID  " +
                        " INNER JOIN tdCustomers AS c ON h.CustomerID = c.CustomerID  " +
                        " INNER JOIN tdAddresses AS a ON a.AddressID = c.AddressID  " +
                        " INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType  " +
                        " LEFT JOIN tdProjects AS pr ON pr.ProjectID=h.ProjectID  " +
                        " LEFT JOIN tdManufacturers m ON p.ManufacturerID = m.ManufacturerID  " +
                        " LEFT JOIN tdCountries c1 ON p.OriginCountry = c1.CountryID  " +
                        " LEFT JOIN tdSalesOrders so ON h.OrderID=so.OrderID  " +
                        "  LEFT JOIN tdRepresentatives r ON r.RepresentativeID=so.RepresentativeID  " +
                        "  LEFT JOIN tdAddresses adr ON adr.AddressID=r.AddressID  " +
                        "  LEFT JOIN tdSalesOrderPos sop ON hp.OrderPosID = sop.OrderPosID " + extraJoins + sAttrTables +
                        " WHERE " + msGetClause(oClientInfo, sParams) +
                        " ORDER BY " + sOrder;

            // Handlers of GetReportBody receive the finished query and may replace it. The query
            // is read back from the event object afterwards, so a handler's version is the one
            // that runs.
            DynamicObject oEventObject = new DynamicObject();
            oEventObject.set_Prop("Params", sParams);
            oEventObject.set_Prop("Qry", sQry);

            string sReport = gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oEventObject);

            sQry = oEventObject.get_sProp("Qry", "");
            // Fetches only page lPage, lPageSize rows long, so the loop below works on that page
            // alone.
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry);

            decimal dPriceS = 0m;
            decimal dDiscountS = 0m;
            // Example row: Quantity 10, Price 25, PriceUnit 100 gives PriceS 2.5. With Discount
            // 10, DiscountS is 0.25 and PriceS2 is 2.25. With a sign factor of -1, InternalPriceS
            // becomes -2.25. If PriceUnit is 0, the division is skipped and PriceS stays 250.
            while (!oRs.EOF)
            {
                dPriceS = oRs.get_Item("Quantity").cValue * oRs.get_Item("Price").cValue;
                if (oRs.get_Item("PriceUnit").cValue != 0m) dPriceS /= oRs.get_Item("PriceUnit").cValue;
                oRs.get_Item("PriceS").Value = dPriceS;

                dDiscountS = dPriceS * oRs.get_Item("Discount").cValue / 100m;
                oRs.get_Item("DiscountS").Value = dDiscountS;
                oRs.get_Item("PriceS2").Value = dPriceS - dDiscountS;

                // This reads the sign factor from the SQL before overwriting it, so this must be
                // the only write to InternalPriceS per row.
                oRs.get_Item("InternalPriceS").Value = (dPriceS - dDiscountS) * oRs.get_Item("InternalPriceS").cValue;

                oRs.MoveNext();
            }
            return oRs;
        }

        /// <summary>
        /// The report has no footer.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Counts the rows for the same filter as the body, using only the joins the filter needs.
        /// Every alias msGetClause can produce (h, hp, p, c, t, m, pr, so) must be joined here too,
        /// or the count fails or differs from the body.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lItemCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, " tdStatSalesOrderHistory AS h " +
                    " INNER JOIN tdStatSalesOrderPosHistory AS hp ON h.OrderID = hp.OrderID" +
                    " INNER JOIN tdProducts AS p ON hp.ProductID = p.ProductID" +
                    " INNER JOIN tdCustomers AS c ON h.CustomerID = c.CustomerID" +
                    " INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType" +
                    " LEFT JOIN tdManufacturers m ON p.ManufacturerID = m.ManufacturerID" +
                    " LEFT JOIN tdProjects AS pr ON pr.ProjectID=h.ProjectID" +
                    " LEFT JOIN tdSalesOrders so ON h.OrderID = so.OrderID",
                    msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Rounds up to whole pages: 100 rows at page size 50 gives 99 / 50 + 1 = 2, 101 rows
            // gives 3, and no rows gives 0.
            if (lItemCount > 0) return (lItemCount - 1) / lPageSize + 1;
            else return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Joins all filter conditions into one clause string, using the aliases of the body and
        /// count queries. The result is never empty unless a ReportClause handler makes it so.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";

            int lOrderType = 0;

            // The free filter clause names full table names, and these are rewritten to the query
            // aliases. Only tdProducts, the two history tables and tdManufacturers are rewritten.
            sClause = gsGetXMLText(sParams, "FilterClause", "");
            sClause = Replace(sClause, "tdProducts.", "p.", true);
            sClause = Replace(sClause, "tdStatSalesOrderPosHistory.", "hp.", true);
            sClause = Replace(sClause, "tdStatSalesOrderHistory.", "h.", true);
            sClause = Replace(sClause, "tdManufacturers.", "m.", true);

            // Each entry pairs a parameter name with a condition holding a $1 placeholder. Here
            // these are range bounds on product number and sales period.
            string sClauseDef = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';cboPeriodFrom:h.SalesPeriod>='$1';cboPeriodTo:h.SalesPeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseDef, sParams));

            sClauseDef = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseDef, sParams));

            sClauseDef = "txtProjectFromExt:h.ProjectNumber>='$1';txtProjectToExt:h.ProjectNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseDef, sParams));

            // Unless chkCombinations is set, only rows with OrderPosCombID 0 are kept, the same
            // rows for which the body shows CurrencyUnit.
            if (gsGetXMLText(sParams, "chkCombinations", "").bIsNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "hp.OrderPosCombID=0");

            string sGroup = gsGetXMLText(sParams, "cboProductGroup", "");
            string sGroupTree;
            // Without chkProductSubGroups the group must match exactly. With it, the group's tree
            // path is looked up and every group whose path starts with it matches; for example, a
            // path "001002" matches "001002%". If the group has no tree value, the filter falls
            // back to an exact match.
            if (sGroup.bIsNotNullOrEmpty())
            {
                if (gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause,
                        "p.ProductGroup=" + DataTools.gsStr2Sql(sGroup));
                else
                {
                    sGroupTree = gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
                        "ProductGroupName=" + DataTools.gsStr2Sql(sGroup), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause,
                            "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + DataTools.gsStr2Sql(sGroupTree + "%") + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause,
                            "p.ProductGroup=" + DataTools.gsStr2Sql(sGroup));
                }
            }

            // Customer groups follow the same subgroup rules as product groups, through the c
            // alias.
            sGroup = gsGetXMLText(sParams, "cboCustomerGroup", "");
            if (sGroup.bIsNotNullOrEmpty())
            {
                if (gsGetXMLText(sParams, "chkCustomerSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause,
                        "c.CustomerGroup=" + DataTools.gsStr2Sql(sGroup));
                else
                {
                    sGroupTree = gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
                        "CustomerGroupName=" + DataTools.gsStr2Sql(sGroup), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause,
                            "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + DataTools.gsStr2Sql(sGroupTree + "%") + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause,
                            "c.CustomerGroup=" + sGroup.gs2Sql());
                }
            }
            // Project groups filter on pr, which is LEFT JOINed. Rows without a project therefore
            // drop out once a project group is chosen, because a NULL ProjectGroup fails both
            // forms of the test.
            sGroup = gsGetXMLText(sParams, "cboProjectGroup", "");
            if (sGroup.bIsNotNullOrEmpty())
            {
                if (gsGetXMLText(sParams, "chkProjectSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause,
                        "pr.ProjectGroup=" + DataTools.gsStr2Sql(sGroup));
                else
                {
                    sGroupTree = gsGetDBValue(oClientInfo, "ProjectGroupTree", "tdProjectGroups",
                        "ProjectGroupName=" + DataTools.gsStr2Sql(sGroup), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause,
                            "pr.ProjectGroup IN (SELECT ProjectGroupName FROM tdProjectGroups WHERE ProjectGroupTree LIKE " + DataTools.gsStr2Sql(sGroupTree + "%") + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause,
                            "pr.ProjectGroup=" + sGroup.gs2Sql());
                }
            }

            // Results are limited to the client's current division unless chkAllDivisions is set.
            if (gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());


            // Case 1 keeps offers with StateOutput 0. Cases 2, 3 and 4 test bits 0, 1 and 2 of an
            // integer StateOutput, and case 4 also accepts a nonzero Fincancials. For example,
            // StateOutput 6 passes cases 3 and 4 but not case 2. Any other value, including the
            // default 0, adds no condition.
            lOrderType = DataTypeFunctions.glCInt(gsGetXMLText(sParams, "cboOrderType", "0"));
            switch (lOrderType)
            {
                case 1:
                    sClause = DataTools.gsClauseAnd(sClause, "t.IsOffer = -1 AND t.StateOutput = 0");
                    break;

                case 2:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/1) % 2 = 1");
                    break;

                case 3:
                    sClause = DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/2) % 2 = 1");
                    break;

                case 4:
                    sClause = DataTools.gsClauseAnd(sClause, "(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
                    break;
            }
            // A nonzero cboSalesOrderType limits the rows to that one order type, in addition to
            // the category above.
            lOrderType = DataTypeFunctions.glCInt(gsGetXMLText(sParams, "cboSalesOrderType", ""));
            if (lOrderType != 0) sClause = sClause.gsClauseAnd("h.OrderType=" + lOrderType.ToString());

            string sOrderSource = gsGetXMLText(sParams, "txtOrderSource", "");
            // The boolean argument makes the order source condition apply only when txtOrderSource
            // is non-empty.
            sClause = sClause.gsClauseAnd("so.OrderSource=" + sOrderSource.gs2Sql(), sOrderSource.bIsNotNullOrEmpty());

            // Entity permission clauses for customers and products are rewritten to the c and p
            // aliases, so they fit both the body and the count joins.
            string sClauseCustomers = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
            if (sClauseCustomers.bIsNotNullOrEmpty())
            {
                sClauseCustomers = Replace(sClauseCustomers, "tdCustomers.", "c.", false);
                sClause = DataTools.gsClauseAnd(sClause, sClauseCustomers);
            }

            string sClauseProducts = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (sClauseProducts.bIsNotNullOrEmpty())
            {
                sClauseProducts = Replace(sClauseProducts, "tdProducts.", "p.", false);
                sClause = DataTools.gsClauseAnd(sClause, sClauseProducts);
            }

            // The fallback keeps the body's "WHERE " followed by a valid condition when no filter
            // applies.
            if (sClause.bIsNullOrEmpty()) sClause = " 1=1 ";

            // Handlers of ReportClause receive the finished clause and may replace it. The value
            // read back is returned, and both the body and the page count use it.
            DynamicObject oEventObject = new DynamicObject();
            oEventObject.set_Prop("Params", sParams);
            oEventObject.set_Prop("Clause", sClause);

            string sReport = gsGetXMLText(sParams, "Report", "");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oEventObject);

            sClause = oEventObject.get_sProp("Clause", "");

            return sClause;
        }
    }
}
