/*
 * Builds a paged address list report through IRptInterface: a translated caption, a column header,
 * one page of rows, and a page count, with no footers. The body query and the page count both use
 * msGetClause, so they filter the same rows, and both alias tdAddresses as "a" so that clause's
 * column references resolve. The optional fields are appended after the fixed columns in both the
 * header and the SELECT, which keeps the columns aligned.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{

	/// <summary>
    /// Anschriftenliste
    /// </summary>
    public class AddressInfo : IRptInterface 
	{
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo,@"Anschriftenliste");
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader rptHead = new clsRptHeader();
			rptHead.gAddItem("40","Nummer");
			rptHead.gAddItem("40","Anrede");
			rptHead.gAddItem("*","Name");
			rptHead.gAddItem("100","Name (Zusatz)");
			rptHead.gAddItem("100","Strasse");
			rptHead.gAddItem("100","Strasse (Zusatz)");
            rptHead.gAddItem("10", "Land");
			rptHead.gAddItem("10","PLZ");
			rptHead.gAddItem("100","Ort");

			// The fixed columns are passed as the exclusion list, so only the remaining configured
			// Addresses fields are added after them.
			ReportingTools.gbAddOptionalFieldsHeader(oClientInfo, rptHead, "Addresses", "AddressNumber,AddrTitle,Name1,Name2,Street,Street2,PostalCode,City,Country");

			rptHead.gbTranslateDescriptions(oClientInfo, "", "*");

			// Sets right alignment on the header item looked up by this CMSEntry expression.
			rptHead.goGetItem("(SELECT CASE WHEN tdAddresses.CMSEntry=-1 THEN 'x' ELSE '' END)").nAlign=wfIRptInterface.PublicEnums.wfEnumAligns.Right;

			return rptHead;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sSQL = ReportingTools.gsGetOptionalFieldsSQL(oClientInfo,"Addresses","AddressNumber,AddrTitle,Name1,Name2,Street,Street2,PostalCode,City,Country","tdAddresses.","a.");
			// Prefixing the comma lets the optional columns follow City directly; when there are
			// none, nothing is inserted.
			if (sSQL.bIsNotNullOrEmpty()) sSQL=","+sSQL;
			sSQL = "SELECT a.AddressID AS EntityAddresses, a.AddressNumber, a.AddrTitle, a.Name1, a.Name2, a.Street, a.Street2, CASE WHEN c.CountryDesc IS NULL THEN '' ELSE c.CountryDesc END, a.PostalCode, a.City "+sSQL+" FROM tdAddresses a "
				+" LEFT JOIN tdCountries c ON c.CountryID = a.Country";

			string sClause = msGetClause(oClientInfo, sParams);
			sSQL += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
			// The sort text is added to the SQL as is, so it is used only if it contains nothing
			// but word characters, dots, commas, whitespace and square brackets.
			if (sOrder.bIsNotNullOrEmpty() && System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"^[\w\.\,\s\[\]]+$"))
				sSQL += " ORDER BY " + sOrder;
			
			Recordset rsData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, System.Convert.ToInt32(lPageSize), sSQL);
			// Each postal code on the page is rewritten in place with a leading "&nbsp;", so
			// "01234" is shown as "&nbsp;01234".
			while (!rsData.EOF)
			{
				rsData["PostalCode"].Value = "&nbsp;" + rsData["PostalCode"].sValue;
				rsData.MoveNext();
			}
			return rsData;
		}
		
		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{

			int lCount = DataMethods.glGetDBCount(oClientInfo, "tdAddresses a", msGetClause(oClientInfo,sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (lCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Rounds up to whole pages: with a page size of 50, 100 rows gives 99/50+1 = 2
				// pages and 101 rows gives 100/50+1 = 3.
				return (lCount-1)/lPageSize + 1;
			}
			return 0;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sSQL = "";
			string sClause;
			bool bShowInactive = XmlFunctions.gsGetXMLText(sParams, "chkShowInactive").bIsNotNullOrEmpty();
			// cboUse is a bit mask of address roles (1 customers, 2 suppliers, 4 prospects, 8
			// representatives, 16 employees, 32 competitors, 64 partners); set bits are ORed, so 5
			// yields the customer EXISTS OR the prospect EXISTS.
			int lSQL = System.Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboUse"));
			if (lSQL != 0)
			{
				// Array der möglichen Adressen auswerten
				if((lSQL & 1) != 0) sSQL += "EXISTS (SELECT AddressID FROM tdCustomers WHERE tdCustomers.AddressID=a.AddressID)"; // Kunden
				if((lSQL & 2) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					sSQL += "EXISTS (SELECT AddressID FROM tdSuppliers WHERE tdSuppliers.AddressID=a.AddressID)"; // Lieferant
				}
				if((lSQL & 4) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					sSQL += "EXISTS (SELECT AddressID FROM tdProspects WHERE tdProspects.AddressID=a.AddressID)"; // Interessent
				}
				if((lSQL & 8) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					sSQL += "EXISTS (SELECT AddressID FROM tdRepresentatives WHERE tdRepresentatives.AddressID=a.AddressID)"; // Ansprechpartner
				}
				if((lSQL & 16) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					sSQL += "EXISTS (SELECT AddressID FROM tdEmployees WHERE tdEmployees.AddressID=a.AddressID)"; // Betriebsangehörige
				}
				if((lSQL & 32) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					sSQL += "EXISTS (SELECT AddressID FROM tdCompetitors WHERE tdCompetitors.AddressID=a.AddressID)"; // Wettbewerber
				}
				if((lSQL & 64) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					sSQL += "EXISTS (SELECT AddressID FROM tdPartners WHERE tdPartners.AddressID=a.AddressID)"; // Partner
				}
				// Wenn mehr als ein Schalter gesetzt, Klammer drumherum zur Separierung
				sSQL = "(" + sSQL + ")";
			}
			sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsGetXMLText(sParams, "FilterClause"));

			string sAttributeClause = XmlFunctions.gsGetXMLText(sParams, "AttributeClause");
			// Attribute conditions refer to tdAddresses, but this query aliases it as "a", so the
			// prefix is rewritten.
			sAttributeClause = StringFunctions.Replace(sAttributeClause, "tdAddresses.","a.",false);
			sSQL = DataTools.gsClauseAnd(sSQL, sAttributeClause);

            // Each entry pairs a parameter name with a condition template in which $1 stands for
            // the value, for gsBuildClauseFromXML to fill in.
            sClause = "txtMatchcodeFrom:Matchcode>='$1';txtMatchcodeTo:Matchcode<='$1';txtCountry:Country='$1';txtPostalCodeFrom:PostalCode>='$1';txtPostalCodeTo:PostalCode<='$1';cboAddressGroups:AddressGroup='$1'";
            sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
            sClause = "cboAdressSource:AdressSource='$1';cboMarketingAttribute:MarketingAttribute='$1';cboAddrRepresentativeID:AddrRepresentativeID='$1';cboAccessFlag:AccessFlag='$1'";
            sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

			// Inactive addresses are excluded unless chkShowInactive has any value.
			if(!bShowInactive) sSQL = DataTools.gsClauseAnd(sSQL, "a.InActive=0");

			string xLinkType = XmlFunctions.gsGetXMLText(sParams, "cboAddressLinkType");
			int nLinkType, lLinkAddress;
			// The link filter applies only when a link type is chosen and txtLinkAddress converts
			// to a nonzero number; it keeps addresses stored as a delivery address of that address
			// with that link type.
			if(xLinkType.bIsNotNullOrEmpty())
			{
				nLinkType = DataTypeFunctions.glCInt(xLinkType);
				lLinkAddress = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtLinkAddress"));
				if (lLinkAddress != 0)
					sSQL = sSQL.gsClauseAnd("EXISTS(SELECT * FROM tdDeliveryAddresses da WHERE da.AddressID=" + lLinkAddress + " AND da.LinkType=" + nLinkType + " AND da.DeliveryAddressID=a.AddressID)");
			}

			// The permission clause is written against tdAddresses and gets the same prefix
			// rewrite to "a.".
			string xClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
			if (xClause.bIsNotNullOrEmpty())
			{
				xClause=StringFunctions.Replace(xClause, "tdAddresses.","a.",false);
				sSQL=DataTools.gsClauseAnd(sSQL, xClause);
			}

			return sSQL;
		}
	}
}
