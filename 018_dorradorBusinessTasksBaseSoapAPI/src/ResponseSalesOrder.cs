namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the values returned after adding a new sales order.
    /// </summary>
    public class ResponseSalesOrder : SoapAPIResponse
    {
        /// <summary>
        /// Contains the customer information.
        /// </summary>
        public Customer Customer;

        /// <summary>
        /// Contains the base payment address.
        /// </summary>
        public Address PaymentAddress;

        /// <summary>
        /// Contains the order address.
        /// </summary>
        public Address OrderAddress;

        /// <summary>
        /// Contains the delivery address.
        /// </summary>
        public Address DeliveryAddress;

        /// <summary>
        /// Contains the order.
        /// </summary>
        public Order Order;
    }
}
