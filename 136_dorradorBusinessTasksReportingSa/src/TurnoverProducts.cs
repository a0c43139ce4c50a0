/*
 * Produces a paged per-product sales report from the sales statistics tables, optionally set
 * against a second period of actual sales or against budget figures. The public methods implement
 * IRptInterface: caption, header, body page, footer, page count and two empty hooks, and each
 * reads its options from the same XML parameter string. The body, footer and page count build SQL
 * text around msGetClause, which assembles the shared WHERE conditions and lets event handlers
 * rewrite them. goGetRptHeader fills the three attribute fields that grsGetRptBody splices into
 * its SELECT, FROM and GROUP BY, so on one instance the header has to be built before the body for
 * attribute columns to appear. Currency conversion comes from msGetCurrencyMultiplier and the sort
 * order from msGetSafeOrder; footer totals come from separate unpaged queries.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// cboCompareValues picks the comparison: "0" none, "1" a second range of tdStatSalesProducts,
    /// "2" tdBudgetSalesProducts. cboCompareMode picks how comparison percentages are computed: "1"
    /// as a ratio, "2" as a change. "0" leaves the percentages out.
    /// </summary>
    public class TurnoverProducts : IRptInterface
    {
        #region public methods

        /// <summary>
        /// Builds an HTML caption from four parts. It starts with the translated title and the
        /// period range. When a comparison runs it adds a second line after &lt;BR&gt; with the
        /// comparison wording and its own period range. It ends with the currency in parentheses,
        /// followed by rate info when gsCurrRateInfo returns any.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sResult = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Artikelumsätze");
            string sPeriod = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom");
            string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo");
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sResult += dorrador.Sys.Main.Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriod), DataTypeFunctions.glCInt(sPeriodTo));
            if (sCompareValues != "0")
            {
                sPeriod = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
                sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");
                sResult += "<BR>";
                // Every compare value other than "0" and "1" gets the plan-values wording,
                // matching the budget query that the body uses for "2".
                if (sCompareValues == "1")
                    sResult += " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sResult += " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                sResult += dorrador.Sys.Main.Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriod), DataTypeFunctions.glCInt(sPeriodTo));
            }

            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // Rate info is looked up for the client's current period, not for the report's period
            // range; msGetCurrencyMultiplier uses the same period.
            string sCurrencyInfo = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, DataTypeFunctions.glCInt(oClientInfo.oClientProperties.lCurrentPeriod), sCurrency);
            sResult += " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrencyInfo.bIsNotNullOrEmpty())
                sResult += " - " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrencyInfo;
            sResult += " )";
            return sResult;
        }

        /// <summary>
        /// No info strings are provided; every requested kind yields an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Columns are added in the same order in which goGetRptFooter adds its cells for the same
        /// compare settings. The body's SELECT delivers its value columns in this order as well,
        /// with EntityProducts ahead of them and BaseDecimals behind the attribute columns.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // lActual styles the absolute revenue columns and lBold the revenue-percentage
            // columns. Both keep these starting values unless the permission check below fails.
            wfIRptInterface.PublicEnums.wfEnumStyles lActual = 0;
            PublicEnums.wfEnumStyles lBold = PublicEnums.wfEnumStyles.wfcbsTimesDefault;
            // The % columns appear only for a non-zero compare mode, matching the Comp* columns
            // that the body selects for modes "1" and "2".
            bool bShowCompPerc = (XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0");

            // Pruefen, ob Benutzer Zugang zum Roherloes hat, wenn nein,
            // entsprechende Kopfspalten ausgegraut darstellen

            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                lActual = PublicEnums.wfEnumStyles.wfcbsDisabled;
                lBold = PublicEnums.wfEnumStyles.wfcbsDisabled;
            }

            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("70", "ArtikelNr");
            oHeader.gAddItem("*", "Kurzbezeichnung");
            oHeader.gAddItem("150", "Kurzbez.(Zusatz)", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("150", "Bezeichnung", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("150", "Bezeichnung(Zusatz)", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("100", "Hersteller", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("100", "HSt-Nr.", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("150", "Artikelgruppe", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("80", "Artikeltyp", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("80", "EAN", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("80", "Zolltarifnr", 0, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", 1024);
            // An unknown compare value adds none of the measure columns, leaving only the product
            // columns, the image column and the attributes.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    oHeader.gAddItem("40", "BME");
                    oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    oHeader.gAddItem("100", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lBold);
                    break;
                // Each measure is followed by its comparison value and, when a compare mode is
                // set, by its % column. The revenue-related cells use the permission-dependent
                // styles.
                case "1":
                    oHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", 1024);
                    oHeader.gAddItem("40", "BME");
                    if (bShowCompPerc) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    if (bShowCompPerc) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    oHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    if (bShowCompPerc) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    oHeader.gAddItem("70", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lBold);
                    oHeader.gAddItem("90", "Vergl.Erlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lBold);
                    break;
                // Same layout as "1", with plan captions; the body fills these columns from the
                // budget table.
                case "2":
                    oHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", 1024);
                    oHeader.gAddItem("40", "BME");
                    if (bShowCompPerc) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    if (bShowCompPerc) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    oHeader.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    if (bShowCompPerc) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lActual);
                    oHeader.gAddItem("70", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lBold);
                    oHeader.gAddItem("90", "Vergl.Erlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "", (int)lBold);
                    break;
            }
            // This column shows the ProductImg value that grsGetRptBody fills in per row.
            oHeader.gAddItem("80", "Artikelbild", PublicEnums.wfEnumAligns.wfalCenter, "", (int)PublicEnums.wfEnumStyles.wfcbsTimesDefault);
            //Attribute
            dorrador.BusinessTasks.Reporting.wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 2000, oHeader, true, "p.ProductID", ref sAttrFields, ref sAttrTable, ref sAttrGroupFields);

            // Handlers of the GetReportHeader after-event receive the parameters and the header
            // object and can change the columns.
            DynamicObject otmpObject = new DynamicObject();
            otmpObject.set_Prop("Params", sParams); // Laufende Parameter
            otmpObject.set_Prop("Header", oHeader); // Inhalt des Headers

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", otmpObject);
            // Translation runs after the event, so columns added by handlers are translated as
            // well.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        /// <summary>
        /// Builds one page of rows in five steps. It composes the SQL for the compare setting, then
        /// rewrites table and column names for budget or historic mode. It lets handlers replace
        /// the query text, fetches page lPage, and finally fills the image HTML and formats the
        /// quantities row by row.
        /// </summary>
        public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsResult;
            // The page size comes from the same setting that glGetRptPageCount divides by, so the
            // page count matches the pages served here.
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sQry = "";
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            // Period conditions that go into the ON clause of the full outer join. Each entry
            // pairs a parameter name with a condition template that uses $1, and
            // gsBuildClauseFromXML builds the condition from them.
            string sClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            // The user-chosen order is passed through msGetSafeOrder, which falls back to
            // p.ProductNumber.
            string sOrder = msGetSafeOrder(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));
            // The returned text is placed inside each CONVERT right after SUM(...), so an empty
            // string leaves the sums unscaled.
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            switch (sCompareValues)
            {
                case "0":
                    // Single-side query: tdStatSalesProducts is comma-joined to tdProducts, and
                    // msGetClause (no comparison, body) adds s.ProductID=p.ProductID to tie them.
                    // RevenuePercent is NULL instead of a division by zero; revenue 25 over
                    // turnover 100 gives 25. It uses unconverted sums, which does not change the
                    // ratio.
                    sQry = "SELECT p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2,  (SELECT ManufacturerName FROM tdManufacturers m WHERE m.ManufacturerID=p.ManufacturerID),  p.ManufacturerNumber,  (SELECT ProductGroupDesc FROM tdProductGroups pg WHERE pg.ProductGroupName=p.ProductGroup) AS ProductGroupDesc,  pt.ProductTypeDesc, p.EANNumber, p.DutyRateNumber,  SUM(Quantity) AS SumQuantity, p.BaseUnit, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue " +
                           ", CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent " +
                           ", '' AS ProductImg " + sAttrFields +
                           ", p.BaseDecimals " +
                           " FROM tdStatSalesProducts AS s, tdProducts AS p " +
                           "INNER JOIN tdProductTypes AS pt ON pt.ProductTypeID = p.ProductType " + sAttrTable +
                           " WHERE " + msGetClause(oClientInfo, sParams, false, true) +
                           " GROUP BY p.ProductID, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2, p.BaseUnit, p.ManufacturerID, p.ManufacturerNumber, p.ProductGroup, pt.ProductTypeDesc, p.EANNumber, p.DutyRateNumber, p.BaseDecimals" +
                           sAttrGroupFields +
                           " ORDER BY " + sOrder;
                    break;
                case "1":
                case "2":
                    // Comparison query: the s side holds actual sales for the main period and the
                    // b side holds the comparison values.
                    sQry = "SELECT p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2,  (SELECT ManufacturerName FROM tdManufacturers m WHERE m.ManufacturerID=p.ManufacturerID),  p.ManufacturerNumber,  (SELECT ProductGroupDesc FROM tdProductGroups pg WHERE pg.ProductGroupName=p.ProductGroup) AS ProductGroupDesc,  pt.ProductTypeDesc, p.EANNumber, p.DutyRateNumber, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget, p.BaseUnit,";
                    // Mode "1" gives actual as a percent of comparison: 150 against 100 gives 150.
                    // Mode "2" gives the change: 150 against 100 gives 50. A comparison sum of 0
                    // yields NULL. Any other mode adds no CompQuantity column.
                    switch (sCompareMode)
                    {
                        case "1":
                            sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                        case "2":
                            sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                            break;
                        default:
                            break;
                    }
                    // Both turnover sums are scaled by the currency multiplier; the % column is
                    // computed from them unscaled.
                    sQry += " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
                    switch (sCompareMode)
                    {
                        case "1":
                            sQry += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                        case "2":
                            sQry += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
                            break;
                    }
                    // Comma placement differs by fragment. Quantity and turnover fragments end
                    // with a comma, while revenue fragments start with one. This keeps the list
                    // well-formed when a mode adds nothing.
                    sQry += " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sCurrencyMultiplier + ") AS SumRevenueBudget";
                    switch (sCompareMode)
                    {
                        case "1":
                            sQry += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                        case "2":
                            sQry += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
                            break;
                    }
                    // Revenue share of turnover for each side separately; a turnover sum of 0
                    // gives NULL.
                    sQry += " ,CASE SUM(s.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(s.Turnover) END AS RevenuePercent1 ";
                    sQry += " ,CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(b.Revenue)*100)/SUM(b.Turnover) END AS RevenuePercent2 ";
                    sQry += ", '' AS ProductImg" + sAttrFields +
                            ", p.BaseDecimals ";
                    // The full outer join keeps rows that have no counterpart on the other side.
                    // Because the ON condition also requires equal SalesPeriod, s and b rows pair
                    // up only within the same period.
                    sQry += " FROM tdProducts as p INNER JOIN (tdStatSalesProducts AS s FULL OUTER JOIN tdStatSalesProducts AS b ON (s.ProductID=b.ProductID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod AND s.CombinationsMark=b.CombinationsMark";
                    // The period range conditions are ANDed into the ON clause here, while
                    // msGetClause adds IS NULL-tolerant versions to WHERE. The two closing
                    // parentheses close the ON list and the joined group. p matches through
                    // ISNULL(s.ProductID, b.ProductID), so one-sided rows still find their
                    // product.
                    sQry = sQry.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams)) + ")) ON p.ProductID=ISNULL(s.ProductID, b.ProductID) " +
                           "INNER JOIN tdProductTypes AS pt ON pt.ProductTypeID = p.ProductType " +
                           sAttrTable +
                           " WHERE " + msGetClause(oClientInfo, sParams, true, true) +
                           " GROUP BY p.ProductID, p.ProductNumber, p.Matchcode, p.MatchcodeAdd, p.Name1, p.Name2, p.BaseUnit, p.ManufacturerID, p.ManufacturerNumber, p.ProductGroup, pt.ProductTypeDesc, p.EANNumber, p.DutyRateNumber, p.BaseDecimals" +
                           sAttrGroupFields +
                           " ORDER BY " + sOrder;
                    break;
            }

            // The budget comparison reuses the query text and rewrites the b side to
            // tdBudgetSalesProducts and its Budget columns. Conditions on b.SalesPeriod,
            // b.DivisionNr, b.CombinationsMark and b.ProductID stay as written, so the budget
            // table is queried by those column names.
            if (sCompareValues == "2")
            {
                sQry = StringFunctions.Replace(sQry, "b.Quantity", "b.QuantityBudget", true);
                sQry = StringFunctions.Replace(sQry, "b.Turnover", "b.TurnoverBudget", true);
                sQry = StringFunctions.Replace(sQry, "b.Revenue", "b.RevenueBudget", true);
                sQry = StringFunctions.Replace(sQry, "tdStatSalesProducts AS b", "tdBudgetSalesProducts AS b", true);
            }

            // Historic groups swap the actual side to tdStatSalesDetail. msGetClause then filters
            // the product group on s., so that table is read for a ProductGroup column. Only text
            // written exactly as "tdStatSalesProducts AS s" is rewritten.
            if (XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups").bIsNotNullOrEmpty())
                sQry = StringFunctions.Replace(sQry, "tdStatSalesProducts AS s", "tdStatSalesDetail AS s", true);

            // Handlers of GetReportBody may replace Qry; the text read back from the object is
            // what gets executed.
            DynamicObject dynFunctionInfo = new DynamicObject();
            dynFunctionInfo.set_Prop("Params", sParams); // Laufende Parameter
            dynFunctionInfo.set_Prop("Qry", sQry);

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", dynFunctionInfo);

            sQry = dynFunctionInfo.get_sProp("Qry", "");
            // Only the rows of page lPage are fetched, lPageSize at a time.
            rsResult = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry);

            // SUM Quantity formatieren
            string sReportId = XmlFunctions.gsGetXMLText(sParams, "Report");

            while (!rsResult.EOF)
            {
                // Artikelbild ermitteln
                if (ReportingTools.gbSettingShowCol(oClientInfo, sReportId, "Artikelbild", true))
                {
                    int lProductsID = rsResult.get_Item("EntityProducts").lValue;
                    // The lookup is the product's main picture: a document reference with TypeID 2
                    // and IsMainPicture -1. A DocumentID of 0 skips the image.
                    int lDocID = DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lProductsID + " AND TypeID=2 AND IsMainPicture=-1");
                    if (lDocID != 0)
                    {
                        // Zugriffsberechtigung pruefen
                        bool ok = DocPermissions.gbCheckDocPermission(oClientInfo, lDocID, DocPermissions.AccessRightsEnum.PermRead);
                        if (ok)
                        {
                            String sLink, sFileName;
                            const Boolean bUseOrgExtension = false;
                            sFileName = "";
                            // The link follows the request's SSL flag. sFileName is filled by ref
                            // and not used further.
                            sLink = DocDocumentsT.gsGetDocumentLink(oClientInfo, oClientInfo.bSSLRequest, lDocID,
                                                                    false, "", ref sFileName, "", bUseOrgExtension);

                            // Rows without a readable picture keep the empty ProductImg string
                            // from the SELECT; found pictures are capped at 100px high and 200px
                            // wide.
                            rsResult.get_Item("ProductImg").Value = "<img height=\"100px\" src=\"" + sLink + "\" style=\"max-height:100px;max-width:200px\"  />";
                        }

                    }
                }

                // The cell is replaced by text formatted to the product's BaseDecimals.
                // BaseDecimals is selected behind the attribute columns for this purpose.
                rsResult.get_Item("SumQuantity").Value = DataTypeFunctions.gsFormatNumber(rsResult.get_Item("SumQuantity").cValue, rsResult.get_Item("BaseDecimals").lValue);
                // Only the comparison queries select SumQuantityBudget, so it is formatted only
                // for "1" and "2".
                switch (sCompareValues)
                {
                    case "1":
                    case "2":
                        rsResult.get_Item("SumQuantityBudget").Value = DataTypeFunctions.gsFormatNumber(rsResult.get_Item("SumQuantityBudget").cValue, rsResult.get_Item("BaseDecimals").lValue);
                        break;
                    default:
                        break;
                }
                rsResult.MoveNext();
            }

            // GetReportBodyRs handlers receive the already formatted recordset under "rs".
            dynFunctionInfo.set_Prop("rs", rsResult);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBodyRs", sReport, "", dynFunctionInfo);

            return rsResult;
        }

        /// <summary>
        /// Totals come from aggregate queries over the same filters, not from the paged body rows.
        /// sRepeatParam is left unchanged.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter = new clsRptFooter();
            Recordset rsTotals;
            Recordset rsTotalsComp = null;
            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // msGetClause without comparison and body yields the s.ProductID=p.ProductID link and
            // the main period range on unqualified SalesPeriod.
            string sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier +
                          ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesProducts AS s, tdProducts AS p WHERE " +
                          msGetClause(oClientInfo, sParams, false, false);
            if (XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups").bIsNotNullOrEmpty())
                sQry = StringFunctions.Replace(sQry, "tdStatSalesProducts AS s", "tdStatSalesDetail AS s", true);
            rsTotals = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
            // rsTotalsComp stays null for "0"; every later read of it sits behind a check of
            // sCompareValues against "0".
            switch (sCompareValues)
            {
                case "1":
                    // With bComparePeriods set and bBody cleared, msGetClause applies the compare
                    // period fields to the same statistics table.
                    sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesProducts AS s, tdProducts AS p WHERE " +
                            msGetClause(oClientInfo, sParams, true, false);
                    if (XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups").bIsNotNullOrEmpty())
                        sQry = StringFunctions.Replace(sQry, "tdStatSalesProducts AS s", "tdStatSalesDetail AS s", true);
                    rsTotalsComp = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
                    break;
                case "2":
                    // Budget columns are aliased to SumQuantity, SumTurnover and SumRevenue so the
                    // cells below read one set of names. bBudgetOnly keeps the group filter on p.,
                    // because this query has no historic swap.
                    sQry = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdBudgetSalesProducts AS s, tdProducts AS p WHERE " +
                            msGetClause(oClientInfo, sParams, true, false, true);
                    rsTotalsComp = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
                    break;
            }

            if (XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups").bIsNotNullOrEmpty())
                sQry = StringFunctions.Replace(sQry, "tdStatSalesProducts AS s", "tdStatSalesDetail AS s", true);

            // Resultsetfooter
            oFooter = new clsRptFooter();
            // Cells follow goGetRptHeader's column order for the same compare settings. Blank
            // cells pass the matching header caption as third argument, and the second cell holds
            // the translated total label.
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "ArtikelNr");
            oFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Kurzbez.(Zusatz)");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Bezeichnung");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Bezeichnung(Zusatz)");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Hersteller");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "HSt-Nr.");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Artikelgruppe");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Artikeltyp");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "EAN");
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Zolltarifnr");
            // Quantities show up to four decimals, while amounts below use exactly two.
            oFooter.gAddItem((Sys.Tools.StringFunctions.Format(rsTotals.get_Fields("SumQuantity").cValue, "#,##0.####")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
            if (sCompareValues != "0")
                oFooter.gAddItem((Sys.Tools.StringFunctions.Format(rsTotalsComp.get_Fields("SumQuantity").cValue, "#,##0.####")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "BME");
            // The % cells come from mcCompare, which returns 0 when the comparison total is 0 or
            // the mode is unknown.
            if (sCompareValues != "0" && sCompareMode != "0")
                oFooter.gAddItem((Sys.Tools.StringFunctions.Format(mcCompare(rsTotals.get_Fields("SumQuantity").cValue, rsTotalsComp.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.####")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
            oFooter.gAddItem((Sys.Tools.StringFunctions.Format(rsTotals.get_Fields("SumTurnover").cValue, "#,##0.00")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
            if (sCompareValues != "0")
            {
                oFooter.gAddItem((Sys.Tools.StringFunctions.Format(rsTotalsComp.get_Fields("SumTurnover").cValue, "#,##0.00")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                if (sCompareMode != "0")
                    oFooter.gAddItem((Sys.Tools.StringFunctions.Format(mcCompare(rsTotals.get_Fields("SumTurnover").cValue, rsTotalsComp.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
            }

            // Revenue cells are filled only with the SalesRevenue permission; without it a single
            // blank cell stands in their place.
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                oFooter.gAddItem((Sys.Tools.StringFunctions.Format(rsTotals.get_Fields("SumRevenue").cValue, "#,##0.00")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                if (sCompareValues != "0")
                {
                    oFooter.gAddItem((Sys.Tools.StringFunctions.Format(rsTotalsComp.get_Fields("SumRevenue").cValue, "#,##0.00")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    if (sCompareMode != "0")
                        oFooter.gAddItem((Sys.Tools.StringFunctions.Format(mcCompare(rsTotals.get_Fields("SumRevenue").cValue, rsTotalsComp.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00")), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    // Revenue share of turnover: 2,500 of 10,000 gives 25.00. It is computed only
                    // when the column is shown for the fixed report id SalesTurnoverProducts and
                    // turnover is non-zero; otherwise a blank named cell is added.
                    if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverProducts", "Roherlös %") && rsTotals.get_Item("SumTurnover").cValue != 0)
                        oFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsTotals.get_Item("SumRevenue").cValue * 100 / rsTotals.get_Item("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    else
                        oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Roherlös %");
                    // Same share for the comparison totals, read from rsTotalsComp.
                    if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverProducts", "Vergl.Erlös %") && rsTotalsComp.get_Item("SumTurnover").cValue != 0)
                        oFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsTotalsComp.get_Item("SumRevenue").cValue * 100 / rsTotalsComp.get_Item("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    else
                        oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Vergl.Erlös %");
                }
                else
                {
                    if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverProducts", "Roherlös %") && rsTotals.get_Item("SumTurnover").cValue != 0)
                        oFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsTotals.get_Item("SumRevenue").cValue * 100 / rsTotals.get_Item("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);
                    else
                        oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Roherlös %");
                }
            }
            else
            {
                // Stands in for the revenue total when the permission is missing.
                oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight);  //SumRevenue
            }

            oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfalRight, "Artikelbild");
            return oFooter;
        }

        /// <summary>
        /// Counts distinct products with the same FROM and WHERE shape as the body, without the
        /// product type and attribute joins, and turns that count into pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lRecords;
            string sQry = "";

            string sCompareValues = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            switch (sCompareValues)
            {
                case "0":
                    sQry = "SELECT COUNT(DISTINCT p.ProductID) FROM tdStatSalesProducts AS s, tdProducts AS p WHERE " +
                       msGetClause(oClientInfo, sParams, false, true);
                    break;
                case "1":
                    // Same join as the body for "1"; only ProductID is counted, so the measure
                    // columns do not matter here.
                    sQry = "SELECT COUNT(DISTINCT p.ProductID) FROM tdProducts as p INNER JOIN (tdStatSalesProducts AS s FULL OUTER JOIN tdStatSalesProducts AS b ON (s.ProductID=b.ProductID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod AND s.CombinationsMark=b.CombinationsMark";
                    sQry = sQry.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams)) + ")) ON p.ProductID=ISNULL(s.ProductID, b.ProductID) WHERE " +
                       msGetClause(oClientInfo, sParams, true, true);
                    break;
                case "2":
                    // For budgets the join is written directly against tdBudgetSalesProducts; no
                    // Budget column renaming is needed because only ProductID is counted.
                    sQry = "SELECT COUNT(DISTINCT p.ProductID) FROM tdProducts as p INNER JOIN (tdStatSalesProducts AS s FULL OUTER JOIN tdBudgetSalesProducts AS b ON (s.ProductID=b.ProductID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod AND s.CombinationsMark=b.CombinationsMark";
                    sQry = sQry.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams)) + ")) ON p.ProductID=ISNULL(s.ProductID, b.ProductID) WHERE " +
                       msGetClause(oClientInfo, sParams, true, true);
                    break;
            }

            if (XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups").bIsNotNullOrEmpty())
                sQry = StringFunctions.Replace(sQry, "tdStatSalesProducts AS s", "tdStatSalesDetail AS s", true);

            Recordset rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
            lRecords = rs.get_Fields(0).lValue;
            rs.Close();
            // Ceiling division: 101 products at 50 per page gives 100/50+1 = 3 pages, 100 products
            // gives 99/50+1 = 2, and 0 products gives 0.
            if (lRecords > 0)
                return (lRecords - 1) / lPageSize + 1;
            else return 0;
        }

        /// <summary>
        /// The report has no groups; returns null for every group value.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;//Not used in this Report

        }

        #endregion

        #region private methods

        /// <summary>
        /// Builds the WHERE text. bComparePeriods with bBody writes NULL-tolerant conditions on
        /// both sides of the outer join. Otherwise one statistics table is comma-joined, with the
        /// period taken from the compare fields when bComparePeriods is set. bBudgetOnly keeps the
        /// product group on p.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody, bool bBudgetOnly = false)
        {
            string sResult;

            // Aktuelle Daten
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // Every query here aliases tdProducts as p, so qualified names in the external filter
            // are rewritten to that alias.
            sClause = StringFunctions.Replace(sClause, "tdProducts.", "p.", true);
            // The product number range is compared as quoted text.
            string sTmp = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1'";
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sTmp, sParams));

            // Warengruppe mit/ohne Untergruppen
            sResult = "";
            string sPGrp = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sPGrp.bIsNotNullOrEmpty())
            {
                // An exact group match applies when subgroups are off or the group has no tree
                // value. Otherwise LIKE with a trailing % matches every group whose tree value
                // starts with the selected group's tree value.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sResult = "ProductGroup=" + sPGrp.gs2Sql();
                else
                {
                    string sPGrpTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sPGrp.gs2Sql(), "");
                    if (sPGrpTree.bIsNotNullOrEmpty())
                        sResult = "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sPGrpTree + "%").gs2Sql() + ")";
                    else
                        sResult = "ProductGroup=" + sPGrp.gs2Sql();
                }
            }
            if (sResult.bIsNotNullOrEmpty())
            {
                // With historic groups the group filter moves to the statistics row (s.) unless
                // the query is budget-only.
                string sTable = "p.";
                if (!bBudgetOnly && XmlFunctions.gsGetXMLText(sParams, "chkHistoricGroups").bIsNotNullOrEmpty())
                    sTable = "s.";

                // In the compare body the group test also accepts p., because s columns are NULL
                // on rows that exist only on the b side.
                if (bComparePeriods & bBody)
                    sResult = "(" + sTable + sResult + " OR p." + sResult + ")";
                else
                    sResult = sTable + sResult;
                sClause = sClause.gsClauseAnd(sResult);
            }

            // Both sides may be NULL after the full outer join, so each condition below also
            // accepts IS NULL on its side.
            if (bComparePeriods & bBody)
            {
                sTmp = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
                sResult = XmlFunctions.gsBuildClauseFromXML(sTmp, sParams);
                // Wenn die Verkaufsstatistik-Zeilen in der Basis-Periode fehlen,
                // muss dies bei der Reporterzeugung berücksichtigt werden (sonst fehlen die betreffenden Produkte im Report)
                sClause = DataTools.gsClauseAnd(sClause, "((" + sResult + ") OR s.SalesPeriod IS NULL)", sResult.bIsNotNullOrEmpty());

                sTmp = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
                sResult = XmlFunctions.gsBuildClauseFromXML(sTmp, sParams);
                // Dasselbe bei der Vergleichs-Periode
                sClause = DataTools.gsClauseAnd(sClause, "((" + sResult + ") OR b.SalesPeriod IS NULL)", sResult.bIsNotNullOrEmpty());

                // Without chkAllDivisions both sides are limited to the client's current division.
                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty()){
                    sClause = sClause.gsClauseAnd("(s.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr +" OR s.DivisionNr IS NULL)");
                    sClause = sClause.gsClauseAnd("(b.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr +" OR b.DivisionNr IS NULL)");
                }
                // Without chkSplitSets only CombinationsMark 0 and 1 count. With it, 0 counts, and
                // 2 counts only for product types other than 7.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                {
                    sClause = sClause.gsClauseAnd("(s.CombinationsMark=0 OR s.CombinationsMark=1 OR s.CombinationsMark IS NULL)");
                    sClause = sClause.gsClauseAnd("(b.CombinationsMark=0 OR b.CombinationsMark=1 OR b.CombinationsMark IS NULL)");
                }
                else
                {
                    sClause = sClause.gsClauseAnd("(s.CombinationsMark=0 OR (s.CombinationsMark=2 AND p.ProductType<>7) OR s.CombinationsMark IS NULL)");
                    sClause = sClause.gsClauseAnd("(b.CombinationsMark=0 OR (b.CombinationsMark=2 AND p.ProductType<>7) OR b.CombinationsMark IS NULL)");
                }
            }
            else
            {
                // Ties the comma-joined statistics table to the product; the period,
                // CombinationsMark and division conditions below apply to that table.
                sClause = sClause.gsClauseAnd("(s.ProductID=p.ProductID)");
                if (bComparePeriods)
                    sTmp = "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1";
                else
                    sTmp = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
                sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sTmp, sParams));

                if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

                if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=1)");
                else
                    sClause = sClause.gsClauseAnd("(CombinationsMark=0 OR (CombinationsMark=2 AND p.ProductType<>7))");
            }

            // Entity permissions are rewritten to the p alias before being ANDed in.
            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (sPermClause.bIsNotNullOrEmpty())
            {
                sPermClause = StringFunctions.Replace(sPermClause, "tdProducts.", "p.", true);
                sClause = sClause.gsClauseAnd(sPermClause);
            }
            // The attribute filter is ANDed in after the same alias rewrite.
            sClause = sClause.gsClauseAnd(StringFunctions.Replace(XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""), "tdProducts.", "p.", true));

            // A catalog id of 0 adds no catalog filter. Otherwise products must be in that
            // catalog, or, with chkSubCatalogs and a stored tree value, in any catalog whose tree
            // starts with it.
            int lCatID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog"));
            string sSubCats;
            if (lCatID != 0)
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE p.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatID + ")");
                else
                {
                    sSubCats = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lCatID, "");
                    if (sSubCats.bIsNullOrEmpty())
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp WHERE p.ProductID=pcp.ProductID AND pcp.CatalogID=" + lCatID + ")");
                    else
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp "
                                                      + " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID "
                                                      + " WHERE p.ProductID=pcp.ProductID AND pc.CatalogID IN "
                                                      + "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sSubCats + "%").gs2Sql() + "))");
                }
            }
            // Type, main supplier and manufacturer values are converted through glCInt before
            // being written into the SQL.
            sResult = XmlFunctions.gsGetXMLText(sParams, "cboProductTypeDesc", "");
            if (sResult.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("p.ProductType=" + DataTypeFunctions.glCInt(sResult));
            sResult = XmlFunctions.gsGetXMLText(sParams, "txtMainSupplier", "");
            if (sResult.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("p.MainSupplier=" + DataTypeFunctions.glCInt(sResult));
            sResult = XmlFunctions.gsGetXMLText(sParams, "txtManufacturer", "");
            if (sResult.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("p.ManufacturerID=" + DataTypeFunctions.glCInt(sResult));

            // Handlers of ReportClause may replace the clause; the returned text is whatever they
            // leave in "Clause".
            DynamicObject oDynObj = new DynamicObject();
            oDynObj.set_Prop("Params", sParams); // Laufende Parameter
            oDynObj.set_Prop("Clause", sClause); // Inhalt des Header Clause

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oDynObj);

            sClause = oDynObj.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// Returns the text that scales SQL sums into the selected currency, using the client's
        /// current period for the rates.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sInternalCurr;

            int lPeriodID = oClientInfo.oClientProperties.lCurrentPeriod;

            // Umrechnungsmultiplikator
            sInternalCurr = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriodID);
            // Matching currencies give "", so the sums stay unchanged. Otherwise a multiplier of
            // 1.1 would turn SUM(Turnover) into SUM(Turnover) * 1.1.
            if (sCurrency == sInternalCurr)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriodID, sInternalCurr, 0, sCurrency));
        }

        /// <summary>
        /// Accepts only word characters, dots, whitespace, commas and square brackets. For example
        /// "p.Name1 DESC, p.ProductNumber" passes, while null, empty text or a semicolon fall back
        /// to p.ProductNumber.
        /// </summary>
        private string msGetSafeOrder(string sOrder)
        {
            if (sOrder == null || !Regex.IsMatch(sOrder, @"^[\w\.\s,\[\]]+$"))
                return "p.ProductNumber";
            return sOrder;
        }

        /// <summary>
        /// Mode "1": 150 against 100 gives 150. Mode "2": 150 against 100 gives 50. Decimal
        /// division by zero throws, is caught, and yields 0, as does an unknown mode.
        /// </summary>
        private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
        {
            try
            {
                switch (sCompareMode)
                {
                    case "1":
                        return cData * 100 / cDataComp;
                    case "2":
                        return ((cData - cDataComp) * 100) / cDataComp;
                    default:
                        break;
                }
            }
            catch { }
            return 0;
        }

    #endregion
        /// <summary>
        /// SELECT, GROUP BY and FROM fragments for attribute columns. They start empty and are
        /// filled by reference in goGetRptHeader, then read by grsGetRptBody.
        /// </summary>
        private string sAttrFields = "";
        private string sAttrGroupFields = "";
        private string sAttrTable = "";
    }

}
