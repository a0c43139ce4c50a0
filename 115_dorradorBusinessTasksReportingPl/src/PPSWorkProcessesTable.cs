/*
 * Supplies a planning chart whose rows are the work processes used in one main production order's
 * workplan positions, each with a single bar. goGetRowIDs stores the main order ID as a client
 * value keyed by the table name, and mcGetCompletness reads it back when bars are built. Rows must
 * therefore be fetched before bar parameters for the completion to refer to the right order. The
 * bar's dates and description come from the work process itself.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting;

namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
	public class PPSWorkProcessesTable : PlanningTable
	{

		/// <summary>
		/// Returns each work process once, as an integer, when at least one of its workplan
		/// positions in the main order overlaps the requested period; no sort order is applied.
		/// </summary>
		protected override Collection goGetRowIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sParentRowID, DynamicObject oDynParams)
		{
			string sFields;
			string sTables;
			string sWhere;
			Recordset oRs;
			FastString oSb = new FastString();

			int lMainPPSOrderID = 0;

			//Get Parameters
			lMainPPSOrderID = oDynParams.get_lProp("txtMainPPSOrderID", 0);

			// Keyed by sTableName, so tables with different names keep separate values.
			ClientValues.gbSetClientValue(oClientInfo, "PlanningTable_" + sTableName + "_MainPPSOrderID", lMainPPSOrderID);

			sFields = "DISTINCT wp.WorkProcessID";
			sTables = "tdPPSOrderWorkPlans pwp INNER JOIN tdPPSOrderWorkplanPositions pwpp ON pwp.PPSOrderWorkplanID=pwpp.PPSOrderWorkPlanID INNER JOIN tdWorkProcesses wp ON pwpp.WorkProcessID=wp.WorkProcessID";

			sWhere = "pwp.PPSOrderID=" + lMainPPSOrderID;
			sWhere = DataTools.gsClauseAnd(sWhere, "pwpp.EndDate>=" + DataTools.gsDate2Sql(dtStartDate));
			sWhere = DataTools.gsClauseAnd(sWhere, "pwpp.StartDate<=" + DataTools.gsDate2Sql(dtEndDate));

			oRs = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			Collection oColl = new Collection();
			while (!oRs.EOF)
			{
				oColl.Add(oRs["WorkProcessID"].lValue, "", -1, -1);

				oRs.MoveNext();
			}

			return oColl;
		}



		protected override Collection goGetBarIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sRowID, DynamicObject oDynParams)
		{
			Collection oColl = new Collection();

			oColl.Add(sRowID, "", -1, -1);

			return oColl;
		}


		/// <summary>
		/// Rows are flat, with no sub-rows, parent or main row; the description is the work process
		/// number.
		/// </summary>
		protected override RowParameters goGetRowParams(ClientInfo oClientInfo, string sRowID)
		{
			RowParameters oRP = new RowParameters();
			oRP.bHasSubRows = false;

			oRP.sRowDesc = DataMethods.gsGetDBValue(oClientInfo, "WorkProcessNumber", "tdWorkProcesses", "WorkProcessID=" + DataTypeFunctions.glCInt(sRowID), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			oRP.sRowID = sRowID;
			oRP.sMainRowID = "";
			oRP.sParentRowID = "";

			return oRP;
		}

		/// <summary>
		/// Start and end are the earliest and latest positions with this work process across all
		/// workplans, not only those of the main order; without matches, both fall back to
		/// DateTime(0). Semicolons in the name are turned into commas.
		/// </summary>
		protected override BarParameters goGetBarParams(ClientInfo oClientInfo, string sBarID)
		{
			BarParameters oBP = new BarParameters();
			string sTables;



			sTables = "tdPPSOrderWorkPlans pwp INNER JOIN tdPPSOrderWorkplanPositions pwpp ON pwp.PPSOrderWorkplanID=pwpp.PPSOrderWorkPlanID";


			oBP.cCompletingValue = mcGetCompletness( oClientInfo, DataTypeFunctions.glCInt( sBarID ));
			oBP.dtStartDate = DataMethods.gdtGetDBValue(oClientInfo, "MIN(pwpp.StartDate)", sTables, "pwpp.WorkProcessID=" + DataTypeFunctions.glCInt(sBarID), new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
			oBP.dtEndDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(pwpp.EndDate)", sTables, "pwpp.WorkProcessID=" + DataTypeFunctions.glCInt(sBarID) , new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
			oBP.sBarDesc = StringFunctions.Replace(DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdWorkProcesses", "WorkProcessID=" + DataTypeFunctions.glCInt(sBarID), "", PublicEnums.wfEnumDataSources.wfDataSourceData), ";", ",", false) ;
			oBP.sBarID = sBarID;
			oBP.bClipBarText = false;
			
			return oBP;
		}



		/// <summary>
		/// For each main-order position that has planned times for this work process, adds all of
		/// its planned time and all of its booked time, then divides. For example, 90 booked of 120
		/// planned gives 0.75, 150 of 120 is clamped to 1, and no planned time gives 0.
		/// </summary>
		private decimal mcGetCompletness(ClientInfo oClientInfo, int lWorkProcessID)
		{
			int lMainPPSOrderID;
			Recordset oRs;
			decimal cPlanned, cEffec, cCompleteness;

			cPlanned = 0;
			cEffec = 0;

			// Falls back to 0 when goGetRowIDs has not stored a value.
			lMainPPSOrderID = ClientValues.glGetClientValue(oClientInfo, "PlanningTable_" + sTableName + "_MainPPSOrderID", 0);

			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT pop.PPSOrderPosID", "tdPPSOrderPosTimes popt INNER JOIN tdPPSOrderPositions pop ON popt.PPSOrderPosID=pop.PPSOrderPosID", "pop.PPSOrderID=" + lMainPPSOrderID + " AND popt.WorkProcessID=" + lWorkProcessID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!oRs.EOF)
			{
				cPlanned = cPlanned + DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseTimeValue)", "tdPPSOrderPosTimes", "PPSOrderPosID=" + oRs["PPSOrderPosID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				cEffec = cEffec + DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseTimeValue)", "tdPPSJournalTimes", "PPSOrderPosID=" + oRs["PPSOrderPosID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);


				oRs.MoveNext();
			}

			if (cPlanned != 0)
				cCompleteness = DataTypeFunctions.gcCCur((cEffec / cPlanned));
			else
				cCompleteness = 0;

			if (cCompleteness < 0)
				cCompleteness = 0;
			else if (cCompleteness > 1)
				cCompleteness = 1;

			return cCompleteness;
		}



	}
}
