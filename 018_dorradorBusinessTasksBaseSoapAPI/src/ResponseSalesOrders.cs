using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the orders of the response.
    /// </summary>
    public class ResponseSalesOrders : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of order objects.
        /// </summary>
        public List<Order> Orders;
    }
}
