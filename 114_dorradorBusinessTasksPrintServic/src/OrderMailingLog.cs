/*
 * Produces a paged report of the order-mailing log, one row per mailed order position.
 * grsGetRptBody selects columns from the join built by msGetTable, filters them with the WHERE
 * text that msGetClause builds from the XML parameters, and sorts them by the cboOrder choice.
 * glGetRptPageCount counts rows with the same table and clause, so its page count matches the
 * pages the body returns. goGetRptHeader defines the column layout and then translates the labels.
 * Both footer methods return null.
 */
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Main;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.PrintServices.OrderMailing
{

  internal class OrderMailingLog: IRptInterface
  {

    //---------------------------------------------------------
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    //---------------------------------------------------------
    {
      return Dictionary.gsTranslate(oClientInfo,"Protokoll zum Mailversand von Belegen");
    }

    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      return string.Empty;
    }

    //---------------------------------------------------------
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    //---------------------------------------------------------
    {
      clsRptHeader oRptHeader = new clsRptHeader();

      oRptHeader.gAddItem("80", "Datum", PublicEnums.wfEnumAligns.Left);
      oRptHeader.gAddItem("200", "Betreff", PublicEnums.wfEnumAligns.Left);
      oRptHeader.gAddItem("150", "E-Mail", PublicEnums.wfEnumAligns.Left);
      oRptHeader.gAddItem("100", "Belegnr.", PublicEnums.wfEnumAligns.Left);
      oRptHeader.gAddItem("60", "Belegtyp", PublicEnums.wfEnumAligns.Left);
      oRptHeader.gAddItem("*", "Fehler", PublicEnums.wfEnumAligns.Left);
      oRptHeader.gAddItem("130", "Eigentümer", PublicEnums.wfEnumAligns.Left);

      oRptHeader.gbTranslateDescriptions(oClientInfo);

      return oRptHeader;
    }

    //---------------------------------------------------------
    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    //---------------------------------------------------------
    {
      string sOrderByClause;

      // cboOrder is parsed as an integer. A value of 1 sorts by entity and then newest first, and
      // 2 sorts by creating user and then newest first. Any other value, including a missing one
      // that parses to 0, sorts newest first only.
      switch (DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrder", "")))
      {
        case 1:
          sOrderByClause = "l.EntityID,l.CreationDate DESC";
          break;
        case 2:
          sOrderByClause = "l.CreationUser,l.CreationDate DESC";
          break;
        default:
          sOrderByClause = "l.CreationDate DESC";
          break;
      }


      // The page size is read the same way as in glGetRptPageCount, so the page numbers requested
      // here fit the page count reported there.
      int lPageSize = Settings.glGetPageSize(oClientInfo,Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      // The labels are translated in place and then embedded as SQL literals in the OrderType
      // CASE. Index 0 pairs with entity 3000 and index 1 with entity 4000.
      string[] aOrderTypeStrings = { "Verkauf", "Einkauf" };
      Dictionary.gbTranslateArray(oClientInfo,ref aOrderTypeStrings);

      string sFields = "l.CreationDate,";
      sFields += "mi.MailID as EntityEMail,";
      sFields += "mi.Subject,";
      sFields += "lp.EMail, ";
      sFields += "lp.OrderID AS Entity_HiddenContraEntity,";
     
      // The sales and purchase joins are each limited to one entity ID, so at most one of them
      // matches a row, and ISNULL takes the order number from whichever matched.
      sFields += "ISNULL(so.OrderNumber,po.OrderNumber) AS OrderNumber";
      // An entity ID other than 3000 or 4000 makes both CASE expressions yield NULL.
      sFields += ",CASE l.EntityID WHEN 3000 THEN 'SalesOrders'";
      sFields += " WHEN 4000 THEN 'PurchaseOrders' END AS HiddenContraEntity";
      sFields += ",CASE l.EntityID WHEN 3000 THEN " + aOrderTypeStrings[0].gs2Sql();
      sFields +=  " WHEN 4000 THEN " + aOrderTypeStrings[1].gs2Sql() + " END AS OrderType";
      sFields += ",lp.ErrorText,u.UserInitials AS EntityDatabaseUsers, u.UserName";

      return DataMethods.grsGetDBRecordsetPage(oClientInfo,lPage, lPageSize, sFields, msGetTable(), msGetClause(oClientInfo,sParams), "", sOrderByClause);
    }

    //---------------------------------------------------------
    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    //---------------------------------------------------------
    {
      return null;
    }

    //---------------------------------------------------------
    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    //---------------------------------------------------------
    {
      return null;
    }

    //---------------------------------------------------------
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    //---------------------------------------------------------
    {
      // The count uses the same table and clause as grsGetRptBody, so page count and page contents
      // agree.
      int lCount = DataMethods.glGetDBCount(oClientInfo,msGetTable(),msGetClause(oClientInfo,sParams));

      if (lCount>0)
      {
        int lPageSize = Settings.glGetPageSize(oClientInfo,Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
        // This is ceiling division. For example, 45 rows with a page size of 20 gives 44/20+1 = 3
        // pages, and 40 rows gives 39/20+1 = 2. Zero rows returns 0 before any division.
        return ((lCount-1) / lPageSize)+1;
      }
      else
        return 0;
    }

    //---------------------------------------------------------
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    //---------------------------------------------------------
    {
      string sClause = string.Empty;

      // Each filter is added only when its condition argument holds, so an empty date, user or
      // entity leaves that filter out.
      string sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");

      sClause = sClause.gsClauseAnd("l.CreationDate>=" + DataTypeFunctions.gdtCDate(sDate).gs2Sql(), sDate.bIsNotNullOrEmpty());

      sDate = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

      // The upper bound moves one day later, so entries created during the chosen To day still
      // pass the <= comparison.
      sClause = sClause.gsClauseAnd("l.CreationDate<=" + DataTypeFunctions.gdtCDate(sDate).AddDays(1.0).gs2Sql(), sDate.bIsNotNullOrEmpty());

      string sUser = XmlFunctions.gsGetXMLText(sParams, "txtUser", "");
      sClause = sClause.gsClauseAnd("l.CreationUser=" + sUser.gs2Sql(), sUser.bIsNotNullOrEmpty());

      // A missing or unparseable value gives 0, and 0 adds no entity filter.
      int lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboEntityID", ""));
      sClause = sClause.gsClauseAnd("l.EntityID=" + lValue.ToString(), lValue>0);

      lValue = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboState", ""));
      // A cboState of 1 keeps only positions without error text, and 2 keeps only positions with
      // error text. Any other value keeps both.
      switch (lValue)
      {
        case 1:
          sClause = sClause.gsClauseAnd("lp.ErrorText IS NULL");
          break;
        case 2:
          sClause = sClause.gsClauseAnd("lp.ErrorText IS NOT NULL");
          break;
      }

      return sClause;
    }

    //---------------------------------------------------------
    private string msGetTable()
    //---------------------------------------------------------
    {
      // The log header joins its positions by BatchID, so a log header without positions yields no
      // rows. The mail, order and user joins are LEFT joins and keep a row even when their lookup
      // finds nothing.
      StringBuilder oBuilder = new StringBuilder("tdOrderMailingLog l INNER JOIN tdOrderMailingLogPos lp ON l.BatchID=lp.BatchID");

      oBuilder.Append(" LEFT JOIN tdMailInfos mi ON lp.MailID=mi.MailID");
      // The entity condition sits inside the join, so a position's OrderID is matched only against
      // the order table of the log's entity.
      oBuilder.Append(" LEFT JOIN tdSalesOrders so ON so.OrderID=lp.OrderID AND l.EntityID=3000");
      oBuilder.Append(" LEFT JOIN tdPurchaseOrders po ON po.OrderID=lp.OrderID AND l.EntityID=4000");
      oBuilder.Append(" LEFT JOIN tsDatabaseUsers u ON u.UserInitials=l.CreationUser");

      return oBuilder.ToString();
    }
  }
}
