/*
 * Builds a planning chart whose rows are order positions of component type 1 or 3 and whose bars
 * are either workplan positions or sub-order workplans. goGetRowIDs lists the top-level positions
 * of the order in txtPPSOrderID, or the children of a parent row. When that parent position points
 * to a sub-order, it lists the sub-order's top-level positions instead, so sub-orders unfold
 * inside the tree. goGetBarIDs marks each bar ID with the prefix "PP" for a workplan position or
 * "PO" for a sub-order workplan, and goGetBarParams uses that prefix to choose the table to read.
 * Progress for "PO" bars comes from a version of mcGetPPSOrderCompleteness that weights by the
 * order's time span. Progress for "PP" bars is booked time divided by planned duration, clamped to
 * 0..1.
 */
using System;

namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
	/// <summary>
	/// Summary description for PPSOrderWithWorkProcesses.
	/// </summary>
	public class PPSOrderWithWorkProcesses : PlanningTable
	{



		/// <summary>
		/// The date window is not used for rows. The rows are filtered only by order or parent,
		/// restricted to component types 1 and 3, and sorted by OrderPosIndex.
		/// </summary>
		protected override Sys.Tools.Collection goGetRowIDs(Sys.Data.ClientInfo oClientInfo, System.DateTime dtStartDate, System.DateTime dtEndDate, string sParentRowID, Sys.Tools.DynamicObject oDynParams)
		{
			Sys.Tools.Collection collIDs = new Sys.Tools.Collection();

			string sOrderPositionClause = "";
			string sTables = "";
			int lPPSOrderID = oDynParams.get_lProp("txtPPSOrderID", 0);
            
			sTables = "tdPPSOrderPositions pop";

			// A non-empty parent row ID is a PPSOrderPosID. If that position has a PPSSubOrderID,
			// its children are the top-level positions of the sub-order; otherwise they are the
			// positions whose ParentPosID equals the parent ID.
			if (!string.IsNullOrEmpty(sParentRowID))
			{
				int lParentPPSOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PPSSubOrderID", "tdPPSOrderPositions", 
					"PPSOrderPosID=" + Sys.Tools.DataTypeFunctions.glCInt(sParentRowID).ToString(), 
					0,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				if(lParentPPSOrderID != 0)
				{
					// ISNULL makes a NULL ParentPosID count as top level in the sub-order branch.
					// The top-level branch below compares ParentPosID=0 directly.
					sOrderPositionClause = "ISNULL(pop.ParentPosID,0)=0";
					sOrderPositionClause = Sys.Data.DataTools.gsClauseAnd(sOrderPositionClause, "PPSOrderID=" + lParentPPSOrderID.ToString());
				}
				else
					sOrderPositionClause = "pop.ParentPosID=" + Sys.Tools.DataTypeFunctions.glCInt(sParentRowID).ToString();
			}
			else 
			{
				// Without a parent, the order ID comes from the txtPPSOrderID parameter, which
				// defaults to 0.
				sOrderPositionClause = "pop.PPSOrderID=" + lPPSOrderID.ToString();
				sOrderPositionClause = Sys.Data.DataTools.gsClauseAnd(sOrderPositionClause, "pop.ParentPosID=0");
			}

			sOrderPositionClause = Sys.Data.DataTools.gsClauseAnd(sOrderPositionClause, "pop.ComponentPosTypeID IN (1,3)");
 
			Sys.Data.Recordset recOrderPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, 
				"PPSOrderPosID",
				sTables,
				sOrderPositionClause,
				"",
				"pop.OrderPosIndex ASC",
				Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// Duplicates are skipped so each position appears once, in OrderPosIndex order.
			while(!recOrderPositions.EOF)
			{
				if(!mbItemExists(collIDs, recOrderPositions["PPSOrderPosID"].sValue))
					collIDs.Add(recOrderPositions["PPSOrderPosID"].sValue);

				recOrderPositions.MoveNext();
			}
			
			return collIDs;
		}



		/// <summary>
		/// Builds a row from the position record. A position that has a sub-order links to entity
		/// "PPSOrders" with the sub-order ID and is always expandable, which matches how
		/// goGetRowIDs unfolds sub-orders.
		/// </summary>
		protected override RowParameters goGetRowParams(Sys.Data.ClientInfo oClientInfo, string sRowID)
		{
			RowParameters oRowParams = new RowParameters();
			
			Sys.Data.Recordset recPPSOrderPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*",
				"tdPPSOrderPositions",
				"PPSOrderPosID=" + Sys.Tools.DataTypeFunctions.glCInt(sRowID).ToString(), "", "",
				Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The expand flag looks for child positions of the same types (1 and 3) that
			// goGetRowIDs returns; for a sub-order it is overridden further down.
			oRowParams.bHasSubRows = 
				Sys.Data.DataMethods.gbDBExists(oClientInfo, "*", 
				"tdPPSOrderPositions",
				"ComponentPosTypeID IN (1,3) AND ParentPosID=" + Sys.Tools.DataTypeFunctions.glCInt(sRowID).ToString(), 
				Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if(recPPSOrderPositions["PPSSubOrderID"].lValue == 0)
			{
				oRowParams.sEntity = "";
				oRowParams.sEntityRecordID = "";
			}
			else
			{
				oRowParams.sEntity = "PPSOrders";
				oRowParams.sEntityRecordID = 
					Sys.Tools.DataTypeFunctions.gsCStr(recPPSOrderPositions["PPSSubOrderID"].lValue);
				oRowParams.bHasSubRows = true;
			}

			// The main row is the topmost ancestor that mlGetMainPosID finds by walking up
			// ParentPosID.
			oRowParams.sMainRowID = Sys.Tools.DataTypeFunctions.gsCStr(mlGetMainPosID(oClientInfo, Sys.Tools.DataTypeFunctions.glCInt(sRowID)));
			oRowParams.sParentRowID = Sys.Tools.DataTypeFunctions.gsCStr(recPPSOrderPositions["ParentPosID"].lValue);
			oRowParams.sRowDesc = recPPSOrderPositions["DescriptionText"].sValue;
			oRowParams.sRowID = sRowID;

			return oRowParams;			
		}



		/// <summary>
		/// Both bar kinds are limited to records that overlap the window: they start on or before
		/// dtEndDate and end on or after dtStartDate.
		/// </summary>
		protected override Sys.Tools.Collection goGetBarIDs(Sys.Data.ClientInfo oClientInfo, System.DateTime dtStartDate, System.DateTime dtEndDate, string sRowID, Sys.Tools.DynamicObject oDynParams)
		{
			Sys.Tools.Collection collIDs = new Sys.Tools.Collection();
            
			string sWhereClause = "";
			sWhereClause = Sys.Data.DataTools.gsClauseAnd(sWhereClause, "StartDate<=" + Sys.Data.DataTools.gsDate2Sql(dtEndDate));
			sWhereClause = Sys.Data.DataTools.gsClauseAnd(sWhereClause, "EndDate>=" + Sys.Data.DataTools.gsDate2Sql(dtStartDate));

			int lPPSOrderID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "PPSSubOrderID", "tdPPSOrderPositions",
				"PPSOrderPosID=" + Sys.Tools.DataTypeFunctions.glCInt(sRowID).ToString(),
				0,Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// A position without a sub-order gets one bar for each of its workplan positions, for
			// example "PP17". A position with a sub-order gets one bar for each workplan of that
			// sub-order, for example "PO42".
			if(lPPSOrderID == 0)
			{
				Sys.Data.Recordset recPPSOrderPositions = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "PPSOrderWorkplanPosID",
					"tdPPSOrderWorkplanPositions",
					Sys.Data.DataTools.gsClauseAnd(sWhereClause, "PPSOrderPosID=" + Sys.Tools.DataTypeFunctions.glCInt(sRowID).ToString())
					, "", "StartDate ASC",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				while(!recPPSOrderPositions.EOF)
				{
					collIDs.Add("PP" + recPPSOrderPositions["PPSOrderWorkplanPosID"].lValue.ToString());
					recPPSOrderPositions.MoveNext();
				}
			}
			else
			{
				Sys.Data.Recordset recPPSOrderWorkplans = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "PPSOrderWorkplanID",
					"tdPPSOrderWorkplans",
					Sys.Data.DataTools.gsClauseAnd(sWhereClause, "PPSOrderID=" + lPPSOrderID.ToString())
					, "", "StartDate ASC", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				while(!recPPSOrderWorkplans.EOF)
				{
					collIDs.Add("PO" + recPPSOrderWorkplans["PPSOrderWorkplanID"].lValue.ToString());
					recPPSOrderWorkplans.MoveNext();
				}
			}

			return collIDs;
		}



		/// <summary>
		/// goGetBarParams dispatches on the two-character prefix set by goGetBarIDs; any other
		/// prefix returns BarParameters with no fields set.
		/// </summary>
		protected override BarParameters goGetBarParams(Sys.Data.ClientInfo oClientInfo, string sBarID)
		{
			BarParameters oBarParams = new BarParameters();
			Sys.Data.Recordset recPPSOrders;
			if(Sys.Tools.StringFunctions.Left(sBarID, 2) == "PO")
			{
				// Substring(2) removes the prefix, so "PO42" reads workplan 42.
				recPPSOrders = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*",
					"tdPPSOrderWorkplans",
					"PPSOrderWorkplanID=" + Sys.Tools.DataTypeFunctions.glCInt( sBarID.Substring(2) ).ToString(), 
					"", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				// A "PO" bar shows the completeness of the whole sub-order, not just this one
				// workplan, and it is described with the order's DescriptionText.
				oBarParams.cCompletingValue = mcGetPPSOrderCompleteness(oClientInfo, recPPSOrders["PPSOrderID"].lValue);
                oBarParams.dtEndDate = recPPSOrders["EndDate"].dtValue;
                oBarParams.dtStartDate = recPPSOrders["StartDate"].dtValue;
				oBarParams.sBarDesc = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "DescriptionText", "tdPPSOrders",
					"PPSOrderID=" + recPPSOrders["PPSOrderID"].lValue.ToString(),
					"",Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				oBarParams.sBarID = sBarID;
				oBarParams.sEntity = "PPSOrders";
				oBarParams.sEntityRecordID = recPPSOrders["PPSOrderID"].sValue;
                oBarParams.bClipBarText = false;
			}
			else if(Sys.Tools.StringFunctions.Left(sBarID, 2) == "PP")
			{
				// The join with tdPPSOrderPositions supplies the position text for the bar label
				// and ReferenceKeyID, which becomes the record ID of the WorkProcesses entity.
				recPPSOrders = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "owp.*,pop.ReferenceKeyID,pop.DescriptionText",
					"tdPPSOrderWorkplanPositions owp INNER JOIN tdPPSOrderPositions pop ON owp.PPSOrderPosID=pop.PPSOrderPosID",
					"PPSOrderWorkplanPosID=" + Sys.Tools.DataTypeFunctions.glCInt( sBarID.Substring(2) ).ToString(), 
					"", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				oBarParams.cCompletingValue = mcGetWorkProcessCompletness(oClientInfo, recPPSOrders["PPSOrderPosID"].lValue);
                oBarParams.dtEndDate = recPPSOrders["EndDate"].dtValue;
                oBarParams.dtStartDate = recPPSOrders["StartDate"].dtValue;
				oBarParams.sBarDesc = recPPSOrders["DescriptionText"].sValue;
				oBarParams.sBarID = sBarID;
				oBarParams.sEntity = "WorkProcesses";
				oBarParams.sEntityRecordID = recPPSOrders["ReferenceKeyID"].sValue;
                oBarParams.bClipBarText = false;
			}

			return oBarParams;
		}

		/// <summary>
		/// Follows ParentPosID up until it reads 0, which is also the default when no row is found,
		/// and returns the last ID it reached. For example, if position 30 has parent 20 and
		/// position 20 has parent 0, the result is 20.
		/// </summary>
		private int mlGetMainPosID(Sys.Data.ClientInfo oClientInfo, int lPosID)
		{
			int lMainPosID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ParentPosID", "tdPPSOrderPositions", "PPSOrderPosID=" + lPosID.ToString(), 
				0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if(lMainPosID == 0) return lPosID;
			else return mlGetMainPosID(oClientInfo, lMainPosID);
		}



		/// <summary>
		/// Finds an item by a linear scan that compares each element as a string through gsCStr.
		/// </summary>
		private bool mbItemExists(Sys.Tools.Collection oCol, string sItem)
		{
			for (int lCounter = 0; lCounter <= oCol.Count() - 1; lCounter++)  
			{
				if (Sys.Tools.DataTypeFunctions.gsCStr(oCol[lCounter]) == sItem)
				{ 
					return true;
				}  
			} 
			return false;
		}



		/// <summary>
		/// Unlike the duration-sum weighting, this version weights by the order's calendar span,
		/// from the earliest workplan start to the latest workplan end. A type 3 position therefore
		/// adds booked seconds divided by the span in seconds. A sub-order adds its clamped value
		/// times the ratio of its own span to this order's span. For example, a sub-order spanning
		/// 5 days at 0.6 inside an order spanning 10 days adds 0.3.
		/// </summary>
		private decimal mcGetPPSOrderCompleteness(Sys.Data.ClientInfo oClientInfo, int lPPSOrderID)
		{
			decimal cValue = 0;

			Sys.Data.Recordset recPos = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, 
				"pop.PPSOrderPosID,powp.Duration,pop.ComponentPosTypeID,pop.PosQuantity,pop.PPSSubOrderID",
				"tdPPSOrderPositions pop LEFT JOIN tdPPSOrderWorkplanPositions powp ON pop.PPSOrderPosID=powp.PPSOrderPosID", 
				"pop.PPSOrderID=" + lPPSOrderID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			System.DateTime dtMinDate = Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lPPSOrderID.ToString(), new System.DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			System.DateTime dtMaxDate = Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "MAX(EndDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lPPSOrderID.ToString(), new System.DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			TimeSpan tsOrder = dtMaxDate - dtMinDate;
			while (!recPos.EOF)
			{
				if (recPos["ComponentPosTypeID"].lValue == 3)
				{
					decimal cSeconds = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseTimeValue)", "tdPPSJournalTimes", "PPSOrderPosID=" + recPos["PPSOrderPosID"].lValue.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// A zero or negative span skips type 3 positions so no division by zero
					// occurs; the type 2 branch below checks the span as well.
					if (recPos["Duration"].cValue > 0 && tsOrder.TotalSeconds > 0)
						cValue += Sys.Tools.DataTypeFunctions.gcCCur(cSeconds / recPos["Duration"].cValue * (recPos["Duration"].cValue / (decimal) tsOrder.TotalSeconds));
				}
				else if (recPos["ComponentPosTypeID"].lValue == 2)
				{
					// Type 2 positions use the summed State4 divided by PosQuantity. The span
					// weight applies only when the position has a Duration and the span is
					// positive; a position without a Duration falls back to 1/RecordCount.
					decimal cPos = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(State4)", "tdPPSOrderPosStates", "PPSOrderPosID=" + recPos["PPSOrderPosID"].lValue.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (recPos["Duration"].cValue > 0)
						cValue += tsOrder.TotalSeconds > 0 ? Sys.Tools.DataTypeFunctions.gcCCur(cPos / recPos["PosQuantity"].cValue * (recPos["Duration"].cValue / (decimal)tsOrder.TotalSeconds)) : 0;
					else
						cValue += Sys.Tools.DataTypeFunctions.gcCCur(cPos / recPos["PosQuantity"].cValue * (decimal)(1.0 / recPos.RecordCount));
				}
				else if (recPos["PPSSubOrderID"].lValue > 0)
				{
					decimal cOrderValue = mcGetPPSOrderCompleteness(oClientInfo, recPos["PPSSubOrderID"].lValue);
					if (cOrderValue > 1) cOrderValue = 1;
					else if (cOrderValue < 0) cOrderValue = 0;

					// dtMinDate and dtMaxDate are reused for the sub-order's span; tsOrder was
					// computed before the loop, so the denominator stays that of this order.
					dtMinDate = Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + recPos["PPSSubOrderID"].lValue.ToString(), new System.DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dtMaxDate = Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "MAX(EndDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + recPos["PPSSubOrderID"].lValue.ToString(), new System.DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

					TimeSpan tsOrderPos = dtMaxDate - dtMinDate;
					if (tsOrder.TotalSeconds > 0)
						cValue += Sys.Tools.DataTypeFunctions.gcCCur(cOrderValue *	(decimal) (tsOrderPos.TotalSeconds / tsOrder.TotalSeconds));
				}
				recPos.MoveNext();
				
			}

			
			// The sum is clamped to 0..1, because a sub-order spanning more time than its parent
			// or overbooked time can push it above 1.
			if (cValue < 0) cValue = 0;
			else if (cValue > 1) cValue = 1;

			return cValue;
		}

		/// <summary>
		/// Divides the booked seconds of the position by the summed planned Duration of its
		/// workplan positions; for example, 1200 booked out of 3600 planned gives about 0.33.
		/// </summary>
		private decimal mcGetWorkProcessCompletness(Sys.Data.ClientInfo oClientInfo, int lPPSOrderPosID)
		{
			decimal cValue = 0;

			decimal cSeconds = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseTimeValue)", "tdPPSJournalTimes", "PPSOrderPosID=" + lPPSOrderPosID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			decimal cDuration = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(Duration)", "tdPPSOrderWorkplanPositions", "PPSOrderPosID=" + lPPSOrderPosID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			// When the duration sum is 0, decimal division throws DivideByZeroException; the empty
			// catch leaves the value at 0.
			try
			{
				cValue = Sys.Tools.DataTypeFunctions.gcCCur(cSeconds / cDuration);
			}
			catch{}


			// Booked time beyond the plan is capped at 1, and negative totals are raised to 0.
			if (cValue < 0) cValue = 0;
			else if (cValue > 1) cValue = 1;

			return cValue;
		}
	}
}
