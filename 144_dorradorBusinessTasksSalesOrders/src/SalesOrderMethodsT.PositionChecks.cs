/*
 * Validates sales order positions against what is stored in the database before an order is
 * processed further. The warehouse check walks every position and collects the numbers of
 * stock-relevant product positions that still have no warehouse. The variant and serial number
 * checks compare a position's in-memory variants with the rows already saved for its OrderPosID,
 * and return true as soon as anything differs.
 */
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {
        /// <summary>
        /// Returns true when the order needs no warehouse check or no position is missing one.
        /// Otherwise it returns false and appends the offending position numbers to sPosNumber,
        /// which is extended rather than cleared.
        /// </summary>
        private static bool mbCheckPositionWarehouses(ClientInfo oClientInfo, SalesOrder oOrder,
                                                        SalesOrderType oType, ref string sPosNumber)
        {
            bool blnError = false;

            //if doesnt have stock
            if (oType.lWarehouseStock == 0)
            {
                return true;
            }

            //if consignment order
            if (oType.lWarehouseStock != 2 && oOrder.oMember.get_lProp("ConsignmentWarehouse", 0) != 0)
            {
                return true;
            }

            foreach (SalesOrderPos oSalesOrderPos in oOrder.Positions)
            {
                // Each test below runs only while the position is still relevant, and the first
                // one that matches exempts it: no stock movement, not a product position,
                // warehouse already set, non-stock product type, or zero quantity.
                var blnEmpty = oSalesOrderPos.oMember.get_bProp("NoStockMovement", false);

                if (!blnEmpty)
                {
                    if (oSalesOrderPos.oMember.get_lProp("PosType", 0) != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct) blnEmpty = true;
                }

                if (!blnEmpty)
                {
                    if (oSalesOrderPos.oMember.get_lProp("WarehouseID", 0) != 0) blnEmpty = true;
                }

                if (!blnEmpty)
                {
                    var lngProdType = oSalesOrderPos.oMember.get_lProp("ProductType", 0);
                    // The product type's IsStock flag is read through the cached lookup on
                    // tdProductTypes, so repeated product types do not hit the database again.
                    if (DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + lngProdType, "")) == 0) blnEmpty = true;
                }

                if (!blnEmpty)
                {
                    if (oSalesOrderPos.oMember.get_cProp("Quantity", 0) == 0) blnEmpty = true;
                }

                if (!blnEmpty)
                {
                    // Positions 10 and 30 lacking a warehouse, with sPosNumber empty, give "10,
                    // 30".
                    if (sPosNumber.bIsNotNullOrEmpty()) sPosNumber += ", ";
                    sPosNumber += oSalesOrderPos.oMember.get_sProp("PosNumber", "");
                    blnError = true;
                }
            }

            return !blnError;
        }

        private static bool mbCheckVariantChange(ClientInfo oClientInfo, SalesOrderPos oSalesPos)
        {
            // The first check compares the saved sum of variant base quantities with the
            // position's BaseQuantity, with 0 passed as the default value.
            var cdblSumQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(BaseQuantity)", "tdSalesOrderPosVariants", "OrderPosID=" + oSalesPos.oMember.get_lProp("OrderPosID", 0), 0);

            //if sum is different
            if (cdblSumQuantity != oSalesPos.oMember.get_cProp("BaseQuantity", 0)) return true;

            //if single position is different
            foreach (SalesOrderPosVar oPosVar in oSalesPos.Variants)
            {
                // This compares each in-memory variant with the saved BaseQuantity for the same
                // VariantID.
                cdblSumQuantity = DataMethods.gcGetDBValue(oClientInfo, "BaseQuantity", "tdSalesOrderPosVariants", "OrderPosID=" + oSalesPos.oMember.get_lProp("OrderPosID", 0) + " AND VariantID=" + oPosVar.oMember.get_cProp("VariantID", 0), 0);

                if (cdblSumQuantity != oPosVar.oMember.get_cProp("BaseQuantity", 0)) return true;
            }

            return false;
        }

        private static bool mbCheckSerialNumberChange(ClientInfo oClientInfo, SalesOrderPos oSalesPos)
        {
            foreach (SalesOrderPosVar oPosVar in oSalesPos.Variants)
            {
                var sCriteria = "OrderPosID=@OrderPosID AND VariantID=@VariantID";
                var con = new QueryParams();
                con.AddParam("OrderPosID", oSalesPos.oMember.get_lProp("OrderPosID", 0));
                con.AddParam("VariantID", oPosVar.oMember.get_cProp("VariantID", 0));

                var frs = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "IdentGroup", "tdSalesOrderPosSerialNumbers",
                    sCriteria, con, "", "");

                //if number of serialnumbers are different
                if (frs.RecordCount != oPosVar.oMember.get_cProp("BaseQuantity", 0)) return true;

                var colSN = new List<int>();

                foreach (var sSN in oPosVar.SerialNumbers)
                {
                    colSN.Add(DataTypeFunctions.glCInt(sSN));
                }

                //if single serialnumber is different
                while (!frs.EOF)
                {
                    // Each saved IdentGroup must appear among the variant's serial numbers after
                    // integer conversion, so saved 101, 102 against in-memory "101", "103" reports
                    // a change.
                    if (!colSN.Contains(frs[0].lValue))
                    {
                        return true;
                    }
                    frs.MoveNext();
                }
            }

            return false;
        }
    }
}
