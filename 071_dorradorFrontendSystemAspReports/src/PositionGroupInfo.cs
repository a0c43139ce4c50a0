/*
 * Watches the grouping-column value of a position-head section from one record to the next and
 * raises a flag when it differs from the value before.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.FrontendSystem.AspReports
{
    public sealed class PositionGroupInfo
    {
        #region Class Members and ctors

        public ReportSection oHeader = null;

        public bool bGroupIsChanging = false;

        private string msLastGroupingValue = null;

        public PositionGroupInfo(ReportSection oPositionHead)
        {
            this.oHeader = oPositionHead;
        }

        public void gHandleNextRS(Recordset rs)
        {
            string sCurrentGroupingValue = SmartReportTools.DataTools.gsGetRSValue(rs, this.oHeader.sGroupColumn, oHeader);

            // The first record only sets the starting value, so it can never raise the flag.
            if (msLastGroupingValue == null) msLastGroupingValue = sCurrentGroupingValue;

            if (sCurrentGroupingValue != msLastGroupingValue)
                bGroupIsChanging = true;

            msLastGroupingValue = sCurrentGroupingValue;
        }

        #endregion
    }
}
