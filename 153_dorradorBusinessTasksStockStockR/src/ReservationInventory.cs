/*
 * Brings stock reservations in line with a stock inventory in two passes that share the
 * tdStockReservationInventory table, keyed by the inventory ID. gbRemoveAssignBeforeInventory
 * records the open reserved quantity for each assignment, warehouse and variant touched by the
 * inventory. It then cuts the stock-level reservation rows down to what was already consumed and
 * recomputes the position-level totals. gbSetAssignAfterInventory reads those records back,
 * reserves each recorded quantity again against suitable stock warehouses and stores how much was
 * actually assigned. The second call only sees rows written by the first for the same inventory
 * ID, and both return true without touching data when UseReservation is off.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
    public class ReservationInventory
    {
        public static bool gbRemoveAssignBeforeInventory(Sys.Data.ClientInfo oclientinfo, int lInventoryID)
        {
            string strSql;
            string sValues;
            string sFrom;
            string sWhere;
            string sGroup;

            if(Sys.Main.GeneralProperties.gbGetGeneralProperty(oclientinfo, "UseReservation", false) == false) return true;            
            try
            {
                // Open quantity is reserved minus removed, with a null removal counted as 0,
                // summed per group; for example rows of 10 with 3 removed and 4 with none removed
                // give 11. The trailing 0 fills QuantityAssigned until the after-inventory pass
                // sets it.
                sValues = "tdStockReservationAssignStocks.ReservationPosAssignID , " + lInventoryID.ToString() + ", tdStockWarehouses.WarehouseID , tdStockReservationAssignStocks.VariantID, sum(tdStockReservationAssignStocks.BaseQuantity-isnull(tdStockReservationAssignStocks.QuantityRemoved,0)) as OpenQuantity ,0";
                sFrom = "tdStockReservationPositions ";
                sFrom += " inner join tdStockReservations on tdStockReservations.ReservationID = tdStockReservationPositions.ReservationID ";
                sFrom += " inner join tdStockReservationPosAssignments on tdStockReservationPosAssignments.ReservationPosID = tdStockReservationPositions.ReservationPosID ";
                sFrom += " inner join tdStockReservationAssignStocks on tdStockReservationAssignStocks.ReservationPosAssignID= tdStockReservationPosAssignments.ReservationPosAssignID ";
                sFrom += " inner join tdStockWarehouses on tdStockWarehouses.StockWarehouseID = tdStockReservationAssignStocks.StockWarehouseID  ";
 
                // Limits the work to reservations with isCompleted = 0 whose product has a
                // position in this inventory for the same warehouse, so stock outside the
                // inventory is left alone. The same FROM and WHERE text is reused by the update
                // and delete below, so they hit exactly the rows recorded here.
                sWhere= "isCompleted = 0 and exists(";
                sWhere += "\t select *  from tdInventoryPos  where tdInventoryPos.ProductID = tdStockReservationPositions.ProductID "; 
                sWhere += " and inventoryid= " + lInventoryID.ToString() + " and tdInventoryPos.WarehouseID = tdStockWarehouses.WarehouseID)";
                sGroup = "tdStockWarehouses.WarehouseID ,tdStockReservationAssignStocks.ReservationPosAssignID,tdStockReservationAssignStocks.VariantID";

                // One record is inserted per warehouse, assignment and variant combination
                // produced by the GROUP BY.
                strSql = "INSERT INTO tdStockReservationInventory (ReservationPosAssignID,InventoryID, WarehouseID, VariantID, QuantityToAssigned, QuantityAssigned) SELECT " +
                    sValues + " FROM " + sFrom + " WHERE " + sWhere + " GROUP BY " + sGroup;
                Sys.Data.DataMethods2.glDBExecute(oclientinfo, strSql);

                // Quantity aus den Reservierungsbestandsreservierungen removen und BaseQuantity=Verbrauchsmenge setzen 
                strSql = "UPDATE  tdStockReservationAssignStocks  SET tdStockReservationAssignStocks.BaseQuantity=tdStockReservationAssignStocks.QuantityRemoved FROM " + sFrom + " WHERE " + sWhere + " AND tdStockReservationAssignStocks.BaseQuantity-isnull(tdStockReservationAssignStocks.QuantityRemoved,0) <> 0";
                // After this update the open quantity of each matched row is zero; for example a
                // row of 10 with 3 removed becomes 3. Rows that already had no open quantity are
                // skipped by the last condition.
                Sys.Data.DataMethods2.glDBExecute(oclientinfo, strSql);
                // Lösche alle Reservierung, die komplett gerführt wurde
                strSql = "DELETE tdStockReservationAssignStocks  FROM " + sFrom + " WHERE " + sWhere + " AND tdStockReservationAssignStocks.BaseQuantity = 0 AND tdStockReservationAssignStocks.QuantityRemoved=0";
                // Only rows where both values are 0 are deleted, so rows with a recorded removal
                // survive as history of consumption.
                Sys.Data.DataMethods2.glDBExecute(oclientinfo, strSql);
                // Berechne Bestandsreservierung am Position
                strSql = "UPDATE tdStockReservationPosAssignments  set  BaseQuantity =  isnull((select sum(BaseQuantity)  from tdStockReservationAssignStocks  where tdStockReservationAssignStocks.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID and tdStockReservationAssignStocks.VariantID = tdStockReservationPosAssignments.VariantID),0) FROM tdStockReservationPosAssignments  INNER JOIN tdStockReservationInventory on tdStockReservationInventory.ReservationPosAssignID = tdStockReservationPosAssignments.ReservationPosAssignID WHERE InventoryID=" + lInventoryID.ToString();
                // The position total becomes the sum of its remaining stock rows for the same
                // variant, or 0 when none remain; for example remaining rows of 3 and 2 give 5.
                // Only assignments with a record for this inventory are recalculated.
                Sys.Data.DataMethods2.glDBExecute(oclientinfo, strSql);
            }
            catch (Exception e)
            {
                // Any failure is reported through the client's error list and false is returned
                // instead of throwing.
                oclientinfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oclientinfo, "unkannter Fehler:") + e.Message);
                return false;
            }
            return true;
        }
        public static bool gbSetAssignAfterInventory(Sys.Data.ClientInfo oclientinfo, int lInventoryID)
        {
            Sys.Data.Recordset rsInventory;
            string sWarehouseIDs;
            ReservationAssignments oReservationAssignment;

            if (Sys.Main.GeneralProperties.gbGetGeneralProperty(oclientinfo, "UseReservation", false) == false) return true;
            // The join to the reservation positions supplies ProductID, which the snapshot table
            // does not hold.
            rsInventory = Sys.Data.DataMethods.grsGetDBRecordset(oclientinfo, "tdStockReservationInventory.*, tdStockReservationPositions.ProductID", "tdStockReservationInventory INNER JOIN tdStockReservationPosAssignments on tdStockReservationPosAssignments.ReservationPosAssignID = tdStockReservationInventory.ReservationPosAssignID INNER JOIN tdStockReservationPositions on tdStockReservationPositions.ReservationPosID = tdStockReservationPosAssignments.ReservationPosID", "InventoryID=" + lInventoryID.ToString());
            while (!rsInventory.EOF)
            {
                // A fresh object per record keeps members loaded for one assignment from carrying
                // over to the next.
                oReservationAssignment = new ReservationAssignments();
                // Erhalte ReservationAssignment-Mitglieder
                oReservationAssignment.bLoad(oclientinfo, rsInventory.get_Item("ReservationPosAssignID").lValue);

                // Looks up warehouse IDs that can supply the recorded quantity for this product
                // and variant within the counted warehouse.
                sWarehouseIDs = BusinessTasks.Stock.StockMovement.StockFunctions.gsGetPossibleIDs(oclientinfo, rsInventory.get_Item("ProductID").lValue, rsInventory.get_Item("VariantID").lValue, rsInventory.get_Item("WarehouseID").lValue, 0, rsInventory.get_Item("QuantityToAssigned").cValue);
                // Setze ReservationAssignment-Mitglieder
                ReservationFunctions.gbSetStockWarehouses(oclientinfo, oReservationAssignment, sWarehouseIDs, rsInventory.get_Item("QuantityToAssigned").cValue, rsInventory.get_Item("VariantID").lValue, rsInventory.get_Item("WarehouseID").lValue);
                // The snapshot row is matched on all four key columns, and QuantityAssigned falls
                // back to zero when the member is absent, so it can be set against
                // QuantityToAssigned.
                Sys.Data.DataMethods2.glDBUpdate(oclientinfo, "tdStockReservationInventory", "QuantityAssigned=" + Sys.Tools.DataTypeFunctions.Str(oReservationAssignment.oMember["QuantityAssigned", decimal.Zero]), "ReservationPosAssignID=" + rsInventory.get_Item("ReservationPosAssignID").lValue.ToString() + " AND InventoryID=" + lInventoryID.ToString() + " AND WarehouseID=" + rsInventory.get_Item("WarehouseID").lValue.ToString() + " AND VariantID=" + rsInventory.get_Item("VariantID").lValue.ToString());
                rsInventory.MoveNext();
            }
            // No exception handling exists in this method, so a database error propagates to the
            // caller rather than returning false.
            return true;
        }

    }
}
