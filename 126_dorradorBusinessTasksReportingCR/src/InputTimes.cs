/*
 * Builds a paged report of time-recording entries that are attached to support cases, with an
 * optional grouping by case that the chkGroup parameter switches on. That flag has to be read the
 * same way in four places: the header drops the case columns, the body selects sc.CaseID as
 * RptGroupValue and orders by case first, gsGetRptInfoString turns a group value into a title, and
 * the group footer limits its amount sum to that case. The page count, the body and the group
 * footer all build on msGetClause and msGetTables, so they filter the same rows. After reading a
 * page, the body fills a placeholder day column row by row and then rewinds the recordset.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.FrontendSystem.Calendar;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{
  public class InputTimes : IRptInterface
  {
    #region IRptInterface Members

    /// <summary> 
    /// get report caption
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="sParams"></param>
    /// <returns></returns>
    public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      return Dictionary.gsTranslate(oClientInfo, "Zeiteingaben aus der Zeiterfassung");
    }

    /// <summary>
    /// get info strings
    /// </summary>
    /// <param name="sParams"></param>
    /// <returns></returns>
    public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      // Only the group title is answered. Every other info string request gets an empty string.
      if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
      {
        bool bGroup = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroup", ""));
        int lCaseID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));
        // A title is built only when grouping is on and the group value parses to a positive case
        // ID. For example, RptGroupValue "42" looks up case 42 and yields "CaseNumber, CaseDesc -
        // Matchcode".
        if (bGroup && lCaseID > 0)
        {
          // laut beschreibung ist der supportcaseanbau  fest in der tabellenstruktur
          FastRecordset frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "sc.CaseNumber,sc.CaseDesc,a.Matchcode",
                      "tdSupportCases sc LEFT JOIN tdAddresses a ON sc.AddressID=a.AddressID",
                      "sc.CaseID=@CaseID",
                      new QueryParams("CaseID", lCaseID));
          // If no case matches the ID, the method falls through and returns an empty string.
          if (!frs.EOF)
            return frs[0].sValue + ", " + frs[1].sValue + " - " + frs[2].sValue;
        }
      }
      return string.Empty;
    }

    /// <summary>
    /// get report header and contents
    /// </summary>
    /// <returns></returns>
    public clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      // Header columns follow the order of the body's visible fields. The body's EntityResources,
      // EntitySupportCases and RptGroupValue fields have no header entry of their own.
      clsRptHeader rh = new clsRptHeader();

      rh.gAddItem("20", "Tag", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("60", "Datum", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("120", "Zeittyp", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("50", "Aktivität", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("40", "von", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("40", "bis", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("60", "Menge", PublicEnums.wfEnumAligns.wfAlignCenter);
      rh.gAddItem("20", "ME", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("*", "Beschreibung", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("110", "Ressource", PublicEnums.wfEnumAligns.wfAlignLeft);        
      
      // The case number, description and address columns appear only in the ungrouped list. When
      // grouping is on, the group title shows the case instead.
      if(!DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroup", ""))) {
        rh.gAddItem("80", "Fallnummer", PublicEnums.wfEnumAligns.wfAlignLeft);
        rh.gAddItem("150", "Fallbez.", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
        rh.gAddItem("150", "Adresse", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
      }

      rh.gAddItem("30", "Status", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("200", "Memo", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);

      // Translation runs once, after every column has been added, so it covers the conditional
      // case columns as well.
      rh.gbTranslateDescriptions(oClientInfo);

      return rh;
    }
    /// <summary>
    /// Gets page count from recordcount and page size
    /// </summary>
    /// <param name="sParams"></param>
    /// <returns></returns>
    public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      int lPageSize;
      int lRecordCount;

      lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

      lRecordCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(),
                                              msGetClause(oClientInfo, sParams));
      if (lRecordCount > 0)
        // pageCount = recordcount / pagesize
        return (lRecordCount - 1) / lPageSize + 1;
      else
        return 0;
    }
    /// <summary> 
    /// Gets report footer
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="sParams"></param>
    /// <param name="sRepeatParam"></param>
    /// <returns></returns>
    public clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {

      return null;
    }
    /// <summary>
    /// Gets group footer
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="sParams"></param>
    /// <param name="vntGroupValue"></param>
    /// <returns></returns>
    public clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      string sAmountSum = "SUM(ht.Amount) AS AmountSum";
      string sClause = msGetClause(oClientInfo, sParams);

      bool bGroup = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroup", ""));
      // The condition is appended with a bare " AND " because msGetClause always starts with the
      // EntityID condition and is never empty. For a group value of 42 it adds " AND
      // sc.CaseID=42". Without grouping, the sum covers every filtered row.
      if (bGroup) sClause += " AND sc.CaseID=" + DataTypeFunctions.glCInt(vntGroupValue).ToString();

      // A fallback of 0 is passed along with the SUM expression over the same joins and filter as
      // the body.
      decimal cAmountSum = DataMethods.gcGetDBValue(oClientInfo, sAmountSum,msGetTables(),
                                                     sClause, Convert.ToDecimal(0));
      // Items are placed by position: the translated "Summe" label is the fourth item, the amount
      // sum the seventh and the unit "h" the eighth.
      clsRptFooter rf = new clsRptFooter();

      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), PublicEnums.wfEnumAligns.wfAlignLeft);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);

      // The "0.00" format always gives two decimals, so 7.5 becomes "7.50", and the decimal
      // separator follows the current culture.
      rf.gAddItem(cAmountSum.ToString("0.00"), PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("h", PublicEnums.wfEnumAligns.wfAlignLeft);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);
      // One extra trailing blank item is added when the list is not grouped.
      if (!DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroup", "")))
        rf.gAddItem("", PublicEnums.wfEnumAligns.wfAlignRight);

      return rf;
    }
    /// <summary>
    /// Get report body
    /// </summary>
    /// <param name="oClientInfo"></param>
    /// <param name="sParams"></param>
    /// <param name="lPage"></param>
    /// <returns></returns>
    public Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
    {

      int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      bool bGroup = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroup", ""));
      // cboOrder only matters in the ungrouped list. A value of 1 sorts by case, and any other
      // value, including an empty or non-numeric one, sorts by date.
      int nOrder= DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));

      StringBuilder sbFields = new StringBuilder();
      sbFields.Append("'xx' as WorkingDay,"); //needed for mergeoptions, initialised later with Recordset Method AddColumn
      sbFields.Append("ht.WorkingDate,");
      sbFields.Append("htt.TimeTypeDesc,");
      sbFields.Append("ProjectActivityDesc,");
      sbFields.Append("CONVERT(nvarchar,ht.StartTime,8) as StartTime,");
      sbFields.Append("CONVERT(nvarchar,ht.EndTime,8) as EndTime,");
      // The literal 'h' supplies the unit column next to the amount.
      sbFields.Append("ht.Amount,'h',");
      sbFields.Append("ht.EntryDesc,");
      sbFields.Append("ht.ResourceID as EntityResources,");// for Permissions of EntityResources
      sbFields.Append("r.ResourceDesc");

      string sOrderColumns=string.Empty;
      if (bGroup)
      {
        sbFields.Append(",sc.CaseID AS RptGroupValue,"); // only groups
        // Ordering by CaseID first keeps all rows of one case together, so each RptGroupValue
        // forms a single run. EntryID breaks ties, so entries with the same date and start time
        // keep a fixed order from one page to the next.
        sOrderColumns="sc.CaseID,ht.WorkingDate,ht.StartTime,ht.EntryID";
      }
      else
      {
        sbFields.Append(",sc.CaseID as EntitySupportCases,sc.CaseNumber,");
        sbFields.Append(" sc.CaseDesc, a.Matchcode,");
        switch (nOrder)
        {
          default:// sortieren nach datum. hier gibt es eine spezialsortierung für den druck 
            sOrderColumns = "ht.WorkingDate,ht.StartTime,ht.EntryID";
            break;
          case 1: // sortieren nach support case
            sOrderColumns = "sc.CaseID,ht.WorkingDate,ht.StartTime,ht.EntryID";
            break;
        }
      }
      // An IsCalculated value of -1 shows the translated "abgerechnet". Any other value, including
      // 0 or NULL, shows "offen". Both texts go through gs2Sql so they are embedded as SQL
      // literals.
      sbFields.Append("CASE ht.IsCalculated WHEN -1 THEN ");
      sbFields.Append(Dictionary.gsTranslate(oClientInfo, "abgerechnet").gs2Sql()+" ELSE ");
      sbFields.Append(Dictionary.gsTranslate(oClientInfo, "offen").gs2Sql() + " END,");
      sbFields.Append("ht.Memo");      
      
      Recordset rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sbFields.ToString(), msGetTables(),
                    msGetClause(oClientInfo, sParams), "", sOrderColumns);
      // For each row, the day description is computed from WorkingDate and written into the
      // placeholder WorkingDay column. MoveFirst afterwards is needed so the caller does not
      // receive a recordset that is already at EOF.
      while (!rs.EOF)
      {
        rs.get_Item("WorkingDay").Value=DataFunctions.gsGetDayDesc(oClientInfo, 0,true, rs.get_Item("WorkingDate").dtValue);
        rs.MoveNext();
      }
      rs.MoveFirst();

      return rs;
    }

    #endregion
    #region private
    /// <summary>
    /// get where clause depending on report parameters
    /// </summary>
    /// <param name="sParams"></param>
    private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
    {

      // The clause always starts with this EntityID condition, and every filter below is ANDed
      // onto it.
      string sClause = "ht.EntityID=7600";
      string sParam;     
     
      // Date parameters are embedded as SQL literals through gs2Sql. The ID parameters further
      // down are converted with glCInt, so only an integer reaches the SQL text.
      sParam = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
      if (sParam.bIsNotNullOrEmpty())
        sClause = sClause.gsClauseAnd("ht.WorkingDate>="+sParam.gs2Sql());
      sParam = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
      if (sParam.bIsNotNullOrEmpty())
         sClause = sClause.gsClauseAnd("ht.WorkingDate<="+sParam.gs2Sql());

     sParam = XmlFunctions.gsGetXMLText(sParams, "txtResourceID", "");
     if (sParam.bIsNotNullOrEmpty())
       sClause = sClause.gsClauseAnd("ht.ResourceID=" + DataTypeFunctions.glCInt(sParam));

     sParam = XmlFunctions.gsGetXMLText(sParams, "cboStatus", "");
     // A status of "1" keeps open entries, counting NULL as 0, and "2" keeps entries marked -1.
     // Any other value, including empty, adds no status filter.
     switch (sParam)
     {
       case "1":
         sClause = sClause.gsClauseAnd("ISNULL(ht.IsCalculated,0)=0"); // offene
         break;
       case "2":
         sClause = sClause.gsClauseAnd("ISNULL(ht.IsCalculated,0)=-1"); // abgerechnete         
         break;
     }

     sParam = XmlFunctions.gsGetXMLText(sParams, "cboTimeTypeID", "");
     if (sParam.bIsNotNullOrEmpty())
       sClause = sClause.gsClauseAnd("ht.TimeTypeID=" + DataTypeFunctions.glCInt(sParam));

     sParam = XmlFunctions.gsGetXMLText(sParams, "txtActivityID", "");
     if (sParam.bIsNotNullOrEmpty())
       sClause = sClause.gsClauseAnd("ht.ActivityID=" + DataTypeFunctions.glCInt(sParam));

     sParam = XmlFunctions.gsGetXMLText(sParams, "txtSupportCaseID", "");
     if (sParam.bIsNotNullOrEmpty())
       sClause = sClause.gsClauseAnd("sc.CaseID=" + DataTypeFunctions.glCInt(sParam));

     sParam = XmlFunctions.gsGetXMLText(sParams, "txtCaseState", "");
     if (sParam.bIsNotNullOrEmpty())
       sClause = sClause.gsClauseAnd("sc.CaseState=" + DataTypeFunctions.glCInt(sParam));

     // The permission clauses for support cases and for resources are ANDed on last, after all the
     // user filters.
     string sPerm = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SupportCases", "");
     sClause = sClause.gsClauseAnd(sPerm);

     sPerm = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Resources", "");     
     sClause = sClause.gsClauseAnd(sPerm);

      return sClause;
    }
    private string msGetTables()
    {
      // The INNER JOIN keeps only time entries whose RecordID matches a support case. The time
      // type, activity, resource and address joins are LEFT joins, so missing lookups leave those
      // columns null instead of dropping the entry.
      StringBuilder sTables = new StringBuilder("tdSupportCases sc");
      sTables.Append(" INNER JOIN tdHiringTimes ht on sc.CaseID= ht.RecordID");
      sTables.Append(" LEFT JOIN tdHiringTimeTypes htt ON htt.TimeTypeID=ht.TimeTypeID");
      sTables.Append(" LEFT JOIN tdProjectActivities ON tdProjectActivities.ProjectActivityID=ht.ActivityID");
      sTables.Append(" LEFT JOIN tdResources r ON r.ResourceID=ht.ResourceID");     
      sTables.Append(" LEFT JOIN tdAddresses a ON a.AddressID=sc.AddressID");     
      return sTables.ToString();
    }
    #endregion
  }
}
