/*
 * A SOAP API response that adds a public list of ProductCustomerInformation records to its base.
 */
using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ResponseProductCustomerInformations : SoapAPIResponse
    {
        public List<ProductCustomerInformation> ProductCustomerInformations;
    }
}
