/*
 * Produces a paged report of external production orders with their purchase order, supplier,
 * product, quantity and linked production or PPS order, and optionally a Wareneingang order.
 * msGetTables supplies one join and msGetClause one filter. grsGetRptBody and glGetRptPageCount
 * both use them, so the page count matches the rows. The filter either selects a single purchase
 * order ID or combines number ranges, a date range, an order state and a division limit, all read
 * from the parameter XML. grsGetRptBody then fills the State column per row and, when the
 * Wareneingang column is enabled, looks up a matching order for each row.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
	public class ExternalProductionOrders : IRptInterface
	{
		/// <summary>
		/// The caption is the translated report title; the parameters are not read.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string vntRetVal;

			vntRetVal = Dictionary.gsTranslate(oClientInfo, "Fremdfertigungsaufträge");

			return vntRetVal;
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			string vntRetVal = "";

			return vntRetVal;
		}

		/// <summary>
		/// The header has the same columns as the deleted-PO variant plus a Wareneingang column.
		/// grsGetRptBody fills that column only when the report setting shows it.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			oHeader.gAddItem("60", "Datum");
			oHeader.gAddItem("*", "Beschreibung");
			oHeader.gAddItem("90", "Bestellung");
			oHeader.gAddItem("90", "Lieferant");
			oHeader.gAddItem("90", "Artikelnr.");
			oHeader.gAddItem("200", "Name");			
			oHeader.gAddItem("60", "Menge");
			oHeader.gAddItem("30", "ME");
			oHeader.gAddItem("60", "Status");
			oHeader.gAddItem("90", "Produktionsauftrag");
			oHeader.gAddItem("90", "Wareneingang", default(wfEnumAligns), "", 512);
			oHeader.gbTranslateDescriptions(oClientInfo);

			return oHeader;
		}

		/// <summary>
		/// Reads page lPage using the reporting page size, then sets State and, if enabled, the
		/// Wareneingang data on each row.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sColumns;
			string[] vStateNames = new string[4];
			string sTable, sClause, sOrderBy;

			vStateNames[0] = "Neu";
			vStateNames[1] = "Bestellung";
			vStateNames[2] = "Lagerbuchung";
			vStateNames[3] = "Abgeschlossen";
			Dictionary.gbTranslateArray(oClientInfo, ref vStateNames);

			// Quantity takes the variant position's quantity first and falls back to the position
			// quantity. WEOrderNumber and Entity_hiddenEntityType start as NULL and 0, and the
			// loop overwrites them only when a Wareneingang order is found.
			sColumns = "ep.OrderDate, ep.OrderID AS EntityExternalProductionOrders, ep.OrderDesc, po.OrderID AS EntityPurchaseOrders, ep.OrderNumber, po.SupplierID as EntitySuppliers, po.SupplierNumber, pop.ProductID as EntityProducts, pop.ProductNumber, pop.Name1, ISNULL(popv.Quantity,pop.Quantity) as Quantity, pop.Unit, '' AS State, tdPPSOrders.PPSOrderID AS EntityPPSOrders, isnull(p.OrderNumber,tdPPSOrders.PPSOrderNumber) AS OrderNumber,0 AS Entity_hiddenEntityType,NULL AS WEOrderNumber,(select count(*) from tdExternalProductionOrderSessions where tdExternalProductionOrderSessions.OrderID = ep.OrderID )  as HiddenStockSessionID, ep.Completed as HiddenCompleted, ep.ManualStockFlag as HiddenStockFlag, 'PurchaseOrders' AS hiddenEntityType";

			sTable = msGetTables(oClientInfo, sParams);
			sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// The sort text is dropped unless it holds only word characters, dots, whitespace,
			// commas and brackets.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderBy ?? "", @"^[\w\.\s,\[\]]*$")) sOrderBy = "";
			rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sColumns, sTable, msGetClause(oClientInfo, sParams), "", sOrderBy);

			string sReport = XmlFunctions.gsGetXMLText(sParams, "Report", "");
			// The Wareneingang setting is read once before the loop. When it is off, every row
			// keeps the NULL number and 0.
			bool bShowWE = ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Wareneingang", true);

			
			while (!rs.EOF)
			{
				// The tests run in the same order as the state names: completed first, then ID 0,
				// then no sessions with no manual stock flag, and otherwise Lagerbuchung.
				if (rs["HiddenCompleted"].bValue == true)
					rs["State"].Value = vStateNames[3];
				else if (rs["EntityExternalProductionOrders"].lValue == 0)
                    rs["State"].Value = vStateNames[0];
                else if (rs["HiddenStockSessionID"].lValue == 0 && !rs["HiddenStockFlag"].bValue)
                    rs["State"].Value = vStateNames[1];
                else
                    rs["State"].Value = vStateNames[2];

				if (bShowWE == true)
				{
					// WE 
                    int lWEOrderID = 0;
                    // Looks for a purchase order with OrderType=3 that has a position whose
                    // ReferencePosID points to a position of this row's purchase order; 0 is the
                    // default when none matches. This runs one or two extra queries per row.
                    lWEOrderID = DataMethods.glGetDBValue(oClientInfo,"OrderID","tdPurchaseOrders", "OrderType=3 AND OrderID IN (SELECT DISTINCT OrderID FROM tdPurchaseOrderPos WHERE ReferencePosID IN (SELECT OrderPosID FROM tdPurchaseOrderPos AS sop WHERE OrderID=" + rs["EntityPurchaseOrders"].lValue + "))",0,dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
										
                    if (lWEOrderID > 0)
                    {
						rs["WEOrderNumber"].Value = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdPurchaseOrders", "OrderID=" + lWEOrderID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						// The found order ID is stored next to its number in
						// Entity_hiddenEntityType.
						rs["Entity_hiddenEntityType"].Value = lWEOrderID;
                    }
				}

				rs.MoveNext();
			}

			return rs;
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		/// <summary>
		/// Rounds the row count up to whole pages: 21 rows at page size 20 give (20 / 20) + 1 = 2,
		/// and 0 rows give 0.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			int lCount;

			lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "*");
			if (lCount > 0) 
				return ((lCount - 1) / lPageSize) + 1;
			else
				return 0;
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		//////// Private functions //////////
		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			string sTables;

			// The popv join matches a variant row only when its VariantID, read as 0 when null,
			// equals ep.VariantID. So an external order with VariantID 0 can match a variant row
			// whose VariantID is null.
			sTables = "tdExternalProductionOrders ep " +
				" LEFT JOIN tdPurchaseOrders po ON ep.PurchaseOrderID = po.OrderID" +
				" LEFT JOIN tdPurchaseOrderPos pop ON ep.PurchaseOrderPosID=pop.OrderPosID " +
				" left join tdProductionOrderPositionStates pops on pops.ProductionOrderPositionStateID = pop.ProductionOrderPosStateID " +
				" left join tdProductionOrders p on p.ProductionOrderID = pops.ProductionOrderID " + 
                " left join tdPPSOrderPositions on tdPPSOrderPositions.PPSOrderPosID = pop.PPSOrderPosID " +
                " left join tdPPSOrders on tdPPSOrderPositions.PPSOrderID = tdPPSOrders.PPSOrderID" +
                " left join tdPurchaseOrderPosVariants popv ON pop.OrderPosID=popv.OrderPosID AND ep.VariantID=ISNULL(popv.VariantID,0)";
			return sTables;
		}

		private string msGetClause (ClientInfo oClientInfo, string sParams)
		{
			string sClause = "";
			string sSettings;
			string sState;
			string sDateFrom;
			string sDateTo;
			int lPPSOrderID;

			// A positive txtDeletedPurchaseOrderID selects only external orders of that purchase
			// order, and every other filter below is skipped.
			if ((lPPSOrderID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtDeletedPurchaseOrderID", ""))) > 0)
				sClause = "ep.PurchaseOrderID=" + lPPSOrderID;
			else
			{

                // Each entry pairs a parameter name with a condition whose $1 takes that
                // parameter's value. The PPS number ranges compare against the production order
                // number, or the PPS order number when that is null, which is the same value the
                // body shows.
                sSettings = "txtOrderFromExt:po.OrderNumber>='$1';" +
					"txtOrderToExt:po.OrderNumber<='$1';" +
					"txtSupplierFromExt:po.SupplierNumber>='$1';" +
					"txtSupplierToExt:po.SupplierNumber<='$1';" +
					"txtProductFromExt:pop.ProductNumber>='$1';" +
					"txtProductToExt:pop.ProductNumber<='$1';" +
                    "txtPPSOrderNumberFromExt:isnull(p.OrderNumber,tdPPSOrders.PPSOrderNumber)>='$1';" +
                    "txtPPSOrderNumberToExt:isnull(p.OrderNumber,tdPPSOrders.PPSOrderNumber)<='$1';";

				sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSettings, sParams));

				sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
				sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");

				// Dates that fail gbDate are ignored. The To date is moved one day forward and
				// compared with <, so orders at any time on the To day are included.
				if (DataTypeFunctions.gbDate(sDateFrom))
					sClause = DataTools.gsClauseAnd(sClause, "ep.OrderDate>=" + DataTools.gsDate2Sql(sDateFrom));
				if (DataTypeFunctions.gbDate(sDateTo))
					sClause = DataTools.gsClauseAnd(sClause, "ep.OrderDate<" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDateTo).AddDays(1)));

				sState = XmlFunctions.gsGetXMLText(sParams, "cboOrderState", "");
				// cboOrderState 1 needs a purchase order, not completed and no stock sessions; 2
				// needs not completed with at least one session; 3 needs Completed=-1; -1 needs
				// not completed. Any other value, including empty, adds no state filter.
				if (sState == "1")      //Bestellung
					sClause = DataTools.gsClauseAnd(sClause, "ep.PurchaseOrderID<>0" +
                        " AND ep.Completed=0" +
                        " AND (select count(*)" +
                        " from tdExternalProductionOrderSessions" +
                        " where tdExternalProductionOrderSessions.OrderID = ep.OrderID ) = 0");
				else if (sState == "2") //Lagerbuchung
					sClause = DataTools.gsClauseAnd(sClause, "ep.Completed=0" +
                        " AND (select count(*)" +
                        " from tdExternalProductionOrderSessions" +
                        " where tdExternalProductionOrderSessions.OrderID = ep.OrderID ) > 0");
				else if (sState == "3") //Abgeschlossen
					sClause = DataTools.gsClauseAnd(sClause, "ep.Completed=-1");
				else if (sState == "-1")//alle Offenen
					sClause = DataTools.gsClauseAnd(sClause, "ep.Completed=0");


				// Unless chkAllDivisions has a value, only orders of the user's current division
				// are shown.
				if ((XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")).bIsNullOrEmpty())
					sClause = DataTools.gsClauseAnd(sClause, "ep.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			}

			return sClause;
		}
	}
}
