namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains one order
    /// </summary>
    public class ResponsePurchaseOrder : SoapAPIResponse
    {
        /// <summary>
        /// The single order returned by the call.
        /// </summary>
        public PurchaseOrder PurchaseOrder;
    }
}
