/*
 * Lists product-group discounts per customer by joining the customer-to-product-group table with
 * customers, product groups and optional price lists, fetching one page at a time. Body and page
 * count both take their FROM text from msGetTables and their condition from msGetClause, so
 * counted and fetched rows agree. The group title looks up the customer ID carried in the group
 * value and shows the customer's number and matchcode.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using wfInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
  public class CustomerProductDiscGrp : IRptInterface
  {
    #region "IRptInterface"
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      // berechnet die Anzahl der Seiten anhand der Anzahl Datensätze pro Seite (PageSize)
      int lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
      int lRecCount;
      int lPageCount = 0;
      string sTables = msGetTables();

      lRecCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(sParams));

      // 41 records at a page size of 20 gives (40 / 20) + 1 = 3 pages; zero records leave
      // lPageCount at 0.
      if (lRecCount > 0)
        lPageCount = ((lRecCount - 1) / lPageSize) + 1;

      return lPageCount;
    }

    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      return null;
    }

    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      return null;
    }

    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oRptHeader = new();
      oRptHeader.gAddItem("*", "Artikelgruppe", wfInterface.wfEnumAligns.wfAlignLeft);
      oRptHeader.gAddItem("200", "Rabatt (%)", wfInterface.wfEnumAligns.wfAlignRight);
      oRptHeader.gAddItem("200", "Preisliste", wfInterface.wfEnumAligns.wfAlignLeft);
      return oRptHeader;
    }

    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      Recordset rsReport;
      string sTables;
      string sSql = "";
      string sGroupClause = "PGC.CustomerID, PG.ProductGroupDesc";
      string sHaving = "";

      // RptGroupCustomer carries the customer ID; gsGetRptInfoString expects a numeric
      // RptGroupValue and looks it up as C.CustomerID.
      string sFields = "C.CustomerID AS RptGroupCustomer, PG.ProductGroupDesc, PGC.Discount, pl.PriceListID AS EntityPriceLists, pl.PriceListDesc";

      // <<= Kunden holen >>=\\
      sTables = msGetTables();

      // <<= Filterkriterien bilden >>=\\
      sSql = msGetClause(sParams);

      // rs öffnen
      rsReport = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting), sFields, sTables, sSql, sHaving, sGroupClause);

      return rsReport;
    }

    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      return Dictionary.gsTranslate(oClientInfo, "Kunden-Artikelgruppenrabatte");
    }

    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfInterface.wfEnumRptInfoStrings nInfoString)
    {
      // The group value is converted to an integer before it is placed in the query, so it enters
      // the condition as a number.
      int lGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").glCInt();
      Recordset rsCustomer;
      string sRet = "";

      rsCustomer = DataMethods.grsGetDBRecordset(oClientInfo, "C.CustomerID, C.CustomerNumber, A.Matchcode", "tdCustomers C INNER JOIN tdAddresses A ON A.AddressID=C.AddressID", "C.CustomerID=" + lGroupValue.ToString());
      // An unknown customer yields an empty title; a found one is prefixed with the
      // $EntityCustomers$ marker.
      if (!rsCustomer.EOF)
        sRet = "$EntityCustomers$" + rsCustomer.get_Item(1).sValue + " " + rsCustomer.get_Item(2).sValue;

      return sRet;
    }
    #endregion "IRptInterface"


    #region "private Methoden"
    private string msGetTables()
    {
      // Price lists are LEFT joined so discounts without a price list still appear with empty
      // price-list columns, while customers and product groups must match.
      return ("tdProductGroupCustomers PGC " +
              " INNER JOIN tdCustomers C ON C.CustomerID=PGC.CustomerID " + 
              " INNER JOIN tdProductGroups PG ON PG.ProductGroupName=PGC.ProductGroup " +
              " LEFT JOIN tdPriceLists pl ON pgc.PriceListID = pl.PriceListID ");
    }

    private string msGetClause(string sParams)
    {
      string sReportClause = "";

      // <<= von-bis Logik >>=\\
      string sAddClause = "txtCustomerFromExt: C.CustomerNumber >= '$1'; " + "txtCustomerToExt: C.CustomerNumber <= '$1'; ";
      sReportClause = sReportClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sAddClause, sParams));


      int cboInActive = XmlFunctions.gsGetXMLText(sParams, "cboInActive").glCInt();
      // cboInActive 0 keeps rows where both customer and product group are active, 1 keeps rows
      // where either is flagged -1, and any other value adds no activity filter.
      if (cboInActive == 0)
      {			// Nur aktive Datensätze
        sReportClause = sReportClause.gsClauseAnd("c.InActive=0 AND pg.InActive=0");
      } 
      else if (cboInActive == 1) {
        sReportClause = sReportClause.gsClauseAnd("(c.InActive=-1 OR pg.InActive=-1)");
      }

      return sReportClause;
    }
    #endregion "private Methoden"
  }
}
