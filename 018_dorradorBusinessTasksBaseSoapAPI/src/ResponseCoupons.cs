using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the coupons.
    /// </summary>
    public class ResponseCoupons : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of coupon objects.
        /// </summary>
        public List<Coupon> Coupons;
    }
}
