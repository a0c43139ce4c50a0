/*
 * Produces a paged report of the sales contacts of one address, filtered by values read from the
 * XML parameter string sParams. The caption and the group title look up address matchcodes, and
 * the header defines eight translated columns. The body and the page count use the same joined
 * FROM text and the same WHERE text from msGetClause, so the page count fits the body rows. Body
 * rows are changed in place: lookup descriptions are translated and user initials are swapped for
 * user descriptions. Neither footer is produced.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
  public class ContactsAddressList : IRptInterface
  { 
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      //Beschreibung für die Überschrift auf der Druckvorbereitungsseite zurückgeben
      string sRptCaption;
      // txtAddressID goes through glCInt before it enters the condition, so only an integer
      // reaches the SQL text; the caption then shows the external number txtAddressIDExt followed
      // by that matchcode.
      var lAddressID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtAddressID"));
      var sMatchcode = DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdAddresses",
        "AddressID=" + lAddressID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

      // Kopfzeilenbeschreibungen zurückgeben
      sRptCaption = Dictionary.gsTranslate(oClientInfo, "Kontaktliste zu Adresse") + " " +
                    XmlFunctions.gsGetXMLText(sParams, "txtAddressIDExt") + " - " + sMatchcode;
      return sRptCaption;
    }

    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      //Gruppen- oder Gesamtsummen anzeigen
      if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
      {
        Recordset rs;
        // The group value arrives as text in RptGroupValue and is turned into an integer address
        // ID. The Matchcode of the returned row is prefixed with the $EntityAddresses$ marker, and
        // any other info string kind yields an empty string.
        var sSql = "SELECT Matchcode FROM tdAddresses WHERE AddressID=" +
                   DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
        rs= DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        var sMatchcode = rs.get_Fields("Matchcode").sValue;
        return "$EntityAddresses$" + sMatchcode;
      }

      return "";
    }

    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      //Rpt-Header Objekt zurückgeben
      clsRptHeader oHeader;

      // Spaltentitel für jede Spalte sind notwendig
      oHeader= new clsRptHeader();
      // Widths are passed as text, and the description column gets "*" instead of a number.
      oHeader.gAddItem("110", "Datum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft, "", 2048);
      oHeader.gAddItem("*", "Beschreibung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);
      oHeader.gAddItem("100", "Ansprechpartner", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);
      oHeader.gAddItem("100", "Benutzer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);
      oHeader.gAddItem("100", "Art", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);
      oHeader.gAddItem("100", "Thema", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);
      oHeader.gAddItem("100", "Ergebnis", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);
      oHeader.gAddItem("200", "Text", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfALeft);

      // Spaltenbeschreibungen übersetzen
      oHeader.gbTranslateDescriptions(oClientInfo);

      return oHeader;
    }
    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      Recordset rs;
      var sSql = "";
      string sOrder;
      string sClause;
      // The reporting page size is turned into text here and back into an integer when the page is
      // fetched. glGetRptPageCount reads the same setting, so both agree on where pages break.
      var iSelSize = System.Convert.ToString(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

      //'Daten selektieren

      sSql = "SELECT ";
      sSql = sSql + "tdSalesContacts.ContactDate, ";
      sSql = sSql + "tdSalesContacts.ContactID AS EntitySalesContacts, ";
      sSql = sSql + "tdSalesContacts.ContactDesc, ";
      sSql = sSql + "tdContacts.Matchcode AS ContactPartner, ";
      sSql = sSql + "tdSalesContacts.UserName, ";

      sSql = sSql + "tdSalesContactTypes.TypeDesc, ";
      sSql = sSql + "tdSalesContactTopics.TopicDesc, ";
      sSql = sSql + "tdSalesContactResults.ResultDesc, ";
      sSql = sSql + "tdSalesContacts.ContactDescText ";

      sSql = sSql + "FROM ";
      // The nested join reads as tdAddresses INNER JOIN (tdSalesContacts LEFT JOIN
      // tdSalesContactTypes ON ...) ON AddressID, because the second ON belongs to the inner join.
      // Only contacts with an address appear, while a missing type, partner, topic or result
      // leaves that column null. glGetRptPageCount repeats this FROM text, so both must be changed
      // together.
      sSql = sSql + "tdAddresses INNER JOIN tdSalesContacts ";
      sSql = sSql + "LEFT OUTER JOIN tdSalesContactTypes ON tdSalesContacts.ContactType = tdSalesContactTypes.TypeID ON tdAddresses.AddressID = tdSalesContacts.AddressID ";
      sSql = sSql + "LEFT OUTER JOIN tdContacts ON tdSalesContacts.ContactPartner = tdContacts.ContactID ";
      sSql = sSql + "LEFT OUTER JOIN tdSalesContactTopics ON tdSalesContacts.ContactTopic = tdSalesContactTopics.TopicID ";
      sSql = sSql + "LEFT OUTER JOIN tdSalesContactResults ON tdSalesContacts.ContactResult = tdSalesContactResults.ResultID ";


      sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
      // cboOrder is kept only if it holds word characters, dots, whitespace, commas and square
      // brackets, e.g. "tdSalesContacts.ContactDate DESC, [TopicDesc]". Anything else, such as a
      // quote or semicolon, empties it, and no ORDER BY is added.
      if (sOrder != null && !Regex.IsMatch(sOrder, @"^[\w\.\s,\[\]]*$")) sOrder = "";
      sClause = msGetClause(oClientInfo, sParams);
      if (sClause.bIsNotNullOrEmpty()) sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);
      if (sOrder.Trim().bIsNotNullOrEmpty()) sSql = sSql + " ORDER BY " + sOrder;

      //'Recordset selektieren
      rs= DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, System.Convert.ToInt32(iSelSize), sSql);

      //'Datensätze durchgehen und lookups ersetzen
      while (!rs.EOF)
      {
        // Each row of the fetched page is rewritten before return: type, topic and result
        // descriptions are translated into the user's language. UserName holds initials and is
        // replaced by UserDesc from tsUsers, with one lookup per row. After the loop the recordset
        // stands at EOF when it is returned.
        rs.get_Item("TypeDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, rs.get_Item("TypeDesc").sValue);
        rs.get_Item("TopicDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, rs.get_Item("TopicDesc").sValue);
        rs.get_Item("ResultDesc").Value = Dictionary.gsTranslateUserLanguage(oClientInfo, rs.get_Item("ResultDesc").sValue);
        rs.get_Item("UserName").Value = DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", "UserInitials=" + DataTools.gsStr2Sql(rs.get_Item("UserName").sValue), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        rs.MoveNext();
      }

      return rs;
    }
    public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
    {
      return null;
    }

    public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
    {
      return null;
    }
    public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
    {
      int lRecords;
      int lPageSize;
      string sSql;

      // Gesamtanzahl der Datensätze ermittlen

      sSql = "SELECT COUNT(dbo.tdAddresses.AddressID) AS Anzahl FROM tdAddresses INNER JOIN tdSalesContacts LEFT OUTER JOIN tdSalesContactTypes ON tdSalesContacts.ContactType = tdSalesContactTypes.TypeID ON tdAddresses.AddressID = tdSalesContacts.AddressID LEFT OUTER JOIN tdContacts ON tdSalesContacts.ContactPartner = tdContacts.ContactID LEFT OUTER JOIN tdSalesContactTopics ON tdSalesContacts.ContactTopic = tdSalesContactTopics.TopicID LEFT OUTER JOIN tdSalesContactResults ON tdSalesContacts.ContactResult = tdSalesContactResults.ResultID";
      Recordset rs;
      var sClause = msGetClause(oClientInfo, sParams);
      if (sClause.bIsNotNullOrEmpty()) sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);
      rs= DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
      lRecords= rs.get_Fields("Anzahl").lValue;

      // Pageanzahl ermitteln

      if (lRecords > 0)
      {
        lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
        // This is ceiling division. With 45 records and page size 20, (45 - 1) / 20 + 1 = 3 pages;
        // with 40 records, 39 / 20 + 1 = 2. Zero records give zero pages without reading the page
        // size.
        return ((lRecords - 1) / lPageSize + 1);
      }
      else
        return 0;
    }
    /// <summary>
    /// Builds the WHERE text shared by grsGetRptBody and glGetRptPageCount by and-ing filters for
    /// address number, description range, date range, partner, type, topic, result and user. After
    /// those it adds the free FilterClause and finally the entity permission clause for
    /// SalesContacts.
    /// </summary>
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
      string sClause;
      var sWhereText = "";

      sClause = "";

      // eindeutige Clauses aus den Parametern erzeugen u. hinzufügen

      sWhereText = "txtAddressIDExt:tdAddresses.AddressNumber='$1'";
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sWhereText, sParams));

      sWhereText = "txtContactDescFrom:tdSalesContacts.ContactDesc>='$1';txtContactDescTo:tdSalesContacts.ContactDesc<='$1'";
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sWhereText, sParams));

      //'Die Datumsfilter extra aufbauen, damit das korrekte Datenbankformat angewendet wird

      string sDate;
      var sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtContactDateFrom");
      var sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtContactDateTo");
      // The dates skip the template so gsDate2Sql can format them for the database. The end date
      // is moved one day forward and compared with <, so for an end day D a contact at any time on
      // D still matches.
      if (DataTypeFunctions.IsDate(sDateFrom)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactDate >=" + DataTools.gsDate2Sql(sDateFrom));
      if (DataTypeFunctions.IsDate(sDateTo)) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactDate <" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDateTo).AddDays(1)));

      //'Nochmala als extra
      sDate = XmlFunctions.gsGetXMLText(sParams, "cboContactPartner");
      // Combo values are converted to integers with glCInt before insertion; only the user name
      // stays text and is quoted with gsStr2Sql.
      if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactPartner = " + DataTypeFunctions.glCInt(sDate));

      sDate = XmlFunctions.gsGetXMLText(sParams, "cboContactType");
      if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactType = " + DataTypeFunctions.glCInt(sDate));

      sDate = XmlFunctions.gsGetXMLText(sParams, "cboContactTopic");
      if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactTopic = " + DataTypeFunctions.glCInt(sDate));

      sDate = XmlFunctions.gsGetXMLText(sParams, "cboContactResult");
      if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.ContactResult = " + DataTypeFunctions.glCInt(sDate));

      sDate = XmlFunctions.gsGetXMLText(sParams, "cboUserName");
      if (sDate.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, "tdSalesContacts.UserName = " + DataTools.gsStr2Sql(sDate));

      // Dynamischer Filterclause
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "FilterClause"));

      // Datenbereich einbauen
      sClause = DataTools.gsClauseAnd(sClause, EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesContacts"));

      return sClause;
    }
  }
}
