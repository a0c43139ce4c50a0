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

namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {
        #region HelpMethods

        #region Kombinationsstückliste
        //---------------------------------------------------------------------------
        private static bool mbSavePositionStockComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderType oType, Collection colComb)
        {
            // Books, reverses or rebooks one stock movement per stock-carrying component of a
            // combination bill of materials. Sub-combinations marked with CombinationsMark=1 are
            // handled by a recursive call. Returns true once every component is processed. On
            // failure it returns false and appends a text to the order's "Message" property.
            string sCmd;
            decimal cChange;
            string sDesc;
            bool bOk;
            StockSessionPos oStockPos;
            bool bDirection;
            bool bReverse = false;
            bool bOldPosRemoved = false;
            wfEnumStockProcessModes eStockProcessMode;

            if (oSalesOrder.oMember.GetbPropCache("mbSaveOnWarning", false))
                eStockProcessMode = wfEnumStockProcessModes.SaveOnWarning;
            else
                eStockProcessMode = wfEnumStockProcessModes.NoWarningCheck;
            SalesOrderPosCombVar oPosCombVar;
            bool bSessionPosWasSaved = false;

            try
            {
                // loop over complete combination BOM
                bOk = true;
                // A failure here stops the loop at once, so components before the failing one keep
                // their bookings and those after it are not touched.
                foreach (SalesOrderPosComb oPosComb in colComb)
                {
                    if (oPosComb.oMember.GetlPropCache("CombinationsMark", 0) == 1)
                    {
                        // A nested combination that succeeds skips the stock steps for its own
                        // parent component. Only its children are booked.
                        bOk = mbSavePositionStockComb(oClientInfo, oSalesOrder, oSalesPos, oType, oPosComb.Combinations);
                        if (bOk)
                        {
                            bSessionPosWasSaved = true;
                            continue;
                        }
                    }
                    // Reached when the recursive call failed. The current value of
                    // bSessionPosWasSaved is returned, which can be true if an earlier component
                    // in this loop had succeeded.
                    if (bOk == false) return bSessionPosWasSaved;


                    // Non-stock product types produce no movement, yet they still count as a saved
                    // component.
                    if (DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + oPosComb.oMember.GetlProp("ProductType", 0).ToString()) == 0)
                    {
                        bSessionPosWasSaved = true;
                        continue;
                    }
                    // A component with zero new quantity and zero previous quantity has nothing to
                    // book or reverse.
                    if (oPosComb.oMember.GetcProp("BaseQuantityS", decimal.Zero) == decimal.Zero
                         && oPosComb.oMember.GetcProp("MainPosQuantity", decimal.Zero) == decimal.Zero)
                    {
                        continue;
                    }
                    // For a deleted sales position, only components that already hold a stock
                    // movement need work. Components never booked are skipped.
                    if (oSalesPos.oMember.GetlPropCache("PosDeleted", 0) != 0)
                    {
                        if (oPosComb.oMember.GetlProp("StockPosID", 0) == 0)
                        {
                            continue;
                        }
                    }
                    if (Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
                    {
                        if (oPosComb.oMember.GetlProp("StockPosID", 0) != 0)
                        {
                            // Drops a StockPosID whose movement row no longer exists, so it is
                            // treated as a new booking instead of an update of a missing row.
                            if (DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockSessionPos", "PosID=" + oPosComb.oMember.GetlProp("StockPosID", 0).ToString()) == false)
                                oPosComb.oMember.SetProp("StockPosID", 0);
                        }
                        oStockPos = new StockSessionPos();

                        oStockPos.oProperties.SetProp("PosID", oPosComb.oMember.GetlProp("StockPosID", 0));
                        oStockPos.oProperties.SetProp("SessionID", oSalesOrder.oMember.GetlPropCache("StockSessionID", 0));
                        if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UseSessionDivision", 0))
                            oStockPos.oProperties.SetProp("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                        else
                            oStockPos.oProperties.SetProp("DivisionNr", oSalesOrder.oMember.GetlPropCache("DivisionNr", 0));

                        oStockPos.oProperties.SetProp("ProductID", oPosComb.oMember.GetlProp("ProductID", 0));
                        oStockPos.oProperties.SetProp("Quantity", oPosComb.oMember.GetcProp("BaseQuantityS", decimal.Zero));
                        // Converts the base quantity into the stock unit, for example 12 /
                        // UnitConversion 6 = 2. The result is rounded to 4 decimals on the next
                        // line. With a zero factor the base quantity is used unchanged.
                        if (oPosComb.oMember.GetcProp("UnitConversion", decimal.Zero) != decimal.Zero)
                            oStockPos.oProperties.SetProp("Quantity", oStockPos.oProperties.GetcProp("Quantity", decimal.Zero) / oPosComb.oMember.GetcProp("UnitConversion", decimal.Zero));
                        oStockPos.oProperties.SetProp("Quantity", DataTypeFunctions.gcRound(oStockPos.oProperties.GetcProp("Quantity", decimal.Zero), 4));
                        oStockPos.oProperties.SetProp("Unit", oPosComb.oMember.GetsProp("Unit", ""));
                        oStockPos.oProperties.SetProp("EditDate", oClientInfo.oClientProperties.dtBookingDate);
                        oStockPos.oProperties.SetProp("MovementDate", oSalesOrder.oMember.GetdtProp("BookingDate", new DateTime(0)));
                        oStockPos.oProperties.SetProp("ReferenceInfo", oSalesOrder.lOrderID);
                        oStockPos.oProperties.SetProp("ReferenceEntity", "SalesOrders");
                        oStockPos.oProperties.SetProp("PosState", 0);
                        oStockPos.oProperties.SetProp("ReservationPosID", oPosComb.oMember.GetlProp("ReservationPosID", 0));
                        oStockPos.oProperties.SetProp("SourceWarehouseID", oPosComb.oMember.GetlPropCache("WarehouseID", 0));
                        oStockPos.oProperties.SetProp("TargetWarehouseID", oPosComb.oMember.GetlPropCache("WarehouseID", 0));
                        // Consignment orders book against the consignment warehouse unless the
                        // type is a transfer type (|lWarehouseStock| = 2). Only without
                        // consignment does the option to use the sales position's warehouse apply.
                        if (oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0) != 0
                             && DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                        {
                            oStockPos.oProperties.SetProp("SourceWarehouseID", oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0));
                            oStockPos.oProperties.SetProp("TargetWarehouseID", oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0));
                        }
                        else if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UsePosWarehouseOnComb", 0))
                        {
                            oStockPos.oProperties.SetProp("SourceWarehouseID", oSalesPos.oMember.GetlPropCache("WarehouseID", 0));
                            oStockPos.oProperties.SetProp("TargetWarehouseID", oSalesPos.oMember.GetlPropCache("WarehouseID", 0));
                        }
                        if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UseDeliveryDate", 0))
                            oStockPos.oProperties.SetProp("MovementDate", oSalesPos.oMember.GetdtProp("DeliveryDate", new DateTime(0)));

                        if (oPosComb.oMember.GetcProp("ConsumptionQuantity", decimal.Zero) != decimal.Zero)
                        {
                            // if ConsumptionQuantity set, book consumption quantity and unit; a single variant gets the same quantity
                            oStockPos.oProperties.SetProp("Quantity", oPosComb.oMember.GetcProp("ConsumptionQuantity", decimal.Zero));
                            oStockPos.oProperties.SetProp("Unit", oPosComb.oMember.GetsProp("ConsumptionUnit", ""));

                            // With exactly one variant, that variant gets the consumption
                            // quantity. With several variants the quantity cannot be assigned, so
                            // they are left unchanged.
                            if (oPosComb.Variants.Count() == 1)
                            {
                                oPosCombVar = (SalesOrderPosCombVar)oPosComb.Variants[0];
                                oPosCombVar.oMember.SetProp("Quantity", oStockPos.oProperties.GetcProp("Quantity", decimal.Zero));
                            }
                        }
                        if (oPosComb.oMember.GetlProp("StockInfoID", 0) != 0)
                            oStockPos.oProperties.SetProp("StockInfoID", oPosComb.oMember.GetlProp("StockInfoID", 0));

                        // stock pos exists: update entry if ok
                        int lStockPosID = oPosComb.oMember.GetlProp("StockPosID", 0);

                        // In save-on-warning mode, any existing movement is always reversed and
                        // booked again instead of updated in place.
                        if (oSalesOrder.oMember.GetbPropCache("mbSaveOnWarning", false) == true)
                            bReverse = lStockPosID != 0;

                        // check if position has to be reversed (cQuantity or cMainPosQuantity are negative)
                        if (bReverse == false)
                            if ((oStockPos.oProperties.GetcProp("Quantity", decimal.Zero) >= decimal.Zero && oPosComb.oMember.GetcProp("MainPosQuantity", decimal.Zero) < decimal.Zero)
                                                || (oStockPos.oProperties.GetcProp("Quantity", decimal.Zero) <= decimal.Zero && oPosComb.oMember.GetcProp("MainPosQuantity", decimal.Zero) > decimal.Zero))
                                bReverse = true;
                        // Works out the warehouses the new booking would use, in the same way as
                        // the direction logic further below. Any difference from the stored
                        // movement forces a reversal and a fresh booking.
                        if (bReverse == false && lStockPosID != 0)
                        {
                            // remove last booking if booking/serialnumber warehouse changed
                            int lTargetWarehouseID;
                            int lSourceWarehouseID;
                            // lWarehouseStock < 0 means stock goes in (inward). A negative
                            // quantity inverts the direction.
                            bDirection = oType.lWarehouseStock < 0;
                            if (oStockPos.oProperties.GetcProp("Quantity", decimal.Zero) < decimal.Zero)
                            {
                                bDirection = !bDirection;
                            }

                            lSourceWarehouseID = oStockPos.oProperties.GetlProp("SourceWarehouseID", 0);
                            lTargetWarehouseID = oStockPos.oProperties.GetlProp("TargetWarehouseID", 0);
                            if (bDirection)
                            {
                                if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                                {
                                    lTargetWarehouseID = 0;
                                }
                                else
                                {
                                    lTargetWarehouseID = oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0);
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
                                    lSourceWarehouseID = oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0);
                                }
                            }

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
                        if (bReverse)
                        {
                            // reverse existing position
                            bOk = oStockPos.bRemovePositionDirect(oClientInfo);
                            if (bOk == false)
                            {
                                sDesc = MF.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ):");
                                sDesc = StringFunctions.Replace(sDesc, "$1", oSalesPos.oMember.GetsPropCache("PosNumber", ""), true);
                                sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.GetsProp("ProductNumber", ""), true);
                                sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.GetsProp("Name1", ""), "'", "\\'", true), true);
                                if (oClientInfo.oErrors.lCount() > 0)
                                    oSalesOrder.oMember.SetProp("Message", oSalesOrder.oMember.GetsPropCache("Message", "") + sDesc + " " + oClientInfo.oErrors.oItem(0).sText + "\\n");
                                else
                                    oSalesOrder.oMember.SetProp("Message", oSalesOrder.oMember.GetsPropCache("Message", "") + sDesc + " " + MF.gsTranslate(oClientInfo, "Fehler bei Lagerbuchung") + "\\n");
                                return false;
                            }
                            // do not create new if booking is 0
                            if (oStockPos.oProperties.GetcProp("Quantity", decimal.Zero) == decimal.Zero)
                                continue;
                            // new SessionPos
                            oStockPos.oProperties.SetProp("PosID", 0);
                            oStockPos.oProperties.SetProp("PosState", 0);
                            bOldPosRemoved = true;
                            oPosComb.oMember.SetProp("StockPosID", 0);
                        }
                        // check quantity sign
                        bool bChangedSign = false;
                        bDirection = oType.lWarehouseStock < 0;
                        // Stock movements carry positive quantities, so a negative quantity is
                        // flipped and the direction inverted. bChangedSign tells the
                        // variant/serial number XML that the sign was flipped.
                        if (oStockPos.oProperties.GetcProp("Quantity", decimal.Zero) < decimal.Zero)
                        {
                            oStockPos.oProperties.SetProp("Quantity", -oStockPos.oProperties.GetcProp("Quantity", decimal.Zero));
                            bDirection = !bDirection;
                            bChangedSign = true;
                        }
                        if (bDirection)
                        {
                            // For non-transfer types, the warehouse field on the side that does
                            // not apply is cleared. For example, an inward movement keeps only its
                            // source warehouse. Transfer types move stock between the component
                            // warehouse and the consignment warehouse.
                            if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                            {
                                oStockPos.oProperties.SetProp("MovementType", wfEnumMovementType.wfMovementTypeInward);
                                oStockPos.oProperties.SetProp("TargetWarehouseID", 0);
                            }
                            else
                            {
                                oStockPos.oProperties.SetProp("MovementType", wfEnumMovementType.wfMovementTypeTransfer);
                                oStockPos.oProperties.SetProp("TargetWarehouseID", oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0));
                            }
                        }
                        else
                        {
                            if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2)
                            {
                                oStockPos.oProperties.SetProp("MovementType", wfEnumMovementType.wfMovementTypeLeafin);
                                oStockPos.oProperties.SetProp("SourceWarehouseID", 0);
                            }
                            else
                            {
                                oStockPos.oProperties.SetProp("MovementType", wfEnumMovementType.wfMovementTypeTransfer);
                                oStockPos.oProperties.SetProp("SourceWarehouseID", oSalesOrder.oMember.GetlPropCache("ConsignmentWarehouse", 0));
                            }
                            // The valuation price is set only for outgoing movements. It is scaled
                            // to the booked unit: ConsumptionConversion wins over UnitConversion,
                            // and the raw price is used when both are zero. Example: 2.50 * 6 =
                            // 15.00.
                            if (oPosComb.oMember.GetcProp("ConsumptionConversion", decimal.Zero) != decimal.Zero)
                                oStockPos.oProperties.SetProp("Price", oPosComb.oMember.GetcProp("ValuationPrice", decimal.Zero) * oPosComb.oMember.GetcProp("ConsumptionConversion", decimal.Zero));
                            else if (oPosComb.oMember.GetcProp("UnitConversion", decimal.Zero) != decimal.Zero)
                                oStockPos.oProperties.SetProp("Price", oPosComb.oMember.GetcProp("ValuationPrice", decimal.Zero) * oPosComb.oMember.GetcProp("UnitConversion", decimal.Zero));
                            else
                                oStockPos.oProperties.SetProp("Price", oPosComb.oMember.GetcProp("ValuationPrice", decimal.Zero));
                        }

                        // save serial numbers
                        if (oPosComb.oMember.GetlProp("HasVariants", 0) != 0
                            || oPosComb.oMember.GetlProp("HasSerialNumbers", 0) != 0)
                            oStockPos.oProperties.SetProp("ProductInfo", SalesOrderPosTools.gsGetStockVariantXmlComb(oClientInfo, oSalesOrder, oSalesPos, oPosComb, true, bChangedSign));

                        // save customized stock movement type
                        if (oPosComb.oMember.GetlProp("CustomizedStockMovementType", 0) != 0)
                            oStockPos.oProperties.SetProp("MovementType", oPosComb.oMember.GetlProp("CustomizedStockMovementType", 0));

                        var oEventParam = new DynamicObject();
                        oEventParam.SetProp("SalesOrder", oSalesOrder);
                        oEventParam.SetProp("SalesPos", oSalesPos);
                        oEventParam.SetProp("SessionPos", oStockPos);
                        oEventParam.SetProp("SessionPosComb", oPosComb);
                        // Subscribers can modify the session position or set NoStockBookings to
                        // suppress the booking. Errors are cleared afterwards, so anything an
                        // event handler reports is not taken into the error text below.
                        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrders",
                                          "SavePositionStockComb", "", oEventParam);
                        oClientInfo.oErrors.bClear();

                        // With NoStockBookings set, no movement is written, and an existing
                        // StockPosID stays as it is.
                        if (oEventParam.GetbPropCache("NoStockBookings",false))
                            bOk = true;
                        else if (oSalesPos.oMember.GetbPropCache("PosDeleted",false))
                        {
                            // delete position when geschäftsobjektposition deleted
                            if (bOldPosRemoved)
                                bOk = true;
                            else
                                bOk = oStockPos.bRemovePositionDirect(oClientInfo);

                            // you have to set to 0 because session pos id is !=0 after deleting the position
                            if (bOk)
                                oPosComb.oMember.SetProp("StockPosID", 0);
                        }
                        else
                        {
                            // save session position direct
                            bOk = oStockPos.bSavePositionDirect(oClientInfo, oSalesOrder.oMember.GetlPropCache("StockSessionID", 0), eStockProcessMode);
                            // A PosID is taken over only when the save produced one. This also
                            // holds when bOk is false, so a saved row is still linked.
                            if (oStockPos.oProperties.GetlProp("PosID", 0) != 0)
                            {
                                oPosComb.oMember.SetProp("StockPosID", oStockPos.oProperties.GetlProp("PosID", 0));
                                // The cost price is taken from the booked stock price. This needs
                                // the normal process mode, because in save-on-warning mode the
                                // movement is reversed and rebooked on every save.
                                if (DataMethods.gbGetDBValue(oClientInfo, "SalesValuationPriceFromStock", "tdProducts", "ProductID=" + oPosComb.oMember.GetlProp("ProductID", 0).ToString(), false))
                                {
                                    if(eStockProcessMode == wfEnumStockProcessModes.SaveOnWarning)
                                    {
                                        sDesc = MF.gsTranslate(oClientInfo, "Pos $1: Beim Artikel $2 $3 wurde die Option \"Roherlösermittlung auf Basis Lagerwert\" gesetzt. Diese kann nicht in Verbindung mit der Grundlagenoption \"Belege trotz Warnungen speichern\" verwendet werden. Bitte ändern Sie eine der beiden Optionen.");
                                        sDesc = StringFunctions.Replace(sDesc, "$1", oSalesPos.oMember.GetsPropCache("PosNumber", ""), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.GetsProp("ProductNumber", ""), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.GetsProp("Name1", ""), "'", "\\'", true), true);
                                        oSalesOrder.oMember.SetProp("Message", oSalesOrder.oMember.GetsPropCache("Message", "") + sDesc);
                                        return false;
                                    }

                                    // Reads from the primary data source without locks, so the
                                    // price written in the same save by bSavePositionDirect is
                                    // visible here.
                                    Decimal cPrice = DataMethods.gcGetDBValue(oClientInfo, "Price", "tdStockSessionPos WITH (NOLOCK)", "PosID=" + oStockPos.oProperties.GetlProp("PosID", 0).ToString(), decimal.Zero, wfEnumDataSources.wfDataSourceData);
                                    string cUnit = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdStockSessionPos WITH (NOLOCK)", "PosID=" + oStockPos.oProperties.GetlProp("PosID", 0).ToString(), "", wfEnumDataSources.wfDataSourceData);
                                    Decimal cUnitConversion;
                                    cUnitConversion = 0m;
                                    Boolean bUnitConversionDivide = false;
                                    ProductUnit.gbGetUnitConversion(oClientInfo, oPosComb.oMember.GetlProp("ProductID",0), ref cUnitConversion, ref bUnitConversionDivide, cUnit);

                                    // Converts the stock price to the component's unit, for
                                    // example 10.00 * 6 = 60.00, or 10.00 / 6 when the conversion
                                    // divides. Factors of 0 or 1 leave the price unchanged.
                                    if (cUnitConversion != 0m && cUnitConversion != 1m)
                                    {
                                        if (bUnitConversionDivide)
                                            cPrice = cPrice / cUnitConversion;
                                        else
                                            cPrice = cPrice * cUnitConversion;
                                    }

                                    oPosComb.oMember.SetProp("ValuationPrice", cPrice);

                                    Int32 intInternalRevenue = DataTypeFunctions.glCInt(GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "Sales_CombinationRevenue", 0));
                                    // Internal revenue is recalculated here only when
                                    // Sales_CombinationRevenue is 0. Other settings are left to
                                    // processing elsewhere.
                                    if (intInternalRevenue == 0) // after pos price recalculation
                                    {
                                        SalesOrderMethods.gbRecalcInternalRevenueComb(oClientInfo, oSalesPos, oPosComb, oType);
                                    }
                                }
                            }
                        }
                        if (bOk == false)
                        {
                            sDesc = MF.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ):");
                            sDesc = StringFunctions.Replace(sDesc, "$1", oSalesPos.oMember.GetsPropCache("PosNumber", ""), true);
                            sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.GetsProp("ProductNumber", ""), true);
                            sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.GetsProp("Name1", ""), "'", "\\'", true), true);

                            if (oClientInfo.oErrors.lCount() > 0)
                                oSalesOrder.oMember.SetProp("Message", oSalesOrder.oMember.GetsPropCache("Message", "") + sDesc + " " + oClientInfo.oErrors.oItem(0).sText + "\\n");
                            else
                                oSalesOrder.oMember.SetProp("Message", oSalesOrder.oMember.GetsPropCache("Message", "") + sDesc + " " + MF.gsTranslate(oClientInfo, "Fehler bei Lagerbuchung") + "\\n");
                            return false;
                        }
                    }
                    else
                    {
                        // update product stock
                        if (Editions.gbCheckDBEditions(oClientInfo, "KFM1,FIL"))
                        {
                            // positions raw quantity difference
                            if (oPosComb.oMember.GetbPropCache("PosDeleted", false) == true || oSalesPos.oMember.GetbPropCache("PosDeleted", false) == true)
                                // deleted geschäftsobjektposition ->reverse whole combination quantity
                                cChange = -oPosComb.oMember.GetcProp("MainPosQuantity", decimal.Zero);
                            else
                                cChange = oPosComb.oMember.GetcProp("BaseQuantityS", decimal.Zero)
                                                    - oPosComb.oMember.GetcProp("MainPosQuantity", decimal.Zero);

                            cChange = oType.lWarehouseStock * cChange;
                            // The update is relative, Stock = Stock + change, so concurrent
                            // bookings add together instead of overwriting each other.
                            sCmd = "Stock = Stock + " + DataTypeFunctions.Str(cChange);
                            bOk = DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sCmd, "ProductID=" + oPosComb.oMember.GetlProp("ProductID", 0).ToString()) != 0;

                            // Meldebestand unterschritten? => Warnung an Benutzer
                            if (oType.lWarehouseStock < 0)
                                if (GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_StockWarning", 0, 0, 0) != 0)
                                    if (decimal.Zero > DataMethods.gcGetDBValue(oClientInfo, "Stock-StockNotification", "tdProducts", "ProductID=" + oPosComb.oMember.GetlProp("ProductID", 0).ToString(), decimal.Zero))
                                    {
                                        sDesc = MF.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ): Meldebestand unterschritten");
                                        sDesc = StringFunctions.Replace(sDesc, "$1", DataTypeFunctions.gsCStr(oSalesPos.oMember.GetlProp("PosNumber", 0)), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$2", oPosComb.oMember.GetsProp("ProductNumber", ""), true);
                                        sDesc = StringFunctions.Replace(sDesc, "$3", StringFunctions.Replace(oPosComb.oMember.GetsProp("Name1", ""), "'", "\\'", true), true);
                                        oSalesOrder.oMember.SetProp("Message", oSalesOrder.oMember.GetsPropCache("Message", "") + sDesc + "\\n");
                                    }
                        }
                    }
                    if (bOk == false)
                    {
                        return bSessionPosWasSaved;
                    }
                }
                // Reached only when no component failed, including the case of an empty
                // collection.
                bSessionPosWasSaved = true;
                return bSessionPosWasSaved;
            }
            catch (Exception ex)
            {
                // The error is logged before it is rethrown. Rethrowing with "throw ex" resets the
                // exception's stack trace to this method.
                oClientInfo.LogSysEvent("Error in mbSavePositionStockComb: " + ex.Message);
                throw ex;
            }
        }

        #endregion

        #endregion
    }
}
