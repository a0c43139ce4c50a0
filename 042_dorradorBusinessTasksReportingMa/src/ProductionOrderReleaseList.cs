/*
 * Lists production orders that are not finalized and whose released quantity is still greater than
 * their finished quantity, one row per release state. The body and the page count build the same
 * join, the same WHERE clause from msGetClause plus IsFinalized=0, and the same GROUP BY with
 * HAVING. The body fetches a single page through the paging call, using the sub-page size from the
 * settings, then fills in the reference text and converts the quantities into the component unit.
 * The page count wraps the grouped query in a subquery, counts its rows and divides by that same
 * page size, so both stay consistent only while their table and clause strings match.
 */
using System;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.Manufacturing
{
	public class ProductionOrderReleaseList : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		#region IRptInterface Members

		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo,"Freigabeliste");
		}

		public string gsGetRptInfoString(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			var oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
			// Fixed columns with translatable captions. The "*" width gives the description column
			// whatever space remains.
			oRptHeader.gAddItem("90", "PA Nummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
			oRptHeader.gAddItem("*", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
			oRptHeader.gAddItem("90", "Stückliste", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
			oRptHeader.gAddItem("60", "Start", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
			oRptHeader.gAddItem("60", "Ende", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
			oRptHeader.gAddItem("80", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_right, "", 0);
			oRptHeader.gAddItem("80", "Fertig", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_right, "", 0);
			oRptHeader.gAddItem("30", "Einheit", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
			oRptHeader.gAddItem("70", "Referenz", wfIRptInterface.PublicEnums.wfEnumAligns.wfEHA_left, "", 0);
            oRptHeader.gbTranslateDescriptions(oClientInfo,"", "*");
            return oRptHeader;
		}

		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsDBData;
			string sFields, sTables, sClause, sGroupBy;
		    int lPageLength;
			decimal cTempValue = 0;

			// Seitenlänge holen
			lPageLength = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfEPS_SubPage);

			// Looks up the state ID for released orders (pos1) and the ID for finished states
			// (pos2). The join links each release state to its finished child states of the same
			// order.
			int lStateOPENID = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.glGetProductionStateID(oClientInfo,true, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfECPT_Productions, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.wfEnumProductionStateTypes.wfRelease);
			// EndQuantity sums the finished child quantities, with a missing child counted as 0.
			// HAVING keeps a group only while the released quantity exceeds that sum: released 100
			// with finished 40 and 30 gives 70 and is listed, while finished 60 and 40 gives 100
			// and is dropped.
			int lStateFinishedContainerID = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.glGetProductionStateID(oClientInfo,true, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfECPT_Productions, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.wfEnumProductionStateTypes.wfEnd);
			// Felder
			sFields = "po.ProductionOrderID as EntityProductionOrders, " +
				"min(po.OrderNumber), " +
				" min(c.DescriptionText), " +
				" min(po.ComponentID) as EntityComponentView, " +
				" min(c.ComponentNumber), " +
				" min(pos1.StartDate), " +
				" min(pos1.EndDate) , " +
				" min(pos1.Quantity) as StartQuantity , " +
				" sum(isnull(pos2.Quantity,0)) as EndQuantity, " +
				" min(c.ComponentUnit) as ComponentUnit, " +
				" '' as Reference, " +
				" min(mpo.ProductionOrderID) as HiddenProductionOrderID, " +
				" min(so.OrderID) as HiddenOrderID,"+
                " min(c.BaseUnit) as HIDDENBaseUnit,"+
                " min(c.ProductID) as HIDDENProductID";

			// Tabellen
			sTables = "tdProductionOrders as po " +
				"  inner join tdProductionOrderStates pos1 " +
				"       left join tdProductionOrderStates pos2 " +
				"           on pos1.ProductionOrderStateID = pos2.ParentStateID " +
				"               and pos1.ProductionOrderID = pos2.ProductionOrderID " +
				"               and pos2.StateID=" + lStateFinishedContainerID +
				"      on pos1.ProductionOrderID = po.ProductionOrderID " +
                "         and pos1.StateID="+lStateOPENID+" "+
				"  inner join tdComponents c on c.ComponentID = po.ComponentID " +
				"  left join tdProductionOrders as mpo on po.MainProductionOrderID = mpo.ProductionOrderID " +
				"  left join tdSalesOrderPos sop"+
				"	    left JOIN tdSalesOrders SO ON SOP.OrderID=SO.OrderID "+
				"   on sop.OrderPosID = po.SalesOrderPosId";

			// Where Klausel holen
			sClause = msGetClause(oClientInfo, sParams);
			// Freigegeben gewählt gilt immer (Filter rausgenommen, da ansonsten im Store die Filter vertauscht sind, da Filter als FilterClause als erstes übergeben wird.
			sClause = DataTools.gsClauseAnd(sClause, "po.IsFinalized=0");

			// Group by nötig wenn herstellungsartr Teile aufgerolt wurden
            sGroupBy = "po.ProductionOrderID, pos1.ProductionOrderStateID " +
                " having(min(pos1.Quantity) > sum(IsNull(pos2.Quantity, 0)))";

			// The sort expression comes from the cboOrder parameter and is passed to the paging
			// call as the ORDER BY text.
			var sSortFilter = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// The sort text is kept only if it consists of word characters, dots, whitespace,
			// commas, square brackets and MIN, MAX, SUM, AVG or COUNT calls over one column name,
			// matched case-insensitively. "min(po.OrderNumber) desc" passes, while any text
			// containing a semicolon or a quote is replaced by an empty sort.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sSortFilter ?? "", @"^([\w\.\s,\[\]]|\b(MIN|MAX|SUM|AVG|COUNT)\(\s*[\w\.\[\]]+\s*\))*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sSortFilter = "";
		    
            // Paging
            rsDBData = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageLength, sFields, sTables,
                                                         sClause, sGroupBy, sSortFilter,
                                                         dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		    // Walks only the rows of the fetched page and writes computed values back into them.
		    while (!rsDBData.EOF)
			{
				// The reference shows the main production order when one exists.
				if (rsDBData.get_Item("HiddenProductionOrderID").sValue.bIsNotNullOrEmpty())
					rsDBData.get_Item("Reference").Value = dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "ProductionOrders", rsDBData.get_Item("HiddenProductionOrderID").sValue,dorrador.Sys.Main.wfEnumEntityDescType.wfECEDT_Short);

                // A sales order, when present, overwrites any main production order reference set
                // just above.
                if (rsDBData.get_Item("HiddenOrderID").sValue.bIsNotNullOrEmpty())
                    rsDBData.get_Item("Reference").Value = dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "SalesOrders", rsDBData.get_Item("HiddenOrderID").sValue, dorrador.Sys.Main.wfEnumEntityDescType.wfECEDT_Short);

                // Convert quantites to target unit
                if(rsDBData.get_Fields("HIDDENBaseUnit").sValue != rsDBData.get_Fields("ComponentUnit").sValue)
                {
                    // Runs only when the component unit differs from the base unit. The converted
                    // start quantity comes back through the ref parameter cTempValue and replaces
                    // the value in the row.
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, rsDBData.get_Fields("StartQuantity").cValue, rsDBData.get_Fields("ComponentUnit").sValue, rsDBData.get_Fields("HIDDENProductID").lValue, ref cTempValue);
                    rsDBData.get_Fields("StartQuantity").Value = cTempValue;
                }
			    if(rsDBData.get_Fields("HIDDENBaseUnit").sValue != rsDBData.get_Fields("ComponentUnit").sValue)
			    {
                    // The finished quantity is converted the same way, reusing cTempValue as the
                    // output buffer.
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, rsDBData.get_Fields("EndQuantity").cValue, rsDBData.get_Fields("ComponentUnit").sValue, rsDBData.get_Fields("HIDDENProductID").lValue, ref cTempValue);
                    rsDBData.get_Fields("EndQuantity").Value = cTempValue;
			    }
                rsDBData.MoveNext();
			}
            // Rewinds after the conversion pass so that the caller reads the page from its first
            // row.
            rsDBData.MoveFirst();
            return rsDBData;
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
			int lCount;
			string sClause, sTables, sGroupBy;

			int lStateOPENID = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.glGetProductionStateID(oClientInfo,true, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfECPT_Productions, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.wfEnumProductionStateTypes.wfRelease);
			int lStateFinishedContainerID = dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.glGetProductionStateID(oClientInfo,true, dorrador.BusinessTasks.Manufacturing.Components.PublicEnums.wfEnumComponentPosTypes.wfECPT_Productions, dorrador.BusinessTasks.Manufacturing.ProductionOrders.Functions.wfEnumProductionStateTypes.wfEnd);

			sTables = "tdProductionOrders as po " +
				"  inner join tdProductionOrderStates pos1 " +
				"       left join tdProductionOrderStates pos2 " +
				"           on pos1.ProductionOrderStateID = pos2.ParentStateID " +
				"               and pos1.ProductionOrderID = pos2.ProductionOrderID " +
				"               and pos2.StateID=" + lStateFinishedContainerID +
				"      on pos1.ProductionOrderID = po.ProductionOrderID " +
                "         and pos1.StateID="+lStateOPENID+" " +
				"  inner join tdComponents c on c.ComponentID = po.ComponentID " +
				"  left join tdProductionOrders as mpo on po.MainProductionOrderID = mpo.ProductionOrderID " +
				"  left join tdSalesOrderPos sop"+
				"	    left JOIN tdSalesOrders SO ON SOP.OrderID=SO.OrderID "+
				"   on sop.OrderPosID = po.SalesOrderPosId";

			sClause = msGetClause(oClientInfo, sParams);
			// Applies the same base clause as the body, so the count matches the rows the body can
			// page through.
			sClause = DataTools.gsClauseAnd(sClause, "po.IsFinalized=0");

			sGroupBy = "po.ProductionOrderID, pos1.ProductionOrderStateID " +
				" having(min(pos1.Quantity) > sum(IsNull(pos2.Quantity, 0)))";

			// Clause für die SQL-Abfrage zusammensetzen
			if (sClause.bIsNotNullOrEmpty()) sClause = " WHERE " + sClause;
            // Counting the rows of the grouped subquery counts release states that remain after
            // HAVING, rather than raw join rows.
            sTables = " (select po.ProductionOrderID from " + sTables + sClause + " GROUP BY " + sGroupBy + ") as Sub";
			lCount = DataMethods.glGetDBCount(oClientInfo, sTables, "", "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

		    // # of pages in Recordset
            if(lCount > 0)
            {
                var lPageLength = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfEPS_SubPage);
                // Integer ceiling of lCount / page size. With a page size of 20, 45 rows give 44 /
                // 20 + 1 = 3 pages, and 40 rows give 39 / 20 + 1 = 2 pages.
                return ((lCount - 1) / lPageLength) + 1; // round up
            }
            // No matching orders gives zero pages.
            return 0;
		}
		#endregion


		private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sClause;

			// Übergebene Filterklausel
			sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // Den fest anzuhängenden Text vorbereiten als "("Aus Abfrage und Report"; "NAME:COMPONENTVIEW.COMPONENTNUMBER ..."                
            var sMatching = "txtComponentNumberFromExt:ComponentNumber>='$1';txtComponentNumberToExt:ComponentNumber<='$1'";
		    // The matching string pairs the From/To parameter nodes with a lower and an upper
		    // ComponentNumber bound. The clause built from it is ANDed to any FilterClause passed
		    // in.
		    var sFilter = dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sMatching, sParams);
            sClause = DataTools.gsClauseAnd(sClause, sFilter);

            // Aus den Filtern die Where-Klausel aufbauen
            var oxmlFilter = new dorrador.Sys.Xml.XmlDocument();
            oxmlFilter.loadXML(sParams);
            // When a check date is given, only release states that start on or before it are kept.
            // A missing node or empty text adds no condition.
            var oTempNode = oxmlFilter.selectSingleNode("//txtCheckDate");
            if(oTempNode != null)
            {
                if (oTempNode.text.bIsNotNullOrEmpty())
    				sClause = DataTools.gsClauseAnd(sClause, "pos1.StartDate<=" + dorrador.Sys.Data.DataTools.gsDate2Sql(oTempNode.text));
            }
			return sClause;
		}
	}
}
