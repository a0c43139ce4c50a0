using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Base.General
{
	/// <summary>
	/// Format check of an EU VAT identification number (USt-IdNr.) by the number layout of its
	/// country (country prefix optional, blanks, dots and dashes ignored).
	/// </summary>
	public static class EUUStIDAnalysis
	{
		private static readonly Dictionary<string, string> moFormats = new Dictionary<string, string>
		{
			{"AT", @"U\d{8}"}, {"BE", @"[01]\d{9}"}, {"BG", @"\d{9,10}"}, {"CY", @"\d{8}[A-Z]"}, {"CZ", @"\d{8,10}"},
			{"DE", @"\d{9}"}, {"DK", @"\d{8}"}, {"EE", @"\d{9}"}, {"EL", @"\d{9}"}, {"ES", @"[A-Z0-9]\d{7}[A-Z0-9]"},
			{"FI", @"\d{8}"}, {"FR", @"[A-Z0-9]{2}\d{9}"}, {"HR", @"\d{11}"}, {"HU", @"\d{8}"}, {"IE", @"\d[A-Z0-9+*]\d{5}[A-Z]{1,2}"},
			{"IT", @"\d{11}"}, {"LT", @"\d{9}|\d{12}"}, {"LU", @"\d{8}"}, {"LV", @"\d{11}"}, {"MT", @"\d{8}"},
			{"NL", @"\d{9}B\d{2}"}, {"PL", @"\d{10}"}, {"PT", @"\d{9}"}, {"RO", @"\d{2,10}"}, {"SE", @"\d{12}"},
			{"SI", @"\d{8}"}, {"SK", @"\d{10}"}, {"XI", @"\d{9}|\d{12}|GD\d{3}|HA\d{3}"}
		};

		/// <summary>
		/// True when sVATNumber has the layout of sCountryID (GR counts as EL); a country without a
		/// known layout passes. lResult: 0 valid, 1 wrong layout.
		/// </summary>
		public static bool bValidateVATNumber(Sys.Data.ClientInfo oClientInfo, string sVATNumber, string sCountryID, ref int lResult)
		{
			string sCountry = sCountryID.ToUpperInvariant() == "GR" ? "EL" : sCountryID.ToUpperInvariant();
			string sNumber = Regex.Replace(sVATNumber.ToUpperInvariant(), @"[\s.\-]", "");
			if (sNumber.StartsWith(sCountry) || (sCountry == "EL" && sNumber.StartsWith("GR"))) sNumber = sNumber.Substring(2);
			lResult = 0;
			if (!moFormats.ContainsKey(sCountry)) return true;
			if (Regex.IsMatch(sNumber, "^(" + moFormats[sCountry] + ")$")) return true;
			lResult = 1;
			return false;
		}
	}
}
