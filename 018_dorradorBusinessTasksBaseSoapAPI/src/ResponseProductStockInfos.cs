using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the information about several products.
    /// </summary>
    public class ResponseProductStockInfos : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of product stock info objects.
        /// </summary>
        public List<ProductStockInfo> ProductStockInfos;
    }
}
