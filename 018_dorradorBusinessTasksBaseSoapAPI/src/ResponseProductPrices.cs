using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the price list prices.
    /// </summary>
    public class ResponseProductPrices : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of price list prices.
        /// </summary>
        public List<PriceListPrice> PriceListPrices;
    }
}
