/*
 * Builds a purchase turnover report grouped by supplier: the caption, header, paged body, totals
 * footer and page count. The body sums quantity and turnover from tdStatPurchaseDetail per
 * SupplierID and joins suppliers, addresses and purchase-order positions for display and
 * filtering. msGetClause turns the XML parameters into one WHERE clause that body, footer and page
 * count all use, so all three cover the same rows. Turnover is converted into the selected
 * currency by a multiplier appended inside the SUM expression.
 */
using System;
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.PurchaseStat
{
	/// <summary>
	/// Auwertung Umsätze nach Produkten und Lieferanten Einkauf
	/// </summary>
	public class TurnoverProdSupp : wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Puts the HTML-encoded external product number in place of $1 in the translated title, or
		/// uses the all-products title, then adds the currency and rate info in brackets.
		/// </summary>
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{			
			string gsRetVal;			
			string sProductNumberExt;			

			sProductNumberExt = XmlFunctions.gsGetXMLText(sParams, "txtProductExt", "");

			if (sProductNumberExt.bIsNotNullOrEmpty())
				gsRetVal = StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo, "Umsätze Artikel $1 nach Lieferanten "), "$1", System.Net.WebUtility.HtmlEncode(sProductNumberExt), true);
			else
				gsRetVal = Dictionary.gsTranslate(oClientInfo, "Umsätze aller Artikel nach Lieferanten");

			string sCurrency;
			string sCurrRateInfo;
			sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			sCurrRateInfo = Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency);
			gsRetVal = gsRetVal + " (" + Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrRateInfo.bIsNotNullOrEmpty()) gsRetVal = gsRetVal + " - " + Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRateInfo;

			gsRetVal = gsRetVal + " )";
			return gsRetVal;
		}

		/// <summary>
		/// Liefert zusaetzliche Infos fuer Select-Fenster
		/// </summary>
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString) 
		{
			return "";
		}

    
		/// <summary>
		/// Liefert Kopfzeileninformationen
		/// </summary>
		public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams) 
		{
			wfIRptInterface.clsRptHeader oHeader;
			wfIRptInterface.clsRptHeader clsHeader;
    		
			// Five columns: supplier number, short name, order number, quantity and turnover.
			clsHeader = new wfIRptInterface.clsRptHeader();
            clsHeader.gAddItem("100", "Lieferantennummer", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
			clsHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
			clsHeader.gAddItem("100", "Bestellnummer", wfIRptInterface.PublicEnums.wfEnumAligns.eLeft);
			clsHeader.gAddItem("100", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsHeader.gAddItem("100", "Umsatz", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			oHeader = clsHeader;
			return oHeader;
		}
    
		/// <summary>
		/// Liefert Datensatz fuer Reportausgabe
		/// </summary>
		public Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage) 
		{
			Sys.Data.Recordset rsBody;
			Sys.Data.Recordset rs;				
			string sQuery;			
			int lPageSize;
            string sMultiplier;
			
			sQuery = "";
			lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);

			// Columns outside the GROUP BY go through MIN so each supplier yields one value; for a
			// supplier with several orders, the lowest order number is shown.
			sQuery = "SELECT tdStatPurchaseDetail.SupplierID AS EntitySuppliers, MIN(tdSuppliers.SupplierNumber), MIN(tdAddresses.Matchcode), MIN(tdPurchaseOrderPos.PurchaseNumber), SUM(tdStatPurchaseDetail.Quantity) AS SumQuantity, CONVERT(Money,SUM(tdStatPurchaseDetail.Turnover) " + sMultiplier + ") AS SumTurnover FROM tdStatPurchaseDetail LEFT JOIN tdSuppliers ON tdStatPurchaseDetail.SupplierID=tdSuppliers.SupplierID LEFT JOIN tdPurchaseOrderPos ON tdPurchaseOrderPos.OrderPosID= tdStatPurchaseDetail.OrderPosID LEFT JOIN tdAddresses ON tdSuppliers.AddressID=tdAddresses.AddressID  WHERE " + msGetClause(oClientInfo, sParams);
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "MIN(tdSuppliers.SupplierNumber)");
			// cboOrder goes into ORDER BY unquoted. The pattern only accepts comma-separated
			// column names, or MIN/MAX/SUM/COUNT/AVG calls on one column, each with an optional
			// ASC or DESC; anything else is replaced by the supplier-number default.
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^\s*((MIN|MAX|SUM|COUNT|AVG)\(\s*[\w\.\[\]]+\s*\)|[\w\.\[\]]+)(\s+(ASC|DESC))?(\s*,\s*((MIN|MAX|SUM|COUNT|AVG)\(\s*[\w\.\[\]]+\s*\)|[\w\.\[\]]+)(\s+(ASC|DESC))?)*\s*$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)) sOrder = "MIN(tdSuppliers.SupplierNumber)";
			// GROUP BY SupplierID yields one row per supplier, which is what glGetRptPageCount
			// counts with DISTINCT.
			sQuery = sQuery + " GROUP BY tdStatPurchaseDetail.SupplierID ORDER BY " + sOrder;
			
			rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sQuery);	
			rsBody = rs;
			return rsBody;
		}

		/// <summary>
		/// Liefert Zusatfuss fuer Selektionsbreich
		/// </summary>
		public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) 
		{
			wfIRptInterface.clsRptFooter oFooter;
			wfIRptInterface.clsRptFooter clsFooter;
			Sys.Data.Recordset rs;
			string sQuery;
			string sCompareMode;
            string sMultiplier;
            
			sCompareMode = XmlFunctions.gsGetXMLText(sParams, "cboCompareMode", "0");
            sMultiplier = msGetCurrencyMultiplier(oClientInfo, sParams);
			
			// Sums the same filtered rows without grouping and uses the same joined tables, so
			// every column referenced by msGetClause resolves here too.
			sQuery = "SELECT SUM(tdStatPurchaseDetail.Quantity) AS SumQuantity, CONVERT(Money,SUM(tdStatPurchaseDetail.Turnover) " + sMultiplier + ") AS SumTurnover FROM tdStatPurchaseDetail LEFT JOIN tdSuppliers ON tdStatPurchaseDetail.SupplierID=tdSuppliers.SupplierID LEFT JOIN tdAddresses ON tdSuppliers.AddressID=tdAddresses.AddressID LEFT JOIN tdPurchaseOrderPos ON tdPurchaseOrderPos.OrderPosID = tdStatPurchaseDetail.OrderPosID WHERE " + msGetClause(oClientInfo, sParams);
			rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, (sQuery));

			// Three leading cells span the supplier number, short name and order number columns,
			// with Gesamt in the third, so the totals line up under quantity and turnover.
			clsFooter = new wfIRptInterface.clsRptFooter();
			clsFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
            clsFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumQuantity").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);
			clsFooter.gAddItem(StringFunctions.Format(rs.get_Fields("SumTurnover").cValue, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.eRight);

			oFooter = clsFooter;
			return oFooter;
		}

		/// <summary>
		/// Berechnet die Seitenanzahl des Reports (0=unbestimmt)
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText) 
		{			
			// Counts distinct suppliers over the same joins and clause as the body; 25 suppliers
			// at page size 10 give (24 / 10) + 1 = 3 pages.
			int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lCount = DataMethods.glGetDBCount(oClientInfo, " tdStatPurchaseDetail LEFT JOIN tdSuppliers ON tdStatPurchaseDetail.SupplierID=tdSuppliers.SupplierID LEFT JOIN tdAddresses ON tdSuppliers.AddressID=tdAddresses.AddressID LEFT JOIN tdPurchaseOrderPos ON tdPurchaseOrderPos.OrderPosID = tdStatPurchaseDetail.OrderPosID", msGetClause(oClientInfo, sParams), "DISTINCT tdStatPurchaseDetail.SupplierID");

			if(lCount > 0)
				return (((lCount - 1) / lPageSize) + 1);
			else
				return 0;
		}

		/// <summary>
		/// Liefert Zusatfuss fuer Selektionsbreich pro Gruppe
		/// </summary>
		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) {
			// GroupFooter wird nicht genutzt
			return null;
		}


		/// <summary>
		/// Combines the conditions with DataTools.gsClauseAnd in this order: the FilterClause
		/// parameter, the range filters, product, division, supplier group, AttributeClause and the
		/// supplier permission clause.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sRetVal;
			string sXMLClauses;						
			string sSupplierGroup;
			string sSupplierSubGroup;
			int lProductID;

			sRetVal = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
			// Entries are parameter:condition pairs separated by semicolons, with $1 standing for
			// the parameter's value, as handed to gsBuildClauseFromXML.
			sXMLClauses = "txtSupplierFromExt:tdSuppliers.SupplierNumber>='$1';txtSupplierToExt:tdSuppliers.SupplierNumber<='$1';cboPeriodFrom:PurchasePeriod>='$1';cboPeriodTo:PurchasePeriod<='$1'";
			sRetVal = DataTools.gsClauseAnd(sRetVal, XmlFunctions.gsBuildClauseFromXML(sXMLClauses, sParams));
			
			sXMLClauses = "txtPurchaseNumberFrom:tdPurchaseOrderPos.PurchaseNumber>='$1';txtPurchaseNumberTo:tdPurchaseOrderPos.PurchaseNumber<='$1';";
			sRetVal = DataTools.gsClauseAnd(sRetVal, XmlFunctions.gsBuildClauseFromXML(sXMLClauses, sParams));
			
			lProductID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtProduct", Convert.ToString(0)));
			// The third argument controls whether the condition is added: the product filter only
			// for a non-zero ID, the division filter only when chkAllDivisions is empty.
			sRetVal = DataTools.gsClauseAnd(sRetVal, "tdStatPurchaseDetail.ProductID = " + lProductID, lProductID != 0);
			sRetVal = DataTools.gsClauseAnd(sRetVal, "tdStatPurchaseDetail.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr, XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty());

			sSupplierGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
			if (sSupplierGroup.bIsNotNullOrEmpty()) 
			{
				// Without chkSubGroups only the exact group matches.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
				{
					sRetVal =  DataTools.gsClauseAnd(sRetVal, "tdSuppliers.SupplierGroup=" + sSupplierGroup.gs2Sql());
				}
				else 
				{
					// With subgroups, the group's SupplierGroupTree value serves as a prefix, and
					// every group whose tree starts with it is included; a tree value of A1 takes
					// in A1 and A1B. When no tree value is found, the exact group is used instead.
					sSupplierSubGroup = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sSupplierGroup.gs2Sql(), "");
					if (sSupplierSubGroup.bIsNotNullOrEmpty()) 
						sRetVal = DataTools.gsClauseAnd(sRetVal, "tdSuppliers.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sSupplierSubGroup + "%").gs2Sql() + ")");
					else 
						sRetVal = DataTools.gsClauseAnd(sRetVal, "tdSuppliers.SupplierGroup=" + sSupplierGroup.gs2Sql());
				}
			}
			
			sRetVal = DataTools.gsClauseAnd(sRetVal, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));
			// When a permission clause is returned for Suppliers, it further limits the rows.
			string rigthStr = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
			if (rigthStr.bIsNotNullOrEmpty()) sRetVal = DataTools.gsClauseAnd(sRetVal, rigthStr);
			
			return sRetVal;
		}


		/// <summary>
        /// Gibt den zusaetzlichen SQL-Ausdruck zur Berechnung unterschiedlicher Waehrungen zurueck
		/// </summary>
		private string msGetCurrencyMultiplier(ClientInfo oClientInfo, string sParams)
		{
            string sCurrency;
            string sInternalCurrency;
            int period;
            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
		    period = oClientInfo.oClientProperties.lCurrentPeriod;
		    sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, period);
            if (sCurrency == sInternalCurrency) return "";
            else return " * " + Sys.Tools.DataTypeFunctions.Str(Currencies.gdCurrConvertMultiplier(oClientInfo, period, sInternalCurrency, 0, sCurrency, 0));
		}
	}
}
