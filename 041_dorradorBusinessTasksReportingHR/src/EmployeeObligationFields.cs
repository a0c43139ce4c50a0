/*
 * Produces a paged tabular report of employee records, joining employee rows with address, agency,
 * batch-number and bank-identifier data, and implements IRptInterface so a report host can drive
 * it. The host reads the caption and header, fetches each page of rows from grsGetRptBody, asks
 * glGetRptPageCount for the number of pages, and requests a group title through
 * gsGetRptInfoString. Filter values arrive as XML text in sParams and are read again by each
 * method, so no state is kept between calls. The header and the body query both depend on the same
 * DSGVO_Birthday permission check, and the body and count queries apply the same filters, so
 * columns and pages line up.
 */
using System;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;




namespace dorrador.BusinessTasks.Reporting.HRM
{
	/// <summary>
	/// Holds no fields; every method works only from its ClientInfo and sParams arguments.
	/// </summary>
	public class EmployeeObligationFields : IRptInterface

	{
		
		/// <summary>
		/// Returns the translated fixed caption; sParams is not read, so the caption is the same
		/// for every filter set.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
	 	{
			string sCaption;
				
			sCaption = Dictionary.gsTranslate(oClientInfo,"Personalmanagement - Mitarbeiter");
			return sCaption;
		}
		
		/// <summary>
		/// Only the group-title request produces output; every other info string kind yields an
		/// empty string.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sResult = "";
			string psaID;
			string psaName;
			string psaNumber;

			if(nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// The group value is taken as an agency ID; glCInt turns it into an integer before
				// it is placed in the WHERE text of the two lookups below.
				psaID=XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
				// Two separate lookups fetch the name and the number from the same agency row,
				// both keyed by the converted ID.
				psaName=DataMethods.gsGetDBValue(oClientInfo, "PSAName", "tdHRMPersonalServiceAgencies", "PSAID=" + DataTypeFunctions.glCInt(psaID), "");
				psaNumber=DataMethods.gsGetDBValue(oClientInfo, "PSANumber", "tdHRMPersonalServiceAgencies", "PSAID=" + DataTypeFunctions.glCInt(psaID), "");

				// Builds a borderless one-row HTML table with two 200px bold cells, each holding a
				// translated label, a non-breaking space and the looked-up value as it came from
				// the database.
				sResult = "<table style='border:none'><tr><td width=200px style='border:none'><b>" + Dictionary.gsTranslate(oClientInfo,"PSA-Name") + ":&nbsp;" + psaName + 
					"</b></td><td width=200px style='border:none'><b>" + Dictionary.gsTranslate(oClientInfo,"PSA-Nummer") + ":&nbsp;" + psaNumber + "</b></td></TR></table>";

			}
			else
			{
				sResult = "";
			}
			return sResult;
 		}
		
		/// <summary>
		/// Columns are added in the order the body query returns its data columns, each as a width
		/// string and a caption; the captions are translated in one pass at the end.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oRptHeader = new clsRptHeader();;

			oRptHeader.gAddItem("90","MA-Nummer");
			oRptHeader.gAddItem("90","PSA-Nummer");
			oRptHeader.gAddItem("120","Vorname");
			oRptHeader.gAddItem("*","Nachname");
			oRptHeader.gAddItem("150","Strasse");
			oRptHeader.gAddItem("120","PLZ,Ort");
			oRptHeader.gAddItem("90","MA-Gruppe");
			oRptHeader.gAddItem("50","Betriebsstätte");
			// The birthdate column exists only when the user has the DSGVO_Birthday task
			// permission; grsGetRptBody runs the same check to decide whether to select
			// tdEmployees.Birthdate, so the two checks must stay identical or every later column
			// shifts by one position.
			if(Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
			{
				oRptHeader.gAddItem("50","Geburtsdatum");
			}

			
			oRptHeader.gAddItem("50","Geschlecht");
			oRptHeader.gAddItem("50","Geburtsort");
			oRptHeader.gAddItem("50","Geburtsland");
			oRptHeader.gAddItem("50","Soz.Ver.Nr");
			oRptHeader.gAddItem("50","Familienstand");
			oRptHeader.gAddItem("50","Staatsangeh.");
			oRptHeader.gAddItem("50","Aufenthaltserl.");
			oRptHeader.gAddItem("50","Arbeitserlaub.");
			oRptHeader.gAddItem("50","Schwerbehind.");
			oRptHeader.gAddItem("50","% Behind.");
			oRptHeader.gAddItem("50","zust.Dispon.");
			oRptHeader.gAddItem("50","Beginn Tät.");
			oRptHeader.gAddItem("50","Zeitmodell");
			oRptHeader.gAddItem("50","Ende Tät.");
			oRptHeader.gAddItem("50","Status");
			oRptHeader.gAddItem("50","Fallpausch.");
			oRptHeader.gAddItem("50","Prämie1");
			oRptHeader.gAddItem("50","Prämie2");
			oRptHeader.gAddItem("50","Vertragsnr.");
			oRptHeader.gAddItem("50","Angestellt als");
			oRptHeader.gAddItem("50","Ausgeübter Beruf");
			oRptHeader.gAddItem("50","Ausbildung");
			oRptHeader.gAddItem("50","Bundesland");
			oRptHeader.gAddItem("50","Finanzamt");
			oRptHeader.gAddItem("50","Steuerklasse");
			oRptHeader.gAddItem("50","Anz.KinderFB");
			oRptHeader.gAddItem("50","Konfession LAN");
			oRptHeader.gAddItem("50","Konfession Partner");
			oRptHeader.gAddItem("50","Jahresfreibetrag");
			oRptHeader.gAddItem("50","Monatsfreibetrag");
			oRptHeader.gAddItem("50","Krankenkasse");
			oRptHeader.gAddItem("50","Privat vers.");
			oRptHeader.gAddItem("50","Bruttovergütung");
			oRptHeader.gAddItem("50","vereinb.Std.Lohn");
			oRptHeader.gAddItem("50","Konto");
			oRptHeader.gAddItem("50","BLZ");
			oRptHeader.gAddItem("50","Abw.Kontoinhaber");
			oRptHeader.gAddItem("50","PLZ");
			oRptHeader.gAddItem("50","Ort");
			oRptHeader.gAddItem("50","Urlaubsanspruch");

			// Translates all captions added above for the current client.
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
		
			return oRptHeader;
		}
		
