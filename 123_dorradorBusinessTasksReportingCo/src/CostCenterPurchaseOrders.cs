/*
 * Builds a paged report of purchase orders grouped by cost center, showing each order's turnover
 * and its internal-currency turnover, with a total per cost center. The chkUsePosCostCenter
 * parameter switches every query between two modes. By default an order counts under its header
 * cost center. In position mode each position counts under its own cost center, or under the
 * order's cost center when the position has none. grsGetRptBody, glGetRptPageCount and
 * goGetRptGroupFooter each rebuild the same FROM text through msGetTables and the same WHERE text
 * through msGetClause, so rows, page counts and group totals agree.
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
	public class CostCenterPurchaseOrders : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Rechnungseingangsbelege nach Kostenstelle");
		}

		/// <summary>
		/// Only the group title gets text, by resolving the RptGroupValue parameter as a CostCenter
		/// entity to its description; every other info string is empty.
		/// </summary>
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
			// In position mode a single turnover column replaces Netto and Brutto, because the
			// grouped position query selects one turnover sum. That gives 7 columns instead of 8,
			// and goGetRptGroupFooter adds its extra blank item under the same condition.
			bool bUsePosCost = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkUsePosCostCenter"));
			oHeader = new clsRptHeader();
			oHeader.gAddItem("60", "Belegnr.", wfEnumAligns.galigns_Left);
			oHeader.gAddItem("70", "Belegdatum", wfEnumAligns.galigns_Left);
			oHeader.gAddItem("70", "Lieferant", wfEnumAligns.galigns_Left);
			oHeader.gAddItem("*", "Kurzbez", wfEnumAligns.galigns_Left);
			if (bUsePosCost) {
				oHeader.gAddItem("70", "Umsatz", wfEnumAligns.galigns_Right);
			} else {
				oHeader.gAddItem("70", "Netto", wfEnumAligns.galigns_Right);
				oHeader.gAddItem("70", "Brutto", wfEnumAligns.galigns_Right);
			}
			oHeader.gAddItem("70", "Wkz", wfEnumAligns.galigns_Left);
			oHeader.gAddItem("100", "Umsatz(" + sCurrUnit + ")", wfEnumAligns.galigns_Right);
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsBody = default(Recordset);
			int PageSize = 0;
			string Tables = null;
			string Clause = null;
			string Select = null;
			string Groups = null;
			string Order = null;
			bool bUsePosCost = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkUsePosCostCenter"));
			PageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			Tables = msGetTables(oClientInfo, sParams);
			Clause = msGetClause(oClientInfo, sParams);

			// Positions are summed per order and per effective cost center, so an order whose
			// positions carry different cost centers appears once under each of them. The factor
			// SIGN(pot.Fincancials) * -1 sets the sign by order type: Fincancials 1 gives -1, and
			// Fincancials -3 gives +1.
			if (bUsePosCost) {
				Select = "ISNULL(cc1.CostCenterID,cc2.CostCenterID) as rptGroupValue, po.OrderID as EntityPurchaseOrders, po.OrderNumber, po.OrderDate " + " ,s.SupplierID AS EntitySuppliers, s.SupplierNumber, a.Matchcode " + " ,SUM(pop.Turnover * SIGN(pot.Fincancials) * -1), po.CurrUnit " + " ,SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)";
				Order = "ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), po.OrderNumber";

				// Groups lists every non-aggregated select column, plus the cost center number
				// that Order sorts by.
				Groups = "ISNULL(cc1.CostCenterID,cc2.CostCenterID),ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)," + "s.SupplierID,s.SupplierNumber,a.Matchcode, po.OrderID, po.OrderNumber, po.OrderDate, po.CurrUnit ";
				rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, PageSize, Select, Tables, Clause, Groups, Order);
			} else {
				// Without positions in the join, each row is one order. Net is gross minus tax,
				// and internal turnover comes from a correlated subquery over all of the order's
				// positions.
				Select = "cc.CostCenterID as rptGroupValue, po.OrderID as EntityPurchaseOrders, po.OrderNumber, po.OrderDate " + " ,s.SupplierID AS EntitySuppliers, s.SupplierNumber, a.Matchcode " + " ,(po.OrderSumGross-po.TaxSum) * SIGN(pot.Fincancials) * -1, po.OrderSumGross * SIGN(pot.Fincancials) * -1, po.CurrUnit " + " , (SELECT SUM(InternalTurnover) FROM tdPurchaseOrderPos pop WHERE po.OrderID=pop.OrderID)* SIGN(pot.Fincancials) * -1";
				Order = "cc.CostCenterNumber, po.OrderNumber";
				rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, PageSize, Select, Tables, Clause, "", Order);
			}

			return rsBody;
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int PageSize = 0;
			int RecordCount = 0;
			string Tables = null;
			string Clause = null;
			bool bUsePosCost = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkUsePosCostCenter"));

			PageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			Tables = msGetTables(oClientInfo, sParams);
			Clause = msGetClause(oClientInfo, sParams);

			// The count must match the grouped body rows, so the grouped query is run and its rows
			// counted; a plain count over the position join would count positions instead.
			if (bUsePosCost) {
				string Select = "s.SupplierID";
				string Order = "ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), s.SupplierNumber";
				string Groups = "ISNULL(cc1.CostCenterID,cc2.CostCenterID),ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)," + "s.SupplierID,s.SupplierNumber,a.Matchcode, po.OrderID";
				Recordset rsResult = DataMethods.grsGetDBRecordset(oClientInfo, Select, Tables, Clause, Groups, Order);

				RecordCount = rsResult.RecordCount;
			} else {
				// The tables for this mode have no position join, so an ungrouped count matches
				// the ungrouped body.
				RecordCount = DataMethods.glGetDBCount(oClientInfo, Tables, Clause, "*");
			}

			// Ceiling division: 45 rows with page size 20 give (44 / 20) + 1 = 3 pages, and 40
			// rows give 2.
			if (RecordCount > 0) {
				return ((RecordCount - 1) / PageSize) + 1;
			} else {
				return 0;
			}
		}

		/// <summary>
		/// The total is queried over the whole cost center with the report's filters rather than
		/// summed from the current page.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			clsRptFooter oGroupFooter = new clsRptFooter();
			int lGroupValue = DataTypeFunctions.glCInt(vntGroupValue);
			decimal Turnover = 0;
			string Clause = null;
			string Tables = null;
			bool bUsePosCost = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkUsePosCostCenter"));

			Clause = msGetClause(oClientInfo, sParams);
			Tables = msGetTables(oClientInfo, sParams);

			if (bUsePosCost) {
				// The group value is matched against the same ISNULL expression that produced
				// rptGroupValue in the body.
				Clause = Clause.gsClauseAnd("ISNULL(cc1.CostCenterID,cc2.CostCenterID)=" + lGroupValue);
				Turnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)", Tables, Clause);
			} else {
				Clause = Clause.gsClauseAnd("cc.CostCenterID=" + lGroupValue);
				// The position join is added here so the sum covers the order's positions like the
				// body's subquery does, because msGetTables for this mode has no pop alias.
				Tables += " INNER JOIN tdPurchaseOrderPos pop ON po.OrderID=pop.OrderID";
				Turnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)", Tables, Clause);
			}

			// Footer items follow the header: seven in position mode and eight otherwise, with the
			// total under the last, internal-currency column.
			oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			if (!bUsePosCost) {
				oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			}
			oGroupFooter.gAddItem("", wfEnumAligns.galigns_Right);
			oGroupFooter.gAddItem(Currencies.gsCurrFormat(oClientInfo, Turnover, Currencies.gsCurrUnitInternal(oClientInfo)), wfEnumAligns.galigns_Right);

			return oGroupFooter;
		}

		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			string sTables = null;
			bool bUsePosCost = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkUsePosCostCenter"));
			// LEFT JOINs keep positions whose own or order cost center is missing; msGetClause
			// then drops rows where both are null.
			if (bUsePosCost) {
				sTables = "tdPurchaseOrders po " + " INNER JOIN tdPurchaseOrderPos pop ON pop.OrderID=po.OrderID " + " INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType = pot.OrderType" + " INNER JOIN tdSuppliers s ON po.SupplierID=s.SupplierID " + " LEFT JOIN tdCostCenter cc1 ON pop.CostCenter=cc1.CostCenterID " + " LEFT JOIN tdCostCenter cc2 ON po.CostCenter=cc2.CostCenterID " + " INNER JOIN tdAddresses a ON s.AddressID=a.AddressID ";
			} else {
				// Here the cost center join is INNER, so orders without a header cost center never
				// appear.
				sTables = "tdPurchaseOrders po " + " INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType = pot.OrderType" + " INNER JOIN tdSuppliers s ON po.SupplierID=s.SupplierID " + " INNER JOIN tdCostCenter cc ON po.CostCenter=cc.CostCenterID " + " INNER JOIN tdAddresses a ON s.AddressID=a.AddressID ";
			}
			return sTables;
		}

		private string msGetClause(ClientInfo oClientInfo, string vParams)
		{
			string Clause = "";
			string Temp = null;
			string Param = null;
			string SubGroupClause = null;
			bool bUsePosCost = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(vParams, "chkUsePosCostCenter"));

			// Order types with Fincancials 0 are excluded; their sign factor would make every
			// amount zero.
			Clause = "pot.Fincancials<>0";

			if (bUsePosCost) {
				Clause = Clause.gsClauseAnd("ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber) IS NOT NULL");
				// Each entry pairs a parameter name with a condition that uses $1 for its value.
				// Cost center and supplier bounds are quoted, while booking periods further down
				// are not.
				Param = "txtCostCenterFromExt:ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)>='$1';" + "txtCostCenterToExt:ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)<='$1'";
				Clause = Clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(Param, vParams));
			} else {
				Param = "txtCostCenterFromExt:cc.CostCenterNumber>='$1';" + "txtCostCenterToExt:cc.CostCenterNumber<='$1'";
				Clause = Clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(Param, vParams));
			}
			Param = "txtSupplierFromExt:s.SupplierNumber>='$1';" + "txtSupplierToExt:s.SupplierNumber<='$1'";
			Clause = Clause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(Param, vParams));


			Temp = XmlFunctions.gsGetXMLText(vParams, "cboSupplierGroup");
			if (Temp.bIsNotNullOrEmpty()) {
				// Without chkSubGroups only the exact group matches. With it, every group whose
				// SupplierGroupTree begins with the chosen group's tree value is included, and an
				// empty tree value falls back to the exact match.
				if (XmlFunctions.gsGetXMLText(vParams, "chkSubGroups").bIsNullOrEmpty()) {
					Clause = Clause.gsClauseAnd("s.SupplierGroup=" + Temp.gs2Sql());
				} else {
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
				Clause = Clause.gsClauseAnd("po.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr);
			}

			//Entitäten-Rechte
			string sClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
			if (sClause.bIsNotNullOrEmpty()) {
				// The permission clause names the tdSuppliers table, which this query aliases as
				// s, so the prefix is rewritten before the clause is added.
				sClause = StringFunctions.Replace(sClause, "tdSuppliers.", "s.", false);
				Clause = Clause.gsClauseAnd(sClause);
			}

			return Clause;
		}
	}
}
