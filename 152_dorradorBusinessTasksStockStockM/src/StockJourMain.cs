/*
 * Writes rows of tdStockJournalMain, the journal header for each movement. bSave inserts a row
 * from a template whose $n$ placeholders and dynamic info columns are filled in. bUpdate adds
 * quantity deltas to an existing row, overwrites its descriptive columns, and then deletes the row
 * if its added and removed quantities are both zero. Failures are logged to the client's error
 * list and reported as false.
 */
namespace dorrador.BusinessTasks.Stock.StockMovement
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using static dorrador.Sys.Tools.DataTypeFunctions;
    using System;

    internal class StockJourMain
    {
        public bool bSave(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain)
        {
            string sSql = "";
            string sSql1 = "";
            string sSql2 = "";
            try
            {
                sSql = "Insert tdStockJournalMain(JournalMainID, PosID, StockMainID, ProductID, QuantityAdded, QuantityRemoved, Price, Unit, MovementDate, DivisionNr, StockUnit, StockMovementDate$InfoFields$)";
                sSql += " VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$,$12$$InfoValues$)";

                // A movement with no added and no removed quantity writes nothing and still
                // returns true, leaving lJournalMainID as it was.
                if (oStockInfoJourMain.cQuantityAdded != 0M || oStockInfoJourMain.cQuantityRemoved != 0M)
                {
                    // The new ID is written back to the object so callers and later bUpdate calls
                    // address the same row.
                    if (oStockInfoJourMain.lJournalMainID == 0) oStockInfoJourMain.lJournalMainID = RecordID.glGetNextRecordID(oStockInfo.oClientInfo, "tdStockJournalMain");
                    int lDivisionNr = oStockInfoJourMain.lDivisionNr;
                    // A division of 0 means unset and falls back to the client's division.
                    if (lDivisionNr == 0) lDivisionNr = oStockInfo.oClientInfo.oClientProperties.lDivisionNr;

                    sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoJourMain.lJournalMainID, true);
                    sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoJourMain.lPosID, true);
                    sSql = StringFunctions.Replace(sSql, "$3$", oStockInfoJourMain.lStockMainID, true);
                    sSql = StringFunctions.Replace(sSql, "$4$", oStockInfoJourMain.lProductID, true);
                    sSql = StringFunctions.Replace(sSql, "$5$", Str(oStockInfoJourMain.cQuantityAdded), true);
                    sSql = StringFunctions.Replace(sSql, "$6$", Str(oStockInfoJourMain.cQuantityRemoved), true);
                    sSql = StringFunctions.Replace(sSql, "$7$", Str(oStockInfoJourMain.cPrice), true);
                    // Unit and MovementDate come from the StockInfo's new values, while StockUnit
                    // and StockMovementDate come from the journal object itself.
                    sSql = StringFunctions.Replace(sSql, "$8$", DataTools.gsStr2Sql(oStockInfo.sNewUnit), true);
                    sSql = StringFunctions.Replace(sSql, "$9$", DataTools.gsDateTime2Sql(oStockInfo.dtNewMovementDate), true);
                    sSql = StringFunctions.Replace(sSql, "$10$", lDivisionNr, true);
                    sSql = StringFunctions.Replace(sSql, "$11$", DataTools.gsStr2Sql(oStockInfoJourMain.sUnit), true);
                    sSql = StringFunctions.Replace(sSql, "$12$", DataTools.gsDateTime2Sql(oStockInfoJourMain.dtMovementDate), true);
                    // Each dynamic property adds a column name and a value converted to a string
                    // literal, in matching order; for example, two properties give two extra names
                    // and two extra values after $12$.
                    foreach (DynamicObjectProperty oProperty in oStockInfoJourMain.oStockInfoFields)
                    {
                        sSql1 += "," + oProperty.sName;
                        sSql2 += "," + DataTools.gsStr2Sql(gsCStr(oProperty.vntValue));
                    }
                    sSql = StringFunctions.Replace(sSql, "$InfoFields$", sSql1, true);
                    sSql = StringFunctions.Replace(sSql, "$InfoValues$", sSql2, true);
                    // Anything but exactly one inserted row counts as failure.
                    if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSql) != 1)
                    {
                        return false;
                    }
                }

                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql, "StockMain.bSave", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        public bool bUpdate(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain)
        {
            string sSql = "";
            string sWhere = "";
            try
            {
                sWhere = "JournalMainID=" + oStockInfoJourMain.lJournalMainID;
                // Quantities are added to the stored values rather than replacing them; for
                // example, a row with QuantityAdded 5 updated by -5 ends at 0.
                sSql = "QuantityAdded= QuantityAdded+ " + Str(oStockInfoJourMain.cQuantityAdded);
                sSql += ",QuantityRemoved= QuantityRemoved+ " + Str(oStockInfoJourMain.cQuantityRemoved);
                sSql += ",Unit = " + DataTools.gsStr2Sql(oStockInfo.sNewUnit);
                sSql += ",MovementDate= " + DataTools.gsDateTime2Sql(oStockInfo.dtNewMovementDate);
                sSql += ",Price = " + Str(oStockInfoJourMain.cPrice);

                // Info fields here come from the StockInfo's new field set, not from the journal
                // object as in bSave.
                foreach (DynamicObjectProperty oProperty in oStockInfo.oNewStockInfoFields)
                {
                    sSql = sSql + "," + oProperty.sName + "=" + DataTools.gsStr2Sql(gsCStr(oProperty.vntValue));
                }

                // If the row is missing or matches more than once, the method fails without trying
                // to remove the entry.
                if (DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockJournalMain", sSql, sWhere) != 1)
                {
                    return false;
                }
                // LoescheEintragWennLeer
                if (!this.mbRemoveEmptyEntry(oStockInfo, oStockInfoJourMain))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql + "-" + sWhere, "StockMain.bUpdate", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }

        private bool mbRemoveEmptyEntry(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain)
        {
            try
            {
                // The zero conditions sit in the WHERE clause, so a row with any quantity left is
                // untouched and the method still returns true.
                DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockJournalMain", "QuantityAdded=0 AND QuantityRemoved=0 AND JournalMainID=" + oStockInfoJourMain.lJournalMainID);
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error", "StockJourMain.bRemoveEmptyEntry", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }
        }
    }
}
