/*
 * Reports the cost rows of production order positions, joined to their cost types, through
 * IRptInterface. Header and body both turn the XML in sParams into a comma list of position IDs
 * and select from tdProductionOrderPositionCosts with an IN clause on that list. The body then
 * rewrites each CostValue from the position's produced quantity to the requested print quantity.
 * Footers are null and the report has one page.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;
using Functions = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
	public class ProductionOrderPosWorkprocessCosts : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Produktionsauftragspositionszeiten");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		/// <summary>
		/// Lists the columns of the joined cost query as header items with database descriptions;
		/// if sParams does not load, only the translation step runs.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader goGetRptHeader = new clsRptHeader();
			XmlDocument oXml = new XmlDocument();
			XmlNode oNode;
			int lOrderPosID;
			int lOrderID;
			string sPosIDs="";

			if (oXml.loadXML(sParams))
			{
				// The ID list is built from one of three sources: a single position, all
				// work-process positions of an order, or every position in
				// tdProductionOrderPositions.
				oNode = oXml.selectSingleNode("//txtOrderPosID");
				Recordset rsPos;
				if (oNode != null)
				{
					// A single position gives a one-item list, e.g. 17 becomes "17".
					lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
					sPosIDs = DataTypeFunctions.gsCStr(lOrderPosID);
				}
				else
				{
					oNode = oXml.selectSingleNode("//txtOrderNumber");
					if (oNode != null)
					{
						lOrderID = DataTypeFunctions.glCInt(oNode.text);

						// With grouping on, the order's work-process position IDs are joined with
						// commas: positions 4, 7 and 9 give "4,7,9".
						rsPos = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfEnumPosTypeWorkProcess, true);
						while (!rsPos.EOF)
						{
							if (!(sPosIDs == ""))
								sPosIDs = sPosIDs + "," + rsPos.get_Fields("ProductionOrderPosID").lValue;
							else
								sPosIDs += rsPos.get_Fields("ProductionOrderPosID").lValue;
							rsPos.MoveNext();
						}
						rsPos.Close();
					}
					else
					{
						// With neither node present, every ProductionOrderPosID in
						// tdProductionOrderPositions goes into the list.
						rsPos = DataMethods.grsGetDBRecordset(oClientInfo, "ProductionOrderPosID", "tdProductionOrderPositions");
						while (!rsPos.EOF)
						{
							if (!(sPosIDs == ""))
								sPosIDs = sPosIDs + "," + rsPos.get_Fields("ProductionOrderPosID").lValue;
							else
								sPosIDs += rsPos.get_Fields("ProductionOrderPosID").lValue;
							rsPos.MoveNext();
						}
						rsPos.Close();
					}
				}

				// If sPosIDs stays empty, the clause matches no rows.
				Recordset rsHeader = DataMethods.grsGetDBRecordset(oClientInfo, "*,ct.CostDesc", "tdProductionOrderPositionCosts popc INNER JOIN tdCostTypes ct ON popc.CostTypeID=ct.CostTypeID", (sPosIDs == "" ? "1=0" : "ProductionOrderPosID IN(" + sPosIDs + ")"));

				// An empty cost result gets a blank row before its fields are listed.
				if (rsHeader.EOF)
					rsHeader.AddNew();

				foreach (Field oField in rsHeader.Fields)
					goGetRptHeader.gAddItem("50", Dictionary.gsGetDBFieldDescription(oClientInfo, oField.Name));
			}

			goGetRptHeader.gbTranslateDescriptions(oClientInfo);

			return goGetRptHeader;
		}

		/// <summary>
		/// Returns the cost rows for the requested positions with CostValue rescaled to the print
		/// quantity, or null when sParams does not load.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset grsGetRptBody = null;
			XmlDocument oXml = new XmlDocument();
			XmlNode oNode;
			int lOrderPosID;
			int lOrderID;
			string sPosIDs="";

			oXml = new XmlDocument();
			if (oXml.loadXML(sParams))
			{
				decimal decQuantity=0;
				decimal decOverallProducedQuantity=0;
				// A missing or unconvertible print quantity leaves decQuantity at 0, which then
				// turns every cost with a nonzero produced quantity into 0.
				try
				{
					decQuantity = DataTypeFunctions.gcCCur(oXml.selectSingleNode("//txtOrderPrintQuantity").text);
				}
				catch (Exception ex) {}

				oNode = oXml.selectSingleNode("//txtOrderPosID");
				Recordset rsPos;
				if (oNode != null)
				{
					lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
					sPosIDs = DataTypeFunctions.gsCStr(lOrderPosID);
				} 
				else
				{
					// Unlike the header, this has no fallback to all positions; the order number
					// node is read directly.
					oNode = oXml.selectSingleNode("//txtOrderNumber");
					lOrderID = DataTypeFunctions.glCInt(oNode.text);
					// Collects the order's work-process position IDs, with grouping on, into the
					// comma list used by the IN clause.
					rsPos = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfEnumPosTypeWorkProcess, true);
						
					while (!rsPos.EOF)
					{
						if (!(sPosIDs == ""))
							sPosIDs = sPosIDs + "," + rsPos.get_Fields("ProductionOrderPosID").lValue;
						else
							sPosIDs += rsPos.get_Fields("ProductionOrderPosID").lValue;
						rsPos.MoveNext();
					}
					rsPos.Close();
				}

				bool bPrintMode = false;
				oNode = oXml.selectSingleNode("//txtPrintMode");
				if (oNode != null)
					bPrintMode = DataTypeFunctions.gbCBool(oNode.text);

				// Same select list, join and clause as the header, so header items and body
				// columns line up.
				grsGetRptBody = DataMethods.grsGetDBRecordset(oClientInfo, "*,ct.CostDesc", "tdProductionOrderPositionCosts popc INNER JOIN tdCostTypes ct ON popc.CostTypeID=ct.CostTypeID", (sPosIDs == "" ? "1=0" : "ProductionOrderPosID IN(" + sPosIDs + ")"));

				if (grsGetRptBody.EOF)
				{
					// Print mode returns an empty result untouched; otherwise a blank row is
					// added.
					if (!bPrintMode)
						grsGetRptBody.AddNew();
				}
				else
				{
					while (!grsGetRptBody.EOF)
					{
						// For each cost row, the row's order is looked up from its position, then
						// the produced quantity for that order and position is fetched.
						decOverallProducedQuantity = Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, 
							DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" + grsGetRptBody.get_Fields("ProductionOrderPosID").lValue), 
							grsGetRptBody.get_Fields("ProductionOrderPosID").lValue);

						// Scales the cost from produced to printed quantity: 200 / 50 * 10 = 40. A
						// produced quantity of 0 leaves the cost unscaled.
						if (decOverallProducedQuantity != 0)
							grsGetRptBody.get_Fields("CostValue").Value = grsGetRptBody.get_Fields("CostValue").cValue / decOverallProducedQuantity * decQuantity;
						// Advancing after each update visits every cost row once; MoveFirst then
						// rewinds for the report.
						grsGetRptBody.MoveNext();
					}
					grsGetRptBody.MoveFirst();
				}
			}
			return grsGetRptBody;
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// One page only; the body does not use lPage.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			return 1;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			return "";
		}
	}
}
