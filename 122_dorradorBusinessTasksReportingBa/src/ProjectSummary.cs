/*
 * Builds a paged project report with a sales, internal-value, purchase, product-cost and balance
 * column per project, either as one summary row per project or as order and product detail rows
 * grouped by project. The report framework calls the interface members, and each member reads its
 * filters from the same XML parameter string. msGetClause turns the project filters into a WHERE
 * fragment over tdProjects, and msGetOrderDateClause adds an order-date range for a given table
 * alias. The three private calculators return one project's signed sales net, sales internal value
 * and purchase internal value, which summary rows, group footers and the grand-total footer
 * combine with the product-position sum in the same way. cboDetails picks the mode: "0" for
 * summary, "1" for detail rows including non-financial documents, anything else for financial
 * documents only.
 */
using System;
using dorrador.Sys.Data;
namespace dorrador.BusinessTasks.Reporting.BaseLists
{

/// <summary>
/// Keeps no fields; every member rebuilds its queries from the parameter string it is given, so no
/// call depends on the result of an earlier one.
/// </summary>
public class ProjectSummary: wfIRptInterface.IRptInterface
{

#region interface implementations
/// <summary>
/// Returns the translated dictionary entry for the report title; the parameters are not consulted.
/// </summary>
string wfIRptInterface.IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
{
  return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Projektübersicht");
}//gsGetCaption

/// <summary>
/// Only the group-title request yields text, and RptGroupValue must hold a numeric ProjectID. The
/// row is found through inner joins to customer, address and division, so a project missing any of
/// those gives no row and the method returns an empty string. The pieces are joined with " - " in
/// this order: project number, project matchcode, customer number, address matchcode, open or
/// completed, start date, division, then group and phase, each after a translated label.
/// </summary>
string wfIRptInterface.IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
{  
  if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
  {
    // Convert.ToInt32 throws a FormatException when the group value is non-numeric text.
    int lProjectID = System.Convert.ToInt32(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
    Sys.Data.Recordset rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo,
                                                                      "tdProjects.ProjectNumber,tdProjects.Matchcode as Description,tdCustomers.CustomerNumber,tdAddresses.Matchcode,tdProjects.IsCompleted,tdProjects.StartDate, tdDivisions.DivisionDesc,tdProjects.ProjectGroup,tdProjects.ProjectState",
                                                                      "tdProjects,tdCustomers,tdAddresses,tdDivisions",
                                                                      "tdProjects.ProjectID=" +lProjectID.ToString()+
                                                                      " AND tdProjects.CustomerID=tdCustomers.CustomerID"+
                                                                      " AND tdCustomers.AddressID=tdAddresses.AddressID"+
                                                                      " AND tdProjects.DivisionNr=tdDivisions.DivisionID",
                                                                      "","",
                                                                      Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    if (!rs.EOF)
    {
      System.Text.StringBuilder sb= new System.Text.StringBuilder(rs.get_Fields("ProjectNumber").sValue);
      sb.Append( " - " + rs.get_Fields("Description").sValue);
      sb.Append(" - " + rs.get_Fields("CustomerNumber").sValue);
      sb.Append(" - " + rs.get_Fields("Matchcode").sValue);
      // Only 0 counts as open; any other value, such as -1, is shown as completed.
      if (rs.get_Fields("IsCompleted").lValue == 0)
        sb.Append(" - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Offen"));
      else
        sb.Append(" - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Abgeschlossen"));
      sb.Append( " - " + rs.get_Fields("StartDate").sValue);
      sb.Append( " - " + rs.get_Fields("DivisionDesc").sValue);
      sb.Append(" - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Projektgruppe:") + rs.get_Fields("ProjectGroup").sValue);
      sb.Append(" - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Projektphase:") + rs.get_Fields("ProjectState").sValue);
      return (sb.ToString());
    }//if rs.EOF
  }//if ==wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle
  return string.Empty;
}//gsGetRptInfoString


