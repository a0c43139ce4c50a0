/*
 * A SOAP API response that adds one Device to the inherited response data.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseDevice : SoapAPIResponse
    {
        public Device Device;
    }
}
