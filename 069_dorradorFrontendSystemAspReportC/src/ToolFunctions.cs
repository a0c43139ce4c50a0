/*
 * Builds HTML address blocks for report fields, one div per address line, with every value
 * HTML-encoded. gsGetAddressBlock takes the parts as separate strings. gsGetAddressBlockPOBox
 * reads them from a recordset row plus a lookup in tdAddresses, and prefers a PO box over the
 * street. Both finish with a country line from msGetCountryPostal.
 */
using System.Net;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspReportCustomFields
{
	internal class ToolFunctions
	{
		public static string gsGetAddressBlock(ClientInfo oClientInfo, int lDivisionNr, string sAddrTitle, string sName1, string sName2, string sStreet, string sStreet2, string sCountry, string sPostalCode, string sCity, string sContactName, bool bHideContact)
		{
			string result = "";
			// The title goes before Name1 with a space, so a title "Dr" and a name "Smith" give
			// "Dr Smith".
			if (sAddrTitle.bIsNotNullOrEmpty())
				sName1 = sAddrTitle + " " + sName1;
			// The first name line is written even when empty, unlike Name2, the contact and
			// Street2, which are skipped when empty.
			result += $"<div>{WebUtility.HtmlEncode(sName1)}</div>";
			if (sName2.bIsNotNullOrEmpty())
			{
				result += $"<div>{WebUtility.HtmlEncode(sName2)}</div>";
			}
            // The contact line needs both bHideContact false and a non-empty contact name.
            if (!bHideContact && sContactName.bIsNotNullOrEmpty())
            {
                result += $"<div>{WebUtility.HtmlEncode(sContactName)}</div>";
            }
            result += $"<div>{WebUtility.HtmlEncode(sStreet)}</div>";
			if (sStreet2.bIsNotNullOrEmpty())
			{
				result += $"<div>{WebUtility.HtmlEncode(sStreet2)}</div>";
			}
			// A non-breaking space keeps the postal code and city together on one rendered line.
			result += $"<div>{WebUtility.HtmlEncode(sPostalCode)}&nbsp;{WebUtility.HtmlEncode(sCity)}</div>";
            sCountry = msGetCountryPostal(oClientInfo, sCountry, lDivisionNr);
			if (sCountry.bIsNotNullOrEmpty())
			{
				result += $"<div>{WebUtility.HtmlEncode(sCountry)}</div>";
			}
			return result;
		}

		public static string gsGetAddressBlockPOBox(ClientInfo oClientInfo, Recordset rs)
		{
			FastString oAddressBlock = new FastString();
			string sName1Address = rs["Name1"].sValue;
			string sName2Address = rs["Name2"].sValue;
			// For private addresses, both name lines are replaced by the two lines
			// gGetPrivateAddressLines builds from the names, address title and contact title.
			if (rs["IsPrivateAddress"].bValue)
			{
				string sAddrLine1 = "";
				string sAddrLine2 = "";
				SalesOrderTools.gGetPrivateAddressLines(oClientInfo, rs["Name1"].sValue, rs["Name2"].sValue, rs["AddrTitle"].sValue, rs["AddrContactTitle"].sValue, ref sAddrLine1, ref sAddrLine2);
				sName1Address = sAddrLine1;
				sName2Address = sAddrLine2;
			}
			oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(sName1Address)}</div>");
			if (sName2Address.bIsNotNullOrEmpty()) 
				oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(sName2Address)}</div>");

			// The PO box fields are looked up by the row's Address-ID, and fr is read by position
			// in the order of the column list.
			var fr = DataMethods.gfrsGetFastRecordset(oClientInfo, "POBox, POPostalCode, POCity", "tdAddresses", "AddressID=" + rs["Address-ID"].lValue, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sPOBox = fr[0].sValue;
			string sPOPostalCode = fr[1].sValue;
			string sPOCity = fr[2].sValue;
			if (sPOBox.bIsNotNullOrEmpty())
			{
				oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(sPOBox)}</div>");
                // When the PO box has no postal code of its own, the row's postal code and city
                // are used with the box instead.
                if (sPOPostalCode.bIsNotNullOrEmpty())
                {
                    oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(sPOPostalCode)}&nbsp;{WebUtility.HtmlEncode(sPOCity)}</div>");
                }
                else
                {
                    oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(rs["PostalCode"].sValue)}&nbsp;{WebUtility.HtmlEncode(rs["City"].sValue)}</div>");
                }
			}
			else
			{
				oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(rs["Street"].sValue)}</div>");
				if (rs["Street2"].sValue.bIsNotNullOrEmpty())
					oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(rs["Street2"].sValue)}</div>");
				oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(rs["PostalCode"].sValue)}&nbsp;{WebUtility.HtmlEncode(rs["City"].sValue)}</div>");
			}

			var sCountry = msGetCountryPostal(oClientInfo, rs["Country"].sValue, rs["DivisionNr"].lValue);
			if (sCountry.bIsNotNullOrEmpty())
			{
				oAddressBlock.bAppend($"<div>{WebUtility.HtmlEncode(sCountry)}</div>");
			}

			return oAddressBlock.sString;
		}

		private static string msGetCountryPostal(ClientInfo oClientInfo, string sCountry, int lDivisionNr)
		{
			// The division-specific country name from tdCountryPostals wins. If it is empty, the
			// general tdCountries entry is used. An empty final result adds no country line.
			string sCountryPostal = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal", "tdCountryPostals", "DivisionNr=" + lDivisionNr + " AND CountryID=" + DataTools.gsStr2Sql(sCountry), "");
            if (sCountryPostal.bIsNullOrEmpty())
            {
                sCountryPostal = DataMethods.gsGetDBValue(oClientInfo, "CountryPostal", "tdCountries", "CountryID=" + DataTools.gsStr2Sql(sCountry), "");
            }

            return sCountryPostal;
        }
	}
}
