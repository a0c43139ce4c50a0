/*
 * Lists the distinct user initials that own print batches, grouped from tsPrintBatch. Initials
 * become the values, and each description is the user's UserDesc from tsUsers, fetched with one
 * extra query per row. There is no catch here, so exceptions go straight to the caller without
 * being logged.
 */
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class BatchOwners : IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            string sSql = "SELECT UserInitials FROM tsPrintBatch GROUP BY UserInitials";

            Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql, PublicEnums.wfEnumDataSources.wfDataSourceData);
 
            #region tragen tremd Items als erstesring

            // The first row is assigned without a separator and overwrites the caller's strings,
            // so the lists have no leading ";" (e.g. "AB;CD"). With no rows, both refs keep what
            // the caller passed.
            if (!oRs.EOF)
            {
                sValues = oRs.get_Fields("UserInitials").sValue;
                sDescriptions = DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", "UserInitials=" + oRs.get_Fields("UserInitials").sValue.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                oRs.MoveNext();
            }
            
            #endregion
            
            // Every later owner is appended after a ";", so values and descriptions stay aligned
            // by position.
            while (!oRs.EOF)
            {
                sValues = sValues + ";" + oRs.get_Fields("UserInitials").sValue;
                // A separate tsUsers lookup is made per owner, so the cost grows with the number
                // of distinct owners.
                sDescriptions = sDescriptions + ";" + DataMethods.gsGetDBValue(oClientInfo, "UserDesc", "tsUsers", "UserInitials=" + oRs.get_Fields("UserInitials").sValue.gs2Sql(),"", PublicEnums.wfEnumDataSources.wfDataSourceData);

                oRs.MoveNext();
            }

            return true;
        }
    }
}
