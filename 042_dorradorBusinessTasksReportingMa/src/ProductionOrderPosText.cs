/*
 * Reports the text positions of a production order through IRptInterface, in the same shape as the
 * product and work-process variants. Both header and body parse the XML in sParams independently.
 * They resolve the order and the sub-position grouping from it, then query
 * Functions.grsProductionOrderPositions with the text position type. The header lists the column
 * descriptions, and the body returns the rows, optionally reduced to one position.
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
	public class ProductionOrderPosText : IRptInterface
	{
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Produktionsauftragspositionen");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		/// <summary>
		/// Walks the columns of the text-position recordset and adds one item per field with its
		/// database description; descriptions are translated even when sParams fails to load and
		/// nothing was added.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader goGetRptHeader = new clsRptHeader();
			XmlDocument oXml = new XmlDocument();
			XmlNode oNode;
			int lOrderPosID = 0;
			int lOrderID = 0;

			if (oXml.loadXML(sParams))
			{
				// The position's order comes from tdProductionOrderPositions, e.g. txtOrderPosID
				// 42 selects ProductionOrderID where ProductionOrderPosID=42.
				oNode = oXml.selectSingleNode("//txtOrderPosID");
				if (oNode != null)
				{
					lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
					lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID="+ lOrderPosID);
				}

				// Not in an else branch, so when both nodes are sent, the order number given here
				// wins over the one looked up for the position.
				oNode = oXml.selectSingleNode("//txtOrderNumber");
				if (oNode != null)
					lOrderID = DataTypeFunctions.glCInt((oNode.text));

				// Grouping follows txtSubPO if present, otherwise chkSubPO, and is false when both
				// are absent.
				bool bGroupSubPos = true;
				oNode = oXml.selectSingleNode("//txtSubPO");
				if (oNode != null)
					bGroupSubPos = DataTypeFunctions.gbCBool(oNode.text);
				else
				{
					bGroupSubPos = false;
					oNode = oXml.selectSingleNode("//chkSubPO");
					if (oNode != null)
						bGroupSubPos = DataTypeFunctions.gbCBool(oNode.text);
				}

				Recordset rsPos = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfEnumPosTypeText, bGroupSubPos);

				// A blank row is added to an empty result before the columns are walked.
				if (rsPos.EOF)
					rsPos.AddNew();

				foreach (Field oField in rsPos.Fields)
					goGetRptHeader.gAddItem("50", Dictionary.gsGetDBFieldDescription(oClientInfo, oField.Name));
			}

			goGetRptHeader.gbTranslateDescriptions(oClientInfo);

			return goGetRptHeader;
		}

		/// <summary>
		/// Produces the text-position rows for the body; null when sParams cannot be loaded,
		/// otherwise the recordset from Functions.grsProductionOrderPositions, possibly trimmed.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset grsGetRptBody = null;
			XmlDocument oXml = new XmlDocument();
			XmlNode oNode;
			int lOrderPosID = 0;
			int lOrderID = 0;

			oXml = new XmlDocument();
			if (oXml.loadXML(sParams))
			{
				decimal decQuantity = 0;
				// A missing node or unconvertible text throws inside the try and keeps the
				// quantity at 0.
				try
				{
					decQuantity = DataTypeFunctions.gcCCur(oXml.selectSingleNode("//txtOrderPrintQuantity").text);
				}
				catch (Exception ex) {}

				// A given position ID decides the order; txtOrderNumber is consulted only without
				// it.
				oNode = oXml.selectSingleNode("//txtOrderPosID");
				if (oNode != null)
				{
					lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
					lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID="+ lOrderPosID);
				} 
				else
				{
					oNode = oXml.selectSingleNode("//txtOrderNumber");
					if (oNode != null)
						lOrderID = DataTypeFunctions.glCInt(oNode.text);	
				}

				bool bGroupSubPos = true;
				oNode = oXml.selectSingleNode("//txtSubPO");
				if (oNode != null)
					bGroupSubPos = DataTypeFunctions.gbCBool(oNode.text);
				else
				{
					bGroupSubPos = false;
					oNode = oXml.selectSingleNode("//chkSubPO");
					if (oNode != null)
						bGroupSubPos = DataTypeFunctions.gbCBool(oNode.text);
				}

				grsGetRptBody = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfEnumPosTypeText, bGroupSubPos, decQuantity);

				bool bPrintMode = false;
				oNode = oXml.selectSingleNode("//txtPrintMode");
				if (oNode != null)
					bPrintMode = DataTypeFunctions.gbCBool(oNode.text);

				// An empty recordset receives a blank row unless print mode is on, in which case
				// it stays empty.
				if (grsGetRptBody.EOF)
				{
					if (!bPrintMode)
						grsGetRptBody.AddNew();
				}
				else if (lOrderPosID != 0)
				{
					// Only rows whose ProductionOrderPosID equals the requested position survive;
					// the rest are deleted and the cursor is reset to the first row.
					while (!grsGetRptBody.EOF)
						if ((grsGetRptBody.get_Fields("ProductionOrderPosID").lValue != lOrderPosID))
								grsGetRptBody.Delete();
							else
								grsGetRptBody.MoveNext();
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
		/// A single page is reported; lPage plays no part in the body.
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
