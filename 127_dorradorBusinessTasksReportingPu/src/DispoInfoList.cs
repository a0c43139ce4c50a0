/*
 * Builds a disposition report that lists the planned stock movements of products, one product per
 * page, with a running stock balance on every row. glGetRptPageCount and the paged fetch in
 * grsGetRptBody share the filter from msGetClause, so the page count and the product behind each
 * page stay consistent. grsGetRptBody assembles its SQL in stages, raising an event after the
 * select list, the joins and the grouping so that handlers can rewrite the query text. It then
 * walks the sorted rows, negating quantities and accumulating a balance from stored stock.
 * goGetRptHeader defines the columns in the same conditional order as that select list, and
 * gsGetRptInfoString builds each product's group title.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Stock.StockMain;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

/*
 *  'ReportClause'
 *      Params:     MainParams, RptParams
 *      Clause:     Where-Clause
 *  
 *  'GetRptBodyFields'
 *      Params:     MainParams, RptParams
 *      Qry:        Select-Clause
 *  
 *  'GetRptBodyFrom'
 *      Params:     MainParams, RptParams
 *      Qry:        From-Clause               
 *      
 *  'GetRptBodyGroup'
 *      Params:     MainParams, RptParams
 *      Qry:        Group By-Clause  
 *      
 *  'GetRptBody'
 *      Params:     MainParams, RptParams
 *      rs:         Recordset
 *  
 */

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
  /// <summary>
  /// Every method reads its options from the XML parameter string sParams; the class keeps no
  /// fields, so calls share no state.
  /// </summary>
  public class DispoInfoList : IRptInterface
  {
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      string s = Dictionary.gsTranslate(oClientInfo, "Dispositionsauskunftsliste");

      return s;
    }

    /// <summary>
    /// Only a group-title request produces text; every other info-string kind returns an empty
    /// string.
    /// </summary>
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      string s = "";
      string sDescription;
      int lDivisionNr = 0;
      int lProduct;
      bool bWithoutStockLocks;
      decimal cWarehouseStockDispo = 0;

      if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
      {
        // The group value is the product ID, which the body supplies through its RptGroupProdID
        // column when grouping is on.
        lProduct = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));

        sDescription = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProduct, "");

        // A product ID with no product number leaves the title empty.
        if (sDescription.bIsNotNullOrEmpty())
        {
          // When chkAllDivisions is set, lDivisionNr stays 0, and the stock sum below is then
          // filtered on DivisionNr=0.
          if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty()) lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

          if (XmlFunctions.gsGetXMLText(sParams, "chkWithoutStockLocks").bIsNotNullOrEmpty()) bWithoutStockLocks = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkWithoutStockLocks"));

          else bWithoutStockLocks = false;


          // Sums only the product's variant-0 stock rows in the chosen division. A missing sum
          // falls back to 0.
          cWarehouseStockDispo = DataMethods.gcGetDBValue(oClientInfo, "SUM(Stock)", "tdProductStockInfo", "ProductID=" + lProduct + " AND DivisionNr=" + lDivisionNr + " AND VariantID=0", 0);

          if (bWithoutStockLocks)
          {
            // Reduces the displayed stock by the amount gcGetWarehouseStockNoDispo returns. For
            // example, a stock of 50 with 8 returned shows 42.
            decimal lWarehouseStockDispoAlocate = StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProduct, 0);
            cWarehouseStockDispo = cWarehouseStockDispo - lWarehouseStockDispoAlocate;
          }

          s = sDescription;
          s = s + "$entityProducts$";
          s = s + " " + DataMethods.gsGetDBValue(oClientInfo, "MatchCode", "tdProducts", "ProductID=" + lProduct, "");

          s = s + " " + Dictionary.gsTranslate(oClientInfo, "Lagerbestand") + ":";
          s = s + " " + StringFunctions.Format(cWarehouseStockDispo, "0.#");

          s = s + " " + Dictionary.gsTranslate(oClientInfo, "Wbz") + ":";
          s = s + " " + DataMethods.gsGetDBValue(oClientInfo, "ProcurementTime", "tdProducts", "ProductID=" + lProduct, "");
        }

        return s;

      }
      else
        return "";
    }

    /// <summary>
    /// Columns are added in the same conditional order as the select list in grsGetRptBody, so each
    /// header lines up with its field. Fields named Hidden… or RptGroup… get no column here.
    /// </summary>
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oRptHdr;
      bool lWithVariants = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkVariants"));
      bool lNoGrouping = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping"));
      int lDispoInfoDetail = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboDetails"));

      oRptHdr = new clsRptHeader();

      if (lNoGrouping)
      {
        oRptHdr.gAddItem("50", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
        oRptHdr.gAddItem("150", "Kurzbez.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
      }

      // Detail mode 3 lists calendar weeks, so the first data column is titled by week instead of
      // date.
      if (lDispoInfoDetail == 3) oRptHdr.gAddItem("50", "KW", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
      else oRptHdr.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);

      oRptHdr.gAddItem("50", "Bewegungsart", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);

      // Only detail mode -1 selects the document number, partner number and partner short name, so
      // only it gets these three columns.
      if (lDispoInfoDetail == -1)
      {
        oRptHdr.gAddItem("70", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
        oRptHdr.gAddItem("40", "Lief/Kundennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
        oRptHdr.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
      }

      if (lWithVariants) oRptHdr.gAddItem("120", "Variante", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);

      // The quantity column takes the remaining width ("*"), except in mode -1, where the
      // short-name column already does.
      oRptHdr.gAddItem((lDispoInfoDetail == -1) ? "70" : "*", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);
      oRptHdr.gAddItem("40", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Left);
      oRptHdr.gAddItem("50", "Bestand", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlign_Right);

      // --- Events auslösen ---
      string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
      DynamicObject oEvent = new DynamicObject();
      oEvent.set_Prop("Params", sParams);
      oEvent.set_Prop("Header", oRptHdr);

      // Handlers receive the header before translation, so any items they add are translated along
      // with the built-in ones.
      SysEvents.gbRaiseAfterEventObject(oClientInfo, sReport, "GetRptHeader", "", oEvent);

      // --- Definitionen und Gruppen übersetzen ---
      oRptHdr.gbTranslateDescriptions(oClientInfo, "", "*");

      return oRptHdr;
    }

    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      // --- Variabeln deklarieren ---

      Recordset rs, rsReport;

      string sSql, sClause, sTemp;
      decimal lStock = 0;
      decimal cWarehouseStockDispo;
      int lProduct;
      bool bWithoutStockLocks;
      bool bWithVariants;
      int lVariant;
      string sTables;
      int lDivisionNr = 0;

      bool lNoGrouping = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping"));
      int lDispoInfoDetail = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboDetails"));


      sTables = "tdProducts P JOIN tdProductPlanning PP ON P.ProductID=PP.ProductID ";

      // A page size of 1 over distinct product IDs ordered by product number makes each page
      // exactly one product. Past the last product, the recordset is empty and the method returns
      // null.
      rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, 1, "P.ProductID", sTables, msGetClause(oClientInfo, sParams), "P.ProductNumber,P.ProductID", "P.ProductNumber,P.ProductID");


      if (rs.EOF)
        return null;

      else
      {
        // The product on this page is used below to restrict the body to that product.
        lProduct = rs[0].lValue;

        if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty()) lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;

        if (XmlFunctions.gsGetXMLText(sParams, "chkWithoutStockLocks").bIsNotNullOrEmpty()) bWithoutStockLocks = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkWithoutStockLocks"));

        else bWithoutStockLocks = false;

        if (XmlFunctions.gsGetXMLText(sParams, "chkVariants").bIsNotNullOrEmpty()) bWithVariants = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkVariants"));

        else bWithVariants = false;


        sSql = "";

        sSql += "SELECT ";

        // Without grouping, product number and match code appear on every row. With grouping, the
        // RptGroupProdID column added later carries the product instead.
        if (lNoGrouping) sSql += " P.ProductID AS EntityProducts, P.ProductNumber AS ProdNumber, P.Matchcode AS ProdMatchcode,  ";

        // The ISO week is selected as text so that the loop below can split it for display.
        if (lDispoInfoDetail == 3) sSql += "convert(nvarchar,dbo.fnISOweek(PP.DeliveryDate)) AS DeliveryWeek,";
        else sSql += "PP.DeliveryDate,";

        sSql += "PPT.TypeName,";

        if (lDispoInfoDetail == -1)
        {
          sSql += "COALESCE(SO.OrderNumber,PO.OrderNumber) [OrderNumber],";
          sSql += "COALESCE(SO.CustomerNumber,PO.SupplierNumber) [CustSupNumber],";
          sSql += "COALESCE(SO.MatchCode,PO.MatchCode) [AdrMatchCode],";
        }

        if (bWithVariants) sSql += "pv.VariantDesc,pv.VariantID as HiddenVariantID,";

        // Modes 2 and 3 sum quantities per date or per week. All other modes list each planning
        // row on its own.
        if (lDispoInfoDetail == 2 | lDispoInfoDetail == 3) sSql += "SUM(PP.Quantity) AS Quantity,";
        else sSql += "PP.Quantity,";

        sSql += "P.BaseUnit,";
        sSql += "P.Stock [StockTemp]";  // tatsächlicher Bestand
        sSql += ",p.ProductID AS HiddenProductID ";

        if (!lNoGrouping) sSql += ", P.ProductID AS RptGroupProdID ";

        string sRptName = XmlFunctions.gsGetXMLText(sParams, "Report");
        DynamicObject oEvent = new DynamicObject();
        oEvent.set_Prop("Params", sParams);
        oEvent.set_Prop("Qry", sSql);
        // Handlers may replace the select list; the possibly changed query text is read back
        // before the FROM part is appended.
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, sRptName, "GetRptBodyFields", "", oEvent);

        sSql = oEvent.get_sProp("Qry");


        // Purchase orders join only to planning type 1 and sales orders only to type 0, so the
        // COALESCE columns take the values from whichever side matched.
        sSql += " FROM tdProducts P JOIN tdProductPlanning PP ON ";
        sSql += "P.ProductID=PP.ProductID ";
        sSql += "LEFT OUTER JOIN ";
        sSql += "(tdPurchaseOrderPos POP JOIN tdPurchaseOrders PO ON ";
        sSql += "POP.OrderID=PO.OrderID ";
        sSql += ") ON ";
        sSql += "PP.OrderPosID=POP.OrderPosID  AND PP.PlanningType = 1";
        sSql += "LEFT OUTER JOIN ";
        sSql += "(tdSalesOrderPos SOP JOIN tdSalesOrders SO ON ";
        sSql += "SOP.OrderID=SO.OrderID ";
        sSql += ") ON ";
        sSql += "PP.OrderPosID = SOP.OrderPosID  AND PP.PlanningType = 0";
        sSql += "JOIN tdProductPlanningTypes PPT ON ";
        sSql += "PP.PlanningType = PPT.TypeID";

        if (bWithVariants) sSql += " LEFT JOIN tdProductVariants pv ON pp.ProductID=pv.ProductID AND pp.VariantID=pv.VariantID";


        // Where-Clause
        if (lPage == -1) sClause = msGetClause(oClientInfo, sParams);

        else sClause = "P.ProductID=" + lProduct;

        // When lPage is -1, the full report filter applies; otherwise only the current page's
        // product is queried. A division filter is added only when a single division is in effect.
        if (lDivisionNr != 0) sClause = DataTools.gsClauseAnd(sClause, "pp.DivisionNr=" + lDivisionNr);


        oEvent.set_Prop("Qry", sSql);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, sRptName, "GetRptBodyFrom", "", oEvent);

        sSql = oEvent.get_sProp("Qry");

        // An empty clause adds no WHERE, leaving the query unfiltered.
        if (sClause.bIsNotNullOrEmpty()) sSql += " WHERE " + sClause;



        // --- Group By ---
        if (lDispoInfoDetail == 2 | lDispoInfoDetail == 3)
        {
          // Every non-aggregated select column must appear here. The date or week expression is
          // appended last so that rows are summed per product, type and period.
          sSql += " GROUP BY p.ProductID, p.ProductNumber, ppt.typename, p.BaseUnit, p.Stock, p.Matchcode";
          if (bWithVariants) sSql += ",pv.VariantID,pv.VariantDesc";

          if (lDispoInfoDetail == 2) sSql += ", pp.deliverydate";
          else sSql += ", dbo.fnISOWeek(pp.deliverydate)";
        }

        // Sorting uses the same expression that was selected, so week mode orders by week number
        // rather than by raw date.
        string sDeliveryDate = "pp.DeliveryDate";
        if (lDispoInfoDetail == 3) sDeliveryDate = "dbo.fnISOWeek(pp.DeliveryDate)";

        oEvent.set_Prop("Qry", sSql);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, sRptName, "GetRptBodyGroup", "", oEvent);

        sSql = oEvent.get_sProp("Qry");

        // Sorting by product, then variant, then date is what the balance loop relies on. It
        // starts a new balance only when the product or variant changes from the previous row.
        if (bWithVariants) sSql += " ORDER BY P.ProductNumber, P.ProductID,pv.VariantDesc," + sDeliveryDate + ",PPT.TypeName ";
        else sSql += " ORDER BY P.ProductNumber, P.ProductID," + sDeliveryDate + ",PPT.TypeName ";


        // PlanningID breaks ties only in ungrouped modes, because it is neither grouped nor
        // aggregated in modes 2 and 3.
        if (lDispoInfoDetail != 2 && lDispoInfoDetail != 3) sSql += ",PP.PlanningID";

        rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        // The loop below writes translated types, negated quantities and balances into rsReport
        // and returns it.
        rsReport = DataTools.grsCopyRecordset(rs);



        // --- tatsächlicher Bestand ohne Dispo ---

        sTemp = "";
        // sTemp holds the last product ID and lPrevVariantID the last variant. bCurrentInfoLine
        // marks the first row of a new balance block.
        bool bCurrentInfoLine = false;
        int lPrevVariantID = 0;
        while (!rsReport.EOF)
        {
          rsReport.get_Item("TypeName").Value = Dictionary.gsTranslate(oClientInfo, rsReport.get_Item("TypeName").sValue);

          // Quantities are negated before they are added to the balance. For example, with a stock
          // of 100, rows of 20 and -30 become -20 and +30, giving balances of 80 and then 110.
          rsReport.get_Fields("Quantity").Value = -rsReport.get_Fields("Quantity").cValue;

          if (bWithVariants)
          {
            // Rows without a variant description continue the product-level balance. A new product
            // ID starts it again from the product's summed stock across the division.
            if (DataTypeFunctions.IsDBNull(rsReport.get_Fields("VariantDesc").Value))
            {
              if (sTemp != rsReport.get_Fields("HiddenProductID").sValue)
              {
                lStock = rsReport.get_Fields("Quantity").cValue + DataMethods.gcGetDBValue(oClientInfo, "SUM(Stock)", "tdProductStockInfo", "ProductID=" + rsReport.get_Fields("HiddenProductID").lValue + " AND DivisionNr=" + lDivisionNr, 0);
                sTemp = rsReport.get_Fields("HiddenProductID").sValue;
                bCurrentInfoLine = true;
              }

              else lStock += rsReport.get_Fields("Quantity").cValue;
            }

            else if (lPrevVariantID != rsReport.get_Fields("HiddenVariantID").lValue)
            {
              // A change of variant ID starts a new balance from that variant's own stock row in
              // the division, plus the row's quantity.
              lStock = rsReport.get_Fields("Quantity").cValue + DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "ProductID=" + rsReport.get_Fields("HiddenProductID").sValue + " AND VariantID=" + rsReport.get_Fields("HiddenVariantID").lValue + " AND DivisionNr=" + lDivisionNr, 0);
              sTemp = rsReport.get_Fields("HiddenProductID").sValue;
              lPrevVariantID = rsReport.get_Fields("HiddenVariantID").lValue;
              bCurrentInfoLine = true;
            }

            else lStock += rsReport.get_Fields("Quantity").cValue;
          }


          else if (sTemp != rsReport.get_Fields("HiddenProductID").sValue)
          {
            // Without variants, the opening balance comes from the product's variant-0 stock rows
            // only.
            lStock = rsReport.get_Fields("Quantity").cValue + DataMethods.gcGetDBValue(oClientInfo, "SUM(Stock)", "tdProductStockInfo", "ProductID=" + rsReport.get_Fields("HiddenProductID").sValue + " AND DivisionNr=" + lDivisionNr + " AND VariantID=0", 0);
            sTemp = rsReport.get_Fields("HiddenProductID").sValue;
            bCurrentInfoLine = true;
          }

          else lStock += rsReport.get_Fields("Quantity").cValue;

          // The result of gcGetWarehouseStockNoDispo is subtracted once per block, on its first
          // row; later rows carry the reduced balance forward.
          if (bWithoutStockLocks && bCurrentInfoLine)
          {
            if (bWithVariants)
              lVariant = rsReport.get_Fields("HIDDENVariantID").lValue;

            else lVariant = 0;

            lProduct = rsReport.get_Fields("HiddenProductID").lValue;
            cWarehouseStockDispo = StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProduct, lVariant, lDivisionNr, true);
            lStock = lStock - cWarehouseStockDispo;

            bCurrentInfoLine = false;
          }

          // The computed balance overwrites the product's stored stock value selected as
          // StockTemp.
          rsReport.get_Fields("StockTemp").Value = lStock;
          // The week text is split after four characters, so a value such as 202415 is shown as
          // 2024/15.
          if (lDispoInfoDetail == 3) rsReport.get_Item("DeliveryWeek").Value = StringFunctions.Left(rsReport.get_Item("DeliveryWeek").sValue, 4) + "/" + StringFunctions.Mid(rsReport.get_Item("DeliveryWeek").sValue, 5);
          rsReport.MoveNext();
        }


        // The recordset is rewound so that event handlers and the caller read it from the first
        // row.
        rsReport.MoveFirst();

        oEvent = new DynamicObject();
        oEvent.set_Prop("Params", sParams);
        oEvent.set_Prop("rs", rsReport);
        // Handlers receive the finished recordset and may still change it before it is returned.
        SysEvents.gbRaiseAfterEventObject(oClientInfo, sRptName, "GetRptBody", "", oEvent);

        return rsReport;
      }
    }

    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      // This report has no page footer.
      return null;
    }

    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      // This report has no group footer.
      return null;
    }

    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      int lPageCount;
      string sTables;

      sTables = "tdProducts P JOIN tdProductPlanning PP ON P.ProductID=PP.ProductID ";
      // Counts distinct products that match the shared filter and have at least one planning row,
      // the same set that the page fetch steps through one at a time.
      lPageCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "DISTINCT P.ProductID");

      return lPageCount;
    }

    /// <summary>
    /// Starts from active products and ANDs each optional filter found in sParams; the result is
    /// shared by the page count, the page fetch and the unpaged body.
    /// </summary>
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
      string sClause = "P.InActive=0";
      string sPattern;

      sPattern = "txtProductFromExt:P.ProductNumber>='$1';txtProductToExt:P.ProductNumber<='$1'";
      // The pattern links the product-number range fields to their conditions; the clause built
      // from sParams is ANDed to the active-product filter.
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sParams));

      int lFrom;

      string sGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
      string sGroupTree;
      if (sGroup.bIsNotNullOrEmpty())
      {
        // Without chkSubGroups, only the chosen group matches exactly.
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
          sClause = DataTools.gsClauseAnd(sClause, "P.ProductGroup=" + sGroup.gs2Sql());

        else
        {
          // With subgroups, every group whose tree path starts with the chosen group's path
          // matches. If that group has no tree path, the filter falls back to an exact group
          // match.
          sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroup.gs2Sql(), "");

          if (sGroupTree.bIsNotNullOrEmpty())
            sClause = DataTools.gsClauseAnd(sClause, "P.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");

          else
            sClause = DataTools.gsClauseAnd(sClause, "P.ProductGroup=" + sGroup.gs2Sql());
        }
      }

      lFrom = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtMainSupplier"));
      // A supplier value of 0 adds no filter.
      if (lFrom != 0) sClause = sClause.gsClauseAnd("p.MainSupplier=" + lFrom);

      lFrom = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtManufacturer"));
      // A manufacturer value of 0 adds no filter.
      if (lFrom != 0) sClause = sClause.gsClauseAnd("p.ManufacturerID=" + lFrom);

      // --- Events auslösen ---
      string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");
      DynamicObject oEvent = new DynamicObject();
      oEvent.set_Prop("Params", sParams);
      oEvent.set_Prop("Clause", sClause);

      // The event carries the finished clause. Whatever handlers leave in Clause becomes the
      // filter used everywhere.
      SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oEvent);

      sClause = oEvent.get_sProp("Clause");

      return sClause;
    }
  }
}
