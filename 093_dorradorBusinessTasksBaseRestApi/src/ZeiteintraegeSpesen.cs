/*
 * Returns expense add-ons booked on time entries, with each add-on's description, as a paged
 * recordset ordered by entry. It uses the same config type and the same visibility rule as the
 * time entries. Without the all-resources task permission, only add-ons of the Owner's own entries
 * are returned. A missing or inactive config yields 1=2.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class ZeiteintraegeSpesen : IDataAccess
    {
        public ZeiteintraegeSpesen() { sTypeName = "ZeiteintraegeSpesen"; }
        public override string gsGetSummary()
        {
            return "Erfasste Spesen zu den Zeiteinträgen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.Zeiteintraege; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // Header-only requests return the columns without rows through 1=2.
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sSelect = " HiringTimeEntryID AS FK_ZeiteintragID,Amount AS Menge, EntryDesc AS Bezeichnung, hao.AddOnDesc AS Zuschlag";

                // The LEFT JOIN keeps add-ons whose AddOnID has no description row, which gives a
                // null Zuschlag.
                string sFrom = " tdHiringTimeAddOns dtao WITH (NOLOCK) "
                                +  " LEFT JOIN tdHiringAddOns hao WITH (NOLOCK)  ON dtao.AddOnID=hao.AddOnID ";
                string sOrderBy = " dtao.EntryID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                // Errors are logged and null is returned.
                oClientInfo.LogSysEvent("API", "ZeiteintraegeSpesen oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null) sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // The resource ID is looked up by the Owner's UserInitials, with -1 if none is
                    // found. Because the add-on rows carry no resource, the filter goes through a
                    // subquery on tdHiringTimes that matches HiringTimeEntryID to the time entry's
                    // EntryID.
                    if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "TimeInputAllRessources", oConnectionConfig.get_sProp("Owner"), "Zeitverfolgung (Alle Ressourcen sichtbar)"))
                    {
                        int iResID = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "UserInitials=" + DataTools.gsStr2Sql(oConnectionConfig.get_sProp("Owner")), -1, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        sClause = DataTools.gsClauseAnd(sClause, "HiringTimeEntryID IN (SELECT EntryID FROM tdHiringTimes WITH (NOLOCK)  WHERE ResourceID= " + iResID+")");
                    }

                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }

}
