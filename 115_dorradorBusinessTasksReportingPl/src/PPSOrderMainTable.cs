/*
 * Builds the rows and bars of a planning chart in which each row is a production order and carries
 * one bar. goGetRowIDs selects the order IDs under a parent order, filtered by division, closed
 * state and product group, and keeps only orders with a workplan that overlaps the date window.
 * goGetBarIDs turns each row ID into a bar ID with the same value. goGetRowParams and
 * goGetBarParams then look up that order's number, its parent and main order, and its workplan
 * date span. The bar's progress value comes from the recursive mcGetPPSOrderCompleteness, which
 * weights each position and sub-order and clamps the total to the range 0 to 1.
 */
namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
    /// <summary>
	/// Summary description for PPSOrderMainTable.
	/// </summary>
	public class PPSOrderMainTable : PlanningTable
	{

        #region protected methods
        
		/// <summary>
		/// Each filter is ANDed onto the clause through gsClauseAnd, which starts from an empty
		/// string, so any optional filter can be left out without breaking the SQL.
		/// </summary>
		protected override Sys.Tools.Collection goGetRowIDs(Sys.Data.ClientInfo oClientInfo, System.DateTime dtStartDate, System.DateTime dtEndDate, string sParentRowID, Sys.Tools.DynamicObject oDynParams)
		{
			bool bAllDivisions = oDynParams.get_bProp("chkAllDivisions", false);
			int lSelectionType = oDynParams.get_lProp("cboSelectionType", 0);
			string sProductGroup = oDynParams.get_sProp("txtProductGroup", "");

			// The parent row ID is converted to a number and used in the ParentPPSOrderID filter,
			// so only direct children of that order are returned.
			int lParentPPSOrderID = Sys.Tools.DataTypeFunctions.glCInt(sParentRowID);

			string sOrderClause = "";
                        
			if(!bAllDivisions)
				sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "tdPPSOrders.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

      // A selection type of 1 selects closed orders (IsClosed<>0); every other value, including
      // the default 0, selects open orders.
      switch(lSelectionType)
      {
        default:
          sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "tdPPSOrders.IsClosed=0");
          break;
        case 1:
          sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "tdPPSOrders.IsClosed<>0");
          break;
      }


      sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "ParentPPSOrderID=" + lParentPPSOrderID.ToString());
			
			// The product group reaches the SQL only through gsStr2Sql, and the EXISTS subquery
			// matches orders whose product belongs to that group.
			if(!string.IsNullOrEmpty(sProductGroup))
				sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "EXISTS(SELECT ProductID FROM tdProducts WHERE ProductGroup=" + Sys.Data.DataTools.gsStr2Sql(sProductGroup) + " AND ProductID=tdPPSOrders.ProductID)");
			
			// This is an overlap test: a workplan from Feb 20 to Mar 5 passes for a window from
			// Mar 1 to Mar 31, because it ends after the window starts and starts before the
			// window ends.
			sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "tdPPSOrderWorkplans.EndDate>=" + Sys.Data.DataTools.gsDate2Sql(dtStartDate));
			sOrderClause = Sys.Data.DataTools.gsClauseAnd(sOrderClause, "tdPPSOrderWorkplans.StartDate<=" + Sys.Data.DataTools.gsDate2Sql(dtEndDate));
			
			// The inner join drops orders that have no workplan and returns one record per
			// matching workplan, so an order can appear more than once.
			Sys.Data.Recordset recPPSOrders =  Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, 
				"tdPPSOrders.PPSOrderID", 
                "tdPPSOrders  inner join tdPPSOrderWorkplans on tdPPSOrders.PPSOrderID = tdPPSOrderWorkplans.PPSOrderID",
				sOrderClause,
				"",
				"tdPPSOrderWorkplans.StartDate",
				Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			Sys.Tools.Collection collIDs = new Sys.Tools.Collection();

			// Duplicates are skipped, so each order keeps the position of its earliest matching
			// workplan in the StartDate sort.
			while(!recPPSOrders.EOF)
			{
				if(!mbItemExists(collIDs, recPPSOrders["PPSOrderID"].sValue))
					collIDs.Add(recPPSOrders["PPSOrderID"].sValue);
								
				recPPSOrders.MoveNext();
			}
			return collIDs;
		}



		/// <summary>
		/// Each row gets exactly one bar, and that bar's ID is the row ID, which goGetBarParams
		/// reads back as a PPSOrderID.
		/// </summary>
		protected override Sys.Tools.Collection goGetBarIDs(Sys.Data.ClientInfo oClientInfo, System.DateTime dtStartDate, System.DateTime dtEndDate, string sRowID, Sys.Tools.DynamicObject oDynParams)
		{
			Sys.Tools.Collection collBarIDs = new Sys.Tools.Collection();
			collBarIDs.Add(sRowID);
			return collBarIDs;
		}

	

		protected override RowParameters goGetRowParams(Sys.Data.ClientInfo oClientInfo, string sRowID)
		{

			RowParameters oRowParams = new RowParameters();

			int lRowID = Sys.Tools.DataTypeFunctions.glCInt(sRowID);

			// The row can be expanded when at least one other order names it as its parent.
			bool bHasSubRows = Sys.Data.DataMethods.gbDBExists(oClientInfo, "PPSOrderID", "tdPPSOrders", "ParentPPSOrderID=" + lRowID.ToString(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// ParentPPSOrderID and MainPPSOrderID default to 0 when they are not found, and they
			// are passed on as the strings "0".
			int lParentRowID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "ParentPPSOrderID", "tdPPSOrders", "PPSOrderID=" + lRowID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			int lMainRowID = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "MainPPSOrderID", "tdPPSOrders", "PPSOrderID=" + lRowID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			string sRowDesc = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=" + lRowID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            
			oRowParams.sRowID = sRowID;
			oRowParams.sRowDesc = sRowDesc;
			oRowParams.bHasSubRows = bHasSubRows;
			oRowParams.sMainRowID = Sys.Tools.DataTypeFunctions.gsCStr(lMainRowID);
			oRowParams.sParentRowID = Sys.Tools.DataTypeFunctions.gsCStr(lParentRowID);
			oRowParams.sEntity = "PPSOrders";
			
			return oRowParams;
		}



		protected override BarParameters goGetBarParams(Sys.Data.ClientInfo oClientInfo, string sBarID)
		{
			BarParameters oBarParams = new BarParameters();

			int lBarID = Sys.Tools.DataTypeFunctions.glCInt(sBarID);
			string sPPSOrderNumber = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=" + lBarID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// The bar runs from the earliest workplan start to the latest workplan end of the
			// order; when no workplan exists, both dates fall back to DateTime(0).
			System.DateTime dtStartDate = Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lBarID.ToString(), new System.DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			System.DateTime dtEndDate = Sys.Data.DataMethods.gdtGetDBValue(oClientInfo, "MAX(EndDate)", "tdPPSOrderWorkplans", "PPSOrderID=" + lBarID.ToString(), new System.DateTime(0), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			decimal cCompletingValue = mcGetPPSOrderCompleteness(oClientInfo, lBarID);

			oBarParams.sBarID = sBarID;
			oBarParams.sBarDesc = sPPSOrderNumber;
			oBarParams.dtStartDate = dtStartDate;
			oBarParams.dtEndDate = dtEndDate;
			oBarParams.cCompletingValue = cCompletingValue;
			oBarParams.sEntity = "PPSOrders";
      oBarParams.bClipBarText = false;
			
			return oBarParams;
		}
        
        #endregion protected methods

        #region private methods

		/// <summary>
		/// The recordset uses a LEFT JOIN, so positions without a workplan position still appear.
		/// Type 3 positions add booked seconds divided by their Duration, multiplied by Duration
		/// over lTotalSeconds. With a total of 3600, a Duration of 1800 and 900 booked seconds,
		/// that gives 900/1800*(1800/3600)=0.25. Type 2 positions add the summed State4 divided by
		/// PosQuantity, weighted by their share of the duration, or by 1/RecordCount when they have
		/// no duration. Any other position that has a sub-order adds that sub-order's clamped value
		/// times 1/RecordCount.
		/// </summary>
		private decimal mcGetPPSOrderCompleteness(Sys.Data.ClientInfo oClientInfo, int lPPSOrderID)
		{
			Sys.Data.Recordset recPos = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, 
				"pop.PPSOrderPosID,powp.Duration,pop.ComponentPosTypeID,pop.PosQuantity,pop.PPSSubOrderID",
				"tdPPSOrderPositions pop LEFT JOIN tdPPSOrderWorkplanPositions powp ON pop.PPSOrderPosID=powp.PPSOrderPosID", 
				"pop.PPSOrderID=" + lPPSOrderID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			decimal cValue = 0;
			// Sums the Duration of all workplan positions of this order's positions; this sum is
			// the shared denominator for the duration weights.
			int lTotalSeconds = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "SUM(Duration)", "tdPPSOrderWorkplanPositions", "PPSOrderPosID IN (SELECT PPSOrderPosID FROM tdPPSOrderPositions WHERE PPSOrderID=" + lPPSOrderID.ToString() + ")", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!recPos.EOF)
			{
				if (recPos["ComponentPosTypeID"].lValue == 3)
				{
					decimal cSeconds = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseTimeValue)", "tdPPSJournalTimes", "PPSOrderPosID=" + recPos["PPSOrderPosID"].lValue.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					
					if (recPos["Duration"].cValue != 0)
						cValue += Sys.Tools.DataTypeFunctions.gcCCur(cSeconds / recPos["Duration"].cValue * (recPos["Duration"].cValue / lTotalSeconds));
				}
				else if (recPos["ComponentPosTypeID"].lValue == 2)
				{
					decimal cPos = Sys.Data.DataMethods.gcGetDBValue(oClientInfo, "SUM(State4)", "tdPPSOrderPosStates", "PPSOrderPosID=" + recPos["PPSOrderPosID"].lValue.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (recPos["Duration"].cValue > 0)
						cValue += Sys.Tools.DataTypeFunctions.gcCCur(cPos / recPos["PosQuantity"].cValue * (recPos["Duration"].cValue / lTotalSeconds));
					else
						cValue += Sys.Tools.DataTypeFunctions.gcCCur(cPos / recPos["PosQuantity"].cValue * (decimal)(1.0 / recPos.RecordCount));
				}
				else if (recPos["PPSSubOrderID"].lValue > 0)
				{
					// Recursing into the sub-order lets nested orders contribute their own
					// weighted progress.
					decimal cOrderValue = mcGetPPSOrderCompleteness(oClientInfo, recPos["PPSSubOrderID"].lValue);
					// The sub-order's value is clamped to 0..1 before it is weighted, so a single
					// sub-order can add at most 1/RecordCount.
					if (cOrderValue > 1) cOrderValue = 1;
					else if (cOrderValue < 0) cOrderValue = 0;
					
					cValue += Sys.Tools.DataTypeFunctions.gcCCur(cOrderValue * (decimal)(1.0 / recPos.RecordCount));
				}
				recPos.MoveNext();
				
			}

			
			// The sum is clamped as well, because the separate weights are not guaranteed to add
			// up to 1.
			if (cValue < 0) cValue = 0;
			else if (cValue > 1) cValue = 1;

			return cValue;
		}

		/// <summary>
		/// Finds an item by a linear scan that compares each element as a string through gsCStr, so
		/// deduplicating n IDs costs up to n² comparisons.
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
      

        #endregion private methods
	}
}
