using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the tax business partners.
    /// </summary>
    public class ResponseTaxBusinessPartners : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of tax business partner objects.
        /// </summary>
        public List<TaxBusinessPartner> TaxBusinessPartners;
    }
}
