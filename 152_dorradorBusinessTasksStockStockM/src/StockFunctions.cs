/*
 * Decides whether stock lookups for a product should include a warehouse's sub-warehouses, and
 * builds the comma-separated list of those warehouse IDs. It then asks a configurable valuation
 * class for the stock balance IDs that a withdrawal may draw on. gsGetPossibleIDs is the entry
 * point: it resolves the movement type and calls gbWithSubWarehouses to combine the product,
 * movement-type and warehouse settings. When that returns true, gGetSubWarehouses extends the
 * warehouse ID, and everything goes in a DynamicObject to the IStockValuation class named by the
 * product's withdrawal type. Every step reads the database through the caller's ClientInfo and
 * keeps no state between calls.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.Valuation.wfIStockValuation;


namespace dorrador.BusinessTasks.Stock.StockMovement
{
    public class StockFunctions
    {
        #region Public Methods

        /// <summary>
        /// Passes -1 as the default, which makes the full overload read the movement type's own
        /// WithSubWarehouses setting from tdStockMovementTypes.
        /// </summary>
        public static bool gbWithSubWarehouses(ClientInfo oClientInfo, int lProductID, int lWarehouseID, int lMovementTypeID)
        {
            return gbWithSubWarehouses(oClientInfo, lProductID, lWarehouseID, lMovementTypeID, -1);
        }

        /// <summary>
        /// Combines three WithSubWarehouses codes, where 1 yields true and 2 yields false at
        /// whichever level decides. The product code, taken from its withdrawal type, is checked
        /// first, and 2 ends with false. Otherwise the movement-type code decides if it is 1 or 2,
        /// then the warehouse-type code. Only when none of these is 1 or 2 does the product code
        /// matter again: product code 1 falls back to true, any other code to false. Example:
        /// product 0, movement 0, warehouse 2 gives false; product 1, movement 0, warehouse 0 gives
        /// true.
        /// </summary>
        public static bool gbWithSubWarehouses(ClientInfo oClientInfo, int lProductID, int lWarehouseID, int lMovementTypeID, int lDefaultMovementWithSubWarehouses)
        {
            bool bWithSubWarehouses;
            int lWithSubWarehousesProduct;
            int lWithSubWarehousesMovementType;
            int lWithSubWarehousesWarehouse;


            // A zero ID skips the lookup and counts as code 0, which never forces either result.
            if (lProductID != 0)
            {
                lWithSubWarehousesProduct = DataMethods.glGetDBValue(oClientInfo, "WithSubWarehouses", "tdProducts inner join tdStockWithDrawalTypes "
                    + " on tdProducts.StockWithDrawalProcedure = tdStockWithDrawalTypes.StockWithDrawalID", "ProductID=" + lProductID.ToString());
            }
            else
            {
                lWithSubWarehousesProduct = 0;
            }

            if (lWarehouseID != 0)
            {
                lWithSubWarehousesWarehouse = DataMethods.glGetDBValue(oClientInfo, "WithSubWarehouses", "tdWarehouses inner join tdWarehouseTypes "
                    + " on tdWarehouses.WarehouseType = tdWarehouseTypes.WarehouseTypeid", "WarehouseID=" + lWarehouseID.ToString());
            }
            else
            {
                lWithSubWarehousesWarehouse = 0;
            }

            // -1 means read the code from the movement type; any other value, including 0, is used
            // directly as the movement-type code without a query.
            if (lDefaultMovementWithSubWarehouses == -1)
            {
                if (lMovementTypeID != 0)
                {
                    lWithSubWarehousesMovementType = DataMethods.glGetDBValue(oClientInfo, "WithSubWarehouses", "tdStockMovementTypes", "MovementID=" + lMovementTypeID.ToString());
                }
                else
                {
                    lWithSubWarehousesMovementType = 0;
                }
            }
            else
            {
                lWithSubWarehousesMovementType = lDefaultMovementWithSubWarehouses;
            }


            switch (lWithSubWarehousesProduct)
            {
                case 1: //Artikelabhängig
                    switch (lWithSubWarehousesMovementType)
                    {
                        case 1://Immer
                            bWithSubWarehouses = true;
                            break;
                        case 2://Nie
                            bWithSubWarehouses = false;
                            break;
                        default://Lagerabhängig
                            switch (lWithSubWarehousesWarehouse)
                            {
                                case 1://Immer
                                    bWithSubWarehouses = true;
                                    break;
                                case 2://Nie
                                    bWithSubWarehouses = false;
                                    break;
                                default: //Immer
                                    bWithSubWarehouses = true;
                                    break;
                            }
                            break;
                    }
                    break;
                case 2://nie
                    bWithSubWarehouses = false;
                    break;
                default:
                    switch (lWithSubWarehousesMovementType)
                    {
                        case 1://Immer
                            bWithSubWarehouses = true;
                            break;
                        case 2://Nie
                            bWithSubWarehouses = false;
                            break;
                        default:
                            switch (lWithSubWarehousesWarehouse)
                            {
                                case 1://Immer
                                    bWithSubWarehouses = true;
                                    break;
                                case 2://Nie
                                    bWithSubWarehouses = false;
                                    break;
                                // Unlike the product-code-1 branch, an undecided result here means
                                // false.
                                default:
                                    bWithSubWarehouses = false;
                                    break;
                            }
                            break;
                    }
                    break;
            }
            return bWithSubWarehouses;

        }

        /// <summary>
        /// Appends sub-warehouse IDs to whatever sVal already holds, each prefixed with a comma, so
        /// sVal should start non-empty to avoid a leading comma. Example: sVal "5" with
        /// sub-warehouses 7 and 8 becomes "5,7,8".
        /// </summary>
        public static void gGetSubWarehouses(ClientInfo oClientInfo, int lWarehouse, ref string sVal)
        {
            int lWarehouseMain;
            Recordset rsWarehouse;
            FastString sRet = new FastString();

            sRet.bAppend(sVal);

            // A MainParentID of 0, or one equal to the warehouse's own ID, marks the top of a
            // tree. In that case one flat query by MainParentID finds the whole tree; any other
            // warehouse is walked level by level through ParentID instead.
            lWarehouseMain = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + lWarehouse.ToString(), 0);
            if ((lWarehouseMain == 0) || (lWarehouseMain == lWarehouse))
            {
                rsWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "MainParentID=" + lWarehouse.ToString(), "", "");
                while (!rsWarehouse.EOF)
                {
                    sRet.bAppend("," + rsWarehouse[0].lValue.ToString());
                    rsWarehouse.MoveNext();
                }

            }
            else
            {
                gGetSubWarehouses2(oClientInfo, lWarehouse, sRet);
            }
            sVal = sRet.sString;
        }

        /// <summary>
        /// Depth-first recursion: each child ID is appended and its own subtree follows
        /// immediately, before the next sibling. All levels write into the one FastString passed
        /// in, which is why the caller converts it to a string only after the walk ends.
        /// </summary>
        public static void gGetSubWarehouses2(ClientInfo oClientInfo, int lWarehouse, FastString osVal)
        {
            Recordset rsWarehouse;

            rsWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "ParentID=" + lWarehouse.ToString(), "", "");
            while (!rsWarehouse.EOF)
            {
                osVal.bAppend("," + rsWarehouse[0].lValue.ToString());
                gGetSubWarehouses2(oClientInfo, rsWarehouse[0].lValue, osVal);
                rsWarehouse.MoveNext();
            }



        }


        /// <summary>
        /// Movement type 0 makes the full overload fall back to the ReservationAssignMovementType
        /// general property.
        /// </summary>
        public static string gsGetPossibleIDs(ClientInfo oClientInfo, int lProductID, int lVariantID, int lWarehouseID)
        {
            return gsGetPossibleIDs(oClientInfo, lProductID, lVariantID, lWarehouseID, 0);
        }


        public static string gsGetPossibleIDs(ClientInfo oClientInfo, int lProductID, int lVariantID, int lWarehouseID, int lMovementType)
        {
            return gsGetPossibleIDs(oClientInfo, lProductID, lVariantID, lWarehouseID, lMovementType, 0);
        }

        /// <summary>
        /// Returns whatever the product's valuation class produces from gsGetBalanceIDs, passed
        /// through unchanged, or an empty string when lProductID is 0.
        /// </summary>
        public static string gsGetPossibleIDs(ClientInfo oClientInfo, int lProductID, int lVariantID, int lWarehouseID, int lMovementType, decimal cQuantity)
        {
            string sBalanceIDs;
            IStockValuation oStockValuation;
            DynamicObject oParams;
            int lStockWithDrawalProcedure;
            string sStockWithDrawalFunction;
            string[] sStockWithDrawalProcedure;
            string sSubWarehouses;
            bool bWithSubWarehouses;
            string sMovementExclusion = "";

            // If the general property is also 0, no movement type is read and the movement
            // exclusion stays empty.
            if (lMovementType == 0) lMovementType = GeneralProperties.glGetGeneralProperty(oClientInfo, "ReservationAssignMovementType");


            if (lMovementType != 0)
            {
                // Only MovementExclusion is used from this cached row; it is handed to the
                // valuation class both as LockType and as MovementExclusion.
                Recordset rsMovType = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdStockMovementTypes", "MovementID=" + lMovementType.ToString(), "", "");
                sMovementExclusion = rsMovType.get_Fields("MovementExclusion").sValue;
                rsMovType.Close();

            }

            if (lProductID != 0)
            {
                // A product without a procedure yields 0, and the function-name lookup then
                // defaults to an empty string.
                lStockWithDrawalProcedure = DataMethods.glGetDBValue(oClientInfo, "StockWithDrawalProcedure", "tdProducts", "ProductID=" + lProductID.ToString(), 0);
                sStockWithDrawalFunction = DataMethods.gsGetDBValue(oClientInfo, "StockWithDrawalFunction", "tdStockWithDrawalTypes", "StockWithDrawalID=" + lStockWithDrawalProcedure.ToString(), "");
                // StockWithDrawalFunction is split at its last dot: the part before names the
                // assembly, the part after names both the namespace segment and the class.
                sStockWithDrawalProcedure = System.Text.RegularExpressions.Regex.Split(sStockWithDrawalFunction, @"\.(?=[^.]*$)");

                // These properties are what the valuation class receives; RemoveFromNegative is
                // always false on this path.
                oParams = new DynamicObject();
                oParams.set_Prop("ProductID", lProductID);
                oParams.set_Prop("SourceWarehouseID", lWarehouseID);
                oParams.set_Prop("RemoveFromNegative", false);
                oParams.set_Prop("VariantID", lVariantID);
                oParams.set_Prop("LockType", sMovementExclusion);
                oParams.set_Prop("MovementExclusion", sMovementExclusion);
                oParams.set_Prop("StockWithDrawalProcedure", lStockWithDrawalProcedure);
                oParams.set_Prop("Quantity", cQuantity);

                // lMovementType may already be the general-property fallback here, so that
                // movement type's setting is the one read.
                bWithSubWarehouses = gbWithSubWarehouses(oClientInfo, lProductID, lWarehouseID, lMovementType);
                oParams.set_Prop("WithSubWarehouses", bWithSubWarehouses);
                // Either way the list starts with lWarehouseID itself; with sub-warehouses it
                // grows, e.g. from "5" to "5,7,8".
                if (bWithSubWarehouses)
                {
                    sSubWarehouses = DataTypeFunctions.gsCStr(lWarehouseID);
                    StockFunctions.gGetSubWarehouses(oClientInfo, lWarehouseID, ref sSubWarehouses);
                }
                else
                {
                    sSubWarehouses = DataTypeFunctions.gsCStr(lWarehouseID);
                }

                oParams.set_Prop("SubWarehouses", sSubWarehouses);

                // The part after the last dot is used twice, as namespace segment and as class
                // name. Example: a function "Lib.X" loads class
                // dorrador.BusinessTasks.Stock.Valuation.X.X. A name without a dot splits into one
                // element, so reading index 1 throws IndexOutOfRangeException.
                oStockValuation = (IStockValuation)BasicFunctions.CreateObject(sStockWithDrawalProcedure[0], "dorrador.BusinessTasks.Stock.Valuation." + sStockWithDrawalProcedure[1] + "." + sStockWithDrawalProcedure[1]);
                sBalanceIDs = oStockValuation.gsGetBalanceIDs(oClientInfo, oParams);
            }
            else
            {
                // Product ID 0 is not handled: the event is logged, and the empty result gives the
                // caller no balances.
                oClientInfo.LogSysEvent("Lagerautomat ToDo - ArtikelID" + lProductID.ToString());
                sBalanceIDs = "";
            }
            return sBalanceIDs;
        }

        #endregion

    }
}
