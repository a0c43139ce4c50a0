using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the list of the deleted stock reservations.
    /// </summary>
    public class ResponseDeleteProductReservation : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of product stock reservation objects.
        /// </summary>
        public List<ProductStockReservation> ProductStockReservations;
    }
}
