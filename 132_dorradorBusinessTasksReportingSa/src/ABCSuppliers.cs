/*
 * Builds a paged report of suppliers grouped by ABC category, showing supplier number, matchcode
 * and summed purchase turnover. The report host calls the IRptInterface members for caption,
 * column header, one page of rows, the page count and group titles. msGetClause supplies the
 * supplier filter (number range, supplier group and entity permissions) to both the body query and
 * the page count. Unlike the customer and product variants, there is no revenue column, and no
 * task permission is checked. No footers are produced.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.Sys.Document;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
	public class ABCSuppliers : IRptInterface
	{

		#region Public Subroutines

		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			//*	&Lieferanten nach ABC-Klasse
			return Dictionary.gsTranslate(oClientInfo, "Lieferanten nach ABC-Klasse");
		}


		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group title is produced; any other request returns the empty string below.
			switch (nInfoString)
			{
				case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
					string sRptGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
					// An empty group value marks suppliers with no ABC category. Otherwise
					// "Klasse: " plus the value is translated as one text.
					if (sRptGroupValue.bIsNullOrEmpty())
					{
						//*	#ohne Klassifizierung
						return Dictionary.gsTranslate(oClientInfo, "ohne Klassifizierung");
					}
					else
					{
						//*	#Klasse: 
						return Dictionary.gsTranslate(oClientInfo, "Klasse: " + sRptGroupValue);
					};
			}
			return "";
		}
	

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = default(clsRptHeader);

			oHeader = new clsRptHeader();
			// The three columns line up with SupplierNumber, Matchcode and SumTurnover of the body
			// query.
			oHeader.gAddItem("100", "Lieferantennummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, ""); //*	#Lieferantennummer
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, ""); //*	#Kurzbezeichnung
			oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //*	#Umsatz
			oHeader.gbTranslateDescriptions(oClientInfo);
			return oHeader;
		}


		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset oBodyRecordset = default(Recordset);
			int lPageSize = 0;
			string sSQL = "";
			string sOrderFieldName = null;
			string sClause2 = null;
			string sAdditionalClause = "";

			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// ABC category sorts first so group rows stay together, and SupplierID sorts last for
			// a fixed order across pages. A validated user field goes in between; for example,
			// "a.Matchcode" gives "su.ABCCategory, a.Matchcode, su.SupplierID".
			if (mbIsValidOrderField(sOrder))
			{
				sOrderFieldName = "su.ABCCategory, " + sOrder + ", su.SupplierID";
			}
			else
			{
				sOrderFieldName = "su.ABCCategory, su.SupplierID";
			}
			// Filters purchase statistics by PurchasePeriod. Each entry is a parameter name before
			// the colon and a condition with $1 as its value.
			sClause2 = "cboPeriodFrom:PurchasePeriod>=$1;cboPeriodTo:PurchasePeriod<=$1";
			sAdditionalClause = sAdditionalClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause2, sParams));
			// The clause extends the LEFT JOIN's ON condition, so only the summed statistic rows
			// are limited; suppliers without purchases in the period remain, with a NULL sum.
			if (sAdditionalClause.bIsNotNullOrEmpty())
			{
				sAdditionalClause = " AND " + sAdditionalClause;
			}
			// One row per supplier results from grouping by every non-aggregated column.
			// RptGroupValue is the name gsGetRptInfoString reads for the group title.
			sSQL = "SELECT " + "su.ABCCategory AS RptGroupValue, " + "su.SupplierID AS EntitySuppliers, " + "su.SupplierNumber, " + "a.Matchcode, " + "SUM(s.Turnover) AS SumTurnover " + "FROM tdSuppliers su " + " INNER JOIN tdAddresses a ON su.AddressID=a.AddressID " + " LEFT JOIN tdStatPurchaseSuppliers s ON su.SupplierID=s.SupplierID " + sAdditionalClause + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY su.ABCCategory, su.SupplierID, su.SupplierNumber, a.Matchcode " + " ORDER BY " + sOrderFieldName;
			oBodyRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			return oBodyRecordset;
		}


		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}


		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{

			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// Counts suppliers using the same msGetClause filter as the body query.
			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdSuppliers su", msGetClause(oClientInfo, sParams));

			// Ceiling division: 21 suppliers at a page size of 20 give (20 / 20) + 1 = 2 pages,
			// and 20 give (19 / 20) + 1 = 1. No match gives 0.
			if (lCount > 0)
			{
				//*	#Calculate number of pages needed for this report.
				return ((lCount - 1) / lPageSize) + 1;
			}
			else
			{
				return 0;
			}
		}


		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		#endregion


		#region Helper Routines

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			//*	#Helper routine for building WHERE clause
			string sSQL = "";
			string sSourceClause = null;
			string sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
			string sSupplierGroupTree = null;
			string sPermissionClause = null;

			sSourceClause = "txtSupplierFromExt:SupplierNumber>='$1';txtSupplierToExt:SupplierNumber<='$1'";
			sSQL = sSQL.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSourceClause, sParams));

			if (sSupplierGroup.bIsNotNullOrEmpty())
			{
				// An empty checkbox value restricts to the exact group. Otherwise the group's tree
				// path is looked up and all groups whose tree starts with it are included; if no
				// tree value exists, the exact match is used.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
				{
					sSQL = DataTools.gsClauseAnd(sSQL, "su.SupplierGroup=" + sSupplierGroup.gs2Sql());
				}
				else
				{
					sSupplierGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSupplierGroup.gs2Sql(), "");
					if (sSupplierGroupTree.bIsNotNullOrEmpty())
					{
						sSQL = DataTools.gsClauseAnd(sSQL, "su.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sSupplierGroupTree + "%").gs2Sql() + ")");
					}
					else
					{
						sSQL = DataTools.gsClauseAnd(sSQL, "su.SupplierGroup=" + sSupplierGroup.gs2Sql());
					}
				}
			}

			// The permission clause refers to tdSuppliers by name and is rewritten to the su alias
			// used by both queries.
			sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
			if (sPermissionClause.bIsNotNullOrEmpty())
			{
				sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdSuppliers.", "su.", true);
				sSQL = DataTools.gsClauseAnd(sSQL, sPermissionClause);
			}

			// Provides a valid condition when no range, group or permission filter applies.
			if (sSQL.bIsNullOrEmpty()) sSQL = "1=1";

			return sSQL;
		}

		/// <summary>
		/// Only letters, digits, underscore, dot, whitespace and comma pass. An empty value or any
		/// other character returns false, leaving the default order.
		/// </summary>
		private bool mbIsValidOrderField(string sOrder)
		{
			//*	Order field may only contain column names
			return !string.IsNullOrEmpty(sOrder) && Regex.IsMatch(sOrder, @"^[A-Za-z0-9_.\s,]+$");
		}

		#endregion

	}
}
