/*
 * Builds a paged journal report of purchase-order tax lines for one year and one number range,
 * answering the report interface's calls for the caption, header, body, footer and page count.
 * Every data query shares the filter from msGetClause. That filter keeps order types with nonzero
 * Fincancials, orders with no InvoiceJournal mark, the client's division when the number range
 * includes divisions, and order numbers below the first order still in a state under 3. Body rows
 * and footer totals convert foreign-currency amounts to the internal currency and flip their sign
 * by the order type's Fincancials sign. The footer is requested repeatedly through sRepeatParam
 * and yields the grand total first, then one subtotal per tax key.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfEnumAligns = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns;
using wfEnumRptInfoStrings = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders {
	/// <summary>
	/// Parameters arrive as an XML string, and the methods below read the keys cboYear,
	/// cboNumberRange and txtOrderNrToExt from it.
	/// </summary>
	public class InvoiceJournalFinal : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface {

		/// <summary>
		/// Returns an HTML caption separated by &lt;br&gt;: year, number range, the division
		/// description only when the range's IncludeDivision flag is set, and the part number. The
		/// part is the stored InvoiceJournal_LastPart for that division and year plus one, so a
		/// stored 4 shows as part 5. Without a division the lookup uses division 0.
		/// </summary>
		public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams) 
		///Öffentlich 
		{
			string sCaption, sDivisionDesc;
			int lYear, lPart, lDivision;

			lYear=DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear"));
			string sNumberRange=dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboNumberRange");

			sCaption=dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Rechnungseingangsbuch")+" "+lYear.ToString()+"<br>";
			sCaption=sCaption+dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Nummernkreis")+" "+sNumberRange+ "<br>";
			// This is the same IncludeDivision lookup that msGetClause makes, so the caption names
			// a division exactly when the rows are filtered by it.
			bool bioDivPerson=DataMethods.gbGetDBValue(oClientInfo, "IncludeDivision", "tdOrderNumberRanges", "OrderType=0 AND NumberRange="+DataTools.gsStr2Sql(sNumberRange), false);
			if (!bioDivPerson) {
				lDivision=0;
			}
			else {
				lDivision=oClientInfo.oClientProperties.lDivisionNr;
				sDivisionDesc=DataMethods.gsGetDBValue(oClientInfo, "DivisionDesc", "tdDivisions", "DivisionID="+lDivision.ToString(), "");
				sCaption=sCaption+dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Betriebsstätte")+" "+sDivisionDesc+ "<br>";
			}

			lPart=Convert.ToInt32(GeneralProperties.gvntGetGeneralProperty(oClientInfo, "InvoiceJournal_LastPart", 0, lDivision, lYear))+1;
			sCaption=sCaption+dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Teil")+" "+lPart.ToString();

			return sCaption;
		}

        /// <summary>
        /// Supplies no info strings: every request yields an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        ///Öffentlich 
        {
            return "";
        }

        /// <summary>
        /// Defines 15 columns. goGetRptFooter adds exactly 15 items in the same order, so adding or
        /// removing a column here needs the matching change there.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        ///Öffentlich 
        {
            clsRptHeader oHIM=new clsRptHeader();

			oHIM.gAddItem("50", "Belegnr.", wfEnumAligns.wfLeft, ""); 
			oHIM.gAddItem("50", "Beleg", wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("20", "Art", wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("50", "Datum", wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("50", "Lieferantennr.", wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("*", "Kurzbezeichnung",wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("30", "Umsatzsteuer", wfEnumAligns.wfLeft, "", 2);
			oHIM.gAddItem("30", "WKZ", wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("50", "Netto", wfEnumAligns.wfRight, "");
			oHIM.gAddItem("50", "Steuer", wfEnumAligns.wfRight, "");
			oHIM.gAddItem("50", "Brutto", wfEnumAligns.wfRight, "");
			oHIM.gAddItem("30", "Wkz. Beleg", wfEnumAligns.wfLeft, "");
			oHIM.gAddItem("50", "Netto Beleg", wfEnumAligns.wfRight, "");
			oHIM.gAddItem("50", "Steuer Beleg",wfEnumAligns.wfRight, "");
			oHIM.gAddItem("50", "Brutto Beleg",wfEnumAligns.wfRight, "");

			oHIM.gbTranslateDescriptions(oClientInfo, "");

			return oHIM;
        }

		/// <summary>
		/// Returns one page of rows, one row per tax line of each order, sorted by order number and
		/// fetched with the reporting page size that glGetRptPageCount also uses.
		/// </summary>
		public dorrador.Sys.Data.Recordset grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage) 
		///Öffentlich 
		{
            string sSQL, sOrderNumber, sCurrUnit;
			Recordset oResult;
			int lPageSize;

			sOrderNumber="";
			sCurrUnit=Currencies.gsCurrUnitInternal(oClientInfo);
			lPageSize=Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			sSQL="SELECT tdPurchaseOrders.OrderID AS EntityPurchaseOrders, tdPurchaseOrders.OrderNumber, ";
            sSQL+="ReferenceOrderNumber, ";
            sSQL+="tdPurchaseOrders.OrderTypeInitials, ";
			// Amounts are multiplied by -1 times the sign of Fincancials, so a stored 100 shows as
			// 100 for a type with Fincancials -1 and as -100 for one with +1. With PriceType -1,
			// TaxBase is treated as gross: TaxBase 119 and TaxValue 19 give net 100 and gross 119.
			// Otherwise net is TaxBase and gross is TaxBase plus TaxValue.
			sSQL+="tdPurchaseOrders.BookingDate, '' AS SupplierNumber, '' AS Matchcode, CONVERT(VARCHAR,tdPurchaseOrderTaxes.TaxKey) + ' (' +  CONVERT(VARCHAR,tdPurchaseOrderTaxes.TaxRate) + '%)', " +
				" tdPurchaseOrders.CurrUnit, " +
				" CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase-tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBase,  " +
				" tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValue, " +
				" CASE tdPurchaseOrders.PriceType WHEN -1 THEN tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE (tdPurchaseOrderTaxes.TaxBase+tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS SumGross";
			// The *Order columns repeat the same figures. The loop below converts only the first
			// set, so these columns keep the order's own currency.
			sSQL+=", tdPurchaseOrders.CurrUnit AS CurrUnitOrder, " +
				" CASE tdPurchaseOrders.PriceType WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase-tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS TaxBaseOrder,  " +
				" tdPurchaseOrderTaxes.TaxValue*-1*Sign(tdPurchaseOrderTypes.Fincancials) AS TaxValueOrder, " +
				" CASE tdPurchaseOrders.PriceType WHEN -1 THEN tdPurchaseOrderTaxes.TaxBase*-1*Sign(tdPurchaseOrderTypes.Fincancials) ELSE (tdPurchaseOrderTaxes.TaxBase+tdPurchaseOrderTaxes.TaxValue)*-1*Sign(tdPurchaseOrderTypes.Fincancials) END AS SumGrossOrder";
			// These hidden columns feed the currency conversion and the supplier columns in the
			// loop. SupplierNumber and Matchcode above are selected as empty strings so that they
			// exist to be overwritten.
			sSQL+=", tdPurchaseOrders.BookingPeriod AS hiddenBookingPeriod, tdPurchaseOrders.CurrRate AS hiddenCurrRate";
			sSQL+=", c1.SupplierNumber AS hiddenC1Number, a1.Matchcode AS hiddenC1Matchcode";
			sSQL+=" FROM tdPurchaseOrders " +
				" INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType " +
				" INNER JOIN tdPurchaseOrderTaxes ON tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID" +
				" LEFT JOIN tdSuppliers c1 ON tdPurchaseOrders.SupplierID=c1.SupplierID " +
				" LEFT JOIN tdAddresses a1 ON c1.AddressID=a1.AddressID" +
				" WHERE (tdPurchaseOrderTypes.Fincancials <> 0) ";
			// msGetClause starts with AND, so it appends directly to the WHERE clause.
			sSQL+=msGetClause(oClientInfo, sParams)+" ORDER BY tdPurchaseOrders.OrderNumber";

			oResult=DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
			
			while (!oResult.EOF) {
				// For a foreign-currency row, net and tax are converted using the booking date and
				// the order's rate, with a NULL rate passed as 0. Gross is then recomputed as
				// their sum rather than converted, and CurrUnit is set to the internal unit.
				if (oResult.get_Fields("CurrUnit").sValue!=sCurrUnit) {
					double dCurrRate;
					if (DataTypeFunctions.IsDBNull(oResult.get_Fields("hiddenCurrRate").Value)) dCurrRate=0;
					else dCurrRate=oResult.get_Fields("hiddenCurrRate").dValue;
					oResult.get_Fields("TaxValue").Value=Currencies.gcCurrConvert(oClientInfo, oResult.get_Fields("TaxValue").cValue, oResult.get_Fields("BookingDate").dtValue, oResult.get_Fields("CurrUnit").sValue, dCurrRate, sCurrUnit);
					oResult.get_Fields("TaxBase").Value=Currencies.gcCurrConvert(oClientInfo, oResult.get_Fields("TaxBase").cValue, oResult.get_Fields("BookingDate").dtValue, oResult.get_Fields("CurrUnit").sValue, dCurrRate, sCurrUnit);
					oResult.get_Fields("SumGross").Value=oResult.get_Fields("TaxValue").cValue+oResult.get_Fields("TaxBase").cValue;
					oResult.get_Fields("CurrUnit").Value=sCurrUnit;
				}
				// An order with several tax keys yields consecutive rows, and repeats of the
				// previous order number get their order fields blanked. sOrderNumber starts empty
				// on every call, so the first row of each page always shows them.
				if (oResult.get_Fields("OrderNumber").sValue==sOrderNumber) {
					oResult.get_Fields("OrderNumber").Value="";
					oResult.get_Fields("EntityPurchaseOrders").Value=0;
					oResult.get_Fields("OrderTypeInitials").Value="";
					oResult.get_Fields("BookingDate").Value=0;
					oResult.get_Fields("SupplierNumber").Value="";
					oResult.get_Fields("Matchcode").Value="";
				}
				else sOrderNumber=oResult.get_Fields("OrderNumber").sValue;
				// The supplier columns are filled from the joined supplier and address on every
				// row, after the blanking step.
				oResult.get_Item("SupplierNumber").Value=oResult.get_Item("hiddenC1Number").sValue;
				oResult.get_Item("Matchcode").Value=oResult.get_Item("hiddenC1Matchcode").sValue;

				oResult.MoveNext();
			}

			return oResult;
		}

		/// <summary>
		/// Works as a sequence driven by sRepeatParam. Empty input sets it to -1 and returns the
		/// grand total over all tax keys. Any other value is read as the last tax key shown: the
		/// next higher key becomes sRepeatParam and the totals are limited to it. When no higher
		/// key exists, sRepeatParam is cleared and null is returned. With keys 1 and 3 the calls
		/// give the total, key 1, key 3, then null.
		/// </summary>
		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		///Öffentlich 
		{
			clsRptFooter oResult;
			Recordset oRs;
			string sSQL, sClauseOrder, sCurrUnitInternal, sTaxKey="", sTaxRate="";
			double dCurrRate;
			decimal lSummeSteuer=0, lSummeOhne=0;

			sCurrUnitInternal=Currencies.gsCurrUnitInternal(oClientInfo);
			
			sClauseOrder=msGetClause(oClientInfo, sParams);

			if (sRepeatParam.bIsNullOrEmpty()) {
				sRepeatParam="-1";
			}
			else {
				// The query returns DISTINCT key and rate pairs sorted only by key, and just the
				// first row is used. If one key has several rates, the label shows whichever rate
				// comes back first.
				sSQL="SELECT DISTINCT tdPurchaseOrderTaxes.TaxKey, tdPurchaseOrderTaxes.TaxRate FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials <> 0) AND tdPurchaseOrderTaxes.TaxKey>"+DataTypeFunctions.glCInt(sRepeatParam).ToString();
				sSQL+=sClauseOrder+" ORDER BY tdPurchaseOrderTaxes.TaxKey";
				oRs=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
				if (oRs.EOF) {
					sRepeatParam="";
					return null;
				}
				else {
					sTaxKey=oRs.get_Fields("TaxKey").sValue;
					sTaxRate=oRs.get_Fields("TaxRate").sValue;
					sRepeatParam=sTaxKey;
				}
			}

			// Applies the same sign and PriceType rules as the body's net and tax columns, and
			// gross is formed later as net plus tax.
			sSQL="SELECT tdPurchaseOrders.CurrUnit, "
				+"CASE tdPurchaseOrders.PriceType "
				+" WHEN -1 THEN (tdPurchaseOrderTaxes.TaxBase - tdPurchaseOrderTaxes.TaxValue)*-1*SIGN(tdPurchaseOrderTypes.Fincancials) "
				+" ELSE tdPurchaseOrderTaxes.TaxBase*-1*SIGN(tdPurchaseOrderTypes.Fincancials) END AS TaxBase,"
				+"tdPurchaseOrderTaxes.TaxValue*-1*SIGN(tdPurchaseOrderTypes.Fincancials) AS TaxValue, tdPurchaseOrders.BookingDate, tdPurchaseOrders.CurrRate";
            sSQL+=" FROM " + msTables(oClientInfo, sParams) + " WHERE (tdPurchaseOrderTypes.Fincancials <> 0)";
            sSQL += sClauseOrder;
			// The tax-key condition is added only when a key was picked, so the first call totals
			// all keys.
			sSQL=sSQL.gsClauseAnd("tdPurchaseOrderTaxes.TaxKey="+DataTypeFunctions.glCInt(sTaxKey).ToString(), sTaxKey.bIsNotNullOrEmpty());
			oRs=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);

			while (!oRs.EOF) {
				// Amounts in the internal currency are summed as they are. Others go through the
				// same conversion as the body, with a NULL rate passed as 0.
				if (oRs.get_Fields("CurrUnit").sValue==sCurrUnitInternal) {
					lSummeSteuer+=oRs.get_Fields("TaxValue").cValue;
					lSummeOhne+=oRs.get_Fields("TaxBase").cValue;
				}
				else {
					if (DataTypeFunctions.IsDBNull(oRs.get_Fields("CurrRate").Value)) dCurrRate=0;
					else dCurrRate=oRs.get_Fields("CurrRate").dValue;
					lSummeSteuer+=Currencies.gcCurrConvert(oClientInfo, oRs.get_Fields("TaxValue").cValue, oRs.get_Fields("BookingDate").dtValue, oRs.get_Fields("CurrUnit").sValue, dCurrRate, sCurrUnitInternal);
					lSummeOhne+=Currencies.gcCurrConvert(oClientInfo, oRs.get_Fields("TaxBase").cValue, oRs.get_Fields("BookingDate").dtValue, oRs.get_Fields("CurrUnit").sValue, dCurrRate, sCurrUnitInternal);
				}
				oRs.MoveNext();
			}

			//Build Footer Item
			oResult=new clsRptFooter();
			// Five blank cells place the label under Kurzbezeichnung. The currency goes under WKZ,
			// the three sums under Netto, Steuer and Brutto, and four blanks fill the
			// order-currency columns.
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			if (sTaxKey.bIsNullOrEmpty()) oResult.gAddItem(Dictionary.gsTranslate(oClientInfo, "Gesamt"), wfEnumAligns.wfRight, "");
			else oResult.gAddItem("("+Dictionary.gsTranslate(oClientInfo, "davon mit Steuerschlüssel")+" "+sTaxKey+"/"+sTaxRate+"%)", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem(sCurrUnitInternal, wfEnumAligns.wfLeft, "");
			oResult.gAddItem(StringFunctions.Format(lSummeOhne, "#,##0.00"), wfEnumAligns.wfRight, "");
			oResult.gAddItem(StringFunctions.Format(lSummeSteuer, "#,##0.00"), wfEnumAligns.wfRight, "");
			oResult.gAddItem(StringFunctions.Format(lSummeOhne+lSummeSteuer, "#,##0.00"), wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");
			oResult.gAddItem("", wfEnumAligns.wfRight, "");

			return oResult;
		}

		/// <summary>
		/// No group footers are produced.
		/// </summary>
		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		///Öffentlich 
		{
			return null;
		}


        /// <summary>
        /// Counts rows under the same filter and rounds the page count up: 45 rows at page size 20
        /// give (45-1)/20+1 = 3. Zero rows give 0 pages, and sInfoText is left unchanged.
        /// </summary>
        public int glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        ///Öffentlich
        {
            Recordset oRS;
            string sSQL;
            int lCount;

            sSQL="SELECT COUNT(*) FROM " + msTables(oClientInfo, sParams) + " WHERE (tdPurchaseOrderTypes.Fincancials <> 0)";
			sSQL+=msGetClause(oClientInfo, sParams);
			oRS=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);						

			lCount=DataTypeFunctions.glCInt(oRS.get_Fields(0).Value);
			
			if (lCount>0) {
				int lPageSize=Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				int lPageCount=(lCount-1)/lPageSize + 1;

				return lPageCount;
			}
			else return 0;
        }


        /// <summary>
        /// Builds the shared WHERE suffix, in which every part begins with AND. Order matters: the
        /// order-number bound is computed from the clause built so far, so the first blocking order
        /// is searched within the same year, range, division and journal filter.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sOrderNrTo, sOrderNrNotOK;
            bool bioDivPerson;
            // BookingPeriod divided by 1000 must equal the selected year, and OrderState>0 drops
            // orders in state 0 or below.
            sClause=" AND tdPurchaseOrders.BookingPeriod/1000="+DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboYear")).ToString()
                +" AND OrderState>0 ";
            string sNunmberRange=dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboNumberRange");

			// The flag is negated here, so the if below filters by the client's division when
			// IncludeDivision is set, which matches the caption.
			bioDivPerson=!DataMethods.gbGetDBValue(oClientInfo, "IncludeDivision", "tdOrderNumberRanges", "OrderType=0 AND NumberRange="+DataTools.gsStr2Sql(sNunmberRange), false);
			if (!bioDivPerson)
			{
				sClause=sClause.gsClauseAnd("tdPurchaseOrders.DivisionNr="+oClientInfo.oClientProperties.lDivisionNr.ToString());
			}


            sOrderNrTo=dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtOrderNrToExt");

			// Only orders without an InvoiceJournal value are listed.
			sClause=sClause.gsClauseAnd("(InvoiceJournal IS NULL OR InvoiceJournal=0)");
            sClause=sClause.gsClauseAnd("tdPurchaseOrderTypes.NumberRange="+DataTools.gsStr2Sql(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboNumberRange")));

            // The range is capped below the first order still in a state under 3. With a blocking
            // number 1005 and a to-number of 1010 the result is OrderNumber<1005, while a
            // to-number of 1003 gives OrderNumber<=1003. Without a blocking order only the
            // to-number applies, if one is given. Numbers are compared as strings both here and in
            // SQL.
            sOrderNrNotOK=msFirstOrderNrNotOK(oClientInfo, sClause);
            if (sOrderNrNotOK.bIsNullOrEmpty())
            {
                if (sOrderNrTo.bIsNotNullOrEmpty()) sClause=sClause.gsClauseAnd("OrderNumber<=" + sOrderNrTo.gs2Sql());
            }
            else
            {
                if (sOrderNrTo.bIsNotNullOrEmpty())
                {
                    if (sOrderNrTo.CompareTo(sOrderNrNotOK) < 0) sClause=sClause.gsClauseAnd("OrderNumber<=" + sOrderNrTo.gs2Sql());
                    else sClause=sClause.gsClauseAnd("OrderNumber<" + sOrderNrNotOK.gs2Sql());
                }
                else sClause=sClause.gsClauseAnd("OrderNumber<" + sOrderNrNotOK.gs2Sql());
            }

            return sClause;
        }

        /// <summary>
        /// Returns the lowest order number that matches the clause and has OrderState below 3, or
        /// an empty string when there is none. MIN over no rows yields one NULL row, hence the NULL
        /// check.
        /// </summary>
        private string msFirstOrderNrNotOK(ClientInfo oClientInfo, string sClause)
        {
            Recordset oRs;
			string sSQL="SELECT Min(tdPurchaseOrders.OrderNumber) FROM tdPurchaseOrders, tdPurchaseOrderTypes, tdPurchaseOrderTaxes WHERE (tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType) AND (tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID) AND (tdPurchaseOrderTypes.Fincancials<>0) AND (tdPurchaseOrders.OrderState<3)";
            sSQL+=sClause;
            oRs=DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			if (!oRs.EOF) {
				if (!DataTypeFunctions.IsDBNull(oRs.get_Fields(0).Value)) return oRs.get_Fields(0).sValue;
			}
            return "";
        }

		/// <summary>
		/// This join is shared by the footer totals and the page count. It LEFT JOINs the tax
		/// table, whereas the body uses an inner join and the DISTINCT key query uses a plain join.
		/// </summary>
		private string msTables(ClientInfo oClientInfo, string sParams) {
			return " tdPurchaseOrders " +
				" INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType " +
				" LEFT JOIN tdPurchaseOrderTaxes ON tdPurchaseOrders.OrderID=tdPurchaseOrderTaxes.OrderID";
		}
	}
}
