/*
 * Inventory response: the inventory, one result per line, and ErrPositionCount, which starts at
 * zero.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseInventory : SoapAPIResponse
    {
        public Inventory Inventory;
        public List<InventoryPosResult> InventoryPositionResults;
        public int ErrPositionCount = 0;
    }
}
