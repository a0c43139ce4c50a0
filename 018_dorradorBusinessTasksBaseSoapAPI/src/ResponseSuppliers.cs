using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the supplier values.
    /// </summary>
    public class ResponseSuppliers : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of supplier values.
        /// </summary>
        public List<Supplier> Suppliers;
    }
}
