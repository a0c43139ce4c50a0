using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the product catalogs.
    /// </summary>
    public class ResponseProductCatalogs : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of product catalog objects.
        /// </summary>
        public List<ProductCatalog> ProductCatalogs;
    }
}
