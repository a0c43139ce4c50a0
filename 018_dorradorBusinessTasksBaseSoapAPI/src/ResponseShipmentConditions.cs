using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the shipment conditions.
    /// </summary>
    public class ResponseShipmentConditions : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of shipment conditions.
        /// </summary>
        public List<ShipmentCondition> ShipmentConditions;
    }
}
