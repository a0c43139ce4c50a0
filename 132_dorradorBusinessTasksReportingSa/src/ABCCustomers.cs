/*
 * Builds a paged report of customers grouped by ABC category, listing each customer's number,
 * matchcode and summed turnover and revenue. The report host calls the IRptInterface members: the
 * caption and header describe the report and its columns, grsGetRptBody returns one page of rows,
 * glGetRptPageCount sizes the paging, and gsGetRptInfoString titles each group. The body query and
 * the page count both take their customer filter from msGetClause, so the number range, the group
 * selection and the entity permissions apply to both. No report footer or group footer is
 * produced.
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
	public class ABCCustomers : IRptInterface
	{
		#region Public Subroutines

		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			//*	&Kunden nach ABC-Klasse
			return Dictionary.gsTranslate(oClientInfo, "Kunden nach ABC-Klasse");
		}


		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group title is supplied; any other info string request falls through to the
			// empty string returned below.
			switch (nInfoString)
			{
				case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
					string sRptGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
					// An empty group value means the customer has no ABC category. Otherwise the
					// value is appended before translation, so the dictionary is asked for the
					// whole text, such as "Klasse: A".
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
			int nFlags = 0;

			oHeader = new clsRptHeader();
			// The flag stays 0 unless the user lacks the SalesRevenue task permission, in which
			// case 8 is passed to the Roherlös column only.
			if (! Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
			{
				nFlags = 8;
			};
			// Column order follows the displayed fields of the body query: CustomerNumber,
			// Matchcode, SumTurnover, SumRevenue.
			oHeader.gAddItem("100", "Kundennummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, ""); //*	#Kundennummer
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, ""); //*	#Kurzbezeichnung
			oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //*	#Umsatz
			oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", nFlags); //*	#Roherlös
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
			// ABC category always sorts first so each group's rows stay together, and CustomerID
			// sorts last so rows keep a fixed order from page to page. A user sort field is
			// inserted only if it passes validation; for example, "a.Matchcode" gives
			// "c.ABCCategory, a.Matchcode, c.CustomerID".
			if (mbIsValidOrderField(sOrder))
			{
				sOrderFieldName = "c.ABCCategory, " + sOrder + ", c.CustomerID ";
			}
			else
			{
				sOrderFieldName = "c.ABCCategory, c.CustomerID ";
			}
			// Each semicolon-separated entry names a parameter before the colon and a condition in
			// which $1 stands for its value.
			sClause2 = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
			sAdditionalClause = sAdditionalClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause2, sParams));
			// The period filter is appended to the LEFT JOIN's ON condition rather than to WHERE,
			// so it only limits which statistic rows are summed; a customer without sales in the
			// period still appears, with NULL sums.
			if (sAdditionalClause.bIsNotNullOrEmpty())
			{
				sAdditionalClause = " AND " + sAdditionalClause;
			}
			// Grouping by every non-aggregated column yields one row per customer. RptGroupValue
			// is the same name that gsGetRptInfoString reads to build the group title.
			sSQL = "SELECT " + "c.ABCCategory AS RptGroupValue, " + "c.CustomerID AS EntityCustomers, " + "c.CustomerNumber, " + "a.Matchcode, " + "SUM(s.Turnover) AS SumTurnover, " + "SUM(s.Revenue) " + " AS SumRevenue " + "FROM tdCustomers c " + " INNER JOIN tdAddresses a ON c.AddressID=a.AddressID " + " LEFT JOIN tdStatSalesCustomers s ON c.CustomerID=s.CustomerID " + sAdditionalClause + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY c.ABCCategory, c.CustomerID, c.CustomerNumber, a.Matchcode " + " ORDER BY " + sOrderFieldName;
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
			// Counts customers matching the same msGetClause filter that the body query uses.
			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdCustomers c", msGetClause(oClientInfo, sParams));

			// Ceiling division: 45 customers with a page size of 20 give (44 / 20) + 1 = 3 pages,
			// and 40 give (39 / 20) + 1 = 2. No match gives 0 pages.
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
			string sCustomerGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			string sCustomerGroupTree = null;
			string sPermissionClause = null;

			sSourceClause = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'";
			sSQL = sSQL.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSourceClause, sParams));

			if (sCustomerGroup.bIsNotNullOrEmpty())
			{
				// Without the sub-groups checkbox, only the exact group matches. With it, the
				// group's tree path is looked up and every group whose tree starts with that path
				// is included, so tree "T" matches "T" and "T1". If no tree value is found, the
				// exact match is used instead.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
				{
					sSQL = DataTools.gsClauseAnd(sSQL, "c.CustomerGroup=" + sCustomerGroup.gs2Sql());
				}
				else
				{
					sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql(), "");
					if (sCustomerGroupTree.bIsNotNullOrEmpty())
					{
						sSQL = DataTools.gsClauseAnd(sSQL, "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")");
					}
					else
					{
						sSQL = DataTools.gsClauseAnd(sSQL, "c.CustomerGroup=" + sCustomerGroup.gs2Sql());
					}
				}

			}

			// The permission clause names the table tdCustomers, but these queries alias it as c,
			// so the prefix is rewritten before the clause is added.
			sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers", "");
			if (sPermissionClause.bIsNotNullOrEmpty())
			{
				sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdCustomers.", "c.", true);
				sSQL = DataTools.gsClauseAnd(sSQL, sPermissionClause);
			}

			// Keeps the WHERE condition and the count condition valid when no range, group or
			// permission filter applies.
			if (sSQL.bIsNullOrEmpty()) sSQL = "1=1";

			return sSQL;
		}

		/// <summary>
		/// Accepts only letters, digits, underscore, dot, whitespace and comma. "a.Matchcode DESC"
		/// passes, while an empty value or one with quotes, parentheses or semicolons is rejected
		/// and the default order is used.
		/// </summary>
		private bool mbIsValidOrderField(string sOrder)
		{
			//*	Order field may only contain column names
			return !string.IsNullOrEmpty(sOrder) && Regex.IsMatch(sOrder, @"^[A-Za-z0-9_.\s,]+$");
		}

		#endregion

	}
}
