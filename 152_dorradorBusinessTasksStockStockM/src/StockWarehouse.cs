/*
 * Books one product's stock movement against a per-warehouse stock row in tdStockWarehouses and
 * keeps the linked reservation and planning rows in step. bUpdate changes an existing row with a
 * relative SQL update that is guarded against negative stock. When that update touches no row,
 * bUpdate may fall back to bSave, which inserts a new row and first resolves the product's main
 * warehouse if none was given. Both methods take their settings from StockInfo, record problems in
 * oStockInfo.oClientInfo.oErrors and update the running totals on the StockInfoWarehouse object
 * the caller passed in. bUpdate ends by calling mbRemoveEmptyEntry, which deletes the row once its
 * quantity is zero.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockLock;
using NativeRecordset = dorrador.Sys.Data.Recordset;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    /// <summary>
    /// Holds no fields, so every method works only on the StockInfo and StockInfoWarehouse it is
    /// given, and one instance can serve any number of movements.
    /// </summary>
    internal class StockWarehouse
    {
        /// <summary>
        /// Inserts a new tdStockWarehouses row for the movement and returns true only when the
        /// insert, and the reservation update if one applies, succeed. Before that it checks
        /// negative stock, resolves a missing warehouse, runs the negative check again for the
        /// resolved warehouse, and checks the stock lock. Warnings do not stop it, but error
        /// entries return false.
        /// </summary>
        public bool bSave(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            // Declared outside the try block so the catch can put the SQL text built so far into
            // its error entry.
            string sSql = "";
            int lNewWarehouse = 0;

            try
            {
                string errorMessage;
                // A movement lowers stock when the quantity to add is negative or the quantity to
                // remove is positive. Only such movements need the negative-stock check.
                if (oStockInfoWarehouse.cQuantityToAdd<0 || oStockInfoWarehouse.cQuantityToRemove>0)
                {
                    // lWarehouseID can still be 0 at this point, because the main warehouse is
                    // resolved further down. For that reason the same check runs again after
                    // resolution.
                    if (!oStockInfo.bAllowNegative(oStockInfoWarehouse.lWarehouseID))
                    {
                        // In ask mode the problem is recorded only as warning 5012.
                        // SetAskForNegative is called on StockInfo and the insert goes on, so the
                        // caller can ask the user instead of the movement being refused.
                        if (oStockInfo.bAskForNegativeStock)
                        {
                            errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel $1$ (ID:$2$) würde einen negativen Bestand erhalten. Soll die Bewegung trotzdem durchgeführt werden?");
                            errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID,"", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                            errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                            oStockInfo.oClientInfo.oErrors.bAdd(5012, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                            oStockInfo.SetAskForNegative();
                        }
                        else
                        {
                            // Without ask mode the movement is refused. A positive removal gets
                            // error 1013. A negative addition, which reverses an earlier booking,
                            // gets error 1014, whose message asks for a counter-booking.
                            if (oStockInfoWarehouse.cQuantityToRemove>0)
                            {
                                errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Negativer Bestand ist nicht zulässig Artikel $1$ (ID:$2$)");
                                errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID,"",PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(1013, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                            else
                            {
                                errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der ursprüngliche Lagerbestand kann nicht mehr entnommen werden, da er nicht mehr vorhanden ist. Führen Sie bitte eine entsprechende Gegenbuchung für den Artikel $1$ durch (ID:$2$)");
                                errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID,"", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(1014, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                                
                        }
                    }
                }

                // The insert is built as a template with $n$ placeholders that are filled only
                // after the warehouse is known and the lock check has passed. $5$ is the only
                // quoted value, because the unit is text.
                sSql = "Insert tdStockWarehouses(StockWarehouseID,StockMainID,WarehouseID,WarehouseQuantity,WarehouseUnit,VariantID)";
                sSql = sSql + " VALUES($1$,$2$,$3$,$4$,'$5$',$6$)";
                // A warehouse ID of 0 means none was chosen, so the product's main warehouse from
                // tdProductStockInfo is used.
                if (oStockInfoWarehouse.lWarehouseID==0)
                {
                    // A division number of 0 on the movement falls back to the division set in the
                    // client properties.
                    int divisionNr = oStockInfo.lDivisionNr;
                    if (divisionNr == 0)
                        divisionNr = oStockInfo.oClientInfo.oClientProperties.lDivisionNr;

                    // Reads only rows for the base product (VariantID=0) that have a main
                    // warehouse and belong either to the general division 0 or to the current
                    // division, sorted by DivisionNr.
                    NativeRecordset rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "MainWarehouse, DivisionNr", "tdProductStockInfo", "ProductID=" + oStockInfo.lCurrentProductID + " AND not MainWarehouse is null " +
                        " AND (DivisionNr=0 or DivisionNr=" + divisionNr + ") AND VariantID=0", "", "DivisionNr");
                    // Reads at most two rows. If a second row exists it overrides the first, so
                    // with a positive division number the division-specific row (for example
                    // DivisionNr 3) wins over the DivisionNr 0 default.
                    if (!rs.EOF)
                    {
                        lNewWarehouse = rs.get_Fields("MainWarehouse").lValue;
                        rs.MoveNext();
                        if (!rs.EOF)
                            lNewWarehouse = rs.get_Fields("MainWarehouse").lValue;
                    }
                    
                    // lNewWarehouse stays 0 when no row was found. In that case no row can be
                    // inserted and error 1110 names the product.
                    if (lNewWarehouse == 0)
                    {
                        errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Bei dem Artikel $1 wurde kein Hauptlager hinterlegt.");
                        errorMessage = StringFunctions.Replace(errorMessage, "$1", Entities.gsGetEntityDesc(oStockInfo.oClientInfo, "Products", oStockInfo.lCurrentProductID), true);
                        oStockInfo.oClientInfo.oErrors.bAdd(1110, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    // Writes the resolved warehouse back into the caller's object. Later steps,
                    // including the lock check and the insert, use it from there.
                    oStockInfoWarehouse.lWarehouseID = lNewWarehouse;

                    // Repeats the negative-stock decision, now against the resolved warehouse,
                    // because bAllowNegative takes the warehouse ID.
                    if (oStockInfoWarehouse.cQuantityToAdd < 0 || oStockInfoWarehouse.cQuantityToRemove > 0)
                    {
                        if (!oStockInfo.bAllowNegative(oStockInfoWarehouse.lWarehouseID))
                        {
                            if (oStockInfo.bAskForNegativeStock)
                            {
                                errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel $1$ (ID:$2$) würde einen negativen Bestand erhalten. Soll die Bewegung trotzdem durchgeführt werden?");
                                errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(5012, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                                oStockInfo.SetAskForNegative();
                            }
                            else
                            {
                                if (oStockInfoWarehouse.cQuantityToRemove > 0)
                                {
                                    // Unlike the check above, this refusal message names the
                                    // resolved warehouse by its WarehouseDesc instead of showing
                                    // the product ID.
                                    errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Nicht genügend freier Bestand Artikel $1$ - Lager $3a$");
                                    errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                    errorMessage = StringFunctions.Replace(errorMessage, "$3a$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + oStockInfoWarehouse.lWarehouseID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                    oStockInfo.oClientInfo.oErrors.bAdd(1013, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                                else
                                {
                                    errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der ursprüngliche Lagerbestand kann nicht mehr entnommen werden, da er nicht mehr vorhanden ist. Führen Sie bitte eine entsprechende Gegenbuchung für den Artikel $1$ durch (ID:$2$)");
                                    errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                    errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                    oStockInfo.oClientInfo.oErrors.bAdd(1014, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                    return false;
                                }
                            }
                        }
                    }
                }

                // Refuses the booking when StockLock reports the warehouse and product as locked
                // for this movement's exclusion setting. Error 1021 is recorded with a message for
                // the direction of the booking.
                if (StockLock.StockLock.gbLocked(oStockInfo.oClientInfo, oStockInfo.sMovementExclusion, oStockInfoWarehouse.lWarehouseID, oStockInfo.lCurrentProductID))
                {
                    // A positive addition gets the "onto the warehouse" message. Every other
                    // locked movement gets the "from the warehouse" message.
                    if (oStockInfoWarehouse.cQuantityToAdd>0)
                    {
                        oStockInfo.oClientInfo.oErrors.bAdd(1021, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel darf zur Zeit nicht auf das Lager gebucht werden, da dieses gesperrt ist."),
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                    oStockInfo.oClientInfo.oErrors.bAdd(1021, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel darf zur Zeit nicht von dem Lager gebucht werden, da dieses gesperrt ist."),
                        Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return false;
                }

                // This is a second name for the same object, not a copy, so nothing written
                // through it is kept apart from the caller's object.
                StockInfoWarehouse oStockInfoWarehouse2 = oStockInfoWarehouse;
                sSql = StringFunctions.Replace(sSql, "$1$", oStockInfoWarehouse2.lStockWarehouseID, true);
                sSql = StringFunctions.Replace(sSql, "$2$", oStockInfoWarehouse2.lStockMainID, true);
                sSql = StringFunctions.Replace(sSql, "$3$", oStockInfoWarehouse2.lWarehouseID, true);
                // The row stores a signed quantity. A non-zero addition is written as it is;
                // otherwise the removal is negated. For example, add 0 and remove 5 is stored as
                // -5.
                if (oStockInfoWarehouse2.cQuantityToAdd != 0)
                    sSql = StringFunctions.Replace(sSql, "$4$", DataTypeFunctions.Str(oStockInfoWarehouse2.cQuantityToAdd), true);
                else
                    sSql = StringFunctions.Replace(sSql, "$4$",DataTypeFunctions.Str(- 1 * oStockInfoWarehouse2.cQuantityToRemove), true);
                // A null unit becomes an empty string. Single quotes are doubled so the value
                // stays inside its SQL quotes.
                sSql = StringFunctions.Replace(sSql, "$5$", (oStockInfoWarehouse2.sWarehouseUnit ?? "").Replace("'", "''"), true);
                sSql = StringFunctions.Replace(sSql, "$6$", oStockInfoWarehouse2.lVariantID, true);
                // The insert must affect exactly one row. Any other count returns false without an
                // error entry.
                if (DataMethods2.glDBExecute(oStockInfo.oClientInfo, sSql) != 1)
                {
                    return false;
                }

                // The in-memory totals move only after the row is written. The warehouse quantity
                // changes by add minus remove, and the added and removed totals accumulate
                // separately.
                oStockInfoWarehouse.cWarehouseQuantity = oStockInfoWarehouse.cWarehouseQuantity + oStockInfoWarehouse.cQuantityToAdd;
                oStockInfoWarehouse.cWarehouseQuantity = oStockInfoWarehouse.cWarehouseQuantity - oStockInfoWarehouse.cQuantityToRemove;
                oStockInfoWarehouse.cQuantityAdded= oStockInfoWarehouse.cQuantityAdded + oStockInfoWarehouse.cQuantityToAdd;
                oStockInfoWarehouse.cQuantityRemoved= oStockInfoWarehouse.cQuantityRemoved + oStockInfoWarehouse.cQuantityToRemove;

                // Reservation bookkeeping runs only when reservations are in use and the movement
                // belongs to a reservation position.
                if (oStockInfo.bUseReservation && oStockInfo.lNewReservationPosID != 0)
                {
                    // Skips the reservation and planning updates when the net removal, remove
                    // minus add, is zero.
                    if (oStockInfoWarehouse.cQuantityToRemove-oStockInfoWarehouse.cQuantityToAdd!=0)
                    {   
                        // Looks up the assignment for this reservation position and variant. The
                        // default 0 is used as it is when no assignment is found.
                        int lReservationPosAssignID = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "ReservationPosAssignID", "tdStockReservationPosAssignments", "ReservationPosID=" + oStockInfo.lNewReservationPosID +
                            " AND VariantID=" + oStockInfoWarehouse.lVariantID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // Applies the net removal in SQL. For example, remove 4 and add 0 raises
                        // QuantityRemoved by 4 for this assignment and stock row.
                        string sUpdate = "QuantityRemoved = QuantityRemoved + " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToRemove) + " - " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToAdd);
                        string sWhere = "ReservationPosAssignID=" + lReservationPosAssignID + " AND StockwarehouseID=" + oStockInfoWarehouse.lStockWarehouseID;
                        // An update that matches no row fails the movement with error 3001.
                        if (DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockReservationAssignStocks", sUpdate, sWhere)==0)
                        {
                            oStockInfo.oClientInfo.oErrors.bAdd(3001, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Die Reservierung konnte nicht aktualisiert werden."), Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }

                        // Finds the planning row whose order position is the reservation position
                        // and whose variant's main variant is this variant or has no main variant.
                        // The left join makes MainVariantID null when the planning row has no
                        // matching variant.
                        int planningID = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "PlanningID",
                                "tdProductPlanning left join tdProductVariants on tdProductPlanning.VariantID = tdProductVariants.VariantID",
                                "OrderPosID=" + oStockInfo.lNewReservationPosID + " and (MainVariantID=" + oStockInfoWarehouse.lVariantID + " or MainVariantID is null)", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (planningID != 0)
                        {
                            // Lowers the planned quantity by the net removal. For example,
                            // Quantity 10 with remove 4 becomes 6. The row is then deleted once it
                            // reaches zero or below.
                            string sordPlanU = "Quantity = Quantity - " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToRemove) + " + " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToAdd);
                            DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdProductPlanning", sordPlanU, "PlanningID=" + planningID);
                            DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdProductPlanning", "PlanningID=" + planningID + " AND Quantity<=0");
                        }
                    }
                }
                return true;
            }
            catch
            {
                // Any exception becomes error 1 carrying the last SQL text, and the method returns
                // false.
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + sSql, "StockWarehouse.bSave", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
        /// <summary>
        /// Changes an existing tdStockWarehouses row by the movement's quantity. The negative-stock
        /// rule is enforced inside the SQL WHERE clause, so a refused update shows up as an
        /// affected-row count other than 1 and is then sorted into a warning, an error, or an
        /// insert through bSave. It always finishes through mbRemoveEmptyEntry except on the early
        /// returns.
        /// </summary>
        public bool bUpdate(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            // Both clauses are declared outside the try block so the catch can report them.
            string setClause = "";
            string whereClause = "";

            try
            {
                // This is a second name for the same object, so unit and quantity changes reach
                // the caller.
                StockInfoWarehouse oStockInfoWarehouse2 = oStockInfoWarehouse;
                whereClause = "StockWarehouseID=" + oStockInfoWarehouse2.lStockWarehouseID;
                // For an add action, the unit on the warehouse row is replaced by the movement's
                // new unit.
                if ((oStockInfo.lCurrentAction == StockInfo.wfEnumCurrentAction.wfCurrentActionAdd))
                {
                    if (oStockInfoWarehouse2.sWarehouseUnit != oStockInfo.sNewUnit)
                        oStockInfoWarehouse2.sWarehouseUnit = oStockInfo.sNewUnit;
                }
                // For a negative addition with negatives disallowed, the guard makes the database
                // skip the update when the result would drop below zero. For example,
                // WarehouseQuantity 3 plus -5 fails 0 <= -2, so no row is updated.
                if (oStockInfoWarehouse2.cQuantityToAdd < 0)
                {
                    if (!oStockInfo.bAllowNegative(oStockInfoWarehouse2.lWarehouseID))
                        whereClause = whereClause + " AND 0 <= WarehouseQuantity + " + DataTypeFunctions.Str(oStockInfoWarehouse2.cQuantityToAdd);
                }
                // A non-zero addition takes precedence; removal is applied only when the addition
                // is 0. The unit is written only when it is set.
                if (oStockInfoWarehouse2.cQuantityToAdd != 0)
                {
                    setClause = "WarehouseQuantity = WarehouseQuantity + " + DataTypeFunctions.Str(oStockInfoWarehouse2.cQuantityToAdd);
                    if (oStockInfoWarehouse2.sWarehouseUnit.bIsNotNullOrEmpty())
                        setClause = setClause + ",WarehouseUnit = " + oStockInfoWarehouse2.sWarehouseUnit.gs2Sql();
                }
                else
                {
                    // The removal branch always subtracts, even when the removal is 0. With a zero
                    // removal the row quantity stays the same and only the unit is written, which
                    // makes a call with add 0 and remove 0 a unit refresh.
                    setClause = "WarehouseQuantity = WarehouseQuantity - " + DataTypeFunctions.Str(oStockInfoWarehouse2.cQuantityToRemove);
                    if (oStockInfoWarehouse2.cQuantityToRemove == 0 && oStockInfoWarehouse2.sWarehouseUnit.bIsNotNullOrEmpty())
                        setClause = setClause + ",WarehouseUnit = " + oStockInfoWarehouse2.sWarehouseUnit.gs2Sql();
                    // A removal of 0 also gets the guard when negatives are disallowed. The guard
                    // then reads 0 <= WarehouseQuantity, so a row that is already negative is not
                    // updated.
                    if (oStockInfoWarehouse2.cQuantityToRemove >= 0)
                    {
                        if (!oStockInfo.bAllowNegative(oStockInfoWarehouse2.lWarehouseID))
                            whereClause = whereClause + " AND 0 <= WarehouseQuantity - " + DataTypeFunctions.Str(oStockInfoWarehouse2.cQuantityToRemove);
                    }
                }
                // The lock is checked only when some quantity moves, so a unit-only refresh goes
                // ahead on a locked warehouse.
                if ((oStockInfoWarehouse2.cQuantityToAdd != 0 || oStockInfoWarehouse2.cQuantityToRemove != 0))
                {
                    if (StockLock.StockLock.gbLocked(oStockInfo.oClientInfo, oStockInfo.sMovementExclusion, oStockInfoWarehouse2.lWarehouseID, oStockInfo.lCurrentProductID))
                    {
                        // A positive addition or a negative removal counts as booking onto the
                        // warehouse. Both lock messages use error 1020.
                        if ((oStockInfoWarehouse2.cQuantityToAdd > 0 || oStockInfoWarehouse2.cQuantityToRemove < 0))
                        {
                            oStockInfo.oClientInfo.oErrors.bAdd(1020, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel darf zur Zeit nicht auf das Lager gebucht werden, da dieses gesperrt ist."),
                                Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return false;
                        }
                        oStockInfo.oClientInfo.oErrors.bAdd(1020, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel darf zur Zeit nicht von dem Lager gebucht werden, da dieses gesperrt ist."),
                            Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }
                }
                // Any affected-row count other than 1 means either the guard refused the change or
                // no row exists with this StockWarehouseID. The existence check below tells the
                // two apart.
                if (DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockWarehouses", setClause, whereClause) != 1)
                {
                    // When the row exists and negatives are disallowed, the failure came from the
                    // negative guard.
                    if(DataMethods.gbDBExists(oStockInfo.oClientInfo, "StockWarehouseID", "tdStockWarehouses", "StockWarehouseID="+oStockInfoWarehouse.lStockWarehouseID))
                    {
                        if (!oStockInfo.bAllowNegative(oStockInfoWarehouse.lWarehouseID))
                        {
                            // In ask mode only warning 5010 is recorded and the method returns
                            // true. The in-memory totals are not changed and the empty-row cleanup
                            // does not run.
                            if (oStockInfo.bAskForNegativeStock)
                            {
                                string sErrorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel $1$ (ID:$2$) würde einen negativen Bestand erhalten. Soll die Bewegung trotzdem durchgeführt werden?");
                                sErrorMessage = StringFunctions.Replace(sErrorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                sErrorMessage = StringFunctions.Replace(sErrorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(5010, sErrorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                                return true;
                            }


                            // Without ask mode, error 1011 is recorded but the method still
                            // returns true, so the refusal can only be seen in oErrors.
                            string sErrorMessage2 = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Negativer Bestand ist nicht zulässig Artikel $1$ (ID:$2$)");
                            sErrorMessage2 = StringFunctions.Replace(sErrorMessage2, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                            sErrorMessage2 = StringFunctions.Replace(sErrorMessage2, "$2$", oStockInfo.lCurrentProductID, true);
                            oStockInfo.oClientInfo.oErrors.bAdd(1011, sErrorMessage2, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                            return true;
                        }
                    }

                    // This point is reached when the row is missing or negatives are allowed. A
                    // stock-lowering movement with negatives disallowed is handled before any
                    // insert.
                    if (oStockInfoWarehouse.cQuantityToAdd<0 || oStockInfoWarehouse.cQuantityToRemove>0)
                    {
                        if (!oStockInfo.bAllowNegative(oStockInfoWarehouse.lWarehouseID))
                        {
                            if (oStockInfo.bAskForNegativeStock)
                            {
                                string errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel $1$ (ID:$2$) würde einen negativen Bestand erhalten. Soll die Bewegung trotzdem durchgeführt werden?");
                                errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(5011, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning);
                                // After warning 5011 the method goes on to insert through bSave.
                                oStockInfo.SetAskForNegative();
                            }
                            else
                            {
                                string errorMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Negativer Bestand ist nicht zulässig Artikel $1$ (ID:$2$)");
                                errorMessage = StringFunctions.Replace(errorMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData), true);
                                errorMessage = StringFunctions.Replace(errorMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(1012, errorMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                // Error 1012 is recorded and the method returns true, so no row is
                                // inserted.
                                return true;
                            }
                        }
                    }
                    
                    // Inserts a new row with the same StockWarehouseID. bSave runs its own
                    // negative and lock checks and updates the in-memory totals itself, so they
                    // are not updated here.
                    if (!bSave(oStockInfo, oStockInfoWarehouse))
                        return false;
                }
                else
                {
                    // The update succeeded, so the in-memory totals follow the same
                    // add-minus-remove rule as in bSave.
                    oStockInfoWarehouse.cWarehouseQuantity = oStockInfoWarehouse.cWarehouseQuantity + oStockInfoWarehouse.cQuantityToAdd;
                    oStockInfoWarehouse.cQuantityAdded = oStockInfoWarehouse.cQuantityAdded + oStockInfoWarehouse.cQuantityToAdd;
                    oStockInfoWarehouse.cWarehouseQuantity = oStockInfoWarehouse.cWarehouseQuantity - oStockInfoWarehouse.cQuantityToRemove;
                    oStockInfoWarehouse.cQuantityRemoved = oStockInfoWarehouse.cQuantityRemoved + oStockInfoWarehouse.cQuantityToRemove;

                    if (oStockInfo.bUseReservation && oStockInfo.lNewReservationPosID != 0)
                    {
                        if (oStockInfoWarehouse.cQuantityToRemove- oStockInfoWarehouse.cQuantityToAdd!=0)
                        {   
                            int lReservationPosAssignID = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "ReservationPosAssignID", "tdStockReservationPosAssignments", "ReservationPosID=" + oStockInfo.lNewReservationPosID +
                                " AND VariantID=" + oStockInfoWarehouse.lVariantID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                            string sUpdate = "QuantityRemoved = QuantityRemoved + " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToRemove) + " - " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToAdd);
                            string sWhere = "ReservationPosAssignID=" + lReservationPosAssignID + " AND StockwarehouseID=" + oStockInfoWarehouse.lStockWarehouseID;
                            // The same reservation update as in bSave, but a failure here is
                            // reported as error 3000.
                            if (DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockReservationAssignStocks", sUpdate, sWhere) == 0)
                            {
                                oStockInfo.oClientInfo.oErrors.bAdd(3000, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Die Reservierung könnte nicht aktualisiert werden."), Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }

                            // Sums QuantityRemoved over every stock assignment of the reservation
                            // position, across all variants, and compares the sum with the
                            // position's BaseQuantity.
                            decimal cReservationAssignQuantity = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "sum(tdStockReservationAssignStocks.QuantityRemoved)", "tdStockReservationPosAssignments " +
                                                                    "LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID", "ReservationPosID=" + oStockInfo.lNewReservationPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            decimal cReservationQuantity = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "BaseQuantity", "tdStockReservationPositions", "ReservationPosID=" + oStockInfo.lNewReservationPosID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            // The position can only be marked complete once everything reserved
                            // has been removed. For example, BaseQuantity 10 and summed removals
                            // of 10 pass this check.
                            if (cReservationAssignQuantity>=cReservationQuantity)
                            {
                                // Without a variant, the overall sum settles it and IsCompleted is
                                // set to -1.
                                if (oStockInfoWarehouse.lVariantID == 0)
                                    DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockReservationPositions", "IsCompleted=-1", "ReservationPosID=" + oStockInfo.lNewReservationPosID);
                                else
                                {
                                    bool bIsAssigned = true;
                                    // With variants, every variant line of the position must be
                                    // covered on its own. A single line that falls short leaves
                                    // the position open.
                                    NativeRecordset rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "BaseQuantity,MainVariantID", "tdStockReservationPositionVariants", "ReservationPosID=" + oStockInfo.lNewReservationPosID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                                    while (!rs.EOF)
                                    {
                                        // Counts removals whose stock variant either belongs to
                                        // this line's main variant or is that main variant itself.
                                        cReservationAssignQuantity = DataMethods.gcGetDBValue(oStockInfo.oClientInfo, "sum(tdStockReservationAssignStocks.QuantityRemoved)", "tdStockReservationPosAssignments " +
                                                                            "LEFT JOIN tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID " +
                                                                            "left join  tdProductVariants on tdProductVariants.VariantID = tdStockReservationAssignStocks.VariantID", "ReservationPosID=" + oStockInfo.lNewReservationPosID + " AND (tdProductVariants.MainVariantID=" + rs.get_Item("MainVariantID").lValue
                                                                            + " OR tdProductVariants.VariantID=" + rs.get_Item("MainVariantID").lValue + ")", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                                        cReservationQuantity = rs.get_Item("BaseQuantity").cValue;
                                        // Stops at the first line that falls short. For example, a
                                        // line with BaseQuantity 4 and 3 removed keeps the
                                        // position open even when the overall sum was enough.
                                        if (cReservationAssignQuantity < cReservationQuantity)
                                        {
                                            bIsAssigned = false;
                                            break;
                                        }
                                        rs.MoveNext();
                                    }
                                    if (bIsAssigned)
                                        DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdStockReservationPositions", "IsCompleted=-1", "ReservationPosID=" + oStockInfo.lNewReservationPosID);
                                }
                            }

                            // Planning is reduced by the net removal exactly as in bSave. A row
                            // that drops to zero or below is deleted.
                            int planningID = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "PlanningID",
                                "tdProductPlanning left join tdProductVariants on tdProductPlanning.VariantID = tdProductVariants.VariantID",
                                "OrderPosID=" + oStockInfo.lNewReservationPosID + " and (MainVariantID=" + oStockInfoWarehouse.lVariantID + " or MainVariantID is null)", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (planningID != 0)
                            {
                                string sordPlanU = "Quantity = Quantity - " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToRemove) + " + " + DataTypeFunctions.Str(oStockInfoWarehouse.cQuantityToAdd);
                                DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdProductPlanning", sordPlanU, "PlanningID=" + planningID);
                                DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdProductPlanning", "PlanningID=" + planningID + " AND Quantity<=0");
                            }
                        }
                    }
                }

                // Runs after both a successful update and a successful bSave insert, and removes
                // the row if its quantity is now zero.
                if (!mbRemoveEmptyEntry(oStockInfo, oStockInfoWarehouse))
                    return false;
                else
                    return true;
            }
            catch
            {
                // The error entry carries both SQL clauses, and the method returns false.
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error - " + setClause + "-" + whereClause, "StockMain.bUpdate", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
		}
        /// <summary>
        /// Deletes the stock-warehouse row only if its stored WarehouseQuantity is exactly 0; a
        /// non-zero row is left untouched. It returns true whether or not a row was deleted, and
        /// false only on an exception.
        /// </summary>
        private bool mbRemoveEmptyEntry(StockInfo oStockInfo, StockInfoWarehouse oStockInfoWarehouse)
        {
            try
            {
                // The zero condition sits in the WHERE clause, so the database decides from the
                // stored value and not from the in-memory cWarehouseQuantity.
                DataMethods2.glDBDelete(oStockInfo.oClientInfo, "tdStockWarehouses", "WarehouseQuantity=0 AND StockWarehouseID=" + oStockInfoWarehouse.lStockWarehouseID);
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1, "SQL Error", "StockWarehouse.bRemoveEmptyEntry", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
    }
}
