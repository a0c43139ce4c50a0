/*
 * Validates the EU VAT number in the dialog's new values for the customer save paths. It returns
 * true when no number is given or when the country does not require a format check. The country
 * comes from cboTaxEUCountry or, failing that, from the company country when the number starts
 * with its code. A valid number is written back into sXmlNewValues, and any failure or exception
 * adds a warning and returns false.
 */
using System;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Base.Updates.Addresses
{
	internal static class Common
	{
		internal static bool bValidateVATNumber(Sys.Data.ClientInfo oClientInfo, BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
			{
			string sCountryID;
			string sVATNumber, sErrMsg;
			string sCompanyCountry = Sys.Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, 
				"Country");
			try
			{
				sVATNumber = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtEUVATNumber", "");
				if (string.IsNullOrEmpty(sVATNumber)) return true; // nothing specified
				sCountryID = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboTaxEUCountry", "");
				// The prefix test ignores case: with company country "DE" and the number "de123",
				// sCountryID becomes "DE".
				if (Sys.Data.Extensions.bIsNullOrEmpty(sCountryID)
					&& Sys.Tools.StringFunctions.LCase(sCompanyCountry)
						== Sys.Tools.StringFunctions.LCase(Sys.Tools.StringFunctions.Left(sVATNumber, 2)))
					{ sCountryID = sCompanyCountry; } // try to determine EU country
				if (string.IsNullOrEmpty(sCountryID)) // no EU country
					{
					sErrMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, 
						"Wählen Sie bitte das EU-Land aus.");
					oClientInfo.oErrors.bAdd(0, sErrMsg, "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
					return false;
					}
				string sFCtFCV = "[CheckFormatVAT]";
				string sTabTaxEUCt = "tdTaxEUCountries";
				string sWhrTaxEUCt = "CountryID=" + Sys.Data.Extensions.gs2Sql(sCountryID);
				// Reads the CheckFormatVAT flag for the country from tdTaxEUCountries. False means
				// the number is accepted without a format check.
				bool bNoCheckVatNo = Sys.Data.DataMethods.gbGetDBValue(oClientInfo, 
					sFCtFCV, 
					sTabTaxEUCt, 
					sWhrTaxEUCt, 
					true, 
					Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!bNoCheckVatNo) return true; // No check wanted for that country: okay
				int iU = 0;
				if (BusinessTasks.Base.General.EUUStIDAnalysis.bValidateVATNumber(oClientInfo, sVATNumber, sCountryID, 
					ref iU))
					{
					// Regex.Replace rewrites every txtEUVATNumber element, matching non-greedily,
					// with the number as read above.
					oUpdate.sXmlNewValues = Regex.Replace(oUpdate.sXmlNewValues, 
						"<txtEUVATNumber>.*?</txtEUVATNumber>", 
						"<txtEUVATNumber>"+sVATNumber+"</txtEUVATNumber>");
					return true; // Valid VAT no
					}
				sErrMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, 
				  "Bitte überprüfen Sie die {0} Nummer, sie entspricht nicht der geforderten Formatierung.");
				oClientInfo.oErrors.bAdd(0, string.Format(sErrMsg, "EU USt.ID"), "", 
					Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
				return false;// Invalid VAT no
			    }
			catch (Exception)
			    {
				// Any exception in the steps above, including the database lookup, ends in this
				// generic warning.
				sErrMsg = Sys.Main.Dictionary.gsTranslate(oClientInfo, 
					"Interner Fehler bei der {0} Nummer Prüfung");
				oClientInfo.oErrors.bAdd(0, string.Format(sErrMsg, "EU USt.ID"), "", 
					Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeWarning, 0);
			    return false;
				}
			}
	}
}