/// <summary>
/// Column order must match the columns the body writes: in summary mode project number, description
/// and status come first, in detail mode description and date. VK, internal value, EK, FK and the
/// total follow in both modes. The footers add leading label cells so that their numbers line up
/// under these headings.
/// </summary>
wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
{
  wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
  // The total heading carries the internal currency unit of the current period.
  string sCurrency = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo,
                                                                  oClientInfo.oClientProperties.lCurrentPeriod);
  string sDetails = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboDetails");
  if (sDetails == "0")
  {
    oHeader.gAddItem("75", "ProjektNr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Left);
    oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Left);
    oHeader.gAddItem("50", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Left, "", 512);
  }
  else
  {
    oHeader.gAddItem("*", "Beleg/Artikel Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Left);
    oHeader.gAddItem("100", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  }
  oHeader.gAddItem("100", "VK", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right, "", 4);
  oHeader.gAddItem("150", "Interner Wert", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right, "", 4);
  oHeader.gAddItem("100", "EK", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right, "", 4);
  oHeader.gAddItem("100", "FK", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right, "", 4);
  oHeader.gAddItem("100", "Summe (" + sCurrency + ")", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  // Headings above are dictionary keys, translated together in this one pass.
  oHeader.gbTranslateDescriptions(oClientInfo,"","*");
  return oHeader;
}//goGetRptHeader

/// <summary>
/// Summary mode pages over the filtered projects and fills each row's money columns by running the
/// per-project calculators. Detail mode pages over a UNION of sales orders, purchase orders and
/// product positions and fills each row's columns from its hidden fields. In both modes the
/// recordset is rewound before it is returned.
/// </summary>
Sys.Data.Recordset wfIRptInterface.IRptInterface.grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
{
  string sClause = msGetClause(oClientInfo, sParams);
  Sys.Data.Recordset rs;
  int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
  string sDetails = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboDetails");
  // cboStateOutput is a bit mask tested against each purchase order type's StateOutput; see
  // mcGetPurchaseInternalValue.
  int lStateOutput = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"cboStateOutput"));
  // Selects which components form the total column; see the switch below.
  int lPurchaseSumEvaluationMethod = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"cboPurchaseSumEvaluationMethod"));

  if (sDetails == "0")
  {
    // Column positions matter: the loop below reads the ProjectID from index 0 and writes indexes
    // 4 to 8, which are VK, IW, EK, FK and Summe.
    System.Text.StringBuilder sbSQL = new System.Text.StringBuilder("SELECT tdProjects.ProjectID as EntityProjects,tdProjects.ProjectNumber,tdProjects.Matchcode");
    sbSQL.Append(",CASE tdProjects.IsCompleted WHEN 0 THEN " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Offen").gs2Sql() );
    sbSQL.Append(" WHEN -1 THEN " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Abgeschlossen").gs2Sql() + " END as Status");
    // Zero money placeholders, overwritten per row in the loop below.
    sbSQL.Append(",CAST(0 AS Money) as VK");
    sbSQL.Append(",CAST(0 AS Money) as IW");
    sbSQL.Append(",CAST(0 AS Money) as EK");
    sbSQL.Append(",CAST(0 AS Money) as FK");
    sbSQL.Append(",CAST(0 AS Money) as Summe");
    sbSQL.Append(" FROM tdProjects");
    if (sClause.bIsNotNullOrEmpty())
      sbSQL.Append(" WHERE " + sClause);
    // Sorting by ProjectID keeps page boundaries stable between the calls made for different
    // pages.
    sbSQL.Append(" ORDER BY tdProjects.ProjectID");
    rs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sbSQL.ToString());
    if (!rs.EOF)
    {
      // Each row costs four further queries, and the calculators apply the same order-date range
      // the footers use, so a row agrees with the totals.
      while (!rs.EOF)
      {
        int lProjectID = rs[0].lValue;
        decimal cSalesInternalValue = mcGetSalesInternalValue(oClientInfo, lProjectID, sParams);
        decimal cSalesInternalValue2 = mcGetSalesInternalValue2(oClientInfo, lProjectID, sParams);
        decimal cPurchaseInternalValue = mcGetPurchaseInternalValue(oClientInfo, lProjectID, lStateOutput, sParams);
        decimal cSalesOrderPosNet = Sys.Data.DataMethods.gcGetDBValue(oClientInfo,
                                                                      "SUM(Quantity*ISNULL(Price,0))",
                                                                      "tdProjectOrderPos",
                                                                      "ProjectID=" + lProjectID.ToString(),
                                                                      decimal.Zero,
                                                                      Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        // Stored signs: sales positive, and the other three columns negated so that they read as
        // deductions.
        rs[4].Value = cSalesInternalValue;
        rs[5].Value = -cSalesInternalValue2;
        rs[6].Value = -cPurchaseInternalValue;
        rs[7].Value = -cSalesOrderPosNet;
        // Example with sales 1000, sales internal value 200, purchases 300 and product positions
        // 100: method 1 gives 1000-200-100=700, method 2 gives 1000-200-300-100=400, and any other
        // value gives 1000-300-100=600. The footers use the same three formulas.
        switch (lPurchaseSumEvaluationMethod)
        {
          case 1:
            rs[8].Value = cSalesInternalValue -cSalesInternalValue2 - cSalesOrderPosNet;
            break;
          case 2:
            rs[8].Value = cSalesInternalValue -cSalesInternalValue2 - cPurchaseInternalValue - cSalesOrderPosNet;
            break;
          default:
            rs[8].Value = cSalesInternalValue -cPurchaseInternalValue - cSalesOrderPosNet;
            break;
        }//switch lPurchaseSumEvaluationMethod
        rs.MoveNext();
      }//while not rs.eof
      rs.MoveFirst();
    }//if not rs.eof
    return (rs);
  }
  else
  {
    // "1" includes documents of non-financial types and marks them below; any other non-"0" value
    // keeps only types with Fincancials<>0.
    bool bAllInfo = (sDetails == "1") ;
    // The outer SELECT * adds the money placeholders after the inner columns, so column 2 is
    // RowShortDesc; Summe stays an empty string on detail rows.
    System.Text.StringBuilder sbSQL = new System.Text.StringBuilder("SELECT *");
    sbSQL.Append(",CAST(0 AS Money) as VK");
    sbSQL.Append(",CAST(0 AS Money) as IW");
    sbSQL.Append(",CAST(0 AS Money) as EK");
    sbSQL.Append(",CAST(0 AS Money) as FK");
    sbSQL.Append(",'' as Summe");
    // For UNION ALL every branch returns the same columns in this order: group key, entity ID,
    // description, booking date, then hidden net, currency, internal value, entity type,
    // financials flag, revenue sign and state output.
    sbSQL.Append(" FROM (SELECT tdProjects.ProjectID as RptGroupProjects,");
    sbSQL.Append("so.OrderID as Entity_hiddenEntityType," );//SalesOrders
    sbSQL.Append("so.OrderNumber + ' - ' + ISNULL(so.Matchcode,'') AS RowShortDesc, so.BookingDate,");
    sbSQL.Append("(so.OrderSumGross - so.TaxSum) as hiddenOrderNet, so.CurrUnit as hiddenCurrUnit," );
    // Per-order internal value: the sum of position turnover minus revenue, with missing values
    // taken as 0.
    sbSQL.Append("(select SUM(ISNULL(InternalTurnover,0)-ISNULL(InternalRevenue,0)) from tdSalesOrderPos sop where sop.OrderID=so.OrderID) as hiddenInternalValue," );
    sbSQL.Append("CAST ('SalesOrders' as varchar) as hiddenEntityType,sot.Fincancials as hiddenFincancials,sot.RevenueStat as hiddenRevenueStat,1 as hiddenStateOutput" );
    sbSQL.Append(" FROM tdProjects INNER JOIN tdSalesOrders so ON tdProjects.ProjectID=so.ProjectID" );
    sbSQL.Append(" INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType");
    // Appended straight after the join condition, so it becomes part of the ON clause of the
    // order-type join.
    if(!bAllInfo)
      sbSQL.Append(" AND sot.Fincancials<>0");
    // Combines the project filter with the sales order date range.
    string sClauseSO = sClause.gsClauseAnd(msGetOrderDateClause(oClientInfo, sParams, "so."));
    if (sClauseSO.bIsNotNullOrEmpty())
      sbSQL.Append(" WHERE "+sClauseSO);

    sbSQL.Append(" UNION ALL SELECT tdProjects.ProjectID as RptGroupProjects,");
    sbSQL.Append("po.OrderID as Entity_hiddenEntityType," );//PurchaseOrders
    sbSQL.Append("po.OrderNumber + ' - ' + ISNULL(po.Matchcode,'') AS RowShortDesc, po.BookingDate,");
    // Purchase net counts only positions booked to this project, or positions without a project on
    // an order whose header names this project, the same rule mcGetPurchaseInternalValue uses.
    sbSQL.Append("(SELECT SUM(InternalTurnover) FROM tdPurchaseOrderPos pop WHERE pop.OrderID=po.OrderID AND (pop.ProjectID=tdProjects.ProjectID OR (ISNULL(pop.ProjectID,0)=0 AND po.ProjectID=tdProjects.ProjectID))) as hiddenOrderNet,  '' as hiddenCurrUnit," );
    sbSQL.Append("0 as hiddenInternalValue," );
    sbSQL.Append("CAST ('PurchaseOrders' as varchar) as hiddenEntityType,pot.Fincancials as hiddenFincancials,pot.RevenueStat as hiddenRevenueStat,pot.StateOutput as hiddenStateOutput" );
    // Every project is paired with every purchase order here. The WHERE clause added below keeps
    // only pairs where the order header or at least one position points at the project, so an
    // order split across two projects appears under each.
    sbSQL.Append(" FROM tdProjects INNER JOIN tdPurchaseOrders po ON 1=1" );
    sbSQL.Append(" INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType=pot.OrderType");
    if(!bAllInfo)
      sbSQL.Append(" AND pot.Fincancials<>0");
    sClauseSO = sClause.gsClauseAnd(msGetOrderDateClause(oClientInfo, sParams, "po."));
    // This link condition is always added, so the WHERE below is always written for this branch.
    sClauseSO = sClauseSO.gsClauseAnd("(po.ProjectID = tdProjects.ProjectID   OR EXISTS(SELECT * FROM tdPurchaseOrderPos pop WHERE po.OrderID = pop.OrderID AND pop.ProjectID = tdProjects.ProjectID))");
    if (sClauseSO.bIsNotNullOrEmpty())
      sbSQL.Append(" WHERE "+sClauseSO);
 
    sbSQL.Append(" UNION ALL SELECT tdProjects.ProjectID as RptGroupProjects,");//Product
    sbSQL.Append("pop.ProductID as Entity_hiddenEntityType," );//Products
    // Product rows have no booking date; SQL Server sorts NULLs lowest, so with the descending
    // sort below these rows follow their project's orders.
    sbSQL.Append("p.ProductNumber + ' - ' + ISNULL(p.Matchcode,'') AS RowShortDesc, NULL AS BookingDate,");
    sbSQL.Append("(pop.Price*pop.Quantity) as hiddenOrderNet,'EUR' AS hiddenCurrUnit," );
    sbSQL.Append("0 as hiddenInternalValue," );
    // The fixed currency and the flags of 1 make product rows count as financial, so they are
    // never marked.
    sbSQL.Append("CAST ('Products' as varchar) as hiddenEntityType,1 as hiddenFincancials,1 as hiddenRevenueStat,1 as hiddenStateOutput" );
    sbSQL.Append(" FROM tdProjects INNER JOIN tdProjectOrderPos pop" );
    // Nested join: products are first joined to the positions, and the positions are then joined
    // to the project.
    sbSQL.Append(" INNER JOIN tdProducts p ON pop.ProductID=p.ProductID ON tdProjects.ProjectID=pop.ProjectID");
    // Only the project filter applies here, because product positions carry no order date.
    if (sClause.bIsNotNullOrEmpty())
      sbSQL.Append(" WHERE "+sClause);
    sbSQL.Append(") AS t");

    // Sorting by the group column first keeps each project's rows contiguous across pages.
    sbSQL.Append(" ORDER BY RptGroupProjects,BookingDate desc");
    rs = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sbSQL.ToString());
    if (!rs.EOF)
    {
      while (!rs.EOF)
      {
        string sEntity = rs["hiddenEntityType"].sValue;
        decimal cOrderNet = rs["hiddenOrderNet"].cValue;
        decimal cInternalValue = rs["hiddenInternalValue"].cValue;
        // Rows whose net and internal value are both zero keep the zero placeholders.
        if (cOrderNet != decimal.Zero || cInternalValue!= decimal.Zero)
        {
          int lRevenueStat = rs["hiddenRevenueStat"].lValue;
          bool bIsOut;
          switch (sEntity)
          {
            // Sales: a negative RevenueStat turns both amounts negative. Both are then converted
            // from the order currency at its booking date, as mcGetSalesInternalValue does.
            case "SalesOrders":
              if (lRevenueStat < 0)
              {
                cOrderNet = -cOrderNet;
                cInternalValue = -cInternalValue;
              }
              rs["VK"].Value = Sys.Main.Currencies.gcCurrConvert(oClientInfo,cOrderNet,
                                                                                             rs["BookingDate"].dtValue, 
                                                                                             rs["hiddenCurrUnit"].sValue, 
                                                                                             0, "", 0, true);
              rs["IW"].Value = Sys.Main.Currencies.gcCurrConvert(oClientInfo,cInternalValue,
                                                                                             rs["BookingDate"].dtValue, 
                                                                                             rs["hiddenCurrUnit"].sValue, 
                                                                                             0, "", 0, true);
              break;
            // Purchase: the amount is flipped when the type's RevenueStat is negative, or when
            // RevenueStat is 0 and StateOutput is negative. For example, RevenueStat 0 with
            // StateOutput -2 gives an outgoing order. No currency conversion is applied here.
            case "PurchaseOrders":
              if (lRevenueStat == 0)
                bIsOut = rs["hiddenStateOutput"].lValue < 0;
              else if (lRevenueStat < 0)
                bIsOut = true;
              else
                bIsOut = false;
              if (bIsOut)
              {
                cOrderNet = -cOrderNet;
                cInternalValue = -cInternalValue;
              }
              // Only EK is filled for purchases; the purchase internal value is not shown per row.
              rs["EK"].Value =cOrderNet;
              break;
            default://Products
              // Product positions are shown negated, as in the FK column of summary mode.
              rs["FK"].Value =-cOrderNet;
              break;
         }//switch Entity
        }//if Values <> 0
        // In all-info mode, rows that the footer sums leave out are marked: sales of a
        // non-financial type, and purchases whose normalised state output shares no bit with the
        // selected mask. Product rows are never marked.
        if (bAllInfo)
        {
          bool bOut;
          int lOrderStateOutput = Math.Abs(rs["hiddenStateOutput"].lValue) ;
          int lFincancials = rs["hiddenFincancials"].lValue;
          switch (sEntity)
          {
            case "SalesOrders":
              bOut = lFincancials == 0;
              break;
            case "PurchaseOrders":
              // Same normalisation as in mcGetPurchaseInternalValue: state output 0 on a financial
              // type is treated as bit 4.
              if (lOrderStateOutput == 0 && lFincancials != 0)
                lOrderStateOutput = 4;
              bOut= (lStateOutput & lOrderStateOutput) == 0;
              break;
            default:
              bOut = false;
              break;
          }
          // Column 2 is RowShortDesc; wrapping it in this HTML shows the row in blue italics.
          if (bOut)
            rs[2].Value = 
            "<div style='font-style:italic;color:Blue'>"+rs[2].sValue+"</div>";
        }
        rs.MoveNext();
      }//while not rs.eof
      // Rewound so the caller reads from the first row.
      rs.MoveFirst();
    }//if not rs.eof
    return (rs);
  }

}//grsGetRptBody

