/*
 * Builds a sales-opportunity report grouped by year, month and product group, as an IRptInterface
 * implementation the report engine calls for caption, column header, paged body, group and
 * grand-total footers, and page count. Body, footers and page count each build their own copy of
 * one FROM/GROUP BY over opportunities joined to ratings, orders and order positions, and share
 * the WHERE clause from msGetClause. Each row's weighted evaluation is scaled to the share of its
 * order's internal turnover that falls into the row's product group. All options are read from the
 * XML in sParams: chkAllDivisions widens the report beyond the current division and adds a
 * Division column, and cboUseProductGroup picks where the product group is taken from.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
	/// <summary>
	/// Members are explicit interface implementations, so they are reachable only through
	/// IRptInterface; the class keeps no state, and every call rebuilds its result from sParams and
	/// oClientInfo.
	/// </summary>
	public class OpportunityProductGroup : IRptInterface
	{
		string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sGetRptCaption = Dictionary.gsTranslate(oClientInfo, "Chancenbewertungsliste");

			// An empty chkAllDivisions means the report covers only the current division, the same
			// test msGetClause uses to add its DivisionNr filter, so that division's description
			// is appended to the caption.
			if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				sGetRptCaption += " " + 
					DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", 
					"DivisionID=" + oClientInfo.oClientProperties.lDivisionNr.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			return sGetRptCaption;

		}

		string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group title is produced here; every other info string, and a group title
			// with no group value, falls through to the empty string.
			if(nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				string[] arrSplitMonth;
				// The group value has the shape of the RptGroup column built in the body SELECT:
				// year, month and product group joined by semicolons.
				string sGroup = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "");
				if(sGroup.bIsNotNullOrEmpty())
				{
					// PeriodNames is split on semicolons and indexed by month minus one, so month
					// 3 picks the third name; the result is prefixed to the year and the product
					// group.
					arrSplitMonth = System.Convert.ToString(Sys.Main.GeneralProperties.gvntGetSysConstant(oClientInfo, "PeriodNames", null)).Split(';');
					string[] arrSplit = sGroup.Split(';');
					// SQL STR pads the month with leading spaces, and Convert.ToInt32 accepts
					// surrounding whitespace, so a value such as "         3" parses to 3.
					int lMonthNr = System.Convert.ToInt32(arrSplit[1]);
					// The raw product group code in the third part is replaced by its description
					// in the client's language before being shown.
					arrSplit[2] = Sys.Main.Entities.gsGetEntityDesc(oClientInfo, "ProductGroups", arrSplit[2], Sys.Main.PublicEnums.wfEnumEntityDescType.ClientLanguage);
					return arrSplitMonth[lMonthNr-1] + " " + arrSplit[0] + " - " + Dictionary.gsTranslate(oClientInfo, "Artikelgruppe:") + " " + arrSplit[2];
				}
			}
			return "";
		}

		wfIRptInterface.clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oRptHeader = new wfIRptInterface.clsRptHeader();
			
			// The same checkbox test as the caption and body, so the Division column appears here
			// exactly when the body query selects it.
			bool bAllDivisions = ! XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty();
			oRptHeader.gAddItem("60", "erw.Datum");
			if(bAllDivisions)
				oRptHeader.gAddItem("80", "Betriebsstätte");
			oRptHeader.gAddItem("*", "Beschreibung");
			oRptHeader.gAddItem("60", "BelegNr");
			oRptHeader.gAddItem("150", "Kurzbezeichnung");
			oRptHeader.gAddItem("60", "Vertreter");
			// NOBR keeps this label on one line in the rendered header.
			oRptHeader.gAddItem("80", "<NOBR>Wert(intern)</NOBR>", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			oRptHeader.gAddItem("100", "Wahrsch.");
			oRptHeader.gAddItem("80", "Bewertung", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			// Column labels are added untranslated and then translated in one pass for the client.
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
		
			return oRptHeader;
		}

		Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rsRptGrids;
			string sSql = "";
			string sPageSize;
			bool bAllDivisions;
			decimal cOldValue;

			// 0 takes the product group from the order positions; 1 joins tdProducts and takes the
			// product's group; body, footers, page count and msGetClause all read this same
			// parameter.
			int lUseProductGroup = mlUseProductGroup(oClientInfo, sParams);

			sPageSize = System.Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
			bAllDivisions = ! XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty();

			// If product group is from tdSalesOrderPos
			if( lUseProductGroup == 0 )
				sSql = @"SELECT STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)) + ';' + ISNULL(tdSalesOrderPos.ProductGroup,'') as RptGroup, tdSalesOpportunities.OpportunityDate, ";
			else
				sSql = @"SELECT STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)) + ';' + ISNULL(tdProducts.ProductGroup,'') as RptGroup, tdSalesOpportunities.OpportunityDate, ";
			// The extra Division column sits right after the date, matching the position of the
			// optional header column.
			if(bAllDivisions)
				sSql += @"(SELECT DivisionDesc FROM tdDivisions WHERE tdDivisions.DivisionID=tdSalesOpportunities.DivisionNr) AS Division,";
			// Evaluation is phase rating percent (100 when the opportunity has no phase) times
			// rating percent times the opportunity's internal order sum; hiddenEvaluation1 is the
			// whole order's internal turnover, and hiddenEvaluation2 is the turnover of only the
			// positions in this row's product group.
			sSql += @"OpportunityID AS EntitySalesOpportunities, tdSalesOpportunities.OpportunityDesc, tdSalesOrders.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, tdSalesOrders.Matchcode, tdRepresentatives.RepresentativeID AS EntityRepresentatives, tdRepresentatives.RepresentativeNumber, sum(tdSalesOrderPos.InternalTurnOver), tdSalesOpportunityRatings.RatingDesc, (isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100) * tdSalesOpportunities.OrderSumInternal AS Evaluation , (select isnull(sum(InternalTurnover),0) from tdsalesorderpos where tdSalesOrders.orderid=tdsalesorderpos.orderid) AS hiddenEvaluation1, sum(tdSalesOrderPos.InternalTurnOver) AS hiddenEvaluation2 ";
			// Inner joins keep only opportunities that have an address, a rating and an order with
			// at least one position; customer, representative and sales phase are optional left
			// joins.
			sSql += @" FROM ((tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID) INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID INNER JOIN tdSalesOrders INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderID = tdSalesOrders.OrderID ON tdSalesOrders.OrderID = tdSalesOpportunities.OrderID LEFT JOIN tdCustomers ON tdSalesOrders.CustomerID = tdCustomers.CustomerID) LEFT JOIN tdRepresentatives ON tdSalesOpportunities.RepresentativeID=tdRepresentatives.RepresentativeID LEFT JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID=tdSalesOpportunitySalesPhases.PhaseID ";
			// tdProducts is joined only for mode 1, the mode whose SELECT, GROUP BY and ORDER BY
			// use its ProductGroup.
			if( lUseProductGroup == 1 )
				sSql += @" LEFT JOIN tdProducts ON tdSalesOrderPos.ProductID=tdProducts.ProductID";

			// The same clause is rebuilt for the footers and the page count, so filters stay
			// consistent across all three queries.
			string sClause = msGetClause(oClientInfo, sParams);
			if(sClause.bIsNotNullOrEmpty())
				sSql += " WHERE " + msGetClause(oClientInfo, sParams);

			// Grouping by opportunity plus product group gives one row per opportunity per product
			// group, with that group's positions summed into hiddenEvaluation2.
			sSql += " GROUP BY STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)), tdSalesOpportunities.OpportunityDate, OpportunityID, tdSalesOpportunities.DivisionNr, tdSalesOpportunities.OpportunityDesc, tdSalesOrders.OrderID, tdSalesOrders.OrderNumber, tdSalesOrders.Matchcode, tdRepresentatives.RepresentativeID, tdRepresentatives.RepresentativeNumber, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, tdSalesOpportunitySalesPhases.PhaseRatingValue, tdSalesOpportunityRatings.RatingValue,tdSalesOpportunities.OrderSumInternal, tdSalesOrders.OrderSum";
			if(lUseProductGroup == 0)
				sSql += ",tdSalesOrderPos.ProductGroup"; 
			else sSql += ",tdProducts.ProductGroup";
			// Sorting by year, month and product group first keeps each RptGroup value on
			// consecutive rows, so every group footer follows its own block of rows.
			if( lUseProductGroup == 0 )
				sSql += " ORDER BY YEAR(tdSalesOpportunities.OpportunityDate),  MONTH(tdSalesOpportunities.OpportunityDate),  tdSalesOrderPos.ProductGroup,  tdSalesOpportunities.OpportunityDate "; 
			else
				sSql += " ORDER BY YEAR(tdSalesOpportunities.OpportunityDate),  MONTH(tdSalesOpportunities.OpportunityDate),  tdProducts.ProductGroup,  tdSalesOpportunities.OpportunityDate ";

			// Only the requested page is fetched, sized by the reporting page size that
			// glGetPageSize also returns to the page count method.
			rsRptGrids = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, System.Convert.ToInt32(sPageSize), sSql);
			while(!rsRptGrids.EOF)
			{
				cOldValue = rsRptGrids.get_Fields("hiddenEvaluation1").cValue;
				// Rescales the opportunity-wide evaluation to this product group's share, e.g.
				// Evaluation 400, order turnover 1000, group turnover 250 gives 400 / 1000 * 250 =
				// 100; rows whose order turnover is zero keep the unscaled value and avoid a
				// division by zero.
				if(cOldValue != 0)
					rsRptGrids.get_Fields("Evaluation").Value = (rsRptGrids.get_Fields("Evaluation").cValue / cOldValue) * rsRptGrids.get_Fields("hiddenEvaluation2").cValue;
				rsRptGrids.MoveNext();
			}
			return rsRptGrids;
		}

		wfIRptInterface.clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			// An empty group value means no year, month or group filter, so the footer sums the
			// whole report.
			return moGetRptFooters(oClientInfo, sParams, "");
		}

		wfIRptInterface.clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			// The engine's group value is turned into a string so moGetRptFooters can split it
			// into year, month and product group.
			return moGetRptFooters(oClientInfo, sParams, DataTypeFunctions.gsCStr(vntGroupValue));
		}

		/// <summary>
		/// Re-runs the body query without paging, repeats the per-row rescaling and sums
		/// Evaluation, so footer totals match the rows shown across all pages.
		/// </summary>
		private wfIRptInterface.clsRptFooter moGetRptFooters(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			wfIRptInterface.clsRptFooter rptRptFooter;
			Recordset rs;
			string sSql = "";
			decimal cSum = 0, cOldValue;
			string sFooterText;
			string[] arrSplit;
			string sClause;
			bool bAllDivisions;

			// Get Sum (to display in group footer)
			int lUseProductGroup = mlUseProductGroup(oClientInfo, sParams);
			// Both the group filter below and the GROUP BY must name the same product group column
			// as the SELECT for the chosen mode.
			string sProdGroupField = (lUseProductGroup == 0) ? "tdSalesOrderPos.ProductGroup" : "tdProducts.ProductGroup";

			bAllDivisions = ! XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty();

			// If product group is from tdSalesOrderPos
			if( lUseProductGroup == 0 )
				sSql = @"SELECT STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)) + ';' + ISNULL(tdSalesOrderPos.ProductGroup,'') as RptGroup, tdSalesOpportunities.OpportunityDate, ";
			else
				sSql = @"SELECT STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)) + ';' + ISNULL(tdProducts.ProductGroup,'') as RptGroup, tdSalesOpportunities.OpportunityDate, ";
			if(bAllDivisions)
				sSql += @"(SELECT DivisionDesc FROM tdDivisions WHERE tdDivisions.DivisionID=tdSalesOpportunities.DivisionNr) AS Division,";
			sSql += @"OpportunityID AS EntitySalesOpportunities, tdSalesOpportunities.OpportunityDesc, tdSalesOrders.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, tdSalesOrders.Matchcode, tdRepresentatives.RepresentativeID AS EntityRepresentatives, tdRepresentatives.RepresentativeNumber, sum(tdSalesOrderPos.InternalTurnOver), tdSalesOpportunityRatings.RatingDesc, (isnull(tdSalesOpportunitySalesPhases.PhaseRatingValue,100)/100) * (tdSalesOpportunityRatings.RatingValue/100) * tdSalesOpportunities.OrderSumInternal AS Evaluation , (select isnull(sum(InternalTurnover),0) from tdsalesorderpos where tdSalesOrders.orderid=tdsalesorderpos.orderid) AS hiddenEvaluation1, sum(tdSalesOrderPos.InternalTurnOver) AS hiddenEvaluation2 ";
			sSql += @" FROM ((tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID) INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID INNER JOIN tdSalesOrders INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderID = tdSalesOrders.OrderID ON tdSalesOrders.OrderID = tdSalesOpportunities.OrderID LEFT JOIN tdCustomers ON tdSalesOrders.CustomerID = tdCustomers.CustomerID) LEFT JOIN tdRepresentatives ON tdSalesOpportunities.RepresentativeID=tdRepresentatives.RepresentativeID LEFT JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID=tdSalesOpportunitySalesPhases.PhaseID ";
			if( lUseProductGroup == 1 )
				sSql += @" LEFT JOIN tdProducts ON tdSalesOrderPos.ProductID=tdProducts.ProductID";

			sClause = msGetClause(oClientInfo, sParams);
			if(sClause.bIsNotNullOrEmpty())
			{
				sSql += " WHERE " + msGetClause(oClientInfo, sParams);
				// With a group value, rows are limited to that year, month and product group;
				// ISNULL on both sides lets an empty group part match positions that have no
				// product group.
				if(System.Convert.ToString(vntGroupValue).bIsNotNullOrEmpty())
				{
					arrSplit = System.Convert.ToString(vntGroupValue).Split(';');
					sSql += " AND YEAR(tdSalesOpportunities.OpportunityDate) = " + arrSplit[0].gs2Sql() + " AND MONTH(tdSalesOpportunities.OpportunityDate) = " + arrSplit[1].gs2Sql();
					sSql += " AND ISNULL(" + sProdGroupField + ",'')=ISNULL(" + DataTools.gsStr2Sql(arrSplit[2]) + ",'')";
				}
			}
			else if(System.Convert.ToString(vntGroupValue).bIsNotNullOrEmpty())
			{
				arrSplit = System.Convert.ToString(vntGroupValue).Split(';');
				sSql += " WHERE YEAR(tdSalesOpportunities.OpportunityDate) = " + arrSplit[0].gs2Sql() + " AND MONTH(tdSalesOpportunities.OpportunityDate) = " + arrSplit[1].gs2Sql();
				sSql += " AND ISNULL(" + sProdGroupField + ",'')=ISNULL(" + DataTools.gsStr2Sql(arrSplit[2]) + ",'')";
			}
			
			sSql += " GROUP BY STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)), tdSalesOpportunities.OpportunityDate, OpportunityID, tdSalesOpportunities.DivisionNr, tdSalesOpportunities.OpportunityDesc, tdSalesOrders.OrderID, tdSalesOrders.OrderNumber, tdSalesOrders.Matchcode, tdRepresentatives.RepresentativeID, tdRepresentatives.RepresentativeNumber, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, tdSalesOpportunitySalesPhases.PhaseRatingValue, tdSalesOpportunityRatings.RatingValue,tdSalesOpportunities.OrderSumInternal, tdSalesOrders.OrderSum";
			if(lUseProductGroup == 0)
				sSql += ",tdSalesOrderPos.ProductGroup"; 
			else sSql += ",tdProducts.ProductGroup";

			
			// Only the total is used, so sorting by date is enough here.
			sSql += " ORDER BY tdSalesOpportunities.OpportunityDate ";
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			while(!rs.EOF)
			{
				cOldValue = rs.get_Fields("hiddenEvaluation1").cValue;
				if(cOldValue != 0)
					rs.get_Fields("Evaluation").Value = (rs.get_Fields("Evaluation").cValue / cOldValue) * rs.get_Fields("hiddenEvaluation2").cValue;
				// The sum adds the rescaled evaluation of every matching row, not the raw
				// opportunity value.
				cSum += rs.get_Fields("Evaluation").cValue;
				rs.MoveNext();
			}
			// A group value selects the group subtotal label, and its absence the whole-report
			// label; both are translated before display.
			if(System.Convert.ToString(vntGroupValue).bIsNotNullOrEmpty())
				sFooterText = "Summe"; 
			else
				sFooterText = "Gesamtsumme"; 
			rptRptFooter = new wfIRptInterface.clsRptFooter();

			// One blank cell for the optional Division column keeps the footer aligned with the
			// header.
			if (!XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);

			// Six blank cells followed by the label and the sum give eight cells, or nine with
			// Division, the same count as the header, so the label sits under the probability
			// column and the sum under the evaluation column.
			rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			rptRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			rptRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, sFooterText), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);
			// Formatted with thousands separators and two decimals, e.g. 1234.5 becomes 1,234.50.
			rptRptFooter.gAddItem(StringFunctions.Format(cSum, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.AlignRight);

			return rptRptFooter;

		}

		/// <summary>
		/// Counts the report rows, meaning grouped opportunity and product group rows, and turns
		/// that count into a page count.
		/// </summary>
		int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize;
			Int32 lPageCount;

			int lUseProductGroup = mlUseProductGroup(oClientInfo, sParams);

			string sSql = "";
			// The FROM, joins, WHERE and GROUP BY copy the body query so the count matches the
			// rows the body pages through.
			sSql += " FROM ((tdSalesOpportunities INNER JOIN tdAddresses ON tdSalesOpportunities.AddressID = tdAddresses.AddressID) INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunities.OpportunityRating = tdSalesOpportunityRatings.RatingID INNER JOIN tdSalesOrders INNER JOIN tdSalesOrderPos ON tdSalesOrderPos.OrderID = tdSalesOrders.OrderID ON tdSalesOrders.OrderID = tdSalesOpportunities.OrderID LEFT JOIN tdCustomers ON tdSalesOrders.CustomerID = tdCustomers.CustomerID) LEFT JOIN tdRepresentatives ON tdSalesOpportunities.RepresentativeID=tdRepresentatives.RepresentativeID LEFT JOIN tdSalesOpportunitySalesPhases ON tdSalesOpportunities.SalesPhaseID=tdSalesOpportunitySalesPhases.PhaseID ";
			if( lUseProductGroup == 1 )
				sSql += @" LEFT JOIN tdProducts ON tdSalesOrderPos.ProductID=tdProducts.ProductID";

			string sClause = msGetClause(oClientInfo, sParams);
			if(sClause.bIsNotNullOrEmpty())
				sSql += " WHERE " + msGetClause(oClientInfo, sParams);

			sSql += " GROUP BY STR(YEAR(tdSalesOpportunities.OpportunityDate)) + ';' + STR(MONTH(tdSalesOpportunities.OpportunityDate)), tdSalesOpportunities.OpportunityDate, OpportunityID, tdSalesOpportunities.DivisionNr, tdSalesOpportunities.OpportunityDesc, tdSalesOrders.OrderID, tdSalesOrders.OrderNumber, tdSalesOrders.Matchcode, tdRepresentatives.RepresentativeID, tdRepresentatives.RepresentativeNumber, tdSalesOpportunities.OrderSum, tdSalesOpportunities.CurrUnit, tdSalesOpportunities.OrderSumInternal, tdSalesOpportunityRatings.RatingDesc, tdSalesOpportunitySalesPhases.PhaseRatingValue, tdSalesOpportunityRatings.RatingValue,tdSalesOpportunities.OrderSumInternal, tdSalesOrders.OrderSum";
			if(lUseProductGroup == 0)
				sSql += ",tdSalesOrderPos.ProductGroup"; 
			else sSql += ",tdProducts.ProductGroup";

			// The grouped query is wrapped in an outer count, so the result counts groups rather
			// than individual joined order positions.
			sSql = "SELECT Count(*) AS Anzahl FROM ( select Count(*) as AnzahlSub " + sSql + ") as temp";

			Recordset rsCount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			lPageCount = rsCount.get_Fields("Anzahl").lValue;

			if (lPageCount > 0)
			{
				// Ceiling division, e.g. 45 rows with page size 20 gives (45 - 1) / 20 + 1 = 3
				// pages; an empty result returns 0 pages.
				lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// Get PageCount
				return (lPageCount - 1) / lPageSize + 1;
			}
			else
				return 0;
		}

		/// <summary>
		/// Collects every filter as one AND-joined condition string; body, footers and page count
		/// all call it, and an event handler may rewrite the result.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams, bool bWithEvaluation = true)
		{
			string sClause = "";
			string sFilter, sGroup, sPhase, sSource, sClauseTemp;
			int lPhaseValue;

			// Add filter from parameter screen
			sFilter = "txtAddressFromExt:tdAddresses.AddressNumber>='$1';txtAddressToExt:tdAddresses.AddressNumber<='$1'";
			// Each filter entry pairs a parameter name with a condition template in which $1 takes
			// that parameter's value; the results of all entries are ANDed onto the clause.
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
			sFilter = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
			sFilter = "txtRatingFrom:RatingValue>=$1;txtRatingTo:RatingValue<=$1";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
			if(bWithEvaluation)
			{
				// The evaluation range here uses only rating percent times internal order sum,
				// without the phase factor or the product group rescaling applied to the displayed
				// Evaluation.
				sFilter = "txtEvaluationFrom:((tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal)>=$1;txtEvaluationTo:((tdSalesOpportunityRatings.RatingValue/100)*tdSalesOpportunities.OrderSumInternal)<=$1";
				sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
			}

			// Extend clause for division
			if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				sClause = sClause.gsClauseAnd("tdSalesOpportunities.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

			// Extend clause for customer group
			sGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
			// An empty customer group adds no condition at all.
			if(sGroup.bIsNotNullOrEmpty())
			{
				if(XmlFunctions.gsGetXMLText(sParams, "chkCustomerSubGroups", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd("tdCustomers.CustomerGroup=" + DataTools.gsStr2Sql(sGroup));
				else
				{
					// With sub-groups requested, the selected group's tree path is looked up, and
					// every group whose path starts with it, the group itself included, is
					// matched.
					sSource = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sGroup), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// If no tree path is found, the filter falls back to the exact group name.
					if(sSource.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("tdCustomers.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sSource + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("tdCustomers.CustomerGroup=" + DataTools.gsStr2Sql(sGroup));
				}
			}

			// Extend clause for product group
			string sProdGroupFieldPrefix;
			// The product group filter must use the same table as the queries for the chosen mode.
			if( mlUseProductGroup(oClientInfo, sParams) == 0 )
				sProdGroupFieldPrefix = "tdSalesOrderPos.";
			else
				sProdGroupFieldPrefix = "tdProducts.";
			sGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductgroup", "");
			// Same pattern as the customer group: exact match, or a tree-path prefix match when
			// sub-groups are checked and a path exists.
			if(sGroup.bIsNotNullOrEmpty())
			{
				if(XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
					sClause = sClause.gsClauseAnd( sProdGroupFieldPrefix + "Productgroup=" + DataTools.gsStr2Sql(sGroup));
				else
				{
					sSource = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + DataTools.gsStr2Sql(sGroup), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if(sSource.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd( sProdGroupFieldPrefix + "Productgroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sSource + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd( sProdGroupFieldPrefix + "Productgroup=" + DataTools.gsStr2Sql(sGroup));
				}
			}

			// Extend clause for completed
			sSource = XmlFunctions.gsGetXMLText(sParams, "cboCompleted", "");
			// Added even when cboCompleted is empty, so the completion filter is always part of
			// the clause, using whatever glCInt returns for that value.
			sClause = sClause.gsClauseAnd("tdSalesOpportunities.Completed=" + DataTypeFunctions.glCInt(sSource).ToString());

			// Extend clause for possible filter
			sClause = sClause.gsClauseAnd(XmlFunctions.gsGetXMLText(sParams, "FilterClause", ""));

			// Extend clause for opportunity date
			string sDateFrom, sDateTo;
			sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
			sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
			// Dates that IsDate rejects add no bound; either end of the range can be set on its
			// own.
			if(DataTypeFunctions.IsDate(sDateFrom))
				sClause = sClause.gsClauseAnd("tdSalesOpportunities.OpportunityDate >=" + DataTools.gsDate2Sql(sDateFrom));
			if(DataTypeFunctions.IsDate(sDateTo))
				sClause = sClause.gsClauseAnd("tdSalesOpportunities.OpportunityDate <=" + DataTools.gsDate2Sql(sDateTo));

			// Extend clause for representative
			string sRepCode = XmlFunctions.gsGetXMLText(sParams, "txtRepresentative", "");
			// The representative parameter is converted to an integer ID before comparison.
			if(sRepCode.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("tdSalesOpportunities.RepresentativeID=" + DataTypeFunctions.glCInt(sRepCode).ToString());

			// Extend clause for sales phase
			string sChkPhase = XmlFunctions.gsGetXMLText(sParams, "chkSubSalesPhases", "");
			sPhase = XmlFunctions.gsGetXMLText(sParams, "cboSalesPhases", "");
			if(sPhase.bIsNotNullOrEmpty())
			{
				// A checkbox value of "-1" means checked; the selected phase's PhaseValue is then
				// looked up and every phase with an equal or higher value is included, otherwise
				// only the exact phase ID matches.
				if(sChkPhase == "-1")
				{
					lPhaseValue = DataMethods.glGetDBValue(oClientInfo, "PhaseValue", "tdSalesOpportunitySalesPhases", "PhaseID=" + DataTypeFunctions.glCInt(sPhase), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					sClause = sClause.gsClauseAnd("tdSalesOpportunitySalesPhases.PhaseValue>=" + lPhaseValue.ToString());
				}
				else
					sClause = sClause.gsClauseAnd("tdSalesOpportunities.SalesPhaseID=" + DataTypeFunctions.glCInt(sPhase).ToString());
			}

			// Permissionclause for SalesOpportunities
			sClauseTemp = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOpportunities", "");
			// Permission conditions for the SalesOpportunities entity are ANDed on, so the report
			// shows only opportunities the client's permissions allow.
			if (sClauseTemp.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd(sClauseTemp);

			// The params and the finished clause are handed to the ReportClause after-event on a
			// DynamicObject, keyed by the Report parameter.
			DynamicObject oObject = new DynamicObject();
			oObject.set_Prop("Params", sParams);
			oObject.set_Prop("Clause", sClause);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", XmlFunctions.gsGetXMLText(sParams, "Report", ""), "", oObject);
			// The clause is read back from the object, so a handler may extend or replace it; this
			// is why the event runs after every other filter has been added.
			sClause = oObject.get_sProp("Clause", "");
			return sClause;
		}

		private int mlUseProductGroup(ClientInfo oClientInfo, string sParams)
		{
			// Reads the product group source mode from cboUseProductGroup as an integer; callers
			// compare it with 0 and 1.
			return DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboUseProductGroup", ""));
		}
	}
}
