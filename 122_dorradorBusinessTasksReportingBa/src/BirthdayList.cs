/*
 * Builds a paged birthday report over contacts joined to their company addresses. mbCheckDates
 * validates the From/To range; gsGetRptInfoString reports that error or a missing DSGVO_Birthday
 * permission, and the page count is 0 in either case. The header and mCreateSELECT read the same
 * checkboxes, so the optional age, company and address columns appear in both or in neither.
 * msGetClause builds a month-and-day window that ignores the year and ANDs it with the filters
 * from msGetClause2. The body and the count share msGetTables and msGetClause, so they see the
 * same rows.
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
	/// Geburtstagsliste
	/// </summary>
	public class BirthdayList : IRptInterface 
	{
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo,@"Geburtstagsliste");
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sErr = "";
			// The date check runs first, so an invalid range is reported even to users who lack
			// the permission; an empty return means the report can run.
			if(!mbCheckDates(oClientInfo, sParams, ref sErr)) return sErr;

			// check Berechtigung
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
			{
				return Dictionary.gsTranslate(oClientInfo, "Sie haben keine Berechtigung für die Geburtstage");
			}
			return "";
		}

		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			// Style 0 shows the full date; without chkShowYearOfBirth the year is dropped, and the
			// permission check runs afterwards so that a missing permission hides the column
			// whatever was chosen before.
			wfIRptInterface.PublicEnums.wfEnumStyles enStyle = 0;
			clsRptHeader rptHead = new clsRptHeader();
			bool bShowCompanyName = XmlFunctions.gsGetXMLText(sParams, "chkShowCompanyName").bIsNotNullOrEmpty();
			bool bShowCompanyAddress = XmlFunctions.gsGetXMLText(sParams, "chkShowCompanyAddress").bIsNotNullOrEmpty();
			bool bShowAge = XmlFunctions.gsGetXMLText(sParams, "chkShowAge").bIsNotNullOrEmpty();
			bool bShowYearOfBirth = XmlFunctions.gsGetXMLText(sParams, "chkShowYearOfBirth").bIsNotNullOrEmpty();
			if (!bShowYearOfBirth)
			{
				enStyle =  wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleDateNoYear;
			}
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
			{
				enStyle = wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;
			}
			rptHead.gAddItem("80","Geburtstag", wfIRptInterface.PublicEnums.wfEnumAligns.Left, "", (int)enStyle);
			// The "wird" column matches the Age column, which mCreateSELECT adds only for the same
			// checkbox.
			if(bShowAge) rptHead.gAddItem("40","wird",wfIRptInterface.PublicEnums.wfEnumAligns.Right);
			rptHead.gAddItem("50","Titel");
			rptHead.gAddItem("100","Name");
			rptHead.gAddItem("100","Vorname");
			if(bShowCompanyName) rptHead.gAddItem("*","Firma");
			if(bShowCompanyAddress)
			{
				rptHead.gAddItem("150","Straße");
				rptHead.gAddItem("40","PLZ");
				rptHead.gAddItem("90","Ort");
			}
			rptHead.gAddItem("150","Telefon");
			rptHead.gAddItem("270","Email");

			rptHead.gbTranslateDescriptions(oClientInfo, "", "*");

			return rptHead;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			FastString osQry = new FastString() ;
			int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			mCreateSELECT(oClientInfo, osQry, sParams);

			osQry.bAppend(" FROM ");
			osQry.bAppend(msGetTables(oClientInfo, sParams));

			string sClause = msGetClause(oClientInfo, sParams);
			if (sClause.bIsNotNullOrEmpty()) 
			{
				osQry.bAppend(" WHERE ");
				osQry.bAppend(sClause);
			}

			string sDateToCompare, sBirthDateTo;
			sBirthDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBirthDateTo");
			sBirthDateTo = DataTools.gsDate2Sql(sBirthDateTo);
			
			// Moves each birth date forward by the whole years elapsed up to the To date, which
			// sorts a window that crosses the year end chronologically. With To 2024-02-10, a
			// birth date of 1990-03-15 gives 407 months, 407/12 = 33, so 2023-03-15; 1990-01-20
			// gives 409/12 = 34, so 2024-01-20, which sorts after it.
			sDateToCompare = @"DATEADD(yy,datediff(month,tdContacts.BirthDate," + sBirthDateTo + ")/12,tdContacts.BirthDate)";
			osQry.bAppend(@" ORDER BY  " + sDateToCompare + ", LastName, FirstName");

			return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, osQry.sString);
		}

		private void mCreateSELECT(ClientInfo oClientInfo, FastString osQry, string sParams)
		{
			bool bShowCompanyName = XmlFunctions.gsGetXMLText(sParams, "chkShowCompanyName").bIsNotNullOrEmpty();
			bool bShowCompanyAddress = XmlFunctions.gsGetXMLText(sParams, "chkShowCompanyAddress").bIsNotNullOrEmpty();
			bool bShowAge = XmlFunctions.gsGetXMLText(sParams, "chkShowAge").bIsNotNullOrEmpty();
			string sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtBirthDateTo");

			osQry.bAppend("SELECT tdContacts.BirthDate");

			if(bShowAge)
			{
				sDateTo = DataTools.gsDate2Sql(sDateTo);
				// Age is the month count divided by 12 with integer division: birth 1990-03-15 and
				// To 2024-02-10 give 407/12 = 33.
				osQry.bAppend(",datediff(month,tdContacts.BirthDate,"+ sDateTo +")/12 as Age");
			}

			osQry.bAppend(", tdContacts.AddrTitle");
			osQry.bAppend(", tdContacts.LastName");
			osQry.bAppend(", tdContacts.FirstName");
			if(bShowCompanyName)
			{
				// EntityAddresses is selected together with the company name, matching the
				// AddressID alias used in the address list report.
				osQry.bAppend(", tdAddresses.AddressID AS EntityAddresses");
				osQry.bAppend(", tdAddresses.Matchcode AS CompanyName");
			}
			if(bShowCompanyAddress) osQry.bAppend(", tdAddresses.Street,tdAddresses.PostalCode,tdAddresses.City ");
			osQry.bAppend(", tdContacts.PhoneNr");
			osQry.bAppend(", tdContacts.Email");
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
			// Without the DSGVO_Birthday permission the report has no pages; gsGetRptInfoString
			// supplies the message.
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "DSGVO_Birthday", ""))
			{
				return 0;
			}
			int lCount;
			string sTables;
			string sTxt="";

			// The validation message is discarded here; gsGetRptInfoString returns it to the
			// caller.
			if(!mbCheckDates(oClientInfo, sParams, ref sTxt)) return 0;

			sTables  = msGetTables(oClientInfo, sParams);
			lCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (lCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Rounds up to whole pages, as in the address list: 101 rows at 50 per page gives
				// 3.
				return (lCount-1)/lPageSize + 1;
			}
			return 0;
		}

		private string msGetTables(ClientInfo oClientInfo, string sParams)
		{
			string sTables = ""
				+"tdContacts INNER JOIN tdAddresses ON tdContacts.AddressID = tdAddresses.AddressID "; // Master immer reinnehmen
			return sTables;
		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sSQL;

			bool bFavoritesOnly=XmlFunctions.gsGetXMLText(sParams, "chkShowFavoritesOnly").bIsNotNullOrEmpty();
			System.DateTime dFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtBirthDateFrom"));
			System.DateTime dTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtBirthDateTo"));

			// Encodes each date as month*100+day, so 15 Dec is 1215 and 10 Jan is 110; the year is
			// ignored.
			int lFrom=dFrom.Month * 100 + dFrom.Day;
			int lTo=dTo.Month * 100 + dTo.Day;

			FastString osBuild = new FastString();
			bool bInActive = XmlFunctions.gsGetXMLText(sParams, "chkInActive").bIsNotNullOrEmpty();
			if (! bInActive)
			{
				// Unless chkInActive is set, rows are kept only where neither the contact nor its
				// address is flagged -1.
				osBuild.bAppend("(tdContacts.Inactive <> -1) AND (tdAddresses.InActive <> -1) AND ");
			}
			// A From key greater than the To key means the window crosses the year end: from 1215
			// to 110 the test becomes ">= 1215 OR <= 110" instead of BETWEEN.
			if (lFrom > lTo)
			{
				osBuild.bAppend("(DATEPART(month, tdContacts.BirthDate)*100 + DATEPART(day, tdContacts.BirthDate) >= ");
				osBuild.bAppend(lFrom.ToString());
				osBuild.bAppend(" OR ");
				osBuild.bAppend("DATEPART(month, tdContacts.BirthDate)*100 + DATEPART(day, tdContacts.BirthDate) <= ");
				osBuild.bAppend(lTo.ToString());
				osBuild.bAppend(")");
			}
			else
			{
				osBuild.bAppend("(DATEPART(month, tdContacts.BirthDate)*100 + DATEPART(day, tdContacts.BirthDate) BETWEEN ");
				osBuild.bAppend(lFrom.ToString());
				osBuild.bAppend(" AND ");
				osBuild.bAppend(lTo.ToString());
				osBuild.bAppend(")");
			}
			if (bFavoritesOnly) osBuild.bAppend(" AND (tdContacts.IsFavorite = -1)");

			// Filter, attribute, date window and the msGetClause2 conditions are combined in this
			// order through gsClauseAnd.
			sSQL=XmlFunctions.gsGetXMLText(sParams, "FilterClause");
			sSQL=DataTools.gsClauseAnd(sSQL, XmlFunctions.gsGetXMLText(sParams, "AttributeClause"));
			sSQL=DataTools.gsClauseAnd(sSQL, osBuild.sString);
			sSQL=DataTools.gsClauseAnd(sSQL, msGetClause2(oClientInfo, sParams));
			return sSQL;
		}

		private string msGetClause2(ClientInfo oClientInfo, string sParams)
		{
			string sSQL="";

			string sClause;
			// cboUse is a bit mask: 1 customers, 2 suppliers, 4 prospects.
			int lSQL=DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboUse"));
			// wenn kein Auswahl , dann kein Ansprechpartner
			sClause="txtRepresentativeFromExt:RepresentativeNumber>='$1';txtRepresentativeToExt:RepresentativeNumber<='$1'";
			// Builds the representative-number range on its own; when it is not empty, each
			// selected role is restricted to rows whose representative is in that range.
			sClause = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
			// Values above 7 skip the role filter, and 7 without a representative range applies no
			// role restriction, so all three roles without a range list every address. A value of
			// 0 sets no bits, so sSQL stays empty and any representative range has no effect.
			if(lSQL < 7 || lSQL == 7 && sClause.bIsNotNullOrEmpty())
			{
				// Array der möglichen Adressen auswerten
				if((lSQL & 1) != 0) 
				{
					if(sClause.bIsNullOrEmpty()) sSQL += "tdAddresses.AddressID IN (SELECT AddressID FROM tdCustomers)";
					else sSQL +="tdAddresses.AddressID IN (SELECT tdCustomers.AddressID FROM tdCustomers INNER JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdCustomers.Representative) WHERE "+ sClause + ")";
				} // Kunden
				if((lSQL & 2) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					if(sClause.bIsNullOrEmpty()) sSQL += "tdAddresses.AddressID IN (SELECT AddressID FROM tdSuppliers)"; // Lieferant
					else sSQL +="tdAddresses.AddressID IN (SELECT tdSuppliers.AddressID FROM tdSuppliers INNER JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdSuppliers.Representative) WHERE "+ sClause + ")";
				}
				if((lSQL & 4) != 0)
				{
					if(sSQL.bIsNotNullOrEmpty()) sSQL += " OR ";
					if(sClause.bIsNullOrEmpty()) sSQL += "tdAddresses.AddressID IN (SELECT AddressID FROM tdProspects)"; // Interessent
					else sSQL +="tdAddresses.AddressID IN (SELECT tdProspects.AddressID FROM tdProspects INNER JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdProspects.Representative) WHERE "+ sClause + ")";
				}
				// Wenn mehr als ein Schalter gesetzt, Klammer drumherum zur Separierung
				if(sSQL.bIsNotNullOrEmpty()) sSQL = "(" + sSQL + ")";
			}
			//Ab wird die normale Adresssuche
			sClause="txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
			sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
			sClause="txtMatchcodeFrom:tdAddresses.Matchcode>='$1';txtMatchcodeTo:tdAddresses.Matchcode<='$1';txtPostalCodeFrom:tdAddresses.PostalCode>='$1';txtPostalCodeTo:tdAddresses.PostalCode<='$1';cboAddressGroups:tdAddresses.AddressGroup='$1'";
			sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

			sClause="txtContactMatchcodeFrom:tdContacts.Matchcode>='$1';txtContactMatchcodeTo:tdContacts.Matchcode<='$1'";
			sSQL = DataTools.gsClauseAnd(sSQL, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

			string x=XmlFunctions.gsGetXMLText(sParams, "cboContactGroup");
			// Contact group, department and position are quoted with gsStr2Sql before being added.
			if(x.bIsNotNullOrEmpty()) sSQL=DataTools.gsClauseAnd(sSQL, "tdContacts.ContactGroup = " + DataTools.gsStr2Sql(x) );
			x=XmlFunctions.gsGetXMLText(sParams, "cboDepartment");
			if(x.bIsNotNullOrEmpty()) sSQL=DataTools.gsClauseAnd(sSQL, "tdContacts.Department = " + DataTools.gsStr2Sql(x) );
			x=XmlFunctions.gsGetXMLText(sParams, "cboPosition");
			if(x.bIsNotNullOrEmpty()) sSQL=DataTools.gsClauseAnd(sSQL, "tdContacts.Position = " + DataTools.gsStr2Sql(x) );

			// Entität einbeziehen
			x = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses", "");
			if (x.bIsNotNullOrEmpty()) sSQL=DataTools.gsClauseAnd(sSQL, x);

			x = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Contacts", "");
			if (x.bIsNotNullOrEmpty()) sSQL=DataTools.gsClauseAnd(sSQL, x);

			return sSQL;
			
		}
		private bool mbCheckDates(ClientInfo oClientInfo, string sParams, ref string sErr)
		{
			System.DateTime dFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtBirthDateFrom"));
			System.DateTime dTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtBirthDateTo"));

			// Checks run in order and the first failure sets sErr: a valid From date, a valid To
			// date, To not before From.
			if(! DataTypeFunctions.gbDate(dFrom))
			{
				sErr = Dictionary.gsTranslate(oClientInfo, @"Bitte geben Sie ein 'Von'-Datum an.");
				return false;
			}
			else if(! DataTypeFunctions.gbDate(dTo))
			{
				sErr = Dictionary.gsTranslate(oClientInfo, @"Bitte geben Sie ein 'Bis'-Datum an.");
				return false;
			}

			else if(dTo < dFrom)
			{
				sErr = Dictionary.gsTranslate(oClientInfo, @"Das 'Von'-Datum muss vor dem 'Bis'-Datum liegen.");
				return false;
			}
			
			else if(DataTypeFunctions.DateDiff("m", dFrom, dTo) > 11)
			{
				sErr = Dictionary.gsTranslate(oClientInfo, @"Bitte schränken Sie den gewählten Zeitraum enger ein.");
				return false;
			}

			else return true;

		}

	}
}
