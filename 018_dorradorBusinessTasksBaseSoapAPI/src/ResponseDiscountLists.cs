using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the discount values.
    /// </summary>
    public class ResponseDiscountLists : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of discount lists.
        /// </summary>
        public List<DiscountList> DiscountLists;
    }
}