		/// <summary>
		/// Builds one SQL statement from the filters in sParams, appends the ordering, and fetches
		/// only page lPage at the reporting page size.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs = null;
			string sStr;
			string sOrder = "";
			int lPageSize;
			short dorder;
			short dgroup;
			string sDateFrom;
			string sDateTo;
			string sPSAID;
			string sNameFrom;
			string sNameTo;
			// The permission clause limits the rows to employees this client may see; it is
			// appended with AND only when it is not empty.
			string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Employees", "");


			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);


			sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");

			sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
			// A date-only upper bound is extended to 23:59:59 so employees entering at any time on
			// that last day are included; a value that already contains a colon is taken as a full
			// date and time and left as it is.
			if(sDateTo.bIsNotNullOrEmpty() == true && StringFunctions.InStr(1, sDateTo, ":", true)==0) 
			{
				sDateTo = sDateTo + " 23:59:59";
			}
	
			sNameFrom = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom", "");
			sNameTo = XmlFunctions.gsGetXMLText(sParams, "txtNameTo", "");
			sPSAID = XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");
			// Both combo values are parsed with Convert.ToInt16, which throws on text that is not
			// a number, including an empty string.
			dgroup = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup", ""));
			dorder = Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));

			// The two statements differ only in tdEmployees.Birthdate, which is selected just
			// under this permission, matching the header built in goGetRptHeader.
			if(Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
			{
				// The 0=0 condition lets every optional filter start with AND. Each filter is
				// added only when its parameter is non-empty: an entry date range, an agency ID,
				// and a range on Name2; dates and names pass through the SQL formatting helpers
				// and the agency ID through glCInt before concatenation.
				sStr = "SELECT  tdEmployees.EmployeeID AS ENTITYHRMEmployees,  tdEmployees.EmployeeNumber,  tdHRMPersonalServiceAgencies.PSANumber,  tdAddresses.Name1,tdAddresses.Name2,  tdAddresses.Street,  tdAddresses.PostalCode +','+ tdAddresses.City,  tdEmployees.EmployeeGroup,  tdEmployees.Division,  tdEmployees.Birthdate,  tdEmployees.sex,  tdEmployees.birthlocation,  tdEmployees.birthland,  tdEmployees.bfanumber,  tdEmployees.familystatus,  tdEmployees.nationality,  '',  tdEmployees.EmploymentPermit,  tdEmployees.IsDisabled,  tdEmployees.IsDisabledPercent,  '',  tdEmployees.EntryDate,  tdEmployees.EmployeeTimeModelID,  tdEmployees.ExitDate,  tdEmployees.EmployeeState,  tdEmployees.Calc1,  tdEmployees.Calc2,  tdEmployees.Calc3,  tdHRMBatchNumbers.BatchNumber,  tdEmployees.EmploymentFunctionID,  tdEmployees.professionid,  tdEmployees.Education,  tdEmployees.FederalStateID,  tdEmployees.FinancialOfficeID,  tdEmployees.TaxationClass,  tdEmployees.TaxationChildFree,  tdEmployees.Confession,  tdEmployees.ConfessionPartner,  tdEmployees.TaxationFreeAmountYear,  tdEmployees.TaxationFreeAmountMonth,  tdEmployees.HealthInsuranceCompanyID,  tdEmployees.IsFreeHealthInsuranceMember,  tdEmployees.MonthlyIncomingGross,  tdEmployees.HourIncomingGross,  tdEmployees.BankInstitutAccountNumber,  tdBankIdentifiers.GuideNumber,  tdEmployees.BankInstitutAccountOwnerName,  tdEmployees.BankInstitutAccountOwnerPostalCode,  tdEmployees.BankInstitutAccountOwnerCity,  tdEmployees.HolidayEntitlement" +
						"  FROM " +
						"  tdEmployees left join tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID" +
						"  left join tdHRMBatchNumbers ON tdEmployees.BatchNumberID=tdHRMBatchNumbers.BatchNumberID" +
						"  left join tdHRMPersonalServiceAgencies ON tdEmployees.PSAID=tdHRMPersonalServiceAgencies.PSAID" +
						"  left join tdBankIdentifiers ON tdEmployees.BankIdentifierID=tdBankIdentifiers.BankID  WHERE " + 
						" 0=0  "+ 
						BasicFunctions.IIf(sDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + DataTools.gsDateTime2Sql(sDateFrom), "")+ 
						BasicFunctions.IIf(sDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + DataTools.gsDateTime2Sql(sDateTo), "")+ 
						BasicFunctions.IIf(sPSAID.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + DataTypeFunctions.glCInt(sPSAID), "")+ 
						BasicFunctions.IIf(sNameFrom.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(sNameFrom), "")+ 
						BasicFunctions.IIf(sNameTo.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(sNameTo), "")+ 
						BasicFunctions.IIf(sEntityPermissionClause.bIsNotNullOrEmpty(), " AND " + sEntityPermissionClause, "");
			}
			else
			{
				// Same statement and filters without the birthdate column, so that column is
				// absent from the data whenever the header omits it.
				sStr = "SELECT  tdEmployees.EmployeeID AS ENTITYHRMEmployees,  tdEmployees.EmployeeNumber,  tdHRMPersonalServiceAgencies.PSANumber,  tdAddresses.Name1,tdAddresses.Name2,  tdAddresses.Street,  tdAddresses.PostalCode +','+ tdAddresses.City,  tdEmployees.EmployeeGroup,  tdEmployees.Division,  tdEmployees.sex,  tdEmployees.birthlocation,  tdEmployees.birthland,  tdEmployees.bfanumber,  tdEmployees.familystatus,  tdEmployees.nationality,  '',  tdEmployees.EmploymentPermit,  tdEmployees.IsDisabled,  tdEmployees.IsDisabledPercent,  '',  tdEmployees.EntryDate,  tdEmployees.EmployeeTimeModelID,  tdEmployees.ExitDate,  tdEmployees.EmployeeState,  tdEmployees.Calc1,  tdEmployees.Calc2,  tdEmployees.Calc3,  tdHRMBatchNumbers.BatchNumber,  tdEmployees.EmploymentFunctionID,  tdEmployees.professionid,  tdEmployees.Education,  tdEmployees.FederalStateID,  tdEmployees.FinancialOfficeID,  tdEmployees.TaxationClass,  tdEmployees.TaxationChildFree,  tdEmployees.Confession,  tdEmployees.ConfessionPartner,  tdEmployees.TaxationFreeAmountYear,  tdEmployees.TaxationFreeAmountMonth,  tdEmployees.HealthInsuranceCompanyID,  tdEmployees.IsFreeHealthInsuranceMember,  tdEmployees.MonthlyIncomingGross,  tdEmployees.HourIncomingGross,  tdEmployees.BankInstitutAccountNumber,  tdBankIdentifiers.GuideNumber,  tdEmployees.BankInstitutAccountOwnerName,  tdEmployees.BankInstitutAccountOwnerPostalCode,  tdEmployees.BankInstitutAccountOwnerCity,  tdEmployees.HolidayEntitlement" +
				"  FROM " +
				"  tdEmployees left join tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID" +
				"  left join tdHRMBatchNumbers ON tdEmployees.BatchNumberID=tdHRMBatchNumbers.BatchNumberID" +
				"  left join tdHRMPersonalServiceAgencies ON tdEmployees.PSAID=tdHRMPersonalServiceAgencies.PSAID" +
				"  left join tdBankIdentifiers ON tdEmployees.BankIdentifierID=tdBankIdentifiers.BankID  WHERE " + 
				" 0=0  "+ 
				BasicFunctions.IIf(sDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + DataTools.gsDateTime2Sql(sDateFrom), "")+ 
				BasicFunctions.IIf(sDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + DataTools.gsDateTime2Sql(sDateTo), "")+ 
				BasicFunctions.IIf(sPSAID.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + DataTypeFunctions.glCInt(sPSAID), "")+ 
				BasicFunctions.IIf(sNameFrom.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(sNameFrom), "")+ 
				BasicFunctions.IIf(sNameTo.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(sNameTo), "")+ 
				BasicFunctions.IIf(sEntityPermissionClause.bIsNotNullOrEmpty(), " AND " + sEntityPermissionClause, "");
				
			}


			switch (dgroup)
			{
				case 0: //keine
				{
					break;
				}
				case 1: //Personalentwicklungsstelle (DB-Tabelle HRMPersonalServiceAgencies)
				{
					break;
				}
				default:
				{
					break;
				}
			}

			// Ordering always ends with Name2 then Name1; option 1 sorts first by agency name,
			// option 2 by agency number, and 3 or any other value sorts by name only. Example:
			// cboOrder 2 gives ORDER BY PSANumber, Name2, Name1.
			switch (dorder)
			{
				case 1: //PSA-Name
				{
					sOrder = "tdHRMPersonalServiceAgencies.PSAName,tdAddresses.Name2,tdAddresses.Name1";
					break;
				}
				case 2: //PSA-Nummer
				{
					sOrder = "tdHRMPersonalServiceAgencies.PSANumber,tdAddresses.Name2,tdAddresses.Name1";
					break;
				}
				case 3: //MA-Name
				default:
				{
					sOrder = "tdAddresses.Name2,tdAddresses.Name1";
					break;
				}
			}

			sStr = sStr + " ORDER BY " + sOrder;
		            
			// The page number and page size are passed along with the full ordered statement, and
			// the helper returns only that page's rows.
			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sStr);

			return rs;
		}
		
		/// <summary>
		/// No report footer is produced; the method returns null and leaves sRepeatParam unchanged.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		
		/// <summary>
		/// No footer is produced for any group value; the method returns null.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		
		/// <summary>
		/// Counts the rows matching the same filters as grsGetRptBody and divides them into pages
		/// of the reporting page size; sInfoText is not changed.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageCount;
			int lRecCount; 
			string sStr;
			Recordset rs;
			string sDateFrom;
			string sDateTo;
			string sPSAID;
			string sNameFrom;
			string sNameTo;
			string sEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Employees", "");


			int lPageSize;

			sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
			sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
			// Same end-of-day extension as in grsGetRptBody, so the count covers the same rows as
			// the pages.
			if (sDateTo.bIsNotNullOrEmpty() == true && StringFunctions.InStr(1, sDateTo, ":", true) == 0)
			{
				sDateTo = sDateTo + " 23:59:59";
			}
            
			sNameFrom = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom", "");
			sNameTo = XmlFunctions.gsGetXMLText(sParams, "txtNameTo", "");
			sPSAID = XmlFunctions.gsGetXMLText(sParams, "txtPSAID", "");

			// The count joins only addresses and agencies, the tables its filters refer to; the
			// batch-number and bank-identifier joins of the body are left out.
			sStr = "SELECT COUNT(*) FROM " +
				"  tdEmployees left join tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID" +
				"  left join tdHRMPersonalServiceAgencies ON tdEmployees.PSAID=tdHRMPersonalServiceAgencies.PSAID" +
				"  WHERE" +
				" 0=0 " +
				BasicFunctions.IIf(sDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >="+ DataTools.gsDateTime2Sql(sDateFrom), "")+
				BasicFunctions.IIf(sDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <="+ DataTools.gsDateTime2Sql(sDateTo), "")+
				BasicFunctions.IIf(sPSAID.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID ="+ DataTypeFunctions.glCInt(sPSAID), "")+
				BasicFunctions.IIf(sNameFrom.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(sNameFrom),"")+
				BasicFunctions.IIf(sNameTo.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(sNameTo), "")+
				BasicFunctions.IIf(sEntityPermissionClause.bIsNotNullOrEmpty(), " AND " + sEntityPermissionClause, "");

			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sStr);
			// The single result column holds the count.
			lRecCount = rs.get_Fields(0).lValue;

			if (lRecCount > 0)
            {
				lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Integer division rounds up: 45 rows at page size 20 give (44 / 20) + 1 = 3
				// pages, and 40 rows give (39 / 20) + 1 = 2.
				lPageCount = Convert.ToInt32((lRecCount - 1) / lPageSize + 1);
				return lPageCount;
			}

            else
            {
				// With no matching rows the report has zero pages and the page size is not read.
				return 0;
            }

		}

		/// <summary>
		/// Returns an empty string whatever the arguments are.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
			string sCls = "";

			return sCls;
        }

	
	}
}
