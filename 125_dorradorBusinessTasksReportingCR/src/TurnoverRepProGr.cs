/*
 * Builds a paged sales report that totals quantity, turnover and revenue per product group from
 * tdStatSalesDetail, joined to tdProductGroups for the group description. Body, footer and page
 * count share the clause from msGetClause, and body and footer also share the currency factor from
 * msGetCurrencyMultiplier. Header, body and clause building raise events tied to the Report
 * parameter, through which other code can adjust the header, the query or the clause. The
 * SingleQuantities general property decides whether quantity is shown, and the SalesRevenue
 * permission decides whether revenue is shown.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class TurnoverRepProGr : IRptInterface
    {
        #region IRptInterface
        /// <summary>
        /// Follows the same caption scheme with group wording: the representative name goes into
        /// $1, or a generic title is used. Then "(in &lt;currency&gt;" is added, plus " - Kurs:
        /// &lt;rate&gt;" when rate info exists, closed by " )".
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption = "";

            string sRepName = XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeExt", "");
            if (sRepName.bIsNotNullOrEmpty())
            {
                sCaption = dorrador.Sys.Tools.StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Vertreter $1 nach Artikelgruppen "), "$1", sRepName, true);
            }
            else
            {
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Vertreter nach Artikelgruppen");
            }

            string sCurName = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurName, 0);
            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurName;
            if (sCurRateInfo.bIsNotNullOrEmpty()) { sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurRateInfo; }
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// Compares the first ten characters of cboOrder with SumRevenue, case-sensitively, so
        /// "SumRevenue DESC" is refused for users without SalesRevenue permission while "Quantity,
        /// SumRevenue" passes this check.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!(Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                if (StringFunctions.Left(sOrder, 10) == "SumRevenue") { return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung"); }
            }

            return "";
        }

        /// <summary>
        /// Declares five columns: quantity gets the hidden style when SingleQuantities is 0, and
        /// revenue gets it when the SalesRevenue permission is missing.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader;
            int nRevenueStyle = 0;
            if (!(Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))) { nRevenueStyle = (int)PublicEnums.wfEnumStyles.wfStyleHidden; }

            oHeader = new clsRptHeader();
            oHeader.gAddItem("100", "Artikelgruppe", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("*", "Bezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("100", "Menge", PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
            oHeader.gAddItem("100", "Umsatz", PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
            oHeader.gAddItem("100", "Roherlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
            DynamicObject oData = new DynamicObject();
            oData.set_Prop("Params", sParams);
            oData.set_Prop("Header", oHeader);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // GetReportHeader subscribers receive the header object itself in oData and can change
            // it in place; translation runs only after the event, on the header as they left it.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oData);

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }
        /// <summary>
        /// Returns one page of rows grouped by ProductGroup: EntityProductGroups carries the group
        /// name, followed by the group, its description and the three sums.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oBodyData;
            string sPgSize = System.Convert.ToString(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            string sCurMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            string sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "ProductGroup");
            // Uses the same sort filter as the product report: only word characters, dots,
            // whitespace, commas, brackets and single-column MIN, MAX, SUM, AVG or COUNT calls are
            // kept, otherwise ProductGroup is used.
            if (sOrderBy == null || !System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) { sOrderBy = "ProductGroup"; }
            // MIN(ProductGroupDesc) picks one description per group because the description is not
            // in GROUP BY. The LEFT JOIN keeps groups missing from tdProductGroups, which then
            // show a null description.
            string sQry = "SELECT tdStatSalesDetail.ProductGroup AS EntityProductGroups," 
                        + " ProductGroup,MIN(ProductGroupDesc),"
                        + " SUM(Quantity) AS SumQuantity,"
                        + " CONVERT(Money,SUM(Turnover) " + sCurMult + ") AS SumTurnover,"
                        + " CONVERT(Money,SUM(Revenue) " + sCurMult + ") AS SumRevenue"
                        + " FROM tdStatSalesDetail LEFT JOIN tdProductGroups ON " 
                        + "      tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName " 
                        + " WHERE " + msGetClause(oClientInfo, sParams)
                        + " GROUP BY tdStatSalesDetail.ProductGroup ORDER BY " + sOrderBy;

            DynamicObject oData = new DynamicObject();
            oData.set_Prop("Params", sParams);
            oData.set_Prop("Qry", sQry);
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // GetReportBody subscribers may replace the whole query through Qry before it runs;
            // the query actually executed is the one read back.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oData);

            sQry = oData.get_sProp("Qry", "");

            oBodyData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, System.Convert.ToInt32(sPgSize), sQry);

            // The fetched recordset is handed to GetReportBodyRS on the same oData; the method
            // returns its own oBodyData reference and does not read rs back.
            oData.set_Prop("rs", oBodyData);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBodyRS", sReport, "", oData);

            return oBodyData;
        }

        /// <summary>
        /// Footer items line up with the visible header columns: an empty cell, the total label,
        /// quantity only when SingleQuantities is set, turnover, and revenue only with permission.
        /// Columns the header hides are omitted here rather than added hidden.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset rsSum;
            string sQry;
            string sCurMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurMult + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurMult + ") AS SumRevenue "
                 + "FROM tdStatSalesDetail LEFT JOIN tdProductGroups ON " 
                 + "      tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName " 
                 + " WHERE " + msGetClause(oClientInfo, sParams);
            // Without GROUP BY the aggregate query returns one row even when nothing matches.
            rsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
            oFooter = new clsRptFooter();
            oFooter.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.wfAlignRight, "");
            if (mbQuantity(oClientInfo)) oFooter.gAddItem(StringFunctions.Format(rsSum.get_Fields("SumQuantity").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(StringFunctions.Format(rsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight, "");
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")) { oFooter.gAddItem(StringFunctions.Format(rsSum.get_Fields("SumRevenue").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight, ""); }

            return oFooter;
        }

        /// <summary>
        /// Returns 0 for the refused revenue sort. Otherwise it counts distinct product groups
        /// under the body's join and clause and rounds up by page size; 21 groups at 20 per page
        /// give (20 / 20) + 1 = 2 pages.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!(Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                if (StringFunctions.Left(sOrder, 10) == "SumRevenue") { return 0; }
            }

            int lPgSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            int lObjects = DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail LEFT JOIN tdProductGroups ON " 
                                                    + " tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductGroup");
            
            if (lObjects > 0) { return ((lObjects - 1) / lPgSize) + 1; }
            else { return 0; }
        }

        /// <summary>
        /// No group footers are produced; null is returned for every group value.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion

        #region prozedurale Funktionen
        /// <summary>
        /// Builds the shared WHERE text on top of FilterClause: rows with a representative, the
        /// period range, an optional representative, the current division unless chkAllDivisions is
        /// set, the CombinationsMark choice from chkSplitSets, and the representatives permission
        /// clause mapped onto tdStatSalesDetail. The result passes through the ReportClause event,
        /// and its Clause value is returned.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID IS NOT NULL");

            // The period conditions compare SalesPeriod with the quoted cboPeriodFrom and
            // cboPeriodTo values.
            string sFields = "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            // A missing representative field gives 0 and adds no condition; non-numeric text makes
            // the conversion throw.
            int lRep = System.Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", System.Convert.ToString(0)));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID = " + lRep, (lRep != 0));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            // CombinationsMark 0 is always accepted, together with 1 when chkSplitSets is empty or
            // with 2 when it is set.
            if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
            { sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)"); }
            else
            { sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)"); }


            string sClausePart = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", "");
            // Division is replaced before the table name; the reverse order would produce
            // tdStatSalesDetail.Division, and the DivisionNr rename would then no longer match.
            if (sClausePart.bIsNotNullOrEmpty()) { sClausePart = StringFunctions.Replace(sClausePart, "tdRepresentatives.Division", "tdStatSalesDetail.DivisionNr", true); sClause = DataTools.gsClauseAnd(sClause, StringFunctions.Replace(sClausePart, "tdRepresentatives", "tdStatSalesDetail", true)); }


            DynamicObject oData = new DynamicObject();
            oData.set_Prop("Params", sParams);
            oData.set_Prop("Clause", sClause);

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // Subscribers may rewrite Clause, and the value read back afterwards is what every
            // query uses.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oData);

            sClause = oData.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// Uses the same factor logic as the product report: empty for the period's internal
        /// currency, otherwise " * " and the internal-to-chosen conversion factor.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrencyUnit;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sCurrencyUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrency == sCurrencyUnit) { return ""; }
            else { return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyUnit, 0, sCurrency, 0)); }
        }

        /// <summary>
        /// True when the SingleQuantities row in tdGeneralProperties holds a non-zero value; a
        /// missing row counts as the passed default of 0.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            int lSingleQuantities;
            lSingleQuantities = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0);
            return (lSingleQuantities != 0);
        }

        /// <summary>
        /// Reads the same setting for the header: the hidden style when SingleQuantities is 0,
        /// style 0 otherwise. This keeps the header and mbQuantity's footer check showing or
        /// omitting quantity together.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            int lSingleQuantities;
            lSingleQuantities = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0);

            if (lSingleQuantities == 0) { return (int)PublicEnums.wfEnumStyles.wfStyleHidden; }
            else { return 0; }
        }
        #endregion
    }
}
