/*
 * Reports stock per warehouse, product, variant and base unit as a paged recordset. It sums the
 * warehouse quantities and adds the planned quantity due within a configurable number of days.
 * oGetRecordset reads the day offset from config Value1, builds a grouped query, and passes it
 * with the clause from sGetClause to gsCreatePagedSQL. sGetClause blocks everything with 1=2 when
 * the config is missing or inactive; otherwise it filters by division and by the warehouse group
 * given in Value2.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Lagerbestaende : IDataAccess
    {
        public Lagerbestaende()
        {
            sTypeName = "Lagerbestaende";
        }

        public override string gsGetSummary()
        {
            return "alle Lagerbestände mit definierten Filtern/Datensatzberechtigungen und den Dispobeständen inkl. vorgegebener Tolleranztage (z.B. immer bis in 5 Tage in die Zukunft)";
        }

        public override wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return wfEnumConnectionDataTypes.WarehouseStocks;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sColumns;
                string sTables;
                string sGroupedBy;

                int lOffsetDays = 0;

                // Without a config the offset stays 0, though sGetClause then returns 1=2 anyway
                // unless only the header is requested.
                if (oConnectionConfig!=null)
                    lOffsetDays = oConnectionConfig.get_lProp("Value1");


                // DispoMenge sums the planning quantities for the row's product and variant that
                // are due by today plus lOffsetDays. With Value1 set to 5, a planning dated four
                // days ahead is counted and one dated six days ahead is not. The subquery has no
                // warehouse condition, and it yields 0 when nothing is planned.
                sColumns = "w.WarehouseID AS FK_LagerortID,  p.ProductID AS FK_ArtikelID, sw.VariantID as FK_VarianteID,  SUM(sw.WarehouseQuantity) AS Menge,  p.BaseUnit as Basismenge " +
                    ",  (SELECT isNull(SUM(Quantity),0) FROM tdProductPlanning where ProductID=p.ProductID and VariantID=sw.VariantID and DeliveryDate<=DATEADD(d," + lOffsetDays + ",getdate())) as DispoMenge";

                sTables = " tdProducts p WITH (NOLOCK) " +
                          " INNER JOIN tdStockMain sm (NOLOCK) " +
                          " ON p.ProductID = sm.ProductID " +
                          "  INNER JOIN tdStockWarehouses sw (NOLOCK) " +
                          " ON sm.StockMainID = sw.StockMainID " +
                          " INNER JOIN tdWarehouses as w (NOLOCK) " +
                          " on sw.WarehouseID = w.WarehouseID ";

                // The group list ends with a HAVING part, so rows whose summed quantity is 0 are
                // left out. The key below repeats the same grouping columns.
                sGroupedBy = "w.WarehouseID, p.ProductID, sw.VariantID,p.BaseUnit HAVING SUM(sw.WarehouseQuantity) <> 0 ";
           

                string sPrimaryKey = " w.WarehouseID, p.ProductID, sw.VariantID,p.BaseUnit";
                return grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, sGroupedBy, sPrimaryKey, oQueryParams));
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent("API", "Lagerbestaende oGetRecordset", e);
                return null;
            }
        }

        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active"))
                {
                    // A warehouse belongs to the division when its main parent, or the warehouse
                    // itself if it has none, is linked to that division in tdWarehouseDivisions.
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                        sClause = sClause = gsClauseAnd(sClause, "EXISTS(SELECT WarehouseID " +
                                                                 " FROM tdWarehouseDivisions wd " +
                                                                 " WHERE wd.WarehouseID=ISNULL(w.MainParentID,w.WarehouseID) AND wd.DivisionID=" + oConnectionConfig.get_lProp("DivisionID") + ") ");

                    // An empty Value2 means no warehouse group filter. Otherwise the value is
                    // passed through gs2Sql before being compared with w.WarehouseGroup.
                    string sWarehouseGroup = oConnectionConfig.get_sProp("Value2");
                    if (sWarehouseGroup.Length > 0)
                        sClause = sClause = gsClauseAnd(sClause, "w.WarehouseGroup=" + sWarehouseGroup.gs2Sql());

                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }
}