/// <summary>
/// Grand totals cover every project that matches the filter, not only the current page. The same
/// per-project calculators are called and summed, at a cost of four queries per project.
/// sRepeatParam is left unchanged.
/// </summary>
wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
{
  wfIRptInterface.clsRptFooter oFooter = new wfIRptInterface.clsRptFooter();
  oFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  oFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamtsumme"), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  // Uses the same project filter as the body.
  string sClause = msGetClause(oClientInfo, sParams);
  int lStateOutput = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"cboStateOutput"));
  string sSQL = "SELECT ProjectID FROM tdProjects";
  if (sClause.bIsNotNullOrEmpty())
    sSQL+= " WHERE " + sClause;
  Sys.Data.FastRecordset rs;
  rs = Sys.Data.DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, sSQL);
  decimal cSalesInternalValue = decimal.Zero;
  decimal cSalesInternalValue2 = decimal.Zero;
  decimal cPurchaseInternalValue = decimal.Zero;
  decimal cSalesOrderPosNet = decimal.Zero;
  while (!rs.EOF)
  {
    int lProjectID = rs[0].lValue;
    cSalesInternalValue+= mcGetSalesInternalValue(oClientInfo, lProjectID, sParams);
    cSalesInternalValue2+= mcGetSalesInternalValue2(oClientInfo, lProjectID, sParams);
    cPurchaseInternalValue+= mcGetPurchaseInternalValue(oClientInfo, lProjectID, lStateOutput, sParams);
    cSalesOrderPosNet+= Sys.Data.DataMethods.gcGetDBValue(oClientInfo,
                                                          "SUM(Quantity*ISNULL(Price,0))",
                                                          "tdProjectOrderPos",
                                                          "ProjectID=" + lProjectID.ToString(),
                                                          decimal.Zero,
                                                          Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    rs.MoveNext();
  }//while not rs.eof
  // Summary mode has one more text column (status) than detail mode, so this extra empty cell
  // keeps the numbers under their headings.
  if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboDetails",string.Empty)=="0")
    oFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  // Signs match the body: sales positive, the other three negated.
  oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(-cSalesInternalValue2 , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(-cPurchaseInternalValue , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(-cSalesOrderPosNet , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
  // Same three total formulas as the summary rows; see the worked example in grsGetRptBody.
  switch (Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"cboPurchaseSumEvaluationMethod")))
  {
    case 1:
      oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue - cSalesInternalValue2 - cSalesOrderPosNet, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
      break;
    case 2:
      oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue - cSalesInternalValue2 - cPurchaseInternalValue - cSalesOrderPosNet, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
      break;
    default:
      oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue - cPurchaseInternalValue - cSalesOrderPosNet, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
      break;
  }//switch PurchaseSumEvaluationMethod
  return(oFooter);
}//goGetRptFooter


/// <summary>
/// Builds one project's footer: a label with the internal currency, then the same five values as a
/// summary row, limited by the order-date range in the parameters. If the group value does not give
/// a nonzero ProjectID, null is returned instead of a footer.
/// </summary>
wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
{
  int lProjectID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Tools.DataTypeFunctions.gsCStr(vntGroupValue));
  if (lProjectID != 0)
  {
    string sCurrency = Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
    int lStateOutput = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"cboStateOutput"));
    wfIRptInterface.clsRptFooter oFooter = new wfIRptInterface.clsRptFooter();
    // The two leading cells match the two text columns of the detail header.
    oFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
    oFooter.gAddItem(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Summe") + " (" +sCurrency + ")", wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
    decimal cSalesInternalValue = mcGetSalesInternalValue(oClientInfo, lProjectID, sParams);
    decimal cSalesInternalValue2 = mcGetSalesInternalValue2(oClientInfo, lProjectID, sParams);
    decimal cPurchaseInternalValue = mcGetPurchaseInternalValue(oClientInfo, lProjectID, lStateOutput, sParams);
    decimal cSalesOrderPosNet = Sys.Data.DataMethods.gcGetDBValue(oClientInfo,
                                                          "SUM(Quantity*ISNULL(Price,0))",
                                                          "tdProjectOrderPos",
                                                          "ProjectID=" + lProjectID.ToString(),
                                                          decimal.Zero,
                                                          Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
    oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(-cSalesInternalValue2 , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
    oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(-cPurchaseInternalValue , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
    oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(-cSalesOrderPosNet , 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
    switch (Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"cboPurchaseSumEvaluationMethod")))
    {
      case 1:
        oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue - cSalesInternalValue2 - cSalesOrderPosNet, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
        break;
      case 2:
        oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue - cSalesInternalValue2 - cPurchaseInternalValue - cSalesOrderPosNet, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
        break;
      default:
        oFooter.gAddItem(Sys.Tools.DataTypeFunctions.gsFormatNumber(cSalesInternalValue - cPurchaseInternalValue - cSalesOrderPosNet, 2), wfIRptInterface.PublicEnums.wfEnumAligns.wfERA_Right);
        break;
    }//switch PurchaseSumEvaluationMethod
  return(oFooter);
  }
  else
  {
    return null;
  }
}//goGetRptGroupFooter

/// <summary>
/// Returns the number of pages the body will deliver, so each count has to select the same rows as
/// the matching body query. In detail mode the three counts mirror the sales, purchase and product
/// branches of the UNION.
/// </summary>
int wfIRptInterface.IRptInterface.glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
{
  int lCount;
  string sClause = msGetClause(oClientInfo, sParams);
  string sDetails = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboDetails");
  if (sDetails == "0")
  {
    lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo,
                                           "tdProjects",
                                           sClause,
                                           "*",
                                           Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
  }
  else
  {
    bool bAllInfo = sDetails == "1";
    string sTables= "tdProjects INNER JOIN tdSalesOrders so on tdProjects.ProjectID=so.ProjectID";
    // As in the body, non-financial order types are dropped unless cboDetails is "1".
    if (!bAllInfo)
      sTables += " inner join tdSalesOrderTypes t on so.OrderType=t.OrderType AND t.Fincancials<>0";
    string sClauseSO = sClause.gsClauseAnd(msGetOrderDateClause(oClientInfo, sParams, "so."));
    lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo,
                                               sTables,
                                               sClauseSO,
                                               "*",
                                               Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    // Same pairing of every project with every purchase order as in the body, narrowed by the
    // project-link condition below.
    sTables= "tdProjects INNER JOIN tdPurchaseOrders po  ON 1=1";
    if (!bAllInfo)
      sTables += " inner join tdPurchaseOrderTypes t on po.OrderType=t.OrderType AND t.Fincancials<>0";
    sClauseSO = sClause.gsClauseAnd(msGetOrderDateClause(oClientInfo, sParams, "po."));
    sClauseSO = sClauseSO.gsClauseAnd("(po.ProjectID = tdProjects.ProjectID   OR EXISTS(SELECT * FROM tdPurchaseOrderPos pop WHERE po.OrderID = pop.OrderID AND pop.ProjectID = tdProjects.ProjectID))");
    lCount +=Sys.Data.DataMethods.glGetDBCount(oClientInfo,
                                               sTables,
                                               sClauseSO,
                                               "*",
                                               Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    sTables= "tdProjects INNER JOIN tdProjectOrderPos pop INNER JOIN tdProducts p ON pop.ProductID=p.ProductID ON tdProjects.ProjectID=pop.ProjectID";
    lCount +=Sys.Data.DataMethods.glGetDBCount(oClientInfo,
                                               sTables,
                                               sClause,
                                               "*",
                                               Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
  }//if show    
  if (lCount > 0)
  {
    int PageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
    // Ceiling division: with 45 rows and a page size of 20, (45-1)/20+1 = 2+1 = 3 pages.
    return ((lCount - 1) / PageSize + 1);
  }
  else
    return 0;
}//glGetRptPageCount
#endregion //interface implementations

#region Clauses and Calculations

/// <summary>
/// Builds the WHERE fragment over tdProjects from the filter parameters; all parts are ANDed, and
/// an empty result means no project filter. The summary query, all three detail branches, the
/// counts and the footer use this clause. It must therefore stay valid in each of those FROM lists,
/// all of which name tdProjects without an alias.
/// </summary>
private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
{
  // Each entry maps a parameter name to a condition in which $1 stands for the entered value. The
  // matchcode upper bound appends zzzz so that matchcodes beginning with the entered text still
  // pass: "Ab" becomes "Abzzzz", and "Abc" falls within it.
  string sClaus = "txtProjectFromExt:tdProjects.ProjectNumber>='$1';" +
                  "txtProjectToExt:tdProjects.ProjectNumber<='$1';" +
                  "txtCustomerFrom:tdProjects.CustomerID>='$1';" +
                  "txtCustomerTo:tdProjects.CustomerID<='$1';" +
                  "txtProjectDescFrom:tdProjects.Matchcode>='$1';" +
                  "txtProjectDescTo:tdProjects.Matchcode<='$1zzzz';";

  string sClause = Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClaus, sParams);

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkDivisions");
  // When chkDivisions is empty, only the user's current division is shown; a set checkbox lifts
  // this restriction.
  sClause = sClause.gsClauseAnd("tdProjects.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, sClaus.bIsNullOrEmpty());

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProjectGroup");
  sClause = sClause.gsClauseAnd("tdProjects.ProjectGroup=" + sClaus.gs2Sql(), sClaus.bIsNotNullOrEmpty());

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProjectState");
  sClause = sClause.gsClauseAnd("tdProjects.ProjectState=" + sClaus.gs2Sql(), sClaus.bIsNotNullOrEmpty());

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboState");
  // "2" keeps open projects and "3" completed ones; any other value adds no condition.
  switch (sClaus)
  {
    case "2"://Offen
      sClause = sClause.gsClauseAnd("tdProjects.IsCompleted=0");
      break;
    case "3":
      sClause = sClause.gsClauseAnd("tdProjects.IsCompleted=-1");
      break;
  }

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboInActive");
  // "0" keeps active projects and treats NULL as active, and "2" keeps inactive ones; any other
  // value shows both.
  switch (sClaus)
  { 
    case "0":
      sClause = sClause.gsClauseAnd("(tdProjects.InActive=0 OR tdProjects.InActive IS NULL)");
      break;
    case "2":
      sClause = sClause.gsClauseAnd("tdProjects.InActive=-1");
      break;
  }

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause");
  // The free filter clause and the attribute clause are ANDed as given.
  sClause = sClause.gsClauseAnd(sClaus);

  sClaus = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "AttributeClause");
  sClause = sClause.gsClauseAnd(sClaus);
  // The project permission clause comes last and is added only when it is non-empty.
  string sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Projects");
  sClause = sClause.gsClauseAnd(sPermissionClause, sPermissionClause.bIsNotNullOrEmpty());
  return sClause;
}//msGetClause


/// <summary>
/// Sums each position's InternalTurnover minus InternalRevenue over one project's sales orders of
/// financial types within the date range, negated when RevenueStat is negative. No currency
/// conversion is done. Example: positions 300-100 and 50-0 on a type with negative RevenueStat give
/// -200 + -50 = -250.
/// </summary>
private decimal mcGetSalesInternalValue2(Sys.Data.ClientInfo oClientInfo, int lProjectID, string sParams)
{
  decimal cResult = decimal.Zero;
  string sSQL = "SELECT InternalTurnover,InternalRevenue,t.RevenueStat " +
                " FROM tdSalesOrders so " +
                " inner join tdSalesOrderPos sop on so.OrderID=sop.OrderID " +
                " inner join tdSalesOrderTypes t on so.OrderType=t.OrderType AND t.Fincancials<>0" +
                " WHERE so.ProjectID=" + lProjectID;

  string sClause = msGetOrderDateClause(oClientInfo, sParams, "so.");
  if (sClause.bIsNotNullOrEmpty())
    sSQL += " AND "+sClause;

  Sys.Data.Recordset rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);
  while (!rs.EOF)
  {
    decimal cValue = rs[0].cValue-rs[1].cValue;
    if (cValue != decimal.Zero)
    {
      int lRevenueStat = rs[2].lValue;
      if (lRevenueStat<0)
        cValue = -cValue;
      cResult+=cValue;
    }
    rs.MoveNext();
  }//while not rs.eof
  return cResult;
}//mcGetSalesInternalValue2

/// <summary>
/// Sums the net (gross minus tax) of one project's sales orders of financial types within the date
/// range. Each net is negated when RevenueStat is negative and converted from the order's currency
/// at its booking date. Example: orders of 1000 and, on a negative-RevenueStat type, 200 contribute
/// 1000 and -200, each converted before summing.
/// </summary>
private decimal mcGetSalesInternalValue(Sys.Data.ClientInfo oClientInfo, int lProjectID, string sParams)
{
  decimal cResult = decimal.Zero;
  string sSQL = "SELECT (OrderSumGross-TaxSum) as OrderSumNet,CurrUnit,BookingDate,t.RevenueStat " +
                " FROM tdSalesOrders so " +
                " inner join tdSalesOrderTypes t on so.OrderType=t.OrderType AND t.Fincancials<>0" +
                " WHERE so.ProjectID=" + lProjectID;

  string sClause = msGetOrderDateClause(oClientInfo, sParams, "so.");
  if (sClause.bIsNotNullOrEmpty())
    sSQL += " AND "+sClause;

  Sys.Data.Recordset rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);
  while (!rs.EOF)
  {
    decimal cValue = rs[0].cValue;
    // Zero amounts skip the conversion call.
    if (cValue != decimal.Zero)
    {
      int lRevenueStat = rs[3].lValue;
      if (lRevenueStat<0)
        cValue = -cValue;
      cResult+=Sys.Main.Currencies.gcCurrConvert(oClientInfo,cValue, rs[2].dtValue, rs[1].sValue, 0, "",0,true);
    }
    rs.MoveNext();
  }//while not rs.eof
  return cResult;
}//mcGetSalesInternalValue

