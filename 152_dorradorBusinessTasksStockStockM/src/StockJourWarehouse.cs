/*
 * Writes rows of tdStockJournalWarehouse, the per-warehouse lines under a journal header. bSave
 * inserts one row, taking a fresh ID when lJournalWarehouseID is 0 and storing it back on the
 * object. bUpdate adds quantity deltas to the existing row, overwrites its unit and internal
 * product value, and then deletes the row if both quantity columns are zero. Failures are logged
 * to the client's error list and returned as false.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using static dorrador.Sys.Tools.DataTypeFunctions;
    using System;

    internal class StockJourWarehouse
    {
        public bool bSave(StockInfo oStockInfo, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            var sSql = "";
            try
            {
                sSql = "Insert tdStockJournalWarehouse(JournalWarehouseID,JournalMainID,StockWarehouseID,QuantityAdded,QuantityRemoved,Unit,WarehouseID,VariantID,InternalProductValue)";
                sSql = sSql + " VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$)";
                StockInfoJourWhouse whouse = oStockInfoJourWhouse;
                // Unlike the journal header, this row is inserted even when both quantities are
                // zero.
                if (whouse.lJournalWarehouseID == 0)
                {
                    whouse.lJournalWarehouseID = RecordID.glGetNextRecordID(oStockInfo.oClientInfo, "tdStockJournalWarehouse");
                }
                sSql = StringFunctions.Replace(sSql, "$1$", whouse.lJournalWarehouseID, true);
                sSql = StringFunctions.Replace(sSql, "$2$", whouse.lJournalMainID, true);
                sSql = StringFunctions.Replace(sSql, "$3$", whouse.lStockWarehouseID, true);
                sSql = StringFunctions.Replace(sSql, "$4$", Str(whouse.cQuantityToAdd), true);
                sSql = StringFunctions.Replace(sSql, "$5$", Str(whouse.cQuantityToRemove), true);
                sSql = StringFunctions.Replace(sSql, "$6$", DataTools.gsStr2Sql(whouse.sUnit), true);
                sSql = StringFunctions.Replace(sSql, "$7$", whouse.lWarehouseID, true);
                sSql = StringFunctions.Replace(sSql, "$8$", whouse.lVariantID, true);
                sSql = StringFunctions.Replace(sSql, "$9$", Str(whouse.cInternalProductValue), true);
                // Exactly one inserted row is required for success.
                if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSql) != 1)
                {
                    return false;
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql, "StockMain.bSave", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        public bool bUpdate(StockInfo oStockInfo, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            var sSql = "";
            var sWhere = "";
            try
            {
                // The row is addressed by lJournalWarehouseID alone, so bSave must have run or the
                // ID must have been loaded before this call.
                sWhere = "JournalWarehouseID = " + oStockInfoJourWhouse.lJournalWarehouseID;
                // A negative delta is appended without a plus sign, relying on its formatted value
                // to carry the minus; for example, -3 yields QuantityAdded = QuantityAdded -3,
                // while 3 yields QuantityAdded = QuantityAdded + 3.
                if (oStockInfoJourWhouse.cQuantityToAdd < 0M)
                {
                    sSql = "QuantityAdded = QuantityAdded " + oStockInfoJourWhouse.cQuantityToAdd.gs2Sql();
                }
                else
                {
                    sSql = "QuantityAdded = QuantityAdded + " + oStockInfoJourWhouse.cQuantityToAdd.gs2Sql();
                }
                if (oStockInfoJourWhouse.cQuantityToRemove < 0M)
                {
                    sSql = sSql + ", QuantityRemoved = QuantityRemoved " + oStockInfoJourWhouse.cQuantityToRemove.gs2Sql();
                }
                else
                {
                    sSql = sSql + ", QuantityRemoved = QuantityRemoved + " + oStockInfoJourWhouse.cQuantityToRemove.gs2Sql();
                }
                // Unit and InternalProductValue are replaced, not accumulated.
                sSql = sSql + ", Unit = " + oStockInfoJourWhouse.sUnit.gs2Sql();
                sSql = sSql + ", InternalProductValue = " + oStockInfoJourWhouse.cInternalProductValue.gs2Sql();
                // A missing row fails the update before any empty-row cleanup.
                if (DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockJournalWarehouse", sSql, sWhere) != 1)
                {
                    return false;
                }
                // Runs only after a successful update, so the zero check sees the new totals; for
                // example, QuantityAdded 3 updated by -3 with QuantityRemoved 0 is deleted.
                if (!this.mbRemoveEmptyEntry(oStockInfo, oStockInfoJourWhouse))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql + "-" + sWhere, "StockJourWarehouse.bUpdate", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        private bool mbRemoveEmptyEntry(StockInfo oStockInfo, StockInfoJourWhouse oStockInfoJourWhouse)
        {
            try
            {
                // The delete is conditioned in SQL, so rows with quantity left stay and the method
                // returns true either way.
                DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockJournalWarehouse", " QuantityAdded = 0  and QuantityRemoved = 0  and JournalWarehouseID = " + oStockInfoJourWhouse.lJournalWarehouseID);
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error", "StockJourWarehouse.bRemoveEmptyEntry", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }
    }
}
