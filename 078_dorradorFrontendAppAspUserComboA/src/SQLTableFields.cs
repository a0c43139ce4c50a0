/*
 * Lists the column names of the table named in sParams. It runs a query whose where clause is 0=1,
 * which returns no rows but still exposes the field list. The names are ";"-joined and used for
 * both descriptions and values. If sParams is empty or fails the name pattern, the method returns
 * true with the caller's lists untouched.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class SQLTableFields : IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            if (sParams.bIsNullOrEmpty()) return true;
            // Only letters, digits, "_", "." and brackets are accepted. "dbo.[Orders]" passes,
            // while "Orders WHERE x" is rejected because of its spaces.
            if (!Regex.IsMatch(sParams, @"^[A-Za-z0-9_\.\[\]]+$")) return true;
            try
            {
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", sParams, "0=1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                foreach (dorrador.Sys.Data.Field oFld in oRs.Fields)
                {
                    // Appends to the caller's sDescriptions, adding a separator whenever it is
                    // already non-empty.
                    if (sDescriptions.bIsNotNullOrEmpty()) sDescriptions += ";";
                    sDescriptions = sDescriptions + oFld.Name;
                }
                // Values are copied from descriptions, so both lists are identical, including
                // anything the caller passed in sDescriptions.
                sValues = sDescriptions;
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
