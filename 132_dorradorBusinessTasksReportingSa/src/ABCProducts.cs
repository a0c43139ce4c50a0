/*
 * Builds a paged report of active products grouped by ABC category, with number, matchcode,
 * manufacturer number, both names and summed turnover and revenue. The report host calls the
 * IRptInterface members for caption, column header, one page of rows, the page count and group
 * titles. The body query and the page count share msGetClause, which always starts from the
 * active-product condition and then adds the number range, the group selection and the entity
 * permissions. Sales statistics are restricted by period and combination mark inside the join, so
 * products without matching sales still appear. No footers are produced.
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
	public class ABCProducts : IRptInterface
	{
		#region Public Subroutines

		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			//*	&Artikel nach ABC-Klasse
			return Dictionary.gsTranslate(oClientInfo, "Artikel nach ABC-Klasse");
		}


		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group title is handled; every other info string yields the empty string
			// below.
			switch (nInfoString)
			{
				case wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle:
					string sRptGroupValue = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
					// An empty value stands for products without an ABC category. A non-empty
					// value is joined to "Klasse: " before translation.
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
			// nFlags becomes 8 only when the SalesRevenue task permission is missing, and only the
			// Roherlös column receives it.
			if (! Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", ""))
			{
				nFlags = 8;
			};
			oHeader.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, ""); //* #Artikelnummer
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, ""); //* #Kurzbezeichnung
			// The manufacturer number and both name columns all pass 512 as their flag value.
			oHeader.gAddItem("100", "HSt-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //* #HSt-Nr.
			oHeader.gAddItem("150", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //* #Bezeichnung
			oHeader.gAddItem("150", "Bezeichnung(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //* #Bezeichnung(Zusatz)
			// The columns line up with the displayed fields of the body query in the same order,
			// from ProductNumber through SumRevenue.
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
			// "ProductNumber" is mapped to the aliased column p.ProductNumber. Any other value is
			// used verbatim only if it passes validation. ABC category stays first to keep groups
			// together, and ProductID stays last so paging sees a fixed order; for example,
			// "p.Name1" gives "p.ABCCategory, p.Name1, p.ProductID".
			if (sOrder != "ProductNumber")
			{
				if (mbIsValidOrderField(sOrder))
				{
					sOrderFieldName = "p.ABCCategory, " + sOrder + ", p.ProductID";
				}
				else
				{
					sOrderFieldName = "p.ABCCategory, p.ProductID";
				}
			}
			else
			{
				sOrderFieldName = "p.ABCCategory, p.ProductNumber, p.ProductID";
			}
			// Each entry pairs a parameter name before the colon with a condition in which $1
			// stands for its value.
			sClause2 = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
			sAdditionalClause = sAdditionalClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause2, sParams));
			// This restriction is always added, so sAdditionalClause is never empty here and the
			// statistic rows are limited to combination marks 0 and 1.
			sAdditionalClause = sAdditionalClause.gsClauseAnd("(s.CombinationsMark=0 OR s.CombinationsMark=1)");
			// The combined clause extends the LEFT JOIN's ON condition, not WHERE. It limits which
			// sales rows are summed without removing products, which then show NULL sums.
			if (sAdditionalClause.bIsNotNullOrEmpty())
			{
				sAdditionalClause = " AND " + sAdditionalClause;
			}
			// Grouping by every selected product column gives one row per product. RptGroupValue
			// matches the name read by gsGetRptInfoString for the group title.
			sSQL = "SELECT " + "p.ABCCategory AS RptGroupValue, " + "p.ProductID AS EntityProducts, " + "p.ProductNumber, " + "p.Matchcode, " + "p.ManufacturerNumber, " + "p.Name1, " + "p.Name2, " + " SUM(s.Turnover) AS SumTurnover, " + "SUM(s.Revenue) " + " AS SumRevenue " + "FROM tdProducts p " + " LEFT JOIN tdStatSalesProducts s ON p.ProductID=s.ProductID " + sAdditionalClause + " WHERE " + msGetClause(oClientInfo, sParams) + " GROUP BY p.ABCCategory, p.ProductID, p.ProductNumber, p.Matchcode, p.ManufacturerNumber, p.Name1, p.Name2 " + " ORDER BY " + sOrderFieldName;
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
			// Uses the same msGetClause filter as the body, so inactive products are excluded from
			// the count as well.
			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdProducts p", msGetClause(oClientInfo, sParams));

			// Ceiling division: 101 products with a page size of 50 give (100 / 50) + 1 = 3 pages,
			// and 100 give (99 / 50) + 1 = 2. No match gives 0.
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
			string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			string sProductGroupTree = null;
			string sPermissionClause = null;

			// Starting with the active-product condition means the returned clause is never empty.
			sSQL = "p.InActive=0";

			sSourceClause = "txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1'";
			sSQL = sSQL.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sSourceClause, sParams));

			// Without the sub-groups checkbox, only the exact group matches. With it, the group's
			// tree path is looked up and every group whose tree begins with it is included, so "T"
			// matches "T" and "T2". A group without a tree value falls back to the exact match.
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
				{
					sSQL = DataTools.gsClauseAnd(sSQL, "p.ProductGroup=" + sProductGroup.gs2Sql());
				}
				else
				{
					sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "");
					if (sProductGroupTree.bIsNotNullOrEmpty())
					{
						sSQL = DataTools.gsClauseAnd(sSQL, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
					}
					else
					{
						sSQL = DataTools.gsClauseAnd(sSQL, "p.ProductGroup=" + sProductGroup.gs2Sql());
					}
				}

			}

			// The permission clause uses the full table name tdProducts, so it is rewritten to the
			// p alias that both queries use.
			sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
			if (sPermissionClause.bIsNotNullOrEmpty())
			{
				sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sPermissionClause, "tdProducts.", "p.", true);
				sSQL = DataTools.gsClauseAnd(sSQL, sPermissionClause);
			}

			if (sSQL.bIsNullOrEmpty()) sSQL = "1=1";

			return sSQL;
		}

		/// <summary>
		/// Allows only letters, digits, underscore, dot, whitespace and comma. An empty value, or
		/// one containing other characters such as quotes or semicolons, returns false and the
		/// default order is used.
		/// </summary>
		private bool mbIsValidOrderField(string sOrder)
		{
			//*	Order field may only contain column names
			return !string.IsNullOrEmpty(sOrder) && Regex.IsMatch(sOrder, @"^[A-Za-z0-9_.\s,]+$");
		}

		#endregion

	}
}
