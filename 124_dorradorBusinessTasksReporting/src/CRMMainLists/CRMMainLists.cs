/*
 * Two report definitions for a reporting engine, both built on the same pattern: one lists leads
 * that have competitors along with how many, and the other lists leads by their next due date with
 * the days each is overdue. In each class, msGetClause turns the XML parameters into a SQL filter.
 * grsGetRptBody applies that filter to read one page of rows, and glGetRptPageCount applies the
 * same filter to work out how many pages exist, using the reporting page size from Settings. The
 * column header sets must match what the body queries return. A user-supplied sort order always
 * passes through OrderByClause.gsCheck before it is added to SQL.
 */
using System;
using wfIRptInterface = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using Main = dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Strings = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Reporting.CRMMainLists
{

public class CompetitorHitList : wfIRptInterface.IRptInterface
{


	string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
	{
		
		// The caption text is passed through Dictionary.gsTranslate, so it comes back in the
		// client's language.
		return Dictionary.gsTranslate(oClientInfo, "Hitliste der Konkurrenten bei Leads");
		
		
	}



	string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
	{
		string setIRptInterface_gsGetRptInfoString = default(string);
		
		
		
		// No info string is provided for any nInfoString value; every request gets an empty
		// string.
		setIRptInterface_gsGetRptInfoString = "";
		
		
		return setIRptInterface_gsGetRptInfoString;
	}


	wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
	{
		wfIRptInterface.clsRptHeader setIRptInterface_goGetRptHeader = default(wfIRptInterface.clsRptHeader);
		
		
		
		wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
		
		
		// These seven columns correspond, in order, to the aliased columns after EntityLeads in
		// the SELECT built by grsGetRptBody.
		oRptHeader.gAddItem("50", "Leadnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("100", "Erstkontaktdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("150", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("50", "Herkunft", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("100", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("150", "Anzahl Mitbewerber", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
		
		setIRptInterface_goGetRptHeader = oRptHeader;
		
		return setIRptInterface_goGetRptHeader;
	}


	Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
	{
		Recordset setIRptInterface_grsGetRptBody = default(Recordset);
		
		
		Recordset oRecordset = default(Recordset);
		string sSQLFrom = null;
		string sSQLWhere = null;
		string sSQLOrderBy = null;
		string sPageSize = null;
		
		
		
		//--Read Printsettings
		
		sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
		
		
		// The filter always contains an aggregate term, so it is attached with HAVING below rather
		// than WHERE.
		sSQLWhere = msGetClause(oClientInfo, sParams);
		
		
		// Competitors are joined as one inner-joined group, which is then left-joined on LeadID. A
		// lead with no competitor still produces a row, but with LC.LeadID null, so
		// COUNT(LC.LeadID) for that lead is 0.
		sSQLFrom = " SELECT L.AddressID AS EntityLeads, L.LeadNumber AS Leadnummer, L.FirstContactDate AS Erstkontaktdatum, " + " A.Matchcode AS Matchcode, L.LeadDesc AS Beschreibung, LS.SourceDesc AS Herkunft, " + " LST.StateDesc AS Status, " + " COUNT(LC.LeadID) AS Anzahl_Mitbewerber ";
		// The partner is matched to the transfer whose TransferDate equals the lead's own
		// TransferDate.
		sSQLFrom = sSQLFrom + " FROM tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " + " tdCompetitors C INNER JOIN " + " tdLeadCompetitors LC ON C.CompetitorID = LC.CompetitorID INNER JOIN " + " tdAddresses A_3 ON C.AddressID = A_3.AddressID ON L.LeadID = LC.LeadID LEFT OUTER JOIN " + " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID ON L.LeadID = LT.LeadID AND " + " L.TransferDate = LT.TransferDate LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
		sSQLFrom = sSQLFrom + " GROUP BY L.AddressID, L.LeadNumber, L.FirstContactDate, A.Matchcode, L.LeadDesc, " + " LS.SourceDesc, LST.StateDesc, " + " A_1.Matchcode, LC.LeadID ";
		
		
		
		//--Order-By-Cbo
		
		
		sSQLOrderBy = OrderByClause.gsCheck(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));
		
		
		// Adding "Having" without a check is valid only because msGetClause never returns an empty
		// string. ORDER BY is appended only when gsCheck leaves something non-blank.
		oRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQLFrom + " Having " + sSQLWhere + (sSQLOrderBy.Trim().Length > 0 ? " ORDER BY " + sSQLOrderBy : ""));
		
		
		
		
		
		setIRptInterface_grsGetRptBody = oRecordset;
		
		return setIRptInterface_grsGetRptBody;
	}


	wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
	{
		wfIRptInterface.clsRptFooter setIRptInterface_goGetRptFooter = default(wfIRptInterface.clsRptFooter);
		
		
		
		// This report has no footer.
		setIRptInterface_goGetRptFooter = null;
		
		return setIRptInterface_goGetRptFooter;
	}


	wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
	{
		wfIRptInterface.clsRptFooter setIRptInterface_goGetRptGroupFooter = default(wfIRptInterface.clsRptFooter);
		
		
		
		// This report has no group footer.
		setIRptInterface_goGetRptGroupFooter = null;
		
		return setIRptInterface_goGetRptGroupFooter;
	}


	int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
	{
		int setIRptInterface_glGetRptPageCount = default(int);
		
		
		Recordset oRecordset = default(Recordset);
		int lPage = 0;
		int lPageSize = 0;
		string sSQLFrom = null;
		string sSQLWhere = null;
		
		
		
		
		sSQLWhere = msGetClause(oClientInfo, sParams);
		
		
		// This query must stay identical to the one in grsGetRptBody; otherwise the page count
		// will not match the pages the body actually returns.
		sSQLFrom = " SELECT L.AddressID AS EntityLeads, L.LeadNumber AS Leadnummer, L.FirstContactDate AS Erstkontaktdatum, " + " A.Matchcode AS Matchcode, L.LeadDesc AS Beschreibung, LS.SourceDesc AS Herkunft, " + " LST.StateDesc AS Status, " + " COUNT(LC.LeadID) AS Anzahl_Mitbewerber ";
		sSQLFrom = sSQLFrom + " FROM tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " + " tdCompetitors C INNER JOIN " + " tdLeadCompetitors LC ON C.CompetitorID = LC.CompetitorID INNER JOIN " + " tdAddresses A_3 ON C.AddressID = A_3.AddressID ON L.LeadID = LC.LeadID LEFT OUTER JOIN " + " tdPartners P INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID INNER JOIN " + " tdAddresses A_1 ON P.AddressID = A_1.AddressID ON L.LeadID = LT.LeadID AND " + " L.TransferDate = LT.TransferDate LEFT OUTER JOIN " + " tdLeadStates LST ON L.LeadState = LST.StateID LEFT OUTER JOIN " + " tdLeadSources LS ON L.LeadSource = LS.SourceID ";
		sSQLFrom = sSQLFrom + " GROUP BY L.AddressID, L.LeadNumber, L.FirstContactDate, A.Matchcode, L.LeadDesc, " + " LS.SourceDesc, LST.StateDesc, " + " A_1.Matchcode, LC.LeadID ";
		sSQLFrom = sSQLFrom + " Having " + sSQLWhere;
		
		
		// The unpaged result is fetched and its rows are counted by walking to EOF, because the
		// grouped query cannot simply be counted by table and filter.
		oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQLFrom);
		
		while (!oRecordset.EOF)
		{
			lPage++;
			oRecordset.MoveNext();
		}
		
		
		if (lPage > 0)
		{
			lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			
			// Ceiling division: 45 rows at a page size of 20 gives (44 / 20) + 1 = 3 pages, and
			// exactly 40 rows gives (39 / 20) + 1 = 2.
			setIRptInterface_glGetRptPageCount = ((lPage - 1) / lPageSize) + 1;
		}
		else
		{
			// Zero rows means zero pages, and the page size is never read.
			setIRptInterface_glGetRptPageCount = 0;
		}
		
		return setIRptInterface_glGetRptPageCount;
	}


	/// <summary>
	/// sTable is put in front of the date columns only, and every caller here leaves it empty.
	/// </summary>
	private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
	{
		string setmsGetClause = default(string);
		
		
		
		
		string sSQLWhere = "";
		string sDate = "";
		
		
		
		
		// The filter starts with this term, which keeps only leads that have at least one
		// competitor. It also guarantees the result is never empty.
		sSQLWhere = "COUNT(LC.LeadID) <> 0";
		
		
		
		
		
		//--FirstContactDate von
		
		sDate = XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateFrom");
		
		// A missing or unparseable date adds no filter at all, so an open-ended range is possible.
		if (DataTypeFunctions.gbDate(sDate))
		{
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.FirstContactDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDate)));
		}
		
		
		
		
		//--FirstContactDate bis
		
		
		sDate = XmlFunctions.gsGetXMLText(sParams, "txtFirstContactDateTo");
		
		if (DataTypeFunctions.gbDate(sDate))
		{
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.FirstContactDate<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDate)));
		}
		
		
		
		setmsGetClause = sSQLWhere;
		
		return setmsGetClause;
	}

}

