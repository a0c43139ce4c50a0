/*
 * Books one stock movement for a product against stock records (StockInfoMain) and their
 * per-warehouse parts. The caller's StockInfo carries the movement settings and collects every
 * stock record the movement touches. bInitMainFromJournal can first attach the records already
 * booked for a journal position. bExecute then books the signed cQuantityDiff in this order:
 * against those attached records, then against candidate stocks given as ";"-separated ID strings
 * (or onto existing negative stocks), and finally as a new stock record for any remainder.
 * Warehouse booking is handed to MovementWarehouse and persistence to StockMain, and cQuantityDiff
 * is passed by ref so each step adjusts it by what it booked.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Stock.Valuation.wfIStockValuation;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockMovement {
    /// <summary>
    /// All per-movement data lives on the StockInfo passed into each call; the instance itself
    /// holds only the helper objects below.
    /// </summary>
    internal class MovementMain {

        /// <summary>
        /// Backing fields for the lazily created helper properties at the end of the class; each
        /// helper is created on first access and then reused for the lifetime of this instance.
        /// </summary>
        private MovementJourMain moMovementJourMainInt;

        private StockMain moStockMainInt;

        private MovementWarehouse moMovementWarehouseInt;

        private StockWarehouse moStockWarehouseInt;

        /// <summary>
        /// holt Einträge aus dem Journal und verwendet diese als StockInfoMain
        /// </summary>
        /// <param name="oStockInfo"></param>
        /// <returns></returns>
        public bool bInitMainFromJournal(StockInfo oStockInfo) {
            // A position ID of 0 means there is no journal entry to load from, so the method
            // succeeds without adding anything to oStockInfoMains.
            if (oStockInfo.lPosID !=  0) {
                //Gesamtmenge im zugehörigen Journaleintrag ermitteln,
                //wenn keiner vorhanden, dann Fehler
                if ( ! this.moMovementJourMain.bInitMain(oStockInfo)) {
                    return false;
                }
                StockInfoMain oStockInfoMain;
                // Each journal entry loaded by bInitMain becomes one StockInfoMain. The first
                // failure to build or add one aborts, and any records added before it stay in the
                // collection.
                foreach (StockInfoJourMain wfrecStockInfoJourMain in oStockInfo.oStockInfoJourMains) {
                    oStockInfoMain = this.moGetNewStockInfoMainFromJournalMain(oStockInfo, wfrecStockInfoJourMain);
                    if (oStockInfoMain == null) {
                        return false;
                    }
                    if ( ! oStockInfo.oStockInfoMains.bAdd(oStockInfoMain)) {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Bewegung durchführen
        /// </summary>
        /// <param name="oStockInfo">StockInfo Objekt zur Bewegung</param>
        /// <param name="cQuantityDiff">Menge um die sich der Bestand verändert</param>
        /// <returns>true: erfolgreich, false: Fehler</returns>
        public bool bExecute(StockInfo oStockInfo, ref decimal cQuantityDiff) {
            DynamicObject oProps;
            StockInfoMain oStockInfoMain;
            string sMessage;

            // Moving a warehouse device only reparents the device's warehouse row and books no
            // quantities, so cQuantityDiff is left unchanged on this path.
            if (oStockInfo.bTransferWarehouseDevice) {
                return this.mbTransferWarehouseDevice(oStockInfo);
            }

            // A current warehouse of 0 marks the movement as spanning all warehouses.
            oStockInfo.bAllWarehouses = oStockInfo.lCurrentWarehouse == 0;

            //Bestände, von denen abgebucht werden kann, ermitteln
            if (oStockInfo.bRemoveQuantity || (oStockInfo.bTransferWarehouse && ! oStockInfo.bAddToNegative)) {
                // The candidate list is needed for removals and for transfers that do not book
                // onto negative stocks. mbRemoveFromPossibleStocks consumes it later, and only
                // when the attached stocks leave a nonzero remainder.
                oStockInfo.sPossibleIDsToRemove = this.msGetPossibleIDs(oStockInfo, cQuantityDiff);
            }
            //Bestände, auf die negativ gebucht werden kann, ermitteln
            if ((oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) && oStockInfo.bAddToNegative) {
                oStockInfo.sPossibleIDsToAdd = this.msGetPossibleNegativeStockIDs(oStockInfo);
            } else {
                oStockInfo.sPossibleIDsToAdd = "";
            }

            // When adding with bAddToNegative, the movement only offsets existing negative
            // warehouse quantities. It returns right after that, without raising the Execute
            // event, checking for negative stock or creating a new stock record.
            if ((oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) && oStockInfo.bAddToNegative) {
                if ( ! this.mbAddToNegativeStocks(oStockInfo, ref cQuantityDiff)) {
                    return false;
                }
                return true;
            } else {
            //Bestände, gegen die gebucht werden soll, abbuchen
                foreach (StockInfoMain mvarStockInfoMain in oStockInfo.oStockInfoMains) {
                    if ( ! this.mbChangeExistingStock(oStockInfo, mvarStockInfoMain, ref cQuantityDiff)) {
                        return false;
                    }
                }

                //Bestände von denen abgebucht werden kann, abbuchen, wenn noch nicht alle Bestände verwendet wurden
                if ((oStockInfo.bRemoveQuantity || oStockInfo.bTransferWarehouse) && (cQuantityDiff != decimal.Zero)) {
                    if ( ! this.mbRemoveFromPossibleStocks(oStockInfo, ref cQuantityDiff)) {
                        return false;
                    }
                }

                // Handlers of the before event receive the remaining difference and may change it.
                // The value read back decides both the negative-stock check and the size of the
                // new stock record.
                oProps = new DynamicObject();
                oProps.set_Prop("QuantityDiff", cQuantityDiff);
                oProps.set_Prop("StockInfo", oStockInfo);
                SysEvents.gbRaiseBeforeEventObject(oStockInfo.oClientInfo, "StockMovement", "Execute", "", oProps);
                cQuantityDiff = oProps.get_cProp("QuantityDiff", decimal.Zero);

                // A negative remainder is checked with bAllowNegative: for an addition using
                // lNewTargetProductID, for a removal using lCurrentWarehouse. For a removal, a
                // negative remainder means that part of the quantity could not be taken from
                // existing stock.
                if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                    //überprüfen, ob negativer Bestand erlaubt ist
                    if (cQuantityDiff < decimal.Zero) {
                        if (! oStockInfo.bAllowNegative(oStockInfo.lNewTargetProductID)) {
                            // When the user is to be asked, error 5001 is recorded as the
                            // question. This branch does not return, so execution goes on to
                            // create the negative stock record.
                            oStockInfo.SetAskForNegative();
                            if (oStockInfo.bAskForNegativeStock) {
                                // $1$ is replaced with the product number looked up in tdProducts,
                                // and $2$ with the product ID.
                                sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel $1$ (ID:$2$) würde einen negativen Bestand erhalten. Soll die Bewegung trotzdem durchgeführt werden?");
                                sMessage = StringFunctions.Replace(sMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfEnumDataSources.wfDataSourceData), true);
                                sMessage = StringFunctions.Replace(sMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(5001, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                            } else {
                                sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Negativer Bestand ist nicht zulässig Artikel $1$ (ID:$2$)");
                                sMessage = StringFunctions.Replace(sMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfEnumDataSources.wfDataSourceData), true);
                                sMessage = StringFunctions.Replace(sMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                // Negative stock is neither allowed nor to be asked about, so
                                // error 1001 is recorded and the movement fails before any new
                                // record is created.
                                oStockInfo.oClientInfo.oErrors.bAdd(1001, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                        }
                    }
                } else {
                    //überprüfen, ob negativer Bestand erlaubt ist
                    if (cQuantityDiff < decimal.Zero) {
                        if (! oStockInfo.bAllowNegative(oStockInfo.lCurrentWarehouse)) {
                            oStockInfo.SetAskForNegative();
                            // Same question flow as for additions, but recorded with code 5002;
                            // execution again continues without returning.
                            if (oStockInfo.bAskForNegativeStock) {
                                sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Der Artikel $1$ (ID:$2$) würde einen negativen Bestand erhalten. Soll die Bewegung trotzdem durchgeführt werden?");
                                sMessage = StringFunctions.Replace(sMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfEnumDataSources.wfDataSourceData), true);
                                sMessage = StringFunctions.Replace(sMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                oStockInfo.oClientInfo.oErrors.bAdd(5002, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                            } else {
                                // $3a$ gets the warehouse description and $4$ the uncovered
                                // remainder. For example, if 5 units could not be taken, the
                                // message shows -5.
                                sMessage = Dictionary.gsTranslate(oStockInfo.oClientInfo, "Nicht genügend freier Bestand Artikel $1$ - Lager $3a$ (Menge: $4$)");
                                sMessage = StringFunctions.Replace(sMessage, "$1$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), "", wfEnumDataSources.wfDataSourceData), true);
                                sMessage = StringFunctions.Replace(sMessage, "$2$", oStockInfo.lCurrentProductID, true);
                                sMessage = StringFunctions.Replace(sMessage, "$3$", oStockInfo.lCurrentWarehouse, true);
                                sMessage = StringFunctions.Replace(sMessage, "$3a$", DataMethods.gsGetDBValue(oStockInfo.oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + oStockInfo.lCurrentWarehouse.ToString(), "", wfEnumDataSources.wfDataSourceData), true);
                                sMessage = StringFunctions.Replace(sMessage, "$4$", DataTypeFunctions.gsCStr(cQuantityDiff), true);
                                oStockInfo.oClientInfo.oErrors.bAdd(1002, sMessage, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                                return false;
                            }
                        }
                    }
                }

                //neuen Bestand erzeugen
                if (cQuantityDiff != decimal.Zero) {
                    // A new stock record is built for whatever remainder is left after the
                    // attached stocks and candidates.
                    oStockInfoMain = this.moGetNewStockInfoMainNewForMovement(oStockInfo);
                    if (oStockInfoMain == null) {
                        return false;
                    }
                    // The remainder's sign picks the field. A remainder of +7 on an addition sets
                    // cQuantityToAdd to 7; a remainder of -5 on a removal sets cQuantityToRemove
                    // to 5, creating a negative stock.
                    if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                        oStockInfoMain.cQuantityToAdd = cQuantityDiff;
                    } else {
                        oStockInfoMain.cQuantityToRemove = decimal.MinusOne * cQuantityDiff;
                    }
                    // The warehouse entry is attached before the record is saved, and the
                    // warehouse booking runs only after bSave has succeeded.
                    if ( ! this.moMovementWarehouse.bAddNewWarehouse(oStockInfo, oStockInfoMain)) {
                        return false;
                    }

                    if ( ! this.moStockMain.bSave(oStockInfo, oStockInfoMain)) {
                        return false;
                    }
                    if ( ! this.moMovementWarehouse.bExecute(oStockInfo, oStockInfoMain)) {
                        return false;
                    }

                    // Compares what the warehouse booking actually removed with what was
                    // requested. Any difference fails the movement with error 1100.
                    if (oStockInfoMain.cQuantityRemoved != oStockInfoMain.cQuantityToRemove) {
                        oStockInfo.oClientInfo.oErrors.bAdd(1100, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Es kann kein gültiger negativer Bestand angelegt werden."), Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                        return false;
                    }

                    // The new record joins oStockInfoMains so later steps and the caller see it
                    // alongside the other touched stocks.
                    if ( ! oStockInfo.oStockInfoMains.bAdd(oStockInfoMain)) {
                        return false;
                    }

                    // For a transfer, the removed quantity is re-booked as an addition into the
                    // automatic warehouse. The action is switched to add, and lCurrentWarehouse is
                    // swapped for that one call, then restored before bUpdate persists the record.
                    if (oStockInfo.bTransferWarehouse) {
                        oStockInfo.bInTransferWarehouse = true;
                        oStockInfo.lCurrentAction =  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd;
                        oStockInfoMain.cQuantityToRemove = 0m;
                        oStockInfoMain.cQuantityToAdd = oStockInfoMain.cQuantityRemoved;
                        oStockInfo.lCurrentWarehouseOrig = oStockInfo.lCurrentWarehouse;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lCurrentAutomaticWarehouse;
                        if ( ! this.moMovementWarehouse.bExecute(oStockInfo, oStockInfoMain)) {
                            return false;
                        }
                        oStockInfo.lCurrentWarehouse = oStockInfo.lCurrentWarehouseOrig;
                        if ( ! this.moStockMain.bUpdate(oStockInfo, oStockInfoMain)) {
                            return false;
                        }
                        oStockInfo.bInTransferWarehouse = false;
                    }
                }

                return true;
            }
        }

        /// <summary>
        /// Builds the ";"-separated candidate list of stocks to take from, in the order they will
        /// be consumed. With a reservation position, the reservation's assigned stocks are returned
        /// directly, and both GetPossibleIDs events and the valuation procedure are skipped.
        /// </summary>
        private string msGetPossibleIDs(StockInfo oStockInfo, decimal cQuantity) {
            string sReturn = "";
            IStockValuation oValuation;
            DynamicObject oProps;
            int lProcedure;
            string sProcedure;
            string[] asProcedure;
            string sSubWarehouses;
            DynamicObject oProps2;

            if (oStockInfo.lNewProductID !=  0) {
          //Prozedur zur Ermittlung der zu verwendenden Bestände abrufen
          if (oStockInfo.bUseReservation && oStockInfo.lNewReservationPosID != 0) {
            return this.msGetPossibleIDsReservation(oStockInfo);
          }

          // The procedure number selects a cached entry "assembly.name" (split at the last dot);
          // both parts are used to create the valuation object, so a value without a dot fails
          // at asProcedure[1].
          lProcedure = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "StockWithDrawalProcedure", "tdProducts", "ProductID=" + oStockInfo.lCurrentProductID.ToString(), 0, wfEnumDataSources.wfDataSourceData);
          //Prozedur zur Abbuchung vornehmen
          sProcedure = oStockInfo.oClientInfo.oSessionCache.gsGetValue("Stock", "WithDrawalType", "StockWithDrawalFunction" + lProcedure.ToString(), "0");
          asProcedure = System.Text.RegularExpressions.Regex.Split(sProcedure, @"\.(?=[^.]*$)");
          //Liste der passenden Bestände zurückgeben

                    //Prüfen, ob Lagersperren beachtet werden sollen
                    oProps = new DynamicObject();
                    // These properties form the query handed to the valuation object. LockType and
                    // MovementExclusion both carry sMovementExclusion.
                    oProps.set_Prop("ProductID", oStockInfo.lCurrentProductID);
                    oProps.set_Prop("SourceWarehouseID", oStockInfo.lCurrentWarehouse);
                    oProps.set_Prop("RemoveFromNegative", oStockInfo.bRemoveFromNegative);
                    if (oStockInfo.oCurrentVariant !=  null) {
                        oProps.set_Prop("VariantID", oStockInfo.oCurrentVariant.lVariantID);
                    }
                    oProps.set_Prop("LockType", oStockInfo.sMovementExclusion);
                    oProps.set_Prop("MovementExclusion", oStockInfo.sMovementExclusion);
                    oProps.set_Prop("StockWithDrawalProcedure", lProcedure);
                    oProps.set_Prop("Quantity", cQuantity);
                    // The sub-warehouse decision is kept on StockInfo. The list starts as the
                    // current warehouse ID and is extended by ref through gGetSubWarehouses.
                    // Wrapping adds commas at both ends, e.g. "3,7,9" becomes ",3,7,9,".
                    oStockInfo.bWithSubWarehouses = StockFunctions.gbWithSubWarehouses(oStockInfo.oClientInfo, oStockInfo.lCurrentProductID, oStockInfo.lCurrentWarehouse, oStockInfo.lMovementType);
                    oProps.set_Prop("WithSubWarehouses", oStockInfo.bWithSubWarehouses);
                    if (oStockInfo.bWithSubWarehouses) {
                        sSubWarehouses = DataTypeFunctions.gsCStr(oStockInfo.lCurrentWarehouse);
                        StockFunctions.gGetSubWarehouses(oStockInfo.oClientInfo, oStockInfo.lCurrentWarehouse, ref sSubWarehouses);
                    } else {
                        sSubWarehouses = DataTypeFunctions.gsCStr(oStockInfo.lCurrentWarehouse);
                    }
                    oProps.set_Prop("SubWarehouses", sSubWarehouses);
                    oStockInfo.sSubWarehouses = "," + sSubWarehouses + ",";
                    oProps2 = new DynamicObject();
                    oProps2.set_Prop("StockInfo", oStockInfo);
                    oProps2.set_Prop("Props", oProps);
                    // Handlers of the before event receive both StockInfo and the query properties
                    // and may change them before the valuation runs.
                    SysEvents.gbRaiseBeforeEventObject(oStockInfo.oClientInfo, "StockMovement", "GetPossibleIDs", "", oProps2);

                    // The part after the last dot serves as both namespace segment and type name.
                    // For example, "X.Y.Fifo" splits into "X.Y" and "Fifo" and creates type
                    // ...Valuation.Fifo.Fifo from "X.Y".
                    oValuation = (IStockValuation) BasicFunctions.CreateObject(asProcedure[0], "dorrador.BusinessTasks.Stock.Valuation." + asProcedure[1] + "." + asProcedure[1]);
                    if (sReturn.bIsNotNullOrEmpty()) {
                        sReturn += ";";
                    }
                    // The returned entries are consumed in this order by
                    // mbRemoveFromPossibleStocks.
                    sReturn += oValuation.gsGetBalanceIDs(oStockInfo.oClientInfo, oProps);
                } else {
                    // A missing product ID is logged and yields an empty list, but the after event
                    // below still runs and may supply IDs.
                    oStockInfo.oClientInfo.LogSysEvent("Lagerautomat fehlende ArtikelID");
                    sReturn = "";
                }

            // The after event may replace the list; the value read back from "IDs" is what the
            // caller gets.
            oProps2 = new DynamicObject();
            oProps2.set_Prop("StockInfo", oStockInfo);
            oProps2.set_Prop("IDs", sReturn);
            SysEvents.gbRaiseAfterEventObject(oStockInfo.oClientInfo, "StockMovement", "GetPossibleIDs", "", oProps2);
            sReturn = oProps2.get_sProp("IDs", "");
            return sReturn;
        }

        /// <summary>
        /// Returns one entry per stock assigned to the reservation position, formatted as
        /// StockMainID:ProductID:WarehouseID:BaseQuantity. For example, stock 12 of product 5
        /// reserved in warehouse 4 starts with "12:5:4:". No assignments gives an empty string.
        /// </summary>
        private string msGetPossibleIDsReservation(StockInfo oStockInfo) {
            FastString sb;
            Recordset rs;

            sb = new FastString();
            rs = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "*", "tdStockReservationPosAssignments " +
                                                                            " inner join tdStockReservationAssignStocks " +
                                                                            " on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationAssignStocks.ReservationPosAssignID" +
                                                                            " inner join tdStockWarehouses " +
                                                                            " on tdStockWarehouses.StockWarehouseID = tdStockReservationAssignStocks.StockwarehouseID", "ReservationPosID=" + oStockInfo.lNewReservationPosID.ToString(), "",
                                                                            "", wfEnumDataSources.wfDataSourceData);
            while ( ! rs.EOF) {
                if (sb.sString.bIsNotNullOrEmpty()) {
                    sb.bAppend(";");
                }
                sb.bAppend(rs["StockMainID"].lValue.ToString() + ":" + oStockInfo.lCurrentProductID.ToString() + ":" + rs["WarehouseID"].lValue.ToString() + ":" + rs["BaseQuantity"].cValue.ToString());
                rs.MoveNext();
            }

            return sb.sString;
        }

        /// <summary>
        /// Walks the negative-stock list from msGetPossibleNegativeStockIDs. For each stock not yet
        /// attached, it loads the record, lets MovementWarehouse offset its negative quantity,
        /// persists the record, and adds the booked amount to cQuantityDiff. Any failure stops the
        /// walk and returns false.
        /// </summary>
        private bool mbAddToNegativeStocks(StockInfo oStockInfo, ref decimal cQuantityDiff) {
            string[] asIDs;
            string[] asID;
            int i;
            int lStockMainID;

            int lWarehouseID;
            string sWarehouseIDs;
            StockInfoMain oStockInfoMain;
            asIDs = StringFunctions.Split(oStockInfo.sPossibleIDsToAdd, ";");
            for (i = 0;  i  <= BasicFunctions.UBound(asIDs);  i++) {
                // An empty list still splits into one empty element, which is skipped here.
                if (string.IsNullOrEmpty(asIDs[i])) {
                    continue;
                }
                //Bestand versuchen
                asID = StringFunctions.Split(asIDs[i], ":");
                lStockMainID = DataTypeFunctions.glCInt(asID[0]);
                lWarehouseID = DataTypeFunctions.glCInt(asID[1]);
                // The third part is the warehouse ID written by msGetPossibleNegativeStockIDs. It
                // is passed on as the warehouse list for loading the stock.
                sWarehouseIDs = asID[2];
                // Stocks already in oStockInfoMains are skipped, so no record is offset twice
                // within one movement.
                if ( ! oStockInfo.oStockInfoMains.bExists(lStockMainID)) {
                    oStockInfoMain = this.moGetNewStockInfoMainFromDBStock(oStockInfo, lStockMainID, sWarehouseIDs);
                    if (oStockInfoMain == null) {
                        return false;
                    }
                    if ( ! oStockInfo.oStockInfoMains.bAdd(oStockInfoMain)) {
                        return false;
                    }
                    if ( ! this.moMovementWarehouse.bRemoveNegative(oStockInfo, oStockInfoMain)) {
                        return false;
                    }
                    if ( ! this.moStockMain.bUpdate(oStockInfo, oStockInfoMain)) {
                        return false;
                    }
                    cQuantityDiff += oStockInfoMain.cQuantityAdded;
                }
            }

            return true;
        }

        /// <summary>
        /// Takes quantity from candidate stocks in list order until the negative cQuantityDiff
        /// reaches zero. Each stock gives at most its own quantity. If the list runs out first, the
        /// remainder is left in cQuantityDiff for bExecute.
        /// </summary>
        private bool mbRemoveFromPossibleStocks(StockInfo oStockInfo, ref decimal cQuantityDiff) {
            string[] asIDs;
            string[] asID;
            string[] asWarehouseIDs;
            int i, n;
            int lStockMainID, lWarehouseID;
            string sWarehouseIDs;
            StockInfoMain oStockInfoMain;
            decimal cQuantity;
            bool bIncludeNew;
            decimal cQuantityRemoved;

            // Each entry has the form StockMainID:WarehouseID:WarehouseIDs with the warehouse IDs
            // joined by "_"; an empty list still yields one empty element, which is skipped.
            asIDs = StringFunctions.Split(oStockInfo.sPossibleIDsToRemove, ";");
            for (i = 0;  i  <= BasicFunctions.UBound(asIDs);  i++) {
                if (string.IsNullOrEmpty(asIDs[i])) {
                    continue;
                }
                //Bestand versuchen
                asID = StringFunctions.Split(asIDs[i], ":");
                lStockMainID = DataTypeFunctions.glCInt(asID[0]);
                lWarehouseID = DataTypeFunctions.glCInt(asID[1]);
                sWarehouseIDs = asID[2];
                // A candidate already attached (for example from the journal) is reused rather
                // than reloaded. Only warehouses it does not yet cover are initialised for it.
                oStockInfoMain = oStockInfo.oStockInfoMains.oItem(lStockMainID);
                if (oStockInfoMain == null) {
                    oStockInfoMain = this.moGetNewStockInfoMainFromDBStock(oStockInfo, lStockMainID, sWarehouseIDs);
                    if (oStockInfoMain == null) {
                        return false;
                    }
                    if ( ! oStockInfo.oStockInfoMains.bAdd(oStockInfoMain)) {
                        return false;
                    }
                } else {
                    // Sum of the warehouse quantities before any new warehouses are initialised;
                    // used below to work out how much the new ones add.
                    cQuantityRemoved = 0m;
                    foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                        cQuantityRemoved += oStockInfoWarehouse.cWarehouseQuantity;
                    }
                    bIncludeNew = false;
                    asWarehouseIDs = StringFunctions.Split(sWarehouseIDs, "_");
                    for (n = 0;  n  <= BasicFunctions.UBound(asWarehouseIDs);  n++) {
                        lWarehouseID = DataTypeFunctions.glCInt(asWarehouseIDs[n]);
                        bool bStockInfoWarehouseExists = false;
                        foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                            if (oStockInfoWarehouse.lWarehouseID == lWarehouseID) {
                                bStockInfoWarehouseExists = true;
                                break;
                            }
                        }
                        if ( ! bStockInfoWarehouseExists) {
                            bIncludeNew = true;
                            this.moMovementWarehouse.bInitWarehouse(oStockInfo, oStockInfoMain, lWarehouseID);
                        }
                    }

                    // Raises the quantity by what the new warehouses hold. With old warehouses
                    // summing to 4 and a new one holding 6, cQuantity gets +10 and then -4, a net
                    // gain of 6.
                    if (bIncludeNew) {
                        foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                            oStockInfoMain.cQuantity += oStockInfoWarehouse.cWarehouseQuantity;
                        }
                        oStockInfoMain.cQuantity -= cQuantityRemoved;
                    }
                }

                bool bIsInMovementJournal = false;
                // Only stocks not tied to a journal entry (lJournalMainID 0) are booked here.
                // Journal-backed ones were already booked in bExecute's loop over oStockInfoMains.
                if (oStockInfoMain.lJournalMainID == 0) {
                    bIsInMovementJournal = true;
                }

                //gesamte Menge aus dem Bestand abbuchen, maximal jedoch die erforderliche Menge
                if (bIsInMovementJournal) {
                    // Requests the smaller of stock and need. With 3 units on stock and
                    // cQuantityDiff -5, it requests 3; with 8 on stock, it requests 5.
                    if (oStockInfoMain.cQuantity < (decimal.MinusOne * cQuantityDiff)) {
                        oStockInfoMain.cQuantityToRemove = oStockInfoMain.cQuantity;
                    } else {
                        oStockInfoMain.cQuantityToRemove = decimal.MinusOne * cQuantityDiff;
                    }

                    //nur die vorhandene Menge abbuchen, da natürlich Einbuchungen erst beim letzten Schritt stattfinden
                    if ( ! this.moMovementWarehouse.bExecute(oStockInfo, oStockInfoMain)) {
                        return false;
                    }

                    // Negative Lagerbewegung explizit in Lagerort für Zu- und Abgänge buchen, wenn das überhaupt gewünscht ist
                    cQuantity = 0m;
                    foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                        cQuantity += oStockInfoWarehouse.cQuantityToRemove;
                    }

                    // For a transfer, the taken amount is mirrored as an addition into the
                    // automatic warehouse, with per-warehouse amounts cleared first.
                    // lCurrentWarehouse and sSubWarehouses are swapped for that call and restored
                    // afterwards, so later candidates still book against the source.
                    if (oStockInfo.bTransferWarehouse) {
                        oStockInfo.bInTransferWarehouse = true;
                        oStockInfoMain.cQuantityToRemove = 0m;
                        oStockInfoMain.cQuantityToAdd = cQuantity;
                        foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                            oStockInfoWarehouse.cQuantityToAdd = 0m;
                            oStockInfoWarehouse.cQuantityToRemove = 0m;
                        }
                        oStockInfo.lCurrentWarehouseOrig = oStockInfo.lCurrentWarehouse;
                        oStockInfo.lCurrentWarehouse = oStockInfo.lCurrentAutomaticWarehouse;
                        string sSubWarehouses = oStockInfo.sSubWarehouses;
                        oStockInfo.sSubWarehouses = "," + oStockInfo.lCurrentWarehouse.ToString() + ",";
                        if ( ! this.moMovementWarehouse.bExecute(oStockInfo, oStockInfoMain)) {
                            return false;
                        }
                        oStockInfo.lCurrentWarehouse = oStockInfo.lCurrentWarehouseOrig;
                        oStockInfo.bInTransferWarehouse = false;
                        oStockInfo.sSubWarehouses = sSubWarehouses;
                    }
                    // Restores the removed amount, which the transfer step overwrote, so bUpdate
                    // persists the quantity actually taken.
                    oStockInfoMain.cQuantityToRemove = cQuantity;

                    //Bestand updaten
                    if ( ! this.moStockMain.bUpdate(oStockInfo, oStockInfoMain)) {
                        return false;
                    }

                    // Adding the taken amount moves the negative difference toward zero. For
                    // example, -5 + 3 = -2 goes on to the next candidate, while -5 + 5 = 0 returns
                    // immediately.
                    cQuantityDiff += oStockInfoMain.cQuantityToRemove;
                    if (cQuantityDiff ==  0m) {
                        cQuantityDiff =  0m;
                        return true;
                    }
                }


            }

            // Reached when the list is exhausted. Any remainder goes back to bExecute, which
            // checks whether negative stock is allowed and books it as a new record.
            return true;
        }

        /// <summary>
        /// Lists stock records of the current product whose quantity in the current warehouse is
        /// below zero, formatted as StockMainID:ProductID:WarehouseID. Any exception yields an
        /// empty list, so nothing is offset.
        /// </summary>
        private string msGetPossibleNegativeStockIDs(StockInfo oStockInfo) {
            Recordset oRecordset;
            int lWarehouseID, lProductID;
            string sReturn = "";
            try {
                lProductID = oStockInfo.lCurrentProductID;
                lWarehouseID = oStockInfo.lCurrentWarehouse;

                oRecordset = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "tdStockWarehouses.StockMainID,ProductID", "tdStockWarehouses,tdStockMain", "" +
                                                              "tdStockWarehouses.StockMainID = tdStockMain.StockMainID " +
                                                              " AND WarehouseID = " + lWarehouseID.ToString() +
                                                              " AND ProductID = " + lProductID.ToString() +
                                                              " AND WarehouseQuantity < 0", "tdStockWarehouses.StockMainID,ProductID", "", wfEnumDataSources.wfDataSourceData);
                while ( ! oRecordset.EOF) {
                    if (sReturn.bIsNotNullOrEmpty()) {
                        sReturn += ";";
                    }
                    sReturn += oRecordset.get_Fields("StockMainID").sValue + ":" + oRecordset.get_Fields("ProductID").lValue.ToString() + ":" + lWarehouseID.ToString();
                    oRecordset.MoveNext();
                }
                return sReturn;
            } catch  {
                return "";
            }

        }

        /// <summary>
        /// Books one attached stock record against the remaining difference and reduces the
        /// difference by what the warehouses actually booked. A failure of the warehouse booking or
        /// of saving returns false.
        /// </summary>
        private bool mbChangeExistingStock(StockInfo oStockInfo, StockInfoMain oStockInfoMain, ref decimal cQuantityDiff) {

            if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                oStockInfoMain.cQuantityToAdd = cQuantityDiff;
                oStockInfoMain.cQuantityToRemove = 0m;
            } else {
                oStockInfoMain.cQuantityToAdd = 0m;
                // On a removal, a negative difference takes at most the positive stock. Stock 10
                // with diff -3 removes 3; stock 2 with diff -3 removes 2 and leaves -1. A stock of
                // zero or less gives nothing.
                if (cQuantityDiff < decimal.Zero) {
                    if (oStockInfoMain.cQuantity > decimal.Zero) {//positiver Bestand ist vorhanden
                if (oStockInfoMain.cQuantity > (decimal.MinusOne * cQuantityDiff)) { //Bestand ist größer als die Menge
                        oStockInfoMain.cQuantityToRemove = decimal.MinusOne * cQuantityDiff;
                    } else { //Bestand ist kleiner als Menge-> gesamten alten Bestand nehmen
                        oStockInfoMain.cQuantityToRemove = oStockInfoMain.cQuantity;
                    }
                    } else {
                    oStockInfoMain.cQuantityToRemove = 0m;
                    }
                } else { //Einbuchung ist positiv
                    // A positive difference on a removal gives back up to what the journal entry
                    // had removed, as a negative removal. If the journal removed 4, a diff of +2
                    // gives -2 and a diff of +6 gives -4, leaving 2.
                    if (oStockInfoMain.cQuantityRemovedLoad > cQuantityDiff) { //reservierte Menge war größer als die einzubuchende Menge
                        oStockInfoMain.cQuantityToRemove = decimal.MinusOne * cQuantityDiff;
                    } else {
                        oStockInfoMain.cQuantityToRemove = decimal.MinusOne * oStockInfoMain.cQuantityRemovedLoad;
                    }
                }
            }

            if ( ! this.moMovementWarehouse.bExecute(oStockInfo, oStockInfoMain, true)) {
                return false;
            } else {
                // cQty sums what the warehouses actually booked; this replaces the requested
                // amount before the record is saved.
                decimal cQty = 0m;

                //Bestand anpassen, nur so viel wie möglich
                if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                    foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                        cQty += oStockInfoWarehouse.cQuantityToAdd;
                    }
                } else {
                    foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                        cQty += oStockInfoWarehouse.cQuantityToRemove;
                    }
                }

                // Negative Lagerbewegung explizit in Lagerort für Zu- und Abgänge buchen, wenn das überhaupt gewünscht ist
                if (oStockInfo.bTransferWarehouse) {
                    // The mirror booking runs in the opposite direction: an addition becomes a
                    // removal from the automatic warehouse, and a removal becomes an addition.
                    // Warehouse and sub-warehouse list are swapped only for this call.
                    oStockInfo.bInTransferWarehouse = true;
                    if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                        oStockInfoMain.cQuantityToAdd = 0m;
                        oStockInfoMain.cQuantityToRemove = cQty;
                    } else {
                        oStockInfoMain.cQuantityToRemove = 0m;
                        oStockInfoMain.cQuantityToAdd = cQty;
                    }
                    oStockInfo.lCurrentWarehouseOrig = oStockInfo.lCurrentWarehouse;
                    oStockInfo.lCurrentWarehouse = oStockInfo.lCurrentAutomaticWarehouse;
                    string sSubWarehouses = oStockInfo.sSubWarehouses;
                    oStockInfo.sSubWarehouses = "," + oStockInfo.lCurrentWarehouse.ToString() + ",";
                    if ( ! this.moMovementWarehouse.bExecute(oStockInfo, oStockInfoMain)) {
                        return false;
                    }
                    oStockInfo.lCurrentWarehouse = oStockInfo.lCurrentWarehouseOrig;
                    oStockInfo.sSubWarehouses = sSubWarehouses;
                    oStockInfo.bInTransferWarehouse = false;
                }

                if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                    oStockInfoMain.cQuantityToAdd = cQty;
                } else {
                    oStockInfoMain.cQuantityToRemove = cQty;
                }

                //Bestand modifizieren/speichern
                if (oStockInfoMain.lStockMainID != 0) {
                    if ( ! this.moStockMain.bUpdate(oStockInfo, oStockInfoMain)) {
                        return false;
                    }
                } else {
                    if ( ! this.moStockMain.bSave(oStockInfo, oStockInfoMain)) {
                        return false;
                    }
                }

                // For an addition of 7 fully booked, the difference drops to 0. For a removal,
                // adding the removed amount moves a negative difference toward zero, and adding a
                // negative give-back lowers a positive one.
                if (oStockInfo.lCurrentAction ==  StockInfo.wfEnumCurrentAction.wfCurrentActionAdd) {
                    cQuantityDiff -= oStockInfoMain.cQuantityToAdd;
                } else {
                    cQuantityDiff += oStockInfoMain.cQuantityToRemove;
                }
                return true;
            }
        }

        /// <summary>
        /// Builds a StockInfoMain for one journal entry. The ...Load fields keep the values as
        /// booked in the journal, while price, unit, date and StockInfo fields take the movement's
        /// new values. Any exception or failed warehouse initialisation returns null, which the
        /// caller treats as failure.
        /// </summary>
        private StockInfoMain moGetNewStockInfoMainFromJournalMain(StockInfo oStockInfo, StockInfoJourMain oStockInfoJourMain) {
            Recordset oRecordsetStock;
            StockInfoMain oStockInfoMain;

            try {
                oRecordsetStock = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "Quantity", "tdStockMain", "StockMainID=" + oStockInfoJourMain.lStockMainID.ToString(), "", "", wfEnumDataSources.wfDataSourceData);
                //Initialisierung DB-Bestand (vorher)
                oStockInfoMain = new StockInfoMain();
                if ( ! oRecordsetStock.EOF) {
                    oStockInfoMain.cQuantity = oRecordsetStock.get_Fields("Quantity").cValue;
                } else {
                    oStockInfoMain.cQuantity =  0m;
                }
                oStockInfoMain.lProductID = oStockInfoJourMain.lProductID;
                oStockInfoMain.lStockMainID = oStockInfoJourMain.lStockMainID;
                oStockInfoMain.cPriceLoad = oStockInfoJourMain.cPrice;
                oStockInfoMain.dtMovementDateLoad = oStockInfoJourMain.dtStockMovementDate;
                oStockInfoMain.sUnitLoad = oStockInfoJourMain.sStockUnit;
                oStockInfoMain.cQuantityAddedLoad = oStockInfoJourMain.cQuantityAdded;
                oStockInfoMain.cQuantityRemovedLoad = oStockInfoJourMain.cQuantityRemoved;
                foreach (DynamicObjectProperty oProp in oStockInfoJourMain.oStockInfoFields) {
                    // Only properties whose first nine characters are "StockInfo" are copied, both
                    // from the journal and from the new values.
                    if (StringFunctions.Left(oProp.sName, 9) ==  "StockInfo") {
                        oStockInfoMain.oStockInfoFieldsLoad.set_Prop(oProp.sName, oProp.vntValue);
                    }
                }
                //Initialisierung neuer Bestand (nachher)
                oStockInfoMain.cPrice = oStockInfo.cNewPrice;
                oStockInfoMain.sUnit = oStockInfo.sNewUnit;
                oStockInfoMain.dtMovementDate = oStockInfo.dtNewMovementDate;
                foreach (DynamicObjectProperty oProp in oStockInfo.oNewStockInfoFields) {
                    if (StringFunctions.Left(oProp.sName, 9) ==  "StockInfo") {
                        oStockInfoMain.oStockInfoFields.set_Prop(oProp.sName, oProp.vntValue);
                    }
                }
                oStockInfoMain.lJournalMainID = oStockInfoJourMain.lJournalMainID;

                //Lagerinitialisierung
                if ( ! this.moMovementWarehouse.bInitFromJournal(oStockInfo, oStockInfoMain, oStockInfoJourMain)) {
                    return null;
                }
                // Only when the stock row still exists in tdStockMain are its current warehouse
                // quantities loaded, through bInitWarehouse with warehouse ID 0.
                if ( ! oRecordsetStock.EOF) {
                    if ( ! this.moMovementWarehouse.bInitWarehouse(oStockInfo, oStockInfoMain, 0)) {
                        return null;
                    }
                }

                //Bestand ermitteln
                oStockInfoMain.cQuantity =  0m;
                foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                    oStockInfoMain.cQuantity += oStockInfoWarehouse.cWarehouseQuantity;
                }
                return oStockInfoMain;
            } catch  {
                return null;
            }
        }

        /// <summary>
        /// Creates a record without an ID for a remainder. Unlike the journal variant, every
        /// property of oNewStockInfoFields is copied, not only the StockInfo ones.
        /// </summary>
        private StockInfoMain moGetNewStockInfoMainNewForMovement(StockInfo oStockInfo) {
            StockInfoMain oStockInfoMain;

            try {
                oStockInfoMain = new StockInfoMain();
                oStockInfoMain.cPrice = oStockInfo.cNewPrice;
                oStockInfoMain.dtMovementDate = oStockInfo.dtNewMovementDate;
                oStockInfoMain.lProductID = oStockInfo.lCurrentProductID;
                oStockInfoMain.sUnit = oStockInfo.sNewUnit;
                foreach (DynamicObjectProperty oProp in oStockInfo.oNewStockInfoFields) {
                    oStockInfoMain.oStockInfoFields.set_Prop(oProp.sName, oProp.vntValue);
                }
                return oStockInfoMain;
            } catch  {
                return null;
            }
        }

        //' ermittelt Quantität usw aus Datenbank (vorher-Werte)
        //' -> neues StockInfoMain
        private StockInfoMain moGetNewStockInfoMainFromDBStock(StockInfo oStockInfo, int lStockMainID, string sWarehouseIDs) {
            StockInfoMain oStockInfoMain;
            Recordset oRecordset;
            string strSql;
            string[] asWarehouseIDs;
            int n, lWarehouseID;
            try {
                strSql = "StockMainID = " + lStockMainID.ToString();
                oRecordset = DataMethods.grsGetDBRecordset(oStockInfo.oClientInfo, "*", "tdStockMain", strSql, "", "", wfEnumDataSources.wfDataSourceData);

                oStockInfoMain = new StockInfoMain();
                oStockInfoMain.cPrice = oRecordset.get_Fields("Price").cValue;
                oStockInfoMain.cQuantity = oRecordset.get_Fields("Quantity").cValue;
                oStockInfoMain.dtMovementDate = oRecordset.get_Fields("MovementDate").dtValue;
                oStockInfoMain.lProductID = oRecordset.get_Fields("ProductID").lValue;
                oStockInfoMain.lStockMainID = oRecordset.get_Fields("StockMainID").lValue;
                oStockInfoMain.sUnit = oRecordset.get_Fields("Unit").sValue;
                // Only columns whose first nine characters are "StockInfo" are copied into the
                // custom field set, as strings.
                foreach (Field oField in oRecordset.Fields) {
                    if (StringFunctions.Left(oField.Name, 9) ==  "StockInfo") {
                        oStockInfoMain.oStockInfoFields.set_Prop(oField.Name, oField.sValue);
                    }
                }

                //ermitteln, in welchen Warehouses der Stock zu finden ist
                asWarehouseIDs = StringFunctions.Split(sWarehouseIDs, "_");
                for (n = 0;  n  <= BasicFunctions.UBound(asWarehouseIDs);  n++) {
                    lWarehouseID = DataTypeFunctions.glCInt(asWarehouseIDs[n]);
                    if ( ! this.moMovementWarehouse.bInitWarehouse(oStockInfo, oStockInfoMain, lWarehouseID)) {
                        return null;
                    }
                }

                // As with journal stocks, the quantity is the sum over the warehouses just
                // initialised rather than the stored Quantity column.
                oStockInfoMain.cQuantity =  0m;
                foreach (StockInfoWarehouse oStockInfoWarehouse in oStockInfoMain.oStockInfoWarehouses) {
                    oStockInfoMain.cQuantity += oStockInfoWarehouse.cWarehouseQuantity;
                }


                return oStockInfoMain;
            } catch  {
                return null;
            }
        }

        /// <summary>
        /// Moves a warehouse device by reparenting its tdWarehouses row. The parent is the target
        /// warehouse, or the old source when a change passes cNewQuantity -1. MainParentID becomes
        /// the parent's main parent, or the parent itself when that is 0. Example: device 50 under
        /// warehouse 12 whose MainParentID is 3 writes ParentID=12,MainParentID=3.
        /// </summary>
        private bool mbTransferWarehouseDevice(StockInfo oStockInfo) {
            int lWarehouseDevice;
            int lMainParentWarehouse;
            string strSql;
            int lParentWarehouseID;

            // The old source and old device are used only for a change whose new quantity is
            // exactly -1; every other call uses the new target and new device.
            if (oStockInfo.bChangeMovement && oStockInfo.cNewQuantity == decimal.MinusOne) {
                lParentWarehouseID = oStockInfo.lOldSourceWarehouseID;
                lWarehouseDevice = oStockInfo.lOldWarehouseDevice;
            } else {
                lParentWarehouseID = oStockInfo.lNewTargetWarehouseID;
                lWarehouseDevice = oStockInfo.lNewWarehouseDevice;
            }

            //Prüfen, ob ein Behälter angegeben wurde
            if (lWarehouseDevice ==  0) {
                oStockInfo.oClientInfo.oErrors.bAdd(6000, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagermittel konnte nicht gefunden werden."), Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }
            // A device may not be booked onto itself, whether as the new target or as the new
            // source warehouse.
            if (lWarehouseDevice ==  oStockInfo.lNewTargetWarehouseID || lWarehouseDevice ==  oStockInfo.lNewSourceWarehouseID) {
                oStockInfo.oClientInfo.oErrors.bAdd(6001, Dictionary.gsTranslate(oStockInfo.oClientInfo, "Ein Lagermittel kann nicht auf sich selbst gebucht werden."), Dictionary.gsTranslate(oStockInfo.oClientInfo, "Lagerautomat"), wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }


            lMainParentWarehouse = DataMethods.glGetDBValue(oStockInfo.oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + lParentWarehouseID.ToString(), 0, wfEnumDataSources.wfDataSourceData);
            if (lMainParentWarehouse ==  0) {
                lMainParentWarehouse = lParentWarehouseID;
            }

            strSql = "ParentID=" + lParentWarehouseID.ToString() + ",MainParentID=" + lMainParentWarehouse.ToString();
            DataMethods2.glDBUpdate(oStockInfo.oClientInfo, "tdWarehouses", strSql, "WarehouseID=" + lWarehouseDevice.ToString());

            return true;
        }

        /// <summary>
        /// Created on first use and kept for this instance, so every step of a movement run through
        /// one MovementMain uses the same helper.
        /// </summary>
        private MovementJourMain moMovementJourMain {
            get {
                if (moMovementJourMainInt == null) {
                    moMovementJourMainInt = new MovementJourMain();
                }
                return moMovementJourMainInt;
            }
        }

        private MovementWarehouse moMovementWarehouse {
            get {
                if (moMovementWarehouseInt == null) {
                    moMovementWarehouseInt = new MovementWarehouse();
                }
                return moMovementWarehouseInt;
            }
        }

        private StockMain moStockMain {
            get {
                if (moStockMainInt == null) {
                    moStockMainInt = new StockMain();
                }
                return moStockMainInt;
            }
        }

        private StockWarehouse moStockWarehouse {
            get {
                if (moStockWarehouseInt == null) {
                    moStockWarehouseInt = new StockWarehouse();
                }
                return moStockWarehouseInt;
            }
        }

    }

}
