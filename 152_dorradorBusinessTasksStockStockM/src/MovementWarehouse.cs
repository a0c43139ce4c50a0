/*
 * Distributes a stock movement's quantities over the per-warehouse stock entries
 * (StockInfoWarehouse) in a StockInfoMain's warehouse collection, and writes each entry to the
 * database. The collection is filled first: from the database by bInitWarehouse and
 * mbLoadWarehouse, from journal entries by bInitFromJournal, or with one fresh entry by
 * bAddNewWarehouse. bExecute then walks the collection, gives each eligible entry its share of the
 * quantities to add and remove, and saves or updates it through a lazily created StockWarehouse.
 * Any remainder goes to a newly created entry for the current warehouse. When serial numbers are
 * on, each step also calls one shared MovementIdentGroup instance to load, set or save them. Every
 * method catches exceptions, logs a generic error on the client's error list and returns false
 * (the private builders return null), so callers must check each result.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Stock.StockLock;
using Data = dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Stock.StockMovement
{
    internal class MovementWarehouse
    {
        /// <summary>
        /// Backing field for moStockWarehouse; it stays null until the property is first read.
        /// </summary>
        private StockWarehouse moStockWarehouseInt;
        /// <summary>
        /// Creates the StockWarehouse on first use and reuses it, so every bSave and bUpdate of a
        /// warehouse row in this object goes through one instance.
        /// </summary>
        private StockWarehouse moStockWarehouse
        {
            get
            {
                if (moStockWarehouseInt == null)
                {
                    moStockWarehouseInt = new StockWarehouse();
                }
                return moStockWarehouseInt;
            }
        }
        private MovementIdentGroup moMovementIdentGroupInt;
        /// <summary>
        /// Created on first use, then reused for every serial-number call made through this object:
        /// bLoad, bInit, bInitFromJournal, bSetIdentGroups and bSave.
        /// </summary>
        private MovementIdentGroup moMovementIdentGroup
        {
            get
            {
                if (moMovementIdentGroupInt == null)
                {
                    moMovementIdentGroupInt = new MovementIdentGroup();
                }
                return moMovementIdentGroupInt;
            }
        }


        /// <summary>
        /// Thin wrapper over mbLoadWarehouse that only adds exception handling. lWarehouseID 0
        /// loads all unblocked warehouses of the main record; any other value loads only that
        /// warehouse.
        /// </summary>
        public bool bInitWarehouse(StockInfo oStockInfo,
                                   StockInfoMain oStockMain,
                                   int lWarehouseID)
        {
            try
            {
                if (!mbLoadWarehouse(oStockInfo,
                                     oStockMain,
                                     lWarehouseID))
                {
                    return false;
                }
                return true;

            }
            catch
            {
                // An exception becomes error code 1 on the client's error list, and the caller
                // sees only false.
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.bInitMain",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
        /// <summary>
        /// Merges the journal's warehouse entries into oStockMain's collection. A journal entry
        /// whose StockWarehouseID is not yet in the collection becomes a new StockInfoWarehouse,
        /// carrying the journal's loaded quantities as its Orig values. For an existing one, the
        /// matching entries get their Orig values refreshed instead. The method returns false at
        /// the first failing step, and entries added before that stay in the collection.
        /// </summary>
        public bool bInitFromJournal(StockInfo oStockInfo,
                                     StockInfoMain oStockMain,
                                     StockInfoJourMain oStockInfoJourMain)
        {
            try
            {
                // Each journal entry is handled on its own; the collection grows during the loop,
                // so a later journal entry with an already added StockWarehouseID takes the else
                // branch.
                foreach (StockInfoJourWhouse Whouse in oStockInfoJourMain.oStockInfoJourWhouses)
                {
                    //es dürfen keine Mehrfacherfassungen auf einem Warehouse existieren!
                    if (!oStockMain.oStockInfoWarehouses.bExists(Whouse.lStockWarehouseID))
                    {
                        // Null here means the builder hit an exception and has already logged it.
                        StockInfoWarehouse WarehousenNew = this.moGetNewStockInfoWarehouseFromJournalWarehouse(oStockInfo, Whouse);
                        if (WarehousenNew == null)
                        {
                            return false;
                        }
                        // The journal builder always sets lStockMainID to 0, so the owning main
                        // record's ID is filled in before the entry is added.
                        WarehousenNew.lStockMainID = oStockMain.lStockMainID;

                        if (!oStockMain.oStockInfoWarehouses.bAdd(WarehousenNew))
                        {
                            return false;
                        }

                        // With serial numbers on, they are collected in two calls: first the
                        // numbers the journal recorded for this entry, then, through bInit, the
                        // numbers that already exist for the new entry.
                        if (oStockInfo.bUseSerialNumbers)
                        {
                            //alte Nummern anhand der Journaldaten holen
                            if (!moMovementIdentGroup.bInitFromJournal(oStockInfo,
                                                                       WarehousenNew,
                                                                       Whouse))
                            {
                                return false;
                            }
                            //Nummern, die bereits gemacht wurden ebenfalls holen.
                            if (!moMovementIdentGroup.bInit(oStockInfo,
                                                            WarehousenNew))
                            {
                                return false;
                            }
                        }
                    }
                    else
                    {
                        // This pass matches on WarehouseID, not on StockWarehouseID. Every
                        // collection entry for that warehouse therefore gets the journal's
                        // StockWarehouseID and loaded add and remove quantities as its Orig
                        // values.
                        foreach (StockInfoWarehouse stockinfoWH in oStockMain.oStockInfoWarehouses)
                        {
                            if (stockinfoWH.lWarehouseID == Whouse.lWarehouseID)
                            {
                                stockinfoWH.lStockWarehouseIDOrig = Whouse.lStockWarehouseID;
                                stockinfoWH.cQuantityAddedOrig = Whouse.cQuantityAddedLoad;
                                stockinfoWH.cQuantityRemovedOrig = Whouse.cQuantityRemovedLoad;
                                if (oStockInfo.bUseSerialNumbers)
                                {
                                    //alte Nummern anhand der Journaldaten holen
                                    if (!moMovementIdentGroup.bInitFromJournal(oStockInfo,
                                                                               stockinfoWH,
                                                                               Whouse))
                                    {
                                        return false;
                                    }
                                }
                            }
                        }
                        // The second pass matches on the exact StockWarehouseID and, with serial
                        // numbers on, loads the journal's numbers for that record. An entry that
                        // also matched the first pass is passed to bInitFromJournal once in each
                        // loop.
                        foreach (StockInfoWarehouse stockinfoWH in oStockMain.oStockInfoWarehouses)
                        {
                            if (stockinfoWH.lStockWarehouseID == Whouse.lStockWarehouseID)
                            {
                                if (oStockInfo.bUseSerialNumbers)
                                {
                                    //alte Nummern anhand der Journaldaten holen
                                    if (!moMovementIdentGroup.bInitFromJournal(oStockInfo,
                                                                               stockinfoWH,
                                                                               Whouse))
                                    {
                                        return false;
                                    }
                                }
                            }
                        }
                    }
                }
                return true;

            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.bInitMain",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
        /// <summary>
        /// Appends a new, unsaved entry for oStockInfo's current warehouse and variant, and gives
        /// it the main record's full quantities to add and remove. It returns false if the current
        /// warehouse's Blocked value is -1 (the builder has already logged error 1060) or if adding
        /// fails. Nothing is written to the database here. lStockWarehouseID stays 0, so if
        /// bExecute later processes this entry, it takes a new record ID and saves it as a new row.
        /// </summary>
        public bool bAddNewWarehouse(StockInfo oStockInfo,
                                     StockInfoMain oStockMain)
        {
            try
            {
                StockInfoWarehouse WarehousenNew = moGetNewStockInfoWarehouseFromStockInfo(oStockInfo);
                if (WarehousenNew == null)
                {
                    return false;
                }
                WarehousenNew.cQuantityToAdd = oStockMain.cQuantityToAdd;
                WarehousenNew.cQuantityToRemove = oStockMain.cQuantityToRemove;
                if (oStockInfo.bUseSerialNumbers)
                {
                    // Serial groups are set before the entry joins the collection; if that fails,
                    // the entry is never added.
                    if (!moMovementIdentGroup.bSetIdentGroups(oStockInfo, WarehousenNew))
                    {
                        return false;
                    }
                }
                if (!oStockMain.oStockInfoWarehouses.bAdd(WarehousenNew))
                {
                    return false;
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.bAddNewWarehouse",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
        /// <summary>
        /// Same as the three-argument overload with bOnlyExisting false, so every eligible entry is
        /// processed, whether or not it has original quantities.
        /// </summary>
        public bool bExecute(StockInfo oStockInfo,
                             StockInfoMain oStockInfoMain)
        {
            return bExecute(oStockInfo, oStockInfoMain, false);
        }
        /// <summary>
        /// Spreads the main record's cQuantityToAdd and cQuantityToRemove over its entries in
        /// collection order. cQtyAdd and cQtyRemove hold what is still unassigned, and each
        /// processed entry takes part of it. Each processed entry is written at once: updated if it
        /// has a StockWarehouseID, otherwise given a new ID and saved. After the loop, a leftover
        /// amount can create a new entry for the current warehouse, or it reduces the main record's
        /// removal. With bOnlyExisting true, only entries with a nonzero original add or remove
        /// quantity are processed.
        /// </summary>
        public bool bExecute(StockInfo oStockInfo,
                             StockInfoMain oStockInfoMain, bool bOnlyExisting)
        {
            try
            {
                //Mengenverteilung auf vorhandene/mögliche Warehouses
                decimal cQtyAdd = oStockInfoMain.cQuantityToAdd;
                decimal cQtyRemove = oStockInfoMain.cQuantityToRemove;
                int lWarehouseNegative = 0;

                foreach (StockInfoWarehouse oWarehouse in oStockInfoMain.oStockInfoWarehouses)
                {
                    // Entries locked for the current product under sMovementExclusion are skipped
                    // completely. Unlike unselected entries in the else branch below, their
                    // quantities to add and remove are left as they were.
                    if (!StockLock.StockLock.gbLocked(oStockInfo.oClientInfo,
                                                      oStockInfo.sMovementExclusion,
                                                      oWarehouse.lWarehouseID,
                                                      oStockInfo.lCurrentProductID))
                    {
                        // bProcess becomes true only if every nested test passes. The variant must
                        // match the current variant. The warehouse must be selected: the current
                        // warehouse when sub-warehouses are off, any warehouse when bAllWarehouses
                        // is set outside transfer mode, or one listed in sSubWarehouses when
                        // sub-warehouses are on. It must not be the automatic warehouse, unless
                        // none is set or transfer mode is on. In transfer mode it must have no
                        // added or removed quantity yet.
                        bool bProcess = false;
                        //--------------------------------------------------------------------------------------------------------
                        //--------------- äusserst wichtig: LagerID und VarianteID müssen ebenfalls übereinstimmen! --------------
                        //--------------------------------------------------------------------------------------------------------
                        if (oWarehouse.lVariantID == oStockInfo.oCurrentVariant.lVariantID)
                            if ((oWarehouse.lWarehouseID == oStockInfo.lCurrentWarehouse && !oStockInfo.bWithSubWarehouses) ||
                                ((oStockInfo.bAllWarehouses &&
                                  !oStockInfo.bInTransferWarehouse) ||
                                 (StringFunctions.InStr(0, oStockInfo.sSubWarehouses,
                                                        "," + oWarehouse.lWarehouseID.ToString() + ",",
                                                        true) > 0 && oStockInfo.bWithSubWarehouses)))
                                if (oStockInfo.lCurrentAutomaticWarehouse == 0 ||
                                    oStockInfo.bInTransferWarehouse ||
                                    oStockInfo.lCurrentAutomaticWarehouse != oWarehouse.lWarehouseID)
                                    if (!oStockInfo.bInTransferWarehouse || (oStockInfo.bInTransferWarehouse &&
                                                                             oWarehouse.cQuantityRemoved ==
                                                                             decimal.Zero &&
                                                                             oWarehouse.cQuantityAdded ==
                                                                             decimal.Zero))
                                        //Wenn das Warehouse schon bei der Erfassung bekannt ist, dann damit arbeiten.
                                        bProcess = !bOnlyExisting || (bOnlyExisting && (oWarehouse.cQuantityAddedOrig != decimal.Zero || oWarehouse.cQuantityRemovedOrig != decimal.Zero)  );
                        // sSubWarehouses is searched for the text ",<id>,", so the list needs a
                        // comma at both ends for its first and last IDs to match. For example,
                        // ",3,7,12," matches warehouse 7 but not 1 or 17.
                        if (bProcess)
                        {
                            // Every processed entry is stamped with the main record's ID before it
                            // is saved or updated below.
                            oWarehouse.lStockMainID = oStockInfoMain.lStockMainID;
                            {
                                // A negative add (a reduction) is capped by the stock on hand.
                                // With cWarehouseQuantity 3 and cQtyAdd -5, this entry gets -3 and
                                // -2 is left for later entries. A positive add goes in full to the
                                // first processed entry, which leaves 0 for the rest.
                                if (cQtyAdd < decimal.Zero)
                                {
                                    if (oWarehouse.cWarehouseQuantity < (cQtyAdd * decimal.MinusOne))
                                    {
                                        oWarehouse.cQuantityToAdd = oWarehouse.cWarehouseQuantity * decimal.MinusOne;
                                        lWarehouseNegative = oWarehouse.lWarehouseID;
                                    }
                                    else
                                    {
                                        oWarehouse.cQuantityToAdd = cQtyAdd;
                                    }
                                }
                                else
                                {
                                    oWarehouse.cQuantityToAdd = cQtyAdd;
                                }
                            }

                            // The entry takes the whole remaining removal when its stock is
                            // greater than the removal, when the removal is negative, or when it
                            // has no StockWarehouseID yet. Otherwise it takes only its stock. For
                            // example, stock 4 against cQtyRemove 10 takes 4 and leaves 6.
                            if (cQtyRemove != decimal.Zero)
                            {
                                if (oWarehouse.cWarehouseQuantity > cQtyRemove || cQtyRemove < decimal.Zero || oWarehouse.lStockWarehouseID == 0)
                                {
                                    // For an entry that came from the journal, a negative removal
                                    // is limited to what was originally removed.
                                    // cQuantityRemovedOrig 2 and cQtyRemove -5 give -2 here and
                                    // leave -3; a positive cQtyRemove of 3 is taken in full.
                                    if (oWarehouse.lStockWarehouseIDOrig != 0)
                                    {
                                        if (oWarehouse.cQuantityRemovedOrig < (cQtyRemove * decimal.MinusOne))
                                            oWarehouse.cQuantityToRemove = oWarehouse.cQuantityRemovedOrig * decimal.MinusOne;
                                        else
                                            oWarehouse.cQuantityToRemove = cQtyRemove;
                                    }
                                    else
                                        oWarehouse.cQuantityToRemove = cQtyRemove;
                                }
                                else
                                {
                                    // Stock equal to the removal also lands here, and gives the
                                    // same result as taking the whole removal.
                                    oWarehouse.cQuantityToRemove = oWarehouse.cWarehouseQuantity;
                                }
                            }

                            //Serialnummern
                            if (oStockInfo.bUseSerialNumbers)
                            {
                                // Serial groups are set for every processed entry before its
                                // serial numbers and row are written in either branch below.
                                if (!moMovementIdentGroup.bSetIdentGroups(oStockInfo,
                                                                          oWarehouse))
                                {
                                    return false;
                                }
                            }
                            //Ist das Warehouse bereits bekannt?
                            if (oWarehouse.lStockWarehouseID != 0)
                            {
                                //Serialnummern
                                if (oStockInfo.bUseSerialNumbers)
                                {
                                    // For an existing row, the serial numbers are saved before the
                                    // warehouse row is updated, and a failure in either step stops
                                    // the whole run.
                                    if (!moMovementIdentGroup.bSave(oStockInfo,
                                                                    oWarehouse))
                                    {
                                        return false;
                                    }
                                }

                                //WarehouseUpdate
                                if (!moStockWarehouse.bUpdate(oStockInfo,
                                                              oWarehouse))
                                {
                                    return false;
                                }
                            }
                            else
                            {
                                // A new row first takes its ID from the record ID source for
                                // tdStockWarehouses, so the serial-number save and the row save
                                // both get the entry with that ID.
                                oWarehouse.lStockWarehouseID = RecordID.glGetNextRecordID(oStockInfo.oClientInfo,
                                                                                          "tdStockWarehouses");
                                //Serialnummern
                                if (oStockInfo.bUseSerialNumbers)
                                {
                                    if (!moMovementIdentGroup.bSave(oStockInfo,
                                                                    oWarehouse))
                                    {
                                        return false;
                                    }
                                }
                                if (!moStockWarehouse.bSave(oStockInfo,
                                                            oWarehouse))
                                {
                                    return false;
                                }
                            }
                            //das bereits verarbeitete Warehouse aus der Gesamtmenenberechnung herausnehmen
                            cQtyAdd = cQtyAdd - oWarehouse.cQuantityToAdd;
                            // Because both remainders shrink here, the final check after the loop
                            // sees only what no entry took: cQtyRemove 10 with 4 taken here leaves
                            // 6 for the next entry.
                            cQtyRemove = cQtyRemove - oWarehouse.cQuantityToRemove;
                        }
                        else
                        {
                            // Entries that pass the lock check but are not selected end this call
                            // with nothing to add or remove.
                            oWarehouse.cQuantityToRemove = decimal.Zero;
                            oWarehouse.cQuantityToAdd = decimal.Zero;
                        }
                    }
                }
                // A leftover add always creates a new entry. A leftover removal creates one only
                // while the main record has no ID yet (lStockMainID 0). Example: removing 10 from
                // entries with stock 4 and 3 leaves 3, which a new entry then takes when
                // lStockMainID is 0.
                if (cQtyAdd != decimal.Zero || (cQtyRemove != decimal.Zero && oStockInfoMain.lStockMainID == 0))
                {
                    // Null here means the current warehouse's Blocked value is -1, or an exception
                    // occurred; in both cases the error is already logged.
                    StockInfoWarehouse WarehousenNew = moGetNewStockInfoWarehouseFromStockInfo(oStockInfo);
                    if (WarehousenNew == null)
                    {
                        return false;
                    }
                    WarehousenNew.cQuantityToAdd = cQtyAdd;
                    WarehousenNew.cQuantityToRemove = cQtyRemove;
                    WarehousenNew.lStockMainID = oStockInfoMain.lStockMainID;
                    // Unlike in the loop, the new entry's row is saved before its serial groups
                    // are set and saved. It is added to the collection before it gets its record
                    // ID.
                    if (!oStockInfoMain.oStockInfoWarehouses.bAdd(WarehousenNew))
                    {
                        return false;
                    }
                    WarehousenNew.lStockWarehouseID = RecordID.glGetNextRecordID(oStockInfo.oClientInfo, "tdStockWarehouses");
                    if (!moStockWarehouse.bSave(oStockInfo,
                                                WarehousenNew))
                    {
                        return false;
                    }

                    // Serial numbers for the remainder entry are set after its row exists, then
                    // saved under its new StockWarehouseID.
                    if (oStockInfo.bUseSerialNumbers)
                    {
                        //hier müssen die Serialnummern inventarisiert werden.
                        //Serialnummern, die in der Erfassung neu angelegt wurden!
                        if (!moMovementIdentGroup.bSetIdentGroups(oStockInfo,
                                                                  WarehousenNew))
                        {
                            return false;
                        }
                        //Inventarisierung
                        if (!moMovementIdentGroup.bSave(oStockInfo, WarehousenNew))
                        {
                            return false;

                        }
                    }
                }
                else if (cQtyRemove != decimal.Zero && oStockInfoMain.lStockMainID != 0)
                    oStockInfoMain.cQuantityToRemove = oStockInfoMain.cQuantityToRemove - cQtyRemove;

                // When a removal was left over and the main record already exists, the main's
                // cQuantityToRemove has just been reduced by that amount, so it matches what the
                // warehouses took: 10 requested with 3 unplaced becomes 7.
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.bExecute",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
        /// <summary>
        /// For each entry of the current variant and warehouse whose stock is below zero, sets
        /// cQuantityToAdd to the shortfall (stock -4 gives 4) and updates the row. It then raises
        /// the main record's cQuantityToAdd by the entry's cQuantityAdded, read after bUpdate
        /// returns. Entries with zero or positive stock, or for other warehouses or variants, are
        /// left as they are.
        /// </summary>
        public bool bRemoveNegative(StockInfo oStockInfo,
                                    StockInfoMain oStockInfoMain)
        {
            try
            {
                foreach (StockInfoWarehouse oWarehouse in oStockInfoMain.oStockInfoWarehouses)
                {
                    if (oWarehouse.lVariantID == oStockInfo.oCurrentVariant.lVariantID &&
                        oWarehouse.lWarehouseID == oStockInfo.lCurrentWarehouse &&
                        oWarehouse.cWarehouseQuantity < decimal.Zero)
                    {
                        oWarehouse.lStockMainID = oStockInfoMain.lStockMainID;
                        oWarehouse.cQuantityToAdd = decimal.MinusOne * oWarehouse.cWarehouseQuantity;
                        if (!moStockWarehouse.bUpdate(oStockInfo,
                                                      oWarehouse))
                        {
                            return false;
                        }
                        oStockInfoMain.cQuantityToAdd = oStockInfoMain.cQuantityToAdd + oWarehouse.cQuantityAdded;
                    }
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.bRemoveNegative",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }


        /// <summary>
        /// Reads the main record's warehouse rows, joined with their warehouses and warehouse
        /// types, and brings each one allowed for the division into the collection. For main record
        /// 42, warehouse 0 and neither negative option set, the filter is "StockMainID=42 AND
        /// Blocked = 0 AND WarehouseQuantity &gt; 0 ". Rows not yet in the collection become new
        /// entries. Rows already present only get their quantity, main ID and reservation figures
        /// refreshed, so values already set on them, such as Orig quantities from the journal, are
        /// kept.
        /// </summary>
        public bool mbLoadWarehouse(StockInfo oStockInfo,
                                    StockInfoMain oStockMain,
                                    int lWarehouseID)
        {
            Recordset rs;
            StockInfoWarehouse oWarehouse;
            string sWhere;
            try
            {
                sWhere = "StockMainID=" + oStockMain.lStockMainID.ToString();
                if (lWarehouseID != 0)
                    sWhere = sWhere + " AND tdStockWarehouses.WarehouseID=" + lWarehouseID.ToString();
                else
                    sWhere = sWhere + " AND Blocked = 0";

                // Rows with zero or negative stock are left out unless adding to or removing from
                // negative stock is allowed.
                if (!oStockInfo.bAddToNegative && !oStockInfo.bRemoveFromNegative)
                    sWhere = sWhere + " AND WarehouseQuantity > 0 ";

                rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo,
                                                   "tdStockWarehouses.*",
                                                   "tdStockWarehouses inner join tdWarehouses on tdStockWarehouses.WarehouseID = tdWarehouses.warehouseID " +
                                                   " inner join tdWarehouseTypes on tdWarehouseTypes.Warehousetypeid=tdWarehouses.WarehouseType",
                                                   sWhere,
                                                   "",
                                                   "",
                                                   Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rs.EOF)
                {
                    bool warehouseDivisionAllowed;
                    // The division check is cached in the session cache under
                    // "Stock"/"WarehouseDivisionAllowed" per WarehouseID, so the database is asked
                    // only when no cached value exists for that warehouse.
                    if (oStockInfo.oClientInfo.oSessionCache.gbExistsValue("Stock", "WarehouseDivisionAllowed",
                            rs.get_Fields("WarehouseID").sValue))
                    {
                        warehouseDivisionAllowed =
                            DataTypeFunctions.gbCBool(
                                oStockInfo.oClientInfo.oSessionCache.glGetValue("Stock", "WarehouseDivisionAllowed",
                                    rs.get_Fields("WarehouseID").sValue, 0));
                    }
                    else
                    {
                        // The stock info's division number is used, and when it is 0 the client's
                        // default division is used instead.
                        int divisionNr = oStockInfo.lDivisionNr;
                        if (divisionNr == 0)
                            divisionNr = oStockInfo.oClientInfo.oClientProperties.lDivisionNr;
                        // A warehouse counts as allowed when the division is assigned to the
                        // warehouse itself (wd1) or to its MainParentID (wd2). The left joins keep
                        // the warehouse row, and the not-null test requires at least one of the
                        // two matches.
                        warehouseDivisionAllowed =
                            DataMethods.gbDBExists(oStockInfo.oClientInfo,
                                "tdWarehouses.WarehouseID",
                                "tdWarehouses left join tdWarehouseDivisions as wd1" +
                                " on tdWarehouses.WarehouseID = wd1.WarehouseID and wd1.DivisionID=" + divisionNr.ToString() +
                                " left join tdWarehouseDivisions as wd2" +
                                " on tdWarehouses.MainParentID = wd2.WarehouseID and wd2.DivisionID=" + divisionNr.ToString(),
                                " (not wd1.DivisionID is null or not wd2.DivisionID is null)" +
                                "  and tdWarehouses.WarehouseID =" + rs.get_Fields("WarehouseID").lValue.ToString(),
                                Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // The result is stored whether true or false, so a forbidden warehouse is
                        // also served from the cache next time.
                        oStockInfo.oClientInfo.oSessionCache.gbSetValue("Stock", "WarehouseDivisionAllowed",
                            rs.get_Fields("WarehouseID").sValue, warehouseDivisionAllowed);
                    }

                    if (warehouseDivisionAllowed)
                    {
                        // New rows are added through moGetNewStockInfoWarehouse and, with serial
                        // numbers on, get their numbers loaded. A failure at any step ends the
                        // load with false, and entries added so far stay in the collection.
                        if (!oStockMain.oStockInfoWarehouses.bExists(rs.get_Fields("StockWarehouseID").lValue))
                        {
                            oWarehouse = moGetNewStockInfoWarehouse(oStockInfo, rs);
                            if (oWarehouse == null)
                            {
                                return false;
                            }
                            if (!oStockMain.oStockInfoWarehouses.bAdd(oWarehouse))
                            {
                                return false;
                            }
                            //Serialnummern
                            if (oStockInfo.bUseSerialNumbers)
                            {
                                if (!moMovementIdentGroup.bLoad(oStockInfo,
                                                                oWarehouse))
                                {
                                    return false;
                                }
                            }
                        }
                        else
                        {
                            // The existing entry is looked up by StockWarehouseID and its stock is
                            // replaced with the database value before the reservation adjustment
                            // below.
                            oWarehouse = oStockMain.oStockInfoWarehouses.oItem(rs.get_Fields("StockWarehouseID").lValue);
                            oWarehouse.cWarehouseQuantity = rs.get_Fields("WarehouseQuantity").cValue;
                            oWarehouse.lStockMainID = rs.get_Fields("StockMainID").lValue;
                            // Available stock is the stock minus all open (IsCompleted=0) reserved
                            // amounts, BaseQuantity minus QuantityRemoved, on this row. If a new
                            // reservation position is set, its own open amount is added back and
                            // kept in cReservationQuantity. Example: stock 10 with open
                            // reservations of 6, of which 2 belong to lNewReservationPosID, gives
                            // 10 - 6 + 2 = 6 and cReservationQuantity 2.
                            if (oStockInfo.bUseReservation)
                            {
                                decimal reservationValue = DataMethods.gcGetDBValue(oStockInfo.oClientInfo,
                                    "sum(tdStockReservationAssignStocks.BaseQuantity-tdStockReservationAssignStocks.QuantityRemoved)",
                                    "tdStockReservationAssignStocks inner join tdStockReservationPosAssignments " +
                                    "on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID " +
                                    "inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID ",
                                    "StockWarehouseID=" + oWarehouse.lStockWarehouseID.ToString() + " AND tdStockReservationPositions.IsCompleted=0",
                                    Decimal.Zero,
                                    Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                oWarehouse.cWarehouseQuantity = oWarehouse.cWarehouseQuantity - reservationValue;
                                if (oStockInfo.lNewReservationPosID != 0)
                                {
                                    reservationValue = DataMethods.gcGetDBValue(oStockInfo.oClientInfo,
                                        "sum(tdStockReservationAssignStocks.BaseQuantity-tdStockReservationAssignStocks.QuantityRemoved)",
                                        "tdStockReservationAssignStocks inner join tdStockReservationPosAssignments " +
                                        "on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID " +
                                        "inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID ",
                                        "StockWarehouseID=" + oWarehouse.lStockWarehouseID.ToString() + " AND tdStockReservationPositions.ReservationPosID=" + oStockInfo.lNewReservationPosID.ToString() + " AND tdStockReservationPositions.IsCompleted=0",
                                        Decimal.Zero,
                                        Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                                    oWarehouse.cReservationQuantity = reservationValue;
                                    oWarehouse.cWarehouseQuantity = oWarehouse.cWarehouseQuantity + reservationValue;

                                }
                            }
                        }
                    }
                    // Advances to the next row; a return false inside the loop leaves the rows
                    // after it unread.
                    rs.MoveNext();
                }
                return true;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.mbLoadWarehouse",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
        }
        /// <summary>
        /// Builds a new entry from the recordset's current row, copying quantity, IDs, variant and
        /// unit, then applies the same reservation adjustment as the refresh branch of
        /// mbLoadWarehouse. Orig values and quantities to add or remove are not set here.
        /// </summary>
        private StockInfoWarehouse moGetNewStockInfoWarehouse(StockInfo oStockInfo,
                                                              Recordset rs)
        {
            try
            {
                StockInfoWarehouse oWH = new StockInfoWarehouse();
                // oWH and oWarehouse refer to the same object, so fields set through either name
                // end up on the returned entry.
                StockInfoWarehouse oWarehouse = oWH;
                oWarehouse.cWarehouseQuantity = rs.get_Fields("WarehouseQuantity").cValue;
                oWarehouse.lStockMainID = rs.get_Fields("StockMainID").lValue;
                oWarehouse.lStockWarehouseID = rs.get_Fields("StockWarehouseID").lValue;
                oWarehouse.lVariantID = rs.get_Fields("VariantID").lValue;
                oWarehouse.lWarehouseID = rs.get_Fields("WarehouseID").lValue;
                oWarehouse.sWarehouseUnit = rs.get_Fields("WarehouseUnit").sValue;
                if (oStockInfo.bUseReservation)
                {
                    decimal reservedValue = DataMethods.gcGetDBValue(oStockInfo.oClientInfo,
                        "sum(tdStockReservationAssignStocks.BaseQuantity-tdStockReservationAssignStocks.QuantityRemoved)",
                            "tdStockReservationAssignStocks inner join tdStockReservationPosAssignments " +
                            "on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID " +
                            "inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID ",
                            "StockWarehouseID=" + oWH.lStockWarehouseID.ToString() + " AND tdStockReservationPositions.IsCompleted=0",
                            Decimal.Zero,
                            Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                       oWarehouse.cWarehouseQuantity = oWarehouse.cWarehouseQuantity - reservedValue;
                
                       if (oStockInfo.lNewReservationPosID != 0)
                       {
                           reservedValue = DataMethods.gcGetDBValue(oStockInfo.oClientInfo,
                               "sum(tdStockReservationAssignStocks.BaseQuantity-tdStockReservationAssignStocks.QuantityRemoved)",
                               "tdStockReservationAssignStocks inner join tdStockReservationPosAssignments " +
                               "on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID " +
                               "inner join tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID ",
                               "StockWarehouseID=" + oWH.lStockWarehouseID.ToString() + " AND tdStockReservationPositions.ReservationPosID=" + oStockInfo.lNewReservationPosID.ToString() + " AND tdStockReservationPositions.IsCompleted=0",
                               Decimal.Zero,
                               Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                           oWH.cReservationQuantity = reservedValue;
                           oWarehouse.cWarehouseQuantity = oWarehouse.cWarehouseQuantity + reservedValue;
                       }
                }
                return oWH;
            }
            catch
            {
                // On an exception, null is returned and the caller turns that into false.
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.moGetNewStockInfoWarehouse",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return null;
            }


        }
        /// <summary>
        /// Builds an unsaved entry for oStockInfo's current warehouse, with main and record IDs 0
        /// and the unit taken from sNewUnit. It refuses a warehouse whose Blocked value is -1.
        /// </summary>
        private StockInfoWarehouse moGetNewStockInfoWarehouseFromStockInfo(StockInfo oStockInfo)
        {
            try
            {
                StockInfoWarehouse oWH = new StockInfoWarehouse();
                //nächste Überprüfung, ob es sich um das Sperrlager handelt. Wenn ja Abbruch.
                if (DataMethods.glGetDBValue(oStockInfo.oClientInfo,
                        "Blocked",
                        "tdWarehouses inner join tdwarehousetypes on tdWarehouses.warehousetype = tdwarehousetypes.warehousetypeid",
                        "tdWarehouses.WarehouseID=" + oStockInfo.lCurrentWarehouse.ToString(),
                        0,
                        Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == -1)
                {
                    // Only a Blocked result equal to -1 stops here: a translated error 1060 is
                    // logged and null returned, and every caller in this class treats null as
                    // failure.
                    oStockInfo.oClientInfo.oErrors.bAdd(1060,
                                                        Dictionary.gsTranslate(oStockInfo.oClientInfo,
                                                                               "Das Sperrlager kann nicht verwendet werden."),
                                                        Dictionary.gsTranslate(oStockInfo.oClientInfo,
                                                                               "Lagerautomat"),
                                                        Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                    return null;
                }
                StockInfoWarehouse oWarehouse = oWH;
                oWarehouse.lStockMainID = 0;
                oWarehouse.lStockWarehouseID = 0;
                // Without a current variant, lVariantID keeps the value a new StockInfoWarehouse
                // starts with.
                if (oStockInfo.oCurrentVariant != null)
                    oWarehouse.lVariantID = oStockInfo.oCurrentVariant.lVariantID;
                oWarehouse.lWarehouseID = oStockInfo.lCurrentWarehouse;
                oWarehouse.sWarehouseUnit = oStockInfo.sNewUnit;

                return oWH;
            }
            catch
            {
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.moGetNewStockInfoWarehouseFromStockInfo",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return null;
            }
        }
        /// <summary>
        /// Builds an entry from a journal warehouse entry. It keeps the journal's StockWarehouseID
        /// both as the current and as the original ID, and the journal's loaded add and remove
        /// quantities as the Orig values that bExecute later uses to limit negative removals and to
        /// select entries when bOnlyExisting is set.
        /// </summary>
        private StockInfoWarehouse moGetNewStockInfoWarehouseFromJournalWarehouse(StockInfo oStockInfo,
                                                                                  StockInfoJourWhouse oStockInfoJourWhouse)
        {
            try
            {
                StockInfoWarehouse oWH = new StockInfoWarehouse();
                //StockWarehouseID darf 0 sein, da OrigInfos eingesetzt werden.
                StockInfoWarehouse oWarehouse = oWH;
                oWarehouse.lStockMainID = 0;
                oWarehouse.lStockWarehouseID = oStockInfoJourWhouse.lStockWarehouseID;
                oWarehouse.lVariantID = oStockInfoJourWhouse.lVariantID;
                oWarehouse.lWarehouseID = oStockInfoJourWhouse.lWarehouseID;
                oWarehouse.sWarehouseUnit = oStockInfoJourWhouse.sUnit;
                oWarehouse.bBlocked = oStockInfoJourWhouse.bBlocked;
                oWarehouse.lStockWarehouseIDOrig = oStockInfoJourWhouse.lStockWarehouseID;
                oWarehouse.cQuantityAddedOrig = oStockInfoJourWhouse.cQuantityAddedLoad;
                oWarehouse.cQuantityRemovedOrig = oStockInfoJourWhouse.cQuantityRemovedLoad;
                // The journal's bBlocked flag set above is overwritten with the warehouse type's
                // current Blocked value, read from the database and converted to a boolean.
                oWarehouse.bBlocked =
                    DataTypeFunctions.gbCBool(DataMethods.glGetDBValue(oStockInfo.oClientInfo,
                        "Blocked",
                        " tdWarehouses "
                        + " inner join tdwarehousetypes "
                        + " on tdWarehouses.warehousetype = tdwarehousetypes.warehousetypeid",
                        "tdWarehouses.WarehouseID=" + oStockInfoJourWhouse.lWarehouseID.ToString(),
                        0,
                        Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                return oWH;
            }
            catch
            {
                // Null goes back to bInitFromJournal, which then stops and returns false.
                oStockInfo.oClientInfo.oErrors.bAdd(1,
                                                    "Syntax Error",
                                                    "MovementWarehouse.moGetNewStockInfoWarehouseFromJournalWarehouse",
                                                    Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return null;
            }
        }
    }
}
