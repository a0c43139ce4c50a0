using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the payment conditions.
    /// </summary>
    public class ResponsePaymentConditions : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of payment conditions.
        /// </summary>
        public List<PaymentCondition> PaymentConditions;
    }
}
