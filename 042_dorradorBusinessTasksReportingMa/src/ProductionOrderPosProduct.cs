/*
 * Serves the product positions of a production order as a report through IRptInterface. The header
 * and the body each parse sParams as XML on their own. Each finds the order from txtOrderPosID or
 * txtOrderNumber and the sub-position grouping from txtSubPO or chkSubPO, then calls
 * Functions.grsProductionOrderPositions with the product position type. The header turns the
 * resulting columns into translated descriptions. The body also passes the print quantity along
 * and can narrow the rows to a single position.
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
	public class ProductionOrderPosProduct : IRptInterface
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
		/// Adds one header item per column of the product-position recordset, labelled with that
		/// field's database description; if sParams does not load as XML, the header is translated
		/// and returned with no items.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader goGetRptHeader = new clsRptHeader();
			Recordset rsPos;
			XmlDocument oXml = new XmlDocument();
			XmlNode oNode;
			int lOrderPosID = 0;
			int lOrderID = 0;

			if (oXml.loadXML(sParams))
			{
				// A position ID is turned into its order by a lookup: txtOrderPosID 17 reads
				// ProductionOrderID from tdProductionOrderPositions where ProductionOrderPosID=17.
				oNode = oXml.selectSingleNode("//txtOrderPosID");
				if (oNode != null)
				{
					lOrderPosID = DataTypeFunctions.glCInt(oNode.text);
					lOrderID = DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID="+ lOrderPosID);
				}

				// This is read even after a position was found, so a txtOrderNumber node replaces
				// the order taken from the position.
				oNode = oXml.selectSingleNode("//txtOrderNumber");
				if (oNode != null)
					lOrderID = DataTypeFunctions.glCInt((oNode.text));

				// txtSubPO takes precedence over chkSubPO; when neither node exists, grouping ends
				// up false.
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

				rsPos = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfEnumPosTypeProducts, bGroupSubPos);

				// An empty result gets a blank row before its fields are listed.
				if (rsPos.EOF)
					rsPos.AddNew();

				foreach (Field oField in rsPos.Fields)
					goGetRptHeader.gAddItem("50", Dictionary.gsGetDBFieldDescription(oClientInfo, oField.Name));
			}

			goGetRptHeader.gbTranslateDescriptions(oClientInfo);

			return goGetRptHeader;
		}

		/// <summary>
		/// Returns the order's product positions, narrowed to one position when txtOrderPosID is
		/// given; the result stays null when sParams is not loadable XML.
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
				// Any exception here, such as a missing txtOrderPrintQuantity node, leaves the
				// print quantity at 0.
				try
				{
					decQuantity = DataTypeFunctions.gcCCur(oXml.selectSingleNode("//txtOrderPrintQuantity").text);
				}
				catch (Exception ex) {}

				// Unlike the header, this method reads txtOrderNumber only when no position ID is
				// present.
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

				grsGetRptBody = Functions.grsProductionOrderPositions(oClientInfo, lOrderID, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfEnumPosTypeProducts, bGroupSubPos, decQuantity);
				bool bPrintMode = false;
				oNode = oXml.selectSingleNode("//txtPrintMode");
				if (oNode != null)
					bPrintMode = DataTypeFunctions.gbCBool(oNode.text);

				// Outside print mode an empty result gets one blank row; in print mode it is
				// returned empty.
				if (grsGetRptBody.EOF)
				{
					if (!bPrintMode)
						grsGetRptBody.AddNew();
				}
				else if (lOrderPosID != 0)
				{
					// Rows of other positions are deleted, leaving only the requested one, and
					// MoveFirst puts the cursor back on the first kept row.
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
		/// The report is fixed at one page; the body does not read lPage.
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
