/*
 * Lists commission groups as a paged report through the IRptInterface members: the header defines
 * the visible columns, the body builds one SELECT over tdCommissionGroups and fetches a single
 * page, and the page count counts rows under the same filter. Body and page count both call
 * msGetClause, so the rows counted and the rows paged share one WHERE condition. The header and
 * the body each check the WWS32 edition on their own, and those checks must stay in step so the
 * due-date heading and its column appear together.
 */
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Convert = System.Convert;
using wfPublic = dorrador.Sys.Data.PublicEnums;
using wfInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
  public class CommissionGroups : IRptInterface
  {
    #region IRptInterface Implementation
    string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			// Provisionsgruppenliste
			return Dictionary.gsTranslate(oClientInfo, "Provisionsgruppenliste");
		}

    string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfInterface.wfEnumRptInfoStrings nInfoString)
		{
			// No info strings are offered; every requested kind gets an empty string.
			return "";
		}


    clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oRptHeader = new();
      oRptHeader.gAddItem("100", "Provisionsgruppe", wfInterface.wfEnumAligns.wfAlignLeft);
      oRptHeader.gAddItem("*", "Beschreibung", wfInterface.wfEnumAligns.wfAlignLeft);
      oRptHeader.gAddItem("100", "Provisionsbasis", wfInterface.wfEnumAligns.wfAlignLeft);
      // Adds the due-date heading only for users with the WWS32 edition, matching the extra CASE
      // column the body selects under the same check.
      if (Editions.gbCheckUserEditions(oClientInfo, "WWS32"))
        oRptHeader.gAddItem("100", "Fälligkeit", wfInterface.wfEnumAligns.wfAlignLeft);
      oRptHeader.gAddItem("100", "Standardsatz");
      oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
      return oRptHeader;
    }

    Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sFields;
			string sTables;
			string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));

	    // Numeric codes are turned into translated labels inside the SQL itself; a CommissionBase
	    // outside 0 to 3 has no ELSE branch and so comes back as NULL.
	    sFields = "tdCommissionGroups.CommissionGroupName as EntityCommissionGroups, " +
	              "tdCommissionGroups.CommissionGroupName,  " +
	              "tdCommissionGroups.CommissionGroupDesc," +
	              "CASE tdCommissionGroups.CommissionBase " +
	              "WHEN 0 THEN " + Dictionary.gsTranslate(oClientInfo, "Umsatz").gs2Sql() + " " +
	              "WHEN 1 THEN " + Dictionary.gsTranslate(oClientInfo, "Erlös").gs2Sql() + " " +
	              "WHEN 2 THEN " + Dictionary.gsTranslate(oClientInfo, "Basismenge").gs2Sql() + " " +
	              "WHEN 3 THEN " + Dictionary.gsTranslate(oClientInfo, "Verkaufsmenge").gs2Sql() + " " +
	              "END, ";
	    // Same pattern for the due type, added only under the edition check; each optional
	    // fragment ends in a comma so the fixed CommissionRate column can always close the field
	    // list.
	    if (Editions.gbCheckUserEditions(oClientInfo, "WWS32"))
		    sFields += "CASE tdCommissionGroups.CommissionDueType " +
		               "WHEN 0 THEN " + Dictionary.gsTranslate(oClientInfo, "Sofort").gs2Sql() + " " +
		               "WHEN 1 THEN " + Dictionary.gsTranslate(oClientInfo, "Vollständiger Zahlungseingang").gs2Sql() + " " + 
		               "WHEN 2 THEN " + Dictionary.gsTranslate(oClientInfo, "Anteiliger Zahlungseingang").gs2Sql() + " " +
		               "END, ";
	    sFields += "tdCommissionGroups.CommissionRate";
      sTables = "tdCommissionGroups";
		  string sWhere = msGetClause(oClientInfo, sParams);

		  string sSql = "SELECT " + sFields + " FROM " + sTables;
		  if (sWhere.bIsNotNullOrEmpty())
        sSql += " WHERE " + sWhere;

      string sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrderBy");
      // A missing sort expression, or one containing anything other than word characters, dots,
      // spaces and commas, is replaced by the group name, so only text of that shape reaches the
      // ORDER BY.
      if (sOrderBy == null || !Regex.IsMatch(sOrderBy, @"^[\w\.\s,]+$"))
        sOrderBy = "tdCommissionGroups.CommissionGroupName";
      sSql += " ORDER BY " + sOrderBy;

      // Only the requested page is returned, sized by the reporting page size read at the start.
      return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSql);
		}
		
    clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      return null;
    }
		
    clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
	    return null;
    }

    int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			string sPageSize;
			string sTables;
	    sTables = "tdCommissionGroups";

      sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));
      int lRecCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams));

      if (lRecCount > 0)
      {
        int lPageCount = 1;
        // Ceiling division: 45 records at a page size of 20 gives (44 / 20) + 1 = 3 pages, while
        // an empty result returns 0 instead of 1.
        lPageCount = ((lRecCount - 1) / Convert.ToInt32(sPageSize)) + 1;
        return lPageCount;
      }

      return 0;
    }
    #endregion IRptInterface Implementation


    #region Privat methods
    private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			// Starts from the caller's FilterClause and ANDs a description range onto it; each
			// template entry pairs a parameter name with the condition built from its value.
			string sReportClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
      // von-bis Logik
			string sAddClause = "txtDescFrom:CommissionGroupDesc>='$1';txtDescTo:CommissionGroupDesc<='$1';";
      sReportClause = DataTools.gsClauseAnd(sReportClause, XmlFunctions.gsBuildClauseFromXML(sAddClause, sParams));

			return sReportClause;
		}
    #endregion Privat methods
  }
}
