/*
 * Builds a paged sales-history report of order positions from order types whose stock effect is 1
 * or -1, grouped by customer. The table list comes from msGetTables and the filter from
 * msGetClause, which turns the XML parameters into a WHERE clause, so the body, the page count and
 * both footers work on the same rows. The body reads one page of msGetFields columns sorted by
 * customer and reformats each price. The report footer and the per-customer group footer both call
 * oGetFooter, which reruns the clause as aggregate sums; the group footer also narrows it to one
 * customer ID.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
namespace dorrador.BusinessTasks.Reporting.SalesHistory {
  public class Deliveries : wfIRptInterface.IRptInterface {
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams) =>
      Dictionary.gsTranslate(oClientInfo, "Lieferungen");
    /// <summary>
    /// Only the group-title request gets text; every other info string returns empty. RptGroupValue
    /// holds so.CustomerID, as aliased in msGetFields, and is shown as the translated customer
    /// label plus the customer's full description.
    /// </summary>
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) {
      string val = string.Empty;
      if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle) {
        string vntGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
        val = Dictionary.gsTranslate(oClientInfo, "Kunde") + ": " + Entities.gsGetEntityDesc(oClientInfo, "Customers",
          vntGroupValue, Entities.PublicEnums.wfEnumEntityDescType.wfDescFull);
      }
      return val;
    }
    public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) {
      wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
      // Defines fifteen columns in order. oGetFooter must put its values at the same positions:
      // quantity at the ninth, turnover at the fourteenth and currency at the fifteenth.
      oHeader.gAddItem("70", "Belegdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 512);
      oHeader.gAddItem("100", "Lieferdatum Pos", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 0);
      oHeader.gAddItem("110", "Lieferdatum Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 512);
      oHeader.gAddItem("70", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 0);
      oHeader.gAddItem("70", "Initialbeleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 512);
      oHeader.gAddItem("70", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 0);
      oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 0);
      oHeader.gAddItem("70", "Menge AB", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("70", "Menge LS", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("50", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("50", "E-Preis", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("40", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 0);
      oHeader.gAddItem("50", "Rabatt(%)", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("50", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("40", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "", 0);
      // The column captions are German dictionary keys, translated here in one pass.
      oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
      return oHeader;
    }
    public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) {
      string sTable = "SalesHistoryDeliveries";
      int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      // The sort starts with the customer, so the rows of each customer sit together, then by
      // position delivery date, order and product.
      Recordset rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, msGetFields(Currencies.gsCurrUnitInternal(oClientInfo)),
        msGetTables(), msGetClause(oClientInfo, sParams), "", "so.CustomerNumber, sop.DeliveryDate, so.OrderNumber, sop.ProductNumber"
        );
      //variable decimal places for price
      while (!(rs.EOF)) {
        // Price decimals are stored per position.
        int PriceDecimals = rs.get_Item("PriceDecimals").lValue;
        // A value of -1 means the position has no own setting, so the decimals of the row's
        // currency are read from tdCurrencies, defaulting to 0.
        if (PriceDecimals == -1) {
          PriceDecimals = DataMethods.glGetDBValue(oClientInfo, "CurrDecimals", "tdCurrencies",
            "CurrUnit=" + rs.get_Item("CurrUnit").sValue.gs2Sql(), 0);
        }
        // Overwrites Price in the recordset with a formatted string. For example, 12.5 with 3
        // decimals is formatted to three places.
        rs.get_Item("Price").Value = DataTypeFunctions.gsFormatNumber(rs.get_Item("Price").cValue, PriceDecimals);
        rs.MoveNext();
      }
      return rs;
    }
    public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) {
      // A null group value gives totals over the whole filtered report. sRepeatParam is left
      // unchanged.
      return oGetFooter(oClientInfo, sParams, null);
    }
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) {
      int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      int lRecords = DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams));

      if (lRecords > 0) {
        // Rounds the record count up to whole pages. For example, 25 records with a page size of
        // 10 give (24 / 10) + 1 = 3. No records give 0 pages.
        return ((lRecords - 1) / lPageSize) + 1;
      } else {
        return 0;
      }
    }
    public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) {
      return oGetFooter(oClientInfo, sParams, vntGroupValue);
    }

    /// <summary>
    /// Builds the WHERE clause shared by the body, the page count and the footers. It uses the
    /// aliases declared in msGetTables, so both must change together.
    /// </summary>
    private string msGetClause(ClientInfo oClientInfo, string sParams) {
      string sClause = string.Empty;
      string sValue, sSql;
      // Starts with the stock-effect filter, so the clause is never empty before the optional
      // conditions are appended.
      sClause = "sot.WarehouseStock IN (1,-1)";
      //date from/to - position
      string sValueFrom = XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDatePositionFrom", "");
      string sValueTo = XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDatePositionTo", "");
      // Each date bound is appended only when its IsDate check on the parameter passes. Blank or
      // unparsable dates therefore add no condition.
      sClause = sClause.gsClauseAnd("sop.DeliveryDate>=" + DataTools.gsDate2Sql(sValueFrom), DataTypeFunctions.IsDate(sValueFrom));
      sClause = sClause.gsClauseAnd("sop.DeliveryDate<=" + DataTools.gsDate2Sql(sValueTo), DataTypeFunctions.IsDate(sValueTo));
      //date from/to - header
      sValueFrom = XmlFunctions.gsGetXMLText(sParams, "txtOrderDeliveryDateFrom", "");
      sValueTo = XmlFunctions.gsGetXMLText(sParams, "txtOrderDeliveryDateTo", "");
      sClause = sClause.gsClauseAnd("so.DeliveryDate>=" + DataTools.gsDate2Sql(sValueFrom), DataTypeFunctions.IsDate(sValueFrom));
      sClause = sClause.gsClauseAnd("so.DeliveryDate<=" + DataTools.gsDate2Sql(sValueTo), DataTypeFunctions.IsDate(sValueTo));
      //date from/to
      sValueFrom = XmlFunctions.gsGetXMLText(sParams, "txtOrderDateFrom", "");
      sValueTo = XmlFunctions.gsGetXMLText(sParams, "txtOrderDateTo", "");
      sClause = sClause.gsClauseAnd("so.OrderDate>=" + DataTools.gsDate2Sql(sValueFrom), DataTypeFunctions.IsDate(sValueFrom));
      sClause = sClause.gsClauseAnd("so.OrderDate<=" + DataTools.gsDate2Sql(sValueTo), DataTypeFunctions.IsDate(sValueTo));
      //product from/to
      sSql = "txtProductFromExt:p.ProductNumber>='$1';" + "txtProductToExt:p.ProductNumber<='$1'";
      sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSql, sParams));
      //customer from/to
      sSql = "txtCustomerFromExt:so.CustomerNumber>='$1';" + "txtCustomerToExt:so.CustomerNumber<='$1'";
      sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSql, sParams));
      //product group
      sValue = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
      if (sValue.bIsNotNullOrEmpty()) {
        // The same chkSubGroups flag controls the product group here and the customer group below.
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty()) {
          sClause = sClause.gsClauseAnd("p.ProductGroup=" + sValue.gsStr2Sql());
        } else {
          // Reads the group's tree path, so that subgroups can be matched by prefix.
          sSql = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", 
            "ProductGroupName=" + sValue.gsStr2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
          if (sSql.bIsNotNullOrEmpty()) {
            // Matches every group whose tree path starts with the selected one. For example, path
            // 01.03 matches 01.03 and 01.03.02. When no path is found, the exact-name match below
            // is used instead.
            sClause = sClause.gsClauseAnd("p.ProductGroup IN " + 
              "(SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " 
              + (sSql + "%").gsStr2Sql() + ")");
          } else {
            sClause = sClause.gsClauseAnd("p.ProductGroup=" + sValue.gsStr2Sql());
          }
        }
      }
      //customer group
      sValue = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
      if (sValue.bIsNotNullOrEmpty()) {
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty()) {
          sClause = sClause.gsClauseAnd("so.CustomerGroup=" + sValue.gsStr2Sql());
        } else {
          sSql = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sValue.gsStr2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
          if (sSql.bIsNotNullOrEmpty()) {
            sClause = sClause.gsClauseAnd("so.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sSql + "%").gsStr2Sql() + ")");
          } else {
            sClause = sClause.gsClauseAnd("so.CustomerGroup=" + sValue.gs2Sql());
          }
        }
      }
      //current division
      if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty()) {
        // Unless all divisions are requested, only orders of the user's current division are
        // included.
        sClause = sClause.gsClauseAnd("so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
      }
      //entity permissions
      sSql = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
      if (sSql.bIsNotNullOrEmpty()) {
        // The permission clause names the full table, but the query joins tdProducts as p, so the
        // prefix is rewritten. Customers are handled the same way with alias c.
        sSql = StringFunctions.Replace(sSql, "tdProducts.", "p.");
        sClause = sClause.gsClauseAnd(sSql);
      }
      sSql = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
      if (sSql.bIsNotNullOrEmpty()) {
        sSql = StringFunctions.Replace(sSql, "tdCustomers.", "c.");
        sClause = sClause.gsClauseAnd(sSql);
      }
      if (sClause.bIsNullOrEmpty()) {
        sClause = " 1=1 ";
      }
      return sClause;
    }
    /// <summary>
    /// The LEFT JOIN keeps positions whose main position has no initial order. Their so2 columns
    /// come back null.
    /// </summary>
    private string msGetTables() {
      return "tdSalesOrders so " +
        " INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID " +
        " INNER JOIN tdSalesOrderMainPos somp ON sop.MainPosID = somp.MainPositionID " +
        " INNER JOIN tdProducts AS p ON sop.ProductID = p.ProductID" +
        " INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType" +
        " INNER JOIN tdCustomers c ON so.CustomerID=c.CustomerID " +
        " LEFT JOIN tdSalesOrders so2 ON somp.InitialOrderID = so2.OrderID";
    }
    private string msGetFields(string sCurrUnitInternal) {
      // WarehouseStock is restricted to 1 or -1, so -SIGN flips the sign. For example, a quantity
      // of 5 gives 5 when WarehouseStock is -1 and -5 when it is 1. Turnover is treated the same
      // way.
      return " so.CustomerID AS RptGroupValue, so.OrderDate, sop.DeliveryDate, so.DeliveryDate, so.OrderID AS EntitySalesOrders, so.OrderNumber ,so2.OrderID AS Entity_hiddenSalesOrders, so2.OrderNumber , sop.ProductID AS EntityProducts, sop.ProductNumber, p.Matchcode, somp.State1,  sop.BaseQuantity * -SIGN(sot.WarehouseStock), sop.BaseUnit, sop.Price, so.CurrUnit, sop.Discount, sop.InternalTurnover * -SIGN(sot.WarehouseStock), " 
      + sCurrUnitInternal.gs2Sql() + " ,sop.PriceDecimals, 'SalesOrders' AS hiddenSalesOrders";
    }
    private wfIRptInterface.clsRptFooter oGetFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue = null) {
      string sSql;
      // The SingleQuantities property decides whether a quantity total is calculated.
      bool bShowOrderQuantity = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SingleQuantities");
      if (bShowOrderQuantity) {
        sSql = "SUM(sop.BaseQuantity * -SIGN(sot.WarehouseStock)), " + "SUM(sop.InternalTurnover * -SIGN(sot.WarehouseStock))";
      } else {
        // The empty literal keeps turnover at field index 1 in both branches.
        sSql = "'', " + "SUM(sop.InternalTurnover * -SIGN(sot.WarehouseStock))";
      }
      string sClause = msGetClause(oClientInfo, sParams);
      if (vntGroupValue != null) {
        // Restricts the totals to the group's customer ID.
        sClause = sClause.gsClauseAnd("so.CustomerID=" + DataTypeFunctions.glCInt(vntGroupValue));
      }
      FastRecordset fRs = DataMethods.gfrsGetFastRecordset(oClientInfo, sSql,
        msGetTables(), sClause);
      wfIRptInterface.clsRptFooter oFooter = new wfIRptInterface.clsRptFooter();
      // Eight blank cells fill the columns before the quantity, which then lands in the ninth
      // column, under the second quantity caption.
      for (int i = 1; i <= 8; i++) {
        oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      }
      if (bShowOrderQuantity) {
        oFooter.gAddItem(StringFunctions.Format(fRs.get_Fields(0).cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      } else {
        oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      }
      // Four more blanks, for columns ten to thirteen, move the turnover total to the fourteenth
      // column.
      for (int i = 8; i <= 11; i++) {
        oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      }
      oFooter.gAddItem(StringFunctions.Format(fRs.get_Fields(1).cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      // Turnover is summed as InternalTurnover, so the internal currency unit is shown next to it.
      oFooter.gAddItem(Currencies.gsCurrUnitInternal(oClientInfo), wfIRptInterface.PublicEnums.wfEnumAligns.wfDefault, "");
      return oFooter;
    }
  }
}
