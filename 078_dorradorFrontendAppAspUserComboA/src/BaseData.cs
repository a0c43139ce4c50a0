/*
 * Builds a combo list of data permissions. Each permission name is read from tsSecDataPermissions,
 * and its stored description is replaced by the one DataPermissions.gsGetEntityDesc returns. The
 * recordset is then re-sorted by that computed description, and names and descriptions are
 * appended to sValues and sDescriptions at matching positions. Any exception is logged through
 * LogSysEvent and rethrown.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class BaseData : IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "PermissionName, PermissionDesc ", "tsSecDataPermissions", "", "", "PermissionDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!oRs.EOF)
                {
                    // The computed description is written back into the recordset field so that
                    // the re-sort below orders by it and not by the stored text.
                    oRs.get_Fields("PermissionDesc").Value = dorraDor.FrontendSystem.Permission.DataPermissions.gsGetEntityDesc(oClientInfo, oRs.get_Fields("PermissionName").sValue);
                    oRs.MoveNext();
                }

                // The query was ordered by the stored PermissionDesc, which may differ from the
                // computed one, so the order is rebuilt before the lists are built.
                DataTools.gbReOrderRs(ref  oRs, "PermissionDesc", false);

                // The first loop left the cursor at EOF, so it has to be rewound before the second
                // pass.
                oRs.MoveFirst();
                while (!oRs.EOF)
                {
                    // Each entry is prefixed with ";" and appended to whatever the caller passed
                    // in. With empty inputs the result has an empty first entry, e.g. ";P1;P2".
                    sValues = sValues + ";" + oRs.get_Fields("PermissionName").sValue;
                    sDescriptions = sDescriptions + ";" + oRs.get_Fields("PermissionDesc").sValue;
                    oRs.MoveNext();
                }

                return true;
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("IUserCombo_gbGetUserCombo:" + StringFunctions.vbCrLf() + e.Message);
                throw e;
            }
        }
    

    }
}
