/*
 * Builds a turnover report grouped by product group through the IRptInterface members: caption,
 * header, paged body, grand-total footer and page count. Body, footer and page count each get
 * their WHERE text from msGetClause with the same sParams, and the page count uses DISTINCT
 * ProductGroup so it matches the grouped body rows. Sums are scaled by the fragment from
 * msGetCurrencyMultiplier. The SalesRevenue permission controls the revenue column and footer
 * cell, and the SingleQuantities general property controls the quantity column and footer cell.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    /// <summary>
    /// Holds no fields; every member works only from sParams and oClientInfo, so the members can be
    /// called in any order.
    /// </summary>
    public class TurnoverRepGProG : IRptInterface
    {
        // Rpt: 21310, Umsätze nach Artikelgruppen (mit GPro), RepRevenuesGProGroup

        // PARAMETER AUS DATENBANK TDPARAMETERS
        // FilterClause                 (Text)      -> Filterung

        // PARAMETER DIALOG V_RPT_OPTIONS_SPECIAL_PARAMETERS
        // cboRepresentativeGroup       (Text)      -> SALbrilevoRepresentativeGroup
        // cboPeriodFrom                (Drop)      -> SALPeriod
        // cboPeriodTo                  (Drop)      -> SALPeriod
        // cboCurrency                  (Drop)      -> Currency
        // chkSubGroups                 (Check)
        // cboOrder                     (Drop)      -> Order


        #region Interface-Implementierung

        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            // The translated template gets $1 replaced by the representative group name when one
            // is chosen; otherwise the all-groups caption is used.
            string sCaption;
            string sRepresentativeGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup", "");
            if (sRepresentativeGroup.bIsNotNullOrEmpty()) 
                sCaption = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Vertretergruppe $1 nach Artikelgruppen "), "$1", sRepresentativeGroup, true);
            else
                sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Vertretergruppen nach Artikelgruppen");
            // Zusatzinfos zur Currency
            string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            string sCurrRate = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
            // Example: currency EUR with rate text R gives "... (in EUR - Kurs: R )"; without rate
            // text it ends "(in EUR )".
            sCaption += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
            if (sCurrRate.bIsNotNullOrEmpty())
                sCaption += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") +": " + sCurrRate;
            sCaption += " )";
            return sCaption;
        }


        /// <summary>
        /// No info strings are supplied; an empty string is returned for every kind.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }


        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // lTradeProfit is 8 without SalesRevenue and 0 with it, passed as the revenue column's
            // last argument; goGetRptFooter applies the same permission test to the revenue total.
            int lTradeProfit = 0;
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue") == false) lTradeProfit = 8;
            
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("100","Artikelgruppe",PublicEnums.wfEnumAligns.wfENUM_LEFT);
            oHeader.gAddItem("*", "Bezeichnung", PublicEnums.wfEnumAligns.wfENUM_LEFT);
            // The quantity column's style value comes from mnQuantityStyle: 8 when
            // SingleQuantities reads 0, else 0, which lines up with goGetRptFooter leaving out the
            // quantity total in that case.
            oHeader.gAddItem("100", "Menge", PublicEnums.wfEnumAligns.wfENUM_RIGHT,"",mnQuantityStyle(oClientInfo));
            oHeader.gAddItem("100", "Umsatz", PublicEnums.wfEnumAligns.wfENUM_RIGHT);
            oHeader.gAddItem("100", "Roherlös", PublicEnums.wfEnumAligns.wfENUM_RIGHT, "", lTradeProfit);
            // Descriptions are added as German keys and translated once all items exist.
            oHeader.gbTranslateDescriptions(oClientInfo);
            
            return oHeader;
        }


        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsData;

            // The same page-size setting drives glGetRptPageCount, keeping the page numbers
            // consistent.
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            string sCurrency = msGetCurrencyMultiplier(oClientInfo, sParams);

            // Grouped by tdStatSalesDetail.ProductGroup, so ProductGroup can be selected bare
            // while the description needs MIN. After EntityProductGroups the five remaining
            // columns follow the header's order. The LEFT JOIN keeps groups that have no
            // tdProductGroups row, showing a NULL description. The default sort is ProductGroup.
            string sSQL =   "SELECT tdStatSalesDetail.ProductGroup AS EntityProductGroups, " +
                            "   ProductGroup,MIN(ProductGroupDesc), " + 
                            "   SUM(Quantity) AS SumQuantity, " + 
                            "   CONVERT(Money,SUM(Turnover) " + sCurrency + ") AS SumTurnover, " + 
                            "   CONVERT(Money,SUM(Revenue) " + sCurrency + ") AS SumRevenue" +
                            " FROM tdStatSalesDetail LEFT JOIN tdProductGroups ON " +
                            "       tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName " + 
                            " WHERE " + msGetClause(oClientInfo, sParams) + 
                            " GROUP BY tdStatSalesDetail.ProductGroup"+
                            " ORDER BY " + msGetOrder(sParams, "ProductGroup");
            
            // lPage selects which slice of the sorted, grouped result comes back.
            rsData = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQL);

            return rsData;
        }



        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oFooter;
            Recordset rsData;
            string sSQL;
            string sCurrency = msGetCurrencyMultiplier(oClientInfo, sParams);

            // A single ungrouped query over the same join and clause, so the totals cover every
            // page.
            sSQL =  "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrency + ") AS SumTurnover, " +
                    "CONVERT(Money,SUM(Revenue) " + sCurrency + ") AS SumRevenue " +
                    "FROM tdStatSalesDetail LEFT JOIN tdProductGroups ON " +
                    "       tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName " +
                    " WHERE " + msGetClause(oClientInfo, sParams);

            rsData = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
            oFooter = new clsRptFooter();
            
            // The empty first cell sits under the product group and the "Gesamt" label under the
            // description.
            oFooter.gAddItem("",PublicEnums.wfEnumAligns.wfENUM_RIGHT); // Artikelgruppe
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.wfENUM_RIGHT); // Beschreibung
            // The quantity total is added only when SingleQuantities is nonzero, so the cell count
            // follows the header's quantity style rule.
            if (mbQuantity(oClientInfo)) // Menge
                oFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumQuantity").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfENUM_RIGHT); 
            oFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumTurnover").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfENUM_RIGHT); // Umsatz
            // Without SalesRevenue the footer ends after the turnover cell.
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                oFooter.gAddItem(StringFunctions.Format(rsData.get_Fields("SumRevenue").cValue, "#,##0.00"), PublicEnums.wfEnumAligns.wfENUM_RIGHT); // Roherlös
            return oFooter;
        }
        /// <summary>
        /// Counts distinct product groups under the same clause and rounds up with integer
        /// division: 45 groups with page size 20 give 44/20+1 = 3 pages, and zero groups give 0.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            int lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdStatSalesDetail LEFT JOIN tdProductGroups ON " +
                                                                        " tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName ",
                                                                        msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductGroup");

            if (lCount > 0)
                return (lCount - 1) / (Convert.ToInt32(sPageSize)) + 1;
            else
                return 0;
        }

        /// <summary>
        /// No group footers; null is returned for every group value.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        #endregion

        #region Private Methods
        
        /// <summary>
        /// Builds the shared WHERE text, starting from the stored FilterClause and appending each
        /// condition with gsClauseAnd; no product-range or permission conditions are added here.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams) 
        {
            string sClause;

            // Standardabfragen  
            sClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // Sales rows without a representative ID are always excluded.
            sClause = sClause.gsClauseAnd("tdStatSalesDetail.RepresentativeID IS NOT NULL");

            // Zeitraum von    
            string sDataFields = "cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            // Each ";" entry pairs a parameter name with a template whose $1 takes its value; both
            // period bounds are inclusive.
            sClause = sClause.gsClauseAnd(Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sDataFields, sParams));
           

            // Vertretergruppe von 
            string sRepresentativeGroup;         
            sRepresentativeGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboRepresentativeGroup", ""); 
            // Here chkSubGroups, not a separate customer-group check box, picks between the exact
            // group and its subtree.
            if(sRepresentativeGroup.bIsNotNullOrEmpty())
            {
                if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                { 
                    sClause = sClause.gsClauseAnd("tdStatSalesDetail.RepresentativeGroup=" + sRepresentativeGroup.gs2Sql()); 
                }
                else // SubGroups
                { 
                    // The tree value found by group name becomes a LIKE prefix, so the IN subquery
                    // matches that group and every group whose tree starts with it. Without a tree
                    // value the exact-name match is used.
                    string sCustGroupTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "RepresentativeGroupTree",  
                                                                            "tdRepresentativeGroups", 
                                                                            "RepresentativeGroupName=" + sRepresentativeGroup.gs2Sql());
                    if (sCustGroupTree.bIsNotNullOrEmpty())
                    {
                     sClause = sClause.gsClauseAnd("tdStatSalesDetail.RepresentativeGroup IN (SELECT RepresentativeGroupName FROM tdRepresentativeGroups WHERE RepresentativeGroupTree LIKE " +
                                                    (sCustGroupTree + "%").gs2Sql() + ")");
                    }
                    else
                    {
                     sClause = sClause.gsClauseAnd("tdStatSalesDetail.RepresentativeGroup=" + sRepresentativeGroup.gs2Sql()); 
                    }
                }
            }

            // Alle Divisionen
            sClause = sClause.gsClauseAnd("tdStatSalesDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

            // Sets unzerlegt
            if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
                sClause = sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=1)");  // Sets nur einzeln
            else
                sClause = sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=2)");  // Sets aufgelöst

            // Rows with CombinationsMark 0 always pass, plus mark 1 when chkSplitSets is empty or
            // mark 2 when it is set.
            return sClause;
        }


        /// <summary>
        /// Uses cboOrder, or sDefault when absent, only if it is a comma list of identifiers with
        /// optional single-level parenthesised arguments and ASC/DESC; anything else, such as text
        /// with quotes or semicolons, returns sDefault.
        /// </summary>
        private string msGetOrder(string sParams, string sDefault)
        {
            string sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", sDefault);
            if (sOrder == null || !Regex.IsMatch(sOrder, @"^\s*[A-Za-z_][\w.]*(\([\w.]*\))?(\s+(ASC|DESC))?(\s*,\s*[A-Za-z_][\w.]*(\([\w.]*\))?(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase))
                return sDefault;
            return sOrder;
        }


        /// <summary>
        /// Returns "" when cboCurrency equals the current period's internal currency, otherwise " *
        /// " plus the factor from the internal unit to that currency as rendered by Str, which both
        /// queries append inside SUM(...) before the Money conversion.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
            
            string sCurrUnit;
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

            if (sCurrency == sCurrUnit) 
                return "";
            else
                return " * " + Sys.Tools.DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrUnit, 0, sCurrency, 0));
        }

        /// <summary>
        /// Reads PropertyValue of the SingleQuantities row in tdGeneralProperties and reports true
        /// for any nonzero value.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            return Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", 
                                                                                             "PropertyName='SingleQuantities'", 0, 
                                                                                             Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
        }
        
        /// <summary>
        /// Reads the same SingleQuantities value as mbQuantity, returning 8 when it is 0 and 0
        /// otherwise, so header and footer follow one setting.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            if (Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", 
                                                                                             "PropertyName='SingleQuantities'", 0, 
                                                                                             Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == 0)
                return 8;
            else
                return 0;
        }
        #endregion     
    }

}
