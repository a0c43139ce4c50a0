/*
 * Supplies a planning chart with production orders as rows and one bar per row. goGetRowIDs lists
 * the child orders of the parent row, or of the main order given in the parameters. goGetRowParams
 * and goGetBarParams then look up each order's number, hierarchy and date range with separate
 * queries. The bar's completion comes from mcGetPPSOrderCompleteness, which weights each
 * position's progress by its share of the order's span and recurses into sub-orders.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting;

namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
	public class PPSProductionOrderTable : PlanningTable
	{

		/// <summary>
		/// Returns distinct order IDs as strings, limited to open or closed orders that have at
		/// least one workplan overlapping the requested period.
		/// </summary>
		protected override Collection goGetRowIDs(ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sParentRowID, DynamicObject oDynParams)
		{
			int lParentPPSOrderID = 0;
			int lMainPPSOrderID = 0;
			int lSelectionType = 0;
			FastString oSb = new FastString();
			Recordset oRs;
			string sWhere = "";
			Collection oColl;


			lParentPPSOrderID = DataTypeFunctions.glCInt(sParentRowID);

			//Get Parameters
			lMainPPSOrderID = oDynParams.get_lProp("txtMainPPSOrderID", 0);
			lSelectionType = oDynParams.get_lProp("cboSelectionType", 0);


			if (lParentPPSOrderID != 0)
			{
				sWhere = DataTools.gsClauseAnd(sWhere, "ParentPPSOrderID=" + lParentPPSOrderID);
			}
			else
			{
				if (lMainPPSOrderID != 0)
				{
					// With no parent row, the rows are the main order's direct children, not the
					// main order itself.
					sWhere = DataTools.gsClauseAnd(sWhere, "ParentPPSOrderID=" + lMainPPSOrderID);
				}
				else
				{
					// With neither a parent nor a main order, the always-false condition yields no
					// rows.
					sWhere = DataTools.gsClauseAnd(sWhere, "1=2");
				}
			}


			// Selection Type Geschlossene Aufträge (1), sonst aktive Aufträge
			switch (lSelectionType)
			{
				// Selection type 1 shows closed orders; any other value, including the default 0,
				// shows open ones.
				default:
					sWhere = DataTools.gsClauseAnd(sWhere, "tdPPSOrders.IsClosed=0");
					break;
				case 1:
					sWhere = DataTools.gsClauseAnd(sWhere, "tdPPSOrders.IsClosed<>0");
					break;
			}


			// A workplan overlaps when it ends on or after the period start and starts on or
			// before the period end.
			sWhere = DataTools.gsClauseAnd(sWhere, "tdPPSOrderWorkplans.EndDate>=" + DataTools.gsDate2Sql(dtStartDate));
			sWhere = DataTools.gsClauseAnd(sWhere, "tdPPSOrderWorkplans.StartDate<=" + DataTools.gsDate2Sql(dtEndDate));

			// The join returns one record per workplan, so an order can appear several times;
			// sorting by workplan start places each order at its first matching workplan.
			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "tdPPSOrders.PPSOrderID", "tdPPSOrders  inner join tdPPSOrderWorkplans on tdPPSOrders.PPSOrderID = tdPPSOrderWorkplans.PPSOrderID", sWhere, "", "tdPPSOrderWorkplans.StartDate", PublicEnums.wfEnumDataSources.wfDataSourceData);

			oColl = new Collection();
			while (!oRs.EOF)
			{
				if (!mbItemExists(oColl, oRs["PPSOrderID"].sValue))
				{
					oColl.Add(oRs["PPSOrderID"].sValue, "", -1, -1);
				}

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
		/// Reads the row's data with four single-value queries; a missing parent or main order
		/// falls back to 0 before it is converted to text.
		/// </summary>
		protected override RowParameters goGetRowParams(ClientInfo oClientInfo, string sRowID)
		{
			RowParameters oRP = new RowParameters();
			int lPPSOrderID;
			bool bHasChildren;
			int lParentPPSOrderID;
			string sPPSOrderNumber;
			int lMainPPSOrderID;

			lPPSOrderID = DataTypeFunctions.glCInt(sRowID);

			//check for childs
			bHasChildren = DataMethods.gbDBExists(oClientInfo, "PPSOrderID", "tdPPSOrders", "ParentPPSOrderID=" + lPPSOrderID, PublicEnums.wfEnumDataSources.wfDataSourceData);

			//read parent ppsorder id
			lParentPPSOrderID = DataMethods.glGetDBValue(oClientInfo, "ParentPPSOrderID", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			//read main ppsorder id
			lMainPPSOrderID = DataMethods.glGetDBValue(oClientInfo, "MainPPSOrderID", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

			sPPSOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			oRP.sRowID = sRowID;
			oRP.sRowDesc = sPPSOrderNumber;
			// Sub-rows exist when at least one order lists this order as its parent.
			oRP.bHasSubRows = bHasChildren;
			oRP.sMainRowID = DataTypeFunctions.gsCStr(lMainPPSOrderID);
			oRP.sParentRowID = DataTypeFunctions.gsCStr(lParentPPSOrderID);
			oRP.sEntity = "PPSOrders";

			return oRP;
		}



		/// <summary>
		/// The bar runs from the order's earliest workplan start to its latest workplan end; with
		/// no workplans, both ends use the default DateTime.
		/// </summary>
		protected override BarParameters goGetBarParams(ClientInfo oClientInfo, string sBarID)
		{
			BarParameters oBP = new BarParameters();
			int lPPSOrderID;
			DateTime dtStart;
			DateTime dtEnd;
			decimal cCompleteness;
			string sPPSOrderNumber;

			lPPSOrderID = DataTypeFunctions.glCInt(sBarID);

			sPPSOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			dtStart = DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lPPSOrderID, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);
			dtEnd = DataMethods.gdtGetDBValue(oClientInfo, "MAX(EndDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lPPSOrderID, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);

			cCompleteness = mcGetPPSOrderCompleteness(oClientInfo, lPPSOrderID);


			oBP.sBarID = sBarID;
			oBP.sBarDesc = sPPSOrderNumber;
			oBP.dtStartDate = dtStart;
			oBP.dtEndDate = dtEnd;
			oBP.cCompletingValue = cCompleteness;
			oBP.sEntity = "PPSOrders";
			oBP.bClipBarText = false;
			return oBP;
		}



		/// <summary>
		/// Returns a fraction from 0 to 1 as a weighted sum over positions. Labour (type 3) uses
		/// booked time over Duration, material (type 2) uses SUM(State4) over PosQuantity, and a
		/// sub-order position uses the sub-order's clamped completeness. Weights are Duration, or
		/// the sub-order's span, over this order's span in seconds. With a 100-second span, labour
		/// 20 of 40 adds 0.2, material 5 of 10 with Duration 30 adds 0.15, and a half-done
		/// sub-order spanning 50 adds 0.25, giving 0.6.
		/// </summary>
		private decimal mcGetPPSOrderCompleteness(ClientInfo oClientInfo, int lPPSOrderID)
		{
			Recordset oRs;
			DateTime dtStart, dtEnd;
			decimal cEffTime, cEffQuantity, cCompl;

			cCompl = 0;

			// A position with several workplan positions is visited once per match; positions
			// without any are still returned.
			oRs = DataMethods.grsGetDBRecordset(oClientInfo, "pop.PPSOrderPosID,powp.Duration,pop.ComponentPosTypeID,pop.PosQuantity,pop.PPSSubOrderID", "tdPPSOrderPositions pop LEFT JOIN tdPPSOrderWorkplanPositions powp ON pop.PPSOrderPosID=powp.PPSOrderPosID", "pop.PPSOrderID=" + lPPSOrderID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			dtStart = DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lPPSOrderID, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);
			dtEnd = DataMethods.gdtGetDBValue(oClientInfo, "MAX(EndDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lPPSOrderID, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);

			TimeSpan oTimeSpan;

			// This span is the denominator of every weight; when it is not positive, labour and
			// sub-order positions add nothing and material positions fall back to equal shares.
			oTimeSpan = dtEnd - dtStart;

			while (!oRs.EOF)
			{
				if (oRs["ComponentPosTypeID"].lValue == 3)
				{
					// labour
					cEffTime = DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseTimeValue)", "tdPPSJournalTimes", "PPSOrderPosID=" + oRs["PPSOrderPosID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

					if (oRs["Duration"].cValue > 0 && oTimeSpan.TotalSeconds > 0)
					{
						// The Duration factors cancel, so this adds booked time divided by the
						// order's span in seconds.
						cCompl = cCompl + DataTypeFunctions.gcCCur((cEffTime / oRs["Duration"].cValue) * (oRs["Duration"].cValue / (decimal)oTimeSpan.TotalSeconds));
					}

				}
				else if (oRs["ComponentPosTypeID"].lValue == 2 )
				{
					//material
					cEffQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(State4)", "tdPPSOrderPosStates", "PPSOrderPosID=" + oRs["PPSOrderPosID"].lValue, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

					if (oRs["Duration"].cValue > 0 && oTimeSpan.TotalSeconds > 0)
					{
						cCompl = cCompl + DataTypeFunctions.gcCCur((cEffQuantity / oRs["PosQuantity"].cValue) * (oRs["Duration"].cValue / (decimal)oTimeSpan.TotalSeconds));
					}
					else
					{
						// Equal share: with 4 records, a material position at half its quantity
						// adds 0.125.
						cCompl = cCompl + DataTypeFunctions.gcCCur((cEffQuantity / oRs["PosQuantity"].cValue) * (1m / oRs.RecordCount));
					}
				}
				else if (oRs[ "PPSSubOrderID"].lValue > 0)
				{
					decimal cSubOrderCompl;
					DateTime dtSubOrderStart, dtSubOrderEnd;
					TimeSpan oSubTimeSpan;

					cSubOrderCompl = mcGetPPSOrderCompleteness(oClientInfo, oRs[ "PPSSubOrderID"].lValue);

					if (cSubOrderCompl > 1)
						cSubOrderCompl = 1;
					else if (cSubOrderCompl < 0)
						cSubOrderCompl = 0;


					dtSubOrderStart = DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + oRs["PPSSubOrderID"].lValue, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);
					dtSubOrderEnd = DataMethods.gdtGetDBValue(oClientInfo, "MAX(EndDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + oRs["PPSSubOrderID"].lValue, new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData);

					oSubTimeSpan = dtSubOrderEnd - dtSubOrderStart;

					// A sub-order as long as this order contributes its full completeness.
					if (oTimeSpan.TotalSeconds > 0)
					{
						cCompl = cCompl + DataTypeFunctions.gcCCur(cSubOrderCompl * (decimal)(oSubTimeSpan.TotalSeconds / oTimeSpan.TotalSeconds));
					}

				}


				oRs.MoveNext();
			}

			// The weighted sum can pass 1, for example when booked time exceeds the order's span,
			// so it is clamped to 0..1.
			if (cCompl < 0)
				cCompl = 0;
			else if (cCompl > 1)
				cCompl = 1;

			return cCompl;
		}


		/// <summary>
		/// Linear scan over the string form of each stored item; goGetRowIDs uses it to drop the
		/// repeats produced by the join.
		/// </summary>
		private bool mbItemExists(Collection oCol, string sItem)
		{
			int i;

			for (i = oCol.Count() - 1; i >= 0; i--)
			{
				if (DataTypeFunctions.gsCStr(oCol[i]) == sItem)
					return true;
			}

			return false;
		}
	}
}
