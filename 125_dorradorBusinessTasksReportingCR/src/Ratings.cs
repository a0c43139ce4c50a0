/*
 * Builds a paged sales-opportunity rating report for the reporting host through the IRptInterface
 * members. Report parameters arrive as an XML string, and msGetClause turns them into one shared
 * WHERE clause used by the row query, the page count and the footer sums. goGetRptHeader defines
 * the columns and also fills the three attribute fields that grsGetRptBody later splices into its
 * SELECT, JOIN and GROUP BY text, so the header has to be built before the body on the same
 * instance. Rows are grouped by a "year;month" key, and each group footer and the grand-total
 * footer re-query the filtered rows to sum their internal order value and weighted evaluation.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{

	public class Ratings : IRptInterface
	{
		#region PRIVATE CLASS METHODS
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo,String sParams)
		{
			String sRet = Dictionary.gsTranslate(oClientInfo,"Chancenbewertungsliste");
			// When "chkAllDivisions" is empty the report covers only the client's current
			// division, so that division's description is looked up and appended to the translated
			// caption.
			if (XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty()) sRet = sRet + " " + DataMethods.gsGetDBValue(oClientInfo,"DivisionDesc","tdDivisions","DivisionID="+oClientInfo.oClientProperties.lDivisionNr,"",(Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
			return sRet;
		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo,String sParams,PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group title is produced; every other info string request falls through to
			// an empty string.
			if (nInfoString==PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// "PeriodNames" is a semicolon-separated system constant that is indexed by month
				// number below.
				String[] varSplit = StringFunctions.Split(Convert.ToString(GeneralProperties.gvntGetSysConstant(oClientInfo,"PeriodNames",null)),";");
				String vntValue = XmlFunctions.gsGetXMLText(sParams,"RptGroupValue","");
				if (vntValue.bIsNotNullOrEmpty())
				{
					// The group value comes from the RptGroup column, formatted as "year;month",
					// so element 0 is the year and element 1 is the month.
					String[] varSplit1 = StringFunctions.Split(vntValue,";");
					int lIndex;
					// STR() pads its output with spaces, and Convert.ToInt32 accepts leading and
					// trailing white space, so a padded month such as "   3" still parses to 3.
					lIndex = Convert.ToInt32(varSplit1[1]);
					// The month number is 1-based while the array is 0-based: month 3 picks
					// varSplit[2], and the result is that translated period name followed by the
					// year text.
					return Dictionary.gsTranslate(oClientInfo,varSplit[lIndex-1])+" "+varSplit1[0];
				}
			}
			return "";
		}
		clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo,String sParams)
		{
			clsRptHeader sRet = null;
			bool bAllDivisions = XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNotNullOrEmpty();
			sRet = new clsRptHeader();
			// bCompleted is true when no "cboCompleted" filter is set; it only decides which flag
			// value the Status column gets.
			bool bCompleted = XmlFunctions.gsGetXMLText(sParams,"cboCompleted","").bIsNullOrEmpty();
			sRet.gAddItem("60","erw.Datum",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			// The division column exists only in all-divisions mode; the body query adds a
			// matching Division column and moGetRptFooters adds one extra leading cell under the
			// same condition, so the three must stay in step.
			if (bAllDivisions) sRet.gAddItem("80","Betriebsstätte",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("*","Beschreibung",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("60","AdressNr",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("60","KundenNr",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("150","Kurzbezeichnung",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("60","Vertreter",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("150","Vertreterbez.",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			sRet.gAddItem("80","Auftragswert",PublicEnums.wfEnumAligns.wfEnumARight,"",0);
			sRet.gAddItem("30","WKZ",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("80","<NOBR>Wert(intern)</NOBR>",PublicEnums.wfEnumAligns.wfEnumARight,"",0);
			sRet.gAddItem("100","Wahrsch.",PublicEnums.wfEnumAligns.wfEnumALeft,"",0);
			sRet.gAddItem("100","Phase",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			// The last argument of gAddItem differs from column to column and is passed through to
			// clsRptHeader unchanged.
			sRet.gAddItem("100","Bew.Phase(%)",PublicEnums.wfEnumAligns.wfEnumALeft,"",516);
			sRet.gAddItem("80","Bewertung",PublicEnums.wfEnumAligns.wfEnumARight,"",0);
			sRet.gAddItem("80","Zugriffskennz.",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			sRet.gAddItem("150","Verlustgrund",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			sRet.gAddItem("250","Infotext Verlust",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			sRet.gAddItem("80","Anlagedatum",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			if (bCompleted) sRet.gAddItem("80","Status",PublicEnums.wfEnumAligns.wfEnumARight,"",0); else sRet.gAddItem("80","Status",PublicEnums.wfEnumAligns.wfEnumARight,"",8);
			sRet.gAddItem("150","Anlagebenutzer",PublicEnums.wfEnumAligns.wfEnumALeft,"",512);
			// Appends the attribute columns and returns, through the ref parameters, the SQL
			// fragments for fields, tables and GROUP BY entries that grsGetRptBody concatenates
			// into its query.
			ReportingTools.gAddAttributeColumns(oClientInfo,7000,sRet,true,"tdSalesOpportunities.OpportunityID",ref sAttrFields,ref sAttrTables,ref sAttrGroupFields);
			// Column captions are given in German above and are translated here in one pass, after
			// the attribute columns have been added.
			sRet.gbTranslateDescriptions(oClientInfo);
			sRet.gbSetDynSizable("*");
			return sRet;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo,String sParams,int lPage)
		{
			Recordset sRet = null;
			String sSQL;
			// The page size is read from the reporting setting, the same one glGetPageSize uses in
			// glGetRptPageCount, so the page count matches the paging here.
			String sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo,Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			String sWhereClause;

			bool bAllDivisions = XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNotNullOrEmpty();
			// RptGroup is the "year;month" key that the host hands back to gsGetRptInfoString and
			// goGetRptGroupFooter as the group value.
			sSQL = "SELECT STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)) as RptGroup, tdSalesOpportunities.OpportunityDate, ";
			if (bAllDivisions) sSQL = sSQL + "(SELECT DivisionDesc FROM tdDivisions WHERE tdDivisions.DivisionID=tdSalesOpportunities.DivisionNr) AS Division,";
			// Evaluation weights the internal order sum by both percentages; a missing sales phase
			// counts as 100. For example, phase 50, rating 80 and internal sum 1000 give 0.5 * 0.8
			// * 1000 = 400. The loss reason, loss text and creation date are wrapped in MIN so
			// that they need not appear in the GROUP BY.
			sSQL = sSQL + "OpportunityID AS EntitySalesOpportunities, tdSalesOpportunities.OpportunityDesc, tdAddresses.AddressID AS EntityAddresses, tdAddresses.AddressNumber, tdCustomers.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdRepresentatives.RepresentativeID AS EntityRepresentatives, tdRepresentatives.RepresentativeNumber, ra.Matchcode, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, tdSalesOpportunitySalesPhases.PhaseDesc, tdSalesOpportunitySalesPhases.PhaseRatingValue, (isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal AS Evaluation, tdSalesOpportunities.AccessFlag, MIN(l.LossReasonDesc), MIN(tdSalesOpportunities.LossReasonText), MIN(tdSalesOpportunities.CreationDate), ";
			// SalesState is selected as an empty placeholder and filled in C# below from the raw
			// Completed value, which is returned as HIDDENSalesState.
			sSQL = sSQL + " '' AS SalesState,du.UserName,  tdSalesOpportunities.Completed AS HIDDENSalesState ";
			// sAttrFields and sAttrTables come from goGetRptHeader; if the header has not been
			// built on this instance they are null, and string concatenation then adds nothing.
			sSQL = sSQL + sAttrFields;
			sSQL = sSQL + " FROM ((tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID) LEFT JOIN tdCustomers ON tdSalesOpportunities.CustomerID = tdCustomers.CustomerID) INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID LEFT JOIN tdRepresentatives ON tdSalesOpportunities.RepresentativeID=tdRepresentatives.RepresentativeID LEFT JOIN tdAddresses ra ON tdRepresentatives.AddressID=ra.AddressID LEFT JOIN tdLossReasons l ON l.LossReasonName=tdSalesOpportunities.LossReason "+"LEFT JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID=tdSalesOpportunitySalesPhases.PhaseID "+"LEFT JOIN tsDatabaseUsers du ON tdSalesOpportunities.CreationUser = du.UserInitials";
			sSQL = sSQL + sAttrTables;
			sWhereClause = msGetClause(oClientInfo,sParams,true);
			// The clause is computed twice with the same arguments, and the second result is the
			// one that gets appended.
			if (sWhereClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + msGetClause(oClientInfo,sParams,true);
			// The GROUP BY has to list every non-aggregated selected expression, including the
			// computed evaluation, otherwise SQL Server rejects the query; any new plain column
			// added to the SELECT must be added here too.
			sSQL = sSQL + " GROUP BY STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)), tdSalesOpportunities.OpportunityDate, OpportunityID, tdSalesOpportunities.DivisionNr, tdSalesOpportunities.OpportunityDesc, tdAddresses.AddressID, tdAddresses.AddressNumber, tdCustomers.CustomerID, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdRepresentatives.RepresentativeID, tdRepresentatives.RepresentativeNumber, ra.Matchcode, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, tdSalesOpportunitySalesPhases.PhaseDesc, tdSalesOpportunitySalesPhases.PhaseRatingValue, (isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal, tdSalesOpportunities.AccessFlag, ";
			sSQL = sSQL + " tdSalesOpportunities.Completed ,du.UserName";
			sSQL = sSQL + sAttrGroupFields;
			sSQL = sSQL + " ORDER BY tdSalesOpportunities.OpportunityDate ";
			// Only page lPage of the ordered result is fetched, with the page size converted back
			// from text.
			sRet = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo,lPage,Convert.ToInt32(sPageSize),sSQL);
			while (! (sRet.EOF))
			{
				// Completed codes map to translated labels: 0 open, -1 done, 1 rejected, 2
				// postponed; any other value leaves SalesState empty.
				switch (sRet.get_Fields("HIDDENSalesState").lValue)
				{
				case 0 : 
					sRet.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo,"offen");
					break;
				case -1 : 
					sRet.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo,"erledigt");
					break;
				case 1 : 
					sRet.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo,"abgelehnt");
					break;
				case 2 : 
					sRet.get_Item("SalesState").Value = Dictionary.gsTranslate(oClientInfo,"verschoben");
					break;
				}
				// The loop leaves the recordset positioned at EOF when it is returned.
				sRet.MoveNext();
			}
			return sRet;
		}

		clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo,String sParams,ref String sRepeatParam)
		{
			// The grand total passes an empty group value, so moGetRptFooters adds no group filter
			// and uses the "Gesamtsumme" caption.
			return moGetRptFooters(oClientInfo,sParams,"");
		}

		clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo,String sParams,Object vntGroupValue)
		{
			// An empty group value stands for rows without an opportunity date; the "NULL" marker
			// tells moGetRptFooters to filter on OpportunityDate IS NULL instead of splitting a
			// "year;month" key.
			if (DataTypeFunctions.gsCStr(vntGroupValue).bIsNullOrEmpty()) vntGroupValue = "NULL";
			return moGetRptFooters(oClientInfo,sParams,vntGroupValue);
		}

		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo,String sParams,ref String sInfoText)
		{
			int sRet;
			int lPageSize;
			// The count query joins only the tables that the clause with bWithEvaluation false can
			// refer to, and counts opportunities without grouping.
			String sSQL = "SELECT Count(tdSalesOpportunities.OpportunityID) AS Anzahl "
				+" FROM ((tdSalesOpportunities "
				+" INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID) "
				+" LEFT JOIN tdCustomers ON tdAddresses.AddressID = tdCustomers.AddressID) "
				+" INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID "
				+" LEFT JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID=tdSalesOpportunitySalesPhases.PhaseID ";
			Recordset rsTemp;
			// The clause is built without the evaluation bounds, so the page count does not narrow
			// by txtEvaluationFrom and txtEvaluationTo while the body does.
			String sWhereClause = msGetClause(oClientInfo,sParams,false);
			if (sWhereClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + msGetClause(oClientInfo,sParams,false);
			rsTemp = DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);
			sRet = rsTemp.get_Fields("Anzahl").lValue;
			if (sRet>0)
			{
				lPageSize = Settings.glGetPageSize(oClientInfo,Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Ceiling division: 45 rows with a page size of 20 give 44 / 20 + 1 = 3 pages, and
				// 40 rows give 39 / 20 + 1 = 2.
				return (sRet-1)/lPageSize+1;
			}
			else
			{
				// No matching rows means zero pages, and the page size is not read at all.
				return 0;
			}
		}

		/// <summary>
		/// Assembles the filter from the XML parameters by ANDing each condition onto sRet through
		/// gsClauseAnd; a parameter that is absent contributes nothing, so an empty result means no
		/// filter at all. bWithEvaluation adds the weighted-evaluation range and is true for the
		/// body and footers and false for the page count.
		/// </summary>
		private String msGetClause(ClientInfo oClientInfo, String sParams, bool bWithEvaluation)
		{
			String sRet = "";
			String sMask;
			String sCol;
			String sFrom;
			String sTo;
			// Each mask entry pairs an XML parameter name with a condition template whose $1 takes
			// the parameter value; the address and customer numbers are quoted as text, while the
			// rating and amount bounds below are not.
			sMask = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';"+"txtAddressToExt:tdAddresses.AddressNumber<='$1'";
			sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsBuildClauseFromXML(sMask,sParams));
			sMask = "txtCustomerFromExt:CustomerNumber>='$1';"+"txtCustomerToExt:CustomerNumber<='$1'";
			sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsBuildClauseFromXML(sMask,sParams));
			sMask = "txtSalesDistrictFrom:SalesDistrictID>='$1';"+"txtSalesDistrictTo:SalesDistrictID<='$1'";
			sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsBuildClauseFromXML(sMask,sParams));
			sMask = "txtRatingFrom:RatingValue>=$1;"+"txtRatingTo:RatingValue<=$1";
			sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsBuildClauseFromXML(sMask,sParams));
			sMask = "txtOrderSumInternalFrom:OrderSumInternal>=$1;"+"txtOrderSumInternalTo:OrderSumInternal<=$1";
			// A decimal comma in the amount bounds becomes a dot so the SQL literal parses; for
			// example, an input of 1500,50 becomes OrderSumInternal>=1500.50.
			sRet = DataTools.gsClauseAnd(sRet,StringFunctions.Replace(XmlFunctions.gsBuildClauseFromXML(sMask,sParams),",",".",true));
			if (bWithEvaluation)
			{
				// This expression repeats the Evaluation column from the SELECT, because a WHERE
				// clause cannot refer to the column alias.
				sMask = "txtEvaluationFrom:((isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100)*(tdSalesOpportunityRatings.RatingValue/100)"+
					"*tdSalesOpportunities.OrderSumInternal)>=$1;"+"txtEvaluationTo:((isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100)*(tdSalesOpportunityRatings.RatingValue"+
					"/100)*tdSalesOpportunities.OrderSumInternal)<=$1";
				sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsBuildClauseFromXML(sMask,sParams));
			}
			// Without "chkAllDivisions" only rows of the client's current division remain,
			// matching the division shown in the caption.
			if (XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunities.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr);
			String sGrp;
			String sSubGrps;
			sGrp = XmlFunctions.gsGetXMLText(sParams,"cboCustomerGroup","");
			if (sGrp.bIsNotNullOrEmpty())
			{
				if (XmlFunctions.gsGetXMLText(sParams,"chkSubGroups","").bIsNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet,"CustomerGroup="+sGrp.gs2Sql()); else
				{
					// With sub-groups requested, the group's tree path is looked up so that every
					// group whose path starts with it can be matched by a LIKE prefix.
					sSubGrps = DataMethods.gsGetDBValue(oClientInfo,"CustomerGroupTree","tdCustomerGroups","CustomerGroupName="+sGrp.gs2Sql(),"",(Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
					// If the group has no tree path, the filter falls back to an exact match on
					// the group name, just as it does without sub-groups.
					if (sSubGrps.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet,"CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups "+"WHERE CustomerGroupTree LIKE "+(sSubGrps+"%").gs2Sql()+")"); else sRet = DataTools.gsClauseAnd(sRet,"CustomerGroup="+sGrp.gs2Sql());
				};
			}
			sCol = XmlFunctions.gsGetXMLText(sParams,"cboCompleted","");
			// The Completed condition is passed with the flag sCol.bIsNotNullOrEmpty(), so it
			// takes effect only when a completion state was chosen.
			sRet = DataTools.gsClauseAnd(sRet,"Completed="+DataTypeFunctions.glCInt(sCol).ToString(),sCol.bIsNotNullOrEmpty());
			// FilterClause is appended as raw SQL text taken from the parameters.
			sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsGetXMLText(sParams,"FilterClause",""));
			sFrom = XmlFunctions.gsGetXMLText(sParams,"txtDateFrom","");
			sTo = XmlFunctions.gsGetXMLText(sParams,"txtDateTo","");
			// Date bounds are applied only when the text parses as a date; anything else is
			// ignored rather than raising an error.
			if (DataTypeFunctions.IsDate(sFrom)) sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunities.OpportunityDate >="+DataTools.gsDate2Sql(sFrom));
			if (DataTypeFunctions.IsDate(sTo)) sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunities.OpportunityDate <="+DataTools.gsDate2Sql(sTo));
			String sRepresentative = XmlFunctions.gsGetXMLText(sParams,"txtRepresentative","");
			if (sRepresentative.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunities.RepresentativeID="+DataTypeFunctions.glCInt(sRepresentative).ToString());
			String sSubPhases;
			String sPhases;
			int lPhaseValue;
			sSubPhases = XmlFunctions.gsGetXMLText(sParams,"chkSubSalesPhases","");
			sPhases = XmlFunctions.gsGetXMLText(sParams,"cboSalesPhases","");
			if (sPhases.bIsNotNullOrEmpty())
			{
				// "-1" in chkSubSalesPhases widens the filter from one phase to every phase whose
				// PhaseValue is at least that of the selected phase; if the selected phase is not
				// found, the lookup yields 0 and the bound becomes PhaseValue>=0.
				if (sSubPhases=="-1")
				{
					lPhaseValue = DataMethods.glGetDBValue(oClientInfo,"PhaseValue","tdSalesOpportunitySalesPhases","PhaseID="+DataTypeFunctions.glCInt(sPhases).ToString(),0,(Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
					sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunitySalesPhases.PhaseValue>="+lPhaseValue);
				}
				else sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunities.SalesPhaseID="+DataTypeFunctions.glCInt(sPhases).ToString());
			}
			String sViewSpecialClause;
			sViewSpecialClause = XmlFunctions.gsGetXMLText(sParams,"cboView","");
			// "onlyCustomers" keeps opportunities with a customer ID above zero, "noCustomers"
			// keeps those whose customer ID is null or zero, and any other view adds no condition.
			switch (sViewSpecialClause)
			{
			case "onlyCustomers" : 
				sRet = DataTools.gsClauseAnd(sRet,"tdSalesOpportunities.CustomerID>0");
				break;
			case "noCustomers" : 
				sRet = DataTools.gsClauseAnd(sRet,"isNull(tdSalesOpportunities.CustomerID,0)=0");
				break;
			default: 
				break;
			}
			sRet = DataTools.gsClauseAnd(sRet,XmlFunctions.gsGetXMLText(sParams,"AttributeClause",""));
			String sClause;
			// The entity permission clause for SalesOpportunities is ANDed in last, so it narrows
			// whatever the user's own filters selected.
			sClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo,"SalesOpportunities","");
			if (sClause.bIsNotNullOrEmpty()) sRet = DataTools.gsClauseAnd(sRet,sClause);
			return sRet;
		}

		/// <summary>
		/// Re-runs the filtered report query without paging and sums its rows into a footer whose
		/// cells line up with the header columns. vntGroupValue selects the scope: "NULL" for
		/// undated rows, "year;month" for one group, and empty for the grand total.
		/// </summary>
		private clsRptFooter moGetRptFooters(ClientInfo oClientInfo, String sParams, Object vntGroupValue)
		{
			clsRptFooter sRet = null;
			Recordset rsSalesOpportunities;
			// Evaluation1 is the unweighted internal order sum and feeds the internal-value total,
			// while Evaluation is the weighted value that feeds the evaluation total.
			String sSQL = "SELECT STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)) as RptGroup, tdSalesOpportunities.OpportunityDate, OpportunityID AS EntitySalesOpportunities, tdSalesOpportunities.OpportunityDesc, tdAddresses.AddressID, tdAddresses.AddressNumber, tdCustomers.CustomerID, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, tdSalesOpportunities.OrderSumInternal AS Evaluation1, (isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal AS Evaluation, ";
			sSQL = sSQL + " '' AS SalesState, "+" tdSalesOpportunities.Completed AS HIDDENSalesState ";
			sSQL = sSQL + " FROM ((tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID) LEFT JOIN tdCustomers ON tdSalesOpportunities.CustomerID = tdCustomers.CustomerID) INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID LEFT JOIN tdRepresentatives ON tdSalesOpportunities.RepresentativeID=tdRepresentatives.RepresentativeID LEFT JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID=tdSalesOpportunitySalesPhases.PhaseID ";
			String sWhereClause = msGetClause(oClientInfo,sParams,true);
			if (DataTypeFunctions.gsCStr(vntGroupValue)=="NULL") sWhereClause = DataTools.gsClauseAnd(sWhereClause,"tdSalesOpportunities.OpportunityDate IS NULL"); else if (DataTypeFunctions.gsCStr(vntGroupValue).bIsNotNullOrEmpty())
			{
				String sGroupValue = Convert.ToString(vntGroupValue);
				String[] varSplit = StringFunctions.Split(sGroupValue,";");
				// Both key parts go through glCInt before they enter the SQL text; a key "2000;3"
				// becomes YEAR(...) = 2000 AND MONTH(...) = 3.
				sWhereClause = DataTools.gsClauseAnd(sWhereClause," YEAR(tdSalesOpportunities.OpportunityDate) = "+DataTypeFunctions.glCInt(varSplit[0]).ToString()+" AND MONTH(tdSalesOpportunities.OpportunityDate) = "+DataTypeFunctions.glCInt(varSplit[1]).ToString());
			}
			if (sWhereClause.bIsNotNullOrEmpty()) sSQL = sSQL + " WHERE " + sWhereClause;
			sSQL = sSQL + " GROUP BY STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)), tdSalesOpportunities.OpportunityDate, OpportunityID, tdSalesOpportunities.OpportunityDesc, tdAddresses.AddressID, tdAddresses.AddressNumber, tdCustomers.CustomerID, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, (isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal, ";
			sSQL = sSQL + " tdSalesOpportunities.Completed ";
			sSQL = sSQL + " ORDER BY tdSalesOpportunities.OpportunityDate ";
			rsSalesOpportunities = DataMethods.grsGetDBRecordsetDirect(oClientInfo,sSQL);
			decimal fSum;
			decimal fSumInternal;
			fSum = 0;
			fSumInternal = 0;
			while (! (rsSalesOpportunities.EOF))
			{
				// Rows whose weighted evaluation is NULL are left out of the evaluation sum, while
				// Evaluation1 is added for every row without such a check.
				if (!(DataTypeFunctions.IsDBNull(rsSalesOpportunities.get_Fields("Evaluation").Value))) fSum = fSum + rsSalesOpportunities.get_Fields("Evaluation").cValue;
				fSumInternal = fSumInternal + rsSalesOpportunities.get_Item("Evaluation1").cValue;
				rsSalesOpportunities.MoveNext();
			}
			String sCaption;
			// Any non-empty group value, including "NULL", gets the "Summe" caption, and only the
			// grand total gets "Gesamtsumme".
			if (DataTypeFunctions.gsCStr(vntGroupValue).bIsNotNullOrEmpty()) sCaption = "Summe"; else sCaption = "Gesamtsumme";
			sRet = new clsRptFooter();
			// This extra leading cell keeps the footer aligned with the optional division column
			// in the header.
			if (XmlFunctions.gsGetXMLText(sParams,"chkAllDivisions","").bIsNotNullOrEmpty()) sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			// The fifth fixed cell holds the caption, which places it under the Kurzbezeichnung
			// column.
			sRet.gAddItem(Dictionary.gsTranslate(oClientInfo,sCaption),PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			// The tenth fixed cell, under "Wert(intern)", shows the internal total formatted with
			// thousands separators and two decimals.
			sRet.gAddItem(StringFunctions.Format(fSumInternal,"#,##0.00"),PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			// The fourteenth fixed cell, under "Bewertung", shows the weighted evaluation total;
			// the remaining empty cells pad the footer out to the 20 fixed header columns.
			sRet.gAddItem(StringFunctions.Format(fSum,"#,##0.00"),PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			sRet.gAddItem("",PublicEnums.wfEnumAligns.wfEnumARight,"");
			return sRet;
		}
		#endregion
		#region PRIVATE CLASS VARIABLES
		/// <summary>
		/// These three fields hold the attribute SQL fragments returned by
		/// ReportingTools.gAddAttributeColumns in goGetRptHeader and read in grsGetRptBody, so the
		/// instance carries state between those two calls.
		/// </summary>
		private string sAttrFields;
		private string sAttrTables;
		private string sAttrGroupFields;
		#endregion
	}
}
