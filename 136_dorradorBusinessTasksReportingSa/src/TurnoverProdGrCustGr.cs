/*
 * Builds a paged report of quantity, turnover and gross revenue summed per customer group from
 * sales statistics, driven by the XML parameter string sParams. Body, footer totals and page count
 * all use the WHERE clause from msGetClause, so the totals and page numbers refer to the same rows
 * the body lists. Money sums are scaled by the factor text from msGetCurrencyMultiplier. Which
 * quantity and revenue columns appear follows the SingleQuantities property and the SalesRevenue
 * task permission, checked separately in header and footer.
 */
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
    public class TurnoverProdGrCustGr : IRptInterface

    {
        /// <summary>
        /// Caption is the translated title, with the product group substituted for $1 when one is
        /// chosen, then the currency and, if a rate text comes back, the rate, closed by " )".
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sCaption;
            string sProdInfo;
            string sCurrency;
            string sRate;

            sProdInfo=XmlFunctions.gsGetXMLText(sParams,"cboProductGroup", "");

            if (sProdInfo.bIsNotNullOrEmpty())
                  sCaption=StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Umsätze Artikelgruppe $1 nach Kundengruppen "),"$1",sProdInfo,true); 
            else
                  sCaption=Dictionary.gsTranslate(oClientInfo,"Umsätze aller Artikelgruppen nach Kundengruppen"); 
            sCurrency=XmlFunctions.gsGetXMLText(sParams, "cboCurrency",""); 
            // The rate is looked up for the client's current period, not for the report's period
            // range.
            sRate=Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency,0);
            sCaption=sCaption+" ("+Dictionary.gsTranslate(oClientInfo,"in")+" "+sCurrency;

            if (sRate.bIsNotNullOrEmpty())
                  sCaption=sCaption+" - "+Dictionary.gsTranslate(oClientInfo,"Kurs")+": "+sRate;

            sCaption+=" )";

            return sCaption;
        }

        /// <summary>
        /// No info strings are provided; every enum value yields an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Defines five columns in body order: group key, description, quantity, turnover, gross
        /// revenue. Quantity's style comes from mnQuantityStyle, and revenue turns invisible
        /// without the SalesRevenue permission.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.PublicEnums.wfEnumStyles nRevenueStyle=wfIRptInterface.PublicEnums.wfEnumStyles.unformatted;
            clsRptHeader goHeader;
            if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                nRevenueStyle=wfIRptInterface.PublicEnums.wfEnumStyles.invisible;
            goHeader=new clsRptHeader();
            goHeader.gAddItem("100","Kundengruppe",wfIRptInterface.PublicEnums.wfEnumAligns.left);
            goHeader.gAddItem("*","Bezeichnung",wfIRptInterface.PublicEnums.wfEnumAligns.left);
            goHeader.gAddItem("100","Menge",wfIRptInterface.PublicEnums.wfEnumAligns.right,"", mnQuantityStyle(oClientInfo));
            goHeader.gAddItem("100","Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.right);
            goHeader.gAddItem("100","Roherlös",wfIRptInterface.PublicEnums.wfEnumAligns.right,"", (int)nRevenueStyle);
            goHeader.gbTranslateDescriptions(oClientInfo, "","*");
            return goHeader;
        }

        /// <summary>
        /// Returns one page of the per-group query; lPage is handed to the paging call together
        /// with the reporting page size.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody;
            string sSqlQuery;

            // Same page-size setting as glGetRptPageCount, so the page count matches what this
            // method pages through.
            int lPageSize=Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sCurrencyMultiplier=msGetCurrencyMultiplier(oClientInfo, sParams);

            // The group key is selected twice, once aliased EntityCustomerGroups. Grouping is only
            // by that key, so MIN(CustomerGroupDesc) picks one description per group. The LEFT
            // JOIN keeps sales rows whose group has no master record, giving a NULL description.
            // The multiplier sits inside CONVERT, e.g. "SUM(Turnover)  * 1.5", or nothing when no
            // conversion is needed.
            sSqlQuery="SELECT tdStatSalesDetail.CustomerGroup AS EntityCustomerGroups, " 
                     +"CustomerGroup," 
                     +"MIN(CustomerGroupDesc), "
                     +"SUM(Quantity) AS SumQuantity, " 
                     +"CONVERT(Money,SUM(Turnover) "+sCurrencyMultiplier+") AS SumTurnover, " 
                     +"CONVERT(Money,SUM(Revenue) "+sCurrencyMultiplier+") AS SumRevenue "
                     +"FROM tdStatSalesDetail " 
                     +"LEFT JOIN tdCustomerGroups ON  " 
                     +"      tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName " 
                     +" WHERE " 
                     +msGetClause(oClientInfo, sParams)
                     +" GROUP BY tdStatSalesDetail.CustomerGroup ORDER BY "
                     +msGetOrder(sParams);
            rsBody=DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSqlQuery);

            return rsBody;
        }

        /// <summary>
        /// Footer items line up with the header: a blank under the group key and "Gesamt" under the
        /// description. Quantity is added only when mbQuantity is true, and revenue only with the
        /// SalesRevenue permission. sRepeatParam is left unchanged.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo,string sParams, ref string sRepeatParam)
        { 
            clsRptFooter oFooter;
            Recordset rsTotals;
            string sSqlQuery;

            string sCurrencyMultiplier=msGetCurrencyMultiplier(oClientInfo, sParams);

            // Same filter and join as the body but with no GROUP BY, so this yields a single row
            // of grand totals.
            sSqlQuery="SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) "+sCurrencyMultiplier
                      +") AS SumTurnover, CONVERT(Money,SUM(Revenue) "+sCurrencyMultiplier
                      +") AS SumRevenue FROM tdStatSalesDetail "
                      +"LEFT JOIN tdCustomerGroups ON  "
                      +"      tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName "
                      +" WHERE "
                      +msGetClause(oClientInfo, sParams);
            rsTotals=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSqlQuery);
            oFooter=new clsRptFooter();
            oFooter.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.right,"");
            oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo,"Gesamt"),wfIRptInterface.PublicEnums.wfEnumAligns.right,"");
            // Totals are formatted with two decimals and thousands separators, e.g. 12345.6
            // becomes "12,345.60" in an invariant-style culture.
            if (mbQuantity(oClientInfo))
                  oFooter.gAddItem(rsTotals.get_Fields("SumQuantity").cValue.ToString("#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.right,"");
            oFooter.gAddItem(rsTotals.get_Fields("SumTurnover").cValue.ToString("#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.right,"");
            if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
                  oFooter.gAddItem(rsTotals.get_Fields("SumRevenue").cValue.ToString("#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.right,"");
            return oFooter;
        }

        /// <summary>
        /// Counts distinct customer groups, which equals the number of rows the body's GROUP BY
        /// produces.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lRecCount;

            lPageSize=Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            lRecCount=DataMethods.glGetDBCount(oClientInfo, 
                                 "tdStatSalesDetail "
                                 +"LEFT JOIN tdCustomerGroups ON "
                                 +"     tdStatSalesDetail.CustomerGroup=tdCustomerGroups.CustomerGroupName ", 
                                 msGetClause(oClientInfo, sParams),
                                 "DISTINCT tdStatSalesDetail.CustomerGroup");

            // Ceiling division: 25 groups with page size 10 give (24)/10+1 = 3 pages, 20 groups
            // give 19/10+1 = 2. No rows give 0 pages.
            if (lRecCount>0)   
                  return (lRecCount-1)/lPageSize+1;
            else
                  return 0;
                                                                     
        }
        /// <summary>
        /// This report has no group footers.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        /// <summary>
        /// Combines the free FilterClause from sParams with the period range, the product group,
        /// the division and the set-split choice, all ANDed through gsClauseAnd.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sFilterClauseTemplate;
            string sLocalClause;
            string sProductGroup;
            string sGroupTree;

            sClause=XmlFunctions.gsGetXMLText(sParams,"FilterClause","");
            // Each entry pairs a parameter name with a condition whose $1 is filled from sParams
            // by gsBuildClauseFromXML.
            sFilterClauseTemplate="cboPeriodFrom:SalesPeriod>='$1';cboPeriodTo:SalesPeriod<='$1'";
            sLocalClause=XmlFunctions.gsBuildClauseFromXML(sFilterClauseTemplate, sParams);
            sClause=DataTools.gsClauseAnd(sClause, sLocalClause);


            sProductGroup=XmlFunctions.gsGetXMLText(sParams,"cboProductGroup","");
            if (sProductGroup.bIsNotNullOrEmpty())
            {   
               // An empty chkSubGroups means only rows of exactly the chosen group count.
               if (XmlFunctions.gsGetXMLText(sParams,"chkSubGroups","").bIsNullOrEmpty())
                     sClause=DataTools.gsClauseAnd(sClause, 
                                                        "tdStatSalesDetail.ProductGroup="+sProductGroup.gs2Sql());
               else
               {
                     // With sub-groups, the group's ProductGroupTree value is used as a prefix. If
                     // the tree is "01.03", LIKE '01.03%' matches that group and any group whose
                     // tree starts with it, such as "01.03.02".
                     sGroupTree=DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", 
                                                            "tdProductGroups", 
                                                            "ProductGroupName="+sProductGroup.gs2Sql());
                     // A group without a tree value falls back to the exact-group condition.
                     if (sGroupTree.bIsNotNullOrEmpty())
                           sClause=DataTools.gsClauseAnd(sClause, 
                                                  "tdStatSalesDetail.ProductGroup IN (SELECT ProductGroupName "
                                                 +"FROM tdProductGroups WHERE ProductGroupTree LIKE "
                                                 +(sGroupTree+"%").gs2Sql()+")");
                     else
                           sClause=DataTools.gsClauseAnd(sClause, 
                                                       "tdStatSalesDetail.ProductGroup="+sProductGroup.gs2Sql());
               }                           
            }
            // The flag argument is true only when chkAllDivisions is empty, tying the restriction
            // to the user's current division to that box being unset.
            sClause=DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr,
                                               XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty());


            // Without chkSplitSets, rows with CombinationsMark 0 or 1 are kept. With it, rows with
            // 0 or 2 are kept, so mark 1 and mark 2 rows never appear together.
            if (XmlFunctions.gsGetXMLText(sParams,"chkSplitSets","").bIsNullOrEmpty())
                  sClause=DataTools.gsClauseAnd(sClause,"(CombinationsMark=0 OR CombinationsMark=1)");
            else
                  sClause=DataTools.gsClauseAnd(sClause,"(CombinationsMark=0 OR CombinationsMark=2)");
            return sClause;
        }

        /// <summary>
        /// The ORDER BY text is passed into the SQL unchanged when it consists only of letters,
        /// digits, underscore, dot, comma and whitespace. "SumTurnover DESC" passes, while
        /// "(SumRevenue)" fails and falls back to CustomerGroup, as does an empty value.
        /// </summary>
        private string msGetOrder(string sParams)
        {
            string sOrder;

            sOrder=XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerGroup");
            if (sOrder.bIsNullOrEmpty() || !Regex.IsMatch(sOrder, @"^[A-Za-z0-9_.,\s]+$"))
                  return "CustomerGroup";
            return sOrder;
        }

        /// <summary>
        /// Returns SQL text that scales amounts from the internal currency unit to the chosen
        /// currency. It is empty when they are the same, otherwise " * " followed by the factor for
        /// the current period formatted by Str.
        /// </summary>
        private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
        {
            string sInvCurrency;
            string sInternalUnit;
            int    nPeriodNr;

            sInvCurrency=XmlFunctions.gsGetXMLText(sParams, "cboCurrency","");                 
            nPeriodNr=oClientInfo.oClientProperties.lCurrentPeriod;
            sInternalUnit=Currencies.gsCurrUnitInternal(oClientInfo, nPeriodNr);
            if (sInvCurrency==sInternalUnit)
                  return "";
            else
                  return " * "+DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, 
                                  nPeriodNr, sInternalUnit,0, sInvCurrency, 0));
        }

        /// <summary>
        /// True when the SingleQuantities property is non-zero. The footer uses it to decide
        /// whether a quantity total is added.
        /// </summary>
        private bool mbQuantity(ClientInfo oClientInfo)
        {
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue","tdGeneralProperties", 
                                              "PropertyName='SingleQuantities'") !=0)
                  return true;
            else
                  return false;

        }

        /// <summary>
        /// Reads the same property as mbQuantity. Zero hides the header's quantity column, matching
        /// the footer leaving out the quantity total.
        /// </summary>
        private int mnQuantityStyle(ClientInfo oClientInfo)
        {
            
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue","tdGeneralProperties", 
                            "PropertyName='SingleQuantities'") ==0)
                return (int)wfIRptInterface.PublicEnums.wfEnumStyles.invisible;
            else
                return (int)wfIRptInterface.PublicEnums.wfEnumStyles.unformatted;      
        }
    }
}
