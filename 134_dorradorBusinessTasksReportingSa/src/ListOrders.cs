/*
 * Builds a paged list of sales contracts with their orders. When chkShowOrderPos is set, it lists
 * the order lines of those contracts instead. The report parameters arrive as XML text.
 * msGetFields, msGetTables, msGetClause, msGetGroup and msGetOrder each branch on the same
 * parameters and together form one query, which both glGetRptPageCount and grsGetRptBody run, so
 * the page count and the page rows come from the same rows. goGetRptHeader lays out columns in the
 * order of the query's visible fields. grsGetRptBody then fills the interval name and, on request,
 * appends nested combination text that msGetCombinationsText builds recursively.
 */
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
    public class ListOrders : wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// The title follows the same chkShowActive test as msGetClause: an empty value selects
		/// inactive contracts (soc.Active = 0), so the caption says "inaktive".
		/// </summary>
		public string gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowActive").bIsNullOrEmpty()) {
				return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Vertragsbelegliste (inaktive)");
			} else {
				return Sys.Main.Dictionary.gsTranslate(oClientInfo, "Vertragsbelegliste (aktiv)");
			}
		}
		
		/// <summary>
		/// Only the group title is answered; every other info string is empty.
		/// </summary>
		public string gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle) {
				string sInfoString = "$EntityContracts$";
				// RptGroupValue carries the contract id, which the position field list of
				// msGetFields aliases from soc.ContractID. A non-numeric value goes through glCInt
				// before it reaches the filter.
				int lContractID = Sys.Tools.DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
				Sys.Data.Recordset oContractRS = Sys.Data.DataMethods.grsGetDBRecordset
				(oClientInfo, "soc.ContractNumber, soc.ContractDesc, c.CustomerNumber", "tdSalesOrderContracts soc INNER JOIN tdCustomers c ON soc.CustomerID=c.CustomerID ", "ContractID=" + lContractID, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				// If no contract matches, the title is just the "$EntityContracts$" prefix.
				// Otherwise number, description and customer number are appended, separated by ";
				// ".
				if (!oContractRS.EOF) {
					sInfoString = sInfoString + oContractRS[0].sValue + "; " + oContractRS[1].sValue + "; " + oContractRS[2].sValue;
				}
				return sInfoString;
			} else {
				return "";
			}
		}

		public wfIRptInterface.clsRptHeader goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
			// Zero leaves the revenue columns in their default style; they are hidden only when
			// the user lacks the SalesRevenue task permission.
			wfIRptInterface.PublicEnums.wfEnumStyles lRightsRevenues = 0;
			if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue")) {
				lRightsRevenues = wfIRptInterface.PublicEnums.wfEnumStyles.wfStyleHidden;
			}

			// Header and field list branch on the same flag. Each of the 16 summary columns and 14
			// position columns matches, in order, a field of msGetFields that is not aliased as
			// Entity…, RptGroupValue or hidden…. Adding a field means adding a column at the same
			// spot.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos").bIsNullOrEmpty())
			{
				oHeader.gAddItem("50", "VertragsNr");
				oHeader.gAddItem("180", "Beschreibung");
				oHeader.gAddItem("50", "KundenNr");
				oHeader.gAddItem("*", "Kurzbezeichnung");
				oHeader.gAddItem("50", "BelegNr");
				oHeader.gAddItem("30", "WKZ");
				oHeader.gAddItem("50", "Netto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("50", "Steuer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("50", "Brutto", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				// Both revenue columns take the permission style, so gross profit and its
				// percentage are hidden together.
				oHeader.gAddItem("50", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)lRightsRevenues);
				oHeader.gAddItem("80", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)lRightsRevenues);
				oHeader.gAddItem("50", "Beginn");
				oHeader.gAddItem("50", "Ende");
				oHeader.gAddItem("50", "Bezug");
				oHeader.gAddItem("50", "Vertreter", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
				oHeader.gAddItem("50", "Vertriebsbetreuer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			}
			else
			{
				oHeader.gAddItem("30", "PosNr");
				oHeader.gAddItem("50", "ArtikelNr");
				oHeader.gAddItem("*", "Bezeichnung");
				oHeader.gAddItem("150", "Bezeichnung2");
				oHeader.gAddItem("30", "ME");
				oHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("30", "WKZ");
				oHeader.gAddItem("50", "Einzelpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("30", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("50", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("50", "Gesamtpreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight);
				oHeader.gAddItem("50", "Roherlös", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)lRightsRevenues);
				oHeader.gAddItem("80", "Roherlös %", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", (int)lRightsRevenues);
				oHeader.gAddItem("50", "Bezug");
			}

			// Descriptions are German dictionary keys and are translated once, after all columns
			// are added.
			oHeader.gbTranslateDescriptions(oClientInfo);

			return oHeader;
		}

		public Sys.Data.Recordset grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
		{
			// The page size is read again here and in glGetRptPageCount; both must use the same
			// setting for page numbers to line up.
			int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			Sys.Data.Recordset oRS = Sys.Data.DataMethods.grsGetDBRecordsetPage
			(
				oClientInfo, lPage, lPageSize, msGetFields(oClientInfo, sParams), msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams),
				msGetGroup(oClientInfo, sParams), msGetOrder(oClientInfo, sParams), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData
			);

			while (!oRS.EOF)
			{
				// The SQL returns TermDesc as an empty string. Here it is replaced by the
				// translated name of soc.PositionType, where 0 is day up to 5 is year. Any other
				// value leaves it empty.
				switch (oRS["hiddenIntervallType"].lValue)
				{
					case 0:
					oRS["TermDesc"].Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Tag");
					break;
					case 1:
					oRS["TermDesc"].Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Woche");
					break;
					case 2:
					oRS["TermDesc"].Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Monat");
					break;
					case 3:
					oRS["TermDesc"].Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Quartal");
					break;
					case 4:
					oRS["TermDesc"].Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Halbjahr");
					break;
					case 5:
					oRS["TermDesc"].Value = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Jahr");
					break;
				}

				oRS.MoveNext();
			}

			// This needs a second pass over the page, so the recordset is rewound first. The first
			// loop has already left it at EOF.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowCombinations").bIsNotNullOrEmpty())
			{
				oRS.MoveFirst();
				while (!oRS.EOF)
				{
					// HiddenComb, HIDDENPosID and Name1 are columns of the position field list.
					// For a marked line, the full combination tree of that order line, starting at
					// top level with no indent, is appended under the product name, separated by
					// an HTML line break.
					if (oRS["HiddenComb"].lValue == 1) oRS["Name1"].Value = oRS["Name1"].sValue + "<BR>" + msGetCombinationsText(oClientInfo, oRS["HIDDENPosID"].lValue, 0, 0);
					oRS.MoveNext();
				}
			}

			return oRS;
		}
		
		public wfIRptInterface.clsRptFooter goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		
		public int glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lRecords = 0;
			int lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			Sys.Data.FastRecordset oFRS = Sys.Data.DataMethods.gfrsGetFastRecordset
			(
					oClientInfo, msGetFields(oClientInfo, sParams), msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams),
					msGetGroup(oClientInfo, sParams), msGetOrder(oClientInfo, sParams), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData
			);
			// RecordCount is read only when at least one row came back; an empty result keeps
			// lRecords at 0 and yields zero pages.
			if (!oFRS.EOF) lRecords = oFRS.RecordCount;
			if (lRecords > 0)
			{
				// Rounds up to whole pages. For example, 101 records with page size 50 give (100 /
				// 50) + 1 = 3, and exactly 100 give (99 / 50) + 1 = 2.
				return ((lRecords - 1) / lPageSize) + 1;
			}
			else
			{
				return 0;
			}
		}

		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		private string msGetFields(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos").bIsNullOrEmpty())
			{
				// Net is computed as OrderSumGross minus TaxSum. RevenuePercent divides the summed
				// line revenue by that net value; NULLIF turns a zero net into NULL, so the
				// percentage is NULL rather than an error. For example, revenue 30 on net 120
				// gives 25.
				return
				"soc.ContractID as EntityContracts, soc.ContractNumber, soc.ContractDesc, " +
				"c.CustomerID AS EntityCustomers, c.CustomerNumber, a.Matchcode, " +
				"so.OrderID as EntitySalesOrders, so.OrderNumber, so.CurrUnit, " +
				"so.OrderSumGross-so.TaxSum, so.TaxSum, so.OrderSumGross, " +
				"tdSalesOrderPos.SumRevenue," +
				"(tdSalesOrderPos.SumRevenue/NULLIF(so.OrderSumGross-so.TaxSum,0)) * 100 as RevenuePercent ," +
				"soc.StartDate, soc.EndDate, '' AS TermDesc, soc.PositionType as hiddenIntervallType, rep.RepresentativeID as EntityRepresentatives, rep.RepresentativeNumber, VAddress.Matchcode";
			}
			else
			{
				// The discount is rendered as text with a trailing " %". The total adds DiscountS
				// to PriceS with ISNULL, so a missing discount counts as 0. The percentage is
				// again NULL when InternalTurnover is 0.
				return
				"soc.ContractID as RptGroupValue, sop.PosNumber, sop.ProductID AS EntityProducts, sop.ProductNumber, sop.Name1, sop.Name2, sop.Unit, sop.Quantity, so.CurrUnit, " +
				"sop.Price, sop.PriceUnit, CONVERT(CHAR,sop.Discount) + ' %', sop.PriceS+ISNULL(sop.DiscountS,0),  sop.InternalRevenue," +
				"(sop.InternalRevenue/NULLIF(sop.InternalTurnover,0) *100) as RevenuePercent, sop.CombinationsMark as HIDDENComb, sop.OrderPosID as HIDDENPosID, '' AS TermDesc, soc.PositionType as hiddenIntervallType";
			}
		}

		private string msGetTables(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos").bIsNullOrEmpty())
			{
				// The derived table sums InternalRevenue per order, over positions of PosType 1 or
				// 2 only, so each order gets a single SumRevenue. A LEFT JOIN keeps orders that
				// have no such positions. The representative is reached through the customer, and
				// its address is joined a second time under the alias VAddress.
				return "tdSalesOrderContracts soc INNER JOIN tdSalesOrders so ON soc.OrderID = so.OrderID " +
				"INNER JOIN tdCustomers c ON soc.CustomerID = c.CustomerID " +
				"INNER JOIN tdAddresses a ON c.AddressID = a.AddressID " +
				"LEFT JOIN tdSalesOrderContractOrders soco ON soc.ContractID=soco.ContractID " +
				"LEFT JOIN tdSalesOrderTypes sot ON soco.OrderType=sot.OrderType " +
				"LEFT JOIN tdSalesOrderContractTerms soct ON soco.ContractTermID=soct.TermID " +
				"LEFT JOIN tdRepresentatives AS rep ON rep.RepresentativeID=c.Representative " +
				"LEFT JOIN tdAddresses AS VAddress ON rep.AddressID=VAddress.AddressID " +
				"LEFT JOIN (SELECT OrderID, SUM(InternalRevenue) as SumRevenue " +
				"FROM tdSalesOrderPos WHERE tdSalesOrderPos.PosType IN(1,2) " +
				"GROUP BY OrderID ) as tdSalesOrderPos ON tdSalesOrderPos.OrderID=so.OrderID ";
			}
			else
			{
				// This joins the order lines, so the result has one row per line, and the PosType
				// filter in msGetClause applies to sop.
				return "tdSalesOrderContracts soc " +
				"INNER JOIN tdSalesOrders so ON soc.OrderID = so.OrderID " +
				"INNER JOIN tdCustomers c ON soc.CustomerID = c.CustomerID " +
				"INNER JOIN tdAddresses a ON c.AddressID = a.AddressID " +
				"INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID ";
			}
		}

		private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			// Each filter is joined onto the clause with gsClauseAnd. Every "From" or "To" field
			// present in the parameters adds a >= or <= bound, and range fields left empty add
			// nothing.
			string SqlClause = "";
			string xmlClause = "";

			// Kundeneingrenzung
			xmlClause = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1'";
			SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(xmlClause, sParams));

			// Vertragseingrenzung
			xmlClause = "txtContractFromExt:soc.ContractNumber>='$1';txtContractToExt:soc.ContractNumber<='$1'";
			SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(xmlClause, sParams));

			// Belegeingrenzung
			xmlClause = "txtOrderFromExt:so.OrderNumber>='$1';txtOrderToExt:so.OrderNumber<='$1'";
			SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(xmlClause, sParams));

			// Startdatumseingrenzung
			string sStartFrom;
			string sStartTo;
			sStartFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtStartDateFrom");
			sStartTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtStartDateTo");
			// Date bounds are added only when the text parses as a date, so an invalid date is
			// dropped silently instead of failing the query. The same variables are reused for the
			// end date range below.
			if (Sys.Tools.DataTypeFunctions.IsDate(sStartFrom)) SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.StartDate >=" + Sys.Data.DataTools.gsDate2Sql(sStartFrom));
			if (Sys.Tools.DataTypeFunctions.IsDate(sStartTo)) SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.StartDate <=" + Sys.Data.DataTools.gsDate2Sql(sStartTo));

			// Enddatumseingrenzung
			sStartFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtEndDateFrom");
			sStartTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtEndDateTo");
			if (Sys.Tools.DataTypeFunctions.IsDate(sStartFrom)) SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.EndDate >=" + Sys.Data.DataTools.gsDate2Sql(sStartFrom));
			if (Sys.Tools.DataTypeFunctions.IsDate(sStartTo)) SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.EndDate <=" + Sys.Data.DataTools.gsDate2Sql(sStartTo));

			// Vertragsarteneingrenzung
			string sStrValue = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName");
			// The contract type is compared for equality after gsStr2Sql converts it to an SQL
			// string.
			if (sStrValue.bIsNotNullOrEmpty()) SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.ContractTypeName = " + Sys.Data.DataTools.gsStr2Sql(sStrValue));

			// aktive/inaktive Verträge anzeigen
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowActive").bIsNullOrEmpty())
				SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.Active = 0");
			else
				SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "soc.Active <> 0");

			// nur Positionen
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos").bIsNotNullOrEmpty()) SqlClause = Sys.Data.DataTools.gsClauseAnd(SqlClause, "(sop.PosType=1 OR sop.PosType=2)");

			// The PosType condition is added only in position mode, because the alias sop exists
			// only in that table list.
			return SqlClause;
		}

		private string msGetOrder(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
			// Sort text containing anything besides word characters, dots, whitespace and commas
			// is discarded, leaving the order empty.
			if (sOrder != null && !System.Text.RegularExpressions.Regex.IsMatch(sOrder, @"^[\w\.\s,]*$")) sOrder = "";

			// Order lines are always kept in their stored sequence within the chosen sort, or on
			// their own when no sort was chosen.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkShowOrderPos").bIsNotNullOrEmpty()) sOrder = (sOrder.Trim().bIsNotNullOrEmpty() ? sOrder + "," : "") + "sop.PosIndex";

			// In position mode, a chosen sort such as "so.OrderNumber" becomes
			// "so.OrderNumber,sop.PosIndex", and no sort becomes "sop.PosIndex".
			return sOrder;
		}

		private string msGetGroup(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			// No grouping is applied; the empty string is passed on as the group argument.
			return "";
		}

		/// <summary>
		/// Builds HTML for the combination parts of one order line. It starts at lParentID 0 for
		/// the top level. Each part is a line of quantity, unit, product number and name. Each
		/// nesting level adds three non-breaking spaces, so indent 2 gives six.
		/// </summary>
		private string msGetCombinationsText(Sys.Data.ClientInfo oClientInfo, int lOrderPosID, int lParentID, int lIndent)
		{
			string sText = "";
			Sys.Data.Recordset oCombRS;
			for (int lCount = 1; lCount <= lIndent * 3; lCount++) sText = sText + "&nbsp;";
			sText = sText + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bestehend aus je:") + "<BR>";
			// Only parts whose ParentID equals lParentID are read, ordered by PosIndex, so each
			// call lists one level of the tree.
			oCombRS = Sys.Data.DataMethods.grsGetDBRecordset
			(
				oClientInfo, "pos.Name1, pos.Quantity, pos.Unit, p.ProductNumber, pos.OrderPosCombID, pos.CombinationsMark",
				"tdSalesOrderPosCombinations pos INNER JOIN tdProducts p ON pos.ProductID=p.ProductID", 
				"pos.OrderPosID=" + lOrderPosID + " AND pos.ParentID=" + lParentID,
				"", "PosIndex", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData
			);
			while (!oCombRS.EOF)
			{
				for (int lCount = 1; lCount <= lIndent * 3; lCount++) sText = sText + "&nbsp;";
				sText = sText + oCombRS["Quantity"].sValue + " " + oCombRS["Unit"].sValue + " " + oCombRS["ProductNumber"].sValue + " " + oCombRS["Name1"].sValue + "<BR>";
				// A nonzero CombinationsMark means the part has parts of its own. Their text is
				// inserted right after the part's line, one level deeper, with the part's
				// OrderPosCombID as the new parent. The recursion stops at parts with no marked
				// children.
				if (oCombRS["CombinationsMark"].lValue != 0) sText = sText + msGetCombinationsText(oClientInfo, lOrderPosID, oCombRS["OrderPosCombID"].lValue, lIndent + 1);
				oCombRS.MoveNext();
			}

			return sText;
		}
	}
}
