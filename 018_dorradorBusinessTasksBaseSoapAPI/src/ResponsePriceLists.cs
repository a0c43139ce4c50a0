using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the price list values.
    /// </summary>
    public class ResponsePriceLists : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of price lists.
        /// </summary>
        public List<PriceList> PriceLists;
    }
}
