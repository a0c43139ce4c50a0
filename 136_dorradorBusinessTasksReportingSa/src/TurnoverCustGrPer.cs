/*
 * Builds a sales report of quantity, turnover and revenue per period for one customer group
 * (optionally with its subgroups) or for all groups, in a chosen currency. It can add
 * previous-year or budget figures and a percentage index next to each figure. Every public method
 * reads its settings from the same XML parameter string and builds SQL through the shared private
 * helpers, so the caption, column header, body rows, footer totals and page count all use the same
 * year, group, division and currency filters. Body rows come from tdPeriods, with one correlated
 * subquery per figure. The footer sums the statistics tables directly, and the percentage values
 * are computed in C# after the queries.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;

using Data = dorrador.Sys.Data;
using Permissions = dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
  /// <summary>
  /// Has no fields, so each call recomputes everything from oClientInfo and sParams alone.
  /// </summary>
  public class TurnoverCustGrPer : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
  {
    /// <summary>
    /// Builds the title: the group name replaces $1 in the translated template, or the all-groups
    /// text is used when no group is given; a comparison phrase and the currency with its rate
    /// follow.
    /// </summary>
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) {
      string
        sReportHeader, sCustGroup;

      string
        sMode = XmlFunctions.gsGetXMLText(sParams,"cboCompareValues","0");

      sCustGroup = XmlFunctions.gsGetXMLText(sParams,"cboCustomerGroup","");
      if(sCustGroup.bIsNotNullOrEmpty()) {
	sReportHeader = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Umsätze Kundengruppe $1 nach Perioden "),"$1",sCustGroup,true);
      } else {
	sReportHeader = Dictionary.gsTranslate(oClientInfo,"Umsätze aller Kundengruppen nach Perioden");
      }//ifelse
      // Compare value 1 gets the previous-year phrase; any other non-zero value gets the plan
      // phrase, placed after a <BR> line break.
      if(sMode != "0")  {
	sReportHeader += "<BR>";
	if(sMode == "1") sReportHeader += " "+Dictionary.gsTranslate(oClientInfo,"im Vergleich zu Vorjahreswerten");
	else sReportHeader += " "+Dictionary.gsTranslate(oClientInfo,"im Vergleich zu Planwerten");
      }
      string
        sRateInfo,
        sCurrency = XmlFunctions.gsGetXMLText(sParams,"cboCurrency","");
      // The rate info is taken for the client's current period, not the selected report year, the
      // same period msGetCurrencyMultiplier uses.
      sRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
      sReportHeader += " ("+Dictionary.gsTranslate(oClientInfo,"in")+" "+sCurrency;
      // The rate part is left out when no rate info is returned, giving for example " (in EUR )".
      if(sRateInfo.bIsNotNullOrEmpty()) sReportHeader += " - "+Dictionary.gsTranslate(oClientInfo,"Kurs") + ": " + sRateInfo;
      sReportHeader += " )";
      return sReportHeader;
    }


    /// <summary>
    /// Returns an empty string for every info string kind; neither sParams nor nInfoString is read.
    /// </summary>
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) {
      string
        sReturn = "";

      return sReturn;
    }


    /// <summary>
    /// Column order here must match the field order selected in grsGetRptBody and the cell order
    /// added in goGetRptFooter.
    /// </summary>
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) {
      clsRptHeader
        oRptHeader;

      bool
        bPerformanceIndex;

      // Stays 0 unless the user lacks the SalesRevenue permission, in which case the revenue
      // columns get the wfxMaskSwissFormat style.
      wfIRptInterface.PublicEnums.wfEnumStyles
        nRevenueStyle = 0;

      string
        sCompareValues = XmlFunctions.gsGetXMLText(sParams,"cboCompareValues","0");

      // Any compare mode other than 0 adds a % column after each actual/compare pair, matching the
      // Comp* fields that grsGetRptBody selects under the same condition.
      bPerformanceIndex = XmlFunctions.gsGetXMLText(sParams,"cboCompareMode","0") != "0";

      //Access to sales revenue allowed?
      if(!Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue")) nRevenueStyle = PublicEnums.wfEnumStyles.wfxMaskSwissFormat;

      oRptHeader = new clsRptHeader();
      // A compare value other than 0, 1 or 2 matches no case and leaves the header without
      // columns.
      switch(sCompareValues) {
	case "0":
	  oRptHeader.gAddItem("100","Periode",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignLeft,"");
	  oRptHeader.gAddItem("*","Bezeichnung",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignLeft,"");
	  oRptHeader.gAddItem("100","Menge",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  oRptHeader.gAddItem("100","Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  oRptHeader.gAddItem("100","Roherlös",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  break;
        // Compare modes use 70-wide columns instead of 100, leaving room for the extra compare and
        // % columns.
        case "1":
	  oRptHeader.gAddItem("70","Periode",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignLeft,"");
	  oRptHeader.gAddItem("*","Bezeichnung",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignLeft,"");
	  oRptHeader.gAddItem("70","Menge",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  oRptHeader.gAddItem("70","Vergl.Menge",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  if(bPerformanceIndex) oRptHeader.gAddItem("60","%",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  oRptHeader.gAddItem("70","Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  oRptHeader.gAddItem("70","Vergl.Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  if(bPerformanceIndex) oRptHeader.gAddItem("60","%",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  oRptHeader.gAddItem("70","Roherlös",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  oRptHeader.gAddItem("70","Vergl.Erlös",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  if(bPerformanceIndex) oRptHeader.gAddItem("60","%",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  break;
        case "2":
	  oRptHeader.gAddItem("70","Periode",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignLeft,"");
	  oRptHeader.gAddItem("*","Bezeichnung",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignLeft,"");
	  oRptHeader.gAddItem("70","Menge",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  oRptHeader.gAddItem("70","Planmenge",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  if(bPerformanceIndex) oRptHeader.gAddItem("60","%",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",mnQuantityStyle(oClientInfo));
	  oRptHeader.gAddItem("70","Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  oRptHeader.gAddItem("70","Planumsatz",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  if(bPerformanceIndex) oRptHeader.gAddItem("60","%",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  oRptHeader.gAddItem("70","Roherlös",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  oRptHeader.gAddItem("70","Planerlös",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  if(bPerformanceIndex) oRptHeader.gAddItem("60","%",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"",(int)nRevenueStyle);
	  break;
      }//switch

      oRptHeader.gbTranslateDescriptions(oClientInfo,"","*");
      return oRptHeader;
    }


    /// <summary>
    /// Returns one page of period rows for the selected year, each with actual figures and, when
    /// comparing, the compare figures and index placeholders, all converted to the report currency.
    /// </summary>
    public Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) {
      Data.Recordset
        oRstBody;

      string
        sSQL = "";
      int
        lPageSize;

      string
        sCompareValue = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
      string
        sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

      lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      // Either empty or " * factor"; it is appended after each turnover and revenue subquery, so
      // quantities are never converted.
      string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

      switch(sCompareValue) {
        case "0":
          // Each figure is a correlated subquery built by msGetQuerySub, evaluated once per
          // tdPeriods row and wrapped in CONVERT(Money, ...).
          sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity",0) +")) AS SumQuantity,";
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrencyMultiplier + ") AS SumTurnover,";
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrencyMultiplier + ") AS SumRevenue";
          sSQL += " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
          break;
        case "1": //Vorjahresvergleich
        case "2": //Budgetvergleich
          sSQL = "SELECT Period,PeriodDesc,  CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", 0) + ")) AS SumQuantity,";
          // The compare value is passed as nMode: 1 reads last year's rows from the statistics
          // table, and 2 reads the *Budget fields from the budget table.
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Quantity", System.Convert.ToInt16(sCompareValue)) + ")) AS SumQuantityBudget,";
          // Only a 0.0 placeholder is selected here; the real index is filled in after the query
          // below.
          if(sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS CompQuantity,";
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", 0) + ") " + sCurrencyMultiplier + ") AS SumTurnover,";
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Turnover", System.Convert.ToInt16(sCompareValue)) + ") " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
          if(sCompareMode != "0") sSQL += " CONVERT(Money,0.0) AS CompTurnover,";
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", 0) + ") " + sCurrencyMultiplier + ") AS SumRevenue,";
          sSQL += " CONVERT(Money,(" + msGetQuerySub(oClientInfo, sParams, "Revenue", System.Convert.ToInt16(sCompareValue)) + ") " + sCurrencyMultiplier + ") AS SumRevenueBudget";
          if(sCompareMode != "0") sSQL += ", CONVERT(Money,0.0) AS CompRevenue";
          sSQL += " FROM tdPeriods WHERE " + msGetPeriodClause(oClientInfo, sParams, false, false) + " ORDER BY Period";
          break;
      }//switch

      // lPage and lPageSize select the page; glGetRptPageCount counts pages with the same period
      // clause and page size.
      oRstBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);

      // Fills the Comp* placeholders row by row from each actual/compare pair. For example, with
      // mode 2, a turnover of 120 against 100 gives 20.
      if(sCompareValue != "0" && sCompareMode != "0") {
        //Berechnung im Report!
        if (lPage == -1)
        {
          //Copy Rst for set of fields
          Data.Recordset oRstBodyN = DataTools.grsCopyRecordset(oRstBody);
          // From here on the copy is the recordset that is filled and returned.
          oRstBody = null;
          oRstBody = oRstBodyN;
        }
        while (!oRstBody.EOF)
        {
          oRstBody.get_Fields("CompQuantity").Value = mcCompare(oRstBody.get_Fields("SumQuantity").cValue, oRstBody.get_Fields("SumQuantityBudget").cValue, sCompareMode);
          oRstBody.get_Fields("CompTurnover").Value = mcCompare(oRstBody.get_Fields("SumTurnover").cValue, oRstBody.get_Fields("SumTurnoverBudget").cValue, sCompareMode);
          oRstBody.get_Fields("CompRevenue").Value = mcCompare(oRstBody.get_Fields("SumRevenue").cValue, oRstBody.get_Fields("SumRevenueBudget").cValue, sCompareMode);
          oRstBody.MoveNext();	
        }
        // Rewinds the recordset so the caller reads the filled rows from the first one.
        oRstBody.MoveFirst();
      }
      return oRstBody;
    }


    /// <summary>
    /// Adds one cell per header column: two label cells, then the total, compare total and index
    /// for each figure, as the permissions and settings allow.
    /// </summary>
    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) {
      clsRptFooter
        oRptFooter;

      Data.Recordset
        oRstTotal,
        oRstBudget = null;

      string
        sCompareValue = XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
      string
        sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
      string
        sSQL;

      string sCurrencyMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
      //Sum
      sSQL = " SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover,";
      // Grand totals come straight from tdStatSalesCustomerGroups, filtered by SalesPeriod with
      // the same group, division and currency handling as the body rows.
      sSQL += " CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesCustomerGroups AS tdSub ";
      sSQL += " WHERE " + msGetPeriodClause(oClientInfo, sParams,true,false) + msGetClauseSub(oClientInfo, sParams);
      oRstTotal = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

      //Budgetvergleich?
      if(sCompareValue != "0") {
        //Vorjahr/Budget
        if(sCompareValue == "1") sSQL = " SELECT CONVERT(Money,SUM(Quantity) ) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover,";
	else sSQL = " SELECT CONVERT(Money,SUM(QuantityBudget) ) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover,";
        // Compare value 2 sums the *Budget fields of tdBudgetSalesCustomerGroups; value 1 sums the
        // same statistics table as the totals.
        sSQL += " CONVERT(Money,SUM(Revenue" + (sCompareValue!="1" ? "Budget" : "") + ") " + sCurrencyMultiplier + ") AS SumRevenue FROM " + (sCompareValue != "1" ? "tdBudgetSalesCustomerGroups" : "tdStatSalesCustomerGroups") + " AS tdSub ";
        // bPrevYear is true for any compare value except 2, which moves the SalesPeriod range back
        // by one year.
        sSQL += " WHERE " + msGetPeriodClause(oClientInfo, sParams,true, (sCompareValue == "2") ? false : true) + msGetClauseSub(oClientInfo, sParams);
        oRstBudget = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
      }
      //Build footer
      oRptFooter = new clsRptFooter();
      // These two cells sit under the period and description columns.
      oRptFooter.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
      oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");

      // Quantity cells are added only when the SingleQuantities property is non-zero.
      if(mbQuantity(oClientInfo)) {
        oRptFooter.gAddItem(StringFunctions.Format(oRstTotal.get_Fields("SumQuantity").cValue,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
        if(sCompareValue != "0") {
          oRptFooter.gAddItem(StringFunctions.Format(oRstBudget.get_Fields("SumQuantity").cValue,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
          //Performance Index
          if(sCompareMode != "0") {
            // The footer index is computed from the grand totals, not from the row indexes. For
            // example, with mode 1, totals of 300 against 250 give 120.
            oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRstTotal.get_Fields("SumQuantity").cValue, oRstBudget.get_Fields("SumQuantity").cValue, sCompareMode),"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
          }//if
        }//if
      }//if mbQuantity

      oRptFooter.gAddItem(StringFunctions.Format(oRstTotal.get_Fields("SumTurnover").cValue,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
      if(sCompareValue != "0") {
        oRptFooter.gAddItem(StringFunctions.Format(oRstBudget.get_Fields("SumTurnover").cValue,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
        //Performance Index
        if(sCompareMode != "0") {
          oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRstTotal.get_Fields("SumTurnover").cValue, oRstBudget.get_Fields("SumTurnover").cValue, sCompareMode),"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	}//if
      }//if
      // Without the SalesRevenue permission the revenue cells are not added at all, whereas the
      // header only masks those columns.
      if(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue")) {
        oRptFooter.gAddItem(StringFunctions.Format(oRstTotal.get_Fields("SumRevenue").cValue,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
        if(sCompareValue != "0") {
	  oRptFooter.gAddItem(StringFunctions.Format(oRstBudget.get_Fields("SumRevenue").cValue,"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
	  //Performance Index
	  if(sCompareMode != "0") {
            oRptFooter.gAddItem(StringFunctions.Format(mcCompare(oRstTotal.get_Fields("SumRevenue").cValue, oRstBudget.get_Fields("SumRevenue").cValue, sCompareMode),"#,##0.00"),wfIRptInterface.PublicEnums.wfEnumAligns.wfxAlignRight,"");
          }//if
        }//if
      }//if
      return oRptFooter;
    }


    /// <summary>
    /// Counts the tdPeriods rows of the selected year and divides by the reporting page size,
    /// rounding up; sInfoText is left unchanged.
    /// </summary>
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) {
      int
        lPageSize;

      lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

      int lRowCount = DataMethods.glGetDBCount(oClientInfo, "tdPeriods",msGetPeriodClause(oClientInfo, sParams, false,false), "*");

      // Integer division rounds up. For example, 13 rows with a page size of 10 gives (13-1)/10+1
      // = 2 pages, and no rows gives 0.
      if(lRowCount > 0) return (lRowCount-1) / lPageSize + 1;
      else return 0;
    }


    /// <summary>
    /// Returns null, so the report has no group footers.
    /// </summary>
    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) {
      return null;
    }

    //Privat
    private string msGetPeriodClause(ClientInfo oClientInfo, string sParams, bool bSalesPeriods, bool bPrevYear) 
    {
      // Periods are coded as year * 1000 plus a sub-period number, so a whole year is one numeric
      // range.
      int lYear = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboYear", ""));
      if(bPrevYear) lYear--;

      // For year 12 this gives " SalesPeriod>=12000 AND SalesPeriod<13000"; with bPrevYear the
      // range becomes 11000 to 12000.
      if(bSalesPeriods) return(" SalesPeriod>="+lYear.ToString()+"000 AND SalesPeriod<"+(lYear+1).ToString()+"000");
      else return(" Period>="+lYear.ToString()+"000 AND Period<"+(lYear+1).ToString()+"000");
    }


    /// <summary>
    /// Builds a subquery that returns one summed field for the tdPeriods row of the outer query;
    /// sField must be Quantity, Turnover or Revenue, because mode 2 appends Budget to it.
    /// </summary>
    private string msGetQuerySub(ClientInfo oClientInfo, string sParams, string sField, short nMode) 
    {
      string
        sSQL,
        sTable;

      if(nMode == 2) {
        sField+="Budget";
        sTable ="tdBudgetSalesCustomerGroups";
      } else {
      sTable = "tdStatSalesCustomerGroups";
      }
      sSQL =  " SELECT SUM("+sField+") FROM " + sTable + " AS tdSub";
      // Shifting by 1000 matches the same sub-period one year earlier; for example, Period 12005
      // picks up SalesPeriod 11005.
      if(nMode == 1) sSQL += " WHERE tdPeriods.Period = tdSub.SalesPeriod+1000 ";
      else sSQL += " WHERE tdPeriods.Period = tdSub.SalesPeriod ";
      // The group and division filters start with " AND", so they must follow the WHERE condition
      // above.
      sSQL += msGetClauseSub(oClientInfo, sParams);
      return sSQL;
    }


    /// <summary>
    /// Returns extra filters on the tdSub alias, each starting with " AND", or an empty string when
    /// no filter applies.
    /// </summary>
    private string msGetClauseSub(ClientInfo oClientInfo, string sParams) 
    {
      string 
        sGroup,
        sGroupTree,
        sSQL = "";

     sGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "0");
     if(sGroup.bIsNotNullOrEmpty()) {
       // Without chkSubGroups only the exact group matches.
       if (XmlFunctions.gsGetXMLText(sParams,"chkSubGroups","").bIsNullOrEmpty())  {
         sSQL = " AND tdSub.CustomerGroup=" + sGroup.gs2Sql();
       } else {
         // With chkSubGroups, every group whose CustomerGroupTree starts with the selected group's
         // tree value is included; an empty tree value falls back to the exact match.
         sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sGroup.gs2Sql());
         if(sGroupTree.bIsNotNullOrEmpty()) sSQL = " AND tdSub.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree+"%").gs2Sql()+")";
	 else sSQL = " AND tdSub.CustomerGroup=" + sGroup.gs2Sql();
       }//if
      }//if
      // Unless chkAllDivisions is set, rows are restricted to the client's own division.
      if(XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty()) sSQL += " AND tdSub.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();
      return sSQL;
    }


    /// <summary>
    /// Returns the SQL text that converts internal-currency amounts into the selected currency,
    /// using the rate of the client's current period.
    /// </summary>
    private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams) 
    {
      string
        sCurrency,
        sInternalCurrency;
      int
        lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

      sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
      sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
      //no multiplier needed if both are equal
      if (sCurrency == sInternalCurrency) return "";
      // The factor is formatted as text and concatenated into the SQL, for example " * 1.1" after
      // a SUM.
      return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sInternalCurrency, 0, sCurrency, 0));
    }


    /// <summary>
    /// Mode 1 gives actual as a percentage of compare, and mode 2 gives the percentage deviation;
    /// any other mode returns 0.
    /// </summary>
    private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
   {
      try
      {
        // A compare value of 0 makes the decimal division throw DivideByZeroException, which is
        // caught so the result is 0.
        if (sCompareMode == "1") return cData * 100M / cDataComp;
        else if(sCompareMode == "2") return (((cData-cDataComp) * 100M) / cDataComp);
      }
      catch {}
      return 0;        
    }

     /// <summary>
     /// True when the SingleQuantities property in tdGeneralProperties is non-zero; the footer adds
     /// its quantity cells only in that case.
     /// </summary>
     private bool mbQuantity(ClientInfo oClientInfo) 
     {
      if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties","PropertyName='SingleQuantities'")!=0) return true;
      else return false;
    }


    /// <summary>
    /// The opposite test to mbQuantity: it returns style 8 for the quantity columns exactly when
    /// the footer leaves out its quantity cells, and 0 otherwise.
    /// </summary>
    private int mnQuantityStyle(ClientInfo oClientInfo) 
    {
      if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties","PropertyName='SingleQuantities'") == 0) return 8;
      else return 0;
    }
  
  }//class TurnoverCustGrPer
}//dorrador.BusinessTasks.Reporting.SalesStat
