/*
 * Response carrying purchase orders; the list is null until assigned.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponsePurchaseOrders : SoapAPIResponse
    {
        public List<PurchaseOrder> PurchaseOrders;
    }
}