public class DueDateList : wfIRptInterface.IRptInterface
{


	string wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
	{
		string setIRptInterface_gsGetRptCaption = default(string);
		
		
		// The caption is translated for the client.
		setIRptInterface_gsGetRptCaption = Dictionary.gsTranslate(oClientInfo, "Fälligkeitsliste");
		
		
		
		return setIRptInterface_gsGetRptCaption;
	}


	string wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
	{
		string setIRptInterface_gsGetRptInfoString = default(string);
		
		
		
		
		setIRptInterface_gsGetRptInfoString = "";
		
		// For the group title, the engine reads RptGroupValue from sParams. When grouping by
		// partner, the body query aliases the partner's Matchcode under that same name.
		if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
		{
			setIRptInterface_gsGetRptInfoString = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
		}
		
		return setIRptInterface_gsGetRptInfoString;
	}


	wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
	{
		wfIRptInterface.clsRptHeader setIRptInterface_goGetRptHeader = default(wfIRptInterface.clsRptHeader);
		
		
		
		wfIRptInterface.clsRptHeader oRptHeader;
		
		
		bool bGroupByPartner = false;
		
		
		// This flag must be read the same way here and in grsGetRptBody, because both the header
		// and the body change with it.
		bGroupByPartner = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroupByPartner"));
		
		
		
		oRptHeader = new wfIRptInterface.clsRptHeader();
		
		
		oRptHeader.gAddItem("50", "Leadnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("100", "Erstkontaktdatum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("150", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("100", "Ergebnis", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		
		// When grouping by partner, the partner name becomes the group value and not a column, so
		// this header column is left out to keep header and body columns in step.
		if (!bGroupByPartner)
		{
			oRptHeader.gAddItem("200", "Partner", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		}
		
		oRptHeader.gAddItem("150", "Letzter Kontakt", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		oRptHeader.gAddItem("175", "Nächster geplanter Kontakt", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
		// Overdue days is the only column aligned right.
		oRptHeader.gAddItem("100", "Überfällige Tage", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
		
		oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
		
		setIRptInterface_goGetRptHeader = oRptHeader;
		
		return setIRptInterface_goGetRptHeader;
	}


	Recordset wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
	{
		Recordset setIRptInterface_grsGetRptBody = default(Recordset);
		
		
		Recordset oRecordset = default(Recordset);
		string sSQLField = null;
		string sSQLTable = null;
		string sSQLWhere = null;
		string sSQLGroupBy = null;
		string sSQLOrderBy = null;
		string sPageSize = null;
		bool bGroupByPartner = false;
		System.DateTime dtDueDateLimit = default(System.DateTime);
		int lDueDays = 0;
		
		
		bGroupByPartner = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkGroupByPartner"));
		
		
		// Today's date is the cut-off for overdue; only rows whose due date falls before it get a
		// day count.
		dtDueDateLimit = System.DateTime.Today;
		
		//--Read Printsettings
		
		sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
		
		
		// Result is converted to nvarchar so that the loop below can overwrite the numeric code in
		// that column with a translated text label.
		sSQLField = " L.AddressID As EntityLeads, L.LeadNumber, L.FirstContactDate, A.Matchcode, L.LeadDesc,  " + "   Convert(nvarchar,L.Result) AS Ergebnis";
		
		
		
		if (bGroupByPartner)
		{
			sSQLField += ",  A_1.Matchcode AS RptGroupValue";
			
		}
		else
		{
			sSQLField += ",  A_1.Matchcode AS Partner";
		}
		
		
		// DueDays is selected as an empty placeholder so that each row has a column to hold the
		// computed overdue days.
		sSQLField = sSQLField + ", L.LastContactDate,  " + "  L.NextDueDate As Fälligkeitsdatum, '' AS DueDays";
		
		
		
		
		
		sSQLTable = " tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " + " tdAddresses A_1 INNER JOIN " + " tdPartners P ON A_1.AddressID = P.AddressID INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID " + " ON L.TransferDate = LT.TransferDate AND L.LeadID = LT.LeadID ";
		
		
		
		//Where-Klausel aus xml-Mitgabe ermitteln
		sSQLWhere = msGetClause(oClientInfo, sParams);
		
		
		
		
		//--Order-By-Cbo
		sSQLOrderBy = OrderByClause.gsCheck(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));
		
		if (bGroupByPartner)
		{
			// Partner comes first in the sort so that rows for the same partner are adjacent for
			// grouping. For example, cboOrder "L.LeadNumber DESC" becomes
			// "A_1.Matchcode,L.LeadNumber DESC", and a rejected or empty order leaves just
			// "A_1.Matchcode".
			sSQLOrderBy = "A_1.Matchcode" + (sSQLOrderBy.Trim().Length > 0 ? "," + sSQLOrderBy : "");
		}
		
		
		// The CONVERT expression appears here too, because it must match the select expression for
		// the query to group.
		sSQLGroupBy = "L.AddressID, L.LeadNumber, L.FirstContactDate, A.Matchcode, L.LeadDesc, " + " CONVERT(nvarchar, L.Result), L.LastContactDate, L.NextDueDate, A_1.Matchcode ";
		
		
		
		//--Neues Recordeset lesen lesen
		
		
		oRecordset = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSQLField, sSQLTable, sSQLWhere, sSQLGroupBy, sSQLOrderBy);
		
		
		
		
		while (!oRecordset.EOF)
		{
			// The switch reads the numeric code through lValue. Codes 0 to 3 become translated
			// labels; any other value stays as its number text.
			switch (oRecordset["Ergebnis"].lValue)
			{
				case 0:
					oRecordset["Ergebnis"].Value = Dictionary.gsTranslate(oClientInfo, "offen");
					break;
				case 1:
					oRecordset["Ergebnis"].Value = Dictionary.gsTranslate(oClientInfo, "Gewonnen");
					break;
				case 2:
					oRecordset["Ergebnis"].Value = Dictionary.gsTranslate(oClientInfo, "Verloren");
					break;
				case 3:
					oRecordset["Ergebnis"].Value = Dictionary.gsTranslate(oClientInfo, "Abgelaufen");
					break;
			}
			
			//--Ausdruck für überfällige Tage (dtDueDateLimit - FAELLIGKEITSDATUM)
			
			// in Tagen.
			
			
			if (oRecordset["Fälligkeitsdatum"].dtValue < dtDueDateLimit)
			{
				// For example, a due date three days before today gives a DueDays value of 3. Rows
				// due today or later keep the empty placeholder.
				lDueDays = DataTypeFunctions.DateDiff("d", oRecordset["Fälligkeitsdatum"].dtValue, dtDueDateLimit);
				
				oRecordset["DueDays"].Value = lDueDays;
			}
			
			oRecordset.MoveNext();
		}
		
		// After the post-processing loop the cursor sits at EOF, so it is rewound to let the
		// caller read from the first row.
		oRecordset.MoveFirst();
		
		setIRptInterface_grsGetRptBody = oRecordset;
		
		return setIRptInterface_grsGetRptBody;
	}


	wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
	{
		wfIRptInterface.clsRptFooter setIRptInterface_goGetRptFooter = default(wfIRptInterface.clsRptFooter);
		
		
		
		// This report has no footer.
		setIRptInterface_goGetRptFooter = null;
		
		return setIRptInterface_goGetRptFooter;
	}


	wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
	{
		wfIRptInterface.clsRptFooter setIRptInterface_goGetRptGroupFooter = default(wfIRptInterface.clsRptFooter);
		
		
		
		// This report has no group footer.
		setIRptInterface_goGetRptGroupFooter = null;
		
		return setIRptInterface_goGetRptGroupFooter;
	}


	int wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
	{
		int setIRptInterface_glGetRptPageCount = default(int);
		
		
		int lRecords = 0;
		int lPageSize = 0;
		string sSQLTable = null;
		string sSQLWhere = null;
		
		
		
		//--SQL-Where & Table
		
		
		sSQLWhere = msGetClause(oClientInfo, sParams);
		
		// This table expression must stay in step with the one in grsGetRptBody so the count
		// reflects the same rows.
		sSQLTable = " tdLeads L INNER JOIN " + " tdAddresses A ON L.AddressID = A.AddressID LEFT OUTER JOIN " + " tdAddresses A_1 INNER JOIN " + " tdPartners P ON A_1.AddressID = P.AddressID INNER JOIN " + " tdLeadTransfers LT ON P.PartnerID = LT.PartnerID " + " ON L.TransferDate = LT.TransferDate AND L.LeadID = LT.LeadID ";
		
		
		
		//--Count Rows and calculate page count
		
		lRecords = DataMethods.glGetDBCount(oClientInfo, sSQLTable, sSQLWhere);
		
		
		if (lRecords > 0)
		{
			lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			
			// Same ceiling division as elsewhere: 21 records at a page size of 20 gives (20 / 20)
			// + 1 = 2 pages.
			setIRptInterface_glGetRptPageCount = ((lRecords - 1) / lPageSize) + 1;
		}
		else
		{
			setIRptInterface_glGetRptPageCount = 0;
		}
		
		return setIRptInterface_glGetRptPageCount;
	}


	private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
	{
		string setmsGetClause = default(string);
		
		
		
		
		string sSQLWhere = "";
		string sDate = "";
		string sXMLValue = "";
		
		
		
		//--PartnerID
		
		
		sXMLValue = XmlFunctions.gsGetXMLText(sParams, "txtPartnerID");
		
		// The third argument ties this term to a non-empty txtPartnerID, so that a blank partner
		// field does not restrict the partner.
		sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, "LT.PartnerID=" + DataTools.gsStr2Sql(sXMLValue), sXMLValue.bIsNotNullOrEmpty());
		
		
		
		
		//----LastContactDate from
		
		
		sDate = XmlFunctions.gsGetXMLText(sParams, "txtLastContactDateFrom");
		
		if (DataTypeFunctions.gbDate(sDate))
		{
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.LastContactDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDate)));
		}
		
		
		
		//----LastContactDate to
		sDate = XmlFunctions.gsGetXMLText(sParams, "txtLastContactDateTo");
		
		if (DataTypeFunctions.gbDate(sDate))
		{
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.LastContactDate<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDate)));
		}
		
		
		//----NextDueDate from
		
		
		sDate = XmlFunctions.gsGetXMLText(sParams, "txtNextDueDateFrom");
		
		if (DataTypeFunctions.gbDate(sDate))
		{
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.NextDueDate>=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDate)));
		}
		
		
		//----NextDueDate to
		sDate = XmlFunctions.gsGetXMLText(sParams, "txtNextDueDateTo");
		
		if (DataTypeFunctions.gbDate(sDate))
		{
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.NextDueDate<=" + DataTools.gsDate2Sql(DataTypeFunctions.gdtCDate(sDate)));
		}
		
		
		
		//Datensätze ohne NextDueDate auslösen.
		
		
		if (sSQLWhere.bIsNotNullOrEmpty())
		{
			// Rows without a NextDueDate are always excluded, because the body computes overdue
			// days from that date. The else branch covers the case where no filter has been built
			// yet.
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, sTable + "L.NextDueDate is not null");
		}
		else
		{
			sSQLWhere = "L.NextDueDate is not null";
		}
		//----Only open leads
		
		
		if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkShowOpen")))
		{
			// With chkShowOpen set, only leads whose Result code is 0 are listed; the body labels
			// that code as open.
			sSQLWhere = DataTools.gsClauseAnd(sSQLWhere, "L.Result=0");
		}
		
		
		
		//--Add Permission-Clause from Addresses
		
		
		sXMLValue = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");
		
		if (sXMLValue.bIsNotNullOrEmpty())
		{
			// The permission clause refers to tdAddresses, so its references are rewritten to the
			// alias A that the lead's address has in the FROM clause.
			sXMLValue = Strings.Replace(sXMLValue, "tdAddresses.", "a.", true);
			sSQLWhere = sSQLWhere.gsClauseAnd(sXMLValue);
			
		}
		
		
		
		
		
		setmsGetClause = sSQLWhere;
		
		
		return setmsGetClause;
	}

}

