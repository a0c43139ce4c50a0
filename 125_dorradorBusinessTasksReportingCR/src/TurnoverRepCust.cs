/*
 * Builds a paged sales report of turnover per customer for the report framework, using
 * tdStatSalesDetail joined to customers and their addresses. The framework passes the same XML
 * parameter string to every member. msGetClause turns that string into one WHERE clause, so body
 * rows, footer totals and page count all cover the same sales. msGetCurrencyMultiplier scales
 * turnover and revenue into the currency chosen in cboCurrency. Without the SalesRevenue task
 * permission, the revenue column is hidden, its total is blank, and ordering by revenue is refused
 * in the info string and page count and replaced in the body.
 */
using System;
using System.Text.RegularExpressions;
using System.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Main;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class TurnoverRepCust : wfIRptInterface.IRptInterface
    {

        /// <summary>
        /// The caption names the representative from txtRepresentativeExt, or all representatives
        /// when it is empty. It then appends the currency and, when gsCurrRateInfo returns text for
        /// the current period, the rate. For example, EUR with no rate info ends in "(in EUR )",
        /// with "in" translated.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption, sCurrRate;
            string sRepr = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeExt", "");
            if (sRepr.bIsNotNullOrEmpty())
                sCaption = Sys.Tools.StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Vertreter $1 nach Kunden "), "$1", sRepr, true);
            else
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Vertreter nach Kunden");
            string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            sCurrRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);

            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrRate.bIsNotNullOrEmpty())
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// Returns a translated refusal when the chosen order uses revenue without SalesRevenue
        /// permission, and an empty string otherwise. nInfoString is not consulted.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string rsOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerNumber");
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                // Matches a sort item at the start or after a comma that is SumRevenue or ordinal
                // 6, optionally zero-padded; 6 is the SumRevenue position in the body's SELECT
                // list. "SumRevenue DESC", "6" and "CustomerNumber, 06" match, while "16" and "60"
                // do not. grsGetRptBody and glGetRptPageCount repeat this pattern, so all three
                // must change together.
                if (Regex.IsMatch(rsOrder, @"(^|,)\s*(SumRevenue|0*6)\b", RegexOptions.IgnoreCase))
                    return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
            }

            return "";
        }

        /// <summary>
        /// Nine columns in the order of the body's SELECT after EntityCustomers. The four address
        /// columns are always hidden, and gross revenue is hidden without SalesRevenue permission.
        /// </summary>
        wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader RptHeader;
            int nPermStyle = 0;

            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nPermStyle = (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;

            RptHeader = new wfIRptInterface.clsRptHeader();
            RptHeader.gAddItem("100", "Kundennummer", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "");
            RptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "");
            RptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", nPermStyle);
            RptHeader.gAddItem("50", "Land", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden);
            RptHeader.gAddItem("50", "PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden);
            RptHeader.gAddItem("100", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden);
            RptHeader.gAddItem("100", "Straße", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "", (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden);
            RptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return RptHeader;
        }

        /// <summary>
        /// Sums quantity, turnover and revenue per CustomerID, with turnover and revenue scaled
        /// into the report currency. Customer number, match code and address fields go through MIN
        /// because every selected column must be aggregated under GROUP BY.
        /// </summary>
        Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRpt;
            string sSQLCommand;
            int nPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            string rsOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(CustomerNumber)");
            // Without permission, a revenue ordering is replaced by the customer number instead of
            // failing, so the body still returns rows.
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                if (Regex.IsMatch(rsOrder, @"(^|,)\s*(SumRevenue|0*6)\b", RegexOptions.IgnoreCase))
                    rsOrder = "MIN(CustomerNumber)";
            }
            // cboOrder is spliced into ORDER BY as raw text. Only identifiers, dots, spaces,
            // commas, brackets and single-argument MIN/MAX/SUM/AVG/COUNT calls pass. "SumTurnover
            // DESC, MIN(Matchcode)" is kept, while anything with a quote or semicolon falls back
            // to MIN(CustomerNumber).
            if (rsOrder != null && !Regex.IsMatch(rsOrder, @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))*$", RegexOptions.IgnoreCase))
                rsOrder = "MIN(CustomerNumber)";

            // sMultiplier is empty or " * factor" and sits inside CONVERT, so the sum is scaled
            // before it becomes Money.
            sSQLCommand = "SELECT tdStatSalesDetail.CustomerID AS EntityCustomers," +
                                "   MIN(CustomerNumber),MIN(Matchcode), " +
                                "   SUM(Quantity) AS SumQuantity,  " +
                                "   CONVERT(Money,SUM(Turnover) " + sMultiplier + ") AS SumTurnover,  " +
                                "   CONVERT(Money,SUM(Revenue) " + sMultiplier + ") AS SumRevenue,  " +
                                "   MIN(tdAddresses.Country), MIN(tdAddresses.PostalCode), MIN(tdAddresses.City), MIN(tdAddresses.Street) " +
                                " FROM tdStatSalesDetail " +
                                "       INNER JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                                "       INNER JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID " +
                                " WHERE " + msGetClause(oClientInfo, sParams) +
                                " GROUP BY tdStatSalesDetail.CustomerID" +
                                " ORDER BY " + rsOrder;

            rsRpt = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, nPageSize, sSQLCommand);

            return rsRpt;
        }

        /// <summary>
        /// Totals use the same WHERE clause as the body but no grouping, so they cover all matching
        /// sales, not just the current page. Nine items line up with the nine header columns: a
        /// blank, the total label, then values. Without permission the revenue slot gets an empty
        /// string so the later items keep their positions. sRepeatParam is not used.
        /// </summary>
        wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter RptFooter;
            Recordset rsSum;
            string sSQLCommand;

            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSQLCommand = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMultiplier +
                                ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sMultiplier +
                                ") AS SumRevenue " +
                                "FROM tdStatSalesDetail " +
                                "       INNER JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                                "       INNER JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID " +
                                " WHERE " + msGetClause(oClientInfo, sParams);

            rsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLCommand);

            RptFooter = new wfIRptInterface.clsRptFooter();

            RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            if (Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                RptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            else
                RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");

            return RptFooter;
        }

        /// <summary>
        /// Returns 0 pages for a revenue ordering without permission, in line with the refusal from
        /// gsGetRptInfoString. Otherwise it counts distinct customers under msGetClause, which
        /// equals the body's GROUP BY row count.
        /// </summary>
        int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string rsOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerNumber");
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                if (Regex.IsMatch(rsOrder, @"(^|,)\s*(SumRevenue|0*6)\b", RegexOptions.IgnoreCase))
                    return 0;
            }

            int nPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int nCnt = DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail " +
                                                        "       INNER JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                                                        "       INNER JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.CustomerID");
            // Integer ceiling division: with page size 20, 40 customers give (39/20)+1 = 2 pages
            // and 41 give (40/20)+1 = 3.
            if (nCnt > 0)
                return ((nCnt - 1) / nPageSize) + 1;
            else
                return 0;
        }

        /// <summary>
        /// This report produces no group footers.
        /// </summary>
        wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {

            return null;
        }

        /// <summary>
        /// ANDs conditions onto the caller's FilterClause: a non-null, nonzero representative,
        /// optional customer-number and period ranges, the selected representative, division,
        /// customer group, set split mode and entity permissions. The two representative conditions
        /// are always added before the rest.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID IS NOT NULL");
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID<>0");

            // Each semicolon-separated entry maps an XML control to a condition, with $1 standing
            // for that control's value in sParams.
            string sFields = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1';cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sFields, sParams));
            // A missing txtRepresentative defaults to "0", which disables the representative
            // condition below. A non-numeric value makes Convert.ToInt32 throw FormatException.
            int nRepresentative = Convert.ToInt32(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID = " + nRepresentative.ToString(), (nRepresentative != 0));
            // Limits the report to the client's current division unless chkAllDivisions holds any
            // value.
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                        Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            string sCustomerGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            if(sCustomerGroup.bIsNotNullOrEmpty())
            {
                // With chkSubGroups empty, only the exact group is used. Otherwise the group's
                // CustomerGroupTree serves as a LIKE prefix, which takes in the group and every
                // group whose tree starts with it. An empty tree value falls back to the exact
                // match.
                if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
                else
                {
                    string sGroupPrefix = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
                    if (sGroupPrefix.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup IN " +
                                                        "(SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +
                                                        (sGroupPrefix + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
                }
            }

            // chkSplitSets picks which CombinationsMark value is accepted alongside 0: 1 when
            // empty, 2 when set.
            if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");

            //Entity permissions
            string sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            if (sPermissionClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);
            // The representative permission clause refers to tdRepresentatives, which is not
            // joined here, so it is rewritten onto tdStatSalesDetail. Division is renamed first,
            // because after the general table rename it would read tdStatSalesDetail.Division and
            // no longer match.
            sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives");
            if (sPermissionClause.bIsNotNullOrEmpty())
            {
                sPermissionClause = Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdRepresentatives.Division", "tdStatSalesDetail.DivisionNr", true);
                sClause = DataTools.gsClauseAnd(sClause, Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdRepresentatives", "tdStatSalesDetail", true));
            }

            return sClause;
        }

        /// <summary>
        /// Returns an empty string when cboCurrency equals the internal currency of the current
        /// period. Otherwise it returns " * " plus the factor from gdCurrConvertMultiplier, so a
        /// factor of 1.1 turns SUM(Turnover) into SUM(Turnover)  * 1.1.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sTempCurrency, sMultiplier;
            string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            int lFISC = oClientInfo.oClientProperties.lCurrentPeriod;

            sTempCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lFISC);
            if (sCurrency == sTempCurrency)
                sMultiplier = "";
            else
                sMultiplier = " * " + Sys.Tools.DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lFISC, sTempCurrency, 0, sCurrency, 0));

            return sMultiplier;
        }
    }
}
