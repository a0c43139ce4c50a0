/*
 * Closes a stock inventory as a batch server process and books the differences between counted and
 * system stock as stock movements. bOpenServerProcess reads the chosen inventory from the client
 * XML and checks it with msCheckComplete. It then finds or creates a stock session and stores all
 * parameters as XML in the general property "InventoryClose". bGetItemList, bOpenBatch and
 * bCloseServerProcess read that property back, and bOpenServerProcess must run first. For each
 * inventory position, bProcessItem builds session positions through mbAddPosition and
 * mbAddChangeNegativePosition and saves them. Errors are gathered per inventory in the client
 * value "Err_Inventory_<id>", and bCloseServerProcess reports and clears them, clears the
 * property, releases the lock and marks the inventory closed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using dorrador.Sys.Data;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Stock.StockSerialNumbers;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.Stock.StockLock;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockReservation;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Stock.StockInventory
{
    /// <summary>
    /// Schließt eine Inventur ab. (cwInventory)
    /// Erstellt ggf. noch eine Prüfung, ob die Inventur vollständig ist.
    /// </summary>
    public class InventoryClose : IServerProcess
    {
        #region Enums
        /// <summary>
        /// Values written into the MovementType property of each session position built here; the
        /// change-negative type is only used by mbAddChangeNegativePosition.
        /// </summary>
        private enum wfEnumInventoryMovementType
        {
            wfInventoryMovementTypeAdd = 10,
            wfInventoryMovementTypeRemove = 11,
            wfInventoryMovementTypeChangeNegative = 12
        }

        /// <summary>
        /// Read from tdInventory.Unit in bOpenServerProcess; the second value selects the stock
        /// unit, but only when the product has a non-empty stock unit (see msGetUnitQuantity).
        /// </summary>
        private enum wfEnumInventoryUnitType
        {
            wfInventoryUnitTypeBME = 1,
            wfInventoryUnitTypeLME = 2
        }
        #endregion

        #region Klassenvariablen (Member-Variablen)
        /// <summary>
        /// Backing field for the moStockSerialNumbers property, created on first access and dropped
        /// again by Class_Terminate_Renamed.
        /// </summary>
        private dorrador.BusinessTasks.Stock.StockSerialNumbers.SerialNumbers moStockSerialNumbersInt;
        #endregion

        #region Private Funktionen
        /// <summary>
        /// Runs six checks in a fixed order over the unlocked positions of one inventory and
        /// returns the first message that applies, or "" when none does. The order is: position
        /// count missing or not matching its variants, negative position count, variant count
        /// missing, negative variant count, serial count missing, negative serial count. Each hit
        /// builds the text from the matching position's warehouse and product number. Any exception
        /// is logged and turned into a fixed non-empty text, so the caller still refuses to
        /// continue.
        /// </summary>
        private string msCheckComplete(ClientInfo oClientinfo, int lInventoryID)
        {
            try
            {
                string[] sMsg = { "Sie haben noch nicht alle Inventurpositionen eingegeben.", "(Artikel: $2$, Lager: $1$)", "Sie haben eine unzulässige negative Menge eingegeben." };
                // Translated in place; the code below uses the entries by index (0 = not entered,
                // 1 = location suffix, 2 = negative), so the order must stay.
                Sys.Main.Dictionary.gbTranslateArray(oClientinfo, ref sMsg);


                string sSQLTables = "tdInventoryPos";
                string sSQLWhere = " InventoryID=" + lInventoryID.ToString();
                sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, "Locked=0");
                // Flags an unlocked position when its count is NULL, or when the product has
                // dimension rows and the position count differs from the sum of its variant counts
                // (NULL sum read as 0). Example: position count 10, variant counts 4 and 5, sum 9,
                // so the position is reported.
                sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, " (tdInventoryPos.BalanceCount is NULL  or  (tdInventoryPos.BalanceCount <> (select isnull(sum(tdInventoryPosVariant.BalanceCount),0)  from tdInventoryPosVariant  where tdInventoryPosVariant.PosID = tdInventoryPos.PosID) AND exists (select DimensionID from tdProductDimensions where tdProductDimensions.ProductID = tdInventoryPos.ProductID)) )");

                int lVarPosID;
                // A PosID of 0 is taken as "no row matched"; only a single PosID is looked up, so
                // only one offending position is named in the message.
                if ((lVarPosID = DataMethods.glGetDBValue(oClientinfo, "PosID", sSQLTables, sSQLWhere)) != 0)
                {
                    // Warehouse description and product number are fetched in separate lookups by
                    // PosID only to fill the message placeholders.
                    int lWarehouseID = DataMethods.glGetDBValue(oClientinfo, "WarehouseID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sWarehouseDesc = DataMethods.gsGetDBValue(oClientinfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                    int lVarProductID = DataMethods.glGetDBValue(oClientinfo, "ProductID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sVarProductNumber = DataMethods.gsGetDBValue(oClientinfo, "ProductNumber", "tdProducts", "ProductID=" + lVarProductID.ToString());
                    // $1$ becomes the warehouse description and $2$ the product number. Example:
                    // "… (Artikel: P-100, Lager: Main)".
                    return sMsg[0] + StringFunctions.Replace(StringFunctions.Replace(sMsg[1], "$1$", sWarehouseDesc, true), "$2$", sVarProductNumber, true);
                }

                sSQLTables = "tdInventoryPos";
                // Only reached when every position has a usable count; this reports a negative
                // position count with message index 2.
                sSQLWhere = " InventoryID=" + lInventoryID.ToString() + " AND BalanceCount < 0";
                sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, "Locked=0");

                if ((lVarPosID = DataMethods.glGetDBValue(oClientinfo, "PosID", sSQLTables, sSQLWhere)) != 0)
                {
                    int lWarehouseID = DataMethods.glGetDBValue(oClientinfo, "WarehouseID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sWarehouseDesc = DataMethods.gsGetDBValue(oClientinfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                    int lVarProductID = DataMethods.glGetDBValue(oClientinfo, "ProductID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sVarProductNumber = DataMethods.gsGetDBValue(oClientinfo, "ProductNumber", "tdProducts", "ProductID=" + lVarProductID.ToString());
                    return sMsg[2] + StringFunctions.Replace(StringFunctions.Replace(sMsg[1], "$1$", sWarehouseDesc, true), "$2$", sVarProductNumber, true);
                }

                sSQLTables = "tdInventoryPos inner join tdInventoryPosVariant on tdInventoryPos.PosID = tdInventoryPosVariant.PosID";
                // Variant rows whose count is still NULL are reported, but only for positions
                // whose own count is non-zero.
                sSQLWhere = " InventoryID=" + lInventoryID.ToString() + " AND tdInventoryPosVariant.BalanceCount is null and locked = 0 and tdInventoryPos.BalanceCount <> 0";

                if ((lVarPosID = DataMethods.glGetDBValue(oClientinfo, "tdInventoryPos.PosID", sSQLTables, sSQLWhere)) != 0)
                {
                    int lWarehouseID = DataMethods.glGetDBValue(oClientinfo, "WarehouseID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sWarehouseDesc = DataMethods.gsGetDBValue(oClientinfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                    int lVarProductID = DataMethods.glGetDBValue(oClientinfo, "ProductID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sVarProductNumber = DataMethods.gsGetDBValue(oClientinfo, "ProductNumber", "tdProducts", "ProductID=" + lVarProductID.ToString());
                    return sMsg[0] + StringFunctions.Replace(StringFunctions.Replace(sMsg[1], "$1$", sWarehouseDesc, true), "$2$", sVarProductNumber, true);
                }

                sSQLTables = "tdInventoryPos inner join tdInventoryPosVariant on tdInventoryPos.PosID = tdInventoryPosVariant.PosID";
                // Reports the first variant row with a negative count, again with the
                // negative-quantity message.
                sSQLWhere = " InventoryID=" + lInventoryID.ToString() + " AND tdInventoryPosVariant.BalanceCount < 0 and locked = 0";

                if ((lVarPosID = DataMethods.glGetDBValue(oClientinfo, "tdInventoryPos.PosID", sSQLTables, sSQLWhere)) != 0)
                {
                    int lWarehouseID = DataMethods.glGetDBValue(oClientinfo, "WarehouseID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sWarehouseDesc = DataMethods.gsGetDBValue(oClientinfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                    int lVarProductID = DataMethods.glGetDBValue(oClientinfo, "ProductID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sVarProductNumber = DataMethods.gsGetDBValue(oClientinfo, "ProductNumber", "tdProducts", "ProductID=" + lVarProductID.ToString());
                    return sMsg[2] + StringFunctions.Replace(StringFunctions.Replace(sMsg[1], "$1$", sWarehouseDesc, true), "$2$", sVarProductNumber, true);
                }

                sSQLTables = "tdInventoryPos ";
                sSQLTables = sSQLTables + " inner join tdInventoryPosVariant on tdInventoryPos.PosID = tdInventoryPosVariant.PosID";
                // Serial rows are matched on both PosID and PosVariantID, so each serial row
                // belongs to exactly one variant row of the position.
                sSQLTables = sSQLTables + " inner join tdInventoryPosSerialNumbers on tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID and tdInventoryPosVariant.PosVariantID = tdInventoryPosSerialNumbers.PosVariantID";
                // Reports serial numbers whose count has not been entered yet.
                sSQLWhere = " InventoryID=" + lInventoryID.ToString() + " AND tdInventoryPosSerialNumbers.BalanceCount is null and locked = 0";

                if ((lVarPosID = DataMethods.glGetDBValue(oClientinfo, "tdInventoryPos.PosID", sSQLTables, sSQLWhere)) != 0)
                {
                    int lWarehouseID = DataMethods.glGetDBValue(oClientinfo, "WarehouseID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sWarehouseDesc = DataMethods.gsGetDBValue(oClientinfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                    int lVarProductID = DataMethods.glGetDBValue(oClientinfo, "ProductID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sVarProductNumber = DataMethods.gsGetDBValue(oClientinfo, "ProductNumber", "tdProducts", "ProductID=" + lVarProductID.ToString());
                    return sMsg[0] + StringFunctions.Replace(StringFunctions.Replace(sMsg[1], "$1$", sWarehouseDesc, true), "$2$", sVarProductNumber, true);
                }

                sSQLTables = "tdInventoryPos ";
                sSQLTables = sSQLTables + " inner join tdInventoryPosVariant on tdInventoryPos.PosID = tdInventoryPosVariant.PosID";
                sSQLTables = sSQLTables + " inner join tdInventoryPosSerialNumbers on tdInventoryPosVariant.PosID = tdInventoryPosSerialNumbers.PosID and tdInventoryPosVariant.PosVariantID = tdInventoryPosSerialNumbers.PosVariantID";
                // Last check: a negative count on a serial row; after this the inventory counts as
                // complete.
                sSQLWhere = " InventoryID=" + lInventoryID.ToString() + " AND tdInventoryPosSerialNumbers.BalanceCount < 0 and locked = 0";

                if ((lVarPosID = DataMethods.glGetDBValue(oClientinfo, "tdInventoryPos.PosID", sSQLTables, sSQLWhere)) != 0)
                {
                    int lWarehouseID = DataMethods.glGetDBValue(oClientinfo, "WarehouseID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sWarehouseDesc = DataMethods.gsGetDBValue(oClientinfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString());
                    int lVarProductID = DataMethods.glGetDBValue(oClientinfo, "ProductID", "tdInventoryPos", "PosID=" + lVarPosID.ToString());
                    string sVarProductNumber = DataMethods.gsGetDBValue(oClientinfo, "ProductNumber", "tdProducts", "ProductID=" + lVarProductID.ToString());
                    return sMsg[2] + StringFunctions.Replace(StringFunctions.Replace(sMsg[1], "$1$", sWarehouseDesc, true), "$2$", sVarProductNumber, true);
                }

                // An empty result means all checks passed; bOpenServerProcess treats any trimmed
                // non-empty text as a failure.
                return "";
            }
            catch (Exception err)
            {
                oClientinfo.LogSysEvent("Fehler bei msCheckComplete:" + err.Message);
                // Non-empty on purpose so that an error inside the checks blocks the close like a
                // failed check would.
                return "Fehler bei msCheckComplete";
            }
        }

        /// <summary>
        /// Entfernt die Sperre der Inventurdaten nach der Verarbeitung.
        /// </summary>
        /// <param name="oClientinfo"></param>
        /// <param name="lInventoryID"></param>
        /// <returns></returns>
        private string msDeleteStockLock(ClientInfo oClientinfo, int lInventoryID)
        {
            try
            {
                // Releases the stock lock held under this inventory ID with the lock type
                // "Inventory".
                StockLock.StockLock.gbResetLock(oClientinfo, lInventoryID, "Inventory");

                return "";
            }
            catch (Exception err)
            {
                oClientinfo.LogSysEvent("Fehler bei msDeleteStockLock:" + err.Message);
                // A non-empty result is appended to ErrMessage by bCloseServerProcess and
                // registered as an error.
                return "Fehler bei msDeleteStockLock:";
            }
        }

        /// <summary>
        /// Builds an unsaved batch session for the inventory; bOpenServerProcess saves it and reads
        /// back the SessionID the save assigns.
        /// </summary>
        private StockSession moGetNewSession(ClientInfo oClientinfo, int lInventoryID)
        {
            StockSession oSession = new StockSession();
            string sInventoryDesc = DataMethods.gsGetDBValue(oClientinfo, "InventoryDesc", "tdInventory", "InventoryID=" + lInventoryID.ToString());

            // The description is the translated prefix plus the inventory description, cut to the
            // first 50 characters.
            oSession.oProperties.set_Prop("SessionDesc", StringFunctions.Left(Dictionary.gsTranslate(oClientinfo, "Inventur:") + sInventoryDesc, 50));
            // Batch mode is set on the session and again on every position built by mbAddPosition
            // and mbAddChangeNegativePosition.
            oSession.oProperties.set_Prop("ProcessMode", StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessModeBatch);
            oSession.oProperties.set_Prop("UserName", oClientinfo.oClientProperties.sCurrentUser);
            oSession.oProperties.set_Prop("EditDate", System.DateTime.Now);
            oSession.oProperties.set_Prop("MovementDate", System.DateTime.Now);
            // The header type is fixed to Add; each position carries its own MovementType, which
            // may be Remove or change-negative.
            oSession.oProperties.set_Prop("MovementType", wfEnumInventoryMovementType.wfInventoryMovementTypeAdd);
            oSession.oProperties.set_Prop("ReadOnly", true);

            return oSession;
        }

        /// <summary>
        /// Loads an existing session by ID and returns null when its properties cannot be
        /// initialised; bOpenBatch relies on that null to fail the batch start.
        /// </summary>
        private StockSession moGetSession(ClientInfo oClientinfo, int lSessionID)
        {
            StockSession oSession = new StockSession();

            if (!oSession.bInitSessionProperties(oClientinfo, lSessionID))
                return null;
            return oSession;
        }

        /// <summary>
        /// Adds one stock movement position for an inventory position, plus a second opposite
        /// position for variant products when the variant sum differs from the given quantity.
        /// Fixed-unit products use cQuantity as the quantity. Products with dimension rows use the
        /// sum of positive variant quantities from msGetProductInfo. The price is converted to the
        /// movement unit when that unit is not the base unit. Positions with zero quantity are not
        /// added. Returns true in every path.
        /// </summary>
        private bool mbAddPosition(ClientInfo oClientinfo, StockSession oSession, wfEnumInventoryMovementType lType, bool bDifference, int lProductID, string sUnit, decimal cQuantity, decimal cPrice, int lWarehouseID, int lPosID, wfEnumInventoryUnitType lUnitType, int lCountMode, Recordset rsStockInfo)
        {
            StockSessionPos oSessPos;
            string sProductInfo;
            decimal cVarQuantity = 0;
            decimal cQuantityFinal;
            // The base unit is compared with sUnit below to decide whether a price conversion is
            // needed.
            var sUnitBME = DataMethods.gsGetDBValue(oClientinfo, "BaseUnit", "tdProducts", "ProductID=" + lProductID.ToString());
            decimal cFaktor = 0;
            bool bIsTarget = false;
            // Keeps the unconverted price so the second position converts from the original value
            // and not from the already converted cPrice.
            decimal cPriceBase = cPrice;

            oSessPos = new StockSessionPos();
            var oSessProps = oSessPos.oProperties;
            oSessProps.set_Prop("EditDate", System.DateTime.Now);
            oSessProps.set_Prop("MovementDate", System.DateTime.Now);
            oSessProps.set_Prop("MovementType", lType);
            oSessProps.set_Prop("ProductID", lProductID);

            // cVarQuantity starts at 0 and comes back as the sum of the quantities written into
            // the variant XML; for fixed-unit products it is ignored.
            sProductInfo = msGetProductInfo(oClientinfo, lType, bDifference, lPosID, lProductID, ref cVarQuantity, lCountMode);

            oSessProps.set_Prop("ProductInfo", sProductInfo);
            // Variante => Menge wird anders errechnet
            bool bIsFixedUnit = DataMethods.glGetDBCount(oClientinfo, "tdProductDimensions", "ProductID=" + lProductID.ToString()) == 0;

            // For variant products the booked quantity is the variant sum, not cQuantity. Example:
            // cQuantity 10 with variant quantities 4 and 5 gives cQuantityFinal 9.
            if (!bIsFixedUnit)
                cQuantityFinal = cVarQuantity;
            else
                cQuantityFinal = cQuantity;

            // Conversion only happens when the movement unit is not the base unit; otherwise the
            // price stays the base-unit price.
            if (sUnit != sUnitBME) // Preis umrechnen
            {
                // bIsTarget is false before the call; the conversion call sets the factor and the
                // direction used below.
                ProductUnit.gbGetUnitConversion(oClientinfo, lProductID, ref cFaktor, ref bIsTarget, sUnitBME, sUnit, sUnitBME);

                if (bIsTarget)
                {
                    // A factor of 0 is replaced by 1 only on the division path, to avoid a
                    // division by zero.
                    if (cFaktor == 0)
                        cFaktor = 1;

                    // Example: price 12 and factor 12 with bIsTarget true gives 1; with bIsTarget
                    // false the else branch gives 144.
                    cPrice = cPrice / cFaktor;
                }
                else
                {
                    cPrice = cPrice * cFaktor;
                }


            }
            // This Quantity value is also what the zero test further down reads back.
            oSessProps.set_Prop("Quantity", cQuantityFinal);
            oSessProps.set_Prop("Unit", sUnit);
            oSessProps.set_Prop("Price", cPrice);
            oSessProps.set_Prop("ProcessMode", StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessModeBatch);
            // Remove movements take the stock from the warehouse as source; Add and any other type
            // book into it as target.
            if (lType == wfEnumInventoryMovementType.wfInventoryMovementTypeRemove)
                oSessProps.set_Prop("SourceWarehouseID", lWarehouseID);
            else
                oSessProps.set_Prop("TargetWarehouseID", lWarehouseID);
            oSessProps.set_Prop("PosState", StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved);
            // Every position built here carries SetNegative -1, the same value used by
            // mbAddChangeNegativePosition.
            oSessProps.set_Prop("SetNegative", -1);
            // The PosID stored with ReferenceEntity "InventoryPos" is what bProcessItem searches
            // for to skip positions that were already booked, so both values must stay in step
            // with that check.
            oSessProps.set_Prop("ReferenceInfo", lPosID);
            oSessProps.set_Prop("ReferenceEntity", "InventoryPos");

            // Copies every column whose name starts with the 9 characters "StockInfo" from the
            // position recordset onto the movement; bProcessItem selects ip.* so these columns
            // come from tdInventoryPos.
            foreach (Field oField in rsStockInfo.Fields)
            {
                if (StringFunctions.Left(oField.Name, 9) == "StockInfo")
                {
                    oSessProps.set_Prop(oField.Name, oField.sValue);
                }

            }

            // Zero-quantity positions are dropped, for example a variant product whose variants
            // produced no positive quantity.
            if (oSessPos.oProperties["Quantity", 0.0m] != decimal.Zero)
                oSession.oSessionPositions.bAdd(oSessPos);

            oSessPos = null;

            // Only variant products whose variant sum differs from the passed quantity get a
            // correcting second position. Example: system 10, variant sum 9, so a second position
            // with the opposite type is built for the variant quantities of the next count mode.
            if (!bIsFixedUnit && cQuantityFinal != cQuantity)
            {
                oSessPos = new StockSessionPos();
                cVarQuantity = 0;
                var oSessProps1 = oSessPos.oProperties;
                oSessProps1.set_Prop("EditDate", System.DateTime.Now);
                oSessProps1.set_Prop("MovementDate", System.DateTime.Now);

                // The second position books in the opposite direction of the first.
                if (lType == wfEnumInventoryMovementType.wfInventoryMovementTypeAdd)
                    lType = wfEnumInventoryMovementType.wfInventoryMovementTypeRemove;
                else
                    lType = wfEnumInventoryMovementType.wfInventoryMovementTypeAdd;
                oSessProps1.set_Prop("MovementType", lType);
                oSessProps1.set_Prop("ProductID", lProductID);

                // The count mode is shifted by 2, so mode 1 (system variants) becomes 3, mode 2
                // (counted variants) becomes 4, and mode 0 becomes 2 (counted variants).
                // cVarQuantity was reset to 0 above so the sum starts fresh.
                sProductInfo = msGetProductInfo(oClientinfo, lType, bDifference, lPosID, lProductID, ref cVarQuantity, 2 + lCountMode);

                oSessProps1.set_Prop("ProductInfo", sProductInfo);

                cQuantityFinal = cVarQuantity;
                // The conversion flag is forced to true before the call, and the incoming base
                // price is converted again in the direction the conversion reports.
                if (sUnit != sUnitBME) // Preis umrechnen
                {
                    bool bTarget = true;
                    ProductUnit.gbGetUnitConversion(oClientinfo, lProductID, ref cFaktor, ref bTarget, sUnitBME, sUnit, sUnitBME);
                    // Converts from cPriceBase rather than cPrice, so the first position's
                    // conversion is not applied twice.
                    cPrice = bTarget ? cPriceBase / (cFaktor == 0 ? 1 : cFaktor) : cPriceBase * cFaktor;

                }
                oSessProps1.set_Prop("Quantity", cQuantityFinal);
                oSessProps1.set_Prop("Unit", sUnit);
                oSessProps1.set_Prop("Price", cPrice);
                oSessProps1.set_Prop("ProcessMode", StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessModeBatch);
                if (lType == wfEnumInventoryMovementType.wfInventoryMovementTypeRemove)
                    oSessProps1.set_Prop("SourceWarehouseID", lWarehouseID);
                else
                    oSessProps1.set_Prop("TargetWarehouseID", lWarehouseID);
                oSessProps1.set_Prop("PosState", StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved);
                oSessProps1.set_Prop("SetNegative", -1);
                oSessProps1.set_Prop("ReferenceInfo", lPosID);
                oSessProps1.set_Prop("ReferenceEntity", "InventoryPos");
                foreach (Field oField in rsStockInfo.Fields)
                {
                    if (StringFunctions.Left(oField.Name, 9) == "StockInfo")
                    {
                        oSessProps1.set_Prop(oField.Name, oField.sValue);
                    }

                }

                if (oSessPos.oProperties["Quantity", 0.0m] != decimal.Zero)
                    oSession.oSessionPositions.bAdd(oSessPos);
                oSessPos = null;
            }



            // Callers check this result, but no path shown here returns false.
            return true;
        }

        /// <summary>
        /// Adds change-negative movements with quantity 0 and the warehouse as source, for the
        /// stock movement logic to act on negative balances. Fixed-unit products get one position.
        /// Variant products get one position per VariantID found in stock, and only from the
        /// inventory position with the highest PosID for that product and warehouse. Unlike
        /// mbAddPosition, these positions are added even though their quantity is 0. Returns true
        /// in every path.
        /// </summary>
        private bool mbAddChangeNegativePosition(ClientInfo oClientinfo, StockSession oSession, int lProductID, int lWarehouseID, int lPosID, int lInventoryID)
        {
            StockSessionPos oSessPos;
            string sProductInfo = "";
            Recordset rsVariants;
            VariantInfo oVariantInfo;
            VariantInfoPos oVariantInfoPos;

            // No dimension rows means a fixed-unit product, so a single position without variant
            // info is enough.
            if (DataMethods.glGetDBCount(oClientinfo, "tdProductDimensions", "ProductID=" + lProductID.ToString()) == 0)
            {
                oSessPos = new StockSessionPos();
                var oSessProps = oSessPos.oProperties;
                oSessProps.set_Prop("EditDate", System.DateTime.Now);
                oSessProps.set_Prop("MovementDate", System.DateTime.Now);
                oSessProps.set_Prop("MovementType", wfEnumInventoryMovementType.wfInventoryMovementTypeChangeNegative);
                oSessProps.set_Prop("ProductID", lProductID);
                oSessProps.set_Prop("ProductInfo", "");
                oSessProps.set_Prop("Quantity", 0);
                oSessProps.set_Prop("Unit", "");
                oSessProps.set_Prop("Price", 0);
                oSessProps.set_Prop("ProcessMode", StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessModeBatch);
                oSessProps.set_Prop("SourceWarehouseID", lWarehouseID);
                oSessProps.set_Prop("PosState", StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved);
                oSessProps.set_Prop("SetNegative", -1);
                oSessProps.set_Prop("ReferenceInfo", lPosID);
                oSessProps.set_Prop("ReferenceEntity", "InventoryPos");
                oSession.oSessionPositions.bAdd(oSessPos);

                oSessPos = null;
            }
            else
            {
                // Parameterised values for the existence check below.
                var oParams = new QueryParams();
                oParams.AddParam("InventoryID", lInventoryID);
                oParams.AddParam("PosID", lPosID);
                oParams.AddParam("ProductID", lProductID);
                oParams.AddParam("WarehouseID", lWarehouseID);

                // If a later position for the same product and warehouse exists in this inventory,
                // nothing is added here. This way only the last such position adds the per-variant
                // positions, instead of each one adding them again.
                if (DataMethods.gbDBExistsPQ(oClientinfo, "PosID", "tdInventoryPos", "InventoryID=@InventoryID AND ProductID=@ProductID AND WarehouseID=@WarehouseID  AND PosID>@PosID", oParams))
                    return true;

                // Variant IDs come from tdStockMain joined to tdStockWarehouses; the filter is on
                // ProductID only.
                rsVariants = DataMethods.grsGetDBRecordset(oClientinfo, "VariantID", "tdStockMain inner join tdStockWarehouses on tdStockMain.StockMainID = tdStockWarehouses.StockMainID ", "ProductID=" + lProductID.ToString(), "VariantId", "VariantID");

                while (!rsVariants.EOF)
                {
                    // Each variant gets its own VariantInfo holding just that VariantID,
                    // serialized to XML as the position's ProductInfo.
                    oVariantInfo = new VariantInfo();
                    oVariantInfoPos = new VariantInfoPos();
                    oVariantInfoPos.lVariantID = rsVariants.get_Item("VariantID").lValue;
                    oVariantInfo.VariantPositions.Add(oVariantInfoPos);


                    sProductInfo = oVariantInfo.sXML(false);

                    oSessPos = new StockSessionPos();
                    var oSessProps = oSessPos.oProperties;
                    oSessProps.set_Prop("EditDate", System.DateTime.Now);
                    oSessProps.set_Prop("MovementDate", System.DateTime.Now);
                    oSessProps.set_Prop("MovementType", wfEnumInventoryMovementType.wfInventoryMovementTypeChangeNegative);
                    oSessProps.set_Prop("ProductID", lProductID);
                    oSessProps.set_Prop("ProductInfo", sProductInfo);
                    oSessProps.set_Prop("Quantity", 0);
                    oSessProps.set_Prop("Unit", "");
                    oSessProps.set_Prop("Price", 0);
                    oSessProps.set_Prop("ProcessMode", StockMovement.PublicEnums.wfEnumStockProcessModes.wfStockProcessModeBatch);
                    oSessProps.set_Prop("SourceWarehouseID", lWarehouseID);
                    oSessProps.set_Prop("PosState", StockMovement.PublicEnums.wfEnumStockPosStates.wfStockPosStateSaved);
                    oSessProps.set_Prop("SetNegative", -1);
                    oSessProps.set_Prop("ReferenceInfo", lPosID);
                    oSessProps.set_Prop("ReferenceEntity", "InventoryPos");
                    // Added without a quantity test, so one zero-quantity position exists per
                    // variant row read.
                    oSession.oSessionPositions.bAdd(oSessPos);

                    oSessPos = null;
                    rsVariants.MoveNext();
                }
            }
            return true;
        }

        /// <summary>
        /// Passes the quantity through unchanged and only picks the movement unit. A non-empty
        /// sUnitTarget wins. Otherwise the stock unit is used when the unit type selects it and the
        /// stock unit is set; in every other case the base unit is used.
        /// </summary>
        private void mConvertUnit(ClientInfo oClientinfo, wfEnumInventoryUnitType lUnitType, int lProductID, decimal cQuantityBME, string sUnitBME, string sUnitLME, string sUnitTarget, ref decimal cQuantityMovement, ref string sUnitMovement)
        {
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUnitTarget))
            {
                if (lUnitType == wfEnumInventoryUnitType.wfInventoryUnitTypeLME && Sys.Data.Extensions.bIsNotNullOrEmpty(sUnitLME))
                {
                    cQuantityMovement = cQuantityBME;
                    sUnitMovement = sUnitLME;
                }
                else
                {
                    cQuantityMovement = cQuantityBME;
                    sUnitMovement = sUnitBME;
                }
            }
            else
            {
                cQuantityMovement = cQuantityBME;
                sUnitMovement = sUnitTarget;
            }
        }

        /// <summary>
        /// Picks the unit in which quantities are booked. A non-empty inventory unit wins;
        /// otherwise the stock unit is used for the second unit type when it is set, else the base
        /// unit. Example: inventory unit "", unit type 2, stock unit "BOX" gives "BOX"; with an
        /// empty stock unit it gives the base unit.
        /// </summary>
        private string msGetUnitQuantity(ClientInfo oClientinfo, wfEnumInventoryUnitType lUnitType, string sUnitBME, string sUnitLME, string sUnitInventory)
        {
            if (Sys.Data.Extensions.bIsNullOrEmpty(sUnitInventory))
            {
                if (lUnitType == wfEnumInventoryUnitType.wfInventoryUnitTypeLME && Sys.Data.Extensions.bIsNotNullOrEmpty(sUnitLME))
                    return sUnitLME;
                else
                    return sUnitBME;
            }
            else
                return sUnitInventory;
        }

        /// <summary>
        /// Builds the ProductInfo XML of a variant product: a Configs root with DividingExpected
        /// -1, one Variant element per variant row whose computed quantity is positive, and the
        /// running total in QuantitySelected. For non-serial products the quantity comes from the
        /// variant balances chosen by lCountMode or from the count/system difference. For serial
        /// products it is the number of matching serial rows. The total is added to the incoming
        /// cQuantitySelected and written back through it.
        /// </summary>
        private string msGetProductInfo(ClientInfo oClientinfo, wfEnumInventoryMovementType lType, bool bDifference, int lPosID, int lProductID, ref decimal cQuantitySelected, int lCountMode)
        {
            Recordset rsPositions;
            string sSQL = "";
            FastString oSB;
            decimal cQuantity;
            bool bSerial;
            string sIdentGroups;
            int lIdents;
            string sBalanceField = "";
            // Works on a copy and writes it back only at the end, so the caller's value changes
            // only when the XML is finished.
            var cQuantitySelectedx = cQuantitySelected;

            oSB = new FastString();

            // Modes 1 and 3 read the variant system balance, modes 2 and 4 the counted balance.
            // Any other mode leaves the field empty; it is then only safe together with
            // bDifference true, where the field is not read.
            switch (lCountMode)
            {
                case 1:
                case 3:
                    sBalanceField = "BalanceSystemVariant";
                    break;
                case 2:
                case 4:
                    sBalanceField = "BalanceCountVariant";
                    break;
            }

            // The product counts as serial-numbered when any of its dimensions has a type with
            // IsSerialNumber -1.
            bSerial = DataMethods.gbDBExists(oClientinfo, "DimensionTypeID", "tdProductDimensions as pd INNER JOIN tdDimensions as d on pd.DimensionID=d.DimensionID  INNER JOIN tdDimensionTypes as dt on d.DimensionType=dt.DimensionTypeID AND IsSerialNumber=-1", "ProductID=" + lProductID.ToString());

            // The difference filter on variant rows is applied only to non-serial products; serial
            // products filter their rows in mbGetSerialNumbers instead.
            if (!bSerial)
            {
                if (lType == wfEnumInventoryMovementType.wfInventoryMovementTypeAdd)
                {
                    if (bDifference)
                        sSQL = " AND pv.BalanceCount > pv.BalanceSystem";
                }
                else
                {
                    if (bDifference)
                        sSQL = " AND pv.BalanceCount < pv.BalanceSystem";
                }
            }
            // Variant rows ordered by VariantID; a missing variant description becomes '' so the
            // XML never receives NULL.
            rsPositions = DataMethods.grsGetDBRecordset(oClientinfo, "pv.PosID as PosID, pv.PosVariantID as PosVariantID, pv.VariantID, pv.BalanceSystem as BalanceSystemVariant, pv.BalanceCount as BalanceCountVariant,  isnull(VariantDesc,'') as VariantDesc", "tdInventoryPosVariant as pv left JOIN tdProductVariants ON tdProductVariants.VariantID=pv.VariantID ", "pv.PosID=" + lPosID.ToString() + sSQL, "", "pv.VariantID");

            oSB.bAppend("<Configs>");
            oSB.bAppend("<DividingExpected>");
            oSB.bAppend("-1");
            oSB.bAppend("</DividingExpected>");

            while (!rsPositions.EOF)
            {
                if (!bSerial)
                {
                    if (lType == wfEnumInventoryMovementType.wfInventoryMovementTypeAdd)
                    {
                        if (bDifference)
                            cQuantity = rsPositions.get_Fields("BalanceCountVariant").cValue - rsPositions.get_Fields("BalanceSystemVariant").cValue;
                        else
                            cQuantity = rsPositions.get_Fields(sBalanceField).cValue;
                    }
                    else
                    {
                        if (bDifference)
                            cQuantity = rsPositions.get_Fields("BalanceSystemVariant").cValue - rsPositions.get_Fields("BalanceCountVariant").cValue;
                        else
                            cQuantity = rsPositions.get_Fields(sBalanceField).cValue;
                    }
                    sIdentGroups = "";
                }
                else
                {
                    sIdentGroups = "";
                    lIdents = 0;
                    // For serial products the quantity is the number of ident groups found, not
                    // the stored balance.
                    if (!mbGetSerialNumbers(oClientinfo, lType, bDifference, lPosID, rsPositions.get_Fields("PosVariantID").lValue, out sIdentGroups, out lIdents))
                    {
                        return "";
                    }
                    else
                    {
                        cQuantity = lIdents;
                    }
                }


                // In the system-balance modes an Add books a negative system balance back in, so
                // the sign is flipped. Example: system balance -3 becomes 3 and is written; a
                // positive system balance becomes negative and is skipped.
                if ((lCountMode == 3 || lCountMode == 1) && lType == wfEnumInventoryMovementType.wfInventoryMovementTypeAdd)
                    cQuantity = -1 * cQuantity;

                // Zero and negative quantities are left out of both the XML and the total.
                if (cQuantity > 0)
                {
                    oSB.bAppend("<Variant>");
                    oSB.bAppend("<Quantity>");
                    // Convert.ToString formats the decimal with the current culture, so the
                    // decimal separator in the XML follows it.
                    oSB.bAppend(System.Convert.ToString(cQuantity));
                    oSB.bAppend("</Quantity>");
                    oSB.bAppend("<VariantID>");
                    oSB.bAppend(rsPositions.get_Fields("VariantID").sValue);
                    oSB.bAppend("</VariantID>");
                    oSB.bAppend("<VariantDesc>");
                    // Only the description is XML-encoded; the ident group list is appended as
                    // read.
                    oSB.bAppend(XmlFunctions.gsXMLEncode(rsPositions.get_Fields("VariantDesc").sValue));
                    oSB.bAppend("</VariantDesc>");
                    oSB.bAppend("<IdentGroups>");
                    oSB.bAppend(sIdentGroups);
                    oSB.bAppend("</IdentGroups>");
                    oSB.bAppend("</Variant>");

                    cQuantitySelectedx = cQuantitySelectedx + cQuantity;
                }
                rsPositions.MoveNext();
            }

            oSB.bAppend("<QuantitySelected>");
            oSB.bAppend(System.Convert.ToString(cQuantitySelectedx));
            oSB.bAppend("</QuantitySelected>");

            oSB.bAppend("</Configs>");
            cQuantitySelected = cQuantitySelectedx;
            return oSB.sString;
        }

        /// <summary>
        /// Collects the ident groups of one variant row of a position as a semicolon-separated list
        /// and returns their count. For Add it takes counted rows (BalanceCount 1), and with
        /// bDifference only those the system did not have. For Remove it takes system rows
        /// (BalanceSystem 1), and with bDifference only those not counted. Example: three matching
        /// rows give "g1;g2;g3" and 3. Returns true in every path.
        /// </summary>
        private bool mbGetSerialNumbers(ClientInfo oClientinfo, wfEnumInventoryMovementType lType, bool bDifference, int lPosID, int lVariantPosID, out string sIdentGroups, out int lIdents)
        {
            Recordset rsSerialNumbers;
            string sSQL;
            FastString oIdentGroups;
            int lCurrentIdents = 0;
            int lCurrentIdentsx = lCurrentIdents;

            oIdentGroups = new FastString();

            sSQL = "SELECT IdentGroup from tdInventoryPosSerialNumbers";
            sSQL = sSQL + " WHERE PosID = " + lPosID.ToString();
            sSQL = sSQL + " AND PosVariantID= " + lVariantPosID.ToString();

            if (lType == wfEnumInventoryMovementType.wfInventoryMovementTypeAdd)
            {
                sSQL = sSQL + " AND BalanceCount = 1";
                if (bDifference)
                    sSQL = sSQL + " AND BalanceSystem = 0";
            }
            else
            {
                sSQL = sSQL + " AND BalanceSystem = 1";
                if (bDifference)
                    sSQL = sSQL + " AND BalanceCount = 0";
            }

            rsSerialNumbers = DataMethods.grsGetDBRecordsetDirect(oClientinfo, sSQL);

            while (!rsSerialNumbers.EOF)
            {
                // A separator is added only once the list holds non-blank text, so the list never
                // starts with ";".
                if (StringFunctions.Trim(oIdentGroups.sString) != "")
                    oIdentGroups.bAppend(";");

                oIdentGroups.bAppend(rsSerialNumbers.get_Fields("IdentGroup").sValue);
                lCurrentIdentsx++;
                rsSerialNumbers.MoveNext();
            }

            lIdents = lCurrentIdentsx;
            sIdentGroups = oIdentGroups.sString;
            // The caller's failure branch depends on this result, but no path shown here returns
            // false.
            return true;
        }

        /// <summary>
        /// Keeps only letters, digits and underscores so the valuation name can be placed as a
        /// column name inside the SELECT text; null becomes "". Example: "Average Stock-Price"
        /// becomes "AverageStockPrice".
        /// </summary>
        private static string msSqlColumnName(string sName)
        {
            StringBuilder oName = new StringBuilder();
            foreach (char cChar in sName ?? "")
            {
                if (char.IsLetterOrDigit(cChar) || cChar == '_')
                    oName.Append(cChar);
            }
            return oName.ToString();
        }
        #endregion

        #region IServerProcess Members
        /// <summary>
        /// Beendet den Batch-Modus
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {


            // Nothing is done at batch end; the per-item work already saved its session.
            return true;
        }

        /// <summary>
        /// Beendet den Serverprozess und schließt die Inventur ab.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="bCancel"></param>
        /// <returns></returns>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            // Only the second message is used in this method.
            string[] sMsg = { "Sie haben keine Inventur gewählt", "Inventur konnte nicht endgültig abgeschlossen werden." };
            Dictionary.gbTranslateArray(oClientInfo, ref sMsg);
            string sErrors = "";

            DynamicObject oParams = new DynamicObject();

            // The parameters stored by bOpenServerProcess are read and then cleared, so later
            // calls no longer find them.
            string sInitParams = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InventoryClose");
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "InventoryClose", "");

            DynamicObjectTools.gbInit(oParams, sInitParams);

            int lInventoryID = oParams.get_lProp("InventoryID", 0);
            string sValuation = oParams.get_sProp("Valuation", "");
            bool lRemoveNegative = oParams.get_bProp("RemoveNegativeStock", false);
            wfEnumInventoryUnitType lUnitType = (wfEnumInventoryUnitType)oParams.get_lProp("UnitType", 0);
            bool bDelUnUsed = oParams.get_bProp("DeleteUnUsed", false);


            // Errors that bProcessItem collected for this inventory are surfaced first, and the
            // client value is cleared right after.
            oParams.set_Prop("ErrMessage", Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), ""));
            if (StringFunctions.Trim(oParams.get_sProp("ErrMessage", "")) != "")
                oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);


            Sys.Data.ClientValues.gbClearClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString());


            // "alte" Sperre entfernen
            sErrors = msDeleteStockLock(oClientInfo, lInventoryID);
            // A lock error is appended to what is already in ErrMessage rather than replacing it.
            if (StringFunctions.Trim(sErrors) != "")
            {
                oParams.set_Prop("ErrMessage", oParams.get_sProp("ErrMessage", "") + StringFunctions.vbCrLf() + sErrors);
                oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
            }


            // Besonderheiten bei dieser Inventur
            string sSQL = "IsClosed=-1,CloseUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ",CloseDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
            // The inventory is marked closed with the current user and time even when errors were
            // collected above. Anything other than exactly one updated row adds the "could not be
            // closed" message.
            if (DataMethods2.glDBUpdate(oClientInfo, "tdInventory", sSQL, "InventoryID=" + lInventoryID.ToString()) != 1)
            {
                oParams.set_Prop("ErrMessage", oParams.get_sProp("ErrMessage", "") + StringFunctions.vbCrLf() + sMsg[1]);
                oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
            }
            // Reservierungen mit BME = 0 schließen
            if (!ReservationInventory.gbSetAssignAfterInventory(oClientInfo, lInventoryID))
            {
                // This failure replaces ErrMessage with the current error text and returns at
                // once, so the after-event below is not raised.
                oParams.set_Prop("ErrMessage", oClientInfo.oErrors.sErrText());
                oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
            }

            // The after-event is raised only when no error text of any earlier step is left.
            if (StringFunctions.Trim(oParams.get_sProp("ErrMessage", "")) == "")
            {
                SysEvents.gbRaiseAfterEvent(oClientInfo, "StockInventory", "Close", DataTypeFunctions.gsCStr(lInventoryID));
                return true;
            }
            else
                return false;


        }

        /// <summary>
        /// Gibt Items mit jeweils einer ID zurück, die im Batch-Modus verarbeitet werden können
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sItemList"></param>
        /// <returns></returns>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            // Returns the PosIDs to process as a semicolon-separated list, read from the
            // parameters bOpenServerProcess stored.
            int lInventoryID;
            string sValuation;
            bool lRemoveNegative;
            wfEnumInventoryUnitType lUnitType;
            bool bDelUnUsed;
            DynamicObject oParams;

            FastString oSB = new FastString();

            oParams = new DynamicObject();

            string sInitParams = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InventoryClose");
            DynamicObjectTools.gbInit(oParams, sInitParams);

            lInventoryID = oParams.get_lProp("InventoryID", 0);
            sValuation = oParams.get_sProp("Valuation", "");
            lRemoveNegative = oParams.get_bProp("RemoveNegativeStock", false);
            lUnitType = (wfEnumInventoryUnitType)oParams.get_lProp("UnitType", 0);
            bDelUnUsed = oParams.get_bProp("DeleteUnUsed", false);



            // Several columns are selected, but only PosID is read from the result below.
            var sSQLFields = "ip.PosID,isnull(tdProductStockInfo." + msSqlColumnName(sValuation) + ", isnull(LastPurchasePrice, 0))  as Price,ip.BalanceSystem, ip.BalanceCount,WarehouseID , StockWithDrawalType,BaseUnit,ip.ProductID, StockUnit, AverageValue, InventoryUnit";
            var sSQLTables = "tdInventoryPos as ip left JOIN tdProductStockInfo ";
            sSQLTables = sSQLTables + " ON tdProductStockInfo.ProductID = ip.ProductID ";
            sSQLTables = sSQLTables + " AND Divisionnr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();
            sSQLTables = sSQLTables + " AND VariantID=0";
            sSQLTables = sSQLTables + " INNER JOIN tdProducts ON tdProducts.ProductID = ip.ProductID ";
            var sSQLWhere = "InventoryID = " + lInventoryID.ToString();
            // Locked positions are left out here, just as in the completeness check, so they are
            // never processed.
            sSQLWhere = sSQLWhere + " and Locked = 0";

            Recordset rsPositions;
            rsPositions = DataMethods.grsGetDBRecordset(oClientInfo, sSQLFields, sSQLTables, sSQLWhere, "", "ip.PosID");

            while (!rsPositions.EOF)
            {
                // Example: positions 12, 13 and 15 give "12;13;15".
                if (StringFunctions.Trim(oSB.sString) != "")
                    oSB.bAppend(";");
                oSB.bAppend(rsPositions.get_Item("PosID").sValue);
                rsPositions.MoveNext();
            }

            sItemList = oSB.sString;
            return true;
        }

        /// <summary>
        /// Bereitet die Ausführung des Batches vor. Hier wird die Session geholt und ihre ID gespeichert.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            // Fills the caller's oParams from the stored property, so bProcessItem later finds
            // InventoryID, SessionID and the options in it. The session ID is also kept as the
            // client value "LastInventorySession", and the batch fails when that session cannot be
            // loaded.
            string sInitParams;
            StockSession oSession;
            int lSessionID;

            sInitParams = GeneralProperties.gsGetGeneralProperty(oClientInfo, "InventoryClose");
            DynamicObjectTools.gbInit(oParams, sInitParams);

            lSessionID = oParams.get_lProp("SessionID", 0);

            Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "LastInventorySession", lSessionID);

            // Session holen
            oSession = moGetSession(oClientInfo, lSessionID);
            if (oSession == null)
                return false;

            return true;
        }

        /// <summary>
        /// Startet den Process-Modus, z.B. holen und initialisieren der notwendigen Daten
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // Prepares the close. It validates the inventory chosen in the client XML, collects
            // the options and finds or creates its stock session. It then stores everything under
            // "InventoryClose" for the other entry points and removes open reservations before
            // counting begins.
            int lSessionID;
            XmlDocument oXML;
            XmlNode oXMLNode;
            string sErrors;

            DynamicObject oParams = new DynamicObject();

            string[] sMsg = { "Sie haben keine Inventur gewählt", "Inventur konnte nicht endgültig abgeschlossen werden.", "Die Inventur wurde schon verarbeitet." };
            Dictionary.gbTranslateArray(oClientInfo, ref sMsg);

            lSessionID = oParams.get_lProp("SessionID", 0);

            // Wenn sich der Client unbemerkt beendet hat und neu startet
            if (lSessionID == 0)
            {
                oXML = new XmlDocument();
                // sParams holds the client form as XML; the combo and checkbox values are read
                // from it by element name.
                oXML.loadXML(sParams);

                // Einer Inventur gewählt ist
                oXMLNode = oXML.selectSingleNode("//cboInventoriesOpen");
                // An empty selection stops the process with the "no inventory chosen" message.
                if (StringFunctions.Trim(oXMLNode.text) == "")
                {
                    oParams.set_Prop("ErrMessage", sMsg[0]);
                    oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                // Inventur-ID in Params speichern
                int lInventoryID = DataTypeFunctions.glCInt(oXMLNode.text);
                // The selected text is converted to the integer ID used for all further lookups.
                oParams.set_Prop("InventoryID", lInventoryID);

                // Inventur prüfen (sind alle Positionen eingegeben)
                sErrors = msCheckComplete(oClientInfo, lInventoryID);
                // Any text from msCheckComplete, including its error fallback, stops the process
                // before a session is created.
                if (StringFunctions.Trim(sErrors) != "")
                {
                    oParams.set_Prop("ErrMessage", sErrors);
                    oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }
                // Bewertung abfragen
                oXMLNode = oXML.selectSingleNode("//cboValuation");
                // The valuation text is later reduced by msSqlColumnName and used as a
                // tdProductStockInfo column to read the price.
                string sValuation = oXMLNode.text;
                oParams.set_Prop("Valuation", sValuation);
                // Negativbestände ausbuchen
                oXMLNode = oXML.selectSingleNode("//chkRemoveNegative");
                bool lRemovenegative;
                // A blank checkbox value is read as false; otherwise it is converted with gbCBool.
                if (StringFunctions.Trim(oXMLNode.text) != "")
                    lRemovenegative = DataTypeFunctions.gbCBool(oXMLNode.text);
                else
                    lRemovenegative = false;
                oParams.set_Prop("RemoveNegativeStock", lRemovenegative);

                // Mengeneinheit
                var lUnitType = (wfEnumInventoryUnitType)DataMethods.glGetDBValue(oClientInfo, "Unit", "tdInventory", "InventoryID=" + lInventoryID.ToString());
                // The unit type comes from the inventory record, not from the client form.
                oParams.set_Prop("UnitType", lUnitType);
                // Nicht verwendete löschen
                bool bDelUnUsed = DataTypeFunctions.gbCBool(DataMethods.glGetDBValue(oClientInfo, "DeleteUnUsed", "tdInventory", "InventoryID=" + lInventoryID.ToString()));
                // The option is stored on the inventory, and bProcessItem uses it to delete unused
                // serial numbers after each saved position.
                oParams.set_Prop("DeleteUnUsed", bDelUnUsed);

                // Sessionid holen und initialisieren
                lSessionID = DataMethods.glGetDBValue(oClientInfo, "StockSessionID", "tdInventory", "InventoryID=" + lInventoryID.ToString());

                StockSession oSession;
                string sInitParams;

                // An inventory that already has a session keeps using it; only a missing session
                // is created, saved and linked.
                if (lSessionID == 0)
                {
                    oSession = moGetNewSession(oClientInfo, lInventoryID);
                    oSession.bSave(oClientInfo);
                    lSessionID = oSession.oProperties.get_lProp("SessionID", 0);
                    try
                    {
                        // The ID is written back only when the save produced one. A failed write
                        // is only logged, and the new ID is still used for this run.
                        if (oSession.oProperties.get_lProp("SessionID", 0) != 0)
                            DataMethods2.glDBUpdate(oClientInfo, "tdInventory", "StockSessionID=" + lSessionID.ToString(), "InventoryID=" + lInventoryID.ToString());
                    }
                    catch (Exception err)
                    {
                        oClientInfo.LogSysEvent("Inventursession konnte nicht bei der Inventur hinterlegt werden. Fehler:" + err.Message);
                    }
                }

                oParams.set_Prop("SessionID", lSessionID);
                // Erstellte Parameter speichern
                sInitParams = DynamicObjectTools.gsXml(oParams);
                // This XML is what bGetItemList, bOpenBatch and bCloseServerProcess read back
                // later, so it must be written before they run.
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "InventoryClose", sInitParams);

                // Nicht abgeschlossene Reservierungen entfernen
                if (!ReservationInventory.gbRemoveAssignBeforeInventory(oClientInfo, lInventoryID))
                    return false;
            }

            // When a session ID was already set on entry, none of the steps above run.
            return true;
        }

        /// <summary>
        /// Verarbeitet eine Inventurposition im Batch-Modus. 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="oParams"></param>
        /// <param name="sItemID"></param>
        /// <returns></returns>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            // Books one inventory position. It skips positions already referenced by a session
            // position and reads the position with product and stock info. It stores the close
            // price and the base-unit count, then either re-books the whole stock (remove system,
            // add counted) or books only the difference. Finally it saves the session and updates
            // average prices. Errors are appended to the client value "Err_Inventory_<id>" and the
            // method still returns true, so the batch continues with the next item.
            int lInventoryID;
            string sValuation;
            bool lRemoveNegative;
            wfEnumInventoryUnitType lUnitType;
            bool bDelUnUsed;
            string sSQLFields, sSQLTables, sSQLWhere;
            Recordset rsInfo;
            string sStockUnit;
            string sUnitTarget;
            bool bTargetOnly;
            string sUnitQuantity = "";
            decimal cQuantityBME = 0;
            FastString oSB;
            string sErrors;
            decimal cInventoryDifference = 0;
            decimal cQuantityBMEInventory = 0;
            StockSession oSession;
            int lProductID = 0;
            string sTargetUnit;
            int lSessionID;
            decimal cBalanceSystem = 0;
            decimal cBalanceCount;

            oSB = new FastString();

            lInventoryID = oParams.get_lProp("InventoryID", 0);
            sValuation = oParams.get_sProp("Valuation", "");
            lRemoveNegative = oParams.get_bProp("RemoveNegativeStock", false);
            lUnitType = (wfEnumInventoryUnitType)oParams.get_lProp("UnitType", 0);
            bDelUnUsed = oParams.get_bProp("DeleteUnUsed", false);
            lSessionID = oParams.get_lProp("SessionID", 0);

            // The session is loaded fresh for every item; its positions are cleared after the save
            // below.
            oSession = moGetSession(oClientInfo, lSessionID);

            // ip.* is included so that FixVariantID and the StockInfo columns copied by
            // mbAddPosition are available.
            sSQLFields = "ip.PosID,isnull(tdProductStockInfo." + msSqlColumnName(sValuation) + ", isnull(LastPurchasePrice, 0))  as Price,ip.BalanceSystem, ip.BalanceCount,WarehouseID , StockWithDrawalType,BaseUnit,ip.ProductID, StockUnit, AverageValue, InventoryUnit, ip.*";
            sSQLTables = "tdInventoryPos as ip  INNER JOIN tdProducts ON tdProducts.ProductID = ip.ProductID  LEFT JOIN tdProductStockInfo ";
            sSQLTables = sSQLTables + " ON tdProductStockInfo.ProductID = ip.ProductID ";
            // Division-independent products use the stock info row of division 0, others the row
            // of the current division; the row must match the position's FixVariantID.
            sSQLTables = sSQLTables + " AND ((tdProducts.DivisionDependency=0 AND DivisionNr=0) OR (tdProducts.DivisionDependency<>0 AND Divisionnr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + "))";
            sSQLTables = sSQLTables + " AND VariantID=ip.FixVariantID";
            sSQLWhere = "InventoryID = " + lInventoryID.ToString() + " AND ip.PosID=" + DataTypeFunctions.glCInt(sItemID).ToString();



            // Position wurde früher schon verarbeitet, aber Status wurde nicht verändert
            if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockSessionPos", "ReferenceInfo" + "=" + DataTools.gsStr2Sql(DataTypeFunctions.glCInt(sItemID).ToString()) + " AND ReferenceEntity='InventoryPos'"))
            {
                // A position already referenced by a session position counts as booked and is
                // skipped without error, which makes a restarted batch safe to run again.
                oClientInfo.LogSysEvent("InventurPosition wurde schon verarbeitet. ID:" + sItemID);
                return true;
            }

            rsInfo = DataMethods.grsGetDBRecordset(oClientInfo, sSQLFields, sSQLTables, sSQLWhere, "", "ip.PosID");
            sStockUnit = DataTypeFunctions.gsCStr(rsInfo.get_Fields("StockUnit"));
            bTargetOnly = true;
            // Für Mengeneinheiten, ggf. Umrechnung der Menge
            cBalanceCount = rsInfo.get_Item("BalanceCount").cValue;
            // A count entered in an inventory unit is converted to the base unit before it is
            // stored as BalanceCountBase.
            if (StringFunctions.Trim(rsInfo.get_Item("InventoryUnit").sValue) != "")
            {
                ProductUnit.gbConvertToBaseUnit(oClientInfo, cBalanceCount, rsInfo.get_Item("InventoryUnit").sValue, rsInfo.get_Item("ProductID").lValue, ref cBalanceCount);
            }


            // Inventurstände speichern (damit sie auch beim Zurück nehmen vorhanden sind
            DataMethods2.glDBUpdate(oClientInfo, "tdInventoryPos", "PriceClose=" + DataTypeFunctions.Str(BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue)) + ",BalanceCountBase=" + Sys.Data.Extensions.gs2Sql(cBalanceCount), "PosID=" + rsInfo.get_Fields("PosID").lValue.ToString());



            // Compared case-insensitively. For the average-price valuation, positions of the same
            // product and fixed variant without an AverageValue receive the current price as their
            // AverageValue.
            if (sValuation.ToLower() == "averagestockprice")
            {
                string sSQLCon = "AverageValue=" + Sys.Data.Extensions.gs2Sql(rsInfo.get_Item("Price").cValue);
                string sSQLWhere2 = "InventoryID=" + lInventoryID.ToString() + " AND AverageValue IS NULL  AND ProductID=" + rsInfo.get_Item("ProductID").lValue.ToString() + " AND FixVariantID=" + rsInfo.get_Item("FixVariantID").lValue.ToString();

                DataMethods2.glDBUpdate(oClientInfo, "tdInventoryPos", sSQLCon, sSQLWhere2);
            }
            // Prüfen, ob Verkauf möglich ist
            // Wenn -1 in Bestandsinfo ( erst ausbuchen und nachher einbuchen)
            if (!(rsInfo.get_Fields("StockWithDrawalType").lValue != 2 && DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value)) || (!DataTypeFunctions.IsDBNull(rsInfo.get_Fields("InventoryUnit").Value) && rsInfo.get_Fields("InventoryUnit").sValue != msGetUnitQuantity(oClientInfo, lUnitType, rsInfo.get_Fields("BaseUnit").sValue, sStockUnit, "")))
            {
                // This branch re-books everything. It is reached when the withdrawal type is 2,
                // when an AverageValue is present, or when a set inventory unit differs from the
                // default booking unit. In this branch the change-negative positions are added
                // without looking at the RemoveNegativeStock option.
                sUnitTarget = msGetUnitQuantity(oClientInfo, lUnitType, rsInfo.get_Fields("BaseUnit").sValue, sStockUnit, "");

                cBalanceSystem = rsInfo.get_Fields("BalanceSystem").cValue;
                lProductID = rsInfo.get_Fields("ProductID").lValue;


                // A system balance of 0 or more is removed; a negative one is booked back in with
                // its sign flipped. Example: -4 becomes an Add of 4. Both use count mode 1.
                if (cBalanceSystem >= 0)
                {
                    if (!mbAddPosition(oClientInfo, oSession, wfEnumInventoryMovementType.wfInventoryMovementTypeRemove, false, rsInfo.get_Fields("ProductID").lValue, sUnitTarget, cBalanceSystem, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue), rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lUnitType, 1, rsInfo))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }
                else
                {
                    if (!mbAddPosition(oClientInfo, oSession, wfEnumInventoryMovementType.wfInventoryMovementTypeAdd, false, rsInfo.get_Fields("ProductID").lValue, sUnitTarget, -1 * cBalanceSystem, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue), rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lUnitType, 1, rsInfo))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }

                // The counted quantity is booked in the inventory unit if one is set, using the
                // raw BalanceCount and count mode 2.
                sUnitTarget = msGetUnitQuantity(oClientInfo, lUnitType, rsInfo.get_Fields("BaseUnit").sValue, sStockUnit, rsInfo.get_Fields("InventoryUnit").sValue);
                cInventoryDifference = rsInfo.get_Fields("BalanceCount").cValue;
                // A count of 0 adds no movement; a negative count is booked as a Remove of its
                // absolute value.
                if (cInventoryDifference > 0)
                {
                    if (!mbAddPosition(oClientInfo, oSession, wfEnumInventoryMovementType.wfInventoryMovementTypeAdd, false, rsInfo.get_Fields("ProductID").lValue, sUnitTarget, cInventoryDifference, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue), rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lUnitType, 2, rsInfo))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }
                else if (cInventoryDifference < 0)
                {
                    if (!mbAddPosition(oClientInfo, oSession, wfEnumInventoryMovementType.wfInventoryMovementTypeRemove, false, rsInfo.get_Fields("ProductID").lValue, sUnitTarget, -1 * cInventoryDifference, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue), rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lUnitType, 2, rsInfo))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }
                // Prüfen, ob negative Bestände auszubuchen sind
                if (!mbAddChangeNegativePosition(oClientInfo, oSession, rsInfo.get_Fields("ProductID").lValue, rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lInventoryID))
                {
                    oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                    oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                    return true;
                }

            }
            else
            {
                // This branch books only the difference between system and counted quantity.
                lProductID = rsInfo.get_Fields("ProductID").lValue;

                // Differenzen ermitteln (Soll mal wieder mehr sein, als Ist etc.)
                sUnitTarget = msGetUnitQuantity(oClientInfo, lUnitType, rsInfo.get_Fields("BaseUnit").sValue, sStockUnit, "");
                ProductUnit.gbConvertUnitToUnit(oClientInfo, rsInfo.get_Fields("BalanceSystem").cValue, sUnitTarget, rsInfo.get_Fields("ProductID").lValue, ref cQuantityBME);


                sUnitTarget = msGetUnitQuantity(oClientInfo, lUnitType, rsInfo.get_Fields("BaseUnit").sValue, sStockUnit, DataTypeFunctions.gsCStr(rsInfo.get_Fields("InventoryUnit")));
                ProductUnit.gbConvertUnitToUnit(oClientInfo, rsInfo.get_Fields("BalanceCount").cValue, sUnitTarget, rsInfo.get_Fields("ProductID").lValue, ref cQuantityBMEInventory, rsInfo.get_Fields("BaseUnit").sValue);


                // Difference in base units = system minus counted. Example: system 10, counted 7
                // gives 3, booked as a Remove of 3 with bDifference true and count mode 0.
                cInventoryDifference = cQuantityBME - cQuantityBMEInventory;
                sTargetUnit = rsInfo.get_Fields("BaseUnit").sValue;

                // cBalanceSystem is reused to receive the difference converted into the booking
                // unit, and that is the quantity passed below.
                ProductUnit.gbConvertToTargetUnit(oClientInfo, cInventoryDifference, sUnitTarget, rsInfo.get_Fields("ProductID").lValue, ref cBalanceSystem, ref sTargetUnit);


                // A difference of 0 goes to the Add branch with quantity 0. A fixed-unit product
                // then gets no position, while variant products may still get positions from their
                // own variant differences.
                if (cInventoryDifference > 0)
                {
                    if (!mbAddPosition(oClientInfo, oSession, wfEnumInventoryMovementType.wfInventoryMovementTypeRemove, true, rsInfo.get_Fields("ProductID").lValue, sUnitTarget, cBalanceSystem, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue), rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lUnitType, 0, rsInfo))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }
                else
                {
                    if (!mbAddPosition(oClientInfo, oSession, wfEnumInventoryMovementType.wfInventoryMovementTypeAdd, true, rsInfo.get_Fields("ProductID").lValue, sUnitTarget, (-1) * cBalanceSystem, BasicFunctions.IIf(DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value), rsInfo.get_Fields("Price").cValue, rsInfo.get_Fields("AverageValue").cValue), rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lUnitType, 0, rsInfo))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }
                // Here the change-negative positions depend on the RemoveNegativeStock option.
                if (lRemoveNegative)
                {
                    if (!mbAddChangeNegativePosition(oClientInfo, oSession, rsInfo.get_Fields("ProductID").lValue, rsInfo.get_Fields("WarehouseID").lValue, rsInfo.get_Fields("PosID").lValue, lInventoryID))
                    {
                        oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler PosID:") + rsInfo.get_Fields("PosID").lValue.ToString());
                        oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                        return true;
                    }
                }
            }
            // Unused serial numbers of the product are deleted only after a successful save and
            // only when the inventory asks for it.
            if (oSession.bSave(oClientInfo))
            {
                if (bDelUnUsed)
                    moStockSerialNumbers.bDeleteUnUsed(oClientInfo, rsInfo.get_Fields("ProductID").lValue);
            }
            else
            {
                oParams.set_Prop("ErrMessage", Dictionary.gsTranslate(oClientInfo, "Fehler bei der Verarbeitung der Bewegungen - Artikelnummer:") + DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID.ToString()));
                oClientInfo.oErrors.bAdd(0, oParams.get_sProp("ErrMessage", ""), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                Sys.Data.ClientValues.gbSetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "Err_Inventory_" + lInventoryID.ToString(), "") + StringFunctions.vbCrLf() + oParams.get_sProp("ErrMessage", ""));
                // Even a failed save returns true; the error goes to the client value that
                // bCloseServerProcess reports.
                return true;
            }




            // Clears this item's positions from the in-memory session once they are saved.
            oSession.oSessionPositions.bClear();

            // AverageStockPrice bei Artikelmittelkosten setzen
            if (!DataTypeFunctions.IsDBNull(rsInfo.get_Fields("AverageValue").Value))
            {
                // AverageStockPrice is overwritten only where the stock is 0 or less, checked
                // separately for the current division and for division 0. MeanPurchasePrice is
                // then copied from AverageStockPrice in both rows.
                cBalanceSystem = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), 0);
                if (cBalanceSystem <= 0)
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "AverageStockPrice = " + DataTypeFunctions.Str(rsInfo.get_Fields("AverageValue").cValue), "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

                cBalanceSystem = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND DivisionNr=0", 0);
                if (cBalanceSystem <= 0)
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "AverageStockPrice = " + DataTypeFunctions.Str(rsInfo.get_Fields("AverageValue").cValue), "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND DivisionNr=0");

                DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "MeanPurchasePrice = AverageStockPrice", "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
                DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "MeanPurchasePrice = AverageStockPrice", "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND DivisionNr=0");
                // Revenuebase 
                DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "ValuationPrice = MeanPurchasePrice", "ProductID=" + rsInfo.get_Fields("ProductID").lValue.ToString() + " AND (DivisionNr=0 or DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString() + " ) AND     exists(select ProductID from tdProducts Where tdProductStockInfo.ProductID = tdProducts.ProductID AND RevenueBase=1)");
            }
            return true;



        }
        #endregion

        #region Properties
        /// <summary>
        /// Creates the serial number helper on first use and returns the same instance afterwards.
        /// </summary>
        private dorrador.BusinessTasks.Stock.StockSerialNumbers.SerialNumbers moStockSerialNumbers
        {
            get
            {
                if (moStockSerialNumbersInt == null)
                    moStockSerialNumbersInt = new dorrador.BusinessTasks.Stock.StockSerialNumbers.SerialNumbers();
                return moStockSerialNumbersInt;
            }
        }
        #endregion

        #region *** Alte Stammdaten ***
        /// <summary>
        /// Drops the cached helper, so the next property access creates a new one.
        /// </summary>
        private void Class_Terminate_Renamed()
        {
            moStockSerialNumbersInt = null;
        }
        #endregion

    }
}
