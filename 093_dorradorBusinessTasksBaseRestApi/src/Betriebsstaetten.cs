/*
 * Serves "Betriebsstaetten": every division from tdDivisions as ID and description, sorted by ID.
 * Like Benutzer, it ignores the connection config, so only the header-only flag decides whether
 * rows are returned.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using DataTools = dorrador.Sys.Data.DataTools;
using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// Alle Betriebsstaetten
    /// </summary>
    public class Betriebsstaetten:IDataAccess
    {
        public Betriebsstaetten()
        {
            sTypeName = "Betriebsstaetten";
        }

        /// <summary>
        /// gibt den Inhalt der Zugriffsklasse zurück
        /// </summary>
        /// <returns>sTypeContent</returns>
        public override string gsGetSummary()
        {
            // No description text is given for this type.
            return "";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Allways;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
               string sWhere = "";
                // "1=2" returns only the column layout. "1=1" returns every division.
                if (oQueryParams.bHeaderOnly)
                    sWhere = "1=2";
                else
                    sWhere ="1=1";
                string sColumns = "DivisionID as PK_BetriebsstaetteID,DivisionDesc as BetriebsstaetteBezeichnung ";
                string sTables = " tdDivisions  WITH (NOLOCK) ";
                string sSort = " DivisionID";
                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sWhere, "", sSort, oQueryParams));
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "Betriebsstaetten oGetRecordset", ex);
                return null;
            }
        }
    }
}
