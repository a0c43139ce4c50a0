/*
 * Serves stock movement bookings to the REST data-access layer, one row per position and stock
 * journal warehouse entry. oGetRecordset first picks a WHERE clause. Header-only requests get
 * "1=2", which matches no rows but keeps the column layout. Other requests get the filter that
 * sGetClause builds from the connection configuration. The columns, joined tables, clause,
 * grouping and ordering then go to gsCreatePagedSQL, and DataMethods.grsGetDBRecordsetDirect runs
 * the result. The source and target warehouses and the signed quantity of each row come from the
 * movement type flags and from the summed added and removed quantities.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class Lagerbuchungen : IDataAccess
    {
        public Lagerbuchungen()
        {
            sTypeName = "Lagerbuchungen";
        }

        public override string gsGetSummary()
        {
            return "alle Lagerbuchungen mit definierten Filtern/Datensatzberechtigungen";
        }

        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.StockMovementsAndDispo;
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

                // Source columns are '' and 0 when the movement type neither removes nor
                // transfers. For non-transfer movements they take wsps when that join matched
                // (sp.SourceWarehouseID > 0), and ws otherwise. For transfers they are filled only
                // on rows whose removed sum is non-zero. Target columns mirror this with
                // AddPosition, wspt, wt and the added sum. Example: a transfer row with added 0
                // and removed 5 gets ws as source, '' and 0 as target, and Menge -5. PosState
                // values other than 0, 1 or 2 give a NULL PosStatus.
                string sColumns = @" 
s.SessionDesc AS Sitzungsname, mt.MovementDesc AS Bewegungsart, CAST(sp.MovementDate as DATE) as Bewegungsdatum, p.ProductID AS FK_ArtikelID, 
sjw.VariantID AS FK_VarianteID, 
CASE WHEN RemovePosition=0 AND TransferWarehouse=0 AND TransferWarehouseDevice=0  
	THEN '' 
ELSE  
	CASE WHEN TransferWarehouse=0  
	THEN 
		CASE WHEN wsps.WarehouseDesc IS NOT NULL  
		THEN 
			wsps.WarehouseDesc 
		ELSE 
			ws.WarehouseDesc 
		END 
	ELSE 
		CASE WHEN SUM(sjw.QuantityRemoved)=0  
		THEN 
			'' 
		ELSE 
			ws.WarehouseDesc 
		END 
	END	 
END	 
	AS Quelllagerort, 
CASE WHEN RemovePosition=0 AND TransferWarehouse=0 AND TransferWarehouseDevice=0  
	THEN 0 
ELSE  
	CASE WHEN TransferWarehouse=0  
	THEN 
		CASE WHEN wsps.WarehouseDesc IS NOT NULL  
		THEN 
			wsps.WarehouseID 
		ELSE 
			ws.WarehouseID 
		END 
	ELSE 
		CASE WHEN SUM(sjw.QuantityRemoved)=0  
		THEN 
			0 
		ELSE 
			ws.WarehouseID 
		END 
	END	 
END	 
	AS FK_QuelllagerortID ,
CASE WHEN AddPosition=0 AND TransferWarehouse=0 AND TransferWarehouseDevice=0  
	THEN '' 
ELSE  
	CASE WHEN TransferWarehouse=0  
	THEN 
		CASE WHEN wspt.WarehouseDesc IS NOT NULL  
		THEN 
			wspt.WarehouseDesc 
		ELSE 
			wt.WarehouseDesc 
		END 
	ELSE 
		CASE WHEN SUM(sjw.QuantityAdded)=0  
		THEN 
			'' 
		ELSE 
			wt.WarehouseDesc 
		END 
	END	 
END	 
	AS Ziellagerort , 
CASE WHEN AddPosition=0 AND TransferWarehouse=0 AND TransferWarehouseDevice=0  
	THEN 0 
ELSE  
	CASE WHEN TransferWarehouse=0  
	THEN 
		CASE WHEN wspt.WarehouseDesc IS NOT NULL  
		THEN 
			wspt.WarehouseID 
		ELSE 
			wt.WarehouseID 
		END 
	ELSE 
		CASE WHEN SUM(sjw.QuantityAdded)=0  
		THEN 
			0 
		ELSE 
			wt.WarehouseID 
		END 
	END	 
END	 
	AS FK_ZiellagerortID , 
CASE sp.PosState WHEN 0 THEN '' WHEN 1 THEN 'OK' WHEN 2 THEN '!' END AS PosStatus,  
CASE WHEN SUM(sjw.QuantityAdded)>0  
	THEN SUM(sjw.QuantityAdded) 
	ELSE 
		CASE WHEN SUM(sjw.QuantityRemoved)>0 
			THEN -1 * SUM(sjw.QuantityRemoved) 
		ELSE 
			0 
		END  
	END  
	AS Menge, 
p.BaseUnit AS Basismengeneinheit, 
sjm.Price AS Bewertungspreis  
";

                // Sessions, positions and movement types are inner joined, so a position without a
                // matching movement type is dropped. Journal, product and warehouse tables are
                // left joined, so a position with no journal entry still appears, with NULL
                // warehouses and Menge 0. WITH (NOLOCK) reads without taking shared locks.
                string sTables = @" tdStockSessions s WITH (NOLOCK)  
INNER JOIN tdStockSessionPos sp WITH (NOLOCK) ON s.SessionID = sp.SessionID  
INNER JOIN tdStockMovementTypes mt WITH (NOLOCK) ON sp.MovementType = mt.MovementID
LEFT OUTER JOIN tdStockJournalMain sjm WITH (NOLOCK) ON sp.PosID = sjm.PosID  
LEFT OUTER JOIN tdStockJournalWarehouse sjw WITH (NOLOCK) ON sjm.JournalMainID = sjw.JournalMainID  
LEFT JOIN tdProducts p WITH (NOLOCK) ON sp.ProductID = p.ProductID  
LEFT OUTER JOIN tdWarehouses wt WITH (NOLOCK) ON sjw.WarehouseID = wt.WarehouseID  
LEFT OUTER JOIN tdWarehouses ws WITH (NOLOCK) ON sjw.WarehouseID = ws.WarehouseID
LEFT OUTER JOIN tdWarehouses wsps WITH (NOLOCK) ON sjw.WarehouseID = wsps.WarehouseID AND sp.SourceWarehouseID > 0
LEFT OUTER JOIN tdWarehouses wspt WITH (NOLOCK) ON sjw.WarehouseID = wspt.WarehouseID AND sp.TargetWarehouseID > 0
LEFT OUTER JOIN tdWarehouses wspd WITH (NOLOCK) ON sp.WarehouseDevice = wspd.WarehouseID  ";

                // Because the select list uses SUM, every non-aggregated column read by the select
                // list or the CASE expressions must appear here. Including sjw.JournalWarehouseID
                // makes each sum cover a single journal warehouse entry rather than the whole
                // position.
                string sGroupBy = @" s.SessionID, sp.PosID, CAST(sp.MovementDate as date), mt.MovementName, 
 p.ProductID, sjw.VariantID,sjw.JournalWarehouseID, 
 ws.WarehouseDesc,ws.WarehouseID, wt.WarehouseDesc,  wt.WarehouseID, 
 sp.PosState,  p.BaseUnit, sjm.Price, mt.AddPosition,mt.RemovePosition, 
 mt.TransferWarehouse, mt.TransferWarehouseDevice, 
 wsps.WarehouseDesc,wspt.WarehouseDesc, wspd.WarehouseDesc, mt.MovementDesc, 
 s.SessionDesc,sp.SourceWarehouseID, sp.TargetWarehouseID,ws.WarehouseID, 
 wsps.WarehouseID,wspt.WarehouseID ";

                // Ordering by position and then journal entry keeps the entries of a position next
                // to each other across pages.
                string sOrderBy = " sp.PosID, sjw.JournalWarehouseID";

                return DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, sGroupBy, sOrderBy, oQueryParams));
            }
            catch (Exception ex)
            {
                // Any failure, including one raised while building the clause, is logged under
                // "API" and turned into a null recordset instead of an exception.
                oClientInfo.LogSysEvent("API", "Lagerbuchungen oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// A null or inactive configuration yields "1=2", so nothing is returned. An active one
        /// collects filters through DataTools.gsClauseAnd: division, then the date range from
        /// Value1 on sp.MovementDate, then product permissions for the configured Owner.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
			if (oConnectionConfig == null)
                sClause = "1=2";
            else
            {
                if (oConnectionConfig.get_bProp("Active", false))
                {
                    // A DivisionID of 0 or below skips the division filter; DivisionID 3 adds
                    // "sp.DivisionNr=3".
                    if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                        sClause = DataTools.gsClauseAnd(sClause, "sp.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0));
                    sClause = DataTools.gsClauseAnd(sClause, DataAccessMethods.sGetDateClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "sp.MovementDate"));
                    string sOwner = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", oConnectionConfig.get_sProp("Owner", ""));
                    if (sOwner.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, sOwner.Replace("tdProducts.", "p."));
                }
                else
                    sClause = "1=2";
            }
            return sClause;
        }
    }
}
