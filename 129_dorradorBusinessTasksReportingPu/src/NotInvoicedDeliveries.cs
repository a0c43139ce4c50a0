/*
 * Builds a report of purchase-order positions whose pomp.State2 exceeds pomp.State3, excluding
 * positions already covered by a follow-up position of a financial order type, in one of two
 * layouts chosen by cboPrintMode: "1" gives one row per order and "2" one row per position. The
 * reporting framework calls the public interface methods, and all of them read their filters from
 * the same sParams XML. Body, footers and page count share one FROM list (msGetTables) and one
 * WHERE clause (msGetClause), so row counts, page counts and totals all cover the same positions.
 * Amounts reach the target currency in two ways: SQL expressions on InternalTurnover are scaled by
 * the text from msGetCurrencyMultiplier, and order-currency values are converted row by row
 * afterwards with each order's own rate. Header columns, body fields and footer cells are laid out
 * position by position, so a column added in one of them has to be added in the others.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
	public class NotInvoicedDeliveries : wfIRptInterface.IRptInterface
	{
		// -----------------------------------------------------------------------------------
		// Funktion:  gsGetRptCaption()
		// -----------------------------------------------------------------------------------
		public string gsGetRptCaption(ClientInfo oClientInfo, String sParams)
		{
			// The translated base title gets a currency suffix. With cboCurrency "USD" and a
			// non-empty rate text R it becomes "<title> (in USD - Kurs: R)", with the words "in"
			// and "Kurs" translated. Without a rate text it is only "<title> (in USD)".
			String sCaption = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Nicht berechnete Wareneingänge");
			// Zusatz für Währung:
			String sCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// The rate text is looked up for the client's current period, not for the booking
			// dates of the orders, and the rate part is only added when this text is not empty.
			string sCurrRate = Sys.Main.Currencies.gsCurrRateInfo(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, sCurrency, 0);
			sCaption += " (" + Sys.Main.Dictionary.gsTranslate(oClientInfo, "in") + " " + sCurrency;
			if (sCurrRate.bIsNotNullOrEmpty())
				sCaption += " - " + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Kurs") + ": " + sCurrRate;
			sCaption += ")";
			// The assembled caption, including currency and rate, is passed through translation
			// once more before it is returned.
			return Sys.Main.Dictionary.gsTranslate(oClientInfo, sCaption);
		}

        // -----------------------------------------------------------------------------------
		// Funktion:  gsGetRptInfoString()
		// -----------------------------------------------------------------------------------
		public String gsGetRptInfoString(ClientInfo oClientInfo, String sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			// Only the group-title request yields text. For every other info-string kind the
			// method returns the empty string set here.
			Recordset oGroupRecordset;
			string sSql;
			string gsRptGroupInfoString = "";

			// Infos zur gerade gedruckten Gruppe (hier rptGroupOrderID):
			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// RptGroupValue is the rptGroupOrderID column that grsGetRptBody selects in
				// grouped position mode. It goes through glCInt, so only an integer is spliced
				// into the SQL. The LEFT JOIN keeps orders that have no project, with null project
				// columns.
				sSql = "SELECT tdPurchaseOrders.BookingDate, tdPurchaseOrders.OrderTypeDesc, tdPurchaseOrders.OrderNumber, tdPurchaseOrders.SupplierNumber, tdPurchaseOrders.Matchcode, tdProjects.ProjectNumber, "
					  + " tdProjects.Matchcode AS ProjectMatchcode,  tdPurchaseOrders.ReferenceText AS ReferenceText "
					  + " FROM tdPurchaseOrders LEFT JOIN tdProjects ON (tdPurchaseOrders.ProjectID=tdProjects.ProjectID)"
					  + " WHERE OrderID=" + DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""));

				oGroupRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
				// The title starts with the "$EntityPurchaseOrders$" marker, followed by the
				// booking date and then order type description plus order number, for example "…;
				// <type> 4711".
				gsRptGroupInfoString = "$EntityPurchaseOrders$" + oGroupRecordset.get_Fields("BookingDate").sValue + "; " + oGroupRecordset.get_Fields("OrderTypeDesc").sValue + " " + oGroupRecordset.get_Fields("OrderNumber").sValue;
				// The reference text is appended after " - " only when it is non-empty.
				if(oGroupRecordset.get_Fields("ReferenceText").sValue != "")
				{
					gsRptGroupInfoString += " - " + oGroupRecordset.get_Fields("ReferenceText").sValue;
				}

				// The supplier part follows after "; " as "<number> - <matchcode>".
				gsRptGroupInfoString += "; ";
                gsRptGroupInfoString += oGroupRecordset.get_Fields("SupplierNumber").sValue + " - " + oGroupRecordset.get_Fields("Matchcode").sValue;
				// The project suffix "(Projektnr. <number>, <matchcode>)" is added only when the
				// LEFT JOIN found a project, so ProjectNumber is not DB null.
				if(!DataTypeFunctions.IsDBNull(oGroupRecordset.get_Fields("ProjectNumber").Value))
					gsRptGroupInfoString += " (" + Sys.Main.Dictionary.gsTranslate(oClientInfo, "Projektnr.") + " " + oGroupRecordset.get_Fields("ProjectNumber").sValue + ", " 
						+ oGroupRecordset.get_Item("ProjectMatchcode").sValue + ")";
			}

			return gsRptGroupInfoString;
		}

        // -----------------------------------------------------------------------------------
		// Funktion:  goGetRptHeader()
		// -----------------------------------------------------------------------------------
		public wfIRptInterface.clsRptHeader goGetRptHeader(dorrador.Sys.Data.ClientInfo oClientInfo, String sParams)
		{
			wfIRptInterface.clsRptHeader oRptHeader;
            string sRptName;
            bool blnNoGrouping;

            // The report name stored in the session cache gets a suffix for the layout: mode "1"
            // adds "NoPos" and mode "2" adds "WithPos". Any other mode leaves the name from the
            // Report parameter unchanged.
            sRptName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
            blnNoGrouping = DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));

            if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "1")
                sRptName += "NoPos";
            if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
                sRptName += "WithPos";
            oClientInfo.oSessionCache.gbSetValue("Reporting", "Settings", "Name", sRptName);
			
			// Each column order below follows the order of the visible fields selected by
			// grsGetRptBody in the same mode, and moGetRptFooters pads its cells to the same
			// count: 21 columns in mode "1", and 18 in mode "2" plus 4 when chkNoGrouping is set.
			oRptHeader = new wfIRptInterface.clsRptHeader();

			// A cboPrintMode other than "1" or "2" leaves the header without columns.
			switch (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", ""))
			{
				case "1":
                    oRptHeader.gAddItem("50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 2); //EntityPurchaseOrders
					oRptHeader.gAddItem("80", "Ihr Beleg", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); // ReferenceOrderNumber
					oRptHeader.gAddItem("50", "Projektnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); // ProjectNumber
					oRptHeader.gAddItem("50", "Projektbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); // Matchcode
					oRptHeader.gAddItem("50", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //OrderTypeInitials
					oRptHeader.gAddItem("50", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //BookingDate
					oRptHeader.gAddItem("50", "Lieferantennr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //SupplierNumber
					oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);//Matchcode
					oRptHeader.gAddItem("200", "Betreff", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //ReferenceText
                    oRptHeader.gAddItem("30", "Land", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //Country
                    oRptHeader.gAddItem("50", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //RepresentativeNumber
					oRptHeader.gAddItem("50", "Liefertermin", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //DeliveryDate
					oRptHeader.gAddItem("240", "Zahlungskondition", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //PaymentCondition
					oRptHeader.gAddItem("50", "Belegsumme", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0); //OrderSum
					oRptHeader.gAddItem("50", "<nobr>Zu Berechnen</nobr>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0); //Remainder2
                    oRptHeader.gAddItem("100", "Memotext", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //MemoText
					oRptHeader.gAddItem("100", "Belegstatus", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //StateDesc
					oRptHeader.gAddItem("70", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
					oRptHeader.gAddItem("70", "<nobr>Belegsumme Wkz</nobr>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512);
					oRptHeader.gAddItem("70", "<nobr>Zu Berechnen Wkz</nobr>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512);
					oRptHeader.gAddItem("100", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
					break;
				case "2":
                    // Without grouping there are no per-order group titles, so order number,
                    // supplier and user are shown as extra leading columns on each position row.
                    // They pair with the extra fields selected in grsGetRptBody.
                    if (blnNoGrouping)
                    {
                        oRptHeader.gAddItem("50", "Belegnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); // OrderNumber
                        oRptHeader.gAddItem("50", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); // SupplierNumber
                        oRptHeader.gAddItem("150", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //Matchcode
                        oRptHeader.gAddItem("120", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //UserName
                    }
					oRptHeader.gAddItem("50", "Artikelnr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);//EntityProducts
					oRptHeader.gAddItem("*", "Pos-Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);//ProductName
                    oRptHeader.gAddItem("200", "Pos-Bezeichnung2", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);//ProductName2
					oRptHeader.gAddItem("200", "Artikel-Kurzbez.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //Matchcode
					oRptHeader.gAddItem("200", "Artikel-Kurzbez. Zusatz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);//MatchcodeAdd
					oRptHeader.gAddItem("200", "Artikel-Bez.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); //Name1
					oRptHeader.gAddItem("200", "Artikel-Bez.(Zusatz)", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);// Name2
					oRptHeader.gAddItem("50", "Vertreternr.", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); // RepresentativeNumber
					oRptHeader.gAddItem("50", "Liefertermin", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);//DeliveryDate
					oRptHeader.gAddItem("240", "Zahlungskondition", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); // PaymentCondition
					oRptHeader.gAddItem("30", "ME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0); //Unit
					oRptHeader.gAddItem("50", "Menge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0); // Quantity
					oRptHeader.gAddItem("50", "<nobr>Menge zu Berechnen</nobr>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0); //QuantityRem2
					oRptHeader.gAddItem("50", "Wert", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0); // Turnover
					oRptHeader.gAddItem("50", "<nobr>Wert zu Berechnen</nobr>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);//TurnoverRem2
					oRptHeader.gAddItem("70", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512); // CurrUnit
					oRptHeader.gAddItem("70", "Wert Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512); //Turnover2
					oRptHeader.gAddItem("70", "<nobr>Zu Berechnen Wkz</nobr>", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512); //TurnoverRem21
					break;
			}

			// Column descriptions are translated in one pass, after all items have been added.
			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oRptHeader;
		}
        
		// ---------------------------------------------------------------------------
		// Funktion: grsGetRptBody()
		// ------------------------------------------------------------------------------
		public Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, String sParams, int lPage)
		{
			Recordset oRst;
			String sCurrUnit;
			String sCurrMultiplikator;
			int lPageSize;
			double dblCurrRate;
			bool blnPrintPos;
			decimal dblQuantityRem2;

			// This single variable receives every converted quantity through the ref argument in
			// the row loop below, so it carries a value over from one row to the next.
			dblQuantityRem2 = 0;



			//Formularfelder holen
			bool blnNoGrouping = DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));

			// This is the open quantity per position, capped at the position's base quantity. For
			// State2=10, State3=4 and BaseQuantity=5 the difference 6 exceeds 5, so the result is
			// 5. For State3=8 the result is 2. moGetRptFooters repeats the same expression, and
			// the two must stay identical for footer totals to match the rows.
			string sQuantityRem2 = "CASE WHEN (pomp.State2-pomp.State3) > pop.BaseQuantity THEN pop.BaseQuantity ELSE (pomp.State2-pomp.State3) END ";

			// The page size is the reporting page size. glGetRptPageCount uses the same setting,
			// so the page numbers passed in as lPage match the count it reports.
			lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			//Felder in Währung umrechnen:
			sCurrUnit = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// The multiplier is empty when the report currency is the internal company currency,
			// and otherwise "*<factor>". It is appended directly after SQL expressions built on
			// pop.InternalTurnover, so those amounts arrive already converted.
			sCurrMultiplikator = msGetCurrencyMultiplier(oClientInfo, sParams);
			blnPrintPos = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2";

			string sFields;
			string sFields2;
			string sFields21;
			string sGroups;
			// Position mode leaves sGroups empty, so the query returns one row per position
			// without aggregation.
			if (blnPrintPos)
			{

				sFields = "";
				if (blnNoGrouping)
				{
					// Without grouping, each position row carries its own order, supplier and user
					// columns. The user name comes from a correlated lookup on the order's user
					// initials.
					sFields += " po.OrderID AS EntityPurchaseOrders, po.OrderNumber, "
						   + " po.SupplierID as EntitySuppliers, po.SupplierNumber, "
						   + " po.Matchcode, (SELECT UserName FROM tsDatabaseUsers du WHERE du.UserInitials=po.UserName),";
				}
				else
				{
					// When grouped, the order id is selected as rptGroupOrderID.
					// gsGetRptInfoString receives that value as RptGroupValue and uses it as
					// OrderID for the group title.
					sFields += " po.OrderID as rptGroupOrderID, ";
				}
				sFields += " pop.ProductID AS EntityProducts, pop.ProductNumber, pop.Name1 AS ProductName, pop.Name2 AS ProductName2, "
					 + " prod.Matchcode, prod.MatchcodeAdd, prod.Name1, prod.Name2, "
					 + " r.RepresentativeNumber, pop.DeliveryDate, (SELECT TOP(1) tdPaymentConditions.ConditionDesc FROM tdPurchaseOrderPayments AS sopay1 LEFT JOIN tdPaymentConditions ON sopay1.PaymentCondition=tdPaymentConditions.ConditionID WHERE sopay1.OrderID=po.OrderID ORDER BY sopay1.IsDefault, sopay1.PaymentCondition) AS PaymentCondition, "
					 + " pop.Unit, pop.Quantity,";

				sFields += sQuantityRem2 + " AS QuantityRem2,";

				sFields += " po.CurrUnit AS hiddenCurrUnit, pop.Turnover,";

				// TurnoverRem2 is the open share of the internal turnover. With QuantityRem2 5,
				// InternalTurnover 200 and BaseQuantity 10 it is 5*200/10 = 100, then scaled by
				// the currency multiplier. The WHERE clause requires pop.BaseQuantity<>0, which
				// keeps this division defined.
				sFields += sQuantityRem2 + " *pop.InternalTurnover/pop.BaseQuantity"
						 + sCurrMultiplikator + " AS TurnoverRem2,";

				// The hidden* columns carry order currency, rate, booking date and base unit for
				// the conversion loop after the query.
				sFields += " po.CurrRate AS hiddenCurrRate, po.BookingDate AS hiddenBookingDate, " +
						   " pop.BaseUnit AS hiddenBaseUnit " +
						   " ,po.CurrUnit, pop.Turnover AS Turnover2,";
				// TurnoverRem21 applies the same open share to pop.Turnover without the
				// multiplier, so it stays in the order's own currency, next to po.CurrUnit and
				// Turnover2.
				sFields += sQuantityRem2 + " *pop.Turnover/pop.BaseQuantity AS TurnoverRem21";

				sGroups = "";
			}
			else
			{
				// In order mode the query aggregates per order. MemoText is cut to its first 4000
				// characters so the same expression can appear in the GROUP BY list, where it is
				// repeated at the end of sGroups.
				string sMemotext = "SUBSTRING(po.MemoText, 1, 4000)";
					// Microsoft (R) SQL Server does not allowconversion between ntext data type and nvarchar(max). (Meldung 8152, Schweregrad 16)
					// http://forums.asp.net/t/856809.aspx/1
					// http://stackoverflow.com/questions/8302480/microsoft-r-sql-server-does-not-allow-conversion-between-ntext-data-type-and-nv

				sFields = " po.OrderID AS EntityPurchaseOrders, po.OrderNumber, po.ReferenceOrderNumber, "
						+ " p.ProjectNumber, p.Matchcode, "
						+ " po.OrderTypeInitials, po.BookingDate, "
						+ " po.SupplierNumber, po.Matchcode, po.ReferenceText, po.Country, "
						+ " r.RepresentativeNumber, po.DeliveryDate, (SELECT TOP(1)  tdPaymentConditions.ConditionDesc FROM tdPurchaseOrderPayments AS sopay1 LEFT JOIN tdPaymentConditions ON sopay1.PaymentCondition=tdPaymentConditions.ConditionID WHERE sopay1.OrderID=po.OrderID ORDER BY sopay1.IsDefault, sopay1.PaymentCondition) AS PaymentCondition, po.CurrUnit AS hiddenCurrUnit, " // vntCurrUnit
						+ " po.OrderSumGross-po.TaxSum AS OrderSum, po.CurrRate AS hiddenCurrRate, po.BookingDate AS hiddenBookingDate,"
						+ " SUM(" + sQuantityRem2 + "*pop.InternalTurnover/pop.BaseQuantity)" + sCurrMultiplikator + " AS Remainder2";
				// MemoText, StateDesc, CurrUnit, OrderSum2, Remainder21 and UserName follow
				// Remainder2 in the same order as the last header columns of mode "1".
				sFields += "," + sMemotext + " as MemoText";
				sFields += ",pos.StateDesc";
				sFields += " ,po.CurrUnit, po.OrderSumGross-po.TaxSum AS OrderSum2, ";
				// Remainder21 sums the open share of pop.Turnover per order without the
				// multiplier, so it is in the order currency.
				sFields += " SUM(" + sQuantityRem2 + "*pop.Turnover/pop.BaseQuantity) AS Remainder21";
				sFields += " ,du.UserName";
				// Every non-aggregated expression selected above has to appear in this GROUP BY
				// list. A field added to sFields for mode "1" needs a matching entry here.
				sGroups = @" po.OrderNumber, po.ReferenceOrderNumber, p.ProjectNumber, " +
                         @" po.OrderTypeInitials, po.BookingDate, po.SupplierNumber, po.Matchcode, po.ReferenceText, po.Country, " +
                         @" r.RepresentativeNumber, po.DeliveryDate, " +
                         @" po.CurrUnit, po.OrderSumGross, po.CurrRate, po.BookingDate, po.OrderID, po.TaxSum, pos.StateDesc, du.UserName, p.Matchcode," + sMemotext;
			}
			// The body, the footer totals and the page count all use the same table list, so they
			// cover identical rows.
			string GetTablesofDIs;
			GetTablesofDIs = msGetTables(oClientInfo, sParams);

			//Clause
			string sRptClause;
			sRptClause = msGetClause(oClientInfo, sParams);

            string GetTablesofD = GetTablesofDIs; ;
			string Order;
			string cboOrder;
			cboOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// The sort value is used verbatim in ORDER BY, so it is reduced to the empty string
			// unless it contains only word characters, dots, whitespace, commas and square
			// brackets.
			if (!System.Text.RegularExpressions.Regex.IsMatch(cboOrder ?? "", @"^[\w\.\s,\[\]]*$")) cboOrder = "";
			Order = cboOrder;
			// Two sort names are mapped to qualified columns. DeliveryDate uses the position date
			// in position mode and the order date otherwise, matching the delivery-date filter in
			// msGetClause.
			if (Order == "SupplierNumber")
				Order = "po.SupplierNumber";
			if (Order =="DeliveryDate")
			{
				if (blnPrintPos)
					Order = "pop.DeliveryDate";
				else
					Order = "po.DeliveryDate";
			}
			// A chosen sort column optionally gets DESC, and then a comma so the tie-breakers can
			// follow.
			if (Order.bIsNotNullOrEmpty())
			{
				if (DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkOrderDesc", "")))
					Order += " DESC ";
				Order += ",";
			}
			// The tie-breakers keep the order stable across pages. For cboOrder "SupplierNumber"
			// with chkOrderDesc set, the result is "po.SupplierNumber DESC , po.OrderNumber,
			// po.OrderID", plus ", pop.PosIndex" in position mode. For "OrderNumber" only
			// po.OrderID is added after it.
			if (cboOrder == "OrderNumber")
				Order += " po.OrderID";
			else
				Order += " po.OrderNumber, po.OrderID";
			if (blnPrintPos)
				Order += ", pop.PosIndex";
			
			// Recordset holen:
 			oRst = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, GetTablesofD, sRptClause, sGroups, Order, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// alle Wkz IN Mandantenwährung umrechnen:
			while (!oRst.EOF)
			{
				// Only rows whose order currency differs from the report currency are converted,
				// using the order's stored rate and booking date. A null rate is passed as 0.
				// Position mode converts Turnover and order mode converts OrderSum, because the
				// Rem2 amounts were already scaled in SQL.
				if (oRst.get_Fields("hiddenCurrUnit").sValue != sCurrUnit)
				{
					if (DataTypeFunctions.IsDBNull(oRst.get_Fields("hiddenCurrRate").Value))
						dblCurrRate = 0;
					else
						dblCurrRate = oRst.get_Fields("hiddenCurrRate").dValue;

					if (blnPrintPos)
					{
						if (!DataTypeFunctions.IsDBNull(oRst.get_Fields("Turnover").Value))
							oRst.get_Fields("Turnover").Value = Sys.Main.Currencies.gcCurrConvert(oClientInfo, oRst.get_Fields("Turnover").cValue, oRst.get_Fields("hiddenBookingDate").dtValue, oRst.get_Fields("hiddenCurrUnit").sValue, dblCurrRate, sCurrUnit, 0, true);
					}
					else
						oRst.get_Fields("OrderSum").Value = Sys.Main.Currencies.gcCurrConvert(oClientInfo, oRst.get_Fields("OrderSum").cValue, oRst.get_Fields("hiddenBookingDate").dtValue, oRst.get_Fields("hiddenCurrUnit").sValue, dblCurrRate, sCurrUnit, 0, true);

					// Afterwards the row's hidden currency is set to the report currency, so the
					// row reads as converted.
					oRst.get_Fields("hiddenCurrUnit").Value = sCurrUnit;
				}
				//Menge 
				if (blnPrintPos)
				{
					// bei positionsweiser Ausgabe muss noch umgerechnet werden:
					if (oRst.get_Item("Unit").sValue !=
						  oRst.get_Item("hiddenBaseUnit").sValue)
					{
						// QuantityRem2 is computed from base-quantity states. When the position
						// unit differs from the base unit, it is converted to the position unit
						// and written back into the row.
						BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertToTargetUnit(oClientInfo,
							oRst.get_Item("QuantityRem2").cValue,
							oRst.get_Item("Unit").sValue,
							oRst.get_Item("EntityProducts").lValue,
							ref dblQuantityRem2);
						oRst.get_Item("QuantityRem2").Value = dblQuantityRem2;
					}
				}
				
				// The loop changes values in place on the fetched page. The recordset is returned
				// positioned after its last row.
				oRst.MoveNext();
			}

			return oRst;
		}

		// ---------------------------------------------------------------------------------------
		// Funktion: goGetRptFooter() / goGetRptGroupFooter()
		// ------------------------------------------------------------------------------
		public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, String sParams, ref String sRepeatParam)
		{
			// The grand footer passes an empty group value, so there is no order filter and the
			// label is "Gesamtsumme". sRepeatParam is not changed.
			return moGetRptFooters(oClientInfo, sParams, "");
		}
		public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, String sParams, object vntGroupValue)
		{
			// The group footer passes the current group value, which moGetRptFooters turns into an
			// OrderID filter and a "Belegsumme" label.
			return moGetRptFooters(oClientInfo, sParams, vntGroupValue);
		}

        // ---------------------------------------------------------------------------
		// Funktion: moGetRptFooters()
		// ------------------------------------------------------------------------------
        private wfIRptInterface.clsRptFooter moGetRptFooters(
            ClientInfo oClientInfo,
            String sParams,
            object vntGroupValue)
        {
			wfIRptInterface.clsRptFooter oRptFooter;
			Recordset oRstTotal;
			string sSql, sRptClause, sGroups, sCurrUnit;
			string sRptClauseCopy;
			decimal dblOrderSum;

			// Both totals start at zero, so an empty result prints 0.00.
			decimal dblOrderSum_Total_Rem2 = 0;
			decimal dblOrderSum_Total = 0;
			decimal dblOrderSum_Currency;
			double dblCurrRate;
			bool blnWWS;
			bool blnPrintPos;

			//Formularfelder holen
			bool blnNoGrouping = DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkNoGrouping", ""));

			//QuantityRem2
			string sQuantityRem2 = "CASE WHEN (pomp.State2-pomp.State3) > pop.BaseQuantity THEN pop.BaseQuantity ELSE (pomp.State2-pomp.State3) END ";

			//Summen in Währung umrechnen
			sCurrUnit = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			// sRptClause briefly holds the currency multiplier, which is spliced into the
			// Remainder2 sum below. It is overwritten with the WHERE clause at the msGetClause
			// call, so that call has to stay after the sum is built.
			sRptClause = msGetCurrencyMultiplier(oClientInfo, sParams);

			blnPrintPos = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2";

			blnWWS = Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "WWS");

			// Position mode sums the position turnover per order. Order mode takes the header
			// gross and tax amounts, and the net sum is computed in the loop.
			if (blnPrintPos)
				sSql = "Sum(pop.Turnover) as OrderSum, po.CurrUnit, po.CurrRate, po.BookingDate,";
			else
				sSql = "po.OrderSumGross, po.TaxSum, po.CurrUnit, po.CurrRate, po.BookingDate,";

			//Summe QuantityRem2 
			sSql += " SUM(" + sQuantityRem2 + " *pop.InternalTurnover/pop.BaseQuantity)" + sRptClause + " AS Remainder2";
			//Summer Turnover
			if (blnPrintPos)
			{
				sSql += ",";
				sSql += " SUM(" + sQuantityRem2 + " *pop.Turnover/pop.BaseQuantity) AS Remainder21";
			}

			// In this call sGroups carries the FROM list and sRptClauseCopy the GROUP BY list,
			// matching the argument positions of the body query.
			sGroups = msGetTables(oClientInfo, sParams);

			sRptClause = msGetClause(oClientInfo, sParams);

			// A group value that converts to a nonzero integer restricts the totals to that one
			// order.
			if (Sys.Tools.DataTypeFunctions.glCInt(vntGroupValue) != 0)
				sRptClause = sRptClause.gsClauseAnd(" po.OrderID=" + Sys.Tools.DataTypeFunctions.glCInt(vntGroupValue).ToString());

			// Grouping by order plus its currency, rate and date columns gives one total row per
			// order, each with its own currency data for conversion.
			if (blnPrintPos)
				sRptClauseCopy = " po.CurrUnit, po.CurrRate, po.BookingDate, po.OrderID";
			else
				sRptClauseCopy = " po.OrderSumGross, po.TaxSum, po.CurrUnit, po.CurrRate, po.BookingDate, po.OrderID";
			oRstTotal = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sSql, sGroups, sRptClause, sRptClauseCopy, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			string sCurrUnit2 = "";
			decimal dblOrderSumCurr_Total2 = 0, dblOrderSumBasis2_Total2 = 0;
			// Remainder2 is added without further conversion, because the SQL multiplier already
			// converted it. In position mode the order-currency totals and Remainder21 are also
			// summed unconverted, and sCurrUnit2 keeps the currency of the last row read.
			while (!oRstTotal.EOF)
			{
				dblOrderSum_Total_Rem2 += oRstTotal.get_Fields("Remainder2").cValue;
				if (blnPrintPos)
				{
					// pos-weise Einzelabfrage:
					dblOrderSum = oRstTotal.get_Item("OrderSum").cValue;

					sCurrUnit2 = oRstTotal.get_Item("CurrUnit").sValue;
					dblOrderSumCurr_Total2 += dblOrderSum;
					dblOrderSumBasis2_Total2 += oRstTotal.get_Fields("Remainder21").cValue;
				}
				else
				{
					// zusammengefasste Abfrage:
					dblOrderSum = oRstTotal.get_Item("OrderSumGross").cValue - oRstTotal.get_Item("TaxSum").cValue;
				}

				// Orders with a zero sum add nothing and skip the currency conversion.
				if (dblOrderSum != 0)
				{
					// Amounts already in the report currency are added as they are. Others are
					// converted with the order's rate (0 when null) and booking date. For a report
					// in EUR, an order of 100 EUR adds 100, and an order of 50 USD adds whatever
					// gcCurrConvert returns for it.
					if (oRstTotal.get_Fields("CurrUnit").sValue == sCurrUnit)
						// Betrag ist bereits in gewünschter Währung:
						dblOrderSum_Currency = dblOrderSum;
					else
					{
						// Umrechnung in gewünschte Währung
						if (DataTypeFunctions.IsDBNull(oRstTotal.get_Fields("CurrRate").Value))
							dblCurrRate = 0;
						else
							dblCurrRate = oRstTotal.get_Fields("CurrRate").dValue;
						dblOrderSum_Currency = Sys.Main.Currencies.gcCurrConvert(oClientInfo,
								dblOrderSum,
								oRstTotal.get_Fields("BookingDate").dtValue,
								oRstTotal.get_Fields("CurrUnit").sValue,
								dblCurrRate,
								sCurrUnit, 0, true);
					}

					dblOrderSum_Total += dblOrderSum_Currency;
				}
				oRstTotal.MoveNext();
			}

			// The empty cells move the label and totals under the right header columns. In
			// position mode there are 12 blanks (16 with chkNoGrouping), so the label sits under
			// "Menge zu Berechnen" and the totals under "Wert" and "Wert zu Berechnen". In order
			// mode 11 blanks put the label under "Liefertermin".
			oRptFooter = new wfIRptInterface.clsRptFooter();

			if (blnPrintPos)
			{
				if (blnNoGrouping)
				{
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); // OrderNumber
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); // SupplierNumber
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //Matchcode
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); // UserName
				}
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //ProductNumber
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //ProductName
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //ProductName2
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //Matchcode
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //MatchcodeAdd
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //Name1
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //Name2
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //RepresentativeNumber
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //DeliveryDate
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //PaymentCondition
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //Unit
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, ""); //Quantity

			}
			else
			{

				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				
			}
			String sValue;
			// An empty group value marks the grand total. Any other value marks the footer of a
			// single order.
			if (DataTypeFunctions.gsCStr(vntGroupValue).bIsNullOrEmpty())
				sValue = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Gesamtsumme");
			else
				sValue = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Belegsumme");
			oRptFooter.gAddItem(sValue, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");

			if (blnPrintPos)
			{
			}
			else
			{
				// In order mode one blank cell moves the totals under "Belegsumme" and "Zu
				// Berechnen".
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");

			}

			// Die Summe ist grundsätzlich nur richtig bei Brutto = Netto. 
			// Deshalb Brutto nehmen, abzüglich der MwSt.

			oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(dblOrderSum_Total, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
			// The open amount total follows directly after the order sum total, in the report
			// currency.
			oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(dblOrderSum_Total_Rem2, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");

			if (blnPrintPos)
			{
				// The grand total leaves the three order-currency cells empty. A group footer,
				// restricted to one order, fills them with that order's currency and its
				// unconverted turnover and open turnover sums.
				if (DataTypeFunctions.gsCStr(vntGroupValue).bIsNullOrEmpty())
				{
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
					oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				}
				else
				{
					oRptFooter.gAddItem(sCurrUnit2, wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "");
					oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(dblOrderSumCurr_Total2, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
					oRptFooter.gAddItem(Sys.Tools.StringFunctions.Format(dblOrderSumBasis2_Total2, "#,##0.00"), wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				}
			}
			else
			{
				// Six blanks fill the remaining order-mode columns from MemoText to Bearbeiter,
				// completing the 21 header columns.
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
				oRptFooter.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "");
			}

			return oRptFooter;
		}

		// ---------------------------------------------------------------------------
		// Funktion: glGetRptPageCount()
		// ------------------------------------------------------------------------------
		public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, String sParams, ref String sInfoText)
		{
			Recordset oRst;
			String sSql = "";
			int lPage = 0;

            // Mode "1" counts distinct orders and mode "2" counts distinct positions, which is one
            // body row each. Both counts use the same tables and clause as the body.
            var lPageCountType = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "");
            switch (lPageCountType)
            {
                case "1":
                    sSql = "SELECT COUNT(DISTINCT po.OrderID) FROM "
                           + msGetTables(oClientInfo, sParams) + " WHERE " + msGetClause(oClientInfo, sParams);
                    break;
                case "2":
                    sSql = "SELECT COUNT(DISTINCT pop.OrderPosID) FROM "
                           + msGetTables(oClientInfo, sParams) + " WHERE " + msGetClause(oClientInfo, sParams);
                    break;
            }
			oRst = Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			if (!oRst.EOF)
				lPage = oRst.get_Fields(0).lValue;

			if (lPage > 0)
			{
				int lPageSize;
				lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// This is ceiling division by the page size. With 45 rows and a page size of 20,
				// (44/20)+1 = 3 pages. No rows give 0 pages.
				return (((lPage - 1) / lPageSize) + 1);
			}
			else
				return 0;
		}

		#region "Private Methoden"
		// ---------------------------------------------------------------------------
		// Funktion: msGetTables()
		// ------------------------------------------------------------------------------
		private String msGetTables(ClientInfo oClientInfo, String sParams)
		{
			string sTables;

			string cboPrintMode = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "");

			// The inner joins drop positions that have no main position, supplier or order type.
			// Representative, project, manual state and user are optional left joins. The supplier
			// alias s is referenced only by the supplier permission filter in msGetClause.
			sTables = "tdPurchaseOrders po "
				  + " INNER JOIN tdPurchaseOrderPos pop ON po.OrderID = pop.OrderID"
                  + " INNER JOIN tdPurchaseOrderMainPos pomp ON pop.MainPosID = pomp.MainPositionID"
                  + " LEFT JOIN tdRepresentatives r ON po.RepresentativeID = r.RepresentativeID"
				  + " LEFT JOIN tdProjects p ON po.ProjectID = p.ProjectID "
					+ " INNER JOIN tdSuppliers s ON po.SupplierID = s.SupplierID "
					+ " INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType = pot.OrderType"
					+" LEFT JOIN tdPurchaseOrderStates pos ON pos.StateID=po.ManualOrderState"
					+ " LEFT JOIN tsDatabaseUsers du ON du.UserInitials = po.UserName";
			// The product table is joined only in position mode, the only mode whose field list
			// reads prod columns.
			if(cboPrintMode=="2")
				sTables += " LEFT JOIN tdProducts prod ON pop.ProductID=prod.ProductID";
			return sTables;
		}

        // ---------------------------------------------------------------------------
		// Funktion: msGetClause()
		// ------------------------------------------------------------------------------
		private String msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, String sParams)
		{
			string sRptClause;
			//Formularfelder holen
			string sSupplierFromExt;
			string sSupplierToExt;
			string sSupplierGroup;
			string sSupplierSubGroups;
			string sProductFromExt;
			string sProductToExt;
			string sProductGroup;
			string sProductSubGroup;
			string sProductCatalog;
			string sSubCatalogs;
			string sBookingDateFrom;
			string sBookingDateTo;
			string sDeliveryDateFrom;
			string sDeliveryDateTo;
			string sProjectFromExt;
			string sProjectToExt;
			string sRepresentativeFromExt;
			string sRepresentativeToExt;
			string sPurchaseOrderType;
			string sUserName;
			string sAttributeClause;
			string sSubGroupTree;
			string sSubCatTree;

			// The base condition keeps only orders that are not completed, and only positions with
			// a nonzero base quantity. Several amount expressions divide by pop.BaseQuantity.
			sRptClause = "po.Completed=0 And pop.BaseQuantity<>0";

			// Orders are limited to the client's current division unless chkAllDivisions is set.
			if (!DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
				sRptClause = sRptClause.gsClauseAnd("po.DivisionNr = " + oClientInfo.oClientProperties.lDivisionNr.ToString());
			// pomp.State2>pomp.State3 keeps the open quantity expression positive. Main positions
			// flagged Completed2 are left out.
			sRptClause = sRptClause.gsClauseAnd("pomp.State2>pomp.State3 And pomp.Completed2=0");
			sRptClause = sRptClause.gsClauseAnd("pot.StateOutput IN (2,3,6,7)");

			// A position is dropped when another position references it through ReferencePosID
			// with at least the same base quantity, on an order type whose Fincancials value is
			// nonzero.
			sRptClause = sRptClause.gsClauseAnd(
					" Not EXISTS(SELECT OrderPosID " +
					" FROM tdPurchaseOrderPos pop2 " +
					" INNER JOIN tdPurchaseOrders po2 ON pop2.OrderID=po2.OrderID " +
					"  INNER JOIN tdPurchaseOrderTypes pot2 ON po2.OrderType=pot2.OrderType " +
					"  WHERE pop2.ReferencePosID=pop.OrderPosID And pop2.BaseQuantity>=pop.BaseQuantity And pot2.Fincancials<>0 )");

			// Zusätzliche WHERE-Bedingungen aus einer evtl. vorhandenen DateiSIT-Eingabemaske ermitteln:
			string sClause = "txtSupplierFromExt:po.SupplierNumber>='$1';"
						   + "txtSupplierToExt:po.SupplierNumber<='$1'";
			// Each pair in the definition string names a form control, then an expression whose $1
			// is filled from that control's value. The result is added to the clause.
			sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

			sSupplierGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
			// Without chkSubGroups only the exact supplier group matches. With it, every group
			// whose SupplierGroupTree starts with the chosen group's tree value matches. When no
			// tree value is found, the code falls back to the exact match.
			if (sSupplierGroup.bIsNotNullOrEmpty())
			{
				// welche Untergruppen der gewählten Lieferantengruppe sind im Filter zu berücksichtigen?
				if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSupplierSubGroups", "").bIsNullOrEmpty())
					sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, "po.SupplierGroup="
									+ sSupplierGroup.gs2Sql());
				else
				{
					// bessere Variante über die SubGruppen:
					sSubGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree",
							"tdSupplierGroups", "SupplierGroupName=" + sSupplierGroup.gs2Sql(), "",
							Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (sSubGroupTree.bIsNotNullOrEmpty())
						sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
									"po.SupplierGroup IN (SELECT SupplierGroupName" +
									" FROM tdSupplierGroups" +
									" WHERE SupplierGroupTree LIKE " + (sSubGroupTree + "%").gs2Sql() + ")");
					else
						// Sicherheitshalber die ursprüngliche, langsame Version:
						sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, "po.SupplierGroup=" + sSupplierGroup.gs2Sql());
				}
			}

			// Product number, group and catalog filters are applied only in position mode.
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
			{
				// Produktfilter sind bei Position-Report verwendbar
				//Clauseerstellung
				sClause = "txtProductFromExt:pop.ProductNumber>='$1';"
						  + "txtProductToExt:pop.ProductNumber<='$1'";
				sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

				sProductGroup = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
				if (sProductGroup.bIsNotNullOrEmpty())
				{
					// welche Untergruppen der gewählten Produktgruppe sind im Filter zu berücksichtigen?
					if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroups", "").bIsNullOrEmpty())
						sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, "pop.ProductGroup="
										+ sProductGroup.gs2Sql());
					else
					{
						// bessere Variante über die SubGruppen:
						sSubGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree",
								"tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "",
								Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						if (sSubGroupTree.bIsNotNullOrEmpty())
							sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
										"pop.ProductGroup IN (SELECT ProductGroupName" +
										" FROM tdProductGroups" +
										" WHERE ProductGroupTree LIKE " + (sSubGroupTree + "%").gs2Sql() + ")");
						else
							// Sicherheitshalber die ursprüngliche, langsame Version:
							sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, "pop.ProductGroup=" + sProductGroup.gs2Sql());
					}
				}

				// A nonzero catalog id requires a link from the position's product to that
				// catalog. With chkSubCatalogs, any catalog whose CatalogTree starts with the
				// chosen catalog's tree value also counts. An empty tree value falls back to the
				// direct link.
				int lCatalog = DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductCatalog", ""));
				if (lCatalog != 0)
				{
					if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubCatalogs", "").bIsNullOrEmpty())
						// --- Ohne Unterkataloge ---
						sRptClause = sRptClause.gsClauseAnd(
								" EXISTS(SELECT * " +
								" FROM tdProductCatalogProducts pcp" +
								" WHERE pop.ProductID=pcp.ProductID" +
								" AND pcp.CatalogID=" + lCatalog + ")");
					else
					{
						sSubCatTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree",
								"tdProductCatalogs", "CatalogID=" + lCatalog, "",
								Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

						// --- mit Unterkatalogen, Filter auf Artikel/Katalog-Verknüpfung,
						// wenn es sich beim Wunschknoten um einen Blattknoten handelt/handeln kann ---
						if (sSubCatTree.bIsNullOrEmpty())
							sRptClause = sRptClause.gsClauseAnd(
									" EXISTS(SELECT * " +
									" FROM tdProductCatalogProducts pcp" +
									" WHERE pop.ProductID=pcp.ProductID" +
									" AND pcp.CatalogID=" + lCatalog + ")");
						else
							sRptClause = sRptClause.gsClauseAnd(
								" EXISTS(SELECT * " +
								" FROM tdProductCatalogProducts pcp " +
								" INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " +
								" WHERE pop.ProductID=pcp.ProductID AND pc.CatalogID IN" +
								"    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " +
								(sSubCatTree + "%").gs2Sql() + "))");
					}
				}
			}

			// Each booking date bound is added only when its text parses as a date. The third
			// argument of gsClauseAnd carries that check, and a missing or invalid bound leaves
			// that side open.
			sBookingDateFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtBookingDateFrom", "");
			sBookingDateTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtBookingDateTo", "");
			// Zeitraum (von)
			sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
						"po.BookingDate>="
						+ Sys.Data.DataTools.gsDate2Sql(sBookingDateFrom),
						DataTypeFunctions.IsDate(sBookingDateFrom));
			// Zeitraum (bis)
			sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
						"po.BookingDate<="
						+ Sys.Data.DataTools.gsDate2Sql(sBookingDateTo),
						DataTypeFunctions.IsDate(sBookingDateTo));

			// The delivery date range filters on the position date in position mode and on the
			// order date otherwise, matching the column that each mode shows and sorts by.
			sDeliveryDateFrom = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDateFrom", "");
			sDeliveryDateTo = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDeliveryDateTo", "");
			// Filterung nach Position/Kopfdatum in Abhängigkeit vom Report:
			if (Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboPrintMode", "") == "2")
			{
				// Lieferdatum (von)
				sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
							"pop.DeliveryDate>="
							+ Sys.Data.DataTools.gsDate2Sql(sDeliveryDateFrom),
							DataTypeFunctions.IsDate(sDeliveryDateFrom));
				// Lieferdatum (bis)
				sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
							"pop.DeliveryDate<="
							+ Sys.Data.DataTools.gsDate2Sql(sDeliveryDateTo),
							DataTypeFunctions.IsDate(sDeliveryDateTo));
			}
			else
			{
				// Lieferdatum (von)
				sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
							"po.DeliveryDate>="
							+ Sys.Data.DataTools.gsDate2Sql(sDeliveryDateFrom),
							DataTypeFunctions.IsDate(sDeliveryDateFrom));
				// Lieferdatum (bis)
				sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause,
							"po.DeliveryDate<="
							+ Sys.Data.DataTools.gsDate2Sql(sDeliveryDateTo),
							DataTypeFunctions.IsDate(sDeliveryDateTo));
			}

			// Zusätzliche WHERE-Bedingungen aus einer evtl. vorhandenen DateiSIT-Eingabemaske ermitteln:
			sClause = "txtProjectFromExt:p.ProjectNumber>='$1';"
					+ "txtProjectToExt:p.ProjectNumber<='$1';"
					+ "txtRepresentativeFromExt:r.RepresentativeNumber>='$1';"
					+ "txtRepresentativeToExt:r.RepresentativeNumber<='$1'";
			// Project and representative ranges go through the left-joined aliases p and r.
			sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

			// Belegart (wenn verwendet)
			int lPurchaseOrderType = DataTypeFunctions.glCInt(Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtPurchaseOrderType", ""));
			// The order type filter applies only when txtPurchaseOrderType converts to a nonzero
			// integer.
			if (lPurchaseOrderType != 0)
				sRptClause = sRptClause.gsClauseAnd("po.OrderType=" + lPurchaseOrderType.ToString());

			sUserName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtUserName", "");
			// The user name is compared with po.UserName, the column the tsDatabaseUsers join
			// matches against UserInitials.
			if (sUserName.bIsNotNullOrEmpty())
				sRptClause = sRptClause.gsClauseAnd("po.UserName=" + sUserName.gs2Sql());

			sAttributeClause = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "AttributeClause", "");
			if (sAttributeClause.bIsNotNullOrEmpty())
			{
				// Attribute and permission clauses refer to full table names. They are rewritten
				// to the aliases used in the FROM list, for example tdPurchaseOrders. to po. and
				// tdSuppliers. to s.
				sAttributeClause = StringFunctions.Replace(sAttributeClause, "tdPurchaseOrders.", "po.", false);
				sRptClause = Sys.Data.DataTools.gsClauseAnd(sRptClause, sAttributeClause);
			}

			// Berechtigungsfilter hinzufügen:
			string sEntityPermissionClause;
			sEntityPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders", "");
			if (sEntityPermissionClause.bIsNotNullOrEmpty())
				sRptClause = DataTools.gsClauseAnd(sRptClause, sEntityPermissionClause.Replace("tdPurchaseOrders.", "po."));
			sEntityPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
			if (sEntityPermissionClause.bIsNotNullOrEmpty())
				sRptClause = DataTools.gsClauseAnd(sRptClause, sEntityPermissionClause.Replace("tdSuppliers.", "s."));

			// mit Scripting und Inis erweiterbar machen:
			{
				// A ReportClause event is raised last, with the params and the finished clause.
				// Whatever Clause the handlers leave on the object replaces the clause, and body,
				// footer and page count all use it.
				DynamicObject oEventObject;
				oEventObject = new DynamicObject();
				oEventObject.set_Prop("Params", sParams);
				oEventObject.set_Prop("Clause", sRptClause);
				String sRptName;
				sRptName = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "Report", "");
				Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sRptName, "", oEventObject);
				sRptClause = oEventObject.get_sProp("Clause", "");
			}

			return sRptClause;
		}

        // ---------------------------------------------------------------------------
		// Funktion: msGetCurrencyMultiplier()
		// ------------------------------------------------------------------------------
		private String msGetCurrencyMultiplier(ClientInfo oClientInfo, String sParams)
		{
			// The factor converts from the internal company currency to cboCurrency for the
			// current period. It is returned as "*" followed by the factor, ready to append to an
			// SQL expression. When both currencies are equal the result is empty, and the
			// expressions stay unscaled.
			string sRptCurrency;
			string sCompanyCurrency;
			sRptCurrency = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboCurrency", "");
			int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
			sCompanyCurrency = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, lPeriod);

			if (sRptCurrency == sCompanyCurrency)
				return "";
			else
				return "*" + Sys.Tools.DataTypeFunctions.Str(Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, lPeriod, sCompanyCurrency, 0, sRptCurrency, 0));
		}
		#endregion

	}
}
