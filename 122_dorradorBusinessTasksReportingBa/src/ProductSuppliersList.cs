/*
 * Builds a paged report of purchase conditions per product and supplier, grouped by product.
 * glGetRptPageCount reads the price reduction mode from the parameters into glPriceReductionType,
 * and grsGetRptBody and mrsAdaptRecords both depend on that field, so the page count must be
 * requested before any body page. msGetClause builds the shared WHERE text, so counting and paging
 * filter the same rows. For each fetched row, grsGetRptBody computes a converted cost price, marks
 * the main supplier and formats the price. In tier price or tier discount mode, mrsAdaptRecords
 * then rebuilds the page so that one primary row per product and supplier is followed by one row
 * per tier.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using dorrador.Sys.Main;
using Main = dorrador.Sys.Main;
using Xml = dorrador.Sys.Xml;
using Tools = dorrador.Sys.Tools;
using ProductUnits = dorrador.BusinessTasks.Base.ProductUnits;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class ProductSuppliersList : wfIRptInterface.IRptInterface
    {
		#region IRptInterface Implementations
		/// <summary>
		/// Returns the translated report title; sParams is not read.
		/// </summary>
		string wfIRptInterface.IRptInterface.gsGetRptCaption(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			string sGetRptCaption = "";
            sGetRptCaption = Main.Dictionary.gsTranslate(oClientInfo, "Artikel-Lieferantenliste");
			return sGetRptCaption;
		}
		/// <summary>
		/// Only the group title is produced: the product ID comes from RptGroupValue, and the text
		/// lists its number, matchcode and base unit. Any other info kind, or a product ID with no
		/// record, gives an empty string.
		/// </summary>
		string wfIRptInterface.IRptInterface.gsGetRptInfoString(Sys.Data.ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string sGetRptInfoString = "";
			if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
			{
				// glCInt turns RptGroupValue into an integer before it is put into the filter, so
				// only a number reaches the query text.
				Sys.Data.Recordset rs = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "ProductNumber,Matchcode,BaseUnit", "tdProducts", "ProductID=" + Tools.DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", "")).ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!rs.EOF)
				{
                    string[] arr = new string[] { "Artikelnummer", "Kurzbezeichnung", "Basismengeneinheit" };
					Main.Dictionary.gbTranslateArray(oClientInfo, ref arr);
					// The $entityProducts$ token is placed after the product number exactly as
					// written; the labels come from the translated array in the same order.
					sGetRptInfoString = arr[0] + ": " + rs.get_Fields("ProductNumber").sValue + " $entityProducts$; " + arr[1] + ": " + rs.get_Fields("Matchcode").sValue + "; " + arr[2] + ": " + rs.get_Fields("BaseUnit").sValue;
				}
			}
			if (Sys.Data.Extensions.bIsNotNullOrEmpty(sGetRptInfoString))
			{
				return sGetRptInfoString;
			}
            else
            {
				return "";
			}
		}
		/// <summary>
		/// The eighteen columns follow, in order, the SELECT columns of grsGetRptBody that are not
		/// group, entity or hidden fields, such as BME for BaseUnit and Wkz for CurrUnit. Adding or
		/// moving a column means changing both lists together.
		/// </summary>
		wfIRptInterface.clsRptHeader wfIRptInterface.IRptInterface.goGetRptHeader(Sys.Data.ClientInfo oClientInfo, string sParams)
		{
			wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
            oHeader.gAddItem("100", "Artikelnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
			oHeader.gAddItem("40", "BME", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
			oHeader.gAddItem("100", "Lieferantennummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			oHeader.gAddItem("100", "Bestellnummer", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			oHeader.gAddItem("80", "Preis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 1024);
            oHeader.gAddItem("50", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
			oHeader.gAddItem("50", "PE", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
			oHeader.gAddItem("80", "Rabatt", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
			oHeader.gAddItem("100", "Einstandspreis", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 1024);
            oHeader.gAddItem("100", "Lieferzeit", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
			oHeader.gAddItem("100", "Mindestbestellmenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 4);
			oHeader.gAddItem("100", "WBZ Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512);
			oHeader.gAddItem("100", "Hauptlieferant", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignCenter, "", 512);
			oHeader.gAddItem("300", "Lieferanten-Langtext", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
			oHeader.gAddItem("120", "Konditions-Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 512);
            oHeader.gAddItem("180", "Lieferanten-Gebindemenge", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignRight, "", 516);
            oHeader.gAddItem("100", "Hersteller", wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 512);
			// Column titles are given in German and translated in one pass before the header is
			// returned.
			oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
			return oHeader;
		}
		/// <summary>
		/// Runs one query for page lPage, then rewrites cost price, main supplier mark and price
		/// formatting on each row. In a tier mode, it hands the page to mrsAdaptRecords for
		/// restructuring.
		/// </summary>
		Sys.Data.Recordset wfIRptInterface.IRptInterface.grsGetRptBody(Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            Sys.Data.Recordset rsBody = default(Sys.Data.Recordset);
            
            decimal cEinstandspreis = default(decimal);
            bool binverse_Einheitenumrechnung = false;
            decimal mengenUmrechnungsfaktor = default(decimal);
            decimal mindestbestellmengeInBasismengenEinheit = default(decimal);
            int lLinesPerPage = default(int);
            string sSQL = string.Empty;
            // The page size must match the one glGetRptPageCount divides by, or page numbers and
            // page contents drift apart.
            lLinesPerPage = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // CostPrice and IsMainSupplier are selected as placeholders (zero and empty) so the
            // loop below has columns to write into. HIDDEN fields carry purchase unit, price
            // decimals and main supplier ID for the calculations.
            string header =
            "SELECT tdProductSuppliers.ProductID AS RptGroupValue, tdProducts.ProductNumber, tdProducts.BaseUnit, tdProductSuppliers.SupplierID AS EntitySuppliers, tdSuppliers.SupplierNumber, tdAddresses.Matchcode, tdProductSuppliers.ProductPurchaseNumber, tdProductSuppliers.Price, tdProductSuppliers.CurrUnit ,tdProductSuppliers.PriceUnit ,tdProductSuppliers.Discount, CAST(0 AS MONEY) AS CostPrice, tdProductSuppliers.ProcurementTime, tdProductSuppliers.MinQuantity, tdProductSuppliers.PurchaseUnit AS HIDDENPurchaseUnit ,tdProductSuppliers.PriceDecimals AS HIDDENPriceDecimals ,tdProducts.ProcurementTime, tdProducts.MainSupplier AS HiddenMainSupplier, '' AS IsMainSupplier ,tdProductSuppliers.DescriptionText,tdProductSuppliers.PriceDate, tdProductSuppliers.BundleQuantity,tdManufacturers.ManufacturerName";

            // tdAddresses is joined to tdSuppliers first to reach the supplier matchcode.
            // Manufacturers are LEFT JOINed so products without a manufacturer still appear.
            string tablesource=
            " FROM tdProductSuppliers INNER JOIN tdAddresses INNER JOIN tdSuppliers ON tdAddresses.AddressID = tdSuppliers.AddressID ON tdProductSuppliers.SupplierID = tdSuppliers.SupplierID INNER JOIN tdProducts ON tdProductSuppliers.ProductID = tdProducts.ProductID "+
           " LEFT JOIN tdManufacturers on tdProducts.ManufacturerID=tdManufacturers.ManufacturerID ";
            // glPriceReductionType is only set in glGetRptPageCount; with its default of 0 the
            // plain query without tier columns is used.
            if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionWithout)
            {
                sSQL = header + tablesource;
            }
            else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDifferencialPrices)
            {
                // Tier columns are inserted between the select list and FROM. The LEFT JOIN yields
                // one row per tier price, or a single row with empty tier fields, so a product and
                // supplier pair can occur several times in a row.
                sSQL = header+", sp.Quantity As hiddenQuantity, sp.Price As hiddenValue "+tablesource+"LEFT JOIN tdProductSupplierPrices sp ON tdProductSuppliers.SupplierID=sp.SupplierID AND tdProductSuppliers.ProductID=sp.ProductID ";
            }
            else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDiscounts)
            {
                sSQL = header + ", sd.Quantity As hiddenQuantity, sd.Discount As hiddenValue " + tablesource + "LEFT JOIN tdProductSupplierDiscounts sd ON tdProductSuppliers.SupplierID=sd.SupplierID AND tdProductSuppliers.ProductID=sd.ProductID ";
            }

            // Using the same clause as glGetRptPageCount keeps the row count and the paged rows
            // consistent.
            string sClause = msGetClause(oClientInfo, sParams);

            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sClause))
            {
                sSQL += " WHERE " + sClause;
            }

            string sOrder = Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text from cboOrder may only contain word characters, dots, whitespace,
            // commas and square brackets. Any other character discards the whole value, so only
            // plain column lists reach ORDER BY.
            if (sOrder != null && !Regex.IsMatch(sOrder, @"^[\w\.\s,\[\]]*$"))
            {
                sOrder = "";
            }
            // Product number and group value always sort first, which keeps each product group
            // together. For example, cboOrder "tdSuppliers.SupplierNumber" gives "ORDER BY
            // tdProducts.ProductNumber, RptGroupValue , tdSuppliers.SupplierNumber".
            sClause = " ORDER BY tdProducts.ProductNumber, RptGroupValue " + Tools.BasicFunctions.IIf(Sys.Data.Extensions.bIsNotNullOrEmpty(sOrder), ", " + sOrder, "");

            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sClause))
            {
                sSQL = sSQL + sClause;
            }

            // Only the rows of the requested page are fetched, so the loop and any tier
            // restructuring work on one page at a time.
            rsBody = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lLinesPerPage, sSQL);


            while (!rsBody.EOF)
            {
                // Preis umrechnen
                ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, rsBody.get_Fields("MinQuantity").cValue, rsBody.get_Fields("HIDDENPurchaseUnit").sValue, rsBody.get_Fields("RptGroupValue").lValue, ref mindestbestellmengeInBasismengenEinheit);
                // The factor relates the product's units and is used to express the supplier price
                // in the base unit. The inverse flag tells whether to divide or multiply by it.
                ProductUnits.ProductUnit.gbGetUnitConversion(oClientInfo, rsBody.get_Fields("RptGroupValue").lValue, ref mengenUmrechnungsfaktor, ref binverse_Einheitenumrechnung, "");
                // Example: price 10 and factor 4 gives 2.5 when the flag is set and 40 when it is
                // not.
                if (binverse_Einheitenumrechnung)
                {
                    cEinstandspreis = Convert.ToDecimal(rsBody.get_Fields("Price").cValue / mengenUmrechnungsfaktor);    // Einstandspreis in Basismengeneinheit
                }
                else
                {
                    cEinstandspreis = Convert.ToDecimal(rsBody.get_Fields("Price").cValue * mengenUmrechnungsfaktor);    // Einstandspreis in Basismengeneinheit
                }
                decimal PriceUnit2 = rsBody.get_Item("PriceUnit").cValue;
                // Price unit 0 or 1 leaves the price unchanged, which also avoids a division by
                // zero. Example: 40 with price unit 100 becomes 0.4.
                if (PriceUnit2 != 0 && PriceUnit2 != 1)
                {
                    cEinstandspreis = cEinstandspreis / PriceUnit2;
                }
                // Discount is a percentage off the price: 0.4 with discount 25 becomes 0.4 * 75 /
                // 100 = 0.3.
                cEinstandspreis = cEinstandspreis * (Convert.ToDecimal((100 - (rsBody.get_Fields("Discount").cValue)) / 100));
                
                // The cost price is converted from the row's currency at the client's booking
                // date.
                cEinstandspreis = Currencies.gcCurrConvert(oClientInfo, cEinstandspreis, oClientInfo.oClientProperties.dtBookingDate, rsBody.get_Fields("CurrUnit").sValue, 0.0d, "", 0.0d, false);
                // The cost price is stored as text with four decimals into the placeholder column.
                rsBody.get_Fields("CostPrice").Value = Tools.DataTypeFunctions.gsFormatNumber(cEinstandspreis, 4);
                // An "x" marks the row whose supplier is the product's main supplier; other rows
                // keep the empty placeholder.
                if (rsBody.get_Item("HiddenMainSupplier").lValue == rsBody.get_Item("EntitySuppliers").lValue)
                {
                    rsBody.get_Item("IsMainSupplier").Value = "x";
                }
                
                // The price is formatted to the supplier's own decimals only after the cost price
                // above has been computed from the raw value.
                rsBody.get_Item("Price").Value = Tools.DataTypeFunctions.gsFormatNumber(rsBody.get_Item("Price").cValue, rsBody.get_Item("HiddenPriceDecimals").lValue);
                rsBody.MoveNext();
            }

            // Tier restructuring runs after the per-row formatting, so primary rows copied from
            // this page keep the values already written here.
            if (glPriceReductionType != (int)wfEnumPriceReductionType.wfPriceReductionWithout)
            {
                rsBody = mrsAdaptRecords(oClientInfo, sParams, rsBody);
            }
            return rsBody;
		}
		/// <summary>
		/// No report footer is produced.
		/// </summary>
		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptFooter(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}
		/// <summary>
		/// No group footer is produced.
		/// </summary>
		wfIRptInterface.clsRptFooter wfIRptInterface.IRptInterface.goGetRptGroupFooter(Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
        /*
         * Liefert die Anzahl der Seiten die gedruckt werden
         */
        int wfIRptInterface.IRptInterface.glGetRptPageCount(Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // cboPriceReduction must hold an integer; an empty or non-numeric value makes
            // Convert.ToInt32 throw. The value stored here steers every later body call.
            glPriceReductionType = Convert.ToInt32(Xml.XmlFunctions.gsGetXMLText(sParams, "cboPriceReduction", ""));
            int lCount;
            int lPageLen;
            string sClause = msGetClause(oClientInfo, sParams);
            // The same joins as the body query are counted, minus the manufacturer LEFT JOIN. Tier
            // tables are added in the same modes, so each tier row is counted like a body row.
            string sSQL = "tdProductSuppliers INNER JOIN tdAddresses INNER JOIN tdSuppliers ON tdAddresses.AddressID = tdSuppliers.AddressID ON tdProductSuppliers.SupplierID = tdSuppliers.SupplierID INNER JOIN tdProducts ON tdProductSuppliers.ProductID = tdProducts.ProductID ";
            if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDifferencialPrices)
            {
                sSQL += "LEFT JOIN tdProductSupplierPrices sp ON tdProductSuppliers.SupplierID=sp.SupplierID AND tdProductSuppliers.ProductID=sp.ProductID ";
            }
            else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDiscounts)
            {
                sSQL += "LEFT JOIN tdProductSupplierDiscounts sd ON tdProductSuppliers.SupplierID=sd.SupplierID AND tdProductSuppliers.ProductID=sd.ProductID ";
            }
            lCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, sSQL, sClause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
            {
                lPageLen = Main.Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up to whole pages: 101 rows at 50 per page give 100 / 50 + 1 = 3 pages,
                // and 100 rows give 99 / 50 + 1 = 2.
                return ((lCount - 1) / lPageLen + 1);
            }
            else
            {
                return 0;
            }
        }
        #endregion IRptInterface Implementations

        /// <summary>
        /// Starts from any FilterClause passed in and ANDs on product and supplier ranges, group
        /// filters, inactive flags and entity permissions. The result is used by both counting and
        /// paging.
        /// </summary>
        private string msGetClause(Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            // The incoming FilterClause is the base; each later condition is joined to it with
            // AND.
            string sClause = Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            // Artikel-Von/Bis
            string sFilterClause = "txtProductFromExt:tdProducts.ProductNumber>='$1';" +
                "txtProductToExt:tdProducts.ProductNumber<='$1';" +
                "txtMatchcodeProductFrom:tdProducts.Matchcode>='$1';" +
                "txtMatchcodeProductTo:tdProducts.Matchcode<='$1'";
            // Each mapping entry pairs a parameter name with a comparison whose $1 takes that
            // parameter's value, giving from/to ranges on number and matchcode.
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Xml.XmlFunctions.gsBuildClauseFromXML(sFilterClause, sParams));
            // Lieferant-Von/Bis
            sFilterClause = "txtSupplierFromExt:tdSuppliers.SupplierNumber>='$1';" +
                "txtSupplierToExt:tdSuppliers.SupplierNumber<='$1';" +
                "txtMatchcodeSupplierFrom:tdAddresses.Matchcode>='$1';" +
                "txtMatchcodeSupplierTo:tdAddresses.Matchcode<='$1'";
            sClause = Sys.Data.DataTools.gsClauseAnd(sClause, Xml.XmlFunctions.gsBuildClauseFromXML(sFilterClause, sParams));
            string sGroup;
            string sTree;
            // Artikel-Gruppe
            sGroup = Xml.XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            // Group names are quoted with gsStr2Sql before they are placed in the clause.
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sGroup))
            {
                sGroup = Sys.Data.DataTools.gsStr2Sql(sGroup);
                // Wenn nur "echte" Artikelgruppe gewünscht ist, muss die Artikelgruppe im Clause verbleiben
                if (Sys.Data.Extensions.bIsNullOrEmpty(Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups", "")))
                {
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "ProductGroup=" + sGroup);
                }
                else
                {
                    // With sub-groups requested, the group's tree value is looked up. The filter
                    // then takes the chosen group and every group whose tree value starts with it,
                    // through LIKE with a trailing "%".
                    sTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroup, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (Sys.Data.Extensions.bIsNotNullOrEmpty(sTree))
                    {
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + Sys.Data.Extensions.gs2Sql(sTree + "%") + ")");
                    }
                    else
                    {
                        // If the group has no tree value, the filter falls back to an exact group
                        // match, the same as without sub-groups.
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "ProductGroup=" + sGroup);
                    }
                }
            }
            // Lieferanten-Gruppe
            sGroup = Xml.XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup", "");
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sGroup))
            {
                sGroup = Sys.Data.DataTools.gsStr2Sql(sGroup);
                // Wenn nur "echte" Lieferantengruppe gewünscht ist, muss die Lieferantengruppe im Clause verbleiben
                if (Sys.Data.Extensions.bIsNullOrEmpty(Xml.XmlFunctions.gsGetXMLText(sParams, "chkSubSupplierGroups", "")))
                {
                    sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "SupplierGroup=" + sGroup);
                }
                else
                {
                    // Supplier groups follow the same rule: exact match by default, and a tree
                    // prefix match when sub-groups are requested and a tree value exists.
                    sTree = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sGroup, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (Sys.Data.Extensions.bIsNotNullOrEmpty(sTree))
                    {
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + Sys.Data.Extensions.gs2Sql(sTree + "%") + ")");
                    }
                    else
                    {
                        sClause = Sys.Data.DataTools.gsClauseAnd(sClause, "SupplierGroup=" + sGroup);
                    }
                }
            }
            // Inaktive Artikel
            int lVal = Tools.DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "cboInActiveProducts", ""));
            // A value below 1 filters on exactly that InActive value, so 0 gives
            // "tdProducts.InActive=0". A value of 1 or more adds no condition, so active and
            // inactive products both appear.
            if (lVal < 1)
            {
                sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "tdProducts.InActive=" + lVal.ToString());
            }
            // Inaktive Lieferanten
            lVal = Tools.DataTypeFunctions.glCInt(Xml.XmlFunctions.gsGetXMLText(sParams, "cboInActiveSuppliers", ""));
            // Suppliers use the same rule: below 1 filters on that InActive value, 1 or more keeps
            // all suppliers.
            if (lVal < 1)
            {
                sClause = Sys.Data.Extensions.gsClauseAnd(sClause, "tdSuppliers.InActive=" + lVal.ToString());
            }

            // Produkt-Berechtigung
            string sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            // The product permission clause is added only when one exists for the client.
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sPermissionClause))
            {
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sPermissionClause);
            }

            //Supplier-Berechtigung(beschränkt auf Entity "Lieferanten", nicht auf "Kunden")
            sPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
            // The supplier permission clause is also added only when one exists; both permission
            // clauses apply together.
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sPermissionClause))
            {
                sClause = Sys.Data.DataTools.gsClauseAnd(sClause, sPermissionClause);
            }



            return sClause;
        }
     
        //Preisstaffelung/Mengenrabatt

        private int glPriceReductionType = 0;
        /// <summary>
        /// The values match the cboPriceReduction parameter, and mrsAdaptRecords compares against
        /// the literals 1 and 2, so renumbering them changes its behaviour.
        /// </summary>
        enum wfEnumPriceReductionType
        {
            wfPriceReductionWithout = 0,
            wfPriceReductionDifferencialPrices = 1,
            wfPriceReductionDiscounts = 2,
        }


        /// <summary>
        /// bereitet die Daten beim Staffelpreis bzw. beim Staffelrabatt auf, indem der kaufmänische Preis bzw. Rabatt als primäre Zeile ausgegeben wird und darauf folgend die Staffelpreise bzw. Rabatte.
        /// Dafür werden die Daten aus dem ursprünglichen Rekordset kopiert und im neuen Rekordset ergänzt.
        /// </summary>
        private Sys.Data.Recordset mrsAdaptRecords(Sys.Data.ClientInfo oClientInfo, string sParams, Sys.Data.Recordset rsSource)
        {
            bool insert; //Flag: primäre Datenzeile ist bereits vorhanden
            bool insert2; //Flag zum Einfügen der abgeleiteten Datenzeile
            // The source page is copied into a target recordset before any tier rows are inserted.
            Sys.Data.Recordset rsTarget = Sys.Data.DataTools.grsCopyRecordset(rsSource, true);
            rsSource.MoveFirst();
            rsTarget.MoveFirst();
            while (!rsSource.EOF)
            {
                insert2 = false;
                insert = false;
                // A position of -1 means the target has no current row, so a primary row is then
                // always inserted.
                if (rsTarget.AbsolutePosition != -1)
                {
                    // Comparing supplier and group value with the target's current row makes a run
                    // of source rows for one pair produce a single primary row. Tier rows copy
                    // both fields, so this match still holds after a tier row was inserted.
                    if (rsSource.get_Fields("EntitySuppliers").sValue == rsTarget.get_Fields("EntitySuppliers").sValue && rsSource.get_Fields("RptGroupValue").sValue == rsTarget.get_Fields("RptGroupValue").sValue)
                    {
                        insert = true;
                    }
                }
                // Empty tier quantity or value is treated as no tier, so pairs without tiers get
                // only the primary row.
                if (rsSource.get_Fields("hiddenQuantity").sValue != string.Empty && rsSource.get_Fields("hiddenValue").sValue != string.Empty)
                {
                    insert2 = true;
                }
                if (!insert)
                {
                    // The new row goes right after the current target row, which keeps each tier
                    // row directly below its primary row.
                    rsTarget.Insert(rsTarget.AbsolutePosition + 1);
                    // All fields are copied by index, so the primary row carries the price and
                    // cost price formatted in grsGetRptBody.
                    for (int i = 0; i <= rsSource.Fields.Count()-1; i++)
                    {
                        rsTarget.SetValue(i, rsSource.get_Fields(i).Value);
                    }
                }
                if (insert2)
                {
                    rsTarget.Insert(rsTarget.AbsolutePosition + 1);
                    // Fields 0 to 4 are the group value, product number, base unit, supplier ID
                    // and supplier number, in SELECT order.
                    rsTarget.SetValue(0, rsSource.get_Fields(0).Value);
                    rsTarget.SetValue(1, rsSource.get_Fields(1).Value);
                    rsTarget.SetValue(2, rsSource.get_Fields(2).Value);
                    rsTarget.SetValue(3, rsSource.get_Fields(3).Value);
                    rsTarget.SetValue(4, rsSource.get_Fields(4).Value);
                    string info = string.Empty;
                    string Staffelstart = string.Empty;
                    string unit = Main.Dictionary.gsTranslate(oClientInfo, "Stück");
                    if (glPriceReductionType == 1)
                    {
                        Staffelstart = Main.Dictionary.gsTranslate(oClientInfo, "Staffelpreis ab");
                        // Field 5 is the supplier matchcode. All arguments are strings and appear
                        // as stored, giving text such as "S1 - Staffelpreis ab 10 Stück" after
                        // translation.
                        info = string.Format("{0} - {1} {2:d} {3}", rsSource.get_Fields(5).sValue, Staffelstart, rsSource.get_Fields("hiddenQuantity").sValue, unit);
                        // In tier price mode, the tier price replaces the price and the pair's
                        // normal discount is kept.
                        rsTarget.get_Item("Price").Value = rsSource.get_Item("hiddenValue").Value;
                        rsTarget.get_Item("Discount").Value = rsSource.get_Item("Discount").Value;
                    }
                    else if (glPriceReductionType == 2)
                    {
                        Staffelstart = Main.Dictionary.gsTranslate(oClientInfo, "Staffelrabatt ab");
                        info = string.Format("{0} - {1} {2:d} {3} {4:0n}%", rsSource.get_Fields(5).sValue, Staffelstart, rsSource.get_Fields("hiddenQuantity").sValue, unit, rsSource.get_Fields("hiddenValue").sValue );
                        rsTarget.get_Item("Price").Value = rsSource.get_Item("Price").Value;
                        // In tier discount mode, the normal price is kept and the tier discount
                        // becomes the row's discount.
                        rsTarget.get_Item("Discount").Value = rsSource.get_Item("hiddenValue").Value;
                    }
                    // The tier description goes into the matchcode column, so it shows under the
                    // Kurzbezeichnung heading.
                    rsTarget.get_Item("Matchcode").Value = info;
                    rsTarget.get_Item("ProductPurchaseNumber").Value = rsSource.get_Item("ProductPurchaseNumber").Value;
                    rsTarget.get_Item("CurrUnit").Value = rsSource.get_Item("CurrUnit").Value;
                    rsTarget.get_Item("PriceUnit").Value = rsSource.get_Item("PriceUnit").Value;
                    decimal rPrice;
                    decimal CostPrice;
                    // Wenn ein Rabattwert hinterlegt ist soll dieser mit dem Preis verrechnet werden, wenn kein Rabatt vorhanden mache nichts
                    if (rsTarget.get_Fields("Discount").cValue != 0)
                    {
                        rPrice = mcGetDecValue(rsTarget.get_Item("Price").cValue, rsTarget.get_Fields("Discount").cValue);
                        CostPrice = rPrice;
                    }
                    else
                    {
                        CostPrice = rsTarget.get_Fields("Price").cValue;
                    }
                    decimal PriceUnit2 = rsSource.get_Item("PriceUnit").cValue;
                    // As in the body loop, price unit 0 or 1 leaves the cost price unchanged, and
                    // any other value divides it.
                    if (PriceUnit2 != 0 && PriceUnit2 != 1)
                    {
                        CostPrice = CostPrice / PriceUnit2;
                    }
                    // The cost price is converted from the row's currency at the client's booking
                    // date, as for primary rows.
                    CostPrice = Currencies.gcCurrConvert(oClientInfo, CostPrice, oClientInfo.oClientProperties.dtBookingDate, rsSource.get_Fields("CurrUnit").sValue, 0.0d, "", 0.0d, false);
                    rsTarget.get_Item("Price").Value = Tools.DataTypeFunctions.gsFormatNumber(rsTarget.get_Item("Price").cValue, rsSource.get_Item("HiddenPriceDecimals").lValue);
                    rsTarget.get_Item("CostPrice").Value = Tools.DataTypeFunctions.gsFormatNumber(CostPrice, 4);
                    rsTarget.get_Item("ProcurementTime").Value = rsSource.get_Item("ProcurementTime").Value;
                    // The minimum order quantity column of a tier row shows the quantity at which
                    // the tier starts.
                    rsTarget.get_Item("MinQuantity").Value = rsSource.get_Item("hiddenQuantity").Value;
                }
                rsSource.MoveNext();
            }

            return rsTarget;
        }

        /// <summary>
        /// Reduces cBase by cPercentage percent: 80 and 25 give 80 / 100 * 75 = 60. A zero base
        /// returns 0, a percentage above 100 returns 0 instead of a negative value, and a negative
        /// percentage raises the value, so 80 and -10 give 88.
        /// </summary>
        private decimal mcGetDecValue(decimal cBase, decimal cPercentage)
        {
            //Wieviel sind x Prozent vom dem cBase-Wert abgezogen?
            //Funktion geht davon aus, das der gegebende Wert x % abgezogen wird.

            if (cBase == 0)
            {
                return Convert.ToDecimal(0);
            }
            else if (cPercentage > 100)
            {
                return Convert.ToDecimal(0);
            }
            else
            {
                return (cBase / 100) * (100 - cPercentage);
            }

        }
    }
}
