/*
 * Builds a cross-tab of support cases with one row per category value, one count column for each
 * priority and a final total. The category number comes from the last character of the REPORT
 * parameter and selects both the CategoryN column and the CategoryType used for lookups. The
 * header, body and footer each read tdSupportCasePriorities ordered by PriorityDesc, so their
 * priority columns line up. An optional txtCaseState filter is applied through msGetClause in the
 * body, with a different table prefix for the outer query and the subqueries, and is built again
 * inline in the footer.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{
  /// <summary>
  /// List support case counts per category and priority
  /// </summary>
  public class StateCategory : IRptInterface
  {
    string IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      string sReportCaption, sStateDesc;
      int lCaseState, lCategory;

      // The caption template uses $0 for the category number and $1 for the state description.
      lCategory = mlGetCategory(oClientInfo, sParams);
      sStateDesc = XmlFunctions.gsGetXMLText(sParams, "txtCaseState", "");
      if (sStateDesc.bIsNotNullOrEmpty())
      {
        lCaseState = DataTypeFunctions.glCInt(sStateDesc);
        // The numeric state ID is looked up to get its description. $1 is replaced here, and $0 is
        // replaced below for both caption variants.
        sStateDesc = DataMethods.gsGetDBValue(oClientInfo, "CaseStateDesc", "tdSupportCaseStates", "CaseStateID=" + lCaseState.ToString());
        sReportCaption = Dictionary.gsTranslate(oClientInfo, "Statusübersicht nach Kategorie $0 für Status $1");
        sReportCaption = StringFunctions.Replace(sReportCaption, "$1", sStateDesc);
      }
      else
        sReportCaption = Dictionary.gsTranslate(oClientInfo, "Statusübersicht nach Kategorie $0");
      sReportCaption = StringFunctions.Replace(sReportCaption, "$0", Convert.ToString(lCategory));
      return sReportCaption;
    }

    string IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      return "";
    }

    /// <summary>
    /// Get report header
    /// </summary>
    /// <returns></returns>
    clsRptHeader IRptInterface.goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader rh = new clsRptHeader();
      rh.gAddItem("*", "Kategorie", PublicEnums.wfEnumAligns.wfAlignLeft);

      //Add the priorities
      FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityDesc", "tdSupportCasePriorities", string.Empty, string.Empty, "PriorityDesc");
      while (!frs.EOF)
      {
        rh.gAddItem("70", frs[0].sValue, PublicEnums.wfEnumAligns.wfAlignCenter);
        frs.MoveNext();
      }
      frs.Close();
      rh.gAddItem("70", "Summe", PublicEnums.wfEnumAligns.wfAlignCenter);

      rh.gbTranslateDescriptions(oClientInfo);
      return rh;
    }

    /// <summary>
    /// Get report body
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="sParams"></param>
    /// <param name="lPage"></param>
    /// <returns></returns>
    Recordset IRptInterface.grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
    {
      string sSql;
      Recordset rs;
      string sClauseTable, sCategoryField;
      int lPageSize;
      // The subqueries use the alias sc2, so the filter is built with that prefix. It is prefixed
      // with " AND " only when it is non-empty.
      sClauseTable = msGetClause(oClientInfo, sParams, "sc2.");
      if (sClauseTable.bIsNotNullOrEmpty())
        sClauseTable = " AND " + sClauseTable;

      int lCategory = mlGetCategory(oClientInfo, sParams);
      // For example, a REPORT value ending in "2" selects the column Category2 and the lookup
      // CategoryType=2.
      sCategoryField = "Category" + lCategory.ToString();
      // The first column is a correlated lookup of the description for the group's category value.
      sSql = "SELECT (SELECT CategoryDesc FROM tdSupportCategories WHERE CategoryID=" + sCategoryField + " AND CategoryType=" + lCategory.ToString() + "), ";

      //Add the priorities
      FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityID", "tdSupportCasePriorities", string.Empty, string.Empty, "PriorityDesc");
      while (!frs.EOF)
      {
        // For each priority, a correlated COUNT counts cases with the same category value as the
        // current group. The explicit IS NULL pair is needed because "=" never matches NULL, and
        // without it the uncategorised row would count zero. Columns are named pri plus the record
        // position.
        sSql += "(SELECT COUNT(*) FROM tdSupportCases sc2 " +
                " WHERE (sc2." + sCategoryField + "=sc." + sCategoryField + " OR (sc." + sCategoryField + " IS NULL AND sc2." + sCategoryField + " IS NULL)) " +
                " AND sc2.casepriority=" + frs[0].sValue + " " + sClauseTable + ") as pri" + frs.AbsolutePosition.ToString() + ",";

        frs.MoveNext();
      }
      frs.Close();

      // sumall counts every case in the group across all priorities, and rows are sorted by it,
      // largest first.
      sSql += "COUNT(*) as sumall ";
      sSql += "FROM tdSupportCases sc ";
      sClauseTable = msGetClause(oClientInfo, sParams, "sc.");
      if (sClauseTable.bIsNotNullOrEmpty())
        sSql += "WHERE " + sClauseTable;
      sSql += " GROUP BY sc." + sCategoryField + " ORDER BY sumall DESC ";

      lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      // The complete SQL text is handed to the direct paging call, which returns the requested
      // page of rows.
      rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sSql);
      return rs;
    }

    clsRptFooter IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      clsRptFooter rf = new clsRptFooter();
      string sClause2, sCaseState;
      sCaseState = XmlFunctions.gsGetXMLText(sParams, "txtCaseState", "");
      rf.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), PublicEnums.wfEnumAligns.wfAlignLeft);
      //Add the priorities
      FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityID", "tdSupportCasePriorities", string.Empty, string.Empty, "PriorityDesc");
      while (!frs.EOF)
      {
        sClause2 = string.Empty;
        // Footer totals count over the whole tdSupportCases table. The state condition uses the
        // non-empty test of txtCaseState as the third argument, in the same way msGetClause does.
        sClause2 = DataTools.gsClauseAnd(sClause2, "CaseState=" + DataTypeFunctions.glCInt(sCaseState).ToString(), sCaseState.bIsNotNullOrEmpty());
        sClause2 = DataTools.gsClauseAnd(sClause2, "CasePriority=" + frs[0].lValue.ToString());
        rf.gAddItem(Convert.ToString(DataMethods.glGetDBCount(oClientInfo, "tdSupportCases", sClause2)), PublicEnums.wfEnumAligns.wfAlignCenter);
        frs.MoveNext();
      }
      frs.Close();

      sClause2 = string.Empty;
      sClause2 = DataTools.gsClauseAnd(sClause2, "CaseState=" + DataTypeFunctions.glCInt(sCaseState).ToString(), sCaseState.bIsNotNullOrEmpty());
      // The last footer item is the grand total of cases, using the same state filter without a
      // priority condition.
      rf.gAddItem(Convert.ToString(DataMethods.glGetDBCount(oClientInfo, "tdSupportCases", sClause2)), PublicEnums.wfEnumAligns.wfAlignCenter);
      return rf;
    }
    clsRptFooter IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      return null;
    }

    /// <summary>
    /// Gets page count
    /// </summary>
    /// <param name="sParams"></param>
    /// <returns></returns>
    int IRptInterface.glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      int lRecordCount, lPageSize;
      lRecordCount = 0;
      int lCategory = mlGetCategory(oClientInfo, sParams);
      // The page count is based on the number of distinct categories defined for the type, read
      // from tdSupportCategories.
      Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT CategoryID", "tdSupportCategories", "CategoryType=" + lCategory.ToString());
      lRecordCount = rs.RecordCount;
      rs.Close();

      if (lRecordCount > 0)
      {
        lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
        // This is ceiling division. For example, 25 categories with a page size of 10 give 24 / 10
        // + 1 = 3 pages.
        return (lRecordCount - 1) / lPageSize + 1;
      }
      else
        return 0;
    }

    /// <summary>
    /// sTable qualifies the column. For example, txtCaseState "3" with the prefix "sc2." gives
    /// "sc2.CaseState=3", and the default empty prefix leaves CaseState unqualified.
    /// </summary>
    private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams, string sTable = "")
    {
      string sClause = "";
      string sFilterExt;

      sFilterExt = XmlFunctions.gsGetXMLText(sParams, "txtCaseState", "");
      int lCaseState = DataTypeFunctions.glCInt(sFilterExt);
      sClause = DataTools.gsClauseAnd(sClause, sTable + "CaseState=" + lCaseState.ToString(), sFilterExt.bIsNotNullOrEmpty());

      return sClause;
    }

    private int mlGetCategory(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      string sReport;
      sReport = XmlFunctions.gsGetXMLText(sParams, "REPORT", "");
      // Only the last character of the REPORT value is used. For example, a value ending in "3"
      // yields category 3.
      return DataTypeFunctions.glCInt(StringFunctions.Right(sReport, 1));
    }
  }
}
