/*
 * Books the stock effect of a sales order position's combination bill of materials, descending
 * recursively into nested combinations. In the WWS and KFM editions, each stockable entry becomes
 * a stock session position. That position is created, reversed and booked again, or removed, and
 * its ID is written back to the entry's StockPosID so a later save finds it. In KFM1 and FIL
 * editions the product's Stock column is changed directly by the quantity difference instead.
 * Failures add text to the order's Message property, which builds up across entries, and end the
 * walk early. A before-event lets handlers inspect or suppress each session booking.
 */
using System;
using System.Data.SqlClient;
using System.Data.OleDb;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Stock.StockReservation;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Base.General;
using MF = dorrador.Sys.Main.Dictionary;
using wfEnumStockProcessModes = dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockProcessModes;
using wfEnumMovementType = dorrador.BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {
        #region HelpMethods

        #region Kombinationsstückliste
        //---------------------------------------------------------------------------
        private static bool mbSavePositionStockComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderType oType, Collection colComb)
        {
            // Books the entries of colComb in order and returns whether the walk finished. A
            // failure in the session branch returns false directly. A failed nested combination or
            // a failed direct stock update returns bSessionPosWasSaved instead. That value is
            // already true if an earlier entry was skipped as non-stock or a nested combination
            // succeeded.
            string sCmd;
            decimal cChange;
            string sDesc;
            bool bOk;
            StockSessionPos oStockPos;
            bool bDirection;
            bool bReverse = false;
            bool bOldPosRemoved = false;
            wfEnumStockProcessModes eStockProcessMode;

            // SaveOnWarning is chosen when the order carries the mbSaveOnWarning flag. The mode
            // goes to bSavePositionDirect, and it also blocks stock-based valuation prices further
            // down.
            if (oSalesOrder.oMember.get_bProp("mbSaveOnWarning", false))
                eStockProcessMode = wfEnumStockProcessModes.SaveOnWarning;
            else
                eStockProcessMode = wfEnumStockProcessModes.NoWarningCheck;
            SalesOrderPosCombVar oPosCombVar;
            // Set to true once an entry is handled by a nested call or skipped as non-stock. It is
            // the value returned when a nested combination or a direct stock update fails.
            bool bSessionPosWasSaved = false;

            try
            {
                // loop over complete combination BOM
                bOk = true;
                foreach (SalesOrderPosComb oPosComb in colComb)
                {
                    // Entries with CombinationsMark 1 are combinations themselves. Their child
                    // collection is booked by a recursive call with the same order, position and
                    // type, and on success the entry gets no booking of its own.
                    if (oPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    {
                        bOk = mbSavePositionStockComb(oClientInfo, oSalesOrder, oSalesPos, oType, oPosComb.Combinations);
                        if (bOk)
                        {
                            bSessionPosWasSaved = true;
                            continue;
                        }
                    }
                    // bOk can only be false here when the nested call failed, because every
                    // earlier failure has already returned. The nested call has already added its
                    // message.
                    if (bOk == false) return bSessionPosWasSaved;


                    // Entries whose product type has IsStock 0 in tdProductTypes get no booking,
                    // yet they still count as handled for bSessionPosWasSaved.
                    if (DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + oPosComb.oMember.get_lProp("ProductType", 0).ToString()) == 0)
                    {
                        bSessionPosWasSaved = true;
                        continue;
                    }
                    // When both the new BaseQuantityS and MainPosQuantity are zero, there is
                    // nothing to book and nothing to undo, so the entry is skipped.
                    if (oPosComb.oMember.get_cProp("BaseQuantityS", decimal.Zero) == decimal.Zero
                         && oPosComb.oMember.get_cProp("MainPosQuantity", decimal.Zero) == decimal.Zero)
                    {
                        continue;
                    }
                    // For a deleted sales position, only entries that already have a session
                    // position need work, namely its removal. Entries that were never booked are
                    // skipped.
                    if (oSalesPos.oMember.get_lProp("PosDeleted", 0) != 0)
                    {
                        if (oPosComb.oMember.get_lProp("StockPosID", 0) == 0)
                        {
                            continue;
                        }
                    }
                    // Only these editions book through stock session positions; every other
                    // edition falls to the direct tdProducts branch.
                    if (Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
                    {
                        if (oPosComb.oMember.get_lProp("StockPosID", 0) != 0)
                        {
                            // A StockPosID whose row no longer exists in tdStockSessionPos is
                            // cleared. The entry is then handled as unbooked instead of trying to
                            // reverse or remove a missing row.
                            if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockSessionPos", "PosID=" + oPosComb.oMember.get_lProp("StockPosID", 0).ToString()) == false)
                                oPosComb.oMember.set_Prop("StockPosID", 0);
                        }
                        // A new StockSessionPos is built for every entry. Its PosID carries the
                        // entry's current StockPosID, or 0 after a reversal, into the later save
                        // or removal.
                        oStockPos = new StockSessionPos();

                        oStockPos.oProperties.set_Prop("PosID", oPosComb.oMember.get_lProp("StockPosID", 0));
                        // The order's StockSessionID is used here and passed again to
                        // bSavePositionDirect, so all entries of the order land in the same
                        // session.
                        oStockPos.oProperties.set_Prop("SessionID", oSalesOrder.oMember.get_lProp("StockSessionID", 0));
                        // When OrderStockBooking_UseSessionDivision is set, the division comes
                        // from the client's current division instead of the order's.
                        if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UseSessionDivision", false))
                            oStockPos.oProperties.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                        else
                            oStockPos.oProperties.set_Prop("DivisionNr", oSalesOrder.oMember.get_lProp("DivisionNr", 0));

                        oStockPos.oProperties.set_Prop("ProductID", oPosComb.oMember.get_lProp("ProductID", 0));
                        // Quantity starts as BaseQuantityS, divided by UnitConversion when that
                        // factor is nonzero, then rounded to four decimals. For example,
                        // BaseQuantityS 10 with UnitConversion 3 gives 3.3333.
                        oStockPos.oProperties.set_Prop("Quantity", oPosComb.oMember.get_cProp("BaseQuantityS", decimal.Zero));
                        if (oPosComb.oMember.get_cProp("UnitConversion", decimal.Zero) != decimal.Zero)
                            oStockPos.oProperties.set_Prop("Quantity", oStockPos.oProperties.get_cProp("Quantity", decimal.Zero) / oPosComb.oMember.get_cProp("UnitConversion", decimal.Zero));
                        oStockPos.oProperties.set_Prop("Quantity", DataTypeFunctions.gcRound(oStockPos.oProperties.get_cProp("Quantity", decimal.Zero), 4));
                        oStockPos.oProperties.set_Prop("Unit", oPosComb.oMember.get_sProp("Unit", ""));
                        oStockPos.oProperties.set_Prop("EditDate", oClientInfo.oClientProperties.dtBookingDate);
                        oStockPos.oProperties.set_Prop("MovementDate", oSalesOrder.oMember.get_dtProp("BookingDate", new DateTime(0)));
                        // The order ID together with the entity name SalesOrders links the session
                        // position back to this order.
                        oStockPos.oProperties.set_Prop("ReferenceInfo", oSalesOrder.lOrderID);
                        oStockPos.oProperties.set_Prop("ReferenceEntity", "SalesOrders");
                        oStockPos.oProperties.set_Prop("PosState", 0);
                        oStockPos.oProperties.set_Prop("ReservationPosID", oPosComb.oMember.get_lProp("ReservationPosID", 0));
                        // Source and target both start as the entry's own warehouse. The
                        // movement-type block further down then clears or replaces one of them.
                        oStockPos.oProperties.set_Prop("SourceWarehouseID", oPosComb.oMember.get_lProp("WarehouseID", 0));
                        oStockPos.oProperties.set_Prop("TargetWarehouseID", oPosComb.oMember.get_lProp("WarehouseID", 0));
                        // An order consignment warehouse replaces both, except when the type's
                        // absolute lWarehouseStock is 2; in that case the consignment warehouse
                        // becomes the transfer partner further down. Otherwise,
                        // OrderStockBooking_UsePosWarehouseOnComb switches to the sales position's
                        // warehouse.
                        if (oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0) != 0
                             && DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                        {
                            oStockPos.oProperties.set_Prop("SourceWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0));
                            oStockPos.oProperties.set_Prop("TargetWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0));
                        }
                        else if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UsePosWarehouseOnComb", false))
                        {
                            oStockPos.oProperties.set_Prop("SourceWarehouseID", oSalesPos.oMember.get_lProp("WarehouseID", 0));
                            oStockPos.oProperties.set_Prop("TargetWarehouseID", oSalesPos.oMember.get_lProp("WarehouseID", 0));
                        }
                        // OrderStockBooking_UseDeliveryDate replaces the order's BookingDate with
                        // the sales position's DeliveryDate, which falls back to DateTime(0) when
                        // it is not set.
                        if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UseDeliveryDate", false))
                            oStockPos.oProperties.set_Prop("MovementDate", oSalesPos.oMember.get_dtProp("DeliveryDate", new DateTime(0)));

                        // A nonzero ConsumptionQuantity replaces the converted and rounded
                        // quantity and its unit entirely, so UnitConversion plays no part in the
                        // booked amount.
                        if (oPosComb.oMember.get_cProp("ConsumptionQuantity", decimal.Zero) != decimal.Zero)
                        {
                            // if ConsumptionQuantity set, book consumption quantity and unit; a single variant gets the same quantity
                            oStockPos.oProperties.set_Prop("Quantity", oPosComb.oMember.get_cProp("ConsumptionQuantity", decimal.Zero));
                            oStockPos.oProperties.set_Prop("Unit", oPosComb.oMember.get_sProp("ConsumptionUnit", ""));

                            // Only with exactly one variant is its quantity kept in step with the
                            // booked quantity. With several variants, their quantities are left
                            // unchanged.
                            if (oPosComb.Variants.Count() == 1)
                            {
                                oPosCombVar = (SalesOrderPosCombVar)oPosComb.Variants[0];
                                oPosCombVar.oMember.set_Prop("Quantity", oStockPos.oProperties.get_cProp("Quantity", decimal.Zero));
                            }
                        }
                        if (oPosComb.oMember.get_lProp("StockInfoID", 0) != 0)
                            oStockPos.oProperties.set_Prop("StockInfoID", oPosComb.oMember.get_lProp("StockInfoID", 0));

                        // stock pos exists: update entry if ok
                        int lStockPosID = oPosComb.oMember.get_lProp("StockPosID", 0);

                        // In SaveOnWarning mode every entry that already has a session position is
                        // reversed and booked again rather than updated. The sign check that
                        // follows also reverses when Quantity and MainPosQuantity disagree in
                        // sign, for example Quantity -2 with MainPosQuantity 5, or Quantity 0 with
                        // MainPosQuantity 5.
                        if (oSalesOrder.oMember.get_bProp("mbSaveOnWarning", false) == true)
                            bReverse = lStockPosID != 0;

                        // check if position has to be reversed (cQuantity or cMainPosQuantity are negative)
                        if (bReverse == false)
                            if ((oStockPos.oProperties.get_cProp("Quantity", decimal.Zero) >= decimal.Zero && oPosComb.oMember.get_cProp("MainPosQuantity", decimal.Zero) < decimal.Zero)
                                                || (oStockPos.oProperties.get_cProp("Quantity", decimal.Zero) <= decimal.Zero && oPosComb.oMember.get_cProp("MainPosQuantity", decimal.Zero) > decimal.Zero))
                                bReverse = true;
                        if (bReverse == false && lStockPosID != 0)
                        {
                            // remove last booking if booking/serialnumber warehouse changed
                            int lTargetWarehouseID;
                            int lSourceWarehouseID;
                            // The direction and the clearing of warehouses here mirror the
                            // movement-type block further down. The comparison therefore uses
                            // exactly the warehouses the new booking would store, so both blocks
                            // must change together.
                            bDirection = oType.lWarehouseStock < 0;
                            // A negative quantity flips the direction. For example,
                            // lWarehouseStock -1 with Quantity -4 gives false, the same as
                            // lWarehouseStock 1 with Quantity 4.
                            if (oStockPos.oProperties.get_cProp("Quantity", decimal.Zero) < decimal.Zero)
                            {
                                bDirection = !bDirection;
                            }

                            lSourceWarehouseID = oStockPos.oProperties.get_lProp("SourceWarehouseID", 0);
                            lTargetWarehouseID = oStockPos.oProperties.get_lProp("TargetWarehouseID", 0);
                            if (bDirection)
                            {
                                if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                                {
                                    lTargetWarehouseID = 0;
                                }
                                else
                                {
                                    lTargetWarehouseID = oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0);
                                }
                            }
                            else
                            {
                                if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                                {
                                    lSourceWarehouseID = 0;
                                }
                                else
                                {
                                    lSourceWarehouseID = oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0);
                                }
                            }

                            // The stored source warehouse is compared first; the target is only
                            // read when the source matches. Any difference forces a reversal.
                            int lOldSourceWarehouseID = DataMethods.glGetDBValue(oClientInfo, "SourceWarehouseID", "tdStockSessionPos", "PosID=" + lStockPosID.ToString());
                            if (lOldSourceWarehouseID != lSourceWarehouseID)
                            {
                                bReverse = true;
                            }
                            else
                            {
                                int lOldTargetWarehouseID = DataMethods.glGetDBValue(oClientInfo, "TargetWarehouseID", "tdStockSessionPos", "PosID=" + lStockPosID.ToString());
                                if (lOldTargetWarehouseID != lTargetWarehouseID)
                                {
                                    bReverse = true;
                                }
                            }
                        }
                        // Reversal removes the old session position at once. The entry is then
                        // booked as a new position, or it is left without one when the quantity is
                        // zero.
                        if (bReverse)
                        {
                            // reverse existing position
                            bOk = oStockPos.bRemovePositionDirect(oClientInfo);
                            // A failed removal stops the whole walk with false. The message names
                            // the position number, product number and product name, followed by
                            // the first client error text when there is one.
                            if (bOk == false)
                            {
                                sDesc = MF.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ):");
                                sDesc = StringFunctions.Replace(sDesc, "$1", oSalesPos.oMember.get_sProp("PosNumber", ""), true);
                                sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.get_sProp("ProductNumber", ""), true);
                                // Apostrophes in the product name are escaped with a backslash,
                                // and every message ends with a literal backslash-n sequence, so
                                // Message holds the text in this escaped form.
                                sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                                if (oClientInfo.oErrors.lCount() > 0)
                                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sDesc + " " + oClientInfo.oErrors.oItem(0).sText + "\\n");
                                else
                                    oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sDesc + " " + MF.gsTranslate(oClientInfo, "Fehler bei Lagerbuchung") + "\\n");
                                return false;
                            }
                            // do not create new if booking is 0
                            if (oStockPos.oProperties.get_cProp("Quantity", decimal.Zero) == decimal.Zero)
                                continue;
                            // new SessionPos
                            oStockPos.oProperties.set_Prop("PosID", 0);
                            // PosID 0 makes the save below create a new session position.
                            // bOldPosRemoved prevents the deleted-position branch from removing
                            // the old one a second time.
                            oStockPos.oProperties.set_Prop("PosState", 0);
                            bOldPosRemoved = true;
                            oPosComb.oMember.set_Prop("StockPosID", 0);
                        }
                        // check quantity sign
                        bool bChangedSign = false;
                        // The booked quantity is kept positive: a negative quantity is negated and
                        // the direction flipped. bChangedSign tells the variant XML builder about
                        // the flip.
                        bDirection = oType.lWarehouseStock < 0;
                        if (oStockPos.oProperties.get_cProp("Quantity", decimal.Zero) < decimal.Zero)
                        {
                            oStockPos.oProperties.set_Prop("Quantity", -oStockPos.oProperties.get_cProp("Quantity", decimal.Zero));
                            bDirection = !bDirection;
                            bChangedSign = true;
                        }
                        // Direction true books an inward movement with no target. With an absolute
                        // lWarehouseStock of 2 it books a transfer into the order's consignment
                        // warehouse instead. Direction false books a Leafin movement with no
                        // source, or a transfer out of the consignment warehouse. For example,
                        // lWarehouseStock -2 with a positive quantity gives a transfer targeting
                        // the consignment warehouse.
                        if (bDirection)
                        {
                            if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                            {
                                oStockPos.oProperties.set_Prop("MovementType", wfEnumMovementType.wfMovementTypeInward);
                                oStockPos.oProperties.set_Prop("TargetWarehouseID", 0);
                            }
                            else
                            {
                                oStockPos.oProperties.set_Prop("MovementType", wfEnumMovementType.wfMovementTypeTransfer);
                                oStockPos.oProperties.set_Prop("TargetWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0));
                            }
                        }
                        else
                        {
                            if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                            {
                                oStockPos.oProperties.set_Prop("MovementType", wfEnumMovementType.wfMovementTypeLeafin);
                                oStockPos.oProperties.set_Prop("SourceWarehouseID", 0);
                            }
                            else
                            {
                                oStockPos.oProperties.set_Prop("MovementType", wfEnumMovementType.wfMovementTypeTransfer);
                                oStockPos.oProperties.set_Prop("SourceWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse", 0));
                            }
                            // A price is set only on this branch. It is ValuationPrice scaled by
                            // ConsumptionConversion when that is nonzero, else by a nonzero
                            // UnitConversion, else left unscaled. For example, ValuationPrice 2.50
                            // with UnitConversion 4 gives 10.
                            if (oPosComb.oMember.get_cProp("ConsumptionConversion", decimal.Zero) != decimal.Zero)
                                oStockPos.oProperties.set_Prop("Price", oPosComb.oMember.get_cProp("ValuationPrice", decimal.Zero) * oPosComb.oMember.get_cProp("ConsumptionConversion", decimal.Zero));
                            else if (oPosComb.oMember.get_cProp("UnitConversion", decimal.Zero) != decimal.Zero)
                                oStockPos.oProperties.set_Prop("Price", oPosComb.oMember.get_cProp("ValuationPrice", decimal.Zero) * oPosComb.oMember.get_cProp("UnitConversion", decimal.Zero));
                            else
                                oStockPos.oProperties.set_Prop("Price", oPosComb.oMember.get_cProp("ValuationPrice", decimal.Zero));
                        }

                        // save serial numbers
                        if (oPosComb.oMember.get_lProp("HasVariants", 0) != 0
                            || oPosComb.oMember.get_lProp("HasSerialNumbers", 0) != 0)
                            oStockPos.oProperties.set_Prop("ProductInfo", SalesOrderPosTools.gsGetStockVariantXmlComb(oClientInfo, oSalesOrder, oSalesPos, oPosComb, true, bChangedSign));

                        // save customized stock movement type
                        if (oPosComb.oMember.get_lProp("CustomizedStockMovementType", 0) != 0)
                            oStockPos.oProperties.set_Prop("MovementType", oPosComb.oMember.get_lProp("CustomizedStockMovementType", 0));

                        // The before-event receives the order, the sales position, the session
                        // position and the combination entry. Handlers can therefore adjust the
                        // session position before it is stored, or set NoStockBookings.
                        var oEventParam = new DynamicObject();
                        oEventParam.set_Prop("SalesOrder", oSalesOrder);
                        oEventParam.set_Prop("SalesPos", oSalesPos);
                        oEventParam.set_Prop("SessionPos", oStockPos);
                        oEventParam.set_Prop("SessionPosComb", oPosComb);
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrders",
                                          "SavePositionStockComb", "", oEventParam);
                        // Errors left behind by event handlers are cleared, so the error text used
                        // in the failure messages below comes from the booking call.
                        oClientInfo.oErrors.bClear();

                        // NoStockBookings skips the booking while keeping bOk true. For a deleted
                        // sales position, the session position is removed unless the reversal
                        // already removed it, and StockPosID is cleared once the removal succeeds.
                        if (oEventParam.get_bProp("NoStockBookings",false))
                            bOk = true;
                        else if (oSalesPos.oMember.get_bProp("PosDeleted",false))
                        {
                            // delete position when geschäftsobjektposition deleted
                            if (bOldPosRemoved)
                                bOk = true;
                            else
                                bOk = oStockPos.bRemovePositionDirect(oClientInfo);

                            // you have to set to 0 because session pos id is !=0 after deleting the position
                            if (bOk)
                                oPosComb.oMember.set_Prop("StockPosID", 0);
                        }
                        else
                        {
                            // save session position direct
                            bOk = oStockPos.bSavePositionDirect(oClientInfo, oSalesOrder.oMember.get_lProp("StockSessionID", 0), eStockProcessMode);
                            // The assigned PosID is written back to StockPosID whenever the save
                            // produced one, even when bOk is false, so the next save can locate
                            // this booking.
                            if (oStockPos.oProperties.get_lProp("PosID", 0) != 0)
                            {
                                oPosComb.oMember.set_Prop("StockPosID", oStockPos.oProperties.get_lProp("PosID", 0));
                                // Products flagged with SalesValuationPriceFromStock take their
                                // valuation price from the stored session position rather than
                                // keeping the entry's own price.
                                if (DataMethods.gbGetDBValue(oClientInfo, "SalesValuationPriceFromStock", "tdProducts", "ProductID=" + oPosComb.oMember.get_lProp("ProductID", 0).ToString(), false))
                                {
                                    // In SaveOnWarning mode this flag makes the walk return false
                                    // with an explanatory message. At that point the session
                                    // position has already been saved.
                                    if(eStockProcessMode == wfEnumStockProcessModes.SaveOnWarning)
                                    {
                                        sDesc = MF.gsTranslate(oClientInfo, "Pos $1: Beim Artikel $2 $3 wurde die Option \"Roherlösermittlung auf Basis Lagerwert\" gesetzt. Diese kann nicht in Verbindung mit der Grundlagenoption \"Belege trotz Warnungen speichern\" verwendet werden. Bitte ändern Sie eine der beiden Optionen.");
                                        sDesc = StringFunctions.Replace(sDesc, "$1", oSalesPos.oMember.get_sProp("PosNumber", ""), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.get_sProp("ProductNumber", ""), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sDesc);
                                        return false;
                                    }

                                    // Price and unit are read back from the stored row. The
                                    // product's conversion factor for that unit decides whether
                                    // the price is divided or multiplied, and factors 0 and 1
                                    // leave it unchanged. For example, Price 12 with factor 3
                                    // gives 4 when dividing and 36 when multiplying.
                                    Decimal cPrice = DataMethods.gcGetDBValue(oClientInfo, "Price", "tdStockSessionPos WITH (NOLOCK)", "PosID=" + oStockPos.oProperties.get_lProp("PosID", 0).ToString(), decimal.Zero, wfEnumDataSources.wfDataSourceData);
                                    string cUnit = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdStockSessionPos WITH (NOLOCK)", "PosID=" + oStockPos.oProperties.get_lProp("PosID", 0).ToString(), "", wfEnumDataSources.wfDataSourceData);
                                    Decimal cUnitConversion;
                                    cUnitConversion = 0m;
                                    Boolean bUnitConversionDivide = false;
                                    ProductUnit.gbGetUnitConversion(oClientInfo, oPosComb.oMember.get_lProp("ProductID",0), ref cUnitConversion, ref bUnitConversionDivide, cUnit);

                                    if (cUnitConversion != 0m && cUnitConversion != 1m)
                                    {
                                        if (bUnitConversionDivide)
                                            cPrice = cPrice / cUnitConversion;
                                        else
                                            cPrice = cPrice * cUnitConversion;
                                    }

                                    oPosComb.oMember.set_Prop("ValuationPrice", cPrice);

                                    // A Sales_CombinationRevenue value of 0 recalculates the
                                    // position's internal revenue from the new valuation price;
                                    // any other value skips the recalculation.
                                    Int32 intInternalRevenue = DataTypeFunctions.glCInt(GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "Sales_CombinationRevenue", "0"));
                                    if (intInternalRevenue == 0) // after pos price recalculation
                                    {
                                        SalesOrderMethods.gbRecalcInternalRevenueComb(oClientInfo, oSalesPos, oPosComb, oType);
                                    }
                                }
                            }
                        }
                        // A failed save or removal ends the walk with false, using the same
                        // message format as a failed reversal.
                        if (bOk == false)
                        {
                            sDesc = MF.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ):");
                            sDesc = StringFunctions.Replace(sDesc, "$1", oSalesPos.oMember.get_sProp("PosNumber", ""), true);
                            sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.get_sProp("ProductNumber", ""), true);
                            sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);

                            if (oClientInfo.oErrors.lCount() > 0)
                                oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sDesc + " " + oClientInfo.oErrors.oItem(0).sText + "\\n");
                            else
                                oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sDesc + " " + MF.gsTranslate(oClientInfo, "Fehler bei Lagerbuchung") + "\\n");
                            return false;
                        }
                    }
                    else
                    {
                        // update product stock
                        if (Editions.gbCheckDBEditions(oClientInfo, "KFM1,FIL"))
                        {
                            // positions raw quantity difference
                            if (oPosComb.oMember.get_bProp("PosDeleted", false) == true || oSalesPos.oMember.get_bProp("PosDeleted", false) == true)
                                // deleted geschäftsobjektposition ->reverse whole combination quantity
                                cChange = -oPosComb.oMember.get_cProp("MainPosQuantity", decimal.Zero);
                            else
                                cChange = oPosComb.oMember.get_cProp("BaseQuantityS", decimal.Zero)
                                                    - oPosComb.oMember.get_cProp("MainPosQuantity", decimal.Zero);

                            // Only the difference to MainPosQuantity is applied, or the negative
                            // of MainPosQuantity for a deleted entry or position, scaled by
                            // lWarehouseStock. For example, BaseQuantityS 8, MainPosQuantity 5 and
                            // lWarehouseStock -1 add -3 to Stock.
                            cChange = oType.lWarehouseStock * cChange;
                            sCmd = "Stock = Stock + " + DataTypeFunctions.Str(cChange);
                            // A zero result from glDBUpdate makes bOk false, which ends the walk
                            // below.
                            bOk = DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sCmd, "ProductID=" + oPosComb.oMember.get_lProp("ProductID", 0).ToString()) != 0;

                            // Meldebestand unterschritten? => Warnung an Benutzer
                            if (oType.lWarehouseStock < 0)
                                if (GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_StockWarning", 0, 0, 0) != 0)
                                    if (decimal.Zero > DataMethods.gcGetDBValue(oClientInfo, "Stock-StockNotification", "tdProducts", "ProductID=" + oPosComb.oMember.get_lProp("ProductID", 0).ToString(), decimal.Zero))
                                    {
                                        // For types with a negative lWarehouseStock and
                                        // Sales_StockWarning set, a product whose Stock falls
                                        // below StockNotification gets a warning line added to
                                        // Message. The booking still counts as successful.
                                        sDesc = MF.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ): Meldebestand unterschritten");
                                        sDesc = StringFunctions.Replace(sDesc, "$1", DataTypeFunctions.gsCStr(oSalesPos.oMember.get_lProp("PosNumber", 0)), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.get_sProp("ProductNumber", ""), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                                        oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sDesc + "\\n");
                                    }
                        }
                    }
                    // bOk can only be false here after the direct stock update, because the
                    // session branch returns on its own failures.
                    if (bOk == false)
                    {
                        return bSessionPosWasSaved;
                    }
                }
                // Every entry has been processed, so the result is true, even when all entries
                // were skipped or colComb is empty.
                bSessionPosWasSaved = true;
                return bSessionPosWasSaved;
            }
            catch (Exception ex)
            {
                // Exceptions are logged with their message and then thrown again to the caller.
                oClientInfo.LogSysEvent("Error in mbSavePositionStockComb: " + ex.Message);
                throw ex;
            }
        }

        #endregion

        #endregion
    }
}
