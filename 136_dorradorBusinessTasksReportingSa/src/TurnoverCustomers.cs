/*
 * Builds a customer turnover report from one XML parameter string: caption, info text, column
 * header, paged body rows, totals footer and page count. The header step fills the attribute
 * field, table and group-by fragments that the body query later splices in, so the header must be
 * built on the same instance before the body. Body, footer and page count share msGetClause for
 * filtering and msGetCurrencyMultiplier for currency conversion inside the SQL. When
 * cboCompareValues is not "0", actual sales (alias s) are outer-joined to a second set of actual
 * or budget rows (alias b), and cboCompareMode adds ratio or percent-change columns. Events raised
 * after the header, the body query and the clause are built let handlers read the tagged values,
 * and the body query and clause are read back from the tag.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Main.PublicEnums;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Main.Period;
using static dorrador.Sys.Main.SysEvents;
using static dorrador.Sys.Main.Currencies;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Xml.XmlFunctions;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	/// <summary>
	/// Implements the report interface. Calls on one instance share the three attribute fragments
	/// below, which only goHetRptHeader fills.
	/// </summary>
	public class TurnoverCustomers : IRptInterface
	{
		/// <summary>
		/// SQL select-list fragment for attribute columns, filled by reference in goGetRptHeader
		/// and appended after the computed columns in grsGetRptBody; while still null it adds
		/// nothing, because C# string concatenation treats null as empty.
		/// </summary>
		private string sAttrFields;
		/// <summary>
		/// Join fragment for the attribute tables, placed after the fixed joins in the body query.
		/// </summary>
		private string sAttrTables;
		/// <summary>
		/// Group-by fragment matching sAttrFields, so the attribute columns can appear in the
		/// aggregated SELECT.
		/// </summary>
		private string sAttrGroupFields;

		/// <summary>
		/// Builds the caption from the translated title, the main period range, an optional
		/// comparison line and the currency. A cboCompareValues of "1" is described as comparison
		/// with actual values; any other non-zero value is described as comparison with plan
		/// values.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sRptCaption;
			string sCompareValue;
			string sCurr;
			string sCurrRateInfo;
			string sPeriodTo;
			string sPeriodFrom;
			string sComparePeriodFrom;
			string sComparePeriodTo;

			sRptCaption = gsTranslate(oClientInfo, "Kundenumsätze");

			sPeriodFrom = gsGetXMLText(sParams, "cboPeriodFrom");
			sPeriodTo = gsGetXMLText(sParams, "cboPeriodTo");
			sCompareValue = gsGetXMLText(sParams, "cboCompareValues", "0");

			sRptCaption = sRptCaption + gsGetPeriodsCaption(oClientInfo, glCInt(sPeriodFrom), glCInt(sPeriodTo));

			// The comparison part goes on a new line after "<BR>" and uses the compare period
			// range instead of the main one.
			if (sCompareValue != "0")
			{
				sComparePeriodFrom = gsGetXMLText(sParams, "cboComparePeriodFrom");
				sComparePeriodTo = gsGetXMLText(sParams, "cboComparePeriodTo");

				sRptCaption = sRptCaption + "<BR>";

				if (sCompareValue == "1")
					sRptCaption = sRptCaption + " " + gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
				else
					sRptCaption = sRptCaption + " " + gsTranslate(oClientInfo, "im Vergleich zu Planwerten");

				sRptCaption = sRptCaption + gsGetPeriodsCaption(oClientInfo, glCInt(sComparePeriodFrom), glCInt(sComparePeriodTo));
			}

			sCurr = gsGetXMLText(sParams, "cboCurrency");
			// The rate info is looked up for the client's current period, not the report periods.
			// When it is empty, only the currency code appears in the brackets.
			sCurrRateInfo = gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurr, 0.0);

			sRptCaption = sRptCaption + " (" + gsTranslate(oClientInfo, "in") + " " + sCurr;

			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCurrRateInfo))
				sRptCaption = sRptCaption + " - " + gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;

			sRptCaption = sRptCaption + " )";

			return sRptCaption;
		}

		/// <summary>
		/// Returns a warning only when the user lacks the SalesRevenue task permission and the sort
		/// order starts with "SumRevenue"; otherwise it returns an empty string. glGetRptPageCount
		/// applies the same test and returns zero pages in that case.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			string sOrder;

			sOrder = gsGetXMLText(sParams, "cboOrder");

			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			{
				// "SumRevenue" has exactly 10 characters, so both "SumRevenue" and "SumRevenue
				// DESC" match this prefix test.
				if (Left(sOrder, 10) == "SumRevenue")
					return gsTranslate(oClientInfo, "Sie haben keine Berechtigung für diese Sortierung");
			}

			return "";
		}

		/// <summary>
		/// Builds the column list for the chosen comparison kind, adds attribute columns, lets
		/// event handlers change the header, and then translates the descriptions. Any
		/// cboCompareValues other than "0", "1" or "2" yields a header with no columns.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader;
			wfEnumStyles nTextStyle;
			wfEnumStyles nValueStyle;
			bool bCompareStat;

			// Style 0 is the default. Without the SalesRevenue permission, the revenue columns and
			// the revenue percent columns use the permission column style instead.
			nTextStyle = 0;
			nValueStyle = wfEnumStyles.wfcRptStyleSelectColumn;

			// When a compare mode is set, a "%" column follows each value/compare pair. This
			// matches the CompQuantity, CompTurnover and CompRevenue columns that grsGetRptBody
			// selects for modes "1" and "2".
			bCompareStat = gsGetXMLText(sParams, "cboCompareMode", "0") != "0";

			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
				nTextStyle = wfEnumStyles.wfcRptStylePermColumn;
				nValueStyle = wfEnumStyles.wfcRptStylePermColumn;
            }

			oHeader = new clsRptHeader();

			switch (gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				// No comparison: 16 descriptive columns, then quantity, turnover, gross revenue
				// and revenue percent, in the same order as the body SELECT list.
				case "0":
					oHeader.gAddItem("100", "Kundennummer");
					oHeader.gAddItem("*", "Kurzbezeichnung");
					oHeader.gAddItem("150", "Zusatz", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Kundengruppe", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Name", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("80", "Adressnummer", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Straße", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("50", "Land", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("50", "PLZ", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Ort", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "E-Mail", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Interessentennummer", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertreternr.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertreterbez.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertriebsbetreuernr.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertriebsbetreuerbez.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					// The quantity column style depends on the SingleQuantities property; see
					// mnQuantityStyle.
					oHeader.gAddItem("100", "Menge", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("100", "Umsatz", wfEnumAligns.wfcRptAlignRight);
					oHeader.gAddItem("100", "Roherlös", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);
					oHeader.gAddItem("100", "Roherlös %", wfEnumAligns.wfcRptAlignRight, "", (int)nValueStyle);

					// Fills sAttrFields, sAttrTables and sAttrGroupFields by reference, keyed on
					// a.AddressID. The body query depends on these values being set here first.
					ReportingTools.gAddAttributeColumns(oClientInfo, 1000, oHeader, true, "a.AddressID",
														ref sAttrFields, ref sAttrTables, ref sAttrGroupFields);
					break;
				// Comparison with actual values: each measure is followed by its compare column,
				// and optionally by a "%" column, in the same order as the compare SELECT list.
				case "1":
					oHeader.gAddItem("70", "KundenNr");
					oHeader.gAddItem("*", "Kurzbezeichnung");
					oHeader.gAddItem("150", "Zusatz", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Kundengruppe", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Name", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("80", "Adressnummer", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Straße", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("50", "Land", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("50", "PLZ", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Ort", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "E-Mail", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Interessentennummer", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertreternr.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertreterbez.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertriebsbetreuernr.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertriebsbetreuerbez.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("70", "Menge", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Vergl.Menge", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));

					if (bCompareStat)
						oHeader.gAddItem("60", "%", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));

					oHeader.gAddItem("70", "Umsatz", wfEnumAligns.wfcRptAlignRight);
					oHeader.gAddItem("70", "Vergl.Umsatz", wfEnumAligns.wfcRptAlignRight);

					if (bCompareStat)
						oHeader.gAddItem("60", "%", wfEnumAligns.wfcRptAlignRight);

					oHeader.gAddItem("70", "Roherlös", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);
					oHeader.gAddItem("70", "Vergl.Erlös", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);

					if (bCompareStat)
						oHeader.gAddItem("60", "%", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);

					oHeader.gAddItem("70", "Roherlös %", wfEnumAligns.wfcRptAlignRight, "", (int)nValueStyle);
					oHeader.gAddItem("90", "Vergl.Erlös %", wfEnumAligns.wfcRptAlignRight, "", (int)nValueStyle);

					ReportingTools.gAddAttributeColumns(oClientInfo, 1000, oHeader, true, "a.AddressID",
														ref sAttrFields, ref sAttrTables, ref sAttrGroupFields);
					break;
				// Comparison with budget values: same layout as case "1", with plan captions on
				// the compare columns.
				case "2":
					oHeader.gAddItem("70", "KundenNr");
					oHeader.gAddItem("*", "Kurzbezeichnung");
					oHeader.gAddItem("150", "Zusatz", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Kundengruppe", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Name", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("80", "Adressnummer", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("150", "Straße", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("50", "Land", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("50", "PLZ", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Ort", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "E-Mail", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Interessentennummer", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertreternr.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertreterbez.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertriebsbetreuernr.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("100", "Vertriebsbetreuerbez.", wfEnumAligns.wfcRptAlignLeft, "", (int)wfEnumStyles.wfcRptStyleSelectColumn);
					oHeader.gAddItem("70", "Menge", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Planmenge", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));

					if (bCompareStat)
						oHeader.gAddItem("60", "%", wfEnumAligns.wfcRptAlignRight, "", mnQuantityStyle(oClientInfo));

					oHeader.gAddItem("70", "Umsatz", wfEnumAligns.wfcRptAlignRight);
					oHeader.gAddItem("70", "Planumsatz", wfEnumAligns.wfcRptAlignRight);

					if (bCompareStat)
						oHeader.gAddItem("60", "%", wfEnumAligns.wfcRptAlignRight);

					oHeader.gAddItem("70", "Roherlös", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);
					oHeader.gAddItem("70", "Planerlös", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);

					if (bCompareStat)
						oHeader.gAddItem("60", "%", wfEnumAligns.wfcRptAlignRight, "", (int)nTextStyle);

					oHeader.gAddItem("70", "Roherlös %", wfEnumAligns.wfcRptAlignRight, "", (int)nValueStyle);
					oHeader.gAddItem("90", "Vergl.Erlös %", wfEnumAligns.wfcRptAlignRight, "", (int)nValueStyle);

					ReportingTools.gAddAttributeColumns(oClientInfo, 1000, oHeader, true, "a.AddressID",
														ref sAttrFields, ref sAttrTables, ref sAttrGroupFields);
					break;
				default:
					break;
			}

			DynamicObject oTag;

			// The tag carries the parameters and the header object, so "GetReportHeader" handlers
			// can add or change columns before translation.
			oTag = new DynamicObject();
			oTag.set_Prop("Params", sParams);
			oTag.set_Prop("Header", oHeader);

			string sReport;

			sReport = gsGetXMLText(sParams, "Report");
			gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", oTag);

			// Translation runs after the event, so any descriptions that handlers add are
			// translated too.
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		/// <summary>
		/// Builds and runs one page of the body query. Sort order, comparison kind and compare mode
		/// choose the SQL shape. In budget comparison, b column and table names are rewritten
		/// afterwards, and event handlers may replace the final query text.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset oRecordset;
			string sQry = "";
			int lPageSize;
			string sCompareValue;
			string sCompareMode;
			string sOrder;
			string sOrderBy;
			string sCurrMultiplier;
			string sComparePeriodClause;

			lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

			sCompareValue = gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = gsGetXMLText(sParams, "cboCompareMode", "0");
			sOrder = gsGetXMLText(sParams, "cboOrder", "CustomerNumber");
			// Only letters, digits, underscore, dots, whitespace, commas and square brackets are
			// kept as a sort order, because the value is placed directly into ORDER BY. For
			// example, "SumTurnover DESC" passes, while anything with a semicolon or quote falls
			// back to CustomerNumber.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "CustomerNumber";

			// The multiplier is either empty or " * <factor>", and it is placed right after each
			// SUM so the converted total is cast to Money.
			sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Without a comparison, the query has no b alias, so sort orders that use b columns
			// fall back to the customer number.
			if (sCompareValue == "0" && (sOrder == "TurnoverPerc" || sOrder == "TurnoverComp"))
			{
				sOrderBy = "CustomerNumber";
			}
			else if (sOrder == "TurnoverComp")
			{
				// Sorts by the converted compare turnover. In budget comparison, the later Replace
				// turns b.Turnover here into b.TurnoverBudget, because the ORDER BY is already
				// part of the query text.
				sOrderBy = $"CONVERT(Money, SUM(b.Turnover) {sCurrMultiplier}) DESC";
			}
			else if (sOrder == "TurnoverPerc")
			{
				// Mode "1" sorts by the actual share of the compare turnover, and mode "2" by
				// percent change; for example, s=120 and b=100 gives 120 or 20. A compare sum of
				// zero sorts as 0 instead of dividing by zero, and ISNULL turns a missing actual
				// sum into 0.
				if (sCompareMode == "1")
				{
					sOrderBy = "CASE SUM(b.Turnover) " +
											"WHEN 0 THEN 0 " +
											"ELSE ISNULL((SUM(s.Turnover)*100)/SUM(b.Turnover),0) " +
										"END DESC";
				}
				else if (sCompareMode == "2")
				{
					sOrderBy = "CASE SUM(b.Turnover) WHEN 0 THEN 0 " +
										  "ELSE ISNULL(((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover),0) END DESC";
				}
				else
				{
					sOrderBy = "CustomerNumber";
				}
			}
			else if (sOrder == "RevenuePercent DESC")
			{
				// Both comparison kinds sort on RevenuePercent1, the actual revenue percent in the
				// compare query; RevenuePercent exists only in the non-comparison query.
				if (sCompareValue == "1")
					sOrderBy = "RevenuePercent1 DESC";
				else if (sCompareValue == "2")
					sOrderBy = "RevenuePercent1 DESC";
				else
					sOrderBy = "RevenuePercent DESC";
			}
			else
			{
				sOrderBy = sOrder;
			}

			// Customer ID is added as the last sort key so rows with equal sort values keep a
			// fixed order from one page to the next.
			sOrderBy += ", c.CustomerID ";

			// Each entry pairs a parameter name with a condition template in which $1 stands for
			// the parameter value. This set restricts both s and b to their period ranges inside
			// the outer join condition.
			sComparePeriodClause = "cboPeriodFrom:s.SalesPeriod>=$1;" +
				"cboPeriodTo:s.SalesPeriod<=$1;" +
				"cboComparePeriodFrom:b.SalesPeriod>=$1;" +
				"cboComparePeriodTo:b.SalesPeriod<=$1";

			// MAX gives at most one prospect number per address, so the subquery stays scalar when
			// an address has several prospects.
			string sProspectField = "(SELECT MAX(ProspectNumber) FROM tdProspects p WHERE p.AddressID=a.AddressID)";

			switch (sCompareValue)
			{
				// Aggregates per customer over sales rows. s is listed with a comma instead of a
				// join, so the link from s to c and a comes from the WHERE clause that msGetClause
				// builds when bComparePeriods is false.
				case "0":
					sQry = "SELECT c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode,c.MatchcodeAdd, cg.CustomerGroupDesc, a.Name1, a.AddressNumber, a.Street, a.Country, a.PostalCode, a.City, a.Email," +
									sProspectField + ", r.RepresentativeNumber, a2.Matchcode, r2.RepresentativeNumber, a3.Matchcode,  SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) "
									+ sCurrMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrMultiplier +
									") AS SumRevenue, CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent " +
										sAttrFields +
									" FROM tdStatSalesCustomers AS s, tdAddresses AS a INNER JOIN tdCustomers AS c ON c.AddressID=a.AddressID " +
										" LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID " +
										" LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID " +
										" LEFT JOIN tdAddresses a2 ON r.AddressID=a2.AddressID " +
										" LEFT JOIN tdAddresses a3 ON r2.AddressID=a3.AddressID " +
										sAttrTables +
									" LEFT JOIN tdCustomerGroups cg ON c.CustomerGroup = cg.CustomerGroupName WHERE " + msGetClause(oClientInfo, sParams, false, true) +
									" GROUP BY c.CustomerID, c.CustomerNumber, a.Matchcode,c.MatchcodeAdd, cg.CustomerGroupDesc, a.Name1, a.Street, a.Country, a.PostalCode, a.City,a.Email, r.RepresentativeNumber, a2.Matchcode,a.AddressNumber, r2.RepresentativeNumber, a3.Matchcode, a.AddressID" + sAttrGroupFields + " ORDER BY " + sOrderBy;

					// With historic groups, the detail table replaces the customer statistics
					// table as source s. msGetClause then also filters on s.CombinationsMark and
					// can apply the customer group to s instead of c.
					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(gsGetXMLText(sParams, "chkHistoricGroups")))
						sQry = Replace(sQry, "tdStatSalesCustomers AS s", "tdStatSalesDetail AS s", true);
					break;
				case "1":
				case "2":
					// For "1" and "2" the same text is built against b as a second copy of the
					// statistics table; budget names are swapped in afterwards. The optional Comp
					// columns must stay in step with the "%" columns in the header.
					sQry = "SELECT c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode,c.MatchcodeAdd, cg.CustomerGroupDesc, a.Name1,a.AddressNumber, a.Street, a.Country, a.PostalCode, a.City,a.Email," +
								   sProspectField + ", r.RepresentativeNumber, a2.Matchcode, r2.RepresentativeNumber, a3.Matchcode,  SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget, ";

					switch (sCompareMode)
					{
						case "1":
							// Mode "1" gives the actual value as a percentage of the compare
							// value, and mode "2" gives the percent change; for example, 80
							// against 100 yields 80 or -20. A zero compare sum yields NULL.
							sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
							break;
						case "2":
							sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
							break;
						default:
							break;
					}

					sQry += $" CONVERT(Money, SUM(s.Turnover) {sCurrMultiplier}) AS SumTurnover, CONVERT(Money, SUM(b.Turnover) {sCurrMultiplier}) AS SumTurnoverBudget,";

					switch (sCompareMode)
					{
						case "1":
							sQry += " CASE SUM(b.Turnover) " +
													"WHEN 0 THEN NULL " +
													"ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) " +
												"END AS CompTurnover,";
							break;
						case "2":
							sQry += " CASE SUM(b.Turnover) " +
													"WHEN 0 THEN NULL " +
													"ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) " +
												"END AS CompTurnover,";
							break;
						default:
							break;
					}

					sQry += $" CONVERT(Money, SUM(s.Revenue) {sCurrMultiplier}) AS SumRevenue, CONVERT(Money, SUM(b.Revenue) {sCurrMultiplier}) AS SumRevenueBudget";

					switch (sCompareMode)
					{
						case "1":
							sQry += ", CASE SUM(b.Revenue) " +
										"WHEN 0 THEN NULL " +
										"ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) " +
									"END AS CompRevenue";
							break;
						case "2":
							sQry += ", CASE SUM(b.Revenue) " +
										"WHEN 0 THEN NULL " +
										"ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) " +
									"END AS CompRevenue";
							break;
						default:
							break;
					}

					// RevenuePercent1 is the actual revenue percent and RevenuePercent2 the
					// compare revenue percent; each is NULL when its turnover sum is zero.
					sQry += " ,CASE SUM(s.Turnover) " +
								"WHEN 0 THEN NULL " +
								"ELSE (SUM(s.Revenue)*100)/SUM(s.Turnover) " +
							"END AS RevenuePercent1 ";
					sQry += " ,CASE SUM(b.Turnover) " +
								"WHEN 0 THEN NULL " +
								"ELSE (SUM(b.Revenue)*100)/SUM(b.Turnover) " +
							"END AS RevenuePercent2 ";

					sQry += sAttrFields;
					// s and b are full outer joined on customer, division and period, so a
					// customer with rows on only one side still appears. ISNULL(s.CustomerID,
					// b.CustomerID) then links either side to the customer.
					sQry += " FROM (tdAddresses AS a INNER JOIN tdCustomers as c ON a.AddressID=c.AddressID) INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdStatSalesCustomers AS b ON (s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod";

					// The period ranges are ANDed into the still open join condition before the
					// two closing brackets. msGetClause with bComparePeriods and bBody set adds
					// WHERE conditions that also accept the NULL side of the outer join.
					sQry = dorrador.Sys.Data.Extensions.gsClauseAnd(sQry, gsBuildClauseFromXML(sComparePeriodClause, sParams)) + ")) ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID) LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID  LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID  LEFT JOIN tdCustomerGroups cg ON c.CustomerGroup = cg.CustomerGroupName LEFT JOIN tdAddresses a2 ON r.AddressID=a2.AddressID  LEFT JOIN tdAddresses a3 ON r2.AddressID=a3.AddressID " + sAttrTables + " WHERE " + msGetClause(oClientInfo, sParams, true, true) +
								" GROUP BY c.CustomerID, c.CustomerNumber, a.Matchcode,c.MatchcodeAdd, cg.CustomerGroupDesc, a.Name1, a.Street, a.Country, a.PostalCode, a.City,a.Email, r.RepresentativeNumber, a2.Matchcode, r2.RepresentativeNumber, a3.Matchcode, a.AddressNumber, a.AddressID " + sAttrGroupFields + " ORDER BY " + sOrderBy;
					break;
			}

			// Budget comparison reuses the actual-values query text and redirects alias b to the
			// budget table and its budget columns. The replacement also covers b columns in ORDER
			// BY.
			if (sCompareValue == "2")
			{
				sQry = Replace(sQry, "b.Quantity", "b.QuantityBudget", true);
				sQry = Replace(sQry, "b.Turnover", "b.TurnoverBudget", true);
				sQry = Replace(sQry, "b.Revenue", "b.RevenueBudget", true);

				sQry = Replace(sQry, "tdStatSalesCustomers AS b", "tdBudgetSalesCustomers AS b", true);
			}

			DynamicObject oTag;

			// "GetReportBody" handlers get the parameters and query text, and the value they leave
			// under "Qry" is the query that runs.
			oTag = new DynamicObject();
			oTag.set_Prop("Params", sParams);
			oTag.set_Prop("Qry", sQry);

			string sReport;

			sReport = gsGetXMLText(sParams, "Report");
			gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", oTag);
			sQry = oTag.get_sProp("Qry");

			// Returns only the requested page, using the reporting page size read above.
			oRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry);

			return oRecordset;
		}

		/// <summary>
		/// Builds a single totals row. It runs an ungrouped sum over the same filters and, for
		/// comparisons, a second sum over the compare periods or the budget table. The footer cells
		/// are then laid out to line up with the header columns.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			clsRptFooter oFooter;
			Recordset oRecordset;
			Recordset oRecordsetCompare = null;
			string sCompareValue;
			string sCompareMode;
			string sQry;
			string sCurrMultiplier;

			sCompareValue = gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = gsGetXMLText(sParams, "cboCompareMode", "0");

			sCurrMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// No GROUP BY, so this returns one row of grand totals. bBody=false makes msGetClause
			// filter on the main period range using the explicit joins here.
			sQry = $"SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) {sCurrMultiplier}) " +
				  $"AS SumTurnover, CONVERT(Money,SUM(Revenue) {sCurrMultiplier}) AS SumRevenue FROM tdStatSalesCustomers AS s " +
				  "INNER JOIN tdCustomers AS c ON s.CustomerID = c. CustomerID INNER JOIN tdAddresses AS a ON a.AddressID = c.AddressID " +
				  " LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID " +
				  "LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID  " +
				  "WHERE " + msGetClause(oClientInfo, sParams, false, false);

			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(gsGetXMLText(sParams, "chkHistoricGroups"))) sQry = Replace(sQry, "tdStatSalesCustomers AS s", "tdStatSalesDetail AS s", true);

			oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);

			switch (sCompareValue)
			{
				case "1":
					sQry = $"SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) {sCurrMultiplier}) " +
				  $"AS SumTurnover, CONVERT(Money,SUM(Revenue) {sCurrMultiplier}) AS SumRevenue FROM tdStatSalesCustomers AS s " +
				  "INNER JOIN tdCustomers AS c ON s.CustomerID = c. CustomerID INNER JOIN tdAddresses AS a ON a.AddressID = c.AddressID " +
				  " LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID " +
				  "LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID  " +
				  "WHERE " + msGetClause(oClientInfo, sParams, true, false);

					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(gsGetXMLText(sParams, "chkHistoricGroups"))) sQry = Replace(sQry, "tdStatSalesCustomers AS s", "tdStatSalesDetail AS s", true);

					// Compare totals over actual sales: bComparePeriods=true makes msGetClause use
					// the compare period range against s.
					oRecordsetCompare = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
					break;
				case "2":
					// Budget totals read the budget columns under the usual alias names, so the
					// footer code below can read SumQuantity, SumTurnover and SumRevenue from
					// either recordset. bBudgetOnly keeps historic-group filters off this query.
					sQry = $"SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) {sCurrMultiplier}) " +
					   $"AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) {sCurrMultiplier}) AS SumRevenue FROM tdBudgetSalesCustomers AS s " +
					   "INNER JOIN tdCustomers AS c ON s.CustomerID = c. CustomerID INNER JOIN tdAddresses AS a ON a.AddressID = c.AddressID " +
					   " LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID " +
					   "LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID  " +
					   "WHERE " + msGetClause(oClientInfo, sParams, true, false, true);

					oRecordsetCompare = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
					break;
				default:
					break;
			}

			oFooter = new clsRptFooter();
			// Sixteen cells cover the sixteen descriptive header columns, with the total caption
			// under the second one. The value cells that follow must stay in header order.
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem(gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);


			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
			oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);

			// Quantity totals appear only when the SingleQuantities property is non-zero, which is
			// also when mnQuantityStyle does not return the permission style.
			if (mbQuantity(oClientInfo))
			{
				oFooter.gAddItem(Format(oRecordset.get_Fields("SumQuantity").cValue, "#,##0.####"), wfEnumAligns.wfcRptAlignRight);
				if (sCompareValue != "0")
				{
					oFooter.gAddItem(Format(oRecordsetCompare.get_Fields("SumQuantity").cValue, "#,##0.####"), wfEnumAligns.wfcRptAlignRight);
					if (sCompareMode != "0")
						oFooter.gAddItem(Format(mcCompare(oRecordset.get_Fields("SumQuantity").cValue, oRecordsetCompare.get_Fields("SumQuantity").cValue, sCompareMode), "#,##0.####"), wfEnumAligns.wfcRptAlignRight);
				}
			}
			oFooter.gAddItem(Format(oRecordset.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
			if (sCompareValue != "0")
			{
				oFooter.gAddItem(Format(oRecordsetCompare.get_Fields("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
				if (sCompareMode != "0")
					oFooter.gAddItem(Format(mcCompare(oRecordset.get_Fields("SumTurnover").cValue, oRecordsetCompare.get_Fields("SumTurnover").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
			}

			// Revenue totals and revenue percentages are added only with the SalesRevenue
			// permission, and the percent cells only when the column setting shows them.
			if (Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			{
				oFooter.gAddItem(Format(oRecordset.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
				if (sCompareValue != "0")
				{
					oFooter.gAddItem(Format(oRecordsetCompare.get_Fields("SumRevenue").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
					if (sCompareMode != "0")
						oFooter.gAddItem(Format(
							mcCompare(oRecordset.get_Fields("SumRevenue").cValue, oRecordsetCompare.get_Fields("SumRevenue").cValue, sCompareMode), "#,##0.00"), wfEnumAligns.wfcRptAlignRight);

					if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverCustomers", "Roherlös %"))
					{
						// Footer revenue percent is total revenue*100/total turnover; for example,
						// 300 on 1200 gives 25.00. A zero turnover leaves the cell empty.
						if (oRecordset.get_Item("SumTurnover").cValue != 0)
							oFooter.gAddItem(Format(oRecordset.get_Item("SumRevenue").cValue * 100 / oRecordset.get_Item("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
						else
							oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
					}

					if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverCustomers", "Vergl.Erlös %"))
					{
						if (oRecordsetCompare.get_Item("SumTurnover").cValue != 0)
							oFooter.gAddItem(Format(oRecordsetCompare.get_Item("SumRevenue").cValue * 100 / oRecordsetCompare.get_Item("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
						else
							oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
					}
				}
				else
				{
					if (ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverCustomers", "Roherlös %"))
					{
						if (oRecordset.get_Item("SumTurnover").cValue != 0)
							oFooter.gAddItem(Format(oRecordset.get_Item("SumRevenue").cValue * 100 / oRecordset.get_Item("SumTurnover").cValue, "#,##0.00"), wfEnumAligns.wfcRptAlignRight);
						else
							oFooter.gAddItem("", wfEnumAligns.wfcRptAlignRight);
					}
				}

			}

			return oFooter;
		}

		/// <summary>
		/// Counts the customers that match the body filters and converts that count to a page
		/// count. It returns 0 when the user lacks the SalesRevenue permission and sorts by
		/// revenue, which matches the message from gsGetRptInfoString.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lPageSize;
			string sCompareValue;
			string sQry = "";
			int lRecordCount;
			string sComparePeriodClause;
			Recordset oRecordset;
			string sOrder;

			sOrder = gsGetXMLText(sParams, "cboOrder");
			
			if (!Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
			{
				if (Left(sOrder, 10) == "SumRevenue") return 0;
			}

			sCompareValue = gsGetXMLText(sParams, "cboCompareValues", "0");
			lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			sComparePeriodClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;" +
				"cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";

			switch (sCompareValue)
			{
				case "0":
					// Counts distinct customers with matching sales rows, using the same WHERE
					// clause as the non-comparison body.
					sQry = "SELECT COUNT(DISTINCT c.CustomerID) FROM tdStatSalesCustomers AS s INNER JOIN tdCustomers AS c ON s.CustomerID = c. CustomerID INNER JOIN tdAddresses AS a ON a.AddressID = c.AddressID " +
						" LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID " +
						"LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID  " +
						"WHERE " + msGetClause(oClientInfo, sParams, false, true);
					break;
				case "1":
					// Rebuilds the body's outer join of s and b so the count includes customers
					// that exist on only one side.
					sQry = "SELECT COUNT(DISTINCT c.CustomerID) FROM tdCustomers as c " +
						" INNER JOIN tdAddresses AS a ON c.AddressID=a.AddressID " +
						" LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID=r2.RepresentativeID " +
						" INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdStatSalesCustomers AS b ON " +
						"(s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod ";
					sQry = dorrador.Sys.Data.Extensions.gsClauseAnd(sQry, gsBuildClauseFromXML(sComparePeriodClause, sParams)) + ")) " +
					"ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID) " +
					"LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID" +
					"  WHERE " + msGetClause(oClientInfo, sParams, true, true);
					break;
				case "2":
					// Same shape as case "1", with the budget table joined directly as b.
					sQry = "SELECT COUNT(DISTINCT c.CustomerID) FROM tdCustomers as c " +
						" INNER JOIN tdAddresses AS a ON c.AddressID=a.AddressID " +
						 " LEFT JOIN tdRepresentatives r2 ON a.AddrRepresentativeID = r2.RepresentativeID " +
						" INNER JOIN (tdStatSalesCustomers AS s FULL OUTER JOIN tdBudgetSalesCustomers AS b ON " +
						"(s.CustomerID=b.CustomerID AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod ";
					sQry = dorrador.Sys.Data.Extensions.gsClauseAnd(sQry, gsBuildClauseFromXML(sComparePeriodClause, sParams)) + ")) " +
							"ON c.CustomerID=ISNULL(s.CustomerID, b.CustomerID) " +
							"LEFT JOIN tdRepresentatives r ON c.Representative=r.RepresentativeID" +
							"  WHERE " + msGetClause(oClientInfo, sParams, true, true);
					break;
				default:
					break;
			}

			// With historic groups, the detail table is counted, as in the body query.
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(gsGetXMLText(sParams, "chkHistoricGroups"))) sQry = Replace(sQry, "tdStatSalesCustomers AS s", "tdStatSalesDetail AS s", true);

			oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
			// The single COUNT value is read from the first field, and the recordset is closed
			// right away.
			lRecordCount = oRecordset.get_Fields(0).lValue;
			oRecordset.Close();

			// Ceiling division: 45 customers with a page size of 20 gives (44/20)+1 = 3 pages.
			// Zero customers gives 0 pages.
			if (lRecordCount > 0)
				return (lRecordCount - 1) / lPageSize + 1;
			else
				return 0;
		}

		/// <summary>
		/// This report has no group footers.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		/// <summary>
		/// Builds the WHERE clause shared by body, footer and page count. bComparePeriods selects
		/// compare periods or the outer-join form, bBody separates grouped body and count queries
		/// from footer totals, and bBudgetOnly marks the budget totals query. Table names in the
		/// incoming clauses are rewritten to the aliases c, a, r and r2 used by every query in this
		/// class.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody, bool bBudgetOnly = false)
		{
			string sClause;
			string sClauseAdd;
			string sXMLClause;
			string sCode;
			string sCustomerGroupTree;
			bool bHistoricGroups = gbCBool(gsGetXMLText(sParams, "chkHistoricGroups"));

			sClause = gsGetXMLText(sParams, "FilterClause");
			sClause = Replace(sClause, "tdCustomers.", "c.", true);
			sClause = Replace(sClause, "tdAddresses.", "a.", true);
			sXMLClause = "txtCustomerFromExt:CustomerNumber>='$1';txtCustomerToExt:CustomerNumber<='$1'";
			// The customer number range is added only for the range parameters that are present.
			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, gsBuildClauseFromXML(sXMLClause, sParams));

			string sRepresentativeFrom = gsGetXMLText(sParams, "txtRepresentativeFromExt", "");
			string sRepresentativeTo = gsGetXMLText(sParams, "txtRepresentativeToExt", "");
			// When from and to name the same representative, its ID is looked up and matched
			// exactly. Otherwise, whichever bounds are given are applied as a representative
			// number range.
			if (sRepresentativeFrom == sRepresentativeTo && dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sRepresentativeFrom))
			{
				int lRepresentativeID = DataMethods.glGetDBValue(oClientInfo, "RepresentativeID", "tdRepresentatives",
										  $"RepresentativeNumber={dorrador.Sys.Data.Extensions.gs2Sql(sRepresentativeFrom)}");
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, $"r.RepresentativeID={lRepresentativeID}");
			}
			else
			{
				sXMLClause = "txtRepresentativeFromExt:r.RepresentativeNumber>='$1';txtRepresentativeToExt:r.RepresentativeNumber<='$1'";
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, gsBuildClauseFromXML(sXMLClause, sParams));
			}

			sRepresentativeFrom = gsGetXMLText(sParams, "txtAddrRepresentativeFromExt", "");
			sRepresentativeTo = gsGetXMLText(sParams, "txtAddrRepresentativeToExt", "");
			// Same rule for the address representative, joined under alias r2.
			if (sRepresentativeFrom == sRepresentativeTo && dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sRepresentativeFrom))
			{
				int lRepresentativeID = DataMethods.glGetDBValue(oClientInfo, "RepresentativeID", "tdRepresentatives",
																	$"RepresentativeNumber={dorrador.Sys.Data.Extensions.gs2Sql(sRepresentativeFrom)}");
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, $"r2.RepresentativeID={lRepresentativeID}");
			}
			else
			{
				sXMLClause = "txtAddrRepresentativeFromExt:r2.RepresentativeNumber>='$1';txtAddrRepresentativeToExt:r2.RepresentativeNumber<='$1'";
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, gsBuildClauseFromXML(sXMLClause, sParams));
			}

			sClauseAdd = "";

			sCustomerGroupTree = gsGetXMLText(sParams, "cboCustomerGroup");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCustomerGroupTree))
			{
				// Without chkSubGroups, only the selected group matches. With it, groups whose
				// tree code starts with the selected group's code match; for example, code "01"
				// also matches "0105". The exact match is used when no tree code is found.
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(gsGetXMLText(sParams, "chkSubGroups")))
					sClauseAdd = $"CustomerGroup={dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroupTree)}";
				else
				{
					sCode = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", $"CustomerGroupName={dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroupTree)}");

					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCode))
						sClauseAdd = $"CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE {dorrador.Sys.Data.Extensions.gs2Sql(sCode + "%")})";
					else
						sClauseAdd = $"CustomerGroup={dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroupTree)}";
				}
			}

			// The CombinationsMark filter applies only to the historic detail source, and not to
			// the budget or compare-period queries.
			if (bHistoricGroups && !bBudgetOnly && !bComparePeriods) sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "s.CombinationsMark in (0,1)");

			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sClauseAdd))
			{
				string sTablePrefix = "c.";
				// The group condition uses the group stored on s only for historic groups outside
				// budget and compare queries; otherwise it uses the customer's current group on c.
				if (!bBudgetOnly & bHistoricGroups && !bComparePeriods) sTablePrefix = "s.";
				if (bComparePeriods & bBody) sClauseAdd = $"({sTablePrefix}{sClauseAdd} OR c.{sClauseAdd})"; else sClauseAdd = $"{sTablePrefix}{sClauseAdd}";
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sClauseAdd);
			}

			// Compare body and count queries outer-join s and b, so each period and division
			// condition also accepts NULL on that side. Without this, customers with rows on only
			// one side would be filtered out.
			if (bComparePeriods & bBody)
			{
				sXMLClause = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
				sClauseAdd = gsBuildClauseFromXML(sXMLClause, sParams);
				// The third argument adds the condition only when a period bound was given, so an
				// empty range adds nothing.
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, $"(({sClauseAdd}) OR s.SalesPeriod IS NULL)", dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sClauseAdd));
				sXMLClause = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
				sClauseAdd = gsBuildClauseFromXML(sXMLClause, sParams);
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, $"(({sClauseAdd}) OR b.SalesPeriod IS NULL)", dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sClauseAdd));

				// Unless all divisions are requested, both sides are limited to the client's
				// division, or to a NULL division for a missing side.
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(gsGetXMLText(sParams, "chkAllDivisions")))
				{
					sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr +
																" OR s.DivisionNr IS NULL)");
					sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr +
																" OR b.DivisionNr IS NULL)");
				}
			}
			else
			{
				// Footer and non-comparison queries link s to c and a here. The non-comparison
				// body lists s without a join condition and depends on this link.
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "(s.CustomerID=c.CustomerID AND c.AddressID=a.AddressID)");
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, gsBuildClauseFromXML(
									 bComparePeriods ?
										"cboComparePeriodFrom:SalesPeriod>=$1;" +
										"cboComparePeriodTo:SalesPeriod<=$1"
										:
										"cboPeriodFrom:SalesPeriod>=$1;" +
										"cboPeriodTo:SalesPeriod<=$1"

									, sParams));

				// Unless all divisions are requested, only rows of the client's current division
				// count.
				if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(gsGetXMLText(sParams, "chkAllDivisions")))
					sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
			}

			// The attribute filter from the parameters is rewritten to the c alias and ANDed on.
			sClauseAdd = gsGetXMLText(sParams, "AttributeClause");

			sClauseAdd = Replace(sClauseAdd, "tdCustomers.", "c.", true);

			sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sClauseAdd);

			// Entity permission clauses for customers and addresses are rewritten to the c and a
			// aliases and ANDed, so every query is restricted to permitted records.
			string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPermClause))
			{
				sPermClause = Replace(sPermClause, "tdCustomers.", "c.", false);
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sPermClause);
			}

			sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");
			if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPermClause))
			{
				sPermClause = Replace(sPermClause, "tdAddresses.", "a.", false);
				sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sPermClause);
			}

			DynamicObject oTag;
			oTag = new DynamicObject();

			oTag.set_Prop("Params", sParams);
			oTag.set_Prop("Clause", sClause);

			string sReport;

			sReport = gsGetXMLText(sParams, "Report");
			// "ReportClause" handlers may replace the clause, and the value left in the tag is
			// returned.
			gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", oTag);
			sClause = oTag.get_sProp("Clause");

			return sClause;
		}

		/// <summary>
		/// Returns an empty string when the selected currency is the internal unit for the current
		/// period. Otherwise it returns " * " plus the conversion factor, which callers append
		/// after each SUM; for example, a factor m gives CONVERT(Money,SUM(Turnover) * m).
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			string sCurr;
			string sCurrUnit;
			int lPeriod;

			sCurr = gsGetXMLText(sParams, "cboCurrency");
			lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;

			sCurrUnit = gsCurrUnitInternal(oClientInfo, lPeriod);

			if (sCurr == sCurrUnit)
				return "";
			else
				return " * " + Str(gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrUnit, 0.0, sCurr, 0.0));
		}

		/// <summary>
		/// Mode "1" returns cData as a percentage of cDataComp, and mode "2" the percent change;
		/// for example, 90 against 60 gives 150 or 50. Any other mode, and a zero cDataComp
		/// (decimal division throws DivideByZeroException, which is caught), gives 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try
			{
				switch (sCompareMode)
				{
					case "1":
						return (cData * 100) / cDataComp;
					case "2":
						return ((cData - cDataComp) * 100) / cDataComp;
					default:
						break;
				}
			}
			catch { }
			return 0;

		}

		/// <summary>
		/// True when the SingleQuantities property is non-zero; this controls whether quantity
		/// totals appear in the footer.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") != 0)
				return true;
			return false;
		}

		/// <summary>
		/// Reads the same property as mbQuantity. When it is zero, the quantity columns get the
		/// permission column style; otherwise they get a fixed style value.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName='SingleQuantities'") == 0)
				return (int)wfEnumStyles.wfcRptStylePermColumn;
			return 1024;
		}
	}
}
