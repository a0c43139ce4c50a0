/*
 * Lists commission rates from tdCommissions grouped either by product group when cboViewBy is "0"
 * or by customer group for any other value, with the other group shown on each row. The view
 * switch is read separately in the header, the body and the group-title lookup, so all of them
 * must interpret it the same way. A row whose group is '*' is treated as the default rate: its
 * entity column becomes NULL and its description shows the translated "Standard". The body fetches
 * one page, and the page count counts tdCommissions under the same msGetClause filter.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Convert = System.Convert;
using wfPublic = dorrador.Sys.Data.PublicEnums;
using wfInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


namespace dorrador.BusinessTasks.Reporting.SalesBasics
{

  public class Commissions : IRptInterface
  {
	  #region IRptInterface Implementation
    string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
    {
      // Provisionsgruppensatzliste
      return Dictionary.gsTranslate(oClientInfo, "Provisionsgruppensatzliste");
    }

    string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfInterface.wfEnumRptInfoStrings nInfoString)
		{

      string functionReturnValue = "";
      // Only the group title is produced; every other info kind returns an empty string.
      if (nInfoString == wfInterface.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
      {
        string sGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
        string sDisplayString;
        Recordset rs;
        // In view "0" the group value is a product group, otherwise a customer group, matching the
        // RptGroup column the body selects first.
        if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
		      rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdCommissions.ProductGroup as GroupID,tdProductGroups.ProductGroupDesc as GroupDesc", "tdCommissions,tdProductGroups",
            "tdCommissions.ProductGroup=tdProductGroups.ProductGroupName AND tdCommissions.ProductGroup=" + sGroupValue.gs2Sql());
        else
          rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdCommissions.CustomerGroup as GroupID,tdCustomerGroups.CustomerGroupDesc as GroupDesc", "tdCommissions,tdCustomerGroups",
            "tdCommissions.CustomerGroup=tdCustomerGroups.CustomerGroupName AND tdCommissions.CustomerGroup=" + sGroupValue.gs2Sql());
        // A group with no matching description row, such as the '*' default, falls back to the
        // translated "Standard".
        if (!rs.EOF)
        {
          sDisplayString = rs.get_Fields("GroupID").sValue;
          sDisplayString = sDisplayString + " - " + rs.get_Fields("GroupDesc").sValue;
          rs.Close();
        }
        else     
          sDisplayString = Dictionary.gsTranslate(oClientInfo, "Standard");

        functionReturnValue = sDisplayString;
      }
      return functionReturnValue;
		}


    clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
    {
      clsRptHeader oRptHeader = new();

      // View "0" groups by product group, so the column shown on each row is the customer group,
      // and the reverse in the other view.
      if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")		
	      oRptHeader.gAddItem("100", "Kundengruppe", wfInterface.wfEnumAligns.wfAlignLeft);
      else
        oRptHeader.gAddItem("100", "Artikelgruppe", wfInterface.wfEnumAligns.wfAlignLeft);
	    oRptHeader.gAddItem("*", "Bezeichnung", wfInterface.wfEnumAligns.wfAlignLeft);
      oRptHeader.gAddItem("120", "Provisionssatz");

      oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
      return oRptHeader;
    }

    Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sFields;
			string sTables;
			string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));

			// The first column carries the grouping value; the next two map '*' to NULL so the
			// default row gets no entity value, and the description CASE shows "Standard" for it.
			if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
				sFields = "tdCommissions.ProductGroup as RptGroupProductGroup, " +
				          "CASE tdCommissions.CustomerGroup WHEN '*' then NULL ELSE tdCommissions.CustomerGroup END as EntityCustomerGroups, " +					          
				          "CASE tdCommissions.CustomerGroup WHEN '*' then NULL ELSE tdCommissions.CustomerGroup END as CustomerGroups, " +
                  "CASE tdCommissions.CustomerGroup WHEN '*' then " + Dictionary.gsTranslate(oClientInfo, "Standard").gs2Sql() 
                  + " ELSE tdCustomerGroups.CustomerGroupDesc END as CustomerGroupDesc, tdCommissions.CommissionRate";
			else
        sFields = "tdCommissions.CustomerGroup as RptGroupCustomerGroup, " +
			            "CASE tdCommissions.ProductGroup WHEN '*' then NULL ELSE tdCommissions.ProductGroup END as EntityProductGroups, " +					          
			            "CASE tdCommissions.ProductGroup WHEN '*' then NULL ELSE tdCommissions.ProductGroup END as ProductGroups, " +
                  "CASE tdCommissions.ProductGroup WHEN '*' then " + Dictionary.gsTranslate(oClientInfo, "Standard").gs2Sql() 
                  + " ELSE tdProductGroups.ProductGroupDesc END as ProductGroupDesc, tdCommissions.CommissionRate";

			// The LEFT JOIN keeps rows whose group has no match in the group table, which includes
			// the '*' rows that the CASE expressions relabel.
			if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
				sTables = "tdCommissions LEFT JOIN tdCustomerGroups ON tdCommissions.CustomerGroup = tdCustomerGroups.CustomerGroupName";
			else
				sTables = "tdCommissions LEFT JOIN tdProductGroups ON tdCommissions.ProductGroup = tdProductGroups.ProductGroupName";

			string sWhere = msGetClause(oClientInfo, sParams);
		
		  string sSql = "SELECT " + sFields + " FROM " + sTables;
			if (sWhere.bIsNotNullOrEmpty())
        sSql += " WHERE " + sWhere;

			string sOrderBy;
			// Sorting always starts with the grouping column so rows of one group stay together;
			// the trailing comma is left for the optional second key.
			if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
				sOrderBy = "tdCommissions.ProductGroup, ";
			else
				sOrderBy = "tdCommissions.CustomerGroup, ";
			
			// Values other than 0, 1 and 2 add no second key.
			switch (XmlFunctions.gsGetXMLText(sParams, "cboOrderBy"))
			{
				case "0":		// Gruppe
				{
					if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
						sOrderBy += "tdCommissions.CustomerGroup";
					else
						sOrderBy += "tdCommissions.ProductGroup";
					break;
				}
				case "1":		// Bezeichnung
				{
					if (XmlFunctions.gsGetXMLText(sParams, "cboViewBy") == "0")
						sOrderBy += "tdCustomerGroups.CustomerGroupDesc";
					else
						sOrderBy += "tdProductGroups.ProductGroupDesc";
					break;
				}
				case "2":		// Provisionssatz
				{
					sOrderBy += "tdCommissions.CommissionRate";
					break;
				}
			}

			// Removes the leftover ", " when no second key was added: view "1" with cboOrderBy "5"
			// leaves "tdCommissions.CustomerGroup, ", which becomes "tdCommissions.CustomerGroup".
			sSql += " ORDER BY " + sOrderBy.TrimEnd(' ', ',');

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
	  
				sTables = "tdCommissions";

      sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));
      // The count runs on tdCommissions alone with the same filter; 40 rows at a page size of 20
      // gives (39 / 20) + 1 = 2 pages, and zero rows give 0.
      int lRecCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams));

      if (lRecCount > 0)
      {
        int lPageCount = 1;
        lPageCount = ((lRecCount - 1) / Convert.ToInt32(sPageSize)) + 1;
        return lPageCount;
      }

      return 0;
    }
    #endregion IRptInterface Implementation


    #region Privat methods
    private string msGetClause(ClientInfo oClientInfo, string sParams)
    {
      string sReportClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
      // ANDs an exact match on the commission group chosen in cboCommissionGroup onto the caller's
      // FilterClause.
      string sAddClause = "cboCommissionGroup:tdCommissions.CommissionGroup='$1';";
      sReportClause = DataTools.gsClauseAnd(sReportClause, XmlFunctions.gsBuildClauseFromXML(sAddClause, sParams));
      return sReportClause;
    }
    #endregion Privat methods
  }
}
