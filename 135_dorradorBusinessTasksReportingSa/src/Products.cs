/*
 * Builds a paged sales-history report that lists the order positions of one selected product, with
 * a caption, an info prompt, a column header, a body recordset and a page count. msGetClause
 * assembles the WHERE clause from the XML parameters, and both grsGetRptBody and glGetRptPageCount
 * use it, so the rows and the page count are filtered the same way. goGetRptHeader fills the
 * instance fields msColDescEK, sAttrFields and sAttrTables, and grsGetRptBody reads them, so the
 * header must be built on the same instance before the body. Each stage raises an after-event with
 * a DynamicObject, and what the handlers write back into it is used.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Reporting.SalesHistory;

namespace dorrador.BusinessTasks.Reporting.SalesHistory
{
	public class Products : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Appends either the product's external number or a translated "all products" phrase to
		/// the translated base caption. For example, txtProductExt "A-100" gives the translated
		/// base text, then the translated "für Artikel", then "A-100".
		/// </summary>
		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sCaption;
			string sProductExt = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductExt", "");

			sCaption = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kundenkartei");
			if (sProductExt.bIsNotNullOrEmpty()) {
				sCaption += " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "für Artikel") + " " + sProductExt;
			} else {
				sCaption += " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "für alle Artikel");
			}
			return sCaption;
		}
		/// <summary>
		/// nInfoString is ignored. The prompt depends on txtProductExt, while msGetClause filters
		/// on txtProduct, so these two parameters are expected to be set together.
		/// </summary>
		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sProductExt = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductExt", "");

			if (sProductExt.bIsNullOrEmpty()) {
				return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Artikel aus.");
			}else{
				return "";
			}
		}

		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader;
			dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles wfStyleIntern;

			// Users without the SalesRevenue task permission get the EK column with the Hide
			// style; everyone else gets style 0.
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "")){
				wfStyleIntern = 0;
			}else{
				wfStyleIntern = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumStyles.Hide;
			}

			oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
			oRptHeader.gAddItem("70", "Datum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			oRptHeader.gAddItem("70", "Belegart", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			oRptHeader.gAddItem("70", "Belegnr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			oRptHeader.gAddItem("120", "Belegmemo", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
			oRptHeader.gAddItem("100", "Betreff", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
			oRptHeader.gAddItem("100", "Ihr Zeichen", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
			oRptHeader.gAddItem("100", "Ihr Beleg", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
			// This edition check must match the one in grsGetRptBody, because the header items and
			// the body fields line up by position.
			if (dorrador.Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS")){
				oRptHeader.gAddItem("70", "Projektnr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			}
			oRptHeader.gAddItem("70", "Kundennr.", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			oRptHeader.gAddItem("*", "Kurzbezeichnung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			oRptHeader.gAddItem("100", "Beleggruppe", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", 0);
			oRptHeader.gAddItem("50", "Menge", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
			oRptHeader.gAddItem("50", "Einheit", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			// goAddItem returns the item so its number format can be set. "#,##0.00##" shows two
			// to four decimals, so 1234.5 becomes "1,234.50" and 2.125 becomes "2.125".
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeaderItem oHeaderItem = oRptHeader.goAddItem("50", "Einzelpreis", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
			oHeaderItem.sNumberFormat = "#,##0.00##";
			oRptHeader.gAddItem("30", "Wkz", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Left);
			oHeaderItem = oRptHeader.goAddItem("20", "PE", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
			// No decimals are forced here, so 1 shows as "1" and 0.5 as "0.5".
			oHeaderItem.sNumberFormat = "#,##0.####";
			oHeaderItem = oRptHeader.goAddItem("20", "Preis", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
			oHeaderItem.sNumberFormat = "#,##0.00##";
			oRptHeader.gAddItem("50", "Rabatt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
			// The VK label includes the internal currency unit of the client's current period.
			oHeaderItem = oRptHeader.goAddItem("100", "VK (in " + dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", 0);
			oHeaderItem.sNumberFormat = "#,##0.00##";
			// The label is kept in a field because grsGetRptBody looks up this column's show
			// setting under the same text.
			msColDescEK = "EK (in " + dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) + ")";
			oRptHeader.gAddItem("100", msColDescEK, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.Right, "", (int)wfStyleIntern);

			// Fills sAttrFields and sAttrTables by ref, keyed on h.OrderID; grsGetRptBody later
			// appends both to its SQL.
			dorrador.BusinessTasks.Reporting.wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 3000, oRptHeader, true, "h.OrderID", ref sAttrFields, ref sAttrTables);

			DynamicObject po = new DynamicObject();
			po.set_Prop("Params", sParams);
			po.set_Prop("Header", oRptHeader);
			string sRptClass = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report");
			// Handlers can change the header through po before it is returned.
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sRptClass, "", po);

			// Translation runs after the event, so descriptions added by handlers are translated
			// as well.
			oRptHeader.gbTranslateDescriptions(oClientInfo);
			return oRptHeader;
		}

		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			dorrador.Sys.Data.Recordset oRecordset;
			string sFields;
			string sTables;
			string sClause;
			string sOrder;

			int lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// The fields follow the header columns in order. The three "... AS Entity..." columns
			// have no header item of their own; every other field maps to the next header column.
			sFields = " h.SalesDate, t.TypeInitials, h.OrderID AS EntitySalesOrders, h.OrderNumber, o.Memotext, o.ReferenceText,  o.ReferenceSign, o.ReferenceOrderNumber, ";
			if (dorrador.Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS")){
				sFields += "   h.ProjectID AS EntityProjects, h.ProjectNumber, ";
			}
			// The order matchcode wins over the address matchcode. Currency unit and price type
			// are filled only for rows whose OrderPosCombID is 0; combination rows get NULL.
			sFields += "   h.CustomerID AS EntityCustomers,    c.CustomerNumber, COALESCE(o.Matchcode,a.Matchcode),sg.SalesOrderGroupDesc,hp.Quantity, hp.Unit, hp.Price    ,CASE hp.OrderPosCombID WHEN 0 THEN h.CurrencyUnit ELSE NULL END AS CurrencyUnit,    CONVERT(float,hp.PriceUnit),    CASE hp.OrderPosCombID WHEN 0 THEN     ";
			// A PriceType of -1 yields the translated "Brutto", anything else "Netto". gs2Sql
			// embeds each translation as a SQL literal.
			sFields += "      CASE h.PriceType WHEN -1 THEN " + dorrador.Sys.Data.Extensions.gs2Sql(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Brutto")) + " ELSE " + dorrador.Sys.Data.Extensions.gs2Sql(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Netto")) + " END ELSE NULL END,    hp.Discount,    CASE ";

			// The sign is flipped when StateOutput or RevenueStat is negative. For example,
			// InternalPrice 50 with RevenueStat -1 is reported as -50.
			sFields += " WHEN SIGN(t.StateOutput)<0 OR SIGN(t.RevenueStat)<0 THEN hp.InternalPrice * -1 ELSE hp.InternalPrice END AS InternalPrice ";

			// sAttrTables is spliced in before the LEFT JOINs and is empty unless goGetRptHeader
			// ran first.
			sTables = " tdStatSalesOrderHistory AS h    INNER JOIN tdStatSalesOrderPosHistory AS hp ON h.OrderID = hp.OrderID   INNER JOIN tdCustomers AS c ON h.CustomerID = c.CustomerID   INNER JOIN tdAddresses AS a ON c.AddressID = a.AddressID   INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType" + sAttrTables + "   LEFT JOIN tdSalesOrders AS o ON h.OrderID = o.OrderID    LEFT JOIN tdSalesOrderGroups sg ON sg.SalesOrderGroupName = o.SalesOrderGroup";
			sClause = msGetClause(oClientInfo, sParams);

			sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "SalesDate");
			// The sort text may only contain word characters, dots, whitespace, commas and square
			// brackets; anything else empties it. "SalesDate DESC, h.OrderNumber" is kept, while
			// text containing ";" is dropped.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";
			if (sOrder.bIsNotNullOrEmpty()) sOrder += ",";
			// OrderID DESC is always the last sort key. "SalesDate" becomes "SalesDate,h.OrderID
			// DESC", and an empty sort becomes just "h.OrderID DESC".
			sOrder += "h.OrderID DESC";

			// The valuation joins are added only when the EK column is shown. Otherwise an empty
			// literal keeps the field count and position the same.
			if (dorrador.BusinessTasks.Reporting.wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesHistoryProducts", msColDescEK, true)){
				sTables += " LEFT JOIN tdSalesOrderPos sop ON hp.OrderPosID=sop.OrderPosID  LEFT JOIN tdSalesOrderPosCombinations sopc ON hp.OrderPosCombID=sopc.OrderPosCombID ";
				sFields += " ,ISNULL(sopc.ValuationPrice, sop.ValuationPrice) AS ValuationPrice";
			}else sFields += ",'' AS ValuationPrice";
			// Attribute fields come last, after ValuationPrice, in the same order as their header
			// columns.
			sFields += sAttrFields;
			string sRptClass = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report");

			DynamicObject po = new DynamicObject();
			po.set_Prop("Fields", sFields);
			po.set_Prop("Tables", sTables);
			po.set_Prop("Clause", sClause);
			po.set_Prop("Order", sOrder);
			// Handlers may rewrite any of the four SQL parts, and the values are read back before
			// the query runs.
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sRptClass, "", po);
			sFields = po.get_sProp("Fields");
			sTables = po.get_sProp("Tables");
			sClause = po.get_sProp("Clause");
			sOrder = po.get_sProp("Order");

			oRecordset = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			return oRecordset;

		}

		/// <summary>
		/// No footer is produced.
		/// </summary>
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		/// <summary>
		/// sInfoText is left unchanged. The count uses its own join list, so table changes made by
		/// GetReportBody handlers or attribute joins do not reach it.
		/// </summary>
		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			string sClause;
			int lPageSize;
			int lCount, lPageCount;

			lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			sClause = msGetClause(oClientInfo, sParams);

			lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, " tdStatSalesOrderHistory AS h    INNER JOIN tdStatSalesOrderPosHistory AS hp ON h.OrderID = hp.OrderID   INNER JOIN tdCustomers AS c ON h.CustomerID = c.CustomerID   INNER JOIN tdAddresses AS a ON c.AddressID = a.AddressID   INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType LEFT JOIN tdSalesOrders AS o ON h.OrderID = o.OrderID LEFT JOIN tdSalesOrderGroups sg ON sg.SalesOrderGroupName = o.SalesOrderGroup", sClause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (lCount > 0){
				// This is ceiling division. 45 rows at page size 20 give (44 / 20) + 1 = 3 pages,
				// and 40 rows give (39 / 20) + 1 = 2.
				lPageCount = (lCount - 1) / lPageSize + 1;
			} else {
				lPageCount = 0;
			}

			return lPageCount;
		}

		/// <summary>
		/// No group footer is produced.
		/// </summary>
		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Returns a WHERE clause in the aliases h, hp, c, a, t, o and sg. It returns "1=2" without
		/// a product, and " 1=1 " if everything else leaves it empty.
		/// </summary>
		private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sClause, sWherePeriod;
			int lProductID, lOrderType, lSalesTypeID;
			string sParentGroupTree;

			sClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause");
			// The filter text uses full table names, so they are rewritten to the aliases used in
			// the FROM lists.
			sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdCustomers.", "c.", true);
			sClause = dorrador.Sys.Tools.StringFunctions.Replace(sClause, "tdAddresses.", "a.", true);
			string sAttributeClause = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "AttributeClause");
			if (sAttributeClause.bIsNotNullOrEmpty()){
				sAttributeClause = dorrador.Sys.Tools.StringFunctions.Replace(sAttributeClause, "tdSalesOrders.", "o.", false);
				sClause = sClause.gsClauseAnd(sAttributeClause);
			}

			// Each entry pairs a parameter name with a condition in which $1 stands for that
			// parameter's value.
			sWherePeriod = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1';cboPeriodFrom:h.SalesPeriod>='$1';cboPeriodTo:h.SalesPeriod<='$1'";
			sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sWherePeriod, sParams));

			lProductID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProduct", "0"));
			// The third argument adds the condition only when a product ID was parsed.
			sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "hp.ProductID = " + lProductID, lProductID != 0);
			// Without a product, the clause can match no row, so the page count is 0. The
			// ReportClause event is not raised on this path.
			if (lProductID == 0) return "1=2";
			// Unless chkCombinations is set, only rows with OrderPosCombID = 0 are included.
			if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkCombinations", "").bIsNullOrEmpty()) sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "hp.OrderPosCombID=0");

			if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderGroup", "").bIsNotNullOrEmpty()) sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "sg.SalesOrderGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderGroup", "")));

			string sCustomerGroup = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			if (sCustomerGroup.bIsNotNullOrEmpty()){
				if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty()){
					sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "c.CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup));
				} else {
					// With chkSubGroups, the group's tree value T selects every group whose tree
					// starts with T. If no tree is found, this falls back to an exact group match.
					sParentGroupTree = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (sParentGroupTree.bIsNotNullOrEmpty()){
						sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + dorrador.Sys.Data.Extensions.gs2Sql(sParentGroupTree + "%") + ")");
					} else {
						sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "c.CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup));
					}
				}
			}

			// Unless chkAllDivisions is set, rows are limited to the client's current division.
			if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty()) sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

			lOrderType = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrderType", "0"));
			// Values 2 to 4 test single bits of StateOutput. For an integer StateOutput of 6, case
			// 2 fails (6 % 2 = 0), while cases 3 and 4 match (3 % 2 = 1, 1 % 2 = 1). Any other
			// value adds no condition.
			switch (lOrderType)	{
				case 1:
					sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "t.IsOffer = -1 AND t.StateOutput = 0");
					break;
				case 2:
					sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/1) % 2 = 1");
					break;
				case 3:
					sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "ABS(t.StateOutput/2) % 2 = 1");
					break;
				case 4:
					sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
					break;
			}

			lSalesTypeID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderType", "0"));
			// A nonzero cboSalesOrderType narrows the report to that one order type.
			sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "t.OrderType=" + lSalesTypeID, lSalesTypeID != 0);

			string sEntityPermissionClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
			if (sEntityPermissionClause.bIsNotNullOrEmpty()) {
				// The customer permission clause is rewritten to the c alias and combined with
				// AND.
				sEntityPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sEntityPermissionClause, "tdCustomers.", "c.", false);
				sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, sEntityPermissionClause);
			}

			DynamicObject po = new DynamicObject();
			po.set_Prop("Params",sParams);
			po.set_Prop("Clause",sClause);
			string sRptClass = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report");
			// Handlers may replace the whole clause, and whatever they return is used.
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sRptClass, "", po);
			sClause = po.get_sProp("Clause");

			if (sClause.bIsNullOrEmpty()){
				// A non-empty result is guaranteed so that callers always receive a usable
				// condition.
				sClause = " 1=1 ";
			}
			return sClause;
		}

		/// <summary>
		/// These three fields are set by goGetRptHeader and read by grsGetRptBody; until the header
		/// is built they hold empty strings.
		/// </summary>
		private string msColDescEK = "";
		private string sAttrFields = "";
		private string sAttrTables = "";
	}
}
