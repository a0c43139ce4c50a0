/*
 * Copies the position rows of a cost center allocation into a newly copied allocation.
 * gbBaseUpdate reads the source and new record IDs from the update info and passes them to
 * mCopyAllocationPos. That method reads the source PosID values and runs one parameterised INSERT
 * ... SELECT per position. Each copy gets a fresh PosID and the new AllocationID, while CostID and
 * PosValue come from the source row.
 */
using Sys = dorrador.Sys;
using BusinessTasks = dorrador.BusinessTasks;

namespace dorrador.BusinessTasks.Base.Updates.Accounting
{
    /// <summary>
    /// Implements the BaseUpdate Copy Update for Managerial Accounting - Cost Center - Allocations
    /// </summary>
    class CostCenterAllocations : BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        /// <summary>
        /// Returns true in every case, so missing or zero IDs only skip the copy and never fail the
        /// update.
        /// </summary>
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            if (oUpdate.sCopySourceID!=null && oUpdate.sNewRecordID!=null)
            {
                int lSourceID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                int lNewID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
                // Zero stands for no record, so the copy runs only when both converted IDs are
                // non-zero; for example, lSourceID 15 and lNewID 42 copy the positions of
                // allocation 15 into allocation 42.
                if (lSourceID!=0 && lNewID!=0)
                {
                    this.mCopyAllocationPos(oClientInfo, lNewID, lSourceID);
                }                
            }
            return true;						
        }

        private void mCopyAllocationPos(Sys.Data.ClientInfo oClientInfo, int lNewRecordID, int lSourceID)
        {
            Sys.Data.FastRecordset rsPos;
            // Only PosID is read here, because the other columns are copied inside the database by
            // the INSERT ... SELECT, keyed by the source PosID.
            rsPos = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdCostCenterAllocationPos", "AllocationID="+lSourceID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);    
            // With no source positions, no statement is built or executed.
            if (!rsPos.EOF)
            {                
                System.Text.StringBuilder sb = new System.Text.StringBuilder("INSERT INTO tdCostCenterAllocationPos");
                sb.Append(" (PosID, AllocationID, CostID, PosValue)");                    
                sb.Append(" SELECT @PosID, @AllocationID, CostID, PosValue"); 
                sb.Append(" FROM tdCostCenterAllocationPos p WHERE p.PosID=@SourcePosID");                

                // AllocationID is the same for every copied row, so it is set once; PosID and
                // SourcePosID are supplied per position in the loop.
                Sys.Data.QueryParams qp = new Sys.Data.QueryParams("AllocationID", lNewRecordID);

                while (!rsPos.EOF)
                {
                    // A new PosID is drawn for each copied row, so three source positions use
                    // three new IDs from the generator.
                    qp.AddParamInt("PosID", Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdCostCenterAllocationPos"));
                    qp.AddParamInt("SourcePosID", rsPos[0].lValue);
                    Sys.Data.DataMethods2.glDBExecutePQ(oClientInfo, sb.ToString(), qp);                        

                    rsPos.MoveNext();
                }
            }
        } 
    }
}
