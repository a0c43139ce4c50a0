/*
 * Lists the database tables reported by the sp_tables procedure. Names starting with SYS, in any
 * case, are skipped, as are views. Each table name is both value and description. Exceptions are
 * logged and rethrown.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Data.SqlClient;
using dorrador.FrontendSystem.AspTools;

namespace dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral
{
    public class SQLTables: IAspUserCombo
    {
        public bool gbGetUserCombo(ClientInfo oClientInfo, string sParams, ref string sDescriptions, ref string sValues)
        {
            try
            {
                // Both outputs are cleared, so the result does not include the caller's input.
                sDescriptions = "";
                sValues = "";
                Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "sp_tables");

                while (!oRs.EOF)
                {
                    // Both tests use upper-cased text, so "sysdiagrams" and "SysLog" are skipped,
                    // while "Customers" with type TABLE is kept.
                    if (oRs.get_Fields("Table_Name").sValue.UCase().Left(3) != "SYS"
                        && oRs.get_Fields("TABLE_TYPE").sValue.UCase() != "VIEW"
                        )
                    {
                        // The separator goes before every entry, so non-empty lists start with an
                        // empty entry, e.g. ";Customers;Orders". With no tables left, both stay
                        // "".
                        sDescriptions += ";";
                        sValues += ";";
                        sDescriptions += oRs.get_Fields("Table_Name").sValue;
                        sValues += oRs.get_Fields("Table_Name").sValue;
                    }
                    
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
