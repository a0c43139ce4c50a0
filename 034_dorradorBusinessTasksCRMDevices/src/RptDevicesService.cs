/*
 * Builds a paged report of devices that are due for service. Each active device with a nonzero
 * service interval gets a next service date: its latest matching sales order date plus the
 * interval. Report parameters arrive as an XML string. The private msGetSql helpers turn them into
 * column, table, where and order fragments, and the IRptInterface members combine these for the
 * page count and the page body. goGetRptHeader fills sAttrFields and sAttrTables with the
 * attribute columns of entity 13100, and grsGetRptBody appends them. The header must therefore be
 * requested before the body for attribute columns to appear.
 */
using System.Collections.Generic;
using System;
using System.Data.SqlClient;
using System.Text.RegularExpressions;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;


using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.CRM.Devices
{
	public  class RptDevicesService : IRptInterface
	{
		/// <summary>
		/// Holds the attribute select list and joins that goGetRptHeader writes through ref. Until
		/// that call runs, both are empty and the body query carries no attribute columns.
		/// </summary>
		private string sAttrFields = "";
		private string sAttrTables = "";
		#region  IRptInterface Members
		
		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
            // The where clause can test av13100.Attr_ columns when txtAttributeID is set, so the
            // count query adds this entity 13100 attribute join itself instead of relying on
            // sAttrTables.
            string joinToDevices = "LEFT JOIN tdAttributeValues AS av13100  ON d.DeviceID= av13100.RecordID AND  av13100.EntityID = 13100";

            // The count uses the body table set with the Count clause. msGetSqlClause ignores the
            // query type, so the counted rows follow the same filter as the body rows.
            int lCount = DataMethods.glGetDBCount(oClientInfo, msGetSqlTable(oClientInfo, sParams, enQueryType.Body)+ joinToDevices, msGetSqlClause(oClientInfo, sParams, enQueryType.Count));
            if (lCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division. 45 rows with a page size of 20 give (44 / 20) + 1 = 3 pages,
				// and exactly 40 rows give (39 / 20) + 1 = 2.
				return ((lCount - 1) / lPageSize) + 1;
			}
			else
				return lCount;
		}
		
		/// <summary>
		/// Neither footer method builds anything; both return null.
		/// </summary>
		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null; //clsRptFooter
		}
		
		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null; //clsRptFooter
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			// Items are added in the same order as the body columns. Leaving out the six
			// ENTITY-aliased id columns of msGetSqlColumns, the remaining 21 columns line up with
			// these 21 items, so adding or moving a column here needs the matching change there.
			clsRptHeader oReturnValue = new clsRptHeader();

			oReturnValue.gAddItem("100", "Nächster Service", PublicEnums.wfEnumAligns.taLeft);			
			oReturnValue.gAddItem("150", "Gerät", PublicEnums.wfEnumAligns.taLeft);
			oReturnValue.gAddItem("100", "Artikel", PublicEnums.wfEnumAligns.taLeft);
			oReturnValue.gAddItem("*", "Bezeichnung", PublicEnums.wfEnumAligns.taLeft);
			oReturnValue.gAddItem("100", "Kundennummer", PublicEnums.wfEnumAligns.taLeft);
			oReturnValue.gAddItem("*", "Kunde", PublicEnums.wfEnumAligns.taLeft);
			oReturnValue.gAddItem("100", "Letzter Service", PublicEnums.wfEnumAligns.taLeft);
			oReturnValue.gAddItem("80", "Serviceintervall", PublicEnums.wfEnumAligns.taLeft);
			// From here on, items carry wfStyleOptional; the first eight items are added without a
			// style argument.
			oReturnValue.gAddItem("80", "Lieferant", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Standortadresse", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Projekt", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Artikelnummer Kunde", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Artikel-Seriennummer Kunde", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Artikelbezeichnung Kunde", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Artikelbezeichnung Zusatz Kunde", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Status", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Kaufdatum", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Wartungsvertrag", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Garantie", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);
			oReturnValue.gAddItem("80", "Garantiezeit in Monaten", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);

            oReturnValue.gAddItem("120", "Vertreter", PublicEnums.wfEnumAligns.taLeft, "", (int)PublicEnums.wfEnumStyles.wfStyleOptional);

            // Appends the attribute columns of entity 13100 after the fixed ones, keyed on
            // d.DeviceID. It writes the matching select list and joins into the two fields that
            // grsGetRptBody reads.
            ReportingTools.gAddAttributeColumns(oClientInfo, 13100, oReturnValue, true, "d.DeviceID", ref sAttrFields, ref sAttrTables);
			return oReturnValue; //clsRptHeader
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sFields = null;
			string sTables = null;
			string sGroupBy = null;
			string sClause = null;
			Recordset oReturnValue = null;
			
			// Uses the same reporting page size setting as glGetRptPageCount, so the page numbers
			// here agree with the page count it returned.
			int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// The attribute fields and tables from the last header call are appended to the fixed
			// column list and join chain.
			sFields = msGetSqlColumns(oClientInfo, sParams, enQueryType.Body) + this.sAttrFields;
			sTables = msGetSqlTable(oClientInfo, sParams, enQueryType.Body) + this.sAttrTables;
			// Holds the sort expression from msGetSqlOrder. It goes in as the last argument of
			// grsGetDBRecordsetPage, after an empty string.
			sGroupBy = msGetSqlOrder(oClientInfo, sParams, enQueryType.Body);
			sClause = msGetSqlClause(oClientInfo, sParams, enQueryType.Body);
			oReturnValue = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, "", sGroupBy);
			return oReturnValue; //Recordset
		}

		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			// The caption is passed through the dictionary, so it follows the client's
			// translation.
			return Dictionary.gsTranslate(oClientInfo, "Geräte-Service");
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group title request gets text, read from the RptGroupValue element of the
			// parameters; every other info string is empty.
			if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				return XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
			}
			else
			{
				return "";
			}
		}
		#endregion
		
		/// <summary>
		/// Assembles a full SELECT from the same fragments the report members use. WHERE, GROUP BY
		/// and ORDER BY are added only when their fragment is non-empty. msGetSqlGroupBy always
		/// returns an empty string, so no GROUP BY is emitted.
		/// </summary>
		private string msGetSQL(ClientInfo oClientInfo, string sParams, bool bWithOrder, enQueryType nQueryType = enQueryType.Body)
		{
			string sReturnValue = "";

			//Select
			sReturnValue = "SELECT " + msGetSqlColumns(oClientInfo, sParams, nQueryType) + " FROM " + msGetSqlTable(oClientInfo, sParams, nQueryType);

			//WHERE-conditions
			string sClause = msGetSqlClause(oClientInfo, sParams, nQueryType);
			if (sClause.Length > 0) { sReturnValue = sReturnValue + " WHERE " + sClause; }

			//GROUP-statement
			string sGroupBy = msGetSqlGroupBy(oClientInfo, sParams, nQueryType);
			if (sGroupBy.Length > 0) { sReturnValue = sReturnValue + " GROUP BY " + sGroupBy; }

			//ORDER-statement
			if (bWithOrder == true)
			{
				string sOrder = msGetSqlOrder(oClientInfo, sParams, nQueryType);
				if (sOrder.Length > 0) { sReturnValue = sReturnValue + " ORDER BY " + sOrder; }
			}

			return sReturnValue;
		}
		
		/// <summary>
		/// Count queries select only d.DeviceID; every other query type falls to the default branch
		/// with the full list. Each column ends with a line break, and only the last one has no
		/// trailing comma.
		/// </summary>
		private string msGetSqlColumns(ClientInfo oClientInfo, string sParams, enQueryType nQueryType = enQueryType.Body)
		{
			string sReturnValue = "";

			switch (nQueryType)
			{
				case enQueryType.Count:

					sReturnValue = sReturnValue + "	d.DeviceID" + Sys.Tools.StringFunctions.vbCrLf();
					break;
				default:
                    // The next service date adds the service interval to the last matching order
                    // date. This is the same expression the due date filter and the
                    // NextServiceDate sort use. It is null when the device has no matching order.
                    sReturnValue = sReturnValue + "	dh.LastSalesOrderDate+d.ServiceIntervalDays AS NextServiceDate," + Sys.Tools.StringFunctions.vbCrLf();
                    sReturnValue = sReturnValue + "	d.DeviceID AS ENTITYDevices," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.DeviceNumber," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.ProductID AS ENTITYProducts," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.ProductNumber," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.ProductMatchcode," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerID AS ENTITYCustomers," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerNumber," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerMatchcode," + Sys.Tools.StringFunctions.vbCrLf();
					// The last service is taken as the newest matching sales order date from the
					// dh subquery.
					sReturnValue = sReturnValue + "	dh.LastSalesOrderDate AS LastServiceDate," + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.ServiceIntervalDays," + Sys.Tools.StringFunctions.vbCrLf();
                    sReturnValue = sReturnValue + "	d.SupplierID AS ENTITYSuppliers, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	s.SupplierNumber, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.LocationAddressID AS ENTITYAddresses, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.LocationMatchcode, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.ProjectID AS ENTITYProjects, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	pr.ProjectNumber, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerProductNumber, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerProductSerialNumber, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerProductName1, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.CustomerProductName2, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	ds.StateDesc, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.PurchaseDate, " + Sys.Tools.StringFunctions.vbCrLf();
					// A flag stored as -1 shows as 'x'. Any other value, null included, gives an
					// empty cell. These two columns have no alias.
					sReturnValue = sReturnValue + "	CASE WHEN d.MaintenanceAgreement=-1 THEN 'x' ELSE '' END, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	CASE WHEN d.Guarantee=-1 THEN 'x' ELSE '' END, " + Sys.Tools.StringFunctions.vbCrLf();
					sReturnValue = sReturnValue + "	d.GuaranteeTimeMonth, " + Sys.Tools.StringFunctions.vbCrLf();
					// The matchcode of the address linked to the customer's representative feeds
					// the Vertreter column.
					sReturnValue = sReturnValue + "	a.Matchcode" + Sys.Tools.StringFunctions.vbCrLf();
					break;
			}
			return sReturnValue;
		}
		
		/// <summary>
		/// Join chain shared by the count and body queries. dh is a derived table holding the
		/// newest sales order date per device, taken from history rows with OrderType 'SalesOrder'.
		/// It is joined with LEFT JOIN, so devices without such orders still appear at this stage
		/// with a null date.
		/// </summary>
		private string msGetSqlTable(ClientInfo oClientInfo, string sParams, enQueryType nQueryType = enQueryType.Body)
		{
		// Only a positive parsed value narrows the subquery to that so.OrderType. Zero or a
		// negative value leaves every order type in.
		int lOrderType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//cboSalesOrderTypeServiceCalc", ""));
			string sReturnValue = "";
			sReturnValue = sReturnValue + "	vwDevices d " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "	LEFT JOIN ( " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "		SELECT dh.DeviceID,MAX(so.OrderDate) AS LastSalesOrderDate " + Sys.Tools.StringFunctions.vbCrLf();
	        sReturnValue = sReturnValue + "	    FROM vwDeviceHistory dh " + Sys.Tools.StringFunctions.vbCrLf();
	        sReturnValue = sReturnValue + "		    INNER JOIN tdSalesOrders so ON dh.SalesOrderID=so.OrderID " + Sys.Tools.StringFunctions.vbCrLf();
            sReturnValue = sReturnValue + "	        AND dh.OrderType='SalesOrder' " + Sys.Tools.StringFunctions.vbCrLf();
		if(lOrderType>0)
		sReturnValue = sReturnValue + "	        AND so.OrderType="+lOrderType+" " + Sys.Tools.StringFunctions.vbCrLf();
            sReturnValue = sReturnValue + "	    GROUP BY dh.DeviceID " + Sys.Tools.StringFunctions.vbCrLf();
            sReturnValue = sReturnValue + "	) dh ON d.DeviceID=dh.DeviceID " + Sys.Tools.StringFunctions.vbCrLf();
            sReturnValue = sReturnValue + "	LEFT JOIN tdProducts p ON d.ProductID=p.ProductID " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "	LEFT JOIN tdSuppliers s ON d.SupplierID=s.SupplierID " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "	LEFT JOIN tdProjects pr ON d.ProjectID=pr.ProjectID " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "	LEFT JOIN tdDeviceStates ds ON d.DeviceStateID=ds.StateID " + Sys.Tools.StringFunctions.vbCrLf();
			// Customer, representative and the representative's address are chained so that the
			// Vertreter column and the representative filter can reach r and a.
			sReturnValue = sReturnValue + "	LEFT JOIN tdCustomers c ON c.CustomerID=d.CustomerID " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "    LEFT JOIN tdRepresentatives r on r.RepresentativeID = c.Representative " + Sys.Tools.StringFunctions.vbCrLf();
			sReturnValue = sReturnValue + "    LEFT JOIN tdAddresses a on a.AddressID = r.AddressID " + Sys.Tools.StringFunctions.vbCrLf();
			return sReturnValue;
		}
		
		/// <summary>
		/// Builds the where clause by chaining conditions through gsClauseAnd. The query type is
		/// never consulted, so the count and body share one filter.
		/// </summary>
		private string msGetSqlClause(ClientInfo oClientInfo, string sParams, enQueryType nQueryType = enQueryType.Body)
		{
			string sReturnValue = "";
			// Fixed conditions: a null or zero service interval excludes a device, as does any
			// InActive value other than 0.
			sReturnValue = DataTools.gsClauseAnd(sReturnValue, "ISNULL(d.ServiceIntervalDays,0)<>0");
			sReturnValue = DataTools.gsClauseAnd(sReturnValue, "d.InActive=0");

			//CustomerFrom
			string sCustomerFrom = DataTypeFunctions.gsCStr(XmlFunctions.gsGetXMLText(sParams, "//txtCustomerFromExt", ""));
			// Each customer and product bound is quoted with gsStr2Sql and applies only when
			// given, so an empty From or To leaves that side of the range open.
			if (sCustomerFrom.bIsNotNullOrEmpty()) { sReturnValue = DataTools.gsClauseAnd(sReturnValue, "d.CustomerNumber>=" + DataTools.gsStr2Sql(sCustomerFrom)); }

			//CustomerTo
			string sCustomerTo = DataTypeFunctions.gsCStr(XmlFunctions.gsGetXMLText(sParams, "//txtCustomerToExt", ""));
			if (sCustomerTo.bIsNotNullOrEmpty()) { sReturnValue = DataTools.gsClauseAnd(sReturnValue, "d.CustomerNumber<=" + DataTools.gsStr2Sql(sCustomerTo)); }

			//ProductFrom
				string sProductFrom = DataTypeFunctions.gsCStr(XmlFunctions.gsGetXMLText(sParams, "//txtProductFromExt", ""));
			if (sProductFrom.bIsNotNullOrEmpty()) { sReturnValue = DataTools.gsClauseAnd(sReturnValue, "p.ProductNumber>=" + DataTools.gsStr2Sql(sProductFrom)); }

			//ProductTo
			string sProductTo = DataTypeFunctions.gsCStr(XmlFunctions.gsGetXMLText(sParams, "//txtProductToExt", ""));
			if (sProductTo.bIsNotNullOrEmpty()) { sReturnValue = DataTools.gsClauseAnd(sReturnValue, "p.ProductNumber<=" + DataTools.gsStr2Sql(sProductTo)); }

			//Produktgruppe
			string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			// With chkSubGroups empty, only the exact group matches. Otherwise the group's
			// ProductGroupTree is looked up, and every group whose tree starts with that value
			// matches through LIKE. If no tree is found, the exact group is used instead.
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
				{
					sReturnValue = DataTools.gsClauseAnd(sReturnValue, "p.ProductGroup=" + DataTools.gsStr2Sql(sProductGroup));
				}
				else
				{
					string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + DataTools.gsStr2Sql(sProductGroup));

					if (sGroupTree.bIsNotNullOrEmpty())
						sReturnValue = DataTools.gsClauseAnd(sReturnValue, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + DataTools.gsStr2Sql(sGroupTree + "%") + ")");
					else
						sReturnValue = DataTools.gsClauseAnd(sReturnValue, "p.ProductGroup=" + DataTools.gsStr2Sql(sProductGroup));
				}
			}
			string sServiceDueDate = DataTypeFunctions.gsCStr(XmlFunctions.gsGetXMLText(sParams, "//txtServiceDueDate", ""));
			// The due date filter is skipped unless the text parses as a date. When it applies,
			// only devices whose next service date falls on or before that date remain.
			if (sServiceDueDate.bIsNotNullOrEmpty() && DataTypeFunctions.gbDate(sServiceDueDate)) { sReturnValue = DataTools.gsClauseAnd(sReturnValue, "(dh.LastSalesOrderDate+d.ServiceIntervalDays)<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sServiceDueDate))); }
			// Always applied. It drops devices with no matching sales order, because their
			// left-joined date is null, so every row has a next service date.
			sReturnValue = DataTools.gsClauseAnd(sReturnValue, "dh.LastSalesOrderDate+d.ServiceIntervalDays IS NOT NULL");
			// A representative ID of 0 means no filter; any other value must match the customer's
			// representative.
			int lRepID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtRepresentative", ""));
			if (lRepID != 0) {
				sReturnValue = DataTools.gsClauseAnd(sReturnValue, "r.RepresentativeID = "+lRepID.ToString());
			}
			string sAttributeID = DataTypeFunctions.gsCStr(XmlFunctions.gsGetXMLText(sParams, "//txtAttributeID", ""));
			// The attribute ID is spliced into a column name, so it is used only when it consists
			// solely of word characters. The condition keeps devices whose attribute value is -1
			// and needs the av13100 join in the table list.
			if(!string.IsNullOrEmpty(sAttributeID) && Regex.IsMatch(sAttributeID, @"^\w+$")) {
				sReturnValue = DataTools.gsClauseAnd(sReturnValue, "av13100.Attr_"+sAttributeID+"=-1");
			}


			return sReturnValue;
		}
		
		/// <summary>
		/// Returns an empty fragment for every query type.
		/// </summary>
		private string msGetSqlGroupBy(ClientInfo oClientInfo, string sParams, enQueryType nQueryType = enQueryType.Body)
		{
			string sReturnValue = "";
			return sReturnValue;
		}
		
		/// <summary>
		/// cboOrder picks the sort: NextServiceDate or CustomerNumber. Any other value, a missing
		/// one included, sorts by device number.
		/// </summary>
		private string msGetSqlOrder(ClientInfo oClientInfo, string sParams, enQueryType nQueryType = enQueryType.Body)
		{
			string sReturnValue = "";
			switch (XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""))
			{
				case "NextServiceDate":
					sReturnValue = "dh.LastSalesOrderDate+d.ServiceIntervalDays";
					break;
				case "CustomerNumber":
					sReturnValue = "d.CustomerNumber";
					break;
				default:
					sReturnValue = "d.DeviceNumber";
					break;
			}
			return sReturnValue;
		}
		/// <summary>
		/// Query type passed to the fragment builders. Only msGetSqlColumns treats Count
		/// differently from the other values.
		/// </summary>
		private enum enQueryType
		{
			Count = 0,
			Body = 1,
			GroupFooter = 2,
			ReportFooter = 3
		}
	}
}
