using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the customer data of the response.
    /// </summary>
    public class ResponseCustomer : SoapAPIResponse
    {
        /// <summary>
        /// Contains the properties of the customer.
        /// </summary>
        public Customer Customer;

        /// <summary>
        /// Left null unless filled; callers should not assume an empty list when no other customers
        /// exist.
        /// </summary>
        public List<Customer> ExistingCustomers;
    }
}
