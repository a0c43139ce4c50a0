/*
 * Serves "Benutzer": every row of tsDatabaseUsers, given as initials and user name and sorted by
 * initials. No config-based filter is applied, so the only WHERE choice is between no rows, for
 * header-only requests, and all rows.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Alle Benutzer
    /// </summary>
    public class Benutzer:IDataAccess
    {
        public Benutzer()
        {
            sTypeName = "Benutzer";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            // Unlike the product and budget types, this type returns Allways as its configuration
            // data type.
            return DataAccessMethods.wfEnumConnectionDataTypes.Allways;
        }

        /// <summary>
        /// gibt den Inhalt der Zugriffsklasse zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            return "alle Benutzer(auch inaktive/ausgeschlossene)";
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
               string sWhere = "";
                // "1=1" is always true, so outside header-only mode no user is filtered out,
                // inactive ones included.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                    sWhere = "1=1";
                string sColumns = " UserInitials as PK_BenutzerKurz,UserName as Benutzername" + StringFunctions.vbCrLf();
                string sTables = " tsDatabaseUsers  WITH (NOLOCK)";
                string sSort= " UserInitials";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Benutzer oGetRecordset", ex);
                return null;
            }
        }
    }
}
