/*
 * Keeps the links between an ident group and stock-journal warehouse rows in
 * tdStockJournalSerialNumbers in step with the group's bNew and bOld flags. A group that is both
 * new and old only has its existing links re-pointed when a journal ID changed since load. A group
 * that is only new gets link rows inserted and its serial numbers marked used. A group that is
 * only old has its links deleted. lAddedJournal and lRemovedJournal record what was already
 * written, so repeated calls skip duplicate work, and any exception is logged with the last built
 * SQL and returned as false.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using System;

    internal class StockJourIdents
    {
        public bool bSave(StockInfo oStockInfo, StockInfoIdentGroup oStockInfoIdentGroup)
        {
            string sSql = "";
            try
            {
                if (oStockInfoIdentGroup.bNew)
                {
                    if (oStockInfoIdentGroup.bOld)
                    {
                        // Re-points every link row that carried the loaded journal ID to the
                        // current one; a current ID of 0 leaves the rows as loaded.
                        if (oStockInfoIdentGroup.lJournalWarehouseIDAddLoad != oStockInfoIdentGroup.lJournalWarehouseIDAdd)
                        {
                            if (oStockInfoIdentGroup.lJournalWarehouseIDAdd != 0) DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockJournalSerialNumbers", "JournalWarehouseID=" + oStockInfoIdentGroup.lJournalWarehouseIDAdd, "JournalWarehouseID=" + oStockInfoIdentGroup.lJournalWarehouseIDAddLoad);
                        }
                        if (oStockInfoIdentGroup.lJournalWarehouseIDRemoveLoad != oStockInfoIdentGroup.lJournalWarehouseIDRemove)
                        {
                            if (oStockInfoIdentGroup.lJournalWarehouseIDRemove != 0) DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockJournalSerialNumbers", "JournalWarehouseID=" + oStockInfoIdentGroup.lJournalWarehouseIDRemove, "JournalWarehouseID=" + oStockInfoIdentGroup.lJournalWarehouseIDRemoveLoad);
                        }
                    }
                    else
                    {
                        if (oStockInfoIdentGroup.lJournalWarehouseIDAdd != 0)
                        {
                            // Skips the insert when this journal ID was already written on an
                            // earlier call, which lAddedJournal tracks. For example, journal ID 57
                            // and group 9 give VALUES(57,9).
                            if (oStockInfoIdentGroup.lJournalWarehouseIDAdd != oStockInfoIdentGroup.lAddedJournal)
                            {
                                sSql = "Insert tdStockJournalSerialNumbers(JournalWarehouseID,IdentGroup)";
                                sSql += " VALUES($1$,$2$)";
                                sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoIdentGroup.lJournalWarehouseIDAdd, true);
                                sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoIdentGroup.lIdentGroup, true);
                                // Anything but exactly one inserted row fails the save before
                                // lAddedJournal is set, so a later call tries the insert again.
                                if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSql) != 1)
                                {
                                    return false;
                                }
                                oStockInfoIdentGroup.lAddedJournal = oStockInfoIdentGroup.lJournalWarehouseIDAdd;

                                // Marks the group's serial numbers for the current product with
                                // IsUsed=-1, only after the link row exists; the row count of this
                                // update is not checked.
                                DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdSerialNumbers", "IsUsed=-1", "IdentGroup=" + oStockInfoIdentGroup.lIdentGroup + " AND ProductID=" + oStockInfo.lCurrentProductID);
                            }
                        }
                        if (oStockInfoIdentGroup.lJournalWarehouseIDRemove != 0)
                        {
                            // Same as the add side, with lRemovedJournal doing the tracking.
                            if (oStockInfoIdentGroup.lJournalWarehouseIDRemove != oStockInfoIdentGroup.lRemovedJournal)
                            {
                                sSql = "Insert tdStockJournalSerialNumbers(JournalWarehouseID,IdentGroup)";
                                sSql += " VALUES($1$,$2$)";
                                sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoIdentGroup.lJournalWarehouseIDRemove, true);
                                sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoIdentGroup.lIdentGroup, true);
                                if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSql) != 1)
                                {
                                    return false;
                                }
                                oStockInfoIdentGroup.lRemovedJournal = oStockInfoIdentGroup.lJournalWarehouseIDRemove;
                                DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdSerialNumbers", "IsUsed=-1", "IdentGroup=" + oStockInfoIdentGroup.lIdentGroup + " AND ProductID=" + oStockInfo.lCurrentProductID);
                            }
                        }
                    }
                }
                else if (oStockInfoIdentGroup.bOld)
                {
                    // Deletes the link row for each non-zero journal ID, matching both the journal
                    // ID and the ident group so links of other groups remain.
                    if (oStockInfoIdentGroup.lJournalWarehouseIDAdd != 0)
                    {
                        if (oStockInfoIdentGroup.lJournalWarehouseIDAdd != oStockInfoIdentGroup.lRemovedJournal)
                        {
                            sSql = "JournalWarehouseID = $1$ and IdentGroup = $2$";
                            sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoIdentGroup.lJournalWarehouseIDAdd, true);
                            sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoIdentGroup.lIdentGroup, true);
                            DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockJournalSerialNumbers", sSql);
                            oStockInfoIdentGroup.lAddedJournal = oStockInfoIdentGroup.lJournalWarehouseIDAdd;
                        }
                    }
                    if (oStockInfoIdentGroup.lJournalWarehouseIDRemove != 0)
                    {
                        // Recording the deleted ID in lRemovedJournal makes a second call with the
                        // same ID skip the delete.
                        if (oStockInfoIdentGroup.lJournalWarehouseIDRemove != oStockInfoIdentGroup.lRemovedJournal)
                        {
                            sSql = "JournalWarehouseID = $1$ and IdentGroup = $2$";
                            sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoIdentGroup.lJournalWarehouseIDRemove, true);
                            sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoIdentGroup.lIdentGroup, true);
                            DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockJournalSerialNumbers", sSql);
                            oStockInfoIdentGroup.lRemovedJournal = oStockInfoIdentGroup.lJournalWarehouseIDRemove;
                        }
                    }
                }

                // A group that is neither new nor old falls through to here with no database work.
                return true;
            }
            catch
            {
                // On the re-point path sSql is still empty, so the message carries no statement.
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql, "StockJourIdents.bSave", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }
    }
}
