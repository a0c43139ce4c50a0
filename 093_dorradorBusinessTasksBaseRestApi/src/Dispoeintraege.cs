/*
 * Serves planning entries from tdProductPlanning as a paged recordset. Each planning record
 * becomes one row with its date, product, variant, origin type, open quantity and a description
 * taken from whichever source document its planning type points to. oGetRecordset builds the
 * column, table and key fragments, hands them with a WHERE clause to gsCreatePagedSQL, and runs
 * the resulting SQL through grsGetDBRecordsetDirect. sGetClause builds that clause from the
 * connection config: a missing or inactive config yields 1=2, which matches no rows, and an active
 * one ANDs together division, delivery-date and product permission filters.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using static dorrador.BusinessTasks.Base.RestApi.DataAccessMethods;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Dispoeintraege : IDataAccess
    {
        public Dispoeintraege()
        {
            sTypeName = "Dispoeintraege";
        }

        public override string gsGetSummary()
        {
            return "alle Dispoeinträge mit definierten Filtern/Datensatzberechtigungen";
        }

        public override wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return wfEnumConnectionDataTypes.StockMovementsAndDispo;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // Header-only requests skip the config filters entirely; 1=2 keeps the column list
                // but matches no row.
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);

                string sColumns = " pp.DeliveryDate as Termin,pp.ProductID as FK_ArtikelID,pp.VariantID as FK_VarianteID,ppt.TypeDesc as Herkunft, " + vbCrLf() +
                    " -1 * (pp.Quantity-ISNULL(AssignedQuantity,0)) AS Menge, " + vbCrLf() +
                    " CASE WHEN pp.PlanningType IN (0,7) THEN so.CustomerNumber + ' / ' +  so.Matchcode " + vbCrLf() +
                    " WHEN pp.PlanningType IN (1,8) THEN po.SupplierNumber + ' / ' +  po.Matchcode " + vbCrLf() +
                    " WHEN pp.PlanningType IN (2) THEN prodO.OrderNumber + ' / ' +  ISNULL(prodO.Description,c.Descriptiontext) " + vbCrLf() +
                    " WHEN pp.PlanningType IN (3) THEN bpoP.Matchcode " + vbCrLf() +
                    " WHEN pp.PlanningType IN (4) THEN srA.AddressNumber + ' / ' + srA.Matchcode + ' / ' + sr.ReservationNumber " + vbCrLf() +
                    " WHEN pp.PlanningType IN (5) THEN epo.OrderNumber + ' / ' + epo.OrderDesc " + vbCrLf() +
                    " WHEN pp.PlanningType IN (6) THEN ppsO.PPSOrderNumber + ' / ' + ppsO.DescriptionText " + vbCrLf() +
                    " WHEN pp.PlanningType IN (9) THEN ea.ItemID " + vbCrLf() +
                    " ELSE '' " + vbCrLf() +
                    " END AS Bezeichnung, " + vbCrLf() +
                    " so.CustomerID AS FK_Verkauf_KundeID,so.OrderID FK_Verkauf_BelegID, " + vbCrLf() +
                    " po.SupplierID AS FK_Einkauf_LieferantID, po.OrderID AS Einkauf_BelegID,  " + vbCrLf() +
                    " prodO.ProductionOrderID AS FK_Produktion_ProduktionsauftragID, " + vbCrLf() +
                    " ppsO.PPSOrderID AS AOProduktion_ProduktionsauftragsID " + vbCrLf();

                // Every LEFT JOIN repeats its planning-type condition, so a row can only match the
                // join chain of its own type and all other source aliases stay NULL. The two INNER
                // JOINs drop planning rows that have no matching type or product.
                string sTables =
                    " tdProductPlanning pp  WITH (NOLOCK)  " + vbCrLf() +
                    " \tINNER JOIN tdProductPlanningTypes ppt WITH (NOLOCK)  ON pp.PlanningType=ppt.TypeID " + vbCrLf() +
                    " \tINNER JOIN tdProducts p WITH (NOLOCK)  ON pp.ProductID=p.ProductID " + vbCrLf() +
                    " \tLEFT JOIN tdSalesOrderPos sop WITH (NOLOCK)  ON pp.OrderPosID=sop.OrderPosID AND pp.PlanningType IN (0,7) " + vbCrLf() +
                    " \tLEFT JOIN tdSalesOrders so WITH (NOLOCK)  ON sop.OrderID=so.OrderID AND pp.PlanningType IN (0,7)  " + vbCrLf() +
                    " \tLEFT JOIN tdPurchaseOrderPos pop WITH (NOLOCK)  ON pp.OrderPosID=pop.OrderPosID AND pp.PlanningType IN (1,8)  " + vbCrLf() +
                    " \tLEFT JOIN tdPurchaseOrders po WITH (NOLOCK)  ON pop.OrderID=po.OrderID AND pp.PlanningType IN (1,8) " + vbCrLf() +
                    " \tLEFT JOIN tdProductionOrders prodO WITH (NOLOCK)  ON PP.MainPosID=prodO.ProductionOrderID AND pp.PlanningType IN (2) " + vbCrLf() +
                    " \tLEFT JOIN tdComponents c WITH (NOLOCK)  ON prodO.ComponentID=c.ComponentID  AND pp.PlanningType IN (2)  " + vbCrLf() +
                    " \tLEFT JOIN tdBasicProductionOrders bpo WITH (NOLOCK)  on PP.OrderPosID=bpo.OrderID  AND pp.PlanningType IN (3) " + vbCrLf() +
                    " \tLEFT JOIN tdProducts bpoP WITH (NOLOCK)  ON bpo.ProductID=bpoP.ProductID AND pp.PlanningType IN (3)  " + vbCrLf() +
                    " \tLEFT JOIN tdStockReservationPositions srp WITH (NOLOCK)  ON pp.OrderPosID=srp.ReservationPosID  AND pp.PlanningType IN (4) " + vbCrLf() +
                    " \tLEFT JOIN tdStockReservations sr WITH (NOLOCK)  on sr.ReservationID=srp.ReservationID  AND pp.PlanningType IN (4) " + vbCrLf() +
                    " \tLEFT JOIN tdAddresses srA WITH (NOLOCK)  on srA.AddressID = sr.AddressID AND pp.PlanningType IN (4)  " + vbCrLf() +
                    " \tLEFT JOIN tdExternalProductionOrderPos epop WITH (NOLOCK)  on epop.OrderPosID = pp.OrderPOsID  AND pp.PlanningType IN (5) " + vbCrLf() +
                    " \tLEFT JOIN tdExternalProductionOrders epo WITH (NOLOCK)  on epo.OrderID = epop.OrderID  AND pp.PlanningType IN (5)  " + vbCrLf() +
                    " \tLEFT JOIN tdPPSOrders ppsO WITH (NOLOCK)  ON pp.MainPosID=ppsO.PPSOrderID AND pp.PlanningType IN (6)  " + vbCrLf() +
                    " \tLEFT JOIN tdebayAuctions ea WITH (NOLOCK)  ON pp.MainPosID=ea.EbayAuctionID  AND pp.PlanningType IN (9) " + vbCrLf();

                // Key handed to gsCreatePagedSQL together with the paging values in oQueryParams.
                string sPrimaryKey = " pp.PlanningID";
                return grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sPrimaryKey, oQueryParams));
            }
            catch (Exception e)
            {
                // Any failure while building or running the query is logged, and the caller
                // receives null instead of an exception.
                oClientInfo.LogSysEvent("API", "Dispoeintraege oGetRecordset", e);
                return null;
            }
        }

        /// <summary>
        /// An active config that sets no filter returns an empty string, which leaves the query
        /// unfiltered. Each condition added is ANDed onto what came before.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active"))
                {
                    // A DivisionID of 0 or less means no division filter; for example, DivisionID
                    // 3 adds pp.DivisionNr=3.
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                        sClause = gsClauseAnd(sClause, "pp.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID"));

                    // Date restriction on pp.DeliveryDate, built by sGetDateClause from the config
                    // value Value1.
                    sClause = gsClauseAnd(sClause, sGetDateClause(oClientInfo,oConnectionConfig.get_sProp("Value1"), "pp.DeliveryDate"));

                    // The permission clause for the config's Owner refers to tdProducts by table
                    // name. The Replace rewrites it to the alias p, under which tdProducts is
                    // joined in the FROM part.
                    string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner"));
                    if (sPermissionClause.bIsNotNullOrEmpty())
                        sClause = gsClauseAnd(sClause, sPermissionClause.Replace("tdProducts.", "p."));
                }
                else
                    sClause = "1=2";
            }

            return sClause;
        }
    }
}
