/*
 * Keeps tdStockMain, the stock total per product, in step with the in-memory totals of a
 * StockInfoMain. bSave inserts a row with the net quantity. bUpdate chooses between an SQL
 * increment, an insert when the row is missing, or an in-memory change only, depending on the
 * current action, the transfer flag and the quantities. On each path that succeeds, cQuantity,
 * cQuantityAdded and cQuantityRemoved advance by the pending amounts once, and on most paths rows
 * left at zero with no warehouse rows referencing them are deleted.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using static dorrador.Sys.Tools.DataTypeFunctions;
    using System;

    internal class StockMain
    {
        public bool bSave(StockInfo oStockInfo, StockInfoMain oStockInfoMain)
        {
            string sSql = "";
            string sSql1 = "";
            string sSql2 = "";

            sSql = "Insert tdStockMain(StockMainID,ProductID,Quantity,Unit,MovementDate,Price$InfoFields$)";
            sSql += " VALUES($1$,$2$,$3$,$4$,$5$,$6$$InfoValues$)";
            try
            {
                // A StockMainID of 0 means not yet assigned; the new ID is stored on the object so
                // later updates target this row.
                if (oStockInfoMain.lStockMainID == 0) oStockInfoMain.lStockMainID = RecordID.glGetNextRecordID(oStockInfo.oClientInfo, "tdStockMain");
                sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoMain.lStockMainID, true);
                sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoMain.lProductID, true);
                // Each branch yields ToAdd minus ToRemove: add 10 and remove 4 store 6, add 10
                // alone stores 10, and remove 3 alone stores -3.
                if (oStockInfoMain.cQuantityToAdd != 0M)
                {
                    if (oStockInfoMain.cQuantityToRemove != 0M)
                    {
                        sSql = StringFunctions.Replace(sSql, "$3$", Str(oStockInfoMain.cQuantityToAdd - oStockInfoMain.cQuantityToRemove), true);
                    }
                    else
                    {
                        sSql = StringFunctions.Replace(sSql, "$3$", Str(oStockInfoMain.cQuantityToAdd), true);
                    }
                }
                else
                {
                    sSql = StringFunctions.Replace(sSql, "$3$", Str(-1 * oStockInfoMain.cQuantityToRemove), true);
                }
                sSql = StringFunctions.Replace(sSql, "$4$", DataTools.gsStr2Sql(oStockInfoMain.sUnit), true);
                sSql = StringFunctions.Replace(sSql, "$5$", DataTools.gsDateTime2Sql(oStockInfoMain.dtMovementDate), true);
                sSql = StringFunctions.Replace(sSql, "$6$", Str(oStockInfoMain.cPrice), true);
                // Dynamic info properties become extra columns, with values converted to string
                // literals, in the same order for names and values.
                foreach (DynamicObjectProperty oProperty in oStockInfoMain.oStockInfoFields)
                {
                    sSql1 += "," + oProperty.sName;
                    sSql2 += "," + DataTools.gsStr2Sql(gsCStr(oProperty.vntValue));
                }
                sSql = StringFunctions.Replace(sSql, "$InfoFields$", sSql1, true);
                sSql = StringFunctions.Replace(sSql, "$InfoValues$", sSql2, true);
                if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSql) != 1)
                {
                    return false;
                }
                // In-memory totals move only after the insert succeeded, so a failed insert leaves
                // them as they were.
                oStockInfoMain.cQuantity += oStockInfoMain.cQuantityToAdd - oStockInfoMain.cQuantityToRemove;
                oStockInfoMain.cQuantityAdded += oStockInfoMain.cQuantityToAdd;
                oStockInfoMain.cQuantityRemoved += oStockInfoMain.cQuantityToRemove;

                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql, "StockMain.bSave", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        public bool bUpdate(StockInfo oStockInfo, StockInfoMain oStockInfoMain)
        {
            string sSql = "";
            string sWhere = "";

            try
            {
                // On a transfer that is not an add, tdStockMain itself is not incremented here.
                if (oStockInfo.bTransferWarehouse && oStockInfo.lCurrentAction != StockInfo.wfEnumCurrentAction.wfCurrentActionAdd)
                {
                    // When warehouse rows reference this StockMainID but its tdStockMain row does
                    // not exist, the row is inserted with the net quantity and the method returns
                    // without the empty-row cleanup.
                    if (DataMethods.glGetDBCount(oStockInfo.oClientInfo, "tdStockWarehouses", "StockMainID=" + oStockInfoMain.lStockMainID) > 0)
                    {
                        if (DataMethods.glGetDBCount(oStockInfo.oClientInfo, "tdStockMain", "StockMainID=" + oStockInfoMain.lStockMainID) == 0)
                        {
                            if (!this.bSave(oStockInfo, oStockInfoMain))
                            {
                                return false;
                            }
                            return true;
                        }
                    }

                    // Otherwise only the in-memory totals move; for example, cQuantity 20 with
                    // ToAdd 0 and ToRemove 5 becomes 15 while the database row stays unchanged.
                    oStockInfoMain.cQuantityAdded = oStockInfoMain.cQuantityAdded + oStockInfoMain.cQuantityToAdd;
                    oStockInfoMain.cQuantityRemoved = oStockInfoMain.cQuantityRemoved + oStockInfoMain.cQuantityToRemove;
                    oStockInfoMain.cQuantity = oStockInfoMain.cQuantity + oStockInfoMain.cQuantityToAdd;
                    oStockInfoMain.cQuantity = oStockInfoMain.cQuantity - oStockInfoMain.cQuantityToRemove;
                    // LoescheEintragWennLeer
                    if (!this.mbRemoveEmptyEntry(oStockInfo, oStockInfoMain))
                    {
                        return false;
                    }
                    return true;
                }

                sWhere = "StockMainID=" + oStockInfoMain.lStockMainID;
                // An add writes the unit only when one is set, plus the date, price, info fields
                // and Quantity plus ToAdd; ToRemove is not applied to the row on this path.
                if (oStockInfo.lCurrentAction == StockInfo.wfEnumCurrentAction.wfCurrentActionAdd)
                {
                    sSql = "";
                    if (oStockInfoMain.sUnit.bIsNotNullOrEmpty()) sSql = " Unit = " + oStockInfoMain.sUnit.gs2Sql() + ", ";
                    sSql = sSql + " MovementDate= " + DataTools.gsDateTime2Sql(oStockInfoMain.dtMovementDate);
                    sSql = sSql + ",Price = " + Str(oStockInfoMain.cPrice);
                    sSql = sSql + " ,Quantity = Quantity + " + Str(oStockInfoMain.cQuantityToAdd);
                    foreach (DynamicObjectProperty oProperty in oStockInfoMain.oStockInfoFields)
                    {
                        sSql = sSql + "," + oProperty.sName + "=" + DataTools.gsStr2Sql(gsCStr(oProperty.vntValue));
                    }
                }
                else if (oStockInfoMain.cQuantityToRemove != 0M)
                {
                    // The parentheses keep a negative amount correct: ToRemove -2 yields Quantity
                    // = Quantity - (-2), which raises the stock by 2.
                    sSql = "Quantity = Quantity - (" + Str(oStockInfoMain.cQuantityToRemove) + ")";
                }
                else
                {
                    // With nothing to remove and no add, only the in-memory totals change, and the
                    // method returns before the update and the cleanup.
                    oStockInfoMain.cQuantityAdded = oStockInfoMain.cQuantityAdded + oStockInfoMain.cQuantityToAdd;
                    oStockInfoMain.cQuantityRemoved = oStockInfoMain.cQuantityRemoved + oStockInfoMain.cQuantityToRemove;
                    oStockInfoMain.cQuantity = oStockInfoMain.cQuantity + oStockInfoMain.cQuantityToAdd;
                    oStockInfoMain.cQuantity = oStockInfoMain.cQuantity - oStockInfoMain.cQuantityToRemove;
                    return true;
                }

                // Anything but one updated row, such as a missing row, falls back to inserting it
                // through bSave, which also advances the totals.
                if (DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockMain", sSql, sWhere) != 1)
                {
                    if (oStockInfoMain.lJournalMainID != 0)
                    {
                        // For a journal-linked movement that is not an add, the unit, date, price
                        // and the fields whose names start with StockInfo are reset to their
                        // loaded values before the insert.
                        if (oStockInfo.lCurrentAction != StockInfo.wfEnumCurrentAction.wfCurrentActionAdd)
                        {
                            oStockInfoMain.sUnit = oStockInfoMain.sUnitLoad;
                            oStockInfoMain.dtMovementDate = oStockInfoMain.dtMovementDateLoad;
                            oStockInfoMain.cPrice = oStockInfoMain.cPriceLoad;
                            foreach (DynamicObjectProperty oProperty in oStockInfoMain.oStockInfoFieldsLoad)
                            {
                                // Compares the first nine characters, the length of the StockInfo
                                // prefix.
                                if (StringFunctions.Left(oProperty.sName, 9) == "StockInfo")
                                {
                                    oStockInfoMain.oStockInfoFields.set_Prop(oProperty.sName, oProperty.vntValue);
                                }
                            }
                        }
                    }

                    if (!this.bSave(oStockInfo, oStockInfoMain))
                    {
                        return false;
                    }
                }
                else
                {
                    // Only a successful SQL update reaches here, so the totals advance once per
                    // path and never twice together with bSave.
                    oStockInfoMain.cQuantity = oStockInfoMain.cQuantity + oStockInfoMain.cQuantityToAdd;
                    oStockInfoMain.cQuantity = oStockInfoMain.cQuantity - oStockInfoMain.cQuantityToRemove;
                    oStockInfoMain.cQuantityAdded = oStockInfoMain.cQuantityAdded + oStockInfoMain.cQuantityToAdd;
                    oStockInfoMain.cQuantityRemoved = oStockInfoMain.cQuantityRemoved + oStockInfoMain.cQuantityToRemove;
                }

                // LoescheEintragWennLeer
                if (!this.mbRemoveEmptyEntry(oStockInfo, oStockInfoMain))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                // Logs the SET and WHERE text built so far; on the in-memory and transfer paths
                // both may still be empty.
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql + "-" + sWhere, "StockMain.bUpdate", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        private bool mbRemoveEmptyEntry(StockInfo oStockInfo, StockInfoMain oStockInfoMain)
        {
            try
            {
                // Deletes only when no tdStockWarehouses row references the StockMainID and the
                // stored Quantity is 0; otherwise nothing happens and true is still returned.
                if (DataMethods.glGetDBCount(oStockInfo.oClientInfo, "tdStockWarehouses", "StockMainID=" + oStockInfoMain.lStockMainID) == 0) DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockMain", "Quantity=0 AND StockMainID=" + oStockInfoMain.lStockMainID);
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error", "StockMain.bRemoveEmptyEntry", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }
    }
}
