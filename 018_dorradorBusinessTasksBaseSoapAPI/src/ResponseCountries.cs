using System.Collections.Generic;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Contains the countries.
    /// </summary>
    public class ResponseCountries : SoapAPIResponse
    {
        /// <summary>
        /// Contains a list of country objects.
        /// </summary>
        public List<Country> Countries;
    }
}
