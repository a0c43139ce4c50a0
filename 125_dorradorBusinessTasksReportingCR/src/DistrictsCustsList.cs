/*
 * Produces a paged list of customers grouped by sales district, with number, matchcode and address
 * columns. grsGetRptBody joins customers to their address and district and exposes the district ID
 * as RptGroupSalesDistrictID. It always sorts by district description first, so each district's
 * rows stay together. gsGetRptInfoString turns such a group value back into the district
 * description. glGetRptPageCount counts over the same joins and the same msGetClause text, so the
 * page count fits the body; no footers are produced.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
  public class DistrictsCustsList : IRptInterface
  {
    public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      //Beschreibung für die Überschrift auf der Druckvorbereitungsseite zurückgeben
      string sRptCaption;

      // Kopfzeilenbeschreibungen zurückgeben
      sRptCaption = Dictionary.gsTranslate(oClientInfo, "Gebiets-/Kundenliste");
      return sRptCaption;
    }
    public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
    {
      //Gruppen- oder Gesamtsummen anzeigen
      if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
      {
        Recordset rs;
        // RptGroupValue is read as an integer district ID. The title is the $EntitySalesDistricts$
        // marker followed by that district's description, and any other info string kind yields an
        // empty string.
        var sSql = "SELECT SalesDistrictDesc FROM tdSalesDistricts WHERE SalesDistrictID=" +
                   DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
        rs= DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        var sSalesDistrictDesc = rs.get_Fields("SalesDistrictDesc").sValue;
        return "$EntitySalesDistricts$" + sSalesDistrictDesc;
      }
      return "";
    }
    public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oHeader;

      // Spaltentitel für jede Spalte sind notwendig
      oHeader = new clsRptHeader();
      // The six columns follow the body's columns after the group and entity ID: number,
      // matchcode, country, postal code, city, street.
      oHeader.gAddItem("60", "Nummer");
      oHeader.gAddItem("180", "Kurzbezeichnung");
      oHeader.gAddItem("40", "Land");
      oHeader.gAddItem("70", "PLZ");
      oHeader.gAddItem("140", "Ort");
      oHeader.gAddItem("*", "Strasse");

      // Abresstabelle immer übersetzen
      oHeader.gbTranslateDescriptions(oClientInfo);

      return oHeader;
    }
    public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
    {
      Recordset rs;
      var sSql = "";
      string sOrder;
      string sClause;
      var iSelSize = System.Convert.ToString(Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

      sSql = "SELECT tdCustomers.SalesDistrictID AS RptGroupSalesDistrictID, tdCustomers.CustomerID AS EntityCustomers, ";
      sSql = sSql + "tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdAddresses.Country, tdAddresses.PostalCode, ";
      sSql = sSql + "tdAddresses.City, tdAddresses.Street ";
      // Both inner joins drop customers without a matching address or without an existing
      // district, whatever the filters say.
      sSql = sSql + "FROM (tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID) ";
      sSql = sSql + "INNER JOIN tdSalesDistricts ON tdCustomers.SalesDistrictID = tdSalesDistricts.SalesDistrictID ";
      sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
      // Only word characters, dots, whitespace, commas and square brackets pass; anything else
      // empties the user order.
      if (sOrder != null && !Regex.IsMatch(sOrder, @"^[\w\.\s,\[\]]*$")) sOrder = "";
      sClause = msGetClause(oClientInfo, sParams);
      if (sClause.bIsNotNullOrEmpty()) sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);
      // The district sort always comes first, and any user order is appended after it. For
      // example, cboOrder "tdAddresses.City" gives ORDER BY tdSalesDistricts.SalesDistrictDesc,
      // tdAddresses.City.
      sSql = sSql + " ORDER BY tdSalesDistricts.SalesDistrictDesc" + (sOrder.Trim().bIsNotNullOrEmpty() ? ", " + sOrder : "");

      //'Recordset selektieren
      rs= DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, System.Convert.ToInt32(iSelSize), sSql);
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

      // Gesamtanzahl der Datensätze ermitteln
      sSql = "";
      sSql = sSql + "SELECT Count(tdCustomers.AddressID) AS Anzahl ";
      sSql = sSql + "FROM (tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID) ";
      sSql = sSql + "INNER JOIN tdSalesDistricts ON tdCustomers.SalesDistrictID = tdSalesDistricts.SalesDistrictID ";
      Recordset rs;
      var sClause = msGetClause(oClientInfo, sParams);
      if (sClause.bIsNotNullOrEmpty()) sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);
      rs= DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
      lRecords= rs.get_Fields("Anzahl").lValue;

      // Pageanzahl ermitteln
      if (lRecords > 0)
      {
        lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
        // This is the same ceiling division as in the other list: 21 customers at 20 per page give
        // (21 - 1) / 20 + 1 = 2 pages.
        return ((lRecords - 1) / lPageSize + 1);
      }
      else
        return 0;
    }
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
      // Kundengruppe durch "%" erweitert (Untergruppen)
      string sClause;

      // reset
      sClause = "";

      // eindeutige Clauses aus den Parametern erzeugen u. hinzufügen
      var sWhereText = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'";
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sWhereText, sParams));

      //'Filter zusammensetzen, falls leer alle Adressen nehmen, für die es ein Gebiet gibt, um alle anzuzeigen
      var sSalesDistrictID = XmlFunctions.gsGetXMLText(sParams, "cboSalesDistrictID", "");
      // With no district chosen, all customers that have any district are taken. A chosen district
      // is converted with glCInt and matched exactly.
      if (sSalesDistrictID.bIsNullOrEmpty())
        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.SalesDistrictID IS NOT NULL");
      else
        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.SalesDistrictID=" + DataTypeFunctions.glCInt(sSalesDistrictID));
      var sGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
      string sGroupTree;
      // Without chkSubGroups the group must match exactly. With it, the group's CustomerGroupTree
      // is looked up and every group whose tree starts with that value is included; for example,
      // tree "A" also takes groups with "AB" or "AC". If the group has no tree value, the filter
      // falls back to the exact match.
      if (sGroup.bIsNotNullOrEmpty())
      {
        if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
          sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sGroup.gs2Sql());
        else
        {
          sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups",
            "CustomerGroupName=" + sGroup.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
          if (sGroupTree.bIsNotNullOrEmpty())
            sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree + "%").gs2Sql() + ")");
          else
            sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sGroup.gs2Sql());
        }
      }

      // Dynamischer Filterclause
      sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));

      return sClause;
    }
  }
}
