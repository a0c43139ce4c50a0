/*
 * Lists addresses with active portal (CMS) access and, when the chkWithContacts parameter is -1,
 * lists each address's active portal contacts beneath it, through the IRptInterface report
 * methods. The header, body, footer and page count each read sParams on their own. Each filters on
 * InActive=0 AND CMSEntry=-1 plus the address-number range from msGetClauseBody. With contacts on,
 * the header gains two columns, the body puts contact rows after each address, and the footer adds
 * two empty cells to line up with the header. Nothing is kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
namespace dorrador.BusinessTasks.Reporting.CMS
{
	public class CMSEntry  : IRptInterface
	{
		/// <summary>
		/// Matches a comma-separated list of plain or square-bracketed names, optionally dotted
		/// such as a.Matchcode or [a].[Matchcode], each with an optional ASC or DESC; sort input of
		/// any other shape is discarded.
		/// </summary>
		private const string OrderListPattern = @"^\s*(\[[^\]]*\]|\w+)(\.(\[[^\]]*\]|\w+))*(\s+(ASC|DESC))?(\s*,\s*(\[[^\]]*\]|\w+)(\.(\[[^\]]*\]|\w+))*(\s+(ASC|DESC))?)*\s*$";
		//===================================================================================
		// gsGetRptCaption
		//===================================================================================
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams )
		{
			return Dictionary.gsTranslate(oClientInfo, "Portalzugang aktive Addressen / Ansprechpartner");
		}
		//===================================================================================
		// gsGetRptInfoString
		//===================================================================================
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string functionReturnValue = "";
			return functionReturnValue;
		}
		//===================================================================================
		// goGetRptHeader
		//===================================================================================
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader retval = new clsRptHeader();
			int chkWithContacts = 0;
			try
			{
				chkWithContacts = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "chkWithContacts", "0"));
				retval.gAddItem("100", "Adressnummer", PublicEnums.wfEnumAligns.AlignLeft, "AddressNumber");
				retval.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.AlignLeft, "AddressMatchcode");
				// Only -1 switches on the contact columns; 0, a missing node or any other value
				// keeps the two-column layout.
				if (chkWithContacts == -1)
				{
					retval.gAddItem("300", "Ansprechpartner", PublicEnums.wfEnumAligns.AlignLeft, "Contacts");
					retval.gAddItem("75", "Zugang", PublicEnums.wfEnumAligns.AlignLeft, "Access");
				}
				retval.gbTranslateDescriptions(oClientInfo, "", "*");
				return retval;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent(ex.Message);
				return null;
			}
		}
		//===================================================================================
		// grsGetRptBody
		//===================================================================================
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsReturn = null;
			Recordset rsSub = null;
			int PageSize = 1;
			string Order = string.Empty;
			string Clause = string.Empty;
			int chkWithContacts = 0;
			PageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			chkWithContacts = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "chkWithContacts", "0"));
			Order = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// Strips every character except word characters, dots, commas, whitespace and square
			// brackets; if the rest is not a valid order list, no ORDER BY is added.
			Order = Regex.Replace(Order, @"[^\w\.,\s\[\]]", "");
			if (!Regex.IsMatch(Order, OrderListPattern, RegexOptions.IgnoreCase))
				Order = string.Empty;
			Clause = "(InActive=0 AND CMSEntry=-1)";
			// With contacts, an address also qualifies when one of its contacts is an active
			// portal entry, even if the address itself is not; its access cell then shows the
			// translated Nein.
			if (chkWithContacts == -1)
				Clause = "(" + Clause + " OR EXISTS(SELECT ContactID FROM tdContacts c WHERE c.AddressID=a.AddressID AND" + Clause + "))";
			Clause = DataTools.gsClauseAnd(Clause, msGetClauseBody(oClientInfo, sParams, 0));
			// Index 0 is Nein and index 1 is Ja; after translation, $01 becomes index 1 and $02
			// becomes index 0, so the CASE below prints yes only for active portal addresses.
			string[] Translate = {"Nein", "Ja"};
			Dictionary.gbTranslateArray(oClientInfo, ref Translate); 
			// Contact is an empty placeholder so address rows and contact rows share one
			// five-field layout: 0 ID, 1 number, 2 matchcode, 3 contact, 4 access.
			string SQL = "SELECT a.AddressID AS ENTITYAddresses,a.AddressNumber,a.Matchcode,'' As Contact,CASE WHEN (a.InActive=0 AND a.CMSEntry=-1) THEN '$01' ELSE '$02' END AS CMSEntry FROM tdAddresses a WHERE " + Clause + (Order.Length > 0 ? " ORDER BY " + Order : "");
			SQL = dorrador.Sys.Tools.StringFunctions.Replace(SQL, "$01", Translate[1], true);
			SQL = dorrador.Sys.Tools.StringFunctions.Replace(SQL, "$02", Translate[0], true);
			rsReturn = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, PageSize, SQL);
			if (chkWithContacts == -1)
			{
				// Each address of the current page is appended to rsSub field by field and
				// followed by its contacts, so contacts sit directly beneath their address.
				rsSub = DataTools.grsCopyRecordset(rsReturn, true);
				while (!(rsReturn.EOF ))
				{
					rsSub.AddNew();
					foreach (Field fld in rsReturn.Fields)
						rsSub.get_Fields(fld.Index).Value = fld.Value;
					SQL = "SELECT ContactNumber,Matchcode FROM tdContacts WHERE AddressID=$01 AND $02 ORDER BY ContactNumber";
					SQL = dorrador.Sys.Tools.StringFunctions.Replace(SQL, "$01", rsReturn.get_Fields("EntityAddresses").sValue, true);
					SQL = dorrador.Sys.Tools.StringFunctions.Replace(SQL, "$02", "(InActive=0 AND CMSEntry=-1)", true);
					Recordset rsSubContact = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, SQL, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!(rsSubContact.EOF ))
					{
						rsSub.AddNew();
						// Contact rows leave ID and number empty. They put a font-tagged marker in
						// the matchcode field, ContactNumber, Matchcode in the contact field, and
						// the translated Ja in the access field, since only active portal contacts
						// are read.
						rsSub.get_Fields(2).Value = "<FONT Face=\"Wingdings 3\">9</FONT><I></I>";
						rsSub.get_Fields(3).Value = rsSubContact.get_Fields(0).sValue + ", " + rsSubContact.get_Fields(1).sValue;
						rsSub.get_Fields(4).Value = Translate[1];
						rsSubContact.MoveNext();
					
					}
					rsSubContact.Close();
					rsReturn.MoveNext();
				}
				rsReturn.Close();
			}
			if ((rsSub != null))
				return rsSub;
			else
				return rsReturn;
		}
		//===================================================================================
		// goGetRptFooter
		//===================================================================================
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter retval = new clsRptFooter();
			int chkWithContacts = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "chkWithContacts", "0"));
			// $01 is a column prefix: it becomes a. for the address count and c. for the contact
			// count, so one condition serves both tables.
			string Clause =  "($01InActive=0 AND $01CMSEntry=-1)";
			int lCount = 0;
			Clause = DataTools.gsClauseAnd(Clause, msGetClauseBody(oClientInfo, sParams, 0));
			// With contacts the header has four columns, so two empty cells push Gesamt and the
			// total into the last two; without contacts the footer has just those two cells.
			if (chkWithContacts == -1)
			{
				retval.gAddItem("", PublicEnums.wfEnumAligns.AlignRight, "");
				retval.gAddItem("", PublicEnums.wfEnumAligns.AlignRight, "");
			}	
			retval.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), PublicEnums.wfEnumAligns.AlignRight, "");
			lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdAddresses a", dorrador.Sys.Tools.StringFunctions.Replace(Clause, "$01", "a.", true), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Contacts are joined to their address so the a.AddressNumber range also limits them;
			// the total adds both counts, so 12 addresses and 30 contacts show 42.
			if (chkWithContacts == -1)
				lCount += dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdContacts c LEFT JOIN tdAddresses a ON a.AddressID=c.AddressID", dorrador.Sys.Tools.StringFunctions.Replace(Clause, "$01", "c.", true), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			retval.gAddItem(DataTypeFunctions.gsCStr(lCount), PublicEnums.wfEnumAligns.AlignRight, "");
			return retval;
		}
		//===================================================================================
		// glGetRptPageCount
		//===================================================================================
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int retCount = 1;
			int count = 0;
			string Clause = "(InActive=0 AND CMSEntry=-1)";
			Clause = DataTools.gsClauseAnd(Clause, msGetClauseBody(oClientInfo, sParams, 0));
			retCount = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// Pages come from the address count alone; the contact rows the body adds do not add
			// pages. With 45 addresses and a page size of 20, (44 / 20) + 1 = 3; zero addresses
			// gives 0.
			count = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdAddresses a", Clause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (count > 0)
				return ((count - 1) / retCount) + 1;
			else
				return 0;
		}
		//===================================================================================
		// goGetRptGroupFooter
		//===================================================================================
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			//not used here
			return null;
		}
		private string msGetClauseBody(ClientInfo oClientInfo, string sParams, short nCompareMode)
		{
			string retval = string.Empty;
			string spattern = string.Empty;
			// Each semicolon-separated entry pairs a parameter name with a condition on
			// a.AddressNumber, with $1 marking where gsBuildClauseFromXML places that parameter's
			// value.
			spattern = "txtAddressNumberFromExt:a.AddressNumber>='$1'; " + "txtAddressNumberToExt:a.AddressNumber<='$1'";
			retval = XmlFunctions.gsBuildClauseFromXML(spattern, sParams);
			return retval;
		}


	}
}
