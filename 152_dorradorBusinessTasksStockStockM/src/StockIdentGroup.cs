/*
 * Books a single serial-number ident group into and out of stock warehouses by inserting or
 * deleting its row in tdStockSerialNumbers. bSave is the entry point. It first decides whether an
 * add is still needed, checks that the ident group is not already stocked for the current product,
 * and calls mbAddIdentGroup. It then decides whether a removal is needed and calls
 * mbRemoveIdentGroup. Both helpers write their outcome back into the shared StockInfoIdentGroup
 * flags bAdded and bRemoved, which bSave reads to avoid booking twice, and every method reports
 * failure through oStockInfo.oClientInfo.oErrors plus a false result.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using wfSysData = dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    internal class StockIdentGroup
    {
        /// <summary>
        /// Returns true when each requested add and remove has been booked or was skipped. The add
        /// step runs before the remove step, and a failed add returns before any removal is
        /// attempted. The caller's StockInfoIdentGroup is changed in place by the helpers.
        /// </summary>
        public bool bSave(StockInfo oStockInfo, StockInfoIdentGroup oStockInfoIdentGroup)
        {
            string sSQL = "";
            try
            {
                wfSysData.Recordset rs;
                string sMessage;
                // lIdentGroupCurrent is the same object as oStockInfoIdentGroup, not a copy, so
                // flags set by the helpers are visible through either name.
                StockInfoIdentGroup lIdentGroupCurrent = oStockInfoIdentGroup;
                if (lIdentGroupCurrent.bToAdd && !lIdentGroupCurrent.bAdded)
                {
                    bool bSkipAdd = false;
                    // When the group was already booked in at load time, the add is skipped if
                    // that loaded booking still matches the only warehouse now in play. Example:
                    // AddLoad 5, Add 5, Remove 0 skips; AddLoad 5, Add 7 does not. The first
                    // clause covers the case where the loaded target now appears as the Remove
                    // warehouse with no Add warehouse.
                    if (lIdentGroupCurrent.bAddedLoad)
                    {
                        if ((lIdentGroupCurrent.lStockWarehouseIDRemove == lIdentGroupCurrent.lStockWarehouseIDAddLoad && lIdentGroupCurrent.lStockWarehouseIDAdd == 0) || (lIdentGroupCurrent.lStockWarehouseIDAdd == lIdentGroupCurrent.lStockWarehouseIDAddLoad && lIdentGroupCurrent.lStockWarehouseIDRemove == 0))
                            bSkipAdd = true;
                    }

                    //Wurde schon gebucht, dann nicht mehr buchen
                    if (lIdentGroupCurrent.bAdded)
                        bSkipAdd = true;

                    if (!bSkipAdd)
                    {
                        //Ist die Ident-Nr überhaupt schon auf einem Lager eingebucht? Dann darf sie woanders nicht nochmal eingebucht werden
                        rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "SerialNumber,WarehouseDesc", "tdStockSerialNumbers As ssn    inner join tdStockWarehouses as sw        inner join tdStockMain as sm        on sm.StockMainID = sw.StockMainID    on ssn.StockWarehouseID = sw.StockWarehouseID    inner join tdSerialNumbers as sn    on sn.IdentGroup = ssn.IdentGroup        and sn.ProductID=sm.ProductID    inner join tdWarehouses as w    on w.warehouseID = sw.WarehouseID", "sm.ProductID = " + oStockInfo.lCurrentProductID.ToString() + " and ssn.IdentGroup=" + lIdentGroupCurrent.lIdentGroup.ToString(), "", "", wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // An add proceeds when no such row exists, or when bChangeStockWarehouse
                        // is set, in which case an existing row is expected. Otherwise the else
                        // branch records error 1200 naming the warehouse that already holds the
                        // group.
                        if (rs.EOF || lIdentGroupCurrent.bChangeStockWarehouse == true)
                        {
                            // For a change whose add was loaded to a warehouse, that loaded
                            // warehouse must still equal lStockWarehouseIDStock. Otherwise error
                            // 1201 is recorded and nothing is written.
                            if (lIdentGroupCurrent.bChangeStockWarehouse == true && lIdentGroupCurrent.lStockWarehouseIDAddLoad != 0)
                            {
                                //Wenn die Seriennummer vom Lager entnommen wird und gleichzeitig auf ein Lager als neue Seriennummer eingebucht wird, muss testweise die Lagerbuchung der alten Sernr auf das neue Lager geändert werden, und später die
                                //Sernr dort auch eingebucht werden.
                                if (lIdentGroupCurrent.lStockWarehouseIDAddLoad != lIdentGroupCurrent.lStockWarehouseIDStock)
                                {
                                    sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Die Lagerbuchung des Artikels $1$ (ID:$2$) kann nicht geandert werden, da sich die Seriennummer (ID:$3$) nicht mehr auf dem Ziellager befindet.");
                                    sMessage = sMessage.Replace("$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData));
                                    sMessage = sMessage.Replace("$2$", oStockInfo.lCurrentProductID.ToString());
                                    sMessage = sMessage.Replace("$3$", lIdentGroupCurrent.lIdentGroup.ToString());
                                    oStockInfo.oClientInfo.oErrors.bAdd(1201, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                                    return false;
                                }
                            }

                            // mbAddIdentGroup records its own error on failure, so a failing add
                            // leaves two entries: the helper's 2000 or 2001, plus this 1201.
                            if (!mbAddIdentGroup(oStockInfo, oStockInfoIdentGroup))
                            {
                                sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Dem Artikel $1$ (ID:$2$) soll eine Seriennummer zugebucht werden, die schon auf Lager einen anderen Lager zugebucht ist.");
                                sMessage = sMessage.Replace("$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData));
                                sMessage = sMessage.Replace("$2$", oStockInfo.lCurrentProductID.ToString());
                                oStockInfo.oClientInfo.oErrors.bAdd(1201, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                                return false;
                            }
                        }
                        else
                        {
                            sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Dem Artikel $1$ (ID:$2$) soll eine Seriennummer $3$ zugebucht werden, die schon auf Lager $4$ zugebucht ist.");
                            sMessage = sMessage.Replace("$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfSysData.PublicEnums.wfEnumDataSources.wfDataSourceData));
                            sMessage = sMessage.Replace("$2$", oStockInfo.lCurrentProductID.ToString());
                            // Only the first row of the recordset is used for the $4$ and $3$
                            // placeholders.
                            sMessage = sMessage.Replace("$4$", rs.get_Fields("WarehouseDesc").sValue);
                            sMessage = sMessage.Replace("$3$", rs.get_Fields("SerialNumber").sValue);
                            oStockInfo.oClientInfo.oErrors.bAdd(1200, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                            return false;
                        }
                    }

                }

                // The remove step mirrors the add step, comparing against
                // lStockWarehouseIDRemoveLoad instead. Example: RemoveLoad 4, Remove 4, Add 0
                // skips the delete.
                if (lIdentGroupCurrent.bToRemove && !lIdentGroupCurrent.bRemoved)
                {
                    bool bSkipRemove = false;
                    if (lIdentGroupCurrent.bRemovedLoad)
                    {
                        if ((lIdentGroupCurrent.lStockWarehouseIDAdd == lIdentGroupCurrent.lStockWarehouseIDRemoveLoad && lIdentGroupCurrent.lStockWarehouseIDRemove == 0) || (lIdentGroupCurrent.lStockWarehouseIDRemove == lIdentGroupCurrent.lStockWarehouseIDRemoveLoad && lIdentGroupCurrent.lStockWarehouseIDAdd == 0))
                            bSkipRemove = true;
                    }

                    if (lIdentGroupCurrent.bRemoved)
                        bSkipRemove = true;

                    if (!bSkipRemove)
                    {
                        // No extra error is added here because mbRemoveIdentGroup already records
                        // one when it fails.
                        if (!mbRemoveIdentGroup(oStockInfo, oStockInfoIdentGroup))
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            catch
            {
                // Any exception in the steps above is reported as error code 1 with the source
                // label StockWarehouse.bSave and turned into a false result.
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSQL, @"StockWarehouse.bSave", wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        /// <summary>
        /// Inserts one tdStockSerialNumbers row for the ident group and sets bAdded from the
        /// outcome. For a plain add the row goes to lStockWarehouseIDAdd. For a warehouse change
        /// the roles swap: the row goes to lStockWarehouseIDRemove, while mbRemoveIdentGroup
        /// deletes from lStockWarehouseIDAdd.
        /// </summary>
        private bool mbAddIdentGroup(StockInfo oStockInfo, StockInfoIdentGroup oStockInfoIdentGroup)
        {
            string sSQL = "";
            try
            {
                sSQL = "Insert tdStockSerialNumbers(StockWarehouseID,IdentGroup) Values($1$,$2$)";
                if (!oStockInfoIdentGroup.bChangeStockWarehouse)
                    sSQL = sSQL.Replace("$1$", oStockInfoIdentGroup.lStockWarehouseIDAdd.ToString());
                else
                {
                    sSQL = sSQL.Replace("$1$", oStockInfoIdentGroup.lStockWarehouseIDRemove.ToString());
                    // In a change, inserting into the warehouse that already holds the stock
                    // (Remove equals Stock) is refused with error 2001 before any SQL runs.
                    if (oStockInfoIdentGroup.lStockWarehouseIDRemove == oStockInfoIdentGroup.lStockWarehouseIDStock)
                    {
                        oStockInfo.oClientInfo.oErrors.bAdd(2001, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Eine Seriennummer konnte nicht zugebucht werden. (ID:") + oStockInfoIdentGroup.lIdentGroup.ToString() + @")", Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return false;
                    }
                }
                sSQL = sSQL.Replace("$2$", oStockInfoIdentGroup.lIdentGroup.ToString());
                // Success means exactly one affected row. Any other count, including 0, sets
                // bAdded false and records error 2000.
                if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSQL) == 1)
                {
                    oStockInfoIdentGroup.bAdded = true;
                }
                else
                {
                    oStockInfoIdentGroup.bAdded = false;
                    oStockInfo.oClientInfo.oErrors.bAdd(2000, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Eine Seriennummer konnte nicht zugebucht werden. (ID:") + oStockInfoIdentGroup.lIdentGroup.ToString() + @")", Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                }
                return oStockInfoIdentGroup.bAdded;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSQL, @"StockIdentGroup.mbAddIdentGroup", wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        /// <summary>
        /// Deletes the ident group's tdStockSerialNumbers row from one stock warehouse and sets
        /// bRemoved from the outcome. The warehouse is lStockWarehouseIDRemove normally and
        /// lStockWarehouseIDAdd when bChangeStockWarehouse is set, the mirror of mbAddIdentGroup.
        /// </summary>
        private bool mbRemoveIdentGroup(StockInfo oStockInfo, StockInfoIdentGroup oStockInfoIdentGroup)
        {
            string sSQL = "";
            try
            {
                sSQL = "StockWarehouseID = $1$ AND IdentGroup = $2$";
                if (oStockInfoIdentGroup.bChangeStockWarehouse)
                    sSQL = sSQL.Replace("$1$", oStockInfoIdentGroup.lStockWarehouseIDAdd.ToString());
                else
                    sSQL = sSQL.Replace("$1$", oStockInfoIdentGroup.lStockWarehouseIDRemove.ToString());

                sSQL = sSQL.Replace("$2$", oStockInfoIdentGroup.lIdentGroup.ToString());
                // Only a delete that reports exactly one row counts as success. Zero rows, for
                // example when the group is not in that warehouse, sets bRemoved false and records
                // error 2000.
                if (DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockSerialNumbers", sSQL) == 1)
                {
                    oStockInfoIdentGroup.bRemoved = true;
                }
                else
                {
                    oStockInfoIdentGroup.bRemoved = false;
                    oStockInfo.oClientInfo.oErrors.bAdd(2000, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Eine Seriennummer konnte nicht abgebucht werden. (ID:") + oStockInfoIdentGroup.lIdentGroup.ToString() + @")", Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                }
                return oStockInfoIdentGroup.bRemoved;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSQL, @"StockIdentGroup.mbRemoveIdentGroup", wfSysData.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }
    }
}
