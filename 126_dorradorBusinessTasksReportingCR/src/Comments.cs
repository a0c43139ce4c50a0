/*
 * Builds a paged report of support-case comments, showing case number and description, address
 * number, address and contact matchcodes, creation and change dates, and the comment text. The
 * header lists eight columns in the same order as the eight fields the body selects. The body and
 * the page count both use msGetTables and msGetClause, so the number of pages always matches the
 * rows the body can return. The user's sort choice from cboOrder is checked item by item against a
 * pattern before it reaches the query, and a failed check leaves the list without a requested
 * order.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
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
  /// List comments added to support cases
  /// Liste der in Supportanfragen abgelegten Kommentare
  /// </summary>
  public class Comments : IRptInterface
  {
    string IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      return Dictionary.gsTranslate(oClientInfo, "Supportfall Kommentare");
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
      // Each column here lines up by position with a field in grsGetRptBody, so adding or moving a
      // field means changing both places.
      clsRptHeader rh = new clsRptHeader();
      rh.gAddItem("100", "Supportfallnr", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("200", "Supportfall Bezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft);

      rh.gAddItem("90", "Adressnr", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("200", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("200", "Ansprechpartner", PublicEnums.wfEnumAligns.wfAlignLeft);

      rh.gAddItem("100", "Datum", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("100", "Letzte Änderung", PublicEnums.wfEnumAligns.wfAlignLeft);
      rh.gAddItem("*", "Kommentar", PublicEnums.wfEnumAligns.wfAlignLeft);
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
      // This is the same reporting page size that glGetRptPageCount divides by, so page numbers
      // mean the same rows in both methods.
      int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
      string sFields = "";
      string sClause = "";
      string sOrderColumns = "";

      // If msGetOrderColumns returns an empty string, no order columns are passed to the paging
      // call.
      sOrderColumns = msGetOrderColumns(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
      sFields = "sc.CaseNumber, sc.CaseDesc "; 
      // Both joined tables have a Matchcode column, and the alias picks the source: a. fills the
      // short-name column and c. fills the contact column.
      sFields += ", a.AddressNumber, a.Matchcode, c.Matchcode";
      sFields += ", scc.CreationDate, scc.ChangeDate, CommentText";

      sClause = msGetTables();

      Recordset rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sClause, msGetClause(oClientInfo, sParams), "", sOrderColumns);

      return rs;
    }

    clsRptFooter IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      return null;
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
      int lPageSize;
      long lRecordCount;

      // The count uses the same FROM text and WHERE clause as the body, so it counts exactly the
      // rows the body pages through.
      lRecordCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams));
      if (lRecordCount > 0)
      {
        lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
        // This is integer ceiling division. With 250 records and a page size of 100 it gives 249 /
        // 100 + 1 = 3, and with exactly 200 it gives 2. Convert.ToInt32 narrows the long count
        // back to the interface's int.
        return Convert.ToInt32((lRecordCount - 1) / lPageSize + 1);
      }
      else
        return 0;
    }

    private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
    {
      string sClause = "";
      string sFilterMap = "";

      // Each entry pairs a parameter name in sParams with a condition template. The upper date
      // bound casts CreationDate to Date, so comments made later on the end day still match, while
      // the lower bound compares the full timestamp.
      sFilterMap = "txtDateFrom: scc.CreationDate >=$Date$; txtDateTo: CAST(scc.CreationDate as Date) <=$Date$; ";
      sFilterMap += "txtSupportCaseFromExt: sc.CaseNumber >='$1';txtSupportCaseToExt: sc.CaseNumber <='$1';";      
      sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilterMap, sParams));
      return sClause;
    }

    /// <summary>
    /// Each comma-separated order item must be a column name, optionally dotted as in
    /// "sc.CaseNumber", or a column number, optionally followed by ASC or DESC. For example
    /// "sc.CaseNumber DESC, 2" matches, but "a.Matchcode + 1" does not.
    /// </summary>
    private static readonly Regex moOrderItem = new Regex(@"^\s*([A-Za-z_]\w*(\.[A-Za-z_]\w*)*|\d+)(\s+(ASC|DESC))?\s*$", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);

    private string msGetOrderColumns(string sOrder)
    {
      if (string.IsNullOrEmpty(sOrder))
        return "";
      // The check is all or nothing: one item that fails discards the whole order, and when every
      // item passes, the input string is returned unchanged.
      foreach (string sItem in sOrder.Split(','))
      {
        if (!moOrderItem.IsMatch(sItem))
          return "";
      }
      return sOrder;
    }

    private string msGetTables()
    {
      // Comments are the base table, and every other table is LEFT JOINed. A comment with no
      // address, contact or case still appears, with those columns null.
      string sTables = "tdSupportCaseComments scc";
      sTables += " LEFT JOIN tdAddresses a on a.AddressID = scc.AddressID ";
      sTables += " LEFT JOIN tdContacts c ON c.ContactID=scc.ContactID ";
      sTables += " LEFT JOIN tdSupportCases sc ON sc.CaseID=scc.CaseID ";
      return sTables;
    }

  }
}
