/*
 * Implements a report of the times recorded against production order positions, joined with their
 * time type descriptions. The header and the body each parse the XML parameters on their own and
 * build the same comma-separated list of position IDs, taken from a single position, from the
 * production positions of one order, or from every position in the table. The header turns each
 * field of the resulting time query into a column, and the body returns the rows with TimeValue
 * rescaled to the quantity being printed. The whole body is served as one page, and the report has
 * no footers.
 */
using System;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
	public class ProductionOrderPosWorkprocessTimes : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		#region IRptInterface Members

		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo,"Produktionsauftragspositionszeiten");
		}

		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
		    var oXMLDocument = new dorrador.Sys.Xml.XmlDocument();
		    int lOrderNumber;
		    var sOrderPosIDFilter = "";
		    // If the parameters do not parse as XML, no columns are added and only the empty,
		    // translated header is returned.
		    if (oXMLDocument.loadXML(sParams))
			{
				var oFilterClauseNode = oXMLDocument.selectSingleNode("//txtOrderPosID");
				if (oFilterClauseNode != null)
				{
                    // Order position filter is set
                    var lOrderPosID = DataTypeFunctions.glCInt(oFilterClauseNode.text);
                    sOrderPosIDFilter = DataTypeFunctions.gsCStr(lOrderPosID);
				}
				// The order-number check here runs even when a position ID was given, so that
				// order's production positions are appended after the single ID.
				oFilterClauseNode = oXMLDocument.selectSingleNode("//txtOrderNumber");
				if (oFilterClauseNode != null)
				{
                    // Order filter is set
                    lOrderNumber = DataTypeFunctions.glCInt(oFilterClauseNode.text);
				    var rsOrderPositions = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.grsProductionOrderPositions(oClientInfo, lOrderNumber, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfECPT_Productions,true);
					while (!rsOrderPositions.EOF)
					{
                        // Only the first ID is added without a leading comma, so three positions
                        // give a list such as "12,15,18".
                        if (sOrderPosIDFilter.bIsNotNullOrEmpty())
						    sOrderPosIDFilter += "," + rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
                        else
                            sOrderPosIDFilter += rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
						rsOrderPositions.MoveNext();
					}
					rsOrderPositions.Close();
				}
				else
                {
                    // No order filter set, create filter with all order positions
				    var rsOrderPositions = DataMethods.grsGetDBRecordset(oClientInfo,"ProductionOrderPosID", "tdProductionOrderPositions", "", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!rsOrderPositions.EOF)
					{
                        if (sOrderPosIDFilter.bIsNotNullOrEmpty())
						    sOrderPosIDFilter += "," + rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
                        else
                            sOrderPosIDFilter += rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
						rsOrderPositions.MoveNext();
					}
					rsOrderPositions.Close();
				}

                // An empty list becomes IN(NULL), which is still valid SQL and matches no row.
                if (string.IsNullOrEmpty(sOrderPosIDFilter))
                    sOrderPosIDFilter = "NULL";
			    var rsPosTimes = DataMethods.grsGetDBRecordset(oClientInfo,  "*,ctt.TimeDesc", "tdProductionOrderPositionTimes popt INNER JOIN tdComponentTimeTypes ctt ON popt.TimeTypeID=ctt.ComponentTimeTypeID",  "ProductionOrderPosID IN(" + sOrderPosIDFilter + ")",  "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (rsPosTimes.EOF)
					rsPosTimes.AddNew();

				// Every field of the time query becomes a left-aligned column 50 wide, captioned
				// with the field description from the dictionary, so the header follows whatever
				// columns the query returns.
				foreach (Field oField in rsPosTimes.Fields)
					oRptHeader.gAddItem("50", dorrador.Sys.Main.Dictionary.gsGetDBFieldDescription(oClientInfo, oField.Name), wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left,  "",0);
			}
            oRptHeader.gbTranslateDescriptions(oClientInfo,"", "*");
            return oRptHeader;
        }

        public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
			Recordset rsReturn = null;

		    var oXMLDocument = new dorrador.Sys.Xml.XmlDocument();
		    dorrador.Sys.Xml.XmlNode oFilterClauseNode;
            int lOrderNumber;
		    var sOrderPosIDFilter = "";

            oXMLDocument = new dorrador.Sys.Xml.XmlDocument();
			if (oXMLDocument.loadXML(sParams))
			{
				// Calc factor for [Times] with order quantity
				decimal cOrderQuantity;
				// A missing node or text that cannot be converted lands in the catch, which leaves
				// the print quantity at 0 and so turns every scaled TimeValue into 0.
				try
				{
					// [SIT:2477] Ohne Try-Catch nicht möglich, den Knoten vorher zu prüfen
					cOrderQuantity = DataTypeFunctions.gcCCur(oXMLDocument.selectSingleNode("//txtOrderPrintQuantity").text);
				}
				catch (Exception)
				{
					cOrderQuantity = 0;
				}

				// In the body a position ID takes precedence, and the order number is only read
				// when no position ID is present.
				oFilterClauseNode = oXMLDocument.selectSingleNode("//txtOrderPosID");
				if (oFilterClauseNode != null)
				{
					// Order position filter is set
                    var lOrderPosID = DataTypeFunctions.glCInt(oFilterClauseNode.text);
					sOrderPosIDFilter = DataTypeFunctions.gsCStr(lOrderPosID);
				}
				else
				{
					oFilterClauseNode = oXMLDocument.selectSingleNode("//txtOrderNumber");
					if (oFilterClauseNode != null)
					{
						// Order filter is set
						lOrderNumber = DataTypeFunctions.glCInt(oFilterClauseNode.text);
						var rsOrderPositions = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.grsProductionOrderPositions(oClientInfo, lOrderNumber, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfECPT_Productions,true);
						while (!rsOrderPositions.EOF)
						{
							if (sOrderPosIDFilter.bIsNotNullOrEmpty())
								sOrderPosIDFilter += "," + rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
							else
								sOrderPosIDFilter += rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
							rsOrderPositions.MoveNext();
						}
						rsOrderPositions.Close();
					}
					else
					{
						// Nothing set, create filter with all order positions
						var rsOrderPositions = DataMethods.grsGetDBRecordset(oClientInfo,"ProductionOrderPosID", "tdProductionOrderPositions", "", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						while (!rsOrderPositions.EOF)
						{
							if (sOrderPosIDFilter.bIsNotNullOrEmpty())
								sOrderPosIDFilter += "," + rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
							else
								sOrderPosIDFilter += rsOrderPositions.get_Fields("ProductionOrderPosID").lValue.ToString();
							rsOrderPositions.MoveNext();
						}
						rsOrderPositions.Close();
					}
				}
			    // Newly added PrintMode that allows to just display an empty recordset
                var segTestXmlNode = oXMLDocument.selectSingleNode("//txtPrintMode");
                // Print mode defaults to false, so without the node an empty result still receives
                // a blank row.
                var lPrintMode = false;
			    if (segTestXmlNode != null)
			        lPrintMode = DataTypeFunctions.gbCBool(segTestXmlNode.text);
                // An empty list becomes IN(NULL), which returns no rows, instead of an empty IN()
                // clause.
                if (string.IsNullOrEmpty(sOrderPosIDFilter))
                    sOrderPosIDFilter = "NULL";
                rsReturn=DataMethods.grsGetDBRecordset(oClientInfo,  "*,ctt.TimeDesc", "tdProductionOrderPositionTimes popt INNER JOIN tdComponentTimeTypes ctt ON popt.TimeTypeID=ctt.ComponentTimeTypeID",  "ProductionOrderPosID IN(" + sOrderPosIDFilter + ")",  "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (rsReturn.EOF)
                {
                    // In print mode the empty recordset is returned as it is, with no blank record
                    // added.
                    if (!lPrintMode)
				        rsReturn.AddNew();
                }
                else
                {
                    while (!rsReturn.EOF)
                    {
                        // Looks up the order that owns the position, then that order's overall
                        // state quantity for the position, which serves as the divisor for the
                        // per-unit time.
                        decimal cProdOrderQuantity = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.gcGetProductionOrderOverallStateQuantity(oClientInfo, DataMethods.glGetDBValue(oClientInfo, "ProductionOrderID", "tdProductionOrderPositions", "ProductionOrderPosID=" + rsReturn.get_Fields("ProductionOrderPosID").lValue.ToString()), rsReturn.get_Fields("ProductionOrderPosID").lValue);
                        // A zero state quantity leaves TimeValue unscaled and avoids a division by
                        // zero. Otherwise, for example, 120 / 10 * 25 = 300 for a print quantity
                        // of 25.
                        if (cProdOrderQuantity != 0)
                            rsReturn.get_Fields("TimeValue").Value = rsReturn.get_Fields("TimeValue").cValue / cProdOrderQuantity * cOrderQuantity;
                        rsReturn.MoveNext();
                    }
                    // Rewinds after the rescaling pass so that the caller reads from the first
                    // row.
                    rsReturn.MoveFirst();
                }
			}
			// Returns null when the parameters are not valid XML.
			return rsReturn;
		}

		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
            // Always reports one page, because the body ignores lPage and returns all matching
            // rows at once.
            return 1;
		}
		#endregion

		private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			var sClause = "";
		    return sClause;
		}
	}
}
