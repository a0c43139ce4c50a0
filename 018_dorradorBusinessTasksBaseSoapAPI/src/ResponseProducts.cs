using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the products.
    /// </summary>
    public class ResponseProducts : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of product objects.
        /// </summary>
        public List<Product> Products;
    }
}
