using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the dimension values.
    /// </summary>
    public class ResponseDimensionValues : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of dimension value objects.
        /// </summary>
        public List<DimensionValue> DimensionValues;
    }
}
