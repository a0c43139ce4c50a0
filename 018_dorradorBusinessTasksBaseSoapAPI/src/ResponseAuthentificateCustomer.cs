using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the values returned after authentication setup for the specific user.
    /// </summary>
    public class ResponseAuthentificateCustomer : SoapAPIResponse
    {
        /// <summary>
        /// Returned with the authentication result; the shown code gives no default, so it stays
        /// null unless the service fills it.
        /// </summary>
        public string Language;

        /// <summary>
        /// Not initialised here, so a response may carry no list at all rather than an empty one.
        /// </summary>
        public List<Address> DeliveryAddresses;

        /// <summary>
        /// Contains the information whether the customer is authenticated.
        /// </summary>
        public string Authentificated = "False";
    }
}
