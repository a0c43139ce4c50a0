/*
 * Copies the position rows of a cost objective allocation into a newly copied allocation.
 * gbBaseUpdate converts the source and new record IDs from the update info and hands them to
 * mCopyAllocationPos. That method lists the source PosID values and inserts one copy per position
 * with a parameterised INSERT ... SELECT. Each copy has its own new PosID and the new
 * AllocationID, and takes CostID and PosValue from its source row.
 */
using Sys = dorrador.Sys;
using BusinessTasks = dorrador.BusinessTasks;

namespace dorrador.BusinessTasks.Base.Updates.Accounting
{
    /// <summary>
    /// Implements the BaseUpdate Copy Update for Managerial Accounting - Cost Objective - Allocations
    /// </summary>
    class CostObjectiveAllocations : BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        /// <summary>
        /// Returns true whatever happens, so absent or zero IDs just leave the positions uncopied.
        /// </summary>
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            if (oUpdate.sCopySourceID!=null && oUpdate.sNewRecordID!=null)
            {
                int lSourceID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
                int lNewID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
                // Both converted IDs must be non-zero; for example, source 8 and new 20 copy every
                // position of allocation 8 into allocation 20.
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
            // Only PosID is fetched, because the INSERT ... SELECT below reads the remaining
            // columns from the source row itself.
            rsPos = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "PosID", "tdCostObjectiveAllocationPos", "AllocationID="+lSourceID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
   
            // An allocation without positions ends here with nothing inserted.
            if (!rsPos.EOF)
            {
                System.Text.StringBuilder sb = new System.Text.StringBuilder("INSERT INTO tdCostObjectiveAllocationPos");
                sb.Append(" (PosID, AllocationID, CostID, PosValue)");                    
                sb.Append(" SELECT @PosID, @AllocationID, CostID, PosValue"); 
                sb.Append(" FROM tdCostObjectiveAllocationPos p WHERE p.PosID=@SourcePosID");                

                // AllocationID is constant for all copies, so it is set once; PosID and
                // SourcePosID are supplied in the loop for each source row.
                Sys.Data.QueryParams qp = new Sys.Data.QueryParams("AllocationID", lNewRecordID);

                while (!rsPos.EOF)
                {
                    // Each source position consumes one new ID from the generator for its copy.
                    qp.AddParamInt("PosID", Sys.Data.RecordID.glGetNextRecordID(oClientInfo, "tdCostObjectiveAllocationPos"));
                    qp.AddParamInt("SourcePosID", rsPos[0].lValue);
                    Sys.Data.DataMethods2.glDBExecutePQ(oClientInfo, sb.ToString(), qp);                        

                    rsPos.MoveNext();
                }
            }
        } 
    }
}
