using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class PublicEnums
    {


        /// <summary>
        /// Can be NoReference / Document / SalesContact
        /// </summary>
		public enum wfEnumNewsletterReferenceType
		{
			NoReference = 0,
			Document = 6000,
			SalesContact = 7400
		}


        /// <summary>
        /// Can be NotSet / Yes / No
        /// </summary>
		public enum wfEnumNewsletterRegistrationState
		{
			NotSet = 0,
			Yes = 1,
			No = 2
		}


		/// <summary>
		/// Gross is -1, not 1. Code that tests the value for nonzero treats Gross as true.
		/// </summary>
		public enum wfEnumPriceType
		{
			Net = 0,
			Gross = -1
		}


    }
}
