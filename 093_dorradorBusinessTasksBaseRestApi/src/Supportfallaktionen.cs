/*
 * Serves the actions recorded on support cases, one row per tdSupportCasePos entry, linked back to
 * cases through FK_FallID. The header-only check or sGetClause supplies the filter, and
 * oGetRecordset builds the select, FROM and ordering. gsCreatePagedSQL and grsGetDBRecordsetDirect
 * then produce the recordset, and errors are logged and returned as null.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;




namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Supportfallaktionen : IDataAccess
    {
    public Supportfallaktionen()
    {
      sTypeName = "Supportfallaktionen";
    }

    public override string gsGetSummary()
    {
      return "Aktionen zu den Supportfällen";
    }

    public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
    {
      return DataAccessMethods.wfEnumConnectionDataTypes.Service;
    }

    protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
    {
      try
      {
        string sSqlClause = "";
        if (oQueryParams.bHeaderOnly)
          sSqlClause = "1=2";
        else
          sSqlClause = sGetClause(oClientInfo, oConnectionConfig);
        string sSqlL;
        string sSqlF;
        string sSqlO;
        // PosState codes 0, 1 and 2 are spelled out as Erledigt, Offen and In Bearbeitung. Any
        // other code yields NULL, because the CASE has no ELSE.
        sSqlL = " PosID as PK_AktionsID, CaseID as FK_FallID, PosDate as Aktionsdatum,  SCPT.TypeDesc as Aktionstyp,scp.PosDesc as Beschreibung, scp.posComment as Kommentar,  du.UserName as Bearbeiter,  scp.PosDueDate as Fälligkeitsdatum,  CASE PosState WHEN 0 THEN 'Erledigt' WHEN 1 THEN 'Offen' WHEN 2 THEN 'In Bearbeitung' END as AktionsStatus,  duCreation.UserName as AngelegtDurch,sct.TypeDesc as Kontaktart,scpg.PosGroupDesc as Aktionsgruppe ";
        // User columns on the action hold initials, so tsDatabaseUsers is joined twice on
        // UserInitials to turn the handling user and the creating user into names. An unknown
        // initial gives NULL through the LEFT JOIN.
        sSqlF = " tdSupportCasePos scp  WITH (NOLOCK)   LEFT JOIN tdSalesContactTypes sct WITH(NOLOCK)  ON scp.SalesContactType = sct.TypeID  LEFT JOIN tdSupportCasePosTypes scpt WITH(NOLOCK)  ON scp.PosType = scpt.TypeID  LEFT JOIN tdSupportCasePosGroups scpg WITH(NOLOCK)  ON scp.PosGroup = scpg.PosGroupName  LEFT JOIN tsDatabaseUsers du WITH(NOLOCK)  ON du.UserInitials = scp.UserName  LEFT JOIN tsDatabaseUsers duCreation WITH(NOLOCK)  ON duCreation.UserInitials = scp.CreationUser ";
        // Sorted by case first and action ID second, so the actions of one case come together in
        // ascending order.
        sSqlO = " scp.CaseID,scp.PosID ";
        return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSqlL, sSqlF, sSqlClause, "", sSqlO, oQueryParams));
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("API", "Supportfallaktionen oGetRecordset", e);
        return null;
      }
    }

    /// <summary>
    /// Uses the same activation check as the case source: 1=2 without configuration or with Active
    /// false, and no filter otherwise.
    /// </summary>
    private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
    {
      string sSqlClause = "";
      if (oConnectionConfig == null)
        sSqlClause = "1=2";
      else
      {
        if (!oConnectionConfig.get_bProp("Active", false))
          sSqlClause = "1=2";
      }
      return sSqlClause;
    }

    }
}