internal static class OrderByClause
{


	//--Accepts only column lists like "A.Col1 DESC, Col2"
	internal static string gsCheck(string sOrderBy)
	{
		// A null or empty input is returned unchanged, which means no ordering.
		if (string.IsNullOrEmpty(sOrderBy))
		{
			return sOrderBy;
		}
		
		// Each comma-separated item is checked on its own, and a failure in any item rejects the
		// whole string.
		foreach (string sItem in sOrderBy.Split(','))
		{
			string[] asTokens = sItem.Trim().Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
			
			// An item must be a single column name, optionally followed by a direction. For
			// example, a trailing comma produces an empty item and rejects the input.
			if (asTokens.Length == 0 || asTokens.Length > 2)
			{
				return "";
			}
			
			foreach (char cChar in asTokens[0])
			{
				// Only letters, digits, underscore, dot and square brackets are allowed in the
				// column name. This accepts "A.Matchcode" or "[Leadnummer]", but a name containing
				// a quote, parenthesis or semicolon empties the result.
				if (!char.IsLetterOrDigit(cChar) && cChar != '_' && cChar != '.' && cChar != '[' && cChar != ']')
				{
					return "";
				}
			}
			
			// The second token, when present, must be ASC or DESC, compared case-insensitively.
			if (asTokens.Length == 2 && !string.Equals(asTokens[1], "ASC", StringComparison.OrdinalIgnoreCase) && !string.Equals(asTokens[1], "DESC", StringComparison.OrdinalIgnoreCase))
			{
				return "";
			}
		}
		
		// The original text is returned as given; it is validated but not rewritten.
		return sOrderBy;
	}

}

}
