/*
 * Purchase order delete response, adding nothing to SoapAPIResponse.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseDeletePurchaseOrder : SoapAPIResponse {}
}
