/*
 * Builds a paged sales report of turnover per customer group from tdStatSalesDetail, left-joined
 * to tdCustomerGroups for the group description. The XML parameter string is turned by msGetClause
 * into one WHERE clause shared by body, footer and page count. msGetCurrencyMultiplier scales
 * turnover and revenue into cboCurrency. The SingleQuantities general property decides whether
 * quantity appears, and the SalesRevenue task permission decides whether revenue is shown and
 * whether ordering by it is allowed.
 */
using System;
using System.Text.RegularExpressions;
using System.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class TurnoverRepCustG : wfIRptInterface.IRptInterface
    {

        /// <summary>
        /// The caption substitutes the representative name for $1 after translation, then appends
        /// the currency with any rate info for the current period.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption, sCurrRate;
            string sRepr = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeExt", "");
            if (sRepr.bIsNotNullOrEmpty())
                sCaption = Sys.Tools.StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Vertreter $1 nach Kundengruppen "), "$1", sRepr, true);
            else
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Vertreter nach Kundengruppen");
            string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            sCurrRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);

            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrRate.bIsNotNullOrEmpty())
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
            sCaption += " )";

            return sCaption;
        }

        /// <summary>
        /// cboOrder defaults to an empty string here, which the revenue pattern never matches, so
        /// no chosen order yields no message. Ordinal 6 is again the SumRevenue position in this
        /// body's SELECT list.
        /// </summary>
        string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string rsOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                if (Regex.IsMatch(rsOrder, @"(^|,)\s*(SumRevenue|0*6)\b", RegexOptions.IgnoreCase))
                    return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
            }

            return "";
        }

        /// <summary>
        /// Five columns in the order of the SELECT after EntityCustomerGroups. Quantity is hidden
        /// unless SingleQuantities is nonzero, and gross revenue is hidden without SalesRevenue
        /// permission.
        /// </summary>
        wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader RptHeader;
            int nPermStyle = 0;

            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nPermStyle = (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;

            RptHeader = new wfIRptInterface.clsRptHeader();
            RptHeader.gAddItem("100", "Kundengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "");
            RptHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.AlignLeft, "");
            RptHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", mnQuantityStyle(oClientInfo));
            RptHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "", nPermStyle);
            RptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return RptHeader;
        }

        /// <summary>
        /// Groups on the group name stored in tdStatSalesDetail. The LEFT JOIN keeps sales whose
        /// group has no tdCustomerGroups row, and for those MIN(CustomerGroupDesc) is NULL.
        /// </summary>
        Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRpt;
            string sSQLCommand;
            string sPageSize = Convert.ToString(Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSQLCommand = "SELECT tdStatSalesDetail.CustomerGroup AS EntityCustomerGroups,    CustomerGroup," +
                                                  "MIN(CustomerGroupDesc),    SUM(Quantity) AS SumQuantity,  " +
                                                  "   CONVERT(Money,SUM(Turnover) " + sMultiplier +
                                                  ") AS SumTurnover,   CONVERT(Money,SUM(Revenue) " + sMultiplier +
                                                  ") AS SumRevenue FROM tdStatSalesDetail LEFT JOIN tdCustomerGroups ON " +
                                                  "       tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName " +
                                                  " WHERE " + msGetClause(oClientInfo, sParams);
            sSQLCommand += " GROUP BY tdStatSalesDetail.CustomerGroup";

            string sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerGroup");
            // The order text is checked against the identifier and aggregate pattern before it is
            // appended after GROUP BY. "SumTurnover DESC" is kept, while a value containing a
            // quote or semicolon falls back to CustomerGroup.
            if (sOrder != null && !Regex.IsMatch(sOrder, @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))*$", RegexOptions.IgnoreCase))
                sOrder = "CustomerGroup";
            sSQLCommand += " ORDER BY " + sOrder;

            rsRpt = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQLCommand);

            return rsRpt;
        }

        /// <summary>
        /// Totals cover every sale that msGetClause selects. After a blank and the translated total
        /// label, the quantity total is added only when SingleQuantities is nonzero. The revenue
        /// total is added only with SalesRevenue permission, and no placeholder is added otherwise.
        /// </summary>
        wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfIRptInterface.clsRptFooter RptFooter;
            Recordset rsSum;
            string sSQLCommand;

            string sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

            sSQLCommand = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sMultiplier +
                                ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sMultiplier +
                                ") AS SumRevenue FROM tdStatSalesDetail LEFT JOIN tdCustomerGroups ON " +
                                "       tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName " +
                                " WHERE " + msGetClause(oClientInfo, sParams);

            rsSum = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLCommand);

            RptFooter = new wfIRptInterface.clsRptFooter();

            RptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            if (mbQuantity(oClientInfo))
                RptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            RptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");
            if (Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                RptFooter.gAddItem(Sys.Tools.StringFunctions.Format(rsSum.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight, "");

            return RptFooter;
        }

        /// <summary>
        /// Returns 0 pages for a revenue ordering without permission. Otherwise it counts distinct
        /// CustomerGroup values under the same join and clause, matching the body's GROUP BY rows;
        /// 21 groups with page size 20 give (20/20)+1 = 2 pages.
        /// </summary>
        int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string rsOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            {
                if (Regex.IsMatch(rsOrder, @"(^|,)\s*(SumRevenue|0*6)\b", RegexOptions.IgnoreCase))
                    return 0;
            }

            int nPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int nCnt = DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail LEFT JOIN tdCustomerGroups ON " +
                                                "       tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName ", msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.CustomerGroup");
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
        /// Conditions are: representative not null, an optional period range, the representative
        /// when txtRepresentative is nonzero, and the current division unless chkAllDivisions has a
        /// value. CombinationsMark is fixed to 0 or 1. Only the Representatives entity permission
        /// applies, with Division renamed to DivisionNr before the table rename so it is not turned
        /// into tdStatSalesDetail.Division.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID IS NOT NULL");

            string sFields = "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sFields, sParams));
            // A missing value defaults to "0" and disables the representative condition. A
            // non-numeric value makes Convert.ToInt32 throw FormatException.
            int nRepresentative = Convert.ToInt32(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", Convert.ToString(0)));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.RepresentativeID = " + nRepresentative.ToString(), (nRepresentative != 0));
            sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                        Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");

            //Entity permissions
            string sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives");
            if (sPermissionClause.bIsNotNullOrEmpty())
            {
                sPermissionClause = Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdRepresentatives.Division", "tdStatSalesDetail.DivisionNr", true);
                sClause = DataTools.gsClauseAnd(sClause, Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdRepresentatives", "tdStatSalesDetail", true));
            }

            return sClause;
        }

        /// <summary>
        /// Returns an empty string when cboCurrency equals the internal currency of the current
        /// period. Otherwise it returns " * " plus the factor from gdCurrConvertMultiplier, which
        /// is placed inside each SUM expression.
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

        /// <summary>
        /// Queries tdGeneralProperties on every call. A nonzero PropertyValue for SingleQuantities
        /// means quantities are shown.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            return (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='" + "SingleQuantities" + "'", 0) != 0);
        }

        /// <summary>
        /// Reads the same property as mbQuantity and turns it into a header style: hidden when the
        /// value is 0, otherwise 0, the style value goGetRptHeader also starts nPermStyle with.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='" + "SingleQuantities" + "'", 0) == 0)
                return (int)wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;
            else
                return 0;
        }


    }
}
