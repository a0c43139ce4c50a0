/*
 * Builds a sales-statistics report of quantity, turnover and gross revenue grouped by product
 * group, for one customer or for all customers, through the IRptInterface methods. Caption,
 * header, paged body, footer and page count are requested separately. Body, footer and page count
 * each rebuild the same WHERE clause through msGetClause and the same currency factor through
 * msGetCurrencyMultiplier, so their figures cover the same rows. Header and footer cells must stay
 * in the same column order. The quantity and revenue columns depend on the SingleQuantities
 * property and the SalesRevenue permission, which are checked again in each method.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	/// <summary>
	/// Report Reporting.ClientReports.TurnoverCustProdGr
	/// </summary>
	public class TurnoverCustProdGr:IRptInterface
	{
		#region wfIClientReport Members
		/// <summary>
		/// The caption names the customer when txtCustomer gives a nonzero id. It then appends the
		/// chosen currency and, when available, its rate information for the current period.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sCaption,sCurrency,sCRate;
			int lCustomerId;

			lCustomerId=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams,"txtCustomer",""));

			// An id of 0 selects the all-customers caption; msGetClause uses the same zero test to
			// leave out the customer filter.
			if (lCustomerId !=0)
			{
				string sCustomer;
				sCustomer=Entities.gsGetEntityDesc(oClientInfo,"Customers",lCustomerId,3);
				sCaption=StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Umsätze Kunde $1 nach Artikelgruppen "),"$1",sCustomer, true);
			}
			else
			{
				sCaption=Dictionary.gsTranslate(oClientInfo,"Umsätze aller Kunden nach Artikelgruppen");
			}
		
			sCurrency=XmlFunctions.gsGetXMLText(sParams,"cboCurrency","");
			sCRate=Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency,0);			
			sCaption+=" (" + Dictionary.gsTranslate(oClientInfo,"in")+ " "+ sCurrency;
			// When gsCurrRateInfo returns null or empty, the rate part is left out and the
			// parentheses hold only the currency.
			if (sCRate.bIsNotNullOrEmpty()) sCaption+=" - " + Dictionary.gsTranslate(oClientInfo,"Kurs") +": " + sCRate;
			sCaption+=" )";
			return sCaption;
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			// Style 0 leaves a column visible. Without the SalesRevenue task permission both
			// revenue columns become HideDesktop. With the permission, the percentage column stays
			// at its default HideColumn.
			wfIRptInterface.PublicEnums.wfEnumStyles nStyle=0;
			wfIRptInterface.PublicEnums.wfEnumStyles nStylePerc=wfIRptInterface.PublicEnums.wfEnumStyles.HideColumn;
			
			if (!Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue","")) 
			{
				nStyle=PublicEnums.wfEnumStyles.HideDesktop;
				nStylePerc=PublicEnums.wfEnumStyles.HideDesktop;
			}

			oHeader=new clsRptHeader();
			// There are six columns: group, description, quantity, turnover, gross revenue and
			// percentage. The body query returns these in the same order after its leading entity
			// column.
			oHeader.gAddItem("100","Artikelgruppe",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",0);
			oHeader.gAddItem("*","Bezeichnung",wfIRptInterface.PublicEnums.wfEnumAligns.Left,"",0);
			// The quantity column is hidden on the desktop when the SingleQuantities property is
			// 0.
			oHeader.gAddItem("100","Menge",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"", mnQuantityStyle(oClientInfo));
			oHeader.gAddItem("100","Umsatz",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"",0);
			oHeader.gAddItem("100","Roherlös",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"",(int)nStyle);
			oHeader.gAddItem("100","Roherlös %",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"", (int)nStylePerc);

			oHeader.gbTranslateDescriptions(oClientInfo,"","*");
			return oHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsContent;
			string sSQL;

			// glGetRptPageCount divides by this same reporting page size, so page numbers and page
			// contents agree.
			var lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// This is empty for the internal currency. Otherwise it is " * " plus a factor,
			// spliced right after each SUM so the amounts are converted inside the query.
			string sCurrencyMultiplier=msGetCurrencyMultiplier(oClientInfo,sParams);

			string sOrder=XmlFunctions.gsGetXMLText(sParams,"cboOrder","ProductGroup");
			if (sOrder!=null && (sOrder.IndexOfAny(new char[]{';','\''})>=0 || sOrder.Contains("--") || sOrder.Contains("/*")))
				sOrder="ProductGroup";
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder="ProductGroup";
				
			// Rows are grouped by ProductGroup alone, so MIN picks one description per group.
			// RevenuePercent is NULL when a group's turnover sums to 0, which avoids dividing by
			// zero. Example: revenue 250 and turnover 1000 give 25.
			sSQL="SELECT tdStatSalesDetail.ProductGroup AS EntityProductGroups, " +
				"ProductGroup,MIN(ProductGroupDesc), " +
				"SUM(Quantity) AS SumQuantity, "+
				"CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, "+
				"CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, "+
				"CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent "+
				"FROM tdStatSalesDetail "+
				"LEFT JOIN tdProductGroups ON tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName "+
				"LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "+
				"LEFT JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID "+
				"WHERE " + msGetClause(oClientInfo,sParams) +
				" GROUP BY tdStatSalesDetail.ProductGroup ORDER BY " + 
				sOrder;

			// Only the requested page of grouped rows is fetched.
			rsContent=DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);	
			return rsContent;
		}
		/// <summary>
		/// Totals are computed over every row matching the clause, in one unpaged query that
		/// ignores the current page.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oResult;
			Recordset rsContent;
			string sSQL;

			string sCurrencyMultiplier=msGetCurrencyMultiplier(oClientInfo,sParams);

			sSQL = "SELECT SUM(Quantity) AS SumQuantity, "+
				"CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, "+
				"CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue "+
				"FROM tdStatSalesDetail " + 
				"LEFT JOIN tdProductGroups ON tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName "+
				"LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "+
				"LEFT JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID "+
				"WHERE " + msGetClause(oClientInfo,sParams);

			rsContent=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

			// Footer cells line up under the header: an empty cell under the group, the total
			// label under the description, then one cell per figure column.
			oResult=new clsRptFooter();
			oResult.gAddItem("",wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			oResult.gAddItem(Dictionary.gsTranslate(oClientInfo,"Gesamt"),wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			// The quantity total is added only when SingleQuantities is nonzero. This mirrors
			// mnQuantityStyle, which hides that header column on the desktop otherwise.
			if (mbQuantity(oClientInfo)) 
			{oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("SumQuantity").cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");}
			oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("SumTurnover").cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			if (Permissions.gbCheckTaskPermission(oClientInfo,"SalesRevenue",""))
			{
				oResult.gAddItem(StringFunctions.Format(rsContent.get_Fields("SumRevenue").cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
				// The percentage is computed from the totals, not summed per group, and zero
				// turnover leaves the cell empty. Example: totals of revenue 300 and turnover 1200
				// give 300*100/1200 = 25.00.
				if (rsContent["SumTurnover"].cValue!=0) oResult.gAddItem(StringFunctions.Format(rsContent["SumRevenue"].cValue * 100/ rsContent["SumTurnover"].cValue,"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
				else oResult.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.Right,"");
			}
			return oResult;
		}
		/// <summary>
		/// Each body row is one product group, so the pages are counted from distinct groups under
		/// the same clause. Example: 45 groups with page size 20 give (44/20)+1 = 3 pages; no
		/// groups give 0.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			var lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			var lCount =
				DataMethods.glGetDBCount(
					oClientInfo,
					"tdStatSalesDetail " +
					"LEFT JOIN tdProductGroups ON tdStatSalesDetail.ProductGroup=tdProductGroups.ProductGroupName "+
					"LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "+
					"LEFT JOIN tdAddresses ON tdAddresses.AddressID=tdCustomers.AddressID "
					,
					msGetClause(oClientInfo, sParams), "DISTINCT tdStatSalesDetail.ProductGroup");
			if (lCount>0) return ((lCount - 1) / lPageSize)+1;else return 0;
		}
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// This report has no group footers.
			return null;
		}
		#endregion


		#region Internal Functions

		/// <summary>
		/// Joins the parts with gsClauseAnd in this order: the prebuilt FilterClause, the sales
		/// period range, the customer when nonzero, the current division unless chkAllDivisions is
		/// set, a CombinationsMark condition, the AttributeClause and the customers
		/// entity-permission clause.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
					
			string sClause;
			string sSQL;
			int lCust;
			
			sClause= XmlFunctions.gsGetXMLText(sParams,"FilterClause","");

			// This is the template for gsBuildClauseFromXML: semicolon-separated entries of a
			// control name, a colon and an expression whose $1 is filled from that control.
			sSQL="cboPeriodFrom:SalesPeriod>='$1';" +
				"cboPeriodTo:SalesPeriod<='$1'";

			sClause=sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSQL,sParams));
			
			lCust=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams,"txtCustomer","0"));
			// The second argument applies the condition only when lCust is nonzero.
			sClause=sClause.gsClauseAnd("tdStatSalesDetail.CustomerID = " + lCust.ToString(),lCust!=0);

			sClause=sClause.gsClauseAnd("tdStatSalesDetail.DivisionNr=" + 
				oClientInfo.oClientProperties.lDivisionNr.ToString(),
				XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty());

			// Without chkSplitSets, marks 0 and 1 are kept; with it, marks 0 and 2 are kept.
			if (XmlFunctions.gsGetXMLText(sParams,"chkSplitSets","").bIsNullOrEmpty())
				sClause=sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=1)");
			else
				sClause=sClause.gsClauseAnd("(CombinationsMark=0 OR CombinationsMark=2)");

			sClause=sClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams,"AttributeClause",""));

			string sEntityClause=EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"Customers");
			if(sEntityClause.bIsNotNullOrEmpty()) sClause=sClause.gsClauseAnd(sEntityClause);

			// Raise Event
			DynamicObject o= new DynamicObject();
			o.set_Prop("Params",sParams);
			o.set_Prop("Clause",sClause);
			
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams,"Report",""), "", o);

			sClause=o.get_sProp("Clause","");
			
			return sClause;
		}

		/// <summary>
		/// Converts from the internal currency of the current period to cboCurrency. Returns an
		/// empty string when the two are the same.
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


		/// <summary>
		/// True when the SingleQuantities general property is nonzero. The property is read from
		/// the database on each call.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'",0)!=0) return true;
			else return false;
		}

		/// <summary>
		/// Returns the inverse of mbQuantity's test: HideDesktop when SingleQuantities is 0,
		/// otherwise 0 for visible.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'",0)==0) 
				return (int)PublicEnums.wfEnumStyles.HideDesktop;
			else return 0;
		}
		#endregion
	}
}
