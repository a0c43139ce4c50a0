/*
 * Builds a paged report of customers with a positive order cycle, comparing each customer's cycle
 * in days with the days elapsed since their last qualifying sales order. The report host calls the
 * explicit IRptInterface members. The header fixes the visible columns, and the page count and the
 * body both filter through msGetClause over the joins from msGetTables. msLastOrderDateClause
 * yields a correlated subquery that is pasted as text into the select list, the sort and the
 * filter, so all three apply the same division rule from the parameters.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.Sys.Main.PublicEnums;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	public class CustomerOrderCycleList : IRptInterface
	{


		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Kundenbestellrhythmusliste");
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		/// <summary>
		/// The 13 columns line up, in order, with the body's select-list fields that follow the two
		/// ID columns aliased EntityCustomers and EntityRepresentatives, so adding or moving a
		/// field needs a matching change here.
		/// </summary>
		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();
			oHeader.gAddItem("50", "Kundennr", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("100", "Strasse", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("50", "PLZ", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("100", "Ort", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("50", "Vertreter", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft, "", 512);
			oHeader.gAddItem("150", "Kurzbez.", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft, "", 512);
			oHeader.gAddItem("70", "Rhythmus", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oHeader.gAddItem("100", "Letzter Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft);
			oHeader.gAddItem("70", "Zeitraum", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oHeader.gAddItem("70", "Überschreitung", wfIRptInterface.PublicEnums.wfEnumAligns.alnRight);
			oHeader.gAddItem("70", "Unterbrechung", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft, "", 512);
			oHeader.gAddItem("200", "Grund", wfIRptInterface.PublicEnums.wfEnumAligns.alnLeft, "", 512);

			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			string sClause;
			string sFields;
			string sTables;
			string sSortBy;
			string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			string sLastOrderDateClause = msLastOrderDateClause(oClientInfo, sParams);

			// The last-order subquery is repeated three times: as the date, as the days since it,
			// and as those days minus the cycle. For a last order 40 days ago and a cycle of 30
			// they read 40 and 10, and a customer without a qualifying order gets NULL in all
			// three because MAX over no rows is NULL.
			sFields = " c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode "
					+ " ,a.Street, a.postalcode, a.city "
					+ " ,r.RepresentativeID as EntityRepresentatives, r.RepresentativeNumber, ra.Matchcode "
					+ " ,c.OrderCycle "
					+ " , " + sLastOrderDateClause + " "
					+ " ,Datediff(d," + sLastOrderDateClause + ", GetDate()) "
					+ " ,Datediff(d," + sLastOrderDateClause + ", GetDate())-c.OrderCycle "
					+ " ,c.OrderCycleDelayDate,c.OrderCycleDelayDateText ";

			// where
			sClause = msGetClause(oClientInfo, sParams);

			// tables
			sTables = msGetTables(oClientInfo, sParams);

			// order
			sSortBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// The named choices Delay and DelayDesc expand to the overdue-days expression. Any
			// other non-empty value is kept only if it holds nothing but word characters, dots,
			// commas and spaces, otherwise the sort is dropped.
			if (sSortBy == "Delay") sSortBy = "Datediff(d," + sLastOrderDateClause + ", GetDate())-c.OrderCycle";
			else if (sSortBy == "DelayDesc") sSortBy = "Datediff(d," + sLastOrderDateClause + ", GetDate())-c.OrderCycle DESC";
			else if (sSortBy.bIsNotNullOrEmpty() && !Regex.IsMatch(sSortBy, @"^[\w\.\, ]+$")) sSortBy = "";

			rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, (Convert.ToInt32(sPageSize)), sFields, sTables, sClause, "", sSortBy, wfEnumDataSources.wfDataSourceData);

			return rs;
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
			int lCount;
			int lPageSize = Settings.glGetPageSize(oClientInfo, PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sFieldNames = "c.CustomerID";

			string sClause, sTables;

			// tables
			sTables = msGetTables(oClientInfo, sParams);

			// where
			sClause = msGetClause(oClientInfo, sParams);

			lCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, sFieldNames, wfEnumDataSources.wfDataSourceData);
			// Rounds up to whole pages: 45 matching customers with a page size of 20 give 44 / 20
			// + 1 = 3 pages, and no match gives 0. The tables and clause must match the body's so
			// page numbers fit the rows returned.
			if (lCount > 0) return ((lCount - 1) / lPageSize + 1);
			else return 0;
		}

		/// <summary>
		/// Joins every filter with AND, starting from a positive order cycle. sTable is prefixed to
		/// the customer-number and representative conditions, and both callers leave it empty.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
		{
			string sClause = "";

			// Kundenbestellrhythmus vorhanden
			sClause = "c.OrderCycle IS NOT NULL AND c.OrderCycle>0";

			// Von Kundennr
			string sNr = XmlFunctions.gsGetXMLText(sParams, "txtCustomerFromExt", "");
			if (sNr.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sTable + "c.CustomerNumber>=" + sNr.gs2Sql());

			// bis Kundennr
			sNr = XmlFunctions.gsGetXMLText(sParams, "txtCustomerToExt", "");
			if (sNr.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sTable + "c.CustomerNumber<=" + sNr.gs2Sql());

			// Kundengruppe
			int lRepresentativeID;
			bool bShowAll;
			string sCustomerGroup = "";
			string sGroupClause = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			string sCustomerGroupTree = "";
			if (sGroupClause.bIsNotNullOrEmpty())
			{
				// Without the sub-groups box only the exact group matches. With it, every group
				// whose tree value starts with the chosen group's tree value is included, falling
				// back to the exact group when that group has no tree value.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
					sCustomerGroup = "CustomerGroup=" + sGroupClause.gs2Sql();
				else
				{
					sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sGroupClause.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
					if (sCustomerGroupTree.bIsNotNullOrEmpty())
						sCustomerGroup = "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")";
					else sCustomerGroup = "CustomerGroup=" + sGroupClause.gs2Sql();
				}
				if (sCustomerGroup.bIsNotNullOrEmpty()) sClause = sClause.gsClauseAnd(sCustomerGroup);
			}

			// Vertreter
			lRepresentativeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID", ""));
			if (lRepresentativeID != 0)
				sClause = DataTools.gsClauseAnd(sClause, sTable + "c.Representative=" + lRepresentativeID.ToString());

			// Alle Kunden
			bShowAll = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowAll", ""));
			// Unless all customers are requested, only customers overdue by at least one day
			// remain. A last order 31 days ago with a cycle of 30 passes and 30 days does not,
			// while customers with no qualifying order drop out because a comparison with NULL is
			// never true.
			if (!bShowAll)
			{
				// Vergleich auch tdSalesOrders
				string sLastOrderDate = msLastOrderDateClause(oClientInfo, sParams);

				sClause = sClause.gsClauseAnd("(Datediff(d," + sLastOrderDate + ", GetDate())-c.OrderCycle) > 0 ");

			}

			// Überschreitungen anzeigen
			bShowAll = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowDelay", ""));
			// Unless delays are to be shown, customers whose OrderCycleDelayDate lies in the
			// future are left out; an empty or already passed delay date keeps them.
			if (!bShowAll)
				sClause = sClause.gsClauseAnd("(c.OrderCycleDelayDate IS NULL OR c.OrderCycleDelayDate < GetDate()) ");

			// Entity-Einschränkungen für Kunden
			string sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");

			if (sEntityClause.bIsNotNullOrEmpty())
			{
				// The permission clauses name the full tables, while this query uses the aliases c
				// and a, so the prefixes are rewritten before the clause is joined in.
				sEntityClause = StringFunctions.Replace(sEntityClause, "tdCustomers.", "c.", false);
				sClause = DataTools.gsClauseAnd(sClause, sEntityClause);
			}

			// Entity-Einschränkungen für Adressen
			sEntityClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");

			if (sEntityClause.bIsNotNullOrEmpty())
			{
				sEntityClause = StringFunctions.Replace(sEntityClause, "tdAddresses.", "a.", false);
				sClause = DataTools.gsClauseAnd(sClause, sEntityClause);
			}

			return sClause;

		}

		/// <summary>
		/// The inner join keeps only customers with an address. The left joins keep customers
		/// without a representative, whose representative columns then come back NULL.
		/// </summary>
		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			string sTables = "tdCustomers c " +
			 " INNER JOIN tdAddresses a ON c.AddressID=a.AddressID " +
			 " LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID "
			 + " LEFT JOIN tdAddresses ra ON r.AddressID=ra.AddressID ";

			return sTables;
		}

		/// <summary>
		/// Returns a parenthesised correlated subquery for the customer's latest OrderDate,
		/// counting only orders whose type has StateOutput above zero. Unless chkAllDivisions is
		/// set, only orders in the current client's division count, and it needs the alias c from
		/// msGetTables in scope.
		/// </summary>
		private string msLastOrderDateClause(ClientInfo oClientInfo, string sParams)
		{
			bool bShowAll;
			string sLastOrderDate;

			bShowAll = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", ""));

			sLastOrderDate = "(SELECT MAX(OrderDate)  "
							+ "FROM tdSalesOrders so "
							+ "INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType "
							+ "WHERE    so.CustomerID=c.CustomerID  AND sot.StateOutput>0 ";

			if (!bShowAll) sLastOrderDate = sLastOrderDate + " AND so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;

			sLastOrderDate += ")";

			return sLastOrderDate;
		}
	}
}
