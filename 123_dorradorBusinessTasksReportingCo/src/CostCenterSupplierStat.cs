/*
 * Builds a paged report of internal-currency turnover per supplier, grouped by cost center. Each
 * purchase order position counts under its own cost center, or under its order's cost center when
 * the position has none. The body, page count and group footer each rebuild the same joins from
 * msGetTables and the same filters from msGetClause, so rows, page count and group totals agree.
 * The three header columns line up with three group footer items, and the total sits in the last
 * one.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfEnumAligns = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns;
using wfEnumRptInfoStrings = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings;
using wfEnumPageSize = dorrador.Sys.Main.PublicEnums.wfEnumPageSize;

namespace dorrador.BusinessTasks.Reporting.CostAccounting
{
	public class CostCenterSupplierStat : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Lieferantenumsätze nach Kostenstelle");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle) {
				return Entities.gsGetEntityDesc(oClientInfo, "CostCenter", XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
			} else {
				return "";
			}
		}

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = default(clsRptHeader);
			string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo);
			oHeader = new clsRptHeader();
			oHeader.gAddItem("70", "Lieferant", wfEnumAligns.galigns_Left);
			oHeader.gAddItem("*", "Kurzbez", wfEnumAligns.galigns_Left);
			oHeader.gAddItem("100", "Umsatz(" + sCurrUnit + ")", wfEnumAligns.galigns_Right);

			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oHeader;
		}

		/// <summary>
		/// One row per cost center and supplier, summing the positions of all that supplier's
		/// orders. With the factor SIGN(pot.Fincancials) * -1, a position with InternalTurnover 100
		/// shows -100 for Fincancials 2 and 100 for Fincancials -1.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsBody = default(Recordset);
			int PageSize = 0;
			string Tables = null;
			string Clause = null;
			string Select = null;
			string Groups = null;
			string Order = null;

			Select = "ISNULL(cc1.CostCenterID,cc2.CostCenterID) as rptGroupValue " + " ,s.SupplierID AS EntitySuppliers, s.SupplierNumber, a.Matchcode " + " ,SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)";
			Tables = msGetTables(oClientInfo, sParams);
			Order = "ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), s.SupplierNumber";
			Clause = msGetClause(oClientInfo, sParams);

			// The cost center number and Matchcode are grouped so they can be ordered by and
			// selected.
			Groups = "ISNULL(cc1.CostCenterID,cc2.CostCenterID),ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)," + "s.SupplierID,s.SupplierNumber,a.Matchcode";

			PageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, PageSize, Select, Tables, Clause, Groups, Order);

			return rsBody;
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int PageSize = 0;

			PageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			int RecordCount = 0;
			string Tables = null;
			string Clause = null;

			string Select = "s.SupplierID";
			Tables = msGetTables(oClientInfo, sParams);
			string Order = "ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), s.SupplierNumber";
			Clause = msGetClause(oClientInfo, sParams);

			string Groups = "ISNULL(cc1.CostCenterID,cc2.CostCenterID),ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)," + "s.SupplierID,s.SupplierNumber,a.Matchcode";

			PageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			// The grouped query is run only to count its rows, because grouped rows rather than
			// positions make up the body's pages. For example, 21 rows with page size 20 give (20
			// / 20) + 1 = 2 pages.
			Recordset rsResult = DataMethods.grsGetDBRecordset(oClientInfo, Select, Tables, Clause, Groups, Order);

			RecordCount = rsResult.RecordCount;
			if (RecordCount > 0) {
				return ((RecordCount - 1) / PageSize) + 1;
			} else {
				return 0;
			}
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			clsRptFooter oGroupFooter = new clsRptFooter();
			int lGroupValue = DataTypeFunctions.glCInt(vntGroupValue);
			decimal Turnover = 0;
			string Clause = null;
			string Tables = null;

			Clause = msGetClause(oClientInfo, sParams);
			// The group value, converted to int, is matched against the same ISNULL expression
			// that produced rptGroupValue.
			Clause = Clause.gsClauseAnd("ISNULL(cc1.CostCenterID,cc2.CostCenterID)=" + lGroupValue);

			Tables = msGetTables(oClientInfo, sParams);
			Turnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)", Tables, Clause);

			oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, Turnover, Currencies.gsCurrUnitInternal(oClientInfo)), wfEnumAligns.galigns_Right);

			return oGroupFooter;
		}

		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			// LEFT JOINs keep positions where either cost center is missing; every query then
			// prefers the position's cost center through ISNULL.
			return "tdPurchaseOrders po " + " INNER JOIN tdPurchaseOrderPos pop ON pop.OrderID=po.OrderID " + " INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType = pot.OrderType" + " INNER JOIN tdSuppliers s ON po.SupplierID=s.SupplierID " + " LEFT JOIN tdCostCenter cc1 ON pop.CostCenter=cc1.CostCenterID " + " LEFT JOIN tdCostCenter cc2 ON po.CostCenter=cc2.CostCenterID " + " INNER JOIN tdAddresses a ON s.AddressID=a.AddressID ";
		}

		private string msGetClause(ClientInfo oClientInfo, string vParams)
		{
			string Clause = "";
			string Temp = null;
			string Param = null;

			string SubGroupClause = null;

			Clause = "pot.Fincancials<>0";
			// Removes rows where neither the position nor its order has a cost center, so no group
			// is keyed by null or 0.
			Clause = Clause.gsClauseAnd("ISNULL(ISNULL(cc1.CostCenterID,cc2.CostCenterID),0)<>0");
			Param = "txtCostCenterFromExt:ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)>='$1';" + "txtCostCenterToExt:ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)<='$1'";
			Clause = Clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(Param, vParams));
			Param = "txtSupplierFromExt:s.SupplierNumber>='$1';" + "txtSupplierToExt:s.SupplierNumber<='$1'";
			Clause = Clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(Param, vParams));


			Temp = XmlFunctions.gsGetXMLText(vParams, "cboSupplierGroup");
			if (Temp.bIsNotNullOrEmpty()) {
				if (XmlFunctions.gsGetXMLText(vParams, "chkSubGroups").bIsNullOrEmpty()) {
					Clause = Clause.gsClauseAnd("s.SupplierGroup=" + Temp.gs2Sql());
				} else {
					// With chkSubGroups set, the chosen group's SupplierGroupTree value serves as
					// a LIKE prefix, taking in every group whose tree starts with it. An empty
					// tree value falls back to the exact group match.
					SubGroupClause = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + Temp.gs2Sql());
					if (SubGroupClause.bIsNotNullOrEmpty()) {
						Clause = Clause.gsClauseAnd("s.SupplierGroup IN " + "(SELECT SupplierGroupName FROM tdSupplierGroups " + "WHERE SupplierGroupTree LIKE " + (SubGroupClause + "%").gs2Sql() + ")");
					} else {
						Clause = Clause.gsClauseAnd("s.SupplierGroup=" + Temp.gs2Sql());
					}
				}
			}
			Param = "cboPeriodFrom:po.BookingPeriod>=$1;" + "cboPeriodTo:po.BookingPeriod<=$1";
			Clause = Clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(Param, vParams));

			//Nur eigene(aktuelle) Mandantennr
			if (XmlFunctions.gsGetXMLText(vParams, "chkAllDivisions").bIsNullOrEmpty()) {
				Clause = Clause.gsClauseAnd("po.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			}

			//Entitäten-Rechte
			string sClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
			if (sClause.bIsNotNullOrEmpty()) {
				// Permission conditions name the tdSuppliers table, which this query aliases as s.
				sClause = StringFunctions.Replace(sClause, "tdSuppliers.", "s.", false);
				Clause = Clause.gsClauseAnd(sClause);
			}

			return Clause;
		}
	}
}
