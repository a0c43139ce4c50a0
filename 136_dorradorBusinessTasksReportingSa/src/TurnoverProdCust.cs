/*
 * Builds a sales-statistics report of quantity, turnover and gross revenue per customer, for one
 * product or for all products, through the IRptInterface methods. Body, footer and page count each
 * rebuild the WHERE clause with msGetClause and the currency factor with msGetCurrencyMultiplier,
 * so all three cover the same filtered rows. Without the SalesRevenue task permission, the revenue
 * columns are hidden. In that case a sort on SumRevenue also makes gsGetRptInfoString return a
 * message and glGetRptPageCount return 0 pages. Header and footer are built cell for cell so their
 * columns line up.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	/// <summary>
	/// Report Reporting.ClientReports.TurnoverProdCust
	/// </summary>
	public class TurnoverProdCust:IRptInterface
	{
		#region wfIClientReport Members
		/// <summary>
		/// The caption names the product when txtProduct gives a nonzero id. It then appends the
		/// currency and any rate information for the current period.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sCaption,sCurrency,sCRate;
			int lProductId;

			lProductId=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams,"txtProduct",""));

			if (lProductId !=0)
			{
				string sProduct;
				sProduct=Entities.gsGetEntityDesc(oClientInfo,"Products",lProductId,3);
				sCaption=StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Umsätze Artikel $1 nach Kunden "),"$1",sProduct, true);
			}
			else
			{
				sCaption=Dictionary.gsTranslate(oClientInfo,"Umsätze aller Artikel nach Kunden");
			}
		
			sCurrency=XmlFunctions.gsGetXMLText(sParams,"cboCurrency","");
			sCRate=Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency,0);			
			sCaption+=" (" + Dictionary.gsTranslate(oClientInfo,"in")+ " "+ sCurrency;
			if (sCRate.bIsNotNullOrEmpty()) sCaption+=" - " + Dictionary.gsTranslate(oClientInfo,"Kurs") +": " + sCRate;
			sCaption+=" )";
			return sCaption;
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sSortType;
			sSortType=XmlFunctions.gsGetXMLText(sParams,"cboOrder","");
			// Without the SalesRevenue permission, any sort starting with the ten characters
			// SumRevenue, such as "SumRevenue DESC", is refused with a translated message.
			// glGetRptPageCount applies the same test and returns 0.
			if (!Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue","")) 
			{
				if(StringFunctions.Left(sSortType,10)=="SumRevenue")
					return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
			}
			return "";
		}


		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			// nStyle stays 0 (visible), or becomes HideDesktop without the SalesRevenue
			// permission.
			wfIRptInterface.PublicEnums.wfEnumStyles nStyle=0;
			
			if (!Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue","")) 
				nStyle=PublicEnums.wfEnumStyles.HideDesktop;

			oHeader=new clsRptHeader();
			// There are twelve columns. Name, address and representative start hidden with
			// HideColumn.
			oHeader.gAddItem("100","Kundennummer",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",0);
			oHeader.gAddItem("*","Kurzbezeichnung",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",0);
			oHeader.gAddItem("100","Name",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			oHeader.gAddItem("150","Straße",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			oHeader.gAddItem("50","Land",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			oHeader.gAddItem("50","PLZ",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			oHeader.gAddItem("100","Ort",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			oHeader.gAddItem("150","Kunden-Vertreter",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			oHeader.gAddItem("100","Menge",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"",0);
			oHeader.gAddItem("100","Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"",0);
			oHeader.gAddItem("100","Roherlös",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"",(int)nStyle);
			// The styles are combined bitwise, so the percentage column always carries HideColumn
			// and also gets HideDesktop without the permission.
			oHeader.gAddItem("100","Roherlös %",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"", (int)nStyle|(int)wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn);
			
			oHeader.gbTranslateDescriptions(oClientInfo,"","*");
			return oHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsContent;
			string sSQL;

			// glGetRptPageCount divides by this same reporting page size.
			var lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			string sCurrencyMultiplier=msGetCurrencyMultiplier(oClientInfo,sParams);

			// Rows are grouped by CustomerID, so the default sort uses an aggregate,
			// MIN(CustomerNumber).
			string sOrder=XmlFunctions.gsGetXMLText(sParams,"cboOrder","MIN(CustomerNumber)");
			if (sOrder!=null && (sOrder.IndexOfAny(new char[]{';','\''})>=0 || sOrder.Contains("--") || sOrder.Contains("/*")))
				sOrder="MIN(CustomerNumber)";
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder="MIN(CustomerNumber)";
				
			// Each row is one customer, and MIN picks its number and address fields. ra is the
			// address of the customer's representative and supplies RAMatchcode. RevenuePercent is
			// NULL when turnover sums to 0. The leading EntityCustomers column comes before twelve
			// columns that match the header in order.
			sSQL = "SELECT tdStatSalesDetail.CustomerID AS EntityCustomers, "+
				"MIN(CustomerNumber),MIN(tdAddresses.Matchcode), "+ 
				"MIN(tdAddresses.Name1), MIN(tdAddresses.Street),MIN(tdAddresses.Country),MIN(tdAddresses.PostalCode),MIN(tdAddresses.City), "+
				"MIN(ra.Matchcode) AS RAMatchcode, "+
				"SUM(Quantity) AS SumQuantity, "+
				"CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, "+
				"CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, "+
				"CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent "+
				"FROM tdStatSalesDetail  "+
				"LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID  "+
				"LEFT JOIN tdAddresses ON tdCustomers.AddressID=tdAddresses.AddressID  "+
				"LEFT JOIN tdRepresentatives r ON tdCustomers.Representative=r.RepresentativeID  "+
				"LEFT JOIN tdAddresses ra ON r.AddressID=ra.AddressID "+
				"WHERE " + msGetClause(oClientInfo,sParams)+ 
				" GROUP BY tdStatSalesDetail.CustomerID ORDER BY " + 
				sOrder;

			// Only the requested page of customers is fetched.
			rsContent=DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);	
			return rsContent;
		}
		/// <summary>
		/// Totals are computed over all matching rows in one unpaged query. Representatives are not
		/// joined here. tdCustomers and tdAddresses stay joined because the clause can reference
		/// tdCustomers.CustomerGroup.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oResult;
			Recordset rsContent;
			string sSQL;

			string sCurrencyMultiplier=msGetCurrencyMultiplier(oClientInfo,sParams);

			sSQL = "SELECT SUM(Quantity) AS SumQuantity, "+
				"CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, "+
				"CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, "+
				"CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent "+
				"FROM tdStatSalesDetail " +              
				"LEFT JOIN tdCustomers ON "+
				"tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "+
				"LEFT JOIN tdAddresses ON "+
				"tdCustomers.AddressID=tdAddresses.AddressID  "+
				"WHERE " + msGetClause(oClientInfo,sParams);

			rsContent=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

			// A blank cell and the total label, then six blank cells, fill the eight text columns.
			// This puts the figures under the quantity, turnover and revenue columns.
			oResult=new clsRptFooter();
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem(Dictionary.gsTranslate(oClientInfo,"Gesamt"),wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			// The quantity total shows up to four decimals, while the money totals always show
			// two.
			oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("SumQuantity").cValue,"#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("SumTurnover").cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			if (Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue",""))
			{
				oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("SumRevenue").cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
				// The percentage is taken from the query's RevenuePercent over the totals, not
				// built from per-customer percentages.
				oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("RevenuePercent").cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			}

			return oResult;
		}
		/// <summary>
		/// Returns 0 pages for a SumRevenue sort without permission, matching the info message.
		/// Otherwise distinct customers are counted under the same clause. Example: 101 customers
		/// with page size 50 give (100/50)+1 = 3 pages.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			string sSortType;
			sSortType=XmlFunctions.gsGetXMLText(sParams,"cboOrder","");
			if (!Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue","")) 
			{
				if(StringFunctions.Left(sSortType,10)=="SumRevenue")
					return 0;
			}

			var lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			var lCount = DataMethods.glGetDBCount(oClientInfo, 
				" tdStatSalesDetail " +   
				"LEFT JOIN tdCustomers ON "+
				"tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "+
				"LEFT JOIN tdAddresses ON "+
				"tdCustomers.AddressID=tdAddresses.AddressID "
				,
				msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.CustomerID");
			if (lCount > 0)
				return ((lCount - 1) / lPageSize) + 1;
			else
				return 0;
		}
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		#endregion

		#region Internal Functions

		/// <summary>
		/// Joins the parts with gsClauseAnd in this order: FilterClause, the customer-number and
		/// period ranges, the product when nonzero, the current division unless chkAllDivisions is
		/// set, the customer group, a CombinationsMark condition, AttributeClause and the customers
		/// entity-permission clause.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
					
			string sClause;
			string sSQL;
			string sGroup;
			string sGroupTree;
			int lProduct;
			
			sClause= XmlFunctions.gsGetXMLText(sParams,"FilterClause","");

			// This is the template for gsBuildClauseFromXML: semicolon-separated entries of a
			// control name, a colon and an expression whose $1 is filled from that control.
			sSQL = "txtCustomerFromExt:CustomerNumber>='$1';" +
				"txtCustomerToExt:CustomerNumber<='$1';" +
				"cboPeriodFrom:SalesPeriod>='$1';" +
				"cboPeriodTo:SalesPeriod<='$1'";

			sClause=sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSQL,sParams));
						
			lProduct=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams,"txtProduct","0"));
			// The condition is added only when lProduct is nonzero.
			sClause=sClause.gsClauseAnd("tdStatSalesDetail.ProductID = " + lProduct.ToString(),lProduct!=0);

			sClause=sClause.gsClauseAnd("tdStatSalesDetail.DivisionNr=" + 
				oClientInfo.oClientProperties.lDivisionNr.ToString(),
				XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty());

			// The group filter applies only when cboCustomerGroup is set.
			sGroup=XmlFunctions.gsGetXMLText(sParams,"cboCustomerGroup","");
			if(sGroup.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams,"chkSubGroups","").bIsNullOrEmpty())
					sClause=sClause.gsClauseAnd("tdCustomers.CustomerGroup=" + sGroup.gs2Sql());
				else
				{
					// With chkSubGroups, the group's CustomerGroupTree is looked up, and every
					// group whose tree starts with it is included through LIKE tree plus "%". If
					// the group has no tree value, only the exact group is matched.
					sGroupTree=DataMethods.gsGetDBValue(oClientInfo,"CustomerGroupTree","tdCustomerGroups","CustomerGroupName=" + sGroup.gs2Sql(),"");
					if (sGroupTree.bIsNotNullOrEmpty())
						sClause=sClause.gsClauseAnd("tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroupTree+"%").gs2Sql() +")");
					else
						sClause=sClause.gsClauseAnd("tdCustomers.CustomerGroup=" + sGroup.gs2Sql());

				}
			}

			// Without chkSplitSets, marks 0 and 1 are kept; with it, marks 0 and 2 are kept.
			if (XmlFunctions.gsGetXMLText(sParams,"chkSplitSets","").bIsNullOrEmpty())
				sClause=sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=1)");
			else
				sClause=sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=2)");

			sClause=sClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams,"AttributeClause",""));

			// Adds the customers restriction returned for this client, when there is one.
			string sEntityClause=EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"Customers");
			if(sEntityClause.bIsNotNullOrEmpty()) sClause=sClause.gsClauseAnd(sEntityClause);


			return sClause;
		}

		/// <summary>
		/// Returns an empty string when cboCurrency equals the internal currency of the current
		/// period. Otherwise it returns " * " plus the conversion factor as text, which the queries
		/// append after each SUM.
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sUseCurr=XmlFunctions.gsGetXMLText(sParams,"cboCurrency","");
			string sIntCurr;
			int lPeriod;
			
			lPeriod=oClientInfo.oClientProperties.lCurrentPeriod;
			sIntCurr=Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
			
			if (sUseCurr==sIntCurr) return "";
			else return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sIntCurr, 0, sUseCurr, 0));
		}

		#endregion

	}
}
