/*
 * Lists sales per product for the customers of the representative linked to the current user, with
 * totals for quantity, turnover and gross profit. msGetClause builds the shared filter that the
 * body, the footer totals and the page count use, and it resolves the representative through
 * mlGetRepresentativeID on each call. The info string and the page count apply the same two
 * checks: a missing representative, and a revenue sort without SalesRevenue permission. So a
 * blocked report shows a message and zero pages.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Main.PublicEnums;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	public class MyCustomerProdTurnover : IRptInterface
	{
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			//   Überschrift abhängig von Kunde
			string sCustomerNr;
			string sCaption;

			sCustomerNr = XmlFunctions.gsGetXMLText(sParams, "txtCustomerExt", "");
			// The customer number from the parameters replaces the $1 placeholder after
			// translation.
			if (sCustomerNr.bIsNotNullOrEmpty()) sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze Kunde $1 nach Artikeln ").Replace("$1", sCustomerNr);
			else sCaption = Dictionary.gsTranslate(oClientInfo, "Umsätze aller meiner Kunden nach Artikeln");

			return sCaption;
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			int lRepresentativeID;
			string sOrder;

			lRepresentativeID = mlGetRepresentativeID(oClientInfo);
			if (lRepresentativeID == 0)
			{
				return Dictionary.gsTranslate(oClientInfo, "Ihrer Benutzerkennung ist kein Vertreter zugeordnet. Diese Liste enthält daher keine Daten.");
			}

			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			{
				sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
				// Matches a sort term that starts the list or follows a comma and is SumRevenue or
				// the ordinal 7 with optional leading zeros, which is SumRevenue's position in the
				// body's select list. For example "SumRevenue DESC" and "MIN(Matchcode), 07" both
				// match.
				if (Regex.IsMatch(sOrder, @"(^|,)\s*(SumRevenue|0*7)\b", RegexOptions.IgnoreCase))
				{
					return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
				}
			}

			return "";
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			int lRevenueStyle = 0;

			// Without SalesRevenue permission the gross-profit column gets style 8 instead of 0.
			// The column stays in the header, so column positions still match the body.
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue")) lRevenueStyle = 8;

			oHeader = new clsRptHeader();
			oHeader.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("40", "Herstellernr.", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft, "", 512);
			oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight, "", 1024);
			oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight, "", lRevenueStyle);

			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			string sClause;
			string sSQL;
			int lPageSize = Settings.glGetPageSize(oClientInfo, PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			sClause = msGetClause(oClientInfo, sParams);

			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(ProductNumber)");
			// A sort value must consist only of word characters, brackets, dots, commas and
			// spaces, or it falls back to the product number.
			if (sOrder.bIsNullOrEmpty() || !Regex.IsMatch(sOrder, @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))+$", RegexOptions.IgnoreCase)) sOrder = "MIN(ProductNumber)";

			// Returns one row per product: the ID aliased EntityProducts first, then six columns
			// in header order. The ordinal 7 in the permission check depends on SumRevenue staying
			// in that place.
			sSQL = "SELECT tdStatSalesDetail.ProductID AS EntityProducts, MIN(ProductNumber), MIN(Matchcode), "
				+ " MIN(tdProducts.ManufacturerNumber) , "
				+ " SUM(Quantity) AS SumQuantity, "
				+ " CONVERT(Money,SUM(Turnover) ) AS SumTurnover, "
				+ " CONVERT(Money,SUM(Revenue) ) AS SumRevenue "
				+ " FROM tdStatSalesDetail "
				+ " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID "
				+ " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "
				+ " WHERE " + sClause
				+ " GROUP BY tdStatSalesDetail.ProductID "
				+ " ORDER BY " + sOrder;

			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, (Convert.ToInt32(lPageSize)), sSQL);

			return rs;
		}

		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oFooter;
			Recordset rs;
			string sClause;
			string sSQL;

			sClause = msGetClause(oClientInfo, sParams);
			// Uses the body's joins and clause without grouping, so the totals cover every product
			// on every page.
			sSQL = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) ) AS SumTurnover, "
				+ " CONVERT(Money,SUM(Revenue) ) AS SumRevenue "
				+ " FROM "
				+ " tdStatSalesDetail "
				+ " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID "
				+ " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID "
				+ " WHERE " + sClause;
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

			oFooter = new clsRptFooter();
			// A blank cell, the translated total label and another blank cell sit under the
			// product number, name and manufacturer columns, then the totals follow. The
			// gross-profit total is added only with SalesRevenue permission.
			oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oFooter.gAddItem(string.Empty, wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.####"), wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue")) oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);

			return oFooter;
		}

		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lRepresentativeID;
			int lCount;
			int lPageSize;
			string sClause, sTables;
			string sOrder;

			lRepresentativeID = mlGetRepresentativeID(oClientInfo);
			if (lRepresentativeID == 0)
			{
				return 0;
			}

			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			{
				sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
				if (Regex.IsMatch(sOrder, @"(^|,)\s*(SumRevenue|0*7)\b", RegexOptions.IgnoreCase))
				{
					return 0;
				}
			}

			lPageSize = Settings.glGetPageSize(oClientInfo, PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// where
			sClause = msGetClause(oClientInfo, sParams);
			sTables = "tdStatSalesDetail "
				+ " LEFT JOIN tdProducts ON tdStatSalesDetail.ProductID=tdProducts.ProductID "
				+ " LEFT JOIN tdCustomers ON tdStatSalesDetail.CustomerID=tdCustomers.CustomerID ";

			// Counts distinct products because the body returns one grouped row per product; 45
			// products with a page size of 20 give 44 / 20 + 1 = 3 pages.
			lCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "DISTINCT tdStatSalesDetail.ProductID", wfEnumDataSources.wfDataSourceData);

			if (lCount > 0) return ((lCount - 1) / lPageSize + 1);
			else return 0;
		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// The representative condition always comes first, so with no linked representative it
		/// compares against 0.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause, sFilterDef;
			string sProductGroup;
			int lRepresentativeID, lCustomerNr, lDivisionNr;
			string sEntityClause;
			string sProdGrpTree;


			lRepresentativeID = mlGetRepresentativeID(oClientInfo);
			sClause = "tdCustomers.Representative=" + lRepresentativeID;

			// Each semicolon-separated entry pairs a parameter name with a condition in which $1
			// stands for that parameter's value.
			sFilterDef = "txtProductFromExt:ProductNumber>='$1';"
						 + "txtProductToExt:ProductNumber<='$1';"
						 + "cboPeriodFrom:SalesPeriod>='$1';"
						 + "cboPeriodTo:SalesPeriod<='$1'";
			sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sFilterDef, sParams));

			lCustomerNr = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtCustomer", Convert.ToString(0)));
			// The customer condition is added only for a non-zero ID, while the current client's
			// division always applies.
			sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.CustomerID = " + lCustomerNr, (lCustomerNr != 0));

			lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
			sClause = DataTools.gsClauseAnd(sClause, "tdStatSalesDetail.DivisionNr=" + lDivisionNr);

			// Produktgruppe
			sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			// With the sub-groups box set, every product group whose tree value starts with the
			// chosen group's tree value is included. Without it, or when the group has no tree
			// value, only the exact group matches.
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
					sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
				else
				{
					sProdGrpTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
					if (sProdGrpTree.bIsNotNullOrEmpty())
						sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProdGrpTree + "%").gs2Sql() + ")");
					else sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
				}
			}

			//   Kombinationsartikel ausblenden
			sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");

			// Einschränkungen (Produkte)
			sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
			if (sEntityClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sEntityClause);

			// Einschränkungen (Kunden)
			sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
			if (sEntityClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sEntityClause);

			// Event auslösen
			DynamicObject oTmpObj = new DynamicObject();
			oTmpObj.set_Prop("Params", sParams);
			oTmpObj.set_Prop("Clause", sClause);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oTmpObj);
			sClause = oTmpObj.get_sProp("Clause", "");

			return sClause;
		}

		/// <summary>
		/// Maps the current user account to an employee address, and that address to an active
		/// representative. Both lookups default to 0, so a missing employee or representative
		/// yields 0, which the callers treat as no representative.
		/// </summary>
		private int mlGetRepresentativeID(ClientInfo oClientInfo)
		{
			int lAddressID;
			int lRepresentativeID;

			lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "UserAccount=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql(), 0, wfEnumDataSources.wfDataSourceData);
			lRepresentativeID = DataMethods.glGetDBValue(oClientInfo, "RepresentativeID", "tdRepresentatives", "InActive=0 AND AddressID=" + lAddressID.ToString(), 0, wfEnumDataSources.wfDataSourceData);
			return lRepresentativeID;
		}
	}
}
