using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the identifiers of customer objects.
    /// </summary>
    public class ResponseCustomerIDs : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of customer identifiers.
        /// </summary>
        public List<int> CustomerIDs;
    }
}
