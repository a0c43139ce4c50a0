/*
 * Holds one postal address copied from an eBay API AddressType and exposes it through read-only
 * properties. The fields are set only by gbInitializeAddressType, so until it is called every
 * string is null and the country is 0. That method copies a source field only when it carries a
 * value. A field whose source is null therefore keeps whatever it held before, which lets repeated
 * calls fill in gaps without clearing data.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Ebay
{
	/// <summary>
	/// Summary description for Address.
	/// </summary>
	public class Address
	{
		private string msAddressID;
		private string msCity;
		private string msCompany;
		private int mlCountry;
		private string msName;
		private string msPhoneNr;
		private string msPostalCode;
		private string msStateOrProvince;
		private string msStreet;
		private string msStreet2;
		private string msCountryName;

		public string sAddressID
		{
			get
			{
				return msAddressID;
			}
		}

		public string sCity
		{
			get
			{
				return msCity;
			}
		}

		public string sCompany
		{
			get
			{
				return msCompany;
			}
		}

		public int lCountry
		{
			get
			{
				return mlCountry;
			}
		}

		public string sName
		{
			get
			{
				return msName;
			}
		}

		public string sPhoneNr
		{
			get
			{
				return msPhoneNr;
			}
		}

		public string sPostalCode
		{
			get
			{
				return msPostalCode;
			}
		}

		public string sStateOrProvince
		{
			get
			{
				return msStateOrProvince;
			}
		}

		public string sStreet
		{
			get
			{
				return msStreet;
			}
		}

		public string sStreet2
		{
			get
			{
				return msStreet2;
			}
		}

		public string sCountryName
		{
			get
			{
				return msCountryName;
			}
		}

		/// <summary>
		/// Copies each non-null field of the API object into this instance and always returns true.
		/// The object must not be null, because its members are read without a check.
		/// </summary>
		public bool gbInitializeAddressType(com.ebay.developer.AddressType oAddressType)
		{
			if (oAddressType.AddressID != null)
				msAddressID = oAddressType.AddressID;
			if (oAddressType.CityName != null)
				msCity = oAddressType.CityName;
			if (oAddressType.CompanyName != null)
				msCompany = oAddressType.CompanyName;
			// The country enum is stored as its integer value, and only when the API marks it as
			// specified.
			if (oAddressType.CountrySpecified)
				mlCountry = (int)oAddressType.Country;
			if (oAddressType.Name != null)
				msName = oAddressType.Name;
			// A phone text equal to "Invalid Request" is skipped, so the stored number is left as
			// it was.
			if (oAddressType.Phone != null && oAddressType.Phone != "Invalid Request")
				msPhoneNr = oAddressType.Phone;
			if (oAddressType.PostalCode != null)
				msPostalCode = oAddressType.PostalCode;
			if (oAddressType.StateOrProvince != null)
				msStateOrProvince = oAddressType.StateOrProvince;
			if (oAddressType.Street1 != null)
				msStreet = oAddressType.Street1;
			if (oAddressType.Street2 != null)
				msStreet2 = oAddressType.Street2;
			if (oAddressType.CountryName != null)
				msCountryName = oAddressType.CountryName;
			return true;
		}

		public Address()
		{
		}
	}
}
