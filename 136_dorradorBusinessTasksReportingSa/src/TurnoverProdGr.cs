/*
 * Builds a sales report of quantity, turnover and gross revenue per product group, optionally set
 * against a comparison period of actual sales or of budget figures. Every public member gets the
 * same XML parameter string and reads its options from it: periods, compare values, compare mode,
 * currency, order, filters and report name. The class has no fields, so nothing is kept between
 * calls. Body, page count and footer build SQL text whose WHERE part comes from msGetClause, and
 * they scale amounts with the text from msGetCurrencyMultiplier. Each step raises an event
 * carrying a DynamicObject; for the query, clause, info string and group footer, the code reads
 * the handler's value back and uses it.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

using Xml = dorrador.Sys.Xml;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesStat
{
	/// <summary>
	/// Implements the report interface: caption, info string, header, body page, footer, page count
	/// and group footer, all driven by the XML parameters.
	/// </summary>
	public class TurnoverProdGr : wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// The caption is the translated report title followed by the main period range. A second
		/// line, started with &lt;BR&gt;, is added only when cboCompareValues is not "0". It then
		/// ends with the currency in parentheses.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			string sReturn = Dictionary.gsTranslate(oClientInfo, "Artikelgruppenumsätze");
			string sPeriodFrom = Xml.XmlFunctions.gsGetXMLText(sParams, "cboPeriodFrom", "");
			string sPeriodTo = Xml.XmlFunctions.gsGetXMLText(sParams, "cboPeriodTo", "");
			// "0" means no comparison, "1" compares with actual figures and any other value is
			// captioned as a comparison with planned figures.
			string sCompareValues = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sReturn += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
			if (sCompareValues != "0")
			{
				// The compare period overwrites the main period variables, which are no longer
				// needed once the first caption part is built.
				sPeriodFrom = Xml.XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodFrom", "");
				sPeriodTo = Xml.XmlFunctions.gsGetXMLText(sParams, "cboComparePeriodTo", "");
				sReturn += "<BR>";
				if (sCompareValues == "1")
					sReturn += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Istwerten");
				else
					sReturn += " " + Dictionary.gsTranslate(oClientInfo, "im Vergleich zu Planwerten");
				sReturn += Period.gsGetPeriodsCaption(oClientInfo, DataTypeFunctions.glCInt(sPeriodFrom), DataTypeFunctions.glCInt(sPeriodTo));
			}
			string sCurrency = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// Rate information is looked up for the client's current period rather than for the
			// report periods. It is only shown when it is non-empty.
			string sRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
			sReturn += " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sRateInfo.bIsNotNullOrEmpty())
				sReturn += " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sRateInfo;
			sReturn += " )";
			return sReturn;
		}

		/// <summary>
		/// The info string comes only from handlers of the GetInfoString event. If no handler fills
		/// the "InfoString" property, an empty string is returned.
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			DynamicObject dynFunctionInfo = new DynamicObject();
			dynFunctionInfo.set_Prop("Params", sParams);
			dynFunctionInfo.set_Prop("InfoString", "");
			dynFunctionInfo.set_Prop("Type", "");
			string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetInfoString", sReport, "", dynFunctionInfo);
			return dynFunctionInfo.get_sProp("InfoString", "");
		}

		/// <summary>
		/// The header columns depend on cboCompareValues. "0" gives six plain columns. "1" and "2"
		/// pair every figure with its comparison value. A "%" column follows each pair only when
		/// cboCompareMode is not "0".
		/// </summary>
		public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oHeader;
			bool bCompareMode;
			wfIRptInterface.PublicEnums.wfEnumStyles mnTurnoverStyle = 0;
			wfIRptInterface.PublicEnums.wfEnumStyles mnRevenueStyle = 0;

			// Any compare mode other than "0" adds the "%" columns; the body computes them only
			// for modes "1" and "2".
			bCompareMode = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0") != "0";
			// Without the SalesRevenue task permission, both revenue columns get the weCompare
			// style; with it they keep style 0.
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "") == false)
			{
				mnTurnoverStyle = wfIRptInterface.PublicEnums.wfEnumStyles.weCompare;
				mnRevenueStyle = wfIRptInterface.PublicEnums.wfEnumStyles.weCompare;
			}

			oHeader = new wfIRptInterface.clsRptHeader();
			switch (Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0"))
			{
				case "0":
					oHeader.gAddItem("100", "Artikelgruppe", wfIRptInterface.PublicEnums.wfEnumAligns.weLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.weLeft);
					// The quantity style comes from the SingleQuantities general property: 0x08
					// when that property is 0, otherwise 0.
					oHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					oHeader.gAddItem("100", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					oHeader.gAddItem("100", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnRevenueStyle));
					break;
				case "1":
					oHeader.gAddItem("70", "ArtikelGr", wfIRptInterface.PublicEnums.wfEnumAligns.weLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.weLeft);
					oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Vergl.Menge", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					if (bCompareMode) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					oHeader.gAddItem("70", "Vergl.Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					if (bCompareMode) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					oHeader.gAddItem("70", "Vergl.Erlös", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					if (bCompareMode) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					oHeader.gAddItem("70", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnRevenueStyle));
					oHeader.gAddItem("90", "Vergl.Erlös %", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnRevenueStyle));
					break;
				// Budget comparison uses the same layout as case "1", with plan captions for the
				// comparison columns.
				case "2":
					oHeader.gAddItem("70", "ArtikelGr", wfIRptInterface.PublicEnums.wfEnumAligns.weLeft);
					oHeader.gAddItem("*", "Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.weLeft);
					oHeader.gAddItem("70", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Planmenge", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					if (bCompareMode) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", this.mnQuantityStyle(oClientInfo));
					oHeader.gAddItem("70", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					oHeader.gAddItem("70", "Planumsatz", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					if (bCompareMode) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.weRight);
					oHeader.gAddItem("70", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					oHeader.gAddItem("70", "Planerlös", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					if (bCompareMode) oHeader.gAddItem("60", "%", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnTurnoverStyle));
					oHeader.gAddItem("70", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnRevenueStyle));
					oHeader.gAddItem("90", "Vergl.Erlös %", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "", (int)(mnRevenueStyle));
					break;
			}
			// Handlers of GetReportHeader receive the header object itself. The translation below
			// runs afterwards, so it covers the header as it stands once the handlers have run.
			DynamicObject dynFunctionInfo = new DynamicObject();
			dynFunctionInfo.set_Prop("Params", sParams);
			dynFunctionInfo.set_Prop("Header", oHeader);
			string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportHeader", sReport, "", dynFunctionInfo);
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}

		/// <summary>
		/// Returns one page of the grouped report rows. The SQL is built from the compare settings,
		/// passed through the GetReportBody event (whose handlers may replace it), and then read
		/// with the reporting page size.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			int lPageSize;
			string sCompareValues, sCompareMode;
			string sQry = "";
			lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			sCompareValues = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

			string sCompareBudgetCondition;
			string sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// The order text is used verbatim in ORDER BY. Only word characters, dots, whitespace,
			// commas and square brackets are accepted. An empty value or any other character falls
			// back to p.ProductGroupName, because the pattern needs at least one character.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]+$")) sOrder = "p.ProductGroupName";
			//multiplier for converting the values to the selected currency
			string sCurrencyMultiplier = this.msGetCurrencyMultiplier(oClientInfo, sParams);

			// Placeholders of the form key:condition with $1 are filled from the named parameters.
			// These conditions go into the join's ON clause, so each side only matches rows inside
			// its own period range.
			sCompareBudgetCondition = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
			switch (sCompareValues)
			{
				// Without comparison, statistics rows are joined to product groups in the WHERE
				// clause built by msGetClause. RevenuePercent is revenue*100/turnover, and it is
				// NULL when turnover sums to 0. For example, 250 revenue on 1000 turnover gives
				// 25.
				case "0":
					sQry = "SELECT p.ProductGroupName AS EntityProductGroups, p.ProductGroupName, p.ProductGroupDesc, SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " +
						  sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CASE SUM(Turnover) WHEN 0 THEN NULL ELSE (SUM(Revenue)*100)/SUM(Turnover) END AS RevenuePercent FROM tdStatSalesProductGroups AS s, tdProductGroups AS p WHERE " +
						  this.msGetClause(oClientInfo, sParams, false, true) + " GROUP BY p.ProductGroupName, p.ProductGroupDesc ORDER BY " + sOrder;
					break;
				// Cases "1" and "2" share one query. For "2", the comparison side b is later
				// rewritten to the budget table and its budget columns.
				case "1":
				case "2":
					sQry = "SELECT p.ProductGroupName AS EntityProductGroups, p.ProductGroupName, p.ProductGroupDesc, SUM(s.Quantity) AS SumQuantity, SUM(b.Quantity) AS SumQuantityBudget,";
					// Mode "1" gives actual as a percentage of the comparison, and mode "2" gives
					// the deviation in percent. A comparison sum of 0 yields NULL instead of a
					// division error. Any other mode adds no Comp column.
					switch (sCompareMode)
					{
						case "1":
							sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE (SUM(s.Quantity)*100)/SUM(b.Quantity) END AS CompQuantity,";
							break;
						case "2":
							sQry += " CASE SUM(b.Quantity) WHEN 0 THEN NULL ELSE ((SUM(s.Quantity)-SUM(b.Quantity))*100)/SUM(b.Quantity) END AS CompQuantity,";
							break;
					}
					// The currency multiplier goes inside CONVERT after SUM. For example, a
					// multiplier text of " * 1.2" turns a turnover sum of 1000 into 1200.
					sQry += " CONVERT(Money, SUM(s.Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money, SUM(b.Turnover) " + sCurrencyMultiplier + ") AS SumTurnoverBudget,";
					switch (sCompareMode)
					{
						case "1":
							sQry += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Turnover)*100)/SUM(b.Turnover) END AS CompTurnover,";
							break;
						case "2":
							sQry += " CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE ((SUM(s.Turnover)-SUM(b.Turnover))*100)/SUM(b.Turnover) END AS CompTurnover,";
							break;
					}
					sQry += " CONVERT(Money, SUM(s.Revenue) " + sCurrencyMultiplier + ") AS SumRevenue, CONVERT(Money, SUM(b.Revenue) " + sCurrencyMultiplier + ") AS SumRevenueBudget";
					switch (sCompareMode)
					{
						case "1":
							sQry += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(b.Revenue) END AS CompRevenue";
							break;
						case "2":
							sQry += ", CASE SUM(b.Revenue) WHEN 0 THEN NULL ELSE ((SUM(s.Revenue)-SUM(b.Revenue))*100)/SUM(b.Revenue) END AS CompRevenue";
							break;
					}
					// Gross revenue percentages are computed for both sides separately, each NULL
					// when its own turnover sum is 0.
					sQry += " ,CASE SUM(s.Turnover) WHEN 0 THEN NULL ELSE (SUM(s.Revenue)*100)/SUM(s.Turnover) END AS RevenuePercent1 ";
					sQry += " ,CASE SUM(b.Turnover) WHEN 0 THEN NULL ELSE (SUM(b.Revenue)*100)/SUM(b.Turnover) END AS RevenuePercent2 ";

					// A FULL OUTER JOIN keeps groups that have rows on only one side. The join
					// matches on group, division, period and combination mark. The product group
					// join then uses whichever side is not NULL through ISNULL.
					sQry += " FROM tdProductGroups as p INNER JOIN (tdStatSalesProductGroups AS s FULL OUTER JOIN tdStatSalesProductGroups AS b ON (s.ProductGroup=b.ProductGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod AND s.CombinationsMark=b.CombinationsMark";
					sQry = DataTools.gsClauseAnd(sQry, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCompareBudgetCondition, sParams)) + 
						")) ON p.ProductGroupName=ISNULL(s.ProductGroup, b.ProductGroup) WHERE " + 
						this.msGetClause(oClientInfo, sParams, true, true) + " GROUP BY p.ProductGroupName, p.ProductGroupDesc ORDER BY " + sOrder;
					break;
			}

			// The budget comparison is made by text replacement over the finished query. It
			// therefore also touches the clause and order text, and it must run after all parts
			// are appended.
			if (sCompareValues == "2")
			{
				sQry = StringFunctions.Replace(sQry, "b.Quantity", "b.QuantityBudget", true);
				sQry = StringFunctions.Replace(sQry, "b.Turnover", "b.TurnoverBudget", true);
				sQry = StringFunctions.Replace(sQry, "b.Revenue", "b.RevenueBudget", true);
				sQry = StringFunctions.Replace(sQry, "tdStatSalesProductGroups AS b", "tdBudgetSalesProductGroups AS b", true);
			};

			// Handlers of GetReportBody may replace "Qry". The query actually run is the one read
			// back from the object.
			DynamicObject dynFunctionInfo = new DynamicObject();
			dynFunctionInfo.set_Prop("Params", sParams);
			dynFunctionInfo.set_Prop("Qry", sQry);
			string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBody", sReport, "", dynFunctionInfo);
			sQry = dynFunctionInfo.get_sProp("Qry", "");

			// lPage and the configured reporting page size select which rows come back.
			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQry);

			dynFunctionInfo.set_Prop("rs", rs);
			// The recordset is handed to GetReportBodyRs handlers after it is read; the same
			// recordset object is returned.
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportBodyRs", sReport, "", dynFunctionInfo);
			return rs;
		}

		/// <summary>
		/// Builds the totals row from separate summary queries: one for the main period and, when
		/// comparing, one for the compare period. Cells are added in the same column order as the
		/// header, and some are left out depending on the quantity setting, revenue permission and
		/// column settings.
		/// </summary>
		public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			wfIRptInterface.clsRptFooter oFooter;
			Recordset rs, rsComp = null;
			string sQry, sCompareValues, sCompareMode;
			//multiplier for converting the values to the selected currency
			string sCurrencyMultiplier = this.msGetCurrencyMultiplier(oClientInfo, sParams);
			sCompareValues = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			sCompareMode = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");

			// The main totals use the non-join form of msGetClause (bBody false), restricted to
			// the main period.
			sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) " +
				sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesProductGroups AS s, tdProductGroups AS p WHERE " + this.msGetClause(oClientInfo, sParams, false, false);
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);

			switch (sCompareValues)
			{
				// Actual comparison sums the same statistics table over the compare period by
				// passing bComparePeriods true.
				case "1":
					sQry = "SELECT SUM(Quantity) AS SumQuantity, CONVERT(Money,SUM(Turnover) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(Revenue) "
						+ sCurrencyMultiplier + ") AS SumRevenue FROM tdStatSalesProductGroups AS s, tdProductGroups AS p WHERE " + this.msGetClause(oClientInfo, sParams, true, false);
					rsComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
					break;
				// Budget comparison reads the budget columns under the same result names. This
				// lets the cell code below treat both comparison kinds alike.
				case "2":
					sQry = "SELECT SUM(QuantityBudget) AS SumQuantity, CONVERT(Money,SUM(TurnoverBudget) " + sCurrencyMultiplier + ") AS SumTurnover, CONVERT(Money,SUM(RevenueBudget) "
						+ sCurrencyMultiplier + ") AS SumRevenue FROM tdBudgetSalesProductGroups AS s, tdProductGroups AS p WHERE " + this.msGetClause(oClientInfo, sParams, true, false);
					rsComp = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
					break;
			};

			oFooter = new wfIRptInterface.clsRptFooter();
			// The two leading cells line up with the group name and description columns; the
			// second holds the translated total label.
			oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
			oFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
			// Quantity cells are only added when the SingleQuantities property is non-zero. That
			// matches mnQuantityStyle, which returns style 0 only in that case.
			if (this.mbQuantity(oClientInfo))
			{
				oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
				if (sCompareValues != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(rsComp.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
					// The percentage cell uses mcCompare. It shows 0 when the comparison total is
					// 0, because the division error is caught there.
					if (sCompareMode != "0") oFooter.gAddItem(StringFunctions.Format(this.mcCompare(rs.get_Fields("SumQuantity").cValue, rsComp.get_Fields("SumQuantity").cValue, sCompareMode),
						"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
				}
			}
			oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
			if (sCompareValues != "0")
			{
				oFooter.gAddItem(StringFunctions.Format(rsComp.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
				if (sCompareMode != "0") oFooter.gAddItem(StringFunctions.Format(this.mcCompare(rs.get_Fields("SumTurnover").cValue, rsComp.get_Fields("SumTurnover").cValue, sCompareMode),
					"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
			}
			// Revenue cells and revenue percentages only appear when the user holds the
			// SalesRevenue task permission.
			if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue", "") == true)
			{
				oFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
				if (sCompareValues != "0")
				{
					oFooter.gAddItem(StringFunctions.Format(rsComp.get_Fields("SumRevenue").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
					if (sCompareMode != "0") oFooter.gAddItem(StringFunctions.Format(this.mcCompare(rs.get_Fields("SumRevenue").cValue, rsComp.get_Fields("SumRevenue").cValue, sCompareMode),
						"#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");

					// Each percentage cell can be hidden by a column setting of this report, which
					// defaults to shown. A turnover total of 0 leaves the cell blank. For example,
					// 250 revenue on 1000 turnover gives 25.00.
					if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverProductGroups", "Roherlös %", true))
					{
						if (rs.get_Item("SumTurnover").cValue != 0)
							oFooter.gAddItem(StringFunctions.Format((rs.get_Item("SumRevenue").cValue * new decimal(100)) /
								rs.get_Item("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
						else
							oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
					}
					// The comparison percentage is computed the same way from the comparison
					// totals.
					if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverProductGroups", "Vergl.Erlös %", true))
					{
						if (rsComp.get_Item("SumTurnover").cValue != 0)
							oFooter.gAddItem(StringFunctions.Format((rsComp.get_Item("SumRevenue").cValue * new decimal(100)) /
								rsComp.get_Item("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
						else
							oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
					}
				}
				else if (wfIRptInterface.ReportingTools.gbSettingShowCol(oClientInfo, "SalesTurnoverProductGroups", "Roherlös %", true))
				{
					if (rs.get_Item("SumTurnover").cValue != 0)
						oFooter.gAddItem(StringFunctions.Format((rs.get_Item("SumRevenue").cValue * new decimal(100)) /
							rs.get_Item("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
					else
						oFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.weRight, "");
				}
			}

			string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
			DynamicObject dynFunctionInfo = new DynamicObject();
			dynFunctionInfo.set_Prop("Params", sParams);
			dynFunctionInfo.set_Prop("Footer", oFooter);
			// "Qry" carries the last query built, which is the comparison query when one was run.
			// The footer object itself is what handlers can change.
			dynFunctionInfo.set_Prop("Qry", sQry);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportFooter", sReport, "", dynFunctionInfo);

			return oFooter;
		}

		/// <summary>
		/// Counts the distinct product groups that the body query would return, using the same FROM
		/// and WHERE shape, and turns the count into pages. For example, 45 groups with a page size
		/// of 20 give (45-1)/20+1 = 3 pages, and 0 groups give 0.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lCount;
			string sQry = "";
			string sCompareValues = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCompareValues", "0");
			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string sCondition = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1;cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
			switch (sCompareValues)
			{
				case "0":
					sQry = "SELECT COUNT(DISTINCT p.ProductGroupName) FROM tdStatSalesProductGroups AS s, tdProductGroups AS p WHERE " + this.msGetClause(oClientInfo, sParams, false, true);
					break;
				case "1":
					sQry = "SELECT COUNT(DISTINCT p.ProductGroupName) FROM tdProductGroups as p INNER JOIN (tdStatSalesProductGroups AS s FULL OUTER JOIN tdStatSalesProductGroups AS b ON (s.ProductGroup=b.ProductGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod AND s.CombinationsMark=b.CombinationsMark";
					sQry = DataTools.gsClauseAnd(sQry, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCondition, sParams)) + ")) ON p.ProductGroupName=ISNULL(s.ProductGroup, b.ProductGroup) WHERE " + this.msGetClause(oClientInfo, sParams, true, true);
					break;
				case "2":
					// Here the budget table is named directly instead of being replaced
					// afterwards, as the body query does.
					sQry = "SELECT COUNT(DISTINCT p.ProductGroupName) FROM tdProductGroups as p INNER JOIN (tdStatSalesProductGroups AS s FULL OUTER JOIN tdBudgetSalesProductGroups AS b ON (s.ProductGroup=b.ProductGroup AND s.DivisionNr=b.DivisionNr AND s.SalesPeriod=b.SalesPeriod AND s.CombinationsMark=b.CombinationsMark";
					sQry = DataTools.gsClauseAnd(sQry, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sCondition, sParams)) + ")) ON p.ProductGroupName=ISNULL(s.ProductGroup, b.ProductGroup) WHERE " + this.msGetClause(oClientInfo, sParams, true, true);
					break;
			}
			Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sQry);
			lCount = rs.get_Fields(0).lValue;
			rs.Close();
			if (lCount > 0) return (lCount - 1) / lPageSize + 1; else return 0;
		}

		/// <summary>
		/// No group footer is built here. The result is whatever a GetReportGroupFooter handler
		/// stores in "Footer", and it is null when no handler sets one.
		/// </summary>
		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			wfIRptInterface.clsRptFooter oFooter = null;
			string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
			DynamicObject dynFunctionInfo = new DynamicObject();
			dynFunctionInfo.set_Prop("Params", sParams);
			dynFunctionInfo.set_Prop("Footer", oFooter);
			dynFunctionInfo.set_Prop("GroupValue", vntGroupValue);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "GetReportGroupFooter", sReport, "", dynFunctionInfo);
			oFooter = (wfIRptInterface.clsRptFooter)dynFunctionInfo.get_oProp("Footer", null);
			return oFooter;
		}

		/// <summary>
		/// Liefert die SQL-Bedingung zurueck
		/// </summary>
		/// <param name="oClientInfo">ClientInfo-Object</param>
		/// <param name="sParams">XML-String</param>
		public string msGetClause(ClientInfo oClientInfo, string sParams, bool bComparePeriods, bool bBody)
		{
			// The clause starts from the caller's FilterClause. References to tdProductGroups are
			// rewritten to the alias p that every query here uses.
			string sClause = Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			string sFilter;
			string sFilterField;
			string sFilterValue;
			string sFilterValue2;
			string sProductGroup;
			string sProductGroupTree;
			sClause = StringFunctions.Replace(sClause, "tdProductGroups.", "p.", true);
			sProductGroup = Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			// A selected product group filters either on that group alone or, with chkSubGroups
			// set, on every group whose ProductGroupTree starts with the selected group's tree
			// value. If no tree value is found, the filter falls back to the exact group.
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				if (Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
					sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroupName=" + sProductGroup.gs2Sql());
				else
				{
					sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups",
						"ProductGroupName=" + sProductGroup.gs2Sql());
					if (sProductGroupTree.bIsNotNullOrEmpty())
						sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroupName IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
					else
						sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroupName=" + sProductGroup.gs2Sql());
				}
			}
			// The join form serves body and page count queries in compare mode. Each condition
			// also accepts NULL on its side, so groups present on only one side of the FULL OUTER
			// JOIN survive the WHERE clause.
			if (bComparePeriods && bBody)
			{
				sFilter = "cboPeriodFrom:s.SalesPeriod>=$1;cboPeriodTo:s.SalesPeriod<=$1";
				sFilterField = Xml.XmlFunctions.gsBuildClauseFromXML(sFilter, sParams);
				// The third argument passes whether any period bound was given for this side.
				sClause = DataTools.gsClauseAnd(sClause, "((" + sFilterField + ") OR s.SalesPeriod IS NULL)", sFilterField.bIsNotNullOrEmpty());
				sFilter = "cboComparePeriodFrom:b.SalesPeriod>=$1;cboComparePeriodTo:b.SalesPeriod<=$1";
				sFilterField = Xml.XmlFunctions.gsBuildClauseFromXML(sFilter, sParams);
				sClause = DataTools.gsClauseAnd(sClause, "((" + sFilterField + ") OR b.SalesPeriod IS NULL)", sFilterField.bIsNotNullOrEmpty());
				// Unless chkAllDivisions is set, both sides are limited to the client's division.
				if (Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "(s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR s.DivisionNr IS NULL)");
					sClause = DataTools.gsClauseAnd(sClause, "(b.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " OR b.DivisionNr IS NULL)");
				}
				// Without chkSplitSets, combination marks 0 and 1 are kept; with it, marks 0 and 2
				// are kept.
				if (Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
				{
					sClause = DataTools.gsClauseAnd(sClause, "(s.CombinationsMark=0 OR s.CombinationsMark=1 OR s.CombinationsMark IS NULL)");
					sClause = DataTools.gsClauseAnd(sClause, "(b.CombinationsMark=0 OR b.CombinationsMark=1 OR b.CombinationsMark IS NULL)");
				}
				else
				{
					sClause = DataTools.gsClauseAnd(sClause, "(s.CombinationsMark=0 OR s.CombinationsMark=2 OR s.CombinationsMark IS NULL)");
					sClause = DataTools.gsClauseAnd(sClause, "(b.CombinationsMark=0 OR b.CombinationsMark=2 OR b.CombinationsMark IS NULL)");
				}
			}
			else
			{
				// The non-join form links statistics rows to p in the WHERE clause.
				// bComparePeriods picks which period pair filters the unaliased SalesPeriod
				// column, which the footer uses to sum the compare period from either table.
				sClause = DataTools.gsClauseAnd(sClause, "(s.ProductGroup=p.ProductGroupName)");
				if (bComparePeriods)
					sFilter = "cboComparePeriodFrom:SalesPeriod>=$1;cboComparePeriodTo:SalesPeriod<=$1";
				else
					sFilter = "cboPeriodFrom:SalesPeriod>=$1;cboPeriodTo:SalesPeriod<=$1";
				sClause = DataTools.gsClauseAnd(sClause, dorrador.Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sFilter, sParams));
				if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
					sClause = DataTools.gsClauseAnd(sClause, "s.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
				if (dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSplitSets", "").bIsNullOrEmpty())
					sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=1)");
				else
					sClause = DataTools.gsClauseAnd(sClause, "(CombinationsMark=0 OR CombinationsMark=2)");
			}
			// Handlers of ReportClause may replace the whole clause; the value read back is what
			// gets returned.
			DynamicObject dynFunctionInfo = new DynamicObject();
			dynFunctionInfo.set_Prop("Params", sParams);
			dynFunctionInfo.set_Prop("Clause", sClause);
			string sReport = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReport, "", dynFunctionInfo);
			sClause = dynFunctionInfo.get_sProp("Clause", "");
			return sClause;
		}

		/// <summary>
		/// The Dropdown Fields in this Task are not linked to DDcurrency
		/// so the currency Multiplier will be returned even if the Values have already been converted to a different currency
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
			// Returns the SQL text appended after a SUM to convert amounts from the internal
			// currency to the selected one. It is an empty string when they are the same. Both the
			// internal unit and the rate are taken for the client's current period.
			string sCurrency = Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			string sCurrencyUnit;
			int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			//currency unit stored in DB
			sCurrencyUnit = Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);
			//return "" if no multiplication is necessary
			if (sCurrency == sCurrencyUnit)
				return "";
			else
			{
				return " * " + DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrencyUnit, 0, sCurrency, 0));
			}
		}

		/// <summary>
		/// Mode "1" gives cData as a percentage of cDataComp. Mode "2" gives the deviation: cData
		/// 150 and cDataComp 120 give 125 and 25 respectively. Division by zero is caught, and that
		/// or any other mode returns 0.
		/// </summary>
		private decimal mcCompare(decimal cData, decimal cDataComp, string sCompareMode)
		{
			try
			{
				switch (sCompareMode)
				{
					case "1":
						return (cData * new decimal(100)) / cDataComp;
					case "2":
						return ((cData - cDataComp) * new decimal(100)) / cDataComp;
				}
			}
			catch { }
			return decimal.Zero;
		}

		/// <summary>
		/// True when the SingleQuantities general property is non-zero (default 0), which controls
		/// whether footer quantity cells are added.
		/// </summary>
		private bool mbQuantity(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties",
				"PropertyName='SingleQuantities'", 0) != 0) return true; else return false;
		}

		/// <summary>
		/// Reads the same property as mbQuantity and returns header style 0x08 when it is 0,
		/// otherwise 0.
		/// </summary>
		private int mnQuantityStyle(ClientInfo oClientInfo)
		{
			if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdGeneralProperties",
				"PropertyName='SingleQuantities'", 0) == 0) return 0x08; else return 0;
		}

	}
}
