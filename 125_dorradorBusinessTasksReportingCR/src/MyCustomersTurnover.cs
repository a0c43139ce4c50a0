/*
 * Builds a paged report of turnover and gross revenue for the customers assigned to the current
 * user's sales representative, implemented as the callbacks of IRptInterface.
 * mlGetRepresentativeID resolves the representative, and msGetTables and msGetClause supply the
 * shared FROM and WHERE text so that the page count, the body rows and the footer totals cover the
 * same customers. The info string and the page count apply the same two checks: no representative,
 * or sorting by SumRevenue without the SalesRevenue permission, yields a message and zero pages.
 * Body and footer both pair the current period range with a range shifted down by 1000 (the
 * previous-year columns) and with budget rows in the unshifted range.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
  public class MyCustomersTurnover : IRptInterface
  {
    string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      // The period suffix is appended to the translated base caption; both period values are read
      // as integers from the parameter XML before being passed on.
      string sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze meiner Kunden");
      string sPeriodFrom = XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
      string sPeriodTo = XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");

      //Gebe Bezeichnung für selektiertem Zeitraum zurück

     sCaption += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
      return sCaption;
    }

    string IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      // A zero representative means no active representative row matched the user, so a message
      // explains why the list is empty; glGetRptPageCount returns 0 pages in the same case.
      int lRepID = mlGetRepresentativeID(oClientInfo);
      if (lRepID == 0)
        return Dictionary.gsTranslate(oClientInfo, "Ihrer Benutzerkennung ist kein Vertreter zugeordnet. Diese Liste enthält daher keine Daten.");

      string order = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");

      // Without the SalesRevenue permission the revenue columns are hidden, so sorting by them is
      // refused here and glGetRptPageCount returns 0 pages for the same order.
      if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
      {
        // The pattern only matches an order term that starts, at the beginning or after a comma,
        // with the whole word SumRevenue in any case, e.g. "CustomerNumber, sumrevenue DESC";
        // "SumRevenueX" does not match.
        if (Regex.IsMatch(order, @"(^|,)\s*SumRevenue\b", RegexOptions.IgnoreCase))
          return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
      }
      return "";
    }

    clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oHeader;
      int visible = 0;

      // The last argument is 8 instead of 0 only for the three revenue columns, and only when the
      // user lacks the SalesRevenue permission.
      if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
        visible = 8;
      oHeader = new clsRptHeader();
      // Header items must stay in the same order as the fields selected in grsGetRptBody and the
      // items added in goGetRptGeneric footer: seven text columns, then three turnover and three
      // revenue columns.
      oHeader.gAddItem("70", "KundenNr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
      oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0);
      oHeader.gAddItem("150", "Name", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
      oHeader.gAddItem("150", "Straße", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
      oHeader.gAddItem("50", "Land", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
      oHeader.gAddItem("50", "PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
      oHeader.gAddItem("100", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft, "", 0x200);
      oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("100", "Umsatz Vorjahr", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("100", "Umsatz Plan", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", 0);
      oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", visible);
      oHeader.gAddItem("100", "Erlös Vorjahr", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", visible);
      oHeader.gAddItem("100", "Erlös Plan", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "", visible);

      // Column captions are added untranslated and translated together here.
      oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
      return oHeader;
    }

    Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
    //Gebe Records für Seite zurück
      int lPeriodTo = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", ""));
      int lPeriodFrom = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", ""));

      // The page size must be the same setting that glGetRptPageCount divides by, otherwise the
      // page count and the pages returned would disagree.
      int pagesize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

      string order = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "CustomerNumber");
      // The sort text is spliced into the query, so anything that is not a plain list of column
      // names with optional ASC/DESC falls back to CustomerNumber.
      if (!mbIsOrderExpression(order))
        order = "CustomerNumber";

      string fields = "c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode, a.Name1, a.Street"
     + ", a.Country, a.PostalCode, a.City ";

      // Sums over s are per customer because of the GROUP BY below; the correlated subqueries use
      // s.CustomerID, which is part of that GROUP BY.
      fields += " ,SUM(s.Turnover) AS SumTurnover ";
      string clause = "s1.CustomerID=s.CustomerID";
      clause = clause.gsClauseAnd("s1.DivisionNr=") + oClientInfo.oClientProperties.lDivisionNr.ToString();
      // The previous-year range is the selected range minus 1000 on both ends, e.g. periods 3001
      // to 3012 become 2001 to 2012.
      clause = clause.gsClauseAnd("s1.SalesPeriod>=") + (lPeriodFrom - 1000).ToString();
      clause = clause.gsClauseAnd("s1.SalesPeriod<=") + (lPeriodTo - 1000).ToString();
      fields += " ,(SELECT SUM(s1.Turnover) FROM tdStatSalesCustomers s1 WHERE " + clause + ") AS SumLastTurnover ";

      clause = "b1.CustomerID=s.CustomerID";
      clause = clause.gsClauseAnd("b1.DivisionNr=") + oClientInfo.oClientProperties.lDivisionNr.ToString();
      // Budget rows use the unshifted range, so the plan columns cover the same periods as the
      // current turnover.
      clause = clause.gsClauseAnd("b1.SalesPeriod>=") + lPeriodFrom.ToString();
      clause = clause.gsClauseAnd("b1.SalesPeriod<=") + lPeriodTo.ToString();
      fields += " ,(SELECT SUM(b1.TurnoverBudget) FROM tdBudgetSalesCustomers b1 WHERE " + clause + ") AS SumBudgetTurnover ";

      // Revenue fields are selected even when the user lacks SalesRevenue; visibility is only
      // controlled through the header columns and the footer.
      fields += " ,SUM(s.Revenue) AS SumRevenue ";
      clause = "s1.CustomerID=s.CustomerID";
      clause = clause.gsClauseAnd("s1.DivisionNr=") + oClientInfo.oClientProperties.lDivisionNr.ToString();
      clause = clause.gsClauseAnd("s1.SalesPeriod>=") + (lPeriodFrom - 1000).ToString();
      clause = clause.gsClauseAnd("s1.SalesPeriod<=") + (lPeriodTo - 1000).ToString();
      fields += " ,(SELECT SUM(s1.Revenue) FROM tdStatSalesCustomers s1 WHERE " + clause + ") AS SumLastRevenue ";

      clause = "b1.CustomerID=s.CustomerID";
      clause = clause.gsClauseAnd("b1.DivisionNr=") + oClientInfo.oClientProperties.lDivisionNr.ToString();
      clause = clause.gsClauseAnd("b1.SalesPeriod>=") + lPeriodFrom.ToString();
      clause = clause.gsClauseAnd("b1.SalesPeriod<=") + lPeriodTo.ToString();
      fields += " ,(SELECT SUM(b1.RevenueBudget) FROM tdBudgetSalesCustomers b1 WHERE " + clause + ") AS SumBudgetRevenue ";

      string tables = msGetTables(oClientInfo, sParams);
      string where = msGetClause(oClientInfo, sParams);
      // All non-aggregated address and customer fields must be listed here for the grouped query
      // to be valid.
      string groupby = "c.CustomerID, c.CustomerNumber, a.Matchcode, a.Name1, a.Street"
     + ", a.Country, a.PostalCode, a.City, s.CustomerID";

      // Returns only the requested page, ordered by the validated sort expression.
      return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, pagesize, fields, tables, where, groupby, order, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
    }

    clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      clsRptFooter oFooter = new clsRptFooter();
      // The seven leading items (blank, "Gesamt", five blanks) line up with the seven text columns
      // of the header, so the totals fall under the amount columns.
      oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
      oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");

      // Hole Summen für letztes Jahr und Plan
      int lPeriodTo = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", ""));
      int lPeriodFrom = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", ""));
      string tables = msGetTables(oClientInfo, sParams);
      string where = msGetClause(oClientInfo, sParams);
      // Previous-year and budget totals use the same period ranges as the body subqueries, summed
      // over the customers listed in the body.
      string customers = "SELECT c.CustomerID FROM " + tables + (where.bIsNotNullOrEmpty() ? " WHERE " + where : "");
      string clause = "s1.CustomerID IN (" + customers + ")";
      clause = clause.gsClauseAnd("s1.DivisionNr=") + oClientInfo.oClientProperties.lDivisionNr.ToString();
      clause = clause.gsClauseAnd("s1.SalesPeriod>=") + (lPeriodFrom - 1000).ToString();
      clause = clause.gsClauseAnd("s1.SalesPeriod<=") + (lPeriodTo - 1000).ToString();

      string budget = "b1.CustomerID IN (" + customers + ")";
      budget = budget.gsClauseAnd("b1.DivisionNr=") + oClientInfo.oClientProperties.lDivisionNr.ToString();
      budget = budget.gsClauseAnd("b1.SalesPeriod>=") + lPeriodFrom.ToString();
      budget = budget.gsClauseAnd("b1.SalesPeriod<=") + lPeriodTo.ToString();

      var fields = " SUM(s.Turnover) AS SumTurnover ";
      fields += " ,(SELECT SUM(s1.Turnover) FROM tdStatSalesCustomers s1 WHERE " + clause + ") AS SumLastTurnover ";
      fields += " ,(SELECT SUM(b1.TurnoverBudget) FROM tdBudgetSalesCustomers b1 WHERE " + budget + ") AS SumBudgetTurnover ";
      fields += " ,SUM(s.Revenue) AS SumRevenue ";
      fields += " ,(SELECT SUM(s1.Revenue) FROM tdStatSalesCustomers s1 WHERE " + clause + ") AS SumLastRevenue ";
      fields += " ,(SELECT SUM(b1.RevenueBudget) FROM tdBudgetSalesCustomers b1 WHERE " + budget + ") AS SumBudgetRevenue ";
      string groupby = "";
      // With an empty GROUP BY the query aggregates all matching rows into a single total row.
      Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, fields, tables, where, groupby, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      // If no row comes back, the footer keeps only the seven leading items and shows no totals.
      if (!rs.EOF)
      {
        oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
        oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumLastTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
        oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumBudgetTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
        // Revenue totals are added only with the SalesRevenue permission, matching the header
        // columns that are shown in that case.
        if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
        {
          oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
          oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumLastRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");
          oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumBudgetRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfRight, "");

        }
      }
      return oFooter;
    }

    int IRptInterface.glGetRptPageCount(
                                ClientInfo oClientInfo,
                                string sParams,
                                ref string sInfoText)
    {
      int lPageSize;
      string fields, tables, where, groupby;
      Recordset rs;
      int lCustomerCount;

      // The two early returns mirror gsGetRptInfoString, which supplies the message shown when 0
      // pages are returned for these reasons.
      int lRepID = mlGetRepresentativeID(oClientInfo);
      if (lRepID == 0)
        return 0;

      string order = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");

      if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
      {
        if (Regex.IsMatch(order, @"(^|,)\s*SumRevenue\b", RegexOptions.IgnoreCase))
          return 0;
      }

      lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);


      // Grouping by customer ID makes RecordCount the number of distinct customers, the same
      // number of rows the grouped body query produces.
      fields = "c.CustomerID";
      tables = msGetTables(oClientInfo, sParams);
      where = msGetClause(oClientInfo, sParams);
      groupby = "c.CustomerID";
      rs = DataMethods.grsGetDBRecordset(oClientInfo, fields, tables, where, groupby, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      lCustomerCount = rs.RecordCount;
      rs.Close();

      if (lCustomerCount > 0)
        return (lCustomerCount - 1) / lPageSize + 1;
      else
        return 0;
    }

    clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      // No group footers are produced.
      return null;
    }
    #region "  Private Functions  "

    /// <summary>
    /// Checks a comma-separated sort list term by term: each term needs one or two tokens, the
    /// first a name optionally qualified by one alias such as a.Name1, the second only ASC or DESC.
    /// "a.Name1 DESC, CustomerNumber" passes; "Name1 DESC NULLS" fails on three tokens. Null or
    /// empty text returns true.
    /// </summary>
    private static bool mbIsOrderExpression(string order)
    {
      if (string.IsNullOrEmpty(order))
        return true;
      foreach (string part in order.Split(','))
      {
        string[] tokens = part.Trim().Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
        if (tokens.Length == 0 || tokens.Length > 2)
          return false;
        if (!Regex.IsMatch(tokens[0], @"^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$"))
          return false;
        if (tokens.Length == 2
            && !string.Equals(tokens[1], "ASC", StringComparison.OrdinalIgnoreCase)
            && !string.Equals(tokens[1], "DESC", StringComparison.OrdinalIgnoreCase))
          return false;
      }
      return true;
    }

    private string msGetTables(ClientInfo oClientInfo, string sParams)
    {
      // The inner joins mean only customers with at least one tdStatSalesCustomers row appear; the
      // aliases s, c and a are relied on by every clause and field list in this class.
      return "tdStatSalesCustomers s " +
          " INNER JOIN tdCustomers c ON s.CustomerID = c.CustomerID " +
          " INNER JOIN tdAddresses a ON c.AddressID = a.AddressID";
    }

    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
      string clause;
      string controls;
      int repID = mlGetRepresentativeID(oClientInfo);
      // The representative filter always comes first, so with no representative the clause becomes
      // c.Representative=0.
      clause = "c.Representative=" + repID.ToString();

      //Kundennummer von
      controls = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1'";
      // Each control listed maps to a condition in which $1 is replaced by that control's value
      // from the parameter XML.
      clause = DataTools.gsClauseAnd(clause, XmlFunctions.gsBuildClauseFromXML(controls, sParams));

      string subClause;
      subClause = "";
      string customerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
      if (customerGroup.bIsNotNullOrEmpty() == true)
      {
        // With the subgroups box empty only the exact group matches; otherwise every group whose
        // tree value starts with the selected group's tree value is included, falling back to the
        // exact group if no tree value is found.
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty() == true)
          subClause = "c.CustomerGroup=" + customerGroup.gs2Sql();
        else
        {
          string sTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + customerGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
          if (sTree.bIsNotNullOrEmpty())
            subClause = "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sTree + "%").gs2Sql() + ")";
          else
            subClause = "c.CustomerGroup=" + customerGroup.gs2Sql();
        }
        if (subClause.bIsNotNullOrEmpty() == true)
          clause = clause.gsClauseAnd(subClause);
      }

      // These conditions restrict the joined sales rows, and with them the body sums and the
      // customer lists, to the selected period range.
      controls = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
      subClause = XmlFunctions.gsBuildClauseFromXML(controls, sParams);
      if (subClause.bIsNotNullOrEmpty() == true)
        clause = clause.gsClauseAnd(subClause);

      //DivisionNr
      clause = DataTools.gsClauseAnd(clause, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

      subClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");

      if (subClause.bIsNotNullOrEmpty() == true)
      {
        // The permission clauses are written against full table names, so they are rewritten to
        // the aliases used in msGetTables before being added.
        subClause = StringFunctions.Replace(subClause, "tdCustomers.", "c.", false);
        clause = DataTools.gsClauseAnd(clause, subClause);
      }
      subClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");

      if (subClause.bIsNotNullOrEmpty() == true)
      {
        subClause = StringFunctions.Replace(subClause, "tdAddresses.", "a.", false);
        clause = DataTools.gsClauseAnd(clause, subClause);
      }
      // Ereignis AfterEvent ReportClause
      var oTmp = new DynamicObject();
      oTmp.set_Prop("Params", sParams);
      oTmp.set_Prop("Clause", clause);
      SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oTmp);
      clause = oTmp.get_sProp("Clause", "");
      return clause;
    }

    private int mlGetRepresentativeID(ClientInfo oClientInfo)
    {
      int result;
      // Two lookups: the employee's AddressID by the current user account, then the active
      // representative with that address; each defaults to 0 when no row is found, so an unknown
      // user yields 0.
      result = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "UserAccount=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
      result = DataMethods.glGetDBValue(oClientInfo, "RepresentativeID", "tdRepresentatives", "InActive=0 AND AddressID=" + result.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

      return result;
    }
    #endregion
  }
}
