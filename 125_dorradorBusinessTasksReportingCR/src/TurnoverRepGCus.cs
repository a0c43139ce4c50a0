/*
 * Builds a sales report of turnover per customer for the reporting framework through the
 * IRptInterface members: caption, column header, one page of body rows, a totals footer and a page
 * count. Body, footer and page count share msGetClause, so the same filters (period, customer
 * range, representative group, division, customer group, combination mark and customer entity
 * permissions) govern rows, totals and paging. msGetCurrencyMultiplier scales turnover and revenue
 * inside the SQL when a currency other than the internal one is chosen. The quantity and
 * gross-revenue columns depend on a general property and a task permission, checked in both header
 * and footer so their cells stay aligned.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

using wfSysData = dorrador.Sys.Data;
using wfSysTools = dorrador.Sys.Tools;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class TurnoverRepGCus : wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Names the selected representative group, or all groups when none is set, then appends
        /// the chosen currency and, when gsCurrRateInfo returns text, its rate.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptCaption(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            string sCaption;

            //> Vertretergruppe
            string sRepresentativeGroup = XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup");
            if (sRepresentativeGroup.bIsNotNullOrEmpty())
                sCaption = wfSysTools.StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Vertretergruppe $1 nach Kunden "), "$1", sRepresentativeGroup);
            else
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Vertretergruppen nach Kunden");

            //> Währung und ggf. Kurs ausgeben
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // The rate is looked up for the client's current period, the same period
            // msGetCurrencyMultiplier converts with, so the caption shows the rate applied to the
            // figures.
            string sRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sRate.bIsNotNullOrEmpty())
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRate;
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// Supplies no info strings: every requested kind gets an empty string.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptInfoString(wfSysData.ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;

            // The gross-revenue column gets style 8 when the SalesRevenue task permission check
            // fails and 0 otherwise; the footer drops the revenue total under the same check.
            int nPermissionStyle = 0;
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                nPermissionStyle = 8;

            oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("100", "Kundennummer", PublicEnums.wfEnumAligns.wfRptJustify);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfRptJustify);
            // mnQuantityStyle returns 8 exactly when mbQuantity is false, so this column and the
            // footer's quantity cell follow the same SingleQuantities property.
            oRptHeader.gAddItem("100", "Menge", PublicEnums.wfEnumAligns.wfRptRight, "", mnQuantityStyle(oClientInfo));
            oRptHeader.gAddItem("100", "Umsatz", PublicEnums.wfEnumAligns.wfRptRight);
            oRptHeader.gAddItem("100", "Roherlös", PublicEnums.wfEnumAligns.wfRptRight, "", nPermissionStyle);
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        /// <summary>
        /// Fetches page lPage of per-customer totals at the reporting page size. Rows are grouped
        /// by tdStatSalesDetail.CustomerID, so customer number and matchcode from the joined tables
        /// are taken with MIN. Quantity is summed, while turnover and revenue are summed, scaled
        /// and converted to Money.
        /// </summary>
        Recordset wfIRptInterface.IRptInterface.grsGetRptBody(wfSysData.ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRptBody;
            string sSQL;

            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            // Empty for the internal currency, otherwise ' * factor', placed right after each SUM
            // inside CONVERT.
            string sMult = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSQL = "SELECT tdStatSalesDetail.CustomerID AS EntityCustomers, "
                + "    MIN(CustomerNumber),MIN(Matchcode), "
                + "    SUM(Quantity) AS SumQuantity,"
                + "   CONVERT(Money,SUM(Turnover) " + sMult + ") AS SumTurnover,"
                + "   CONVERT(Money,SUM(Revenue) " + sMult + ") AS SumRevenue"
                + " FROM tdStatSalesDetail LEFT JOIN tdCustomers ON " 
                    + "      tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " 
                    + "       LEFT JOIN tdAddresses ON " 
                    + "       tdCustomers.AddressID=tdAddresses.AddressID "
                + " WHERE " + msGetClause(oClientInfo, sParams) 
                + " GROUP BY tdStatSalesDetail.CustomerID ORDER BY "
                + msGetOrder(sParams, "MIN(CustomerNumber)");

            rsRptBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQL);

            return rsRptBody;
        }

        /// <summary>
        /// Computes grand totals over the same joins and clause as the body, without grouping. An
        /// empty cell and the translated 'Gesamt' label sit under the number and name columns.
        /// sRepeatParam is left unchanged.
        /// </summary>
        clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(wfSysData.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter;
            Recordset rsRptFooter;
            string sSQL;

            string sMult = msGetCurrencyMultiplier(oClientInfo, sParams);
            
            sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMult + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sMult + ") AS SumRevenue FROM tdStatSalesDetail LEFT JOIN tdCustomers ON " 
                + "      tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " 
                + "       LEFT JOIN tdAddresses ON " 
                + "       tdCustomers.AddressID=tdAddresses.AddressID "
                + " WHERE " + msGetClause(oClientInfo, sParams);
            rsRptFooter = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

            oRptFooter = new clsRptFooter();
            oRptFooter.gAddItem("", PublicEnums.wfEnumAligns.wfRptRight);
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.wfRptRight);
            // Quantity and revenue cells are added only under the conditions that give their
            // header columns style 0, so each remaining total stays under its own heading.
            if (mbQuantity(oClientInfo))
                oRptFooter.gAddItem(StringFunctions.Format(rsRptFooter.get_Fields("SumQuantity").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfRptRight);
            oRptFooter.gAddItem(StringFunctions.Format(rsRptFooter.get_Fields("SumTurnover").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfRptRight);
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                oRptFooter.gAddItem(StringFunctions.Format(rsRptFooter.get_Fields("SumRevenue").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfRptRight);

            return oRptFooter;
        }

        /// <summary>
        /// Counts distinct customers matching msGetClause, which equals the number of grouped body
        /// rows, and rounds up to whole pages; e.g. 45 customers at page size 20 give (44 / 20) + 1
        /// = 3, 40 give 2, and 0 give 0 pages.
        /// </summary>
        int wfIRptInterface.IRptInterface.glGetRptPageCount(wfSysData.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lCount = DataMethods.glGetDBCount(oClientInfo, 
                "tdStatSalesDetail LEFT JOIN tdCustomers ON "
                + "  tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " 
                + "   LEFT JOIN tdAddresses ON " 
                + "         tdCustomers.AddressID=tdAddresses.AddressID ", 
                msGetClause(oClientInfo, sParams),
                "DISTINCT tdStatSalesDetail.CustomerID");

            if (lCount > 0)
                return ((lCount - 1) / lPageSize) + 1;
            else
                return 0;
        }

        /// <summary>
        /// No group footers: returns null for every group value.
        /// </summary>
        clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(wfSysData.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Builds the WHERE condition shared by body, footer and page count. It starts from any
        /// FilterClause in the parameters and ANDs each further restriction onto it. Only sales
        /// rows with a representative and a CombinationsMark of 0 or 1 pass.
        /// </summary>
        private string msGetClause(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            string sSql = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

            sSql = DataTools.gsClauseAnd(sSql, "tdStatSalesDetail.RepresentativeID IS NOT NULL");

            // Each entry pairs a parameter element with a condition, and $1 stands for that
            // parameter's value: customer number range and sales period range.
            string sClauseTemplate = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1';cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sSql = DataTools.gsClauseAnd(sSql, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sParams));

            //> Vertretergruppe 
            string sRepresentativeGroup = XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup");
                                    
            // Without chkCustSubGroups the representative group must match exactly. With it, every
            // group whose RepresentativeGroupTree begins with the selected group's tree value is
            // included, via LIKE on that value plus '%'. An empty tree value falls back to the
            // exact match.
            if (sRepresentativeGroup.bIsNotNullOrEmpty()) {
                if (XmlFunctions.gsGetXMLText(sParams, "chkCustSubGroups").bIsNullOrEmpty())
                    sSql = DataTools.gsClauseAnd(sSql, "tdStatSalesDetail.RepresentativeGroup=" + sRepresentativeGroup.gs2Sql());
                else {
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroupTree", "tdRepresentativeGroups", "RepresentativeGroupName=" + sRepresentativeGroup.gs2Sql());
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sSql = DataTools.gsClauseAnd(sSql, "tdStatSalesDetail.RepresentativeGroup IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups WHERE RepresentativeGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sSql = DataTools.gsClauseAnd(sSql, "tdStatSalesDetail.RepresentativeGroup=" + sRepresentativeGroup.gs2Sql());
                }
            }

            //> Mandant
            sSql = DataTools.gsClauseAnd(sSql, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty());

            //> Kundengruppe inkl. Untergruppen
            string sCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");

            // Applies the same exact-or-subtree rule to the customer group, driven by chkSubGroups
            // and CustomerGroupTree and tested on tdCustomers.CustomerGroup.
            if (sCustomerGroup.bIsNotNullOrEmpty()) {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sSql = DataTools.gsClauseAnd(sSql, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
                else {
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
                    if (sGroupTree.bIsNotNullOrEmpty())
                        sSql = DataTools.gsClauseAnd(sSql, "tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
                    else
                        sSql = DataTools.gsClauseAnd(sSql, "tdCustomers.CustomerGroup=" + sCustomerGroup.gs2Sql());
                }            
            }

            //> Kombinationen
            sSql = DataTools.gsClauseAnd(sSql, "(CombinationsMark=0 OR CombinationsMark=1)");
    
            //> Objektberechtigung Kunde
            string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            // Adds the customer entity permission clause only when one is returned, so rows,
            // totals and page count are limited alike.
            if (sEntityPermissionClause.bIsNotNullOrEmpty())
                sSql = DataTools.gsClauseAnd(sSql, sEntityPermissionClause);

            return sSql;
        }

        /// <summary>
        /// Uses cboOrder, read with sDefault as fallback, only if it consists of word characters,
        /// dots, whitespace, commas, brackets and MIN/MAX/SUM/AVG/COUNT calls on one column,
        /// matched case-insensitively. For example, 'MIN(Matchcode) DESC' passes, while text with a
        /// quote or semicolon returns sDefault.
        /// </summary>
        private string msGetOrder(string sParams, string sDefault)
        {
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", sDefault);
            if (sOrder == null || !System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
                return sDefault;
            return sOrder;
        }

        /// <summary>
        /// Returns an empty string when the selected currency equals the current period's internal
        /// currency, which leaves the sums unscaled. Otherwise it returns ' * ' followed by the
        /// conversion factor from the internal to the selected currency.
        /// </summary>
        private string msGetCurrencyMultiplier(wfSysData.ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            string sInternalCurrency;

            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

            sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            if (sCurrency == sInternalCurrency)
                return "";
            else
                return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sInternalCurrency, 0, sCurrency, 0));
        }

        /// <summary>
        /// True when the SingleQuantities general property is nonzero; the footer then includes the
        /// quantity total.
        /// </summary>
        private bool mbQuantity(wfSysData.ClientInfo oClientInfo)
        {
            return DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0;
        }

        private int mnQuantityStyle(wfSysData.ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
                return 8;
            else
                return 0;
        }
    }
}
