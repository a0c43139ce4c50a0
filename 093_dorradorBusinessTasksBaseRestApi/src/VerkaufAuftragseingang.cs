/*
 * Serves sales order IDs for the order-intake view as a REST data source. oGetRecordset selects
 * only so.OrderID from tdSalesOrders joined to tdSalesOrderTypes and takes its filter from
 * sGetClause. It pages the query with gsCreatePagedSQL and reads it through
 * DataMethods.grsGetDBRecordsetDirect. A header-only request uses "1=2" so no rows come back, and
 * errors are logged and return null.
 */
using System;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using dorrador.BusinessTasks.Base.RestApi;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class VerkaufAuftragseingang : IDataAccess
    {
        public VerkaufAuftragseingang() : base()
        {
            this.sTypeName = "VerkaufAuftragseingang";
        }
        public override string gsGetSummary()
        {
            return "Verkauf-Auftragseingang mit definierten Filtern/Datensatzberechtigungen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.SalesInputJournal;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {

            try
            {
                var sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);
                var SQLFields = @" so.OrderID AS FK_BelegID " + StringFunctions.vbCrLf();

                // The INNER JOIN drops orders whose OrderType has no row in tdSalesOrderTypes. It
                // also supplies sot.StateOutput for the filter in sGetClause, so the alias sot
                // must stay as it is.
                var sTables = " tdSalesOrders so WITH (NOLOCK) " + StringFunctions.vbCrLf()
                                  + @" INNER JOIN tdSalesOrderTypes sot WITH (NOLOCK) ON so.OrderType=sot.OrderType ";

                //Eindeutige Kombination aus fixen Werten
                var sOrderClause = "so.OrderID";
                var rsData = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(SQLFields, sTables, sClause, "", sOrderClause, oQueryParams));

                return rsData;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API", "VerkaufAuftragseingang oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive config gives "1=2". Otherwise a positive DivisionID adds a division
        /// filter, and the test on the lowest bit of StateOutput is always added. For example,
        /// StateOutput 3 passes because 3&amp;1 = 1, while 2 is excluded because 2&amp;1 = 0.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {

            string sClause = "";
            if ((oConnectionConfig == null))
            {
                sClause = "1=2";
            }
            else if (oConnectionConfig.get_bProp("Active", false) == true)
            {
                // Mandanten einschränken
                if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                    sClause = DataTools.gsClauseAnd(sClause, "(so.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");

                //Standardauftragseingang
                sClause = DataTools.gsClauseAnd(sClause, "(sot.StateOutput&1 <> 0)");
            }
            else
            {
                sClause = "1=2";
            }

            return sClause;
        }
    }
}
