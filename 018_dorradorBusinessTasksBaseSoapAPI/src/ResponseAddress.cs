namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the address data of the response.
    /// </summary>
    public class ResponseAddress : SoapAPIResponse
    {
        /// <summary>
        /// Contains the properties of the address.
        /// </summary>
        public Address Address;
    }
}
