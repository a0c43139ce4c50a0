/*
 * Builds a sales report that sums quantity, turnover and gross revenue from per-customer sales
 * statistics and groups the results by sales district. It can list each customer under its
 * district, and it can compare the figures against a second period range of actual values or
 * against budget values. The reporting framework calls the explicit IRptInterface members for the
 * caption, header columns, page count, paged body rows, per-district group footers and a
 * grand-total footer, and each call reads the same XML parameter string. The body, count and
 * footer queries get their WHERE text from msGetClause, and their money sums get a conversion
 * factor from msGetCurrencyMultiplier. Every part chooses its columns from the same switches:
 * cboCompareValues, cboCompareMode, chkWithCustomers, the SingleQuantities property and the
 * SalesRevenue permission.
 */
namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class TurnoverCusts : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Builds the title in this order: the translated base text, the main period range, then,
        /// when comparing, a "&lt;BR&gt;" break with the comparison phrase and comparison range,
        /// then the currency in parentheses. For example, with cboCompareValues "2" the title
        /// reads: base text, period caption, "&lt;BR&gt; " plus the plan-values phrase, comparison
        /// period caption, then " (in CUR - Kurs: info )".
        /// </summary>
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sPeriodFrom;
            string sPeriodTo;
            string sCompareValues;
            sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kundenumsätze nach Gebieten");
            sPeriodFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
            sPeriodTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
            // "0" means no comparison. In this method, "1" selects the phrase for actual values
            // and any other non-"0" value selects the phrase for planned values.
            sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCaption += dorrador.Sys.Main.Period.gsGetPeriodsCaption(oClientInfo, dorrador.Sys.Tools.DataTypeFunctions.glCInt(sPeriodFrom), dorrador.Sys.Tools.DataTypeFunctions.glCInt(sPeriodTo));
            if (sCompareValues != "0")
            {
                sPeriodFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
                sPeriodTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");
                sCaption += "<BR>";
                if (sCompareValues == "1")
                    sCaption = (sCaption + " ") + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
                else
                    sCaption = (sCaption + " ") + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
                sCaption += dorrador.Sys.Main.Period.gsGetPeriodsCaption(oClientInfo, dorrador.Sys.Tools.DataTypeFunctions.glCInt(sPeriodFrom), dorrador.Sys.Tools.DataTypeFunctions.glCInt(sPeriodTo));
            }
            string sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            // The rate description is taken for the client's current period, not for the selected
            // report periods.
            string sCurrRateInfo = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            sCaption = sCaption + " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            // The " - Kurs: ..." part is added only when there is rate text. The closing " )" is
            // always appended.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCurrRateInfo))
                sCaption = (sCaption + " - ") + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;
            return sCaption + " )";
        }

        /// <summary>
        /// Only the group-title request gets text. It names the district whose group the framework
        /// is rendering.
        /// </summary>
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                string sDistrictDesc;
                // RptGroupValue holds the district id of the current group. glCInt turns it into
                // an integer, so only a number is concatenated into the SalesDistrictID condition.
                sDistrictDesc = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SalesDistrictDesc", "tdSalesDistricts", "SalesDistrictID=" + dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString());
                return "$EntitySalesDistricts$" + sDistrictDesc;
            }

            // Every other kind of info string gets empty text.
            return "";
        }

        /// <summary>
        /// Defines the report columns as width, German caption key, alignment and style. Captions
        /// are translated in one pass at the end. Column order here matches the column order of the
        /// SELECT lists in grsGetRptBody.
        /// </summary>
        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Style 0 is the default for revenue columns. It becomes wfStyleHidden when the user
            // lacks the SalesRevenue permission.
            dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles nStyle = 0;
            // A non-"0" cboCompareMode adds a "%" column after each actual/comparison pair. This
            // matches the body, which adds the Comp* columns only for compare modes "1" and "2".
            bool bCompare = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
            // Without the permission, the revenue columns stay in the header but are styled
            // hidden. The footers leave the revenue cells out instead.
            if (!dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                nStyle = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;
            }
            // There are three layouts: plain, compared with actual values, and compared with plan
            // values. A value outside "0", "1" and "2" adds no columns here.
            switch (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
            {
                case "0":
                    // When chkWithCustomers is empty, each row is a district with a single label
                    // column. Otherwise each row is a customer with number, short name and
                    // representative columns. The body query follows the same switch.
                    if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
                    {
                        oHeader.gAddItem("*", "Gebiet");
                    }
                    else
                    {
                        oHeader.gAddItem("100", "Kundennummer");
                        oHeader.gAddItem("*", "Kurzbezeichnung");
                        // The representative column is 200 wide and left-aligned, and it passes
                        // style 512 unchanged to the header.
                        oHeader.gAddItem("200", "Kundenvertreter", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    }

                    // The quantity column style comes from the SingleQuantities property. Turnover
                    // uses style 0, and revenue uses nStyle.
                    oHeader.gAddItem("100", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("100", "Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
                    oHeader.gAddItem("100", "Roherlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    break;
                case "1":
                    if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
                    {
                        oHeader.gAddItem("*", "Gebiet");
                    }
                    else
                    {
                        // The comparison layouts use width 70 because they can hold up to nine
                        // numeric columns: three value pairs plus three "%" columns.
                        oHeader.gAddItem("70", "KundenNr");
                        oHeader.gAddItem("*", "Kurzbezeichnung");
                        oHeader.gAddItem("200", "Kundenvertreter", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    }

                    oHeader.gAddItem("70", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    // The actual-values comparison columns are labelled "Vergl." and the plan
                    // layout below uses "Plan" labels. The SQL columns are the same for both.
                    oHeader.gAddItem("70", "Vergl.Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bCompare)
                        oHeader.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
                    oHeader.gAddItem("70", "Vergl.Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
                    if (bCompare)
                        oHeader.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);

                    oHeader.gAddItem("70", "Roherlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    oHeader.gAddItem("70", "Vergl.Erlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    if (bCompare)
                        oHeader.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    break;
                case "2":
                    if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
                    {
                        oHeader.gAddItem("*", "Gebiet");
                    }
                    else
                    {
                        oHeader.gAddItem("70", "KundenNr");
                        oHeader.gAddItem("*", "Kurzbezeichnung");
                        oHeader.gAddItem("200", "Kundenvertreter", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
                    }

                    // This block matches the actual-comparison layout column for column and only
                    // changes the captions to plan wording.
                    oHeader.gAddItem("70", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Planmenge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    if (bCompare)
                        oHeader.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", mnQuantityStyle(oClientInfo));
                    oHeader.gAddItem("70", "Umsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
                    oHeader.gAddItem("70", "Planumsatz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
                    if (bCompare)
                        oHeader.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);

                    oHeader.gAddItem("70", "Roherlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    oHeader.gAddItem("70", "Planerlös", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    if (bCompare)
                        oHeader.gAddItem("60", "%", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)nStyle);
                    break;
            }

            // Translation runs after all items are added, so the German keys above are what the
            // dictionary looks up.
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        /// <summary>
        /// Builds one SQL statement that fits the chosen layout and returns only page lPage of its
        /// result. The select list order must follow the header column order.
        /// </summary>
        dorrador.Sys.Data.Recordset dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            dorrador.Sys.Data.Recordset rsBody;
            int lPageSize;
            string sCompareValues;
            string sCompareMode;
            string sSQL = "";
            // The reporting page size is used both here and in glGetRptPageCount, so the page
            // numbering matches the page count.
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sOrder;
            string sCurrencyMultiplier;
            string sCoreClause;
            // sOrder is appended after c.SalesDistrictID in the ORDER BY of the customer queries.
            // A value with any character other than letters, digits, underscore, dot, comma or
            // space, or an empty value, is replaced by CustomerNumber. For example, "a.Matchcode
            // DESC" is kept, but a value containing ";" becomes CustomerNumber.
            sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerNumber");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", "^[A-Za-z0-9_., ]+$"))
                sOrder = "CustomerNumber";
            // The multiplier is either empty or " * factor", written right after each money SUM
            // inside CONVERT(Money, ...).
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // Each entry pairs a parameter name with a condition template that holds $1. This spec
            // goes into the FULL OUTER JOIN's ON clause, so s rows are limited to the main periods
            // and b rows to the comparison periods before the two sides are paired.
            sCoreClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            switch (sCompareValues)
            {
                case "0":
                    if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
                    {
                        // District summary: one row per district with description, quantity,
                        // turnover and revenue, in the order of the Gebiet/Menge/Umsatz/Roherlös
                        // header. The comma-joined s, c and a tables get their join conditions
                        // from msGetClause's plain branch. The district join is written here.
                        sSQL = "SELECT  tdSalesDistricts.SalesDistrictDesc,  SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a, tdSalesDistricts WHERE (c.SalesDistrictID =tdSalesDistricts.SalesDistrictID) AND " + msGetClause(oClientInfo, sParams) + " GROUP BY c.SalesDistrictID, SalesDistrictDesc ORDER BY c.SalesDistrictID ";
                    }
                    else
                    {
                        // Customer rows grouped by district and then customer. The
                        // representative's Matchcode comes through two left joins and is NULL when
                        // the customer has no representative. Columns after the two leading ids
                        // follow the header: number, short name, representative, then the three
                        // sums.
                        sSQL = "SELECT  c.SalesDistrictID AS rptGroupSalesDistrictID,  c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode, a2.Matchcode,  SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS s,  tdCustomers AS c LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID LEFT JOIN tdAddresses a2 ON r.AddressID=a2.AddressID,  tdAddresses AS a WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY c.SalesDistrictID, c.CustomerID, c.CustomerNumber, a.Matchcode, a2.Matchcode ORDER BY c.SalesDistrictID, " + sOrder;
                    }

                    break;
                case "1":
                // Both comparison modes build the same SQL. The budget-specific tables and columns
                // are swapped in after the switch by text replacement.
                case "2":
                    if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
                    {
                        // s is the actual side and b is the comparison side. Each measure is
                        // emitted as an actual sum, a comparison sum and, optionally, a
                        // percentage.
                        sSQL = "SELECT tdSalesDistricts.SalesDistrictDesc,  SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
                        // The Comp column is added only for compare modes "1" and "2", which are
                        // the same modes that give the header its "%" column.
                        switch (sCompareMode)
                        {
                            case "1":
                                // Mode "1" shows actual as a percentage of comparison. For
                                // example, 150 against 120 gives 150*100/120 = 125. The CASE
                                // returns NULL when the comparison sum is 0, which avoids a
                                // division by zero in SQL.
                                sSQL += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                                break;
                            case "2":
                                // Mode "2" shows the deviation in percent. For example, 150
                                // against 120 gives (150-120)*100/120 = 25.
                                sSQL += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                                break;
                        }

                        sSQL = sSQL + " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
                        switch (sCompareMode)
                        {
                            case "1":
                                sSQL += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
                                break;
                            case "2":
                                sSQL += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
                                break;
                        }

                        sSQL = sSQL + " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sCurrencyMultiplier + ") AS SumRevenueBudget";
                        switch (sCompareMode)
                        {
                            case "1":
                                sSQL += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
                                break;
                            case "2":
                                sSQL += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
                                break;
                        }

                        // The FULL OUTER JOIN pairs statistic rows by customer, division and
                        // period. A row that exists on only one side is kept with NULLs on the
                        // other side, and ISNULL(s.CustomerID, b.CustomerID) still links it to its
                        // customer. The ON clause is left open so that the next line can append
                        // the period conditions.
                        sSQL += " FROM (tdAddresses AS a INNER JOIN tdCustomers as c ON a.AddressID=c.AddressID) INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdStatSalesCustomers AS b ON (s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                        // The period spec is ANDed into the open ON clause before "))" closes it.
                        // msGetClause, called with bComparePeriods and bBody, then admits rows
                        // whose s or b period is NULL, so rows from only one side are not lost in
                        // the WHERE.
                        sSQL = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQL, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams)) + ")) ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID), tdSalesDistricts  WHERE (c.SalesDistrictID =tdSalesDistricts.SalesDistrictID) AND " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: true) + " GROUP BY c.SalesDistrictID, SalesDistrictDesc  ORDER BY c.SalesDistrictID ";
                    }
                    else
                    {
                        // Same comparison select as the district version, with the customer and
                        // representative columns in front, grouped per customer.
                        sSQL = "SELECT  c.SalesDistrictID AS rptGroupSalesDistrictID,  c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode, a2.Matchcode,  SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
                        switch (sCompareMode)
                        {
                            case "1":
                                sSQL += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
                                break;
                            case "2":
                                sSQL += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
                                break;
                        }

                        sSQL = sSQL + " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
                        switch (sCompareMode)
                        {
                            case "1":
                                sSQL += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
                                break;
                            case "2":
                                sSQL += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
                                break;
                        }

                        sSQL = sSQL + " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sCurrencyMultiplier + ") AS SumRevenueBudget";
                        switch (sCompareMode)
                        {
                            case "1":
                                sSQL += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
                                break;
                            case "2":
                                sSQL += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
                                break;
                        }

                        // Adds the representative left joins inside the first parenthesised join,
                        // so a customer without a representative still keeps its row.
                        sSQL += " FROM (tdAddresses AS a INNER JOIN tdCustomers as c ON a.AddressID=c.AddressID  LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID LEFT JOIN tdAddresses a2 ON r.AddressID=a2.AddressID)  INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdStatSalesCustomers AS b ON (s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                        sSQL = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQL, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams)) + ")) ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID) WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: true) + " GROUP BY c.SalesDistrictID, c.CustomerID, c.CustomerNumber, a.Matchcode, a2.Matchcode ORDER BY c.SalesDistrictID, " + sOrder;
                    }

                    break;
                default:
                    // An unknown compare value leaves the SQL empty.
                    sSQL = "";
                    break;
            }

            // Budget mode rewrites the finished SQL. For example, "SUM(b.Turnover)" becomes
            // "SUM(b.TurnoverBudget)", and b's table becomes tdBudgetSalesCustomers. Text such as
            // b.SalesPeriod, b.DivisionNr and b.CustomerID contains none of the replaced strings,
            // so it stays unchanged. This step must run after msGetClause's text has been
            // concatenated.
            if (sCompareValues == "2")
            {
                sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "b.Quantity", "b.QuantityBudget");
                sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "b.Turnover", "b.TurnoverBudget");
                sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "b.Revenue", "b.RevenueBudget");
                sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "tdStatSalesCustomers AS b", "tdBudgetSalesCustomers AS b");
            }

            // Only the requested page of lPageSize rows is fetched.
            rsBody = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
            return rsBody;
        }

        /// <summary>
        /// Builds the grand-total row from separate SUM queries instead of from the body rows, so
        /// the totals cover all pages.
        /// </summary>
        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooter;
            dorrador.Sys.Data.Recordset rsSums;
            dorrador.Sys.Data.Recordset rsCompareSums = null;
            string sCompareValues;
            string sCompareMode;
            string sSQL = "";
            sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sCurrencyMultiplier;
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // Main-period totals use bBody false, which sends msGetClause to its plain branch.
            // That branch supplies the s-c-a join conditions and the division filter on s.
            sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a WHERE " + msGetClause(oClientInfo, sParams, bBody: false);
            rsSums = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            switch (sCompareValues)
            {
                case "1":
                    // The comparison totals come from their own query over the comparison periods,
                    // with no FULL OUTER JOIN. bComparePeriods switches msGetClause to the
                    // cboComparePeriod parameters.
                    sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a  WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: false);
                    rsCompareSums = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
                case "2":
                    // The budget table is aliased s so that msGetClause's s.CustomerID and
                    // s.DivisionNr conditions still apply. Its budget columns are aliased to the
                    // same names as the actual sums, so the cells below read both recordsets the
                    // same way.
                    sSQL = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdBudgetSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: false);
                    rsCompareSums = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
            }

            oFooter = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();
            // With customer rows, an empty cell before "Gesamt" and another after it place the
            // label in the short-name column, between the number and representative columns.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
            {
                oFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            }

            oFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamt"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
            {
                oFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            }

            // The quantity cells are emitted only when the SingleQuantities property is non-zero.
            if (mbQuantity(oClientInfo))
            {
                oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsSums.get_Fields("SumQuantity").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    // The comparison value is copied into a local variable because mcCompare takes
                    // it by ref.
                    decimal cCompareQuantity = rsCompareSums.get_Fields("SumQuantity").cValue;
                    oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(cCompareQuantity, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    // The percentage cell follows the header's bCompare rule. mcCompare gives 0
                    // when the comparison sum is 0.
                    if (sCompareMode != "0")
                        oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rsSums.get_Fields("SumQuantity").cValue, ref cCompareQuantity, ref sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }

            oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsSums.get_Fields("SumTurnover").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            if (sCompareValues != "0")
            {
                decimal cCompareTurnover = rsCompareSums.get_Fields("SumTurnover").cValue;
                oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsCompareSums.get_Fields("SumTurnover").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareMode != "0")
                    oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rsSums.get_Fields("SumTurnover").cValue, ref cCompareTurnover, ref sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            }

            // The revenue cells are left out entirely without the SalesRevenue permission.
            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsSums.get_Fields("SumRevenue").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    decimal cCompareRevenue = rsCompareSums.get_Fields("SumRevenue").cValue;
                    oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsCompareSums.get_Fields("SumRevenue").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    if (sCompareMode != "0")
                        oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rsSums.get_Fields("SumRevenue").cValue, ref cCompareRevenue, ref sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }

            return oFooter;
        }

        /// <summary>
        /// Counts the body's row units, which are distinct customers or distinct districts, using
        /// the same join shapes as the body. It then converts that count into a number of pages.
        /// </summary>
        int dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            string sSQL = "";
            string sCompareValues;
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            string sCoreClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
            switch (sCompareValues)
            {
                case "0":
                    // Without a comparison, the plain comma join is used, and msGetClause's
                    // default arguments supply the join conditions and the main-period filter.
                    sSQL = "SELECT COUNT(DISTINCT c.CustomerID) FROM tdStatSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a WHERE " + msGetClause(oClientInfo, sParams);
                    break;
                case "1":
                    // This uses the body's FULL OUTER JOIN shape, so customers that have only
                    // comparison data are counted too.
                    sSQL = "SELECT COUNT(DISTINCT c.CustomerID) FROM tdCustomers as c INNER JOIN tdAddresses a ON c.AddressID=a.AddressID INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdStatSalesCustomers AS b ON (s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sSQL = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQL, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams)) + ")) ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID) WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: true);
                    break;
                case "2":
                    // Budget mode names tdBudgetSalesCustomers directly here, instead of using the
                    // text replacement the body applies.
                    sSQL = "SELECT COUNT(DISTINCT c.CustomerID) FROM tdCustomers as c INNER JOIN tdAddresses a ON c.AddressID=a.AddressID INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdBudgetSalesCustomers AS b ON (s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";
                    sSQL = dorrador.Sys.Data.DataTools.gsClauseAnd(sSQL, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams)) + ")) ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID) WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: true);
                    break;
            }

            // District rows are counted by swapping the counted column in the finished SQL.
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkWithCustomers", "")))
                sSQL = dorrador.Sys.Tools.StringFunctions.Replace(sSQL, "COUNT(DISTINCT c.CustomerID)", "COUNT(DISTINCT c.SalesDistrictID)");
            dorrador.Sys.Data.Recordset rsCount = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            // The query returns a single row whose first field is the count.
            int lRecords = System.Convert.ToInt32(rsCount.get_Fields(0).Value);
            rsCount.Close();
            rsCount = null;
            // This is ceiling division. For example, 45 rows with page size 20 give (44/20)+1 = 3
            // pages, 40 rows give 39/20+1 = 2 pages, and 0 rows give 0 pages.
            return lRecords > 0 ? ((lRecords - 1) / lPageSize) + 1 : 0;
        }

        /// <summary>
        /// Builds the subtotal row for one district with the same sum queries as goGetRptFooter,
        /// narrowed to the group's district.
        /// </summary>
        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter oFooter;
            dorrador.Sys.Data.Recordset rsSums;
            dorrador.Sys.Data.Recordset rsCompareSums = null;
            string sCompareValues;
            string sCompareMode;
            string sSQL = "";
            sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
            sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            string sCurrencyMultiplier;
            sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
            // When the group value is empty, no district condition is added here, and only
            // msGetClause's district filter applies.
            string sGroupValue = System.Convert.ToString(vntGroupValue);
            sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a";
            // glCInt turns the group value into an integer, so only a number is concatenated into
            // the SalesDistrictID condition.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sGroupValue))
                sSQL = (sSQL + " WHERE c.SalesDistrictID=") + dorrador.Sys.Tools.DataTypeFunctions.glCInt(sGroupValue).ToString() + " AND " + msGetClause(oClientInfo, sParams, bBody: false);
            else
                sSQL = sSQL + " WHERE " + msGetClause(oClientInfo, sParams, bBody: false);
            rsSums = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            switch (sCompareValues)
            {
                case "1":
                    sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a ";
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sGroupValue))
                        sSQL = (sSQL + " WHERE c.SalesDistrictID=") + dorrador.Sys.Tools.DataTypeFunctions.glCInt(sGroupValue).ToString() + " AND " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: false);
                    else
                        sSQL = sSQL + " WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: false);
                    rsCompareSums = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
                case "2":
                    // Budget subtotals read tdBudgetSalesCustomers aliased s, for the same reason
                    // as in the grand-total footer.
                    sSQL = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdBudgetSalesCustomers AS s, tdCustomers AS c, tdAddresses AS a";
                    if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sGroupValue))
                        sSQL = (sSQL + " WHERE c.SalesDistrictID=") + dorrador.Sys.Tools.DataTypeFunctions.glCInt(sGroupValue).ToString() + " AND " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: false);
                    else
                        sSQL = sSQL + " WHERE " + msGetClause(oClientInfo, sParams, bComparePeriods: true, bBody: false);
                    rsCompareSums = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                    break;
            }

            oFooter = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter();
            // Unlike the grand-total footer, this one always emits the empty, "Gebietssumme",
            // empty cells, whether or not customers are listed.
            oFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gebietssumme"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            oFooter.gAddItem("", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            // The cell order for quantity, turnover and revenue, and the rules for each, are the
            // same as in goGetRptFooter.
            if (mbQuantity(oClientInfo))
            {
                oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsSums.get_Fields("SumQuantity").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    decimal cCompareQuantity = rsCompareSums.get_Fields("SumQuantity").cValue;
                    oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsCompareSums.get_Fields("SumQuantity").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    if (sCompareMode != "0")
                        oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rsSums.get_Fields("SumQuantity").cValue, ref cCompareQuantity, ref sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }

            oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsSums.get_Fields("SumTurnover").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            if (sCompareValues != "0")
            {
                decimal cCompareTurnover = rsCompareSums.get_Fields("SumTurnover").cValue;
                oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsCompareSums.get_Fields("SumTurnover").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareMode != "0")
                    oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rsSums.get_Fields("SumTurnover").cValue, ref cCompareTurnover, ref sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
            }

            if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsSums.get_Fields("SumRevenue").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                if (sCompareValues != "0")
                {
                    decimal cCompareRevenue = rsCompareSums.get_Fields("SumRevenue").cValue;
                    oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(rsCompareSums.get_Fields("SumRevenue").cValue, "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                    if (sCompareMode != "0")
                        oFooter.gAddItem(dorrador.Sys.Tools.StringFunctions.Format(mcCompare(rsSums.get_Fields("SumRevenue").cValue, ref cCompareRevenue, ref sCompareMode), "#,##0.00"), dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
                }
            }

            return oFooter;
        }

        /// <summary>
        /// Returns the WHERE text shared by the body, count and footer queries. It is built from
        /// the user filter, customer range, district, periods, division and entity permissions.
        /// bComparePeriods together with bBody selects the FULL OUTER JOIN form, and any other
        /// combination selects the plain comma-join form.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, bool bComparePeriods = false, bool bBody = true)
        {
            string sWhere;
            string sCoreClause;
            string sClause;
            string sTemp;
            // The framework filter refers to full table names. They are rewritten to the c and a
            // aliases that every query here uses.
            sWhere = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            sWhere = dorrador.Sys.Tools.StringFunctions.Replace(sWhere, "tdCustomers.", "c.");
            sWhere = dorrador.Sys.Tools.StringFunctions.Replace(sWhere, "tdAddresses.", "a.");
            // The customer number bounds are quoted, so they compare as text.
            sCoreClause = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'";
            sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams));
            sTemp = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSalesDistrictID", "");
            // A chosen district adds an integer equality. Otherwise customers without a district
            // are excluded by IS NOT NULL.
            sWhere = dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp) ? dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "c.SalesDistrictID=" + dorrador.Sys.Tools.DataTypeFunctions.glCInt(sTemp).ToString()) : dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "c.SalesDistrictID IS NOT NULL ");
            // The non-short-circuit & evaluates both bools, which gives the same result as &&
            // here.
            if (bComparePeriods & bBody)
            {
                sCoreClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
                sClause = dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams);
                // The wrapper lets rows whose s side is NULL from the outer join pass. The third
                // argument is whether sClause is non-empty, so the wrapper depends on there being
                // a period condition.
                sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "((" + sClause + ") OR s.SalesPeriod IS NULL)", dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sClause));
                sCoreClause = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
                sClause = dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams);
                sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "((" + sClause + ") OR b.SalesPeriod IS NULL)", dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sClause));
                // Unless chkAllDivisions is set, both sides are limited to the client's division,
                // with NULL allowed for rows that are missing on one side.
                if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                {
                    sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR s.DivisionNr IS NULL)");
                    sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " OR b.DivisionNr IS NULL)");
                }
            }
            else
            {
                // The plain branch supplies the s-c and c-a join conditions that the comma-joined
                // FROM lists in the callers rely on.
                sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "(s.CustomerID=c.CustomerID AND c.AddressID=a.AddressID)");
                // Comparison footers use the cboComparePeriod parameters, and every other caller
                // uses the main period parameters, written against unqualified SalesPeriod.
                sCoreClause = bComparePeriods ? "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1" : "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
                sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCoreClause, sParams));
                if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                {
                    sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
                }
            }

            // The permission clauses for customers and addresses are rewritten to the aliases and
            // ANDed in only when they are non-empty.
            sTemp = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
            sTemp = sTemp.Replace("tdCustomers.", "c.");
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp))
            {
                sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, sTemp);
            }

            sTemp = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
            sTemp = sTemp.Replace("tdAddresses.", "a.");
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTemp))
            {
                sWhere = dorrador.Sys.Data.DataTools.gsClauseAnd(sWhere, sTemp);
            }

            return sWhere;
        }

        /// <summary>
        /// Returns the text to append after a money SUM so that it converts from the internal
        /// currency of the client's current period to the chosen cboCurrency.
        /// </summary>
        private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCurrency;
            string sCurrencyInt;
            int lPeriod;
            sCurrency = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrencyInt = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
            // When the chosen currency equals the internal currency, the result is empty and the
            // sums stay unscaled. Otherwise it is " * " plus the factor formatted by Str, which
            // gives SQL such as "CONVERT(Money,SUM(Turnover)  * factor)".
            return sCurrency == sCurrencyInt ? "" : " * " + dorrador.Sys.Tools.DataTypeFunctions.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyInt, 0.0, sCurrency));
        }

        /// <summary>
        /// Mode "1" returns actual as a percentage of comparison, and mode "2" returns the
        /// percentage deviation. For example, 150 against 120 gives 125 or 25. A comparison value
        /// of 0 throws inside the try, is caught, and returns 0. Any other mode also returns 0. The
        /// ref arguments are only read.
        /// </summary>
        private decimal mcCompare(decimal cData, ref decimal cDataComp, ref string sCompareMode)
        {
            try
            {
                switch (sCompareMode)
                {
                    case "1":
                        return (cData * 100) / cDataComp;
                    case "2":
                        return ((cData - cDataComp) * 100) / cDataComp;
                }
            }
            catch
            {
            }

            return 0;
        }

        /// <summary>
        /// True when the SingleQuantities property is non-zero. This decides whether the footers
        /// emit quantity cells. Each call reads the property from the database.
        /// </summary>
        private bool mbQuantity(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            return dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0;
        }

        /// <summary>
        /// Gives the header's quantity style from the same property: 0 when SingleQuantities is
        /// non-zero, and 8 otherwise.
        /// </summary>
        private int mnQuantityStyle(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            return dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0 ? 0 : 8;
        }
    }
}
