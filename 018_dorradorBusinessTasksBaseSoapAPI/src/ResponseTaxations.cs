using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the taxations.
    /// </summary>
    public class ResponseTaxations : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of taxation objects.
        /// </summary>
        public List<Taxation> Taxations;
    }
}
