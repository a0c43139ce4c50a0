/*
 * Supplies a planning chart with resources as rows and their allocations as bars. Rows are either
 * the single resource given in the parameters or all active resources, optionally from one group.
 * goGetBarIDs encodes each allocation as calendar ID and allocation ID joined by an underscore,
 * and goGetBarParams splits that ID again to load the allocation's times and label.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
	public class ResourceTable : PlanningTable
	{
		/// <summary>
		/// A given resource ID takes precedence and the group is ignored; the period does not limit
		/// the rows.
		/// </summary>
		protected override Collection goGetRowIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sParentRowID, DynamicObject oDynParams)
		{
			int lResourceID;
			int lResourceGroupID;
			string sWhere = "";
			Recordset oRs;
			Collection oColl = new Collection();

			lResourceID = DataTypeFunctions.glCInt(oDynParams.get_lProp("txtResourceID", 0));
			lResourceGroupID = DataTypeFunctions.glCInt(oDynParams.get_lProp("txtResourceGroupID", 0));

			if (lResourceID > 0)
			{
				oColl.Add(DataTypeFunctions.gsCStr(lResourceID), "", -1, -1);
				return oColl;
			}

			// Only active resources are listed, sorted by description.
			sWhere = "InActive=0";

			if (lResourceGroupID > 0)
			{
				sWhere = DataTools.gsClauseAnd(sWhere, "ResourceGroupID=" + lResourceGroupID);
			}

			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "ResourceID", "tdResources", sWhere, "", "ResourceDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);


			while (!oRs.EOF)
			{
				oColl.Add(oRs["ResourceID"].sValue, "", -1, -1);

				oRs.MoveNext();
			}

			return oColl;
		}


		protected override RowParameters goGetRowParams(ClientInfo oClientInfo, string sRowID)
		{
			RowParameters oRP = new RowParameters();

			oRP.sRowID = sRowID;
			oRP.bHasSubRows = false;
			oRP.sEntity = "Resources";
			oRP.sMainRowID = "";
			oRP.sParentRowID = "";
			oRP.sRowDesc = DataMethods.gsGetDBValue(oClientInfo, "ResourceDesc", "tdResources", "ResourceID=" + DataTypeFunctions.glCInt(sRowID), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			return oRP;
		}



		/// <summary>
		/// An allocation is included when it starts before the period end and ends after the period
		/// start, so one ending exactly at the period start is left out. Bar IDs look like "4_17"
		/// for calendar 4 and allocation 17.
		/// </summary>
		protected override Collection goGetBarIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sRowID, DynamicObject oDynParams)
		{
			Recordset oRs;
			Collection oColl = new Collection();
			string sTable;
			string sWhere;

			sTable = "tdResourceAllocation ra left join tdPPSOrderWorkplanPositions pwp ON ra.PlanningAllocationID=pwp.PlanningID AND ra.ResourceID=pwp.ResourceID";

			sWhere = "ra.ResourceID=" + DataTypeFunctions.glCInt(sRowID);

			sWhere = DataTools.gsClauseAnd(sWhere, "ra.AllocFrom<" + DataTools.gsDateTime2Sql(dtEndDate));
			sWhere = DataTools.gsClauseAnd(sWhere, "ra.AllocTo>" + DataTools.gsDateTime2Sql(dtStartDate));

			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "ra.CalendarID,ra.AllocationID", sTable, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!oRs.EOF)
			{
				oColl.Add(oRs["CalendarID"].sValue + "_" + oRs["AllocationID"].sValue, "", -1, -1);

				oRs.MoveNext();
			}

			return oColl;
		}


		protected override BarParameters goGetBarParams(ClientInfo oClientInfo, string sBarID)
		{
			BarParameters oBP = new BarParameters();
			int lCalendarID, lAllocationID;
			string sTable, sWhere;
			Recordset oRs;
			string sBarDesc = "";

			try
			{
				// Any exception while splitting or converting the ID returns an empty bar with no
				// ID or dates.
				lCalendarID = DataTypeFunctions.glCInt(StringFunctions.Split(sBarID, "_")[0]);
				lAllocationID = DataTypeFunctions.glCInt(StringFunctions.Split(sBarID, "_")[1]);
			}
			catch
			{
				return oBP;
			}

			oBP.sBarID = sBarID;

			sTable = "tdResourceAllocation ra left join tdPPSOrderWorkplanPositions pwp ON ra.AllocationPlanID=pwp.PlanningID AND ra.ResourceID=pwp.ResourceID";

			sWhere = "";
			sWhere = DataTools.gsClauseAnd(sWhere, "ra.CalendarID=" + lCalendarID);
			sWhere = DataTools.gsClauseAnd(sWhere, "ra.AllocationID=" + lAllocationID);

			// Fields of the first returned record supply the bar; the joined workplan position
			// provides WorkProcessID for the label.
			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sTable, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			oBP.dtStartDate = oRs["AllocFrom"].dtValue;
			oBP.dtEndDate = oRs["AllocTo"].dtValue;

			// A linked work process puts its name before the allocation text, e.g. "Milling (Shift
			// A)"; otherwise the allocation text is shown alone.
			if (oRs["WorkProcessID"].lValue > 0)
			{
				sBarDesc = DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" + oRs["WorkProcessID"].lValue, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				sBarDesc = sBarDesc + " (" + oRs["AllocDesc"].sValue + ")";
			}
			else
			{
				sBarDesc = oRs["AllocDesc"].sValue;
			}

			oBP.sBarDesc = sBarDesc;

			// Allocations show no completion, and unlike the other tables their text is clipped to
			// the bar.
			oBP.cCompletingValue = 0;
			oBP.sEntity = "";
			oBP.sBarText = sBarDesc;
			oBP.bClipBarText = true;

			return oBP;

		}

	}
}
