/*
 * Builds a paged sales report that totals quantity, turnover and revenue per product from
 * tdStatSalesDetail, served through the report interface's caption, header, body, footer and page
 * count methods. Body, footer totals and page count all build their SQL from the same WHERE text
 * returned by msGetClause, so they cover the same rows. Money columns in body and footer use the
 * same factor from msGetCurrencyMultiplier. Every setting is read from the XML string sParams. The
 * SalesRevenue task permission decides whether the revenue column is hidden, left out of the
 * footer, or allowed as a sort key.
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
    public class TurnoverRepPro : IRptInterface
    {
        #region IRptInterface
        /// <summary>
        /// Builds the title from the representative name in txtRepresentativeExt, or uses a generic
        /// all-representatives title when that is empty, then appends the currency in brackets. For
        /// currency EUR with rate info R the title ends with "(in EUR - Kurs: R )", with translated
        /// words; without rate info it ends with "(in EUR )".
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption = "";

            string sRepName = XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeExt", "");
            if (!(sRepName.bIsNullOrEmpty()))
            {
                // The translated text keeps the $1 placeholder, so the name is substituted after
                // translation.
                sCaption = dorrador.Sys.Tools.StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Vertreter $1 nach Artikeln "), "$1", sRepName, true);
            }
            else
            {
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Vertreter nach Artikeln");
            }

            string sCurName = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // Rate info is looked up for the client's current period; an empty result leaves the
            // rate part out of the title.
            string sCurRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurName, 0);
            sCaption = sCaption + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurName;
            if (sCurRateInfo.bIsNotNullOrEmpty()) { sCaption = sCaption + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurRateInfo; }
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// Returns a translated refusal when a user without SalesRevenue permission sorts by
        /// revenue, and an empty string otherwise; nInfoString is not read, so every info string
        /// kind gets the same text.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!(Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                // The pattern matches SumRevenue, or the number 6 with any leading zeros, as the
                // first sort key or right after a comma, ignoring case; position 6 in the body's
                // SELECT list is SumRevenue. "Quantity, 06 DESC" matches, while "16" does not
                // because the digits must follow the start or a comma.
                if (System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"(^|,)\s*(SumRevenue|0*6)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) { return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung"); }
            }

            return "";
        }

        /// <summary>
        /// Declares five columns, with widths given as strings and "*" on the description column.
        /// Without SalesRevenue permission the revenue column is still declared, but with the
        /// hidden style.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader;
            int nRevenueStyle = 0;
            if (!(Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))) { nRevenueStyle = (int)PublicEnums.wfEnumStyles.wfStyleHidden; }

            oHeader = new clsRptHeader();
            oHeader.gAddItem("100", "Artikelnummer", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("100", "Menge", PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
            oHeader.gAddItem("100", "Umsatz", PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
            oHeader.gAddItem("100", "Roherlös", PublicEnums.wfEnumAligns.wfAlignRight, "", nRevenueStyle);
            // Descriptions are German dictionary keys and are translated together once all columns
            // exist.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }

        /// <summary>
        /// Returns one page of rows grouped by product: EntityProducts carries the product ID,
        /// followed by product number, short name and the three sums. The page size comes from the
        /// reporting page-size setting, and lPage selects the page that the data layer returns.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oBodyData;
            int lPgSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sCurMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            // The sort comes from cboOrder, defaults to the product number aggregate, and is
            // inserted into the SQL as text.
            string sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(tdProducts.ProductNumber)");
            // The sort text is kept only if it is made of word characters, dots, whitespace,
            // commas, square brackets and MIN, MAX, SUM, AVG or COUNT calls around a single column
            // name. Anything else, such as a quote, a semicolon or a nested expression, falls back
            // to the product number. Aliases like SumRevenue and bare column positions like 6 pass
            // the check.
            if (sOrderBy == null || !System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) { sOrderBy = "MIN(tdProducts.ProductNumber)"; }
            // The multiplier sits inside CONVERT after each SUM. With a factor of 1.1 the turnover
            // expression reads CONVERT(Money,SUM(Turnover)  * 1.1); with the internal currency it
            // is the plain SUM. The LEFT JOIN keeps sales rows whose product is absent from
            // tdProducts, which then show null number and name.
            string sQry = "SELECT tdStatSalesDetail.ProductID AS EntityProducts,   " 
                        + " MIN(tdProducts.ProductNumber),MIN(tdProducts.Matchcode)," 
                        + "  SUM(Quantity) AS SumQuantity," 
                        + "  CONVERT(Money,SUM(Turnover) " + sCurMult + ") AS SumTurnover,"
                        + "  CONVERT(Money,SUM(Revenue) " + sCurMult + ") AS SumRevenue"
                        + " FROM tdStatSalesDetail LEFT JOIN tdProducts ON " 
                        + "      tdStatSalesDetail.ProductID=tdProducts.ProductID " 
                        + " WHERE " + msGetClause(oClientInfo, sParams)
                        + " GROUP BY tdStatSalesDetail.ProductID ORDER BY " + sOrderBy;
            
            oBodyData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPgSize, sQry);
            
            return oBodyData;
        }

        /// <summary>
        /// Totals the same filtered rows without grouping and adds one item per visible column: an
        /// empty cell under the product number, the translated total label, then quantity and
        /// turnover formatted with two decimals. The revenue total is added only with SalesRevenue
        /// permission, the same condition that leaves the header's revenue column visible.
        /// sRepeatParam is not changed.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset rsSum;
            string sQry;
            string sCurMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurMult + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurMult + ") AS SumRevenue "
                 + "FROM tdStatSalesDetail LEFT JOIN tdProducts ON " 
                 + "      tdStatSalesDetail.ProductID=tdProducts.ProductID " 
                 + " WHERE " + msGetClause(oClientInfo, sParams);

            // Without GROUP BY the aggregate query returns a single row even when no sales match;
            // the sums are then null.
            rsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
            oFooter = new clsRptFooter();
            oFooter.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(StringFunctions.Format(rsSum.get_Fields("SumQuantity").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight, "");
            oFooter.gAddItem(StringFunctions.Format(rsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight, "");
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")) { oFooter.gAddItem(StringFunctions.Format(rsSum.get_Fields("SumRevenue").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfAlignRight, ""); }

            return oFooter;
        }

        /// <summary>
        /// Returns 0 pages for the refused revenue sort, which is the same case in which
        /// gsGetRptInfoString supplies its message.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!(Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")))
            {
                if (System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"(^|,)\s*(SumRevenue|0*6)\b", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) { return 0; }
            }

            int lPgSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Counts distinct product IDs under the body's join and clause, which equals the
            // number of grouped rows the body can return.
            int lObjects = DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail LEFT JOIN tdProducts ON " 
                                                    + " tdStatSalesDetail.ProductID=tdProducts.ProductID ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductID");

            // Rounds up: 45 products at page size 20 give (44 / 20) + 1 = 3 pages, and exactly 40
            // give (39 / 20) + 1 = 2. No rows give 0 pages, not 1.
            if (lObjects > 0) { return ((lObjects - 1) / lPgSize) + 1; }
            else { return 0; }
        }

        /// <summary>
        /// The report has no groups, so null is returned for every group value.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion

        #region prozedurale Funktionen
        /// <summary>
        /// Builds the WHERE text shared by body, footer and page count by ANDing conditions onto
        /// the caller's FilterClause. The conditions are: rows with a representative, product
        /// number and sales period ranges, an optional single representative, the user's division
        /// unless all divisions are chosen, an optional product group, the set mark, and entity
        /// permission clauses. The ReportClause event then receives the clause, and whatever it
        /// leaves in Clause is returned.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID IS NOT NULL");

            // Each entry pairs an XML field name with a condition template whose $1 takes that
            // field's value, comparing product numbers and periods as quoted text.
            string sFields = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1';cboPeriodFrom:tdStatSalesDetail.SalesPeriod>='$1';cboPeriodTo:tdStatSalesDetail.SalesPeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFields, sParams));

            // A missing txtRepresentative yields "0" and therefore no representative condition;
            // non-numeric text makes Convert.ToInt32 throw.
            int lRep = System.Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", System.Convert.ToString(0)));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID = " + lRep, (lRep != 0));
            // The flag is true while chkAllDivisions is empty, so the current division is enforced
            // unless that box is set.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());


            // Artikelgruppe
            string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups only the exact group matches.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                { sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql()); }
                else
                {
                    // The chosen group's ProductGroupTree is used as a LIKE prefix, so every group
                    // whose tree path starts with it, the group itself included, is selected. If
                    // no tree value is found, the exact-group condition is used instead.
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
                    if (sGroupTree.bIsNotNullOrEmpty())
                    {
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    }
                    else { sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql()); }
                }
            }

            // The two branches differ only in the CombinationsMark accepted besides 0: 1 when
            // chkSplitSets is empty, 2 when it is set.
            if (XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
            { sClause = DataTools.gsClauseAnd(sClause, "(tdStatSalesDetail.CombinationsMark=0 OR tdStatSalesDetail.CombinationsMark=1)"); }
            else
            { sClause = DataTools.gsClauseAnd(sClause, "(tdStatSalesDetail.CombinationsMark=0 OR tdStatSalesDetail.CombinationsMark=2)"); }



            string sClausePart = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (sClausePart.bIsNotNullOrEmpty()) { sClause = DataTools.gsClauseAnd(sClause, sClausePart); }

            sClausePart = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives", "");
            // The representatives permission clause is written for tdRepresentatives and is moved
            // onto the statistics table. Division is replaced first because the later table-name
            // replacement would turn tdRepresentatives.Division into tdStatSalesDetail.Division,
            // and the DivisionNr rename would then no longer match.
            if (sClausePart.bIsNotNullOrEmpty()) { sClausePart = StringFunctions.Replace(sClausePart, "tdRepresentatives.Division", "tdStatSalesDetail.DivisionNr", true); sClause = DataTools.gsClauseAnd(sClause, StringFunctions.Replace(sClausePart, "tdRepresentatives", "tdStatSalesDetail", true)); }


            DynamicObject oData = new DynamicObject();
            oData.set_Prop("Params", sParams);
            oData.set_Prop("Clause", sClause);

            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
            // Subscribers to ReportClause for this report name get the parameters and the clause
            // in oData and may replace Clause; reading it back afterwards is what makes their
            // change take effect.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oData);

            sClause = oData.get_sProp("Clause", "");

            return sClause;
        }

        /// <summary>
        /// Returns an SQL fragment that converts internal amounts into the chosen currency. It is
        /// empty when cboCurrency equals the current period's internal currency; otherwise it is "
        /// * " followed by the conversion factor from the internal unit to the chosen one, as text.
        /// An empty cboCurrency that differs from the internal unit still gets a factor.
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
        #endregion
    }
}
