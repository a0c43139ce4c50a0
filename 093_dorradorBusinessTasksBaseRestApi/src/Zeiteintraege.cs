/*
 * Returns recorded time entries as a paged recordset, with their time type, activity, resource and
 * cost. Each entry also carries a reference to the customer, project, sales order or support case
 * it was booked on. The entry's EntityID decides which of those tables it joins and which
 * foreign-key column carries its RecordID. sGetClause limits rows to the Owner's own resource
 * unless the Owner holds the all-resources task permission; a missing or inactive config yields
 * 1=2.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Zeiteintraege : IDataAccess
    {
        public Zeiteintraege() { sTypeName = "Zeiteintraege"; }
        public override string gsGetSummary()
        {
            return "Erfasste Zeiteinträge / falls die Funktions-Berechtigung \"Zeitverfolgung (Alle Ressourcen sichtbar)\" nicht gesetzt ist, werden nur die Einträge vom Verbindungs-Eigentümer angezeigt";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType() { return DataAccessMethods.wfEnumConnectionDataTypes.Zeiteintraege; }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                if (oQueryParams.bHeaderOnly) sClause = "1=2";
                else sClause = sGetClause(oClientInfo, oConnectionConfig);

                // Each FK column carries RecordID only when EntityID matches, and 0 otherwise. For
                // example, an entry with EntityID 6100 fills FK_ProjektID and leaves the other
                // three at 0. Bezug joins the number and short name of the same referenced record,
                // and is empty for any other EntityID. The time(0) casts drop fractional seconds
                // from the start and end times.
                string sSelect = " ht.EntryID as PK_ZeiteintragID, ht.WorkingDate AS Tag, ht.Amount AS Dauer, ht.Price AS Kosten, hht.TimeTypeDesc AS Zeittyp, "
                               + "hht.ProductID AS FK_ArtikelIDErfassungstyp, pa.ProjectActivityDesc AS Aktivitaet, "
                               + "CASE WHEN ht.EntityID=1100 THEN RecordID ELSE 0 END AS FK_KundeID, "
                               + "CASE WHEN ht.EntityID=6100 THEN RecordID ELSE 0 END AS FK_ProjektID, "
                               + "CASE WHEN ht.EntityID=3100 THEN RecordID ELSE 0 END AS FK_VKBelegID, "
                               + "CASE WHEN ht.EntityID=7600 THEN RecordID ELSE 0 END AS FK_FallID, "
                               + "CASE WHEN ht.EntityID=1100 THEN c.CustomerNumber + ' ' + a.matchcode "
                               + "  WHEN ht.EntityID=6100 THEN p.ProjectNumber +' ' +  p.Matchcode" 
                               + "  WHEN ht.EntityID=7600 THEN sc.CaseNumber +' ' +  sc.CaseDesc" 
                               + "  WHEN ht.EntityID=3100 THEN so.OrderNumber +' ' + so.Matchcode ELSE '' END AS Bezug, " 
                               + " hta.Calculation AS Berechnen, ht.EntryDesc AS Beschreibung, ht.Memo AS Memotext, "
                               + " CAST(ht.StartTime AS time(0)) AS Startzeit, CAST(ht.EndTime AS time(0)) AS Endzeit, "
                               + " ht.ResourceID AS FK_RessourceID, r.ResourceDesc AS Ressource";

                // The INNER JOIN to tdHiringTimeTypeActivities keeps only entries whose time type
                // and activity pair exists there. Each reference join repeats the EntityID
                // condition, so a RecordID only matches the table its EntityID points to.
                string sFrom = " tdHiringTimes ht  WITH (NOLOCK) " 
                             + " LEFT JOIN tdResources r WITH (NOLOCK)  ON ht.ResourceID= r.ResourceID "
                             + "  INNER JOIN tdHiringTimeTypeActivities hta WITH (NOLOCK) ON ht.TimeTypeID = hta.TimeTypeID     " 
                             + " AND ht.ActivityID = hta.ActivityID "
                             + "LEFT JOIN tdProjectActivities pa WITH (NOLOCK)  ON ht.ActivityID=pa.ProjectActivityID "
                             + " LEFT JOIN tdHiringTimeTypes hht WITH (NOLOCK)  ON ht.TimeTypeID=hht.TimeTypeID "
                             + " LEFT JOIN tdCustomers c WITH (NOLOCK)  ON ht.RecordID=c.CustomerID AND ht.EntityID=1100 "
                             + " LEFT JOIN tdAddresses a WITH (NOLOCK)  ON c.AddressID=a.AddressID "
                             + " LEFT JOIN tdSalesOrders so WITH (NOLOCK)  ON ht.recordid=so.OrderID AND ht.EntityID=3100 "
                             + " LEFT JOIN tdProjects p WITH (NOLOCK)  ON ht.RecordID=p.ProjectID AND ht.EntityID=6100  "
                             + "LEFT JOIN tdSupportCases sc WITH (NOLOCK)  ON ht.RecordID=sc.CaseID AND ht.EntityID=7600 ";
                string sOrderBy = " ht.EntryID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSelect, sFrom, sClause, "", sOrderBy, oQueryParams));
            }
            catch (Exception e)
            {
                // Failures are logged and null is returned.
                oClientInfo.LogSysEvent("API", "Zeiteintraege oGetRecordset", e);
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
                    // If the Owner lacks this permission, the Owner's ResourceID is looked up in
                    // tdResources by UserInitials, with -1 as the fallback. Entries are then
                    // filtered to that ID.
                    if(!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "TimeInputAllRessources",oConnectionConfig.get_sProp("Owner"),"Zeitverfolgung (Alle Ressourcen sichtbar)"))
                    {
                        // The Owner value is passed through gsStr2Sql before it is placed in the
                        // lookup condition.
                        int iResID=DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "UserInitials=" + DataTools.gsStr2Sql(oConnectionConfig.get_sProp("Owner")),-1, PublicEnums.wfEnumDataSources.wfDataSourceData );
                        sClause = DataTools.gsClauseAnd(sClause, "ht.ResourceID=" + iResID);
                    }

                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }

}