/// <summary>
/// Groups purchase positions by order, so each order's sum is judged with its own type. Positions
/// count for the project when they are booked to it directly, or when they carry no project and the
/// order header names it. An order counts only when its normalised state output shares a bit with
/// lStateOutput: with a mask of 5, a type with state output -2 is rejected because 5 &amp; 2 = 0.
/// No currency conversion is applied.
/// </summary>
private decimal mcGetPurchaseInternalValue(Sys.Data.ClientInfo oClientInfo, int lProjectID, int lStateOutput, string sParams)
{
  decimal cResult = decimal.Zero;
  string sSQL = "SELECT SUM(op.InternalTurnover) AS OrderSumNet,CurrUnit,BookingDate,t.RevenueStat,t.StateOutput,t.Fincancials " +
                " FROM tdPurchaseOrders o " +
                " inner join tdPurchaseOrderPos op on o.OrderID=op.OrderID " +
                " inner join tdPurchaseOrderTypes t on o.OrderType=t.OrderType " +
                " WHERE (op.ProjectID=" + lProjectID + " OR (ISNULL(op.ProjectID,0)=0 AND o.ProjectID=" + lProjectID + ")) ";

  string sClause = msGetOrderDateClause(oClientInfo, sParams, "o.");
  if (sClause.bIsNotNullOrEmpty())
    sSQL += " AND " + sClause;
  sSQL += " GROUP BY o.OrderID, o.CurrUnit, o.BookingDate, t.RevenueStat,t.StateOutput,t.Fincancials";
  Sys.Data.Recordset rs = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
  while (!rs.EOF)
  {
    // The sign of StateOutput is dropped for the mask test; the sign still decides the direction
    // below.
    int lOrderStateOutput = Math.Abs(rs["StateOutput"].lValue);
    // A financial type with no state output is treated as bit 4, so it counts whenever that bit is
    // selected.
    if (lOrderStateOutput == 0 && rs["Fincancials"].lValue != 0)
      lOrderStateOutput = 4;
    if ((lStateOutput & lOrderStateOutput) != 0)
    {
      decimal cValue = rs[0].cValue;
      if (cValue != decimal.Zero)
      {
        int lRevenueStat = rs[3].lValue;
        // Negated when RevenueStat is negative, or when RevenueStat is 0 and StateOutput is
        // negative.
        if (lRevenueStat < 0 || (lRevenueStat == 0 && rs["StateOutput"].lValue < 0 ) )
          cValue = -cValue;
        cResult+=cValue;
      }//if <> 0
    }//if StateOutput ok
    rs.MoveNext();
  }//while not rs.eof
  return cResult;
}//mcGetPurchaseInternalValue


/// <summary>
/// sTable is the alias prefix including its dot, such as "so.". Each bound is added only when its
/// parameter parses as a date. If neither does, an empty string is returned, and callers check for
/// that before appending.
/// </summary>
private string msGetOrderDateClause(Sys.Data.ClientInfo oClientInfo, string sParams, string sTable)
{
  string sClause = "";
  string sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderDateFrom");
  if (Sys.Tools.DataTypeFunctions.gbDate(sValue))
    sClause = sClause.gsClauseAnd(sTable + "OrderDate>=" + Sys.Tools.DataTypeFunctions.gdtCDate(sValue).gs2Sql());

  sValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderDateTo");
  if (Sys.Tools.DataTypeFunctions.gbDate(sValue))
    sClause = sClause.gsClauseAnd(sTable + "OrderDate<=" + Sys.Tools.DataTypeFunctions.gdtCDate(sValue).gs2Sql());

  return sClause;

}//msGetOrderDateClause
#endregion //Clauses and Calculations

}//class ProjectSummary
}//namespace dorrador.BusinessTasks.Reporting.BaseLists
