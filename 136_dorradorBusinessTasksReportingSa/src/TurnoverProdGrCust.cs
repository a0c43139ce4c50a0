/*
 * Builds a paged sales-statistics report of quantity, turnover and gross revenue per customer,
 * with address details, for one product group or all of them. All three data queries read
 * tdStatSalesDetail joined to tdCustomers and tdAddresses. They share the WHERE clause from
 * msGetClause and the currency factor from msGetCurrencyMultiplier, so the page count, the pages
 * and the totals cover the same rows. msGetClause adds product-group and customer-group filters,
 * optionally widened to subgroups through tree prefixes, plus attribute and entity-permission
 * clauses. It then raises a ReportClause event whose handlers can rewrite the final clause. The
 * SingleQuantities setting, read by mbQuantity and mnQuantityStyle, decides whether the quantity
 * column and its total appear.
 */
using wfRpt = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfPub = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using wfXML = dorrador.Sys.Xml.XmlFunctions;
using wfDict = dorrador.Sys.Main.Dictionary;
using wfSetting = dorrador.Sys.Main.Settings;
using wfPerm = dorrador.Sys.Permissions;
using wfData = dorrador.Sys.Data.DataTools;
using wfMethods = dorrador.Sys.Data.DataMethods;
using wfType = dorrador.Sys.Tools.DataTypeFunctions;
using wfString = dorrador.Sys.Tools.StringFunctions;
using wfIn_Kernel = dorrador.Sys.Main.PublicEnums;
using System.Collections.Generic;
using wfExt = dorrador.Sys.Data.Extensions;
using dorrador.Sys.Data;
using System;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    /// <summary>
    /// Implements the reporting interface for turnover per customer within product groups. All
    /// options come from the XML parameter string sParams.
    /// </summary>
    public   class TurnoverProdGrCust: wfRpt.IRptInterface
    {
        /// <summary>
        /// Builds the title from the product-group filter and the chosen currency.
        /// </summary>
        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Überschrift vom jeweiligen Report holen

            string sCaption;
            string sCurrUnitExt;
            string sCurrRate;


            // The product-group name from cboProductGroup is shown as given in the title; an empty
            // value selects the "all product groups" title.
            sCaption = wfXML.gsGetXMLText(sParams, "cboProductGroup", "");
            if (wfExt.bIsNotNullOrEmpty(sCaption))
                sCaption = wfString.Replace(wfDict.gsTranslate(oClientInfo, "Umsätze Artikelgruppe $1 nach Kunden "), "$1", sCaption);
            else
                sCaption  = wfDict.gsTranslate(oClientInfo, "Umsätze aller Artikelgruppen nach Kunden");
            sCurrUnitExt = wfXML.gsGetXMLText(sParams, "cboCurrency", "");
            // Rate text for the selected currency in the current period.
            sCurrRate = dorrador.Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrUnitExt, 0);
            sCaption += " (" + wfDict.gsTranslate(oClientInfo, "in") + " " + sCurrUnitExt;
            // The rate part is added only when rate text exists, so a call returning nothing
            // yields just " (in CUR )".
            if (wfExt.bIsNotNullOrEmpty(sCurrRate)) sCaption += " - " + wfDict.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
            sCaption += " )";
            return sCaption;
        }
        /// <summary>
        /// Returns an empty string for every requested info string.
        /// </summary>
        public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, wfPub.wfEnumRptInfoStrings nInfoString)
        {

            return "";
        }
        /// <summary>
        /// Builds twelve columns: customer number, short name, seven optional address cells,
        /// quantity, turnover and revenue.
        /// </summary>
        public wfRpt.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Header des Reports zusammanstellen, bei Überschriften sollte Übersetzung vorhanden sein. EnumStyles sind möglich.

            wfRpt.clsRptHeader oRptKopf;
            wfPub.wfEnumStyles nStyle;

            nStyle = 0;
            // Without the SalesRevenue task permission the revenue column gets the hidden-cell
            // style; the footer omits the revenue total under the same check.
            if (!wfPerm.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
                nStyle = wfPub.wfEnumStyles.ciHiddenCell;

            oRptKopf = new wfRpt.clsRptHeader();

            oRptKopf.gAddItem("100", "Kundennummer", wfPub.wfEnumAligns.ciLeft);
            oRptKopf.gAddItem("*", "Kurzbezeichnung");
            // Name, street, country, postal code and city columns carry the optional-cell style.
            // The footer still reserves an empty item for each of them.
            oRptKopf.gAddItem("150", "Name", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            oRptKopf.gAddItem("150", "Name(Zusatz)", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            oRptKopf.gAddItem("150", "Straße", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            oRptKopf.gAddItem("150", "Straße(Zusatz)", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            oRptKopf.gAddItem("50", "Land", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            oRptKopf.gAddItem("50", "PLZ", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            oRptKopf.gAddItem("150", "Ort", wfPub.wfEnumAligns.ciLeft, "", (int)wfPub.wfEnumStyles.ciOptionalCell);
            // Hidden unless the SingleQuantities property is nonzero, which matches the quantity
            // total that mbQuantity gates in the footer.
            oRptKopf.gAddItem("100", "Menge", wfPub.wfEnumAligns.ciRight, "", mnQuantityStyle(oClientInfo));
            oRptKopf.gAddItem("100", "Umsatz", wfPub.wfEnumAligns.ciRight);
                // Sums and turnover are right-aligned like their footer totals.
                oRptKopf.gAddItem("100", "Roherlös", wfPub.wfEnumAligns.ciRight, "", (int)nStyle);
            oRptKopf.gbTranslateDescriptions(oClientInfo);

            return oRptKopf;
        }
        /// <summary>
        /// Returns one page of rows, one per customer, with address fields and currency-converted
        /// sums.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Recordset für die Reportzeilen.

            int lPageSize;
            dorrador.Sys.Data.Recordset oRs;
            string sSql;
            string sCurrMult;


            // aktuelle Anzahl an Records je Seite holen

            lPageSize = wfSetting.glGetPageSize(oClientInfo, wfIn_Kernel.wfEnumPageSize.wfPageSizeReporting);

            // Währung
            sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Select in String zusammenbauen und alle Lookups explizit angeben

            string sOrder = wfXML.gsGetXMLText(sParams, "cboOrder", "MIN(CustomerNumber)");
            // Accepts plain column lists, and also aggregate calls such as MIN(CustomerNumber),
            // case-insensitively. Any other cboOrder value falls back to MIN(CustomerNumber).
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder = "MIN(CustomerNumber)";
            // Because rows are grouped only by tdStatSalesDetail.CustomerID, every customer and
            // address column is wrapped in MIN. For the same reason, ordering must use an
            // aggregate such as the default MIN(CustomerNumber).
            sSql =
                "SELECT tdStatSalesDetail.CustomerID AS EntityCustomers," +
                "    MIN(CustomerNumber)," + // Omit order by problem
                "MIN(Matchcode)," +
                "    MIN(tdAddresses.Name1), MIN(tdAddresses.Name2), MIN(tdAddresses.Street), MIN(tdAddresses.Street2), MIN(tdAddresses.Country), MIN(tdAddresses.PostalCode), MIN(tdAddresses.City),"+
                      "    SUM(Quantity) AS SumQuantity," +
                      "   CONVERT(Money,SUM(Turnover) " + sCurrMult + ") AS SumTurnover," +
                        "   CONVERT(Money,SUM(Revenue) " + sCurrMult + ") AS SumRevenue" +

                " FROM tdStatSalesDetail "+
                       "        LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                        "        LEFT JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID " +
                      " WHERE " + msGetClause(oClientInfo, sParams) +
                        " GROUP BY tdStatSalesDetail.CustomerID" +
                        " ORDER BY " + sOrder;

            // Uses the same page size as glGetRptPageCount, so page numbers line up.
            oRs = wfMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
            return oRs;
        }
        /// <summary>
        /// Builds the totals row aligned under the header columns; sRepeatParam is not used here.
        /// </summary>
        public wfRpt.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            wfRpt.clsRptFooter oRptFooter;
            dorrador.Sys.Data.Recordset oRs;
            string sSql;
            string sCurrMult;


            sCurrMult = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Footer je Reportseite zusammenbauen

            sSql = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrMult + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrMult + ") AS SumRevenue"+
                " FROM tdStatSalesDetail "+
                        "        LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                        "        LEFT JOIN tdAddresses ON " +
                        "        tdCustomers.AddressID=tdAddresses.AddressID " +
                      " WHERE " + msGetClause(oClientInfo, sParams);

            // Without GROUP BY or paging, this returns one row of totals for all rows matching the
            // clause, regardless of the page shown.
            oRs = wfMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);


            // und Footer

            oRptFooter = new wfRpt.clsRptFooter();
            // The empty first item, the "Gesamt" label and seven empty items fill the number,
            // short-name and seven address columns, so the totals land under quantity, turnover
            // and revenue.
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem(wfDict.gsTranslate(oClientInfo, "Gesamt"), wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem("", wfPub.wfEnumAligns.ciRight, "");
            // The quantity total appears only when SingleQuantities is nonzero, which keeps it in
            // step with the header's quantity style.
            if (mbQuantity(oClientInfo))
                oRptFooter.gAddItem(wfString.Format(oRs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfPub.wfEnumAligns.ciRight, "");
            oRptFooter.gAddItem(wfString.Format(oRs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfPub.wfEnumAligns.ciRight, "");
            // The revenue total is omitted without the SalesRevenue permission, matching the
            // hidden header column.
            if (wfPerm.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
            oRptFooter.gAddItem(wfString.Format(oRs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfPub.wfEnumAligns.ciRight, "");


            return oRptFooter;
        }
        /// <summary>
        /// Counts distinct customers matching the clause and converts that count into pages.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Anzahl Seiten des Reports holen, anhand der Anzahl Recordsets geteilt durch aktuelle Anzahl Records je Seite.
            // sInfoText enthält ggf. Infos, die während der Anzahlberechnung angefallen sind (SQL-Syntaxfehler o.ä.).

            int lPageSize;
            int lRecords;

            lPageSize = wfSetting.glGetPageSize(oClientInfo, wfIn_Kernel.wfEnumPageSize.wfPageSizeReporting);


            // The joins must match the body query because msGetClause can refer to tdCustomers,
            // for example in the customer-group filter.
            lRecords = wfMethods.glGetDBCount(oClientInfo,
                "tdStatSalesDetail "+
                        "        LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID " +
                        "        LEFT JOIN tdAddresses ON " +
                        "        tdCustomers.AddressID=tdAddresses.AddressID ",
                msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.CustomerID");

            // This is ceiling division: with a page size of 25, 50 customers give (49/25)+1 = 2
            // pages and 51 give 3. No customers gives 0 pages.
            if (lRecords > 0)
                return ((lRecords - 1) / lPageSize) + 1;
            else
                return 0;
        }
        /// <summary>
        /// Produces no group footers for this report.
        /// </summary>
        public wfRpt.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // Wenn Fußzeile für einen Begriff gewünscht, der im Sortierfeld der Sortierung steht,
            // wird von der Reportengine für jeden Sortierbegriff einzeln ermittelt.
            // Hier muß dann Fußzeile zusammengestellt und zurückgegeben werden.
            return null;
        }
        /// <summary>
        /// Builds the WHERE clause shared by the count, body and footer queries, and lets event
        /// handlers replace it at the end.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // Where-Klausel zusammenbauen.

            string sSel;
            string sReportClause;
            string sXMLClause;
            dorrador.Sys.Tools.DynamicObject oCronus;


            // Entries pair a parameter name with a fragment whose $1 stands for that parameter's
            // value. Here they bound CustomerNumber and SalesPeriod ranges.
            sXMLClause = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1';cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sSel = wfXML.gsBuildClauseFromXML(sXMLClause, sParams);
            sReportClause = wfXML.gsGetXMLText(sParams, "FilterClause", "");


            // Any external FilterClause is joined by AND with the range conditions.
            sSel = wfData.gsClauseAnd(sReportClause, sSel);

            // Artikelgruppe
            string sGroupValue=wfXML.gsGetXMLText(sParams, "cboProductGroup", "");
            // Holds the tree value of the selected group, reused for the product-group and
            // customer-group lookups.
            string sValueTree="";
            if (wfExt.bIsNotNullOrEmpty(sGroupValue))
            {
                // Without chkCustSubGroups, only rows of exactly the chosen product group match.
                // With it, the group's ProductGroupTree value is looked up.
                if (string.IsNullOrEmpty(wfXML.gsGetXMLText(sParams, "chkCustSubGroups", "")))
                    sSel = wfData.gsClauseAnd(sSel, "tdStatSalesDetail.ProductGroup=" + sGroupValue.gs2Sql());
                else
                {
                    //  mit Unterartikelgruppen
                    sValueTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo,
"ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroupValue.gs2Sql());
                    // Every group whose tree value starts with the selected group's value is
                    // included. A tree value T gives LIKE 'T%', covering the group and all groups
                    // below it. An empty tree value falls back to the exact group.
                    if (wfExt.bIsNotNullOrEmpty(sValueTree))
                        sSel = wfData.gsClauseAnd(sSel,
                            "tdStatSalesDetail.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sValueTree + "%").gs2Sql() + ")");
                    else
                        sSel = wfData.gsClauseAnd(sSel, "tdStatSalesDetail.ProductGroup=" + sGroupValue.gs2Sql());
                }
            }

            // zus. Filter an Mandant (lDivisionNr) anpassen
            sSel = wfData.gsClauseAnd(sSel,
                "tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(),
                (String.IsNullOrEmpty(wfXML.gsGetXMLText(sParams, "chkAllDivisions", ""))));



            // Kundengruppe
          
            sGroupValue = wfXML.gsGetXMLText(sParams, "cboCustomerGroup", "");
            // A customer-group filter is applied only when cboCustomerGroup has a value; it tests
            // tdCustomers.CustomerGroup through the customer join.
            if (wfExt.bIsNotNullOrEmpty(sGroupValue))
            {
                // Without chkSubGroups the match is exact. With it, the customer group's tree
                // value is looked up the same way as for product groups.
                if (String.IsNullOrEmpty(wfXML.gsGetXMLText(sParams, "chkSubGroups", "")))
                    sSel = wfData.gsClauseAnd(sSel, "tdCustomers.CustomerGroup=" + sGroupValue.gs2Sql());
                else
                {
                    //  mit Unterkundengruppen
                    sValueTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo,
                        "CustomerGroupTree", "tdCustomerGroups","CustomerGroupName="+sGroupValue.gs2Sql());
                  // A found tree value widens the filter to all customer groups whose
                  // CustomerGroupTree starts with it; otherwise the exact group is used.
                  if (wfExt.bIsNotNullOrEmpty(sValueTree))
                        sSel = wfData.gsClauseAnd(sSel,
                            "tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +(sValueTree+"%").gs2Sql()+")");
                    else
                    sSel = wfData.gsClauseAnd(sSel, "tdCustomers.CustomerGroup=" + sGroupValue.gs2Sql());
                }
            }

            // Unterstückliste ausschließen/einschließen
            if (string.IsNullOrEmpty(wfXML.gsGetXMLText(sParams, "chkSplitSets", "")))
                sSel = wfData.gsClauseAnd(sSel, "(CombinationsMark=0 OR CombinationsMark=1)");
            else
                sSel = wfData.gsClauseAnd(sSel, "(CombinationsMark=0 OR CombinationsMark=2)");

            // An AttributeClause from the parameters is appended as well.
            sSel = wfData.gsClauseAnd(sSel, wfXML.gsGetXMLText(sParams, "AttributeClause", ""));

            // Adds the Customers entity-permission clause only when one is returned, limiting the
            // rows to customers that this permission clause admits.
            string sPermClause = wfPerm.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
            {
                if (wfExt.bIsNotNullOrEmpty(sPermClause))
                    sSel = wfData.gsClauseAnd(sSel, sPermClause);
            }

            // Can be changed from outside

            oCronus = new dorrador.Sys.Tools.DynamicObject();
            // The parameters and the finished clause are handed to the event as properties of a
            // dynamic object.
            oCronus.set_Prop("Params", sParams);
            oCronus.set_Prop("Clause", sSel);
            // Raises the ReportClause event keyed by the Report parameter, so handlers can inspect
            // and change the clause.
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo,
                            "ReportClause",
                            wfXML.gsGetXMLText(sParams, "Report", ""), "", oCronus);
            // Returns whatever Clause holds after the event, defaulting to an empty string if the
            // property is absent.
            sSel = oCronus.get_sProp("Clause", "");
            return sSel;

        }

        /// <summary>
        /// Returns an SQL multiplication suffix that converts internal-currency sums into the
        /// currency chosen in cboCurrency.
        /// </summary>
        private string msGetCurrencyMultiplier(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sCurrMult;
            string sCurrIntern;
            string sCurrExt;
            int lPeriod;

            // Währung
            sCurrExt = wfXML.gsGetXMLText(sParams, "cboCurrency", "");
            lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrIntern = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            // The suffix is empty when the chosen currency equals the internal one for the current
            // period. Otherwise it is " * " plus the conversion multiplier formatted by
            // wfType.Str.
            if (sCurrExt==sCurrIntern)
                sCurrMult="";
            else
            sCurrMult = " * " + wfType.Str(dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo,lPeriod,sCurrIntern,0,sCurrExt,0));

            return sCurrMult;
        }

     

        /// <summary>
        /// True when the SingleQuantities general property is nonzero. A missing property reads as
        /// 0 through the default argument, so quantities stay hidden.
        /// </summary>
        private bool mbQuantity(dorrador.Sys.Data.ClientInfo oClientInfo)
        {

            if (wfMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) != 0)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Mirrors mbQuantity with the same read: a zero or missing SingleQuantities gives the
        /// hidden-cell style, and anything else gives style 0.
        /// </summary>
        private int mnQuantityStyle(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            if (wfMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'", 0) == 0)
                return (int)wfRpt.PublicEnums.wfEnumStyles.ciHiddenCell;

            return 0;
        }
    }
}
