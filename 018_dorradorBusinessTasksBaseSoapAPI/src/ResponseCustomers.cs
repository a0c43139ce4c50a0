namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the info about customers
    /// </summary>
    public class ResponseCustomers : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of customer objects.
        /// </summary>
        public System.Collections.Generic.List<Customer> Customers;
    }
}
