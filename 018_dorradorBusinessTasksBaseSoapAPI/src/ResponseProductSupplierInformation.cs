/*
 * A SOAP API response carrying a single ProductSupplierInformation in a public field.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseProductSupplierInformation : SoapAPIResponse
    {
        public ProductSupplierInformation ProductSupplierInformation;
    }
}
