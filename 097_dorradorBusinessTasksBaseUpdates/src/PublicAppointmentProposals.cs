/*
 * Deletes tsClientValues rows that hold the public proposal web portal's stored page values and
 * page numbers for the appointment variant given by sRecordID. IDs that convert to zero or less
 * delete nothing, and the result is always true.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.BaseData
{
    public class PublicAppointmentProposals : IBaseUpdate
    {
        bool IBaseUpdate.gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
        {
            int lAppointmentVariantID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
            if (lAppointmentVariantID > 0)
            {
                // values
                string key = "ValueName like 'WebPortalParams_PublicProposalPageValues[_]%[_]" + lAppointmentVariantID.ToString() + "[_]_%'";
                DataMethods2.glDBDelete(oClientInfo, "tsClientValues", key, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // pages
                string key2 = "ValueName like 'WebPortalParams_PublicProposalPageNumber[_]%[_]" + lAppointmentVariantID.ToString() + "'";
                DataMethods2.glDBDelete(oClientInfo, "tsClientValues", key2, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            return true;
        }
    }
}
