/*
 * Lists open remainders of sales order positions. For each position of an uncompleted order it
 * reports the base quantity and internal value still to be delivered and still to be invoiced.
 * sGetClause limits rows to open orders and positions, an optional division, a booking period and
 * the SalesOrders record permissions. oGetRecordset then combines that filter with its select list
 * through gsCreatePagedSQL.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using System;
using System.Net.Http;
using System.Web;
using System.Web.Http;




namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VK_OffeneBelege : IDataAccess
    {
    public VK_OffeneBelege()
    {
      sTypeName = "VK_OffeneBelege";
    }

    public override string gsGetSummary()
    {
      return "alle offenen Belege mit definierten Filtern/Datensatzberechtigungen";
    }

    public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
    {
      return DataAccessMethods.wfEnumConnectionDataTypes.SalesOrder_Pos;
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

        // State1, State2 and State3 of the main position are the ordered, delivered and invoiced
        // base quantities, and a remainder is zeroed once its Completed flag is set. Example:
        // State1=10, State2=4, Completed1=0, InternalTurnover=500 and BaseQuantity=10 give
        // RestmengeZuLiefern 6 and RestwertZuLiefern 6*500/10=300.
        sSqlL = " so.OrderID AS FK_BelegID,sop.OrderPosID as FK_BelegPosID, " + StringFunctions.vbCrLf() +
            " sop.BaseQuantity AS AuftragBasismenge, " + StringFunctions.vbCrLf() +
            " CASE somp.Completed1 WHEN 0 THEN (somp.State1-somp.State2) ELSE 0 END AS RestmengeZuLiefern, " + StringFunctions.vbCrLf() +
            " CASE somp.Completed2 WHEN 0 THEN (somp.State2-somp.State3) ELSE 0 END AS RestmengeZuBerechnen, " + StringFunctions.vbCrLf() +
            " sop.InternalTurnover AS AuftragswertIntern, " + StringFunctions.vbCrLf() +

            " CASE somp.Completed1 WHEN 0 THEN (somp.State1-somp.State2)*sop.InternalTurnover/sop.BaseQuantity ELSE 0 END AS RestwertZuLiefern, " + StringFunctions.vbCrLf() +
            " CASE somp.Completed2 WHEN 0 THEN (somp.State2-somp.State3)*sop.InternalTurnover/sop.BaseQuantity ELSE 0 END AS RestwertZuBerechnen ";

        // The inner joins drop orders without main positions and main positions without order
        // positions. Order positions are matched on both order ID and main position ID.
        sSqlF = " tdSalesOrders so WITH (NOLOCK)  " + StringFunctions.vbCrLf() +
            " INNER JOIN tdSalesOrderMainPos somp WITH (NOLOCK) ON so.OrderID=somp.InitialOrderID " + StringFunctions.vbCrLf() +
            " INNER JOIN tdSalesOrderPos sop WITH (NOLOCK) ON (somp.InitialOrderID=sop.OrderID) AND (sop.MainPosID=somp.MainPositionID) ";
        sSqlO = "so.OrderID, sop.OrderPosID";
        return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSqlL, sSqlF, sSqlClause, "", sSqlO, oQueryParams));
      }
      catch (Exception e)
      {
        oClientInfo.LogSysEvent("API", "VK_OffeneBelege oGetRecordset", e);
        return null;
      }
    }

    private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
    {
      string sSqlClause = "";
      if (oConnectionConfig == null)
        sSqlClause = "1=2";
      else if (oConnectionConfig.get_bProp("Active", false))
      {
        // BaseQuantity<>0 also keeps the value divisions in the select list from dividing by zero.
        // A row qualifies only if at least one remainder is positive and not flagged complete.
        sSqlClause = " so.Completed=0 AND sop.BaseQuantity<>0 " + StringFunctions.vbCrLf() +
            " AND ( " + StringFunctions.vbCrLf() +
            " (somp.State1>somp.State2 AND somp.Completed1=0) " + StringFunctions.vbCrLf() +
            " OR (somp.State2>somp.State3 AND somp.Completed2=0)) " + StringFunctions.vbCrLf();

        // A DivisionID of 0 or below means all divisions. For DivisionID 4 the added filter is
        // (so.DivisionNr=4).
        if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
          sSqlClause = sSqlClause.gsClauseAnd("(so.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0).ToString() + ")");

        sSqlClause = sSqlClause.gsClauseAnd(DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "so.BookingPeriod", 0));

        string sClkClause;
        sClkClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOrders", oConnectionConfig.get_sProp("Owner", ""));
        // The permission clause refers to tdSalesOrders, which is aliased as so in this query. Its
        // table prefix is therefore rewritten to so. so that the columns resolve.
        if (sClkClause.bIsNotNullOrEmpty())
          sSqlClause = sSqlClause.gsClauseAnd(sClkClause.Replace("tdSalesOrders.", "so."));
      }
      else
        sSqlClause = "1=2";

      return sSqlClause;
    }

    }
}
