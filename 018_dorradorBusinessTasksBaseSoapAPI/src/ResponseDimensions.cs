using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the dimensions.
    /// </summary>
    public class ResponseDimensions : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of dimension objects.
        /// </summary>
        public List<Dimension> Dimensions;
    }
}
