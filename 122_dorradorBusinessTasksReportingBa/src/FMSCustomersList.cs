/*
 * Builds a paged customer report for the reporting interface: a caption, a fixed header of 19
 * columns, a page count and one recordset per page. glGetRptPageCount and grsGetRptBody both turn
 * the XML in sParams into a WHERE clause through msGetClause, and both add the SalesTax=-1
 * condition, so the count and the pages cover the same rows. msGetClause puts together ready-made
 * filter clauses, a customer group filter with optional sub-groups, range and list filters, an
 * active/inactive choice and the entity permission clause. No state is kept between calls, and the
 * footers and info string are empty.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
	/// <summary>
	/// Debitorenliste
	/// </summary>
	public class FMSCustomersList : wfIRptInterface.IRptInterface
	{
		//==  wfIRptInterface.PageCount  =====================================
		/// <summary>
		///  Debitorenliste
		/// </summary>
		/// <param name="sInfoText"> Info für Exportdatei</param>
		public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{	
			int lCount = 0;			

			//Anzahl der Datensätze abfragen
			lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdCustomers INNER JOIN tdAddresses ON tdAddresses.AddressID = tdCustomers.AddressID INNER JOIN tdCustomerGroups ON tdCustomerGroups.CustomerGroupName = tdCustomers.CustomerGroup INNER JOIN tdTaxBusinessPartners ON tdTaxBusinessPartners.TaxID = tdCustomers.Taxation ", Sys.Data.DataTools.gsClauseAnd(msGetClause(oClientInfo, sParams), "tdTaxBusinessPartners.SalesTax=-1"), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Pages are rounded up: 45 matching rows with a page size of 20 give (45 - 1) / 20 + 1
			// = 3, and exactly 40 rows give 39 / 20 + 1 = 2. The count joins addresses, customer
			// groups and tax partners so that clause terms such as tdAddresses.Country and
			// tdTaxBusinessPartners.SalesTax can be resolved.
			if(lCount > 0)
			{
				int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				return ((lCount - 1) / lPageSize + 1);
			}
			else
				return 0;
		}

		//==  wfIRptInterface.glRptFooter  =====================================
		public wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// There is no report footer, and sRepeatParam is left as the caller passed it.
			return null;
		}

		//==  wfIRptInterface.RptGroupFooter  =====================================
		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// There are no group footers.
			return null;
		}

		//==  wfIRptInterface.RptHeader  =====================================
		public wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader rptHeader = new wfIRptInterface.clsRptHeader();
			
			// The 19 items match, in order, the fields after EntityCustomers that grsGetRptBody
			// selects. A column added or moved here must be added or moved there in the same
			// position. Widths are strings, with "*" used for the short name column.
			rptHeader.gAddItem("65", "Kundennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("200", "Zusatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("40", "Land", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("40", "PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("100", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("160", "Kundengruppe", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("60", "Kreditlimit", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);		
			rptHeader.gAddItem("160", "Steuergebiet", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("50", "EU-Land", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("120", "EU-USt ID", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("140", "EU-Dreiecksgeschäfte", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);	
			rptHeader.gAddItem("100", "Erlöscode", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("100", "Sammelkonto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("40", "Inaktiv", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);		
			rptHeader.gAddItem("100", "Kostenstelle", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("100", "Kostenträger", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("100", "Datev-Ktonr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);		
			rptHeader.gAddItem("120", "Betriebsstätte", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);	
			
			return rptHeader;
		}

		//==  wfIRptInterface.RptBody  =====================================
		/// <summary>Datenfüllung des RecordSets mit Debitorendaten</summary>
		public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			Sys.Data.Recordset rsDataSource;
			string sClause = "";
			// Customer number gives the order that grsGetRptBody uses for paging.
			string sOrder = "tdCustomers.CustomerNumber";
			string sFields, sTables;
			int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sClause = msGetClause(oClientInfo, sParams);
			// This is the same extra condition that glGetRptPageCount adds. If only one of the two
			// is changed, the page count and the pages stop matching.
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "tdTaxBusinessPartners.SalesTax=-1");
			// Felder
			sFields = "tdCustomers.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdCustomers.MatchcodeAdd, "+
			"tdAddresses.Country, tdAddresses.PostalCode, tdAddresses.City, tdCustomerGroups.CustomerGroupDesc, tdCustomers.CreditLimit, "+
			"tdTaxBusinessPartners.TaxDesc, tdCustomers.TaxEUCountry, tdCustomers.EUVATNumber, "+
			//Debitor mit Dreiecksgeschäft
			"(SELECT 'x' FROM tdCustomers A WHERE  A.CustomerId =tdCustomers.CustomerId AND " +
			"A.EUTriangularTrade =-1) AS CustomerEUTreeangleTrades,"+
			//Debitor ist Inaktiv
			"tdRevenueCodesAddr.RevenueCodeDesc, tdGroupAccounts.GroupAccountDesc ,(SELECT 'x' FROM tdCustomers B WHERE B.CustomerId = "+
			"tdCustomers.CustomerId AND B.InActive =-1) AS CustomerIsActive, tdCostCenter.CostCenterDesc,"+
			"tdCostObjectives.CostObjectiveDesc,tdCustomers.DatevAccount, tdCustomers.Division ";
			// Tabellen
			sTables = "tdCustomers INNER JOIN tdAddresses ON tdAddresses.AddressID = tdCustomers.AddressID INNER JOIN tdCustomerGroups ON "+
			"tdCustomerGroups.CustomerGroupName = tdCustomers.CustomerGroup INNER JOIN tdTaxBusinessPartners ON tdTaxBusinessPartners.TaxID "+
			"= tdCustomers.Taxation LEFT OUTER JOIN tdRevenueCodesAddr ON tdRevenueCodesAddr.RevenueCode= tdCustomers.RevenueCode LEFT OUTER "+
			"JOIN tdGroupAccounts ON tdGroupAccounts.GroupAccountName = tdCustomers.GroupAccount LEFT OUTER JOIN tdCostCenter ON "+
			"tdCostCenter.CostCenterID=tdCustomers.CostCenter LEFT OUTER JOIN tdCostObjectives ON tdCostObjectives.CostObjectiveID="+
			"tdCustomers.CostObjective ";
			// The two correlated subselects yield 'x' when the customer's EUTriangularTrade or
			// InActive flag is -1 and NULL otherwise. CustomerIsActive is therefore marked for
			// inactive customers, which fits the Inaktiv header. The four LEFT OUTER JOINs keep
			// customers that have no revenue code, group account, cost center or cost objective,
			// with NULL descriptions.
			rsDataSource = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			return rsDataSource;
		}

		//==  wfIRptInterface.RptCaption  =====================================
		
		public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			// The caption is looked up through Dictionary.gsTranslate for oClientInfo.
			return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Debitorenliste");
		}

		//==  wfIRptInterface.glRptInfoString  =====================================
		public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{

			return "";

		}

		/// <summary>
		/// Holt das gesamte SQL-Where Statement
		/// </summary>
		private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string strWhere;
			string sClause = "";

			// FilterClause and AttributeClause are read from sParams as ready SQL and are combined
			// first. A missing element falls back to the empty default.
			sClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams,"FilterClause","");
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause,Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

			//Filtern nach csParams
			strWhere = "txtCustomerNoFromExt: tdCustomers.CustomerNumber >='$1';txtCustomerNoToExt: tdCustomers.CustomerNumber <='$1';" 
				+ "cboTaxArea: tdCustomers.Taxation =$1;cboCountry: tdAddresses.Country ='$1';cboEUCountry: tdCustomers.TaxEUCountry ='$1';" 
				+ "cboRevenueCode: tdCustomers.RevenueCode =$1;";

			string sCustomerGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			// With no customer group selected, no group condition is added.
			if (sCustomerGroup.bIsNotNullOrEmpty())
			{
				// With the sub-group checkbox empty, only the exact group name is matched.
				if(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCustomerSubGroups", "").bIsNullOrEmpty())
				{
					sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sCustomerGroup.gs2Sql());
				}
				else
				{
					// The selected group's CustomerGroupTree value is read so that the condition
					// can cover its whole subtree.
					string CustomerGroupTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql());
					if (CustomerGroupTree.bIsNotNullOrEmpty())
					{
						// Prefix match: a tree value of "0103" selects the groups whose tree is
						// "0103", "010305" and so on.
						sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (CustomerGroupTree + "%").gs2Sql() + ")");
					}
					else
					{
						// If the group has no tree value, the filter falls back to an exact match
						// on its name.
						sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sCustomerGroup.gs2Sql());
					}
				}
			}

			// Each entry of strWhere is a parameter name, a colon and an SQL fragment with a $1
			// placeholder, and entries are separated by semicolons. The string is passed together
			// with sParams to gsBuildClauseFromXML.
			sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(strWhere, sParams));

			int lShowInActive = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboShowInActive", ""));
		
			// A value of 1 keeps only active customers (InActive=0) and 2 keeps only inactive ones
			// (-1). Any other value adds no condition, so both kinds are listed.
			switch(lShowInActive)
			{
				case 1:
					sClause = sClause.gsClauseAnd("tdCustomers.InActive=0");
					break;
				case 2:
					sClause = sClause.gsClauseAnd("tdCustomers.InActive=-1");
					break;
			}		
			
			// Berechtigung
			string sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
			// The permission clause is added last and only when it is not empty.
			if (sPermissionClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);

			return sClause;
		}
	}
}
