/*
 * Recalculates product purchase prices and price-list prices in a batch from a calculation scheme,
 * with all settings taken from a `DlgParams` XML string. `bOpenServerProcess` checks that string,
 * and `bGetItemList` turns it into a SQL filter and returns the matching product IDs joined by
 * semicolons. `bProcessItem` handles one such ID: `mbCalcProduct` loads and runs the calculation,
 * then writes the flagged positions into stock info, product valuation and price lists, using
 * `mSetPriceListPrice` for the list rows. The class has no fields, so each method parses `sParams`
 * again.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System.Collections.Generic;
using dorrador.Sys.Xml;


namespace dorrador.BusinessTasks.Calculation.Calculation
{
	// // ProductEKBatchCalc
	public class ProductEKBatchCalc: IServerProcess
	{
		// Prozess öffnen
		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			// If parsing fails, the parser's reason is added to the translated error text and the
			// step returns false.
			XmlDocument oDoc = new XmlDocument();
			if (oDoc.loadXML(sParams) == false)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Parameter") + oDoc.parseError.reason + StringFunctions.vbCrLf());
				return false;
			}
			// The `//` XPath finds the `DlgParams` element at any depth, so the dialog values may
			// sit inside a wrapper element.
			XmlNode oRoot = oDoc.selectSingleNode("//DlgParams");
			if (oRoot == null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Auswerten der Parameter"));
				return false;
			}

			int lBool;
			int lTest;
			int lPriceList;

			// Nothing would be written unless at least one purchase-price checkbox or a price list
			// is set, because only those three branches in `mbCalcProduct` update data.
			lTest = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkCalcEK", ""));
			lBool = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkCalcEK2", ""));
			lPriceList = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtPriceList", ""));

			if ((lTest == 0 && lBool == 0 && lPriceList == 0))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie die zu ändernden Daten aus."));
				return false;
			}

			// `lTest` is reused here for the scheme ID, which must be non-zero even though
			// `mbCalcProduct` may prefer the product's own scheme.
			lTest = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "cboCalculationSchemeID", ""));
			if ((lTest == 0))
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie das Kalkulationsschema aus."));
				return false;
			}
			return true;
		}

		// Zu bearbeitende Datensätze zusammenstellen
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			XmlDocument oDoc = new XmlDocument();
			if (oDoc.loadXML(sParams) == false)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Parameter") + oDoc.parseError.reason + StringFunctions.vbCrLf());
				return false;
			}
			XmlNode oRoot = oDoc.selectSingleNode("//DlgParams");
			if (oRoot == null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Auswerten der Parameter"));
				return false;
			}

			// WHERE clause
			string sFields = "tdProducts p ";
			// `sFields` is the FROM part with alias `p`, and every condition below refers to that
			// alias; inactive products are always excluded.
			string sClause = "p.InActive=0";

			// The product number bounds are inclusive and compared as quoted strings, so the order
			// is textual rather than numeric.
			string sExt = XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtProductFromExt", "");
			if(sExt.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("p.ProductNumber>=" + sExt.gsStr2Sql());
			sExt = XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtProductToExt", "");
			if (sExt.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("p.ProductNumber<=" + sExt.gsStr2Sql());

			string sClauseExt = "";
			// Group and subgroup values are read from the raw `sParams` text rather than from
			// `oRoot`.
			string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				// An empty `chkSubGroups` means an exact group match. Otherwise groups are matched
				// by prefix on their tree value, so a stored tree value T matches T itself and
				// every tree value that begins with T.
				if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
					sClauseExt = "ProductGroup=" + sProductGroup.gsStr2Sql();
				else
				{
					// If the chosen group has no tree value, the filter falls back to an exact
					// group match.
					string sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gsStr2Sql());
					if (sProductGroupTree.bIsNotNullOrEmpty())
						sClauseExt = "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gsStr2Sql() + ")";
					else
						sClauseExt = "ProductGroup=" + sProductGroup.gsStr2Sql();
				}
			}
			if (sClauseExt.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd(sClauseExt);

			// The scheme value goes through `glCInt`, so only a number reaches the SQL text.
			sExt = XmlFunctions.gsGetXMLSubNodeText(oRoot, "cboCalculationScheme", "");
			if (sExt.bIsNotNullOrEmpty())
				sClause = sClause.gsClauseAnd("p.CalculationScheme=" + DataTypeFunctions.glCInt(sExt).ToString());
			
			sClauseExt = "";
			// `sProductGroup` is reused here to hold the manufacturer ID.
			sProductGroup = XmlFunctions.gsGetXMLText(sParams, "txtManufacturer", "");
			if (sProductGroup.bIsNotNullOrEmpty())
			{
				sClauseExt = "p.ManufacturerID=" + DataTypeFunctions.glCInt(sProductGroup).ToString();
				sClause = sClause.gsClauseAnd(sClauseExt);
			}
			

			// This limits the run to products that already have rows in the selected price list;
			// it has no effect when no price list is given.
			sExt = XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkUsePriceListProducts", "");
			if (DataTypeFunctions.gbCBool(sExt))
			{
				int lTest = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtPriceList", ""));
				if (lTest != 0)
				{
					sClause = sClause.gsClauseAnd(" EXISTS(SELECT ProductID FROM tdPriceListProducts plp " +
						"WHERE plp.ProductID=p.ProductID AND plp.PriceListID=" + (lTest).ToString() + ")");
				}
			}

			// The after-event lets handlers read the parameters and replace `Clause`, and the
			// query then uses the value read back.
			DynamicObject oParams = new DynamicObject();
			oParams.set_Prop("Params", sParams);
			oParams.set_Prop("Clause", sClause);
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "ProductEKBatchCalc", "GetClause", "", oParams);
			sClause = oParams.get_sProp("Clause");

			// The result holds only product IDs, for example "12;15;20".
			FastString oItems = new FastString();
			int lCount = 0;
			FastRecordset oFastRecords = DataMethods.gfrsGetFastRecordset(oClientInfo, "p.ProductID", sFields, sClause);
			while (!oFastRecords.EOF)
			{
				// A separator is written before every ID except the first, so there is no trailing
				// semicolon.
				if (lCount > 0) oItems.bAppend(";");
				oItems.bAppend(oFastRecords[0].lValue);
				oFastRecords.MoveNext();

				lCount++;
			}

			sItemList = oItems.sString;
			return true;
		}

		// Datensatz bearbeiteten
		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			XmlDocument oDoc = new XmlDocument();
			if (oDoc.loadXML(sParams) == false)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Lesen der Parameter") + oDoc.parseError.reason + StringFunctions.vbCrLf());
				return false;
			}
			XmlNode oRoot = oDoc.selectSingleNode("//DlgParams");
			if (oRoot == null)
			{
				oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Auswerten der Parameter"));
				return false;
			}

			int lProductID;
			bool bUseVariant = false;
			// Variant handling applies only when the product has `VariantPrices` set and a
			// main-variant row exists.
			lProductID = DataTypeFunctions.glCInt(sItemID);
			if (DataMethods.gbGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString()))
				bUseVariant = DataMethods.gbDBExists(oClientInfo, "VariantID", "tdProductVariants", "VariantID=MainVariantID AND ProductID=" + lProductID.ToString());

			if (bUseVariant)
			{
				// ab hier pro Variante
				bool bTest = mbCalcProduct(oClientInfo, lProductID, 0, oRoot);
				// The product-level run with VariantID 0 comes first, and a failure stops the item
				// before any variant row is processed.
				if (bTest == false) return false;
				// Each row returned here gets its own calculation run with its `VariantID`, and
				// the first failure ends the item with false.
				Recordset oRecords = DataMethods.grsGetDBRecordset(oClientInfo, "VariantID", "tdProductVariants", "VariantID=MainVariantID AND ProductID=" + lProductID.ToString());
				while (!oRecords.EOF)
				{
					bTest = mbCalcProduct(oClientInfo, lProductID, oRecords[0].lValue, oRoot);
					if (bTest == false) return false;

					oRecords.MoveNext();
				}
				return true;
			}

			// Without variant pricing, the product is calculated once with VariantID 0.
			return mbCalcProduct(oClientInfo, lProductID, 0, oRoot);
		}

		/// <summary>
		/// Returns false only when no scheme can be found. A missing price list or no matching
		/// price-list position still ends with true after the purchase-price updates.
		/// </summary>
		private bool mbCalcProduct(ClientInfo oClientInfo, int lProductID, int lVariantID, XmlNode oRoot)
		{
			var oCalculation = new CalculationDefinition();
			int lSchemaID = 0;
			int lVersionID = 0;
			Recordset oRecords;
			decimal cFactor = 1;
			// With product precedence, the product's scheme is used with its highest `VersionID`.
			bool bUseProductScheme = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkProductSchemePrecedence", ""));
			if (bUseProductScheme)
			{
				lSchemaID = DataMethods.glGetDBValue(oClientInfo, "CalculationScheme", "tdProducts", "ProductID=" + lProductID.ToString());
				if (lSchemaID != 0)
					lVersionID = DataMethods.glGetDBValue(oClientInfo, "MAX(VersionID)", "tdCalculationDefinition", "SchemaID=" + lSchemaID.ToString());
			}
			// If no product scheme was found, the dialog's scheme and version are used, and the
			// dialog version may be 0.
			if (lSchemaID == 0)
			{
				lSchemaID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "cboCalculationSchemeID", ""));
				if (lSchemaID == 0)
				{
					oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie das Kalkulationsschema aus."));
					return false;
				}
				lVersionID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "cboVersionID", ""));
			}

			// Parameter holen
			int lThresholdPriceList = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtThresholdPriceList", ""));

			// Kalkulation holen
			oCalculation.gbLoad(oClientInfo, lSchemaID, lVersionID);

			// Kalkulation initialisieren
			CalculationMethods.gbInitProduct(oClientInfo, oCalculation, lProductID, lVariantID);

			// Lauf rechnen
			oCalculation.gbCalculate(oClientInfo, cFactor);

			// Aktuelle Revenue Base holen
			int lRevenueBase = DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + lProductID.ToString());

			// A `DivisionDependency` of -1 on the product is replaced by the client's current
			// division for the stock-info updates.
			int lDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + lProductID.ToString());
			int lColumnDivisionNr = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + lProductID.ToString());
			if (lColumnDivisionNr == -1) lColumnDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
			// Every position whose `CalcEK1` member is -1 writes a price, so when several
			// positions are flagged, the last one written remains.
			if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkCalcEK", "")))
			{
				foreach (CalculationPos oPos in oCalculation.oPositions)
				{
					if (oPos.oMembers.get_lProp("CalcEK1", 0) == -1)
					{
						// With `cFactor` 1 this reads the member "Quantity1" and divides by 1,
						// which gives the price for one unit.
						decimal cPrice = oPos.oMembers.get_cProp("Quantity" + cFactor.ToString()) / cFactor;

						// Schwellwertpreislisten-Berücksichtigung
						if (lThresholdPriceList > 0 && GeneralProperties.gbGetGeneralProperty(oClientInfo, "CalcUseThresholdEK"))
							cPrice = dorrador.BusinessTasks.Sales.Prices.ThresholdPrices.gcGetThresholdPrice(oClientInfo, lThresholdPriceList, cPrice);

						// Stock-info rows for this product and variant are updated in the
						// product's division and in the client's division.
						DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "CalcPurchasePrice = " + DataTypeFunctions.Str(cPrice),
							"ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND (DivisionNr=" + lColumnDivisionNr.ToString() + " OR DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + ")");

						// Only when `RevenueBase` is 5 does the price also become the valuation
						// price. The product row is updated too when its `DivisionDependency` is
						// 0.
						if (lRevenueBase == 5)
						{
							DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "ValuationPrice = " + DataTypeFunctions.Str(cPrice),
								"ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND DivisionNr=" + lColumnDivisionNr.ToString());

							if (lDivisionNr == 0)
								DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "ValuationPrice = " + DataTypeFunctions.Str(cPrice),
									"ProductID=" + lProductID.ToString());
						}
					}
				}
			}

			// Same flow for the second purchase price: positions flagged `CalcEK2`, column
			// `CalcPurchasePrice2`, and valuation only when `RevenueBase` is 8.
			if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkCalcEK2", "")))
			{
				foreach (CalculationPos oPos in oCalculation.oPositions)
				{
					if (oPos.oMembers.get_lProp("CalcEK2", 0) == -1)
					{
						decimal cPrice = oPos.oMembers.get_cProp("Quantity" + cFactor.ToString()) / cFactor;

						// Schwellwertpreislisten-Berücksichtigung
						if (lThresholdPriceList > 0 && GeneralProperties.gbGetGeneralProperty(oClientInfo, "CalcUseThresholdEK"))
							cPrice = dorrador.BusinessTasks.Sales.Prices.ThresholdPrices.gcGetThresholdPrice(oClientInfo, lThresholdPriceList, cPrice);

						DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "CalcPurchasePrice2 = " + DataTypeFunctions.Str(cPrice),
							"ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND (DivisionNr=" + lColumnDivisionNr.ToString() + " OR DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + ")");

						if (lRevenueBase == 8)
						{
							DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "ValuationPrice = " + DataTypeFunctions.Str(cPrice),
								"ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND DivisionNr=" + lColumnDivisionNr.ToString());

							if (lDivisionNr == 0)
								DataMethods2.glDBUpdate(oClientInfo, "tdProducts", "ValuationPrice = " + DataTypeFunctions.Str(cPrice),
									"ProductID=" + lProductID.ToString());
						}
					}
				}
			}

			// Preislisten
			CalculationPos oCalcPos = null;
			// Price-list prices are written only when a price list ID is given.
			int lPriceListID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtPriceList", ""));
			if (lPriceListID != 0)
			{
				bool bOverwriteScale = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "chkOverwriteScale", ""));
				// Overwriting deletes every scale row for this product, list and variant first, so
				// quantities that are not recalculated below disappear.
				if (bOverwriteScale == true)
					DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts",
						"ProductID=" + lProductID.ToString() + " AND PriceListID=" + lPriceListID.ToString() + " AND VariantID=" + lVariantID.ToString());

				// An unknown price list ends the step with success and writes nothing.
				oRecords = DataMethods.grsGetDBRecordset(oClientInfo, "CurrUnit, PriceType", "tdPriceLists", "PriceListID=" + lPriceListID.ToString());
				if (oRecords.EOF) return true; // Nichts gefunden
				int lPriceType = oRecords["PriceType"].lValue;
				string sCurrUnit = oRecords["CurrUnit"].sValue;
				// A list with `PriceType` 0 takes the first position flagged `PriceListPriceNet`,
				// and any other type takes the first flagged `PriceListPrice`; the break keeps the
				// first match.
				foreach (CalculationPos oPos in oCalculation.oPositions)
				{
					if (lPriceType == 0)
					{
						if (oPos.oMembers.get_lProp("PriceListPriceNet", 0) == -1)
						{
							oCalcPos = oPos;
							break;
						}
					}
					else if (oPos.oMembers.get_lProp("PriceListPrice", 0) == -1)
					{
						oCalcPos = oPos;
						break;
					}
				}
				if (oCalcPos == null) return true;  // Nichts gefunden

				// Scale quantities that are missing or not above zero are skipped below.
				decimal cQuantity2 = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtQuantity2", ""));
				decimal cQuantity3 = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtQuantity3", ""));
				decimal cQuantity4 = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtQuantity4", ""));

				// The base price is saved as the scale row with quantity 0.
				decimal cPrice = oCalcPos.oMembers.get_cProp("Quantity" + cFactor.ToString()) / cFactor;
				if (cFactor == 0) cFactor = 1;

				mSetPriceListPrice(oClientInfo, lPriceListID, lProductID, lVariantID, 0, cPrice, sCurrUnit, lThresholdPriceList, lSchemaID, lVersionID);
				if (cQuantity2 > 0)
				{
					// Each scale quantity reruns the whole calculation. For example, a quantity of
					// 10 reads the member named "Quantity" plus 10's string form and divides by 10
					// to get a unit price.
					oCalculation.gbCalculate(oClientInfo, cQuantity2);

					decimal cPrice2 = oCalcPos.oMembers.get_cProp("Quantity" + cQuantity2.ToString()) / cQuantity2;
					mSetPriceListPrice(oClientInfo, lPriceListID, lProductID, lVariantID, cQuantity2, cPrice2, sCurrUnit, lThresholdPriceList, lSchemaID, lVersionID);
				}
				if (cQuantity3 > 0)
				{
					oCalculation.gbCalculate(oClientInfo, cQuantity3);

					decimal cPrice3 = oCalcPos.oMembers.get_cProp("Quantity" + cQuantity3.ToString()) / cQuantity3;
					mSetPriceListPrice(oClientInfo, lPriceListID, lProductID, lVariantID, cQuantity3, cPrice3, sCurrUnit, lThresholdPriceList, lSchemaID, lVersionID);
				}
				if (cQuantity4 > 0)
				{
					oCalculation.gbCalculate(oClientInfo, cQuantity4);

					decimal cPrice4 = oCalcPos.oMembers.get_cProp("Quantity" + cQuantity4.ToString()) / cQuantity4;
					mSetPriceListPrice(oClientInfo, lPriceListID, lProductID, lVariantID, cQuantity4, cPrice4, sCurrUnit, lThresholdPriceList, lSchemaID, lVersionID);
				}
			}

			return true;
		}

		/// <summary>
		/// Converts the currency, applies the unit and price-unit factors and the threshold price,
		/// lets an event change the result, then updates or inserts the list row.
		/// </summary>
		private void mSetPriceListPrice(ClientInfo oClientInfo, int lPriceListID, int lProductID, int lVariantID, decimal cQuantity, decimal cPrice, string sCurrUnit, int lThresholdID, int lSchemaID, int lVersionID)
		{
			int lPriceID;
			decimal cNewPrice = cPrice;
			// The price moves from the internal currency to the list's currency at the client's
			// booking date.
			cNewPrice = Currencies.gcCurrConvert(oClientInfo, cNewPrice, oClientInfo.oClientProperties.dtBookingDate, Currencies.gsCurrUnitInternal(oClientInfo), 0, sCurrUnit);

			//zur Berechnung des Stundentagsatzes in €/h die Arbeitsschritte auf €/h eingestellt hat
			//muss der Preis auch in €/h gerechnet werden. Die Preislistenergebnisse müssen aber unabhängig von den
			//Einheitseinstellungen von Arbeitsschritten/Produktionsaufträgen usw... ein €/Stk bleiben.
			//=> €/h - Ergebnis dividieren mit Produkt/Einheit/Umrechnungsfaktor
			var bUseSalesUnitAndPriceUnit = DataMethods.gbGetDBValue(oClientInfo, "UseSalesUnitAndPriceUnit", "tdCalculationDefinition", "SchemaID=" + lSchemaID.ToString() + " AND VersionID=" + lVersionID.ToString());
			// When the scheme version asks for it, the unit price is scaled by the unit conversion
			// and by `PriceUnit`. For example, 2 with a conversion of 60 and a `PriceUnit` of 100
			// gives 12000.
			if (bUseSalesUnitAndPriceUnit) {
				var sPriceBaseUnit = DataMethods.gsGetDBValue(oClientInfo, "PriceBaseUnit", "tdProducts", "ProductID=" + lProductID.ToString());
				// The sales unit is used when no price base unit is set.
				if (string.IsNullOrEmpty(sPriceBaseUnit)) {
					sPriceBaseUnit = DataMethods.gsGetDBValue(oClientInfo, "SalesUnit", "tdProducts", "ProductID=" + lProductID.ToString());
				}
				if (!string.IsNullOrEmpty(sPriceBaseUnit)) {
					var cUnitConversion = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" + sPriceBaseUnit.gs2Sql());
					// A conversion of 0, which includes a missing unit row if the lookup returns 0
					// for it, leaves the price unchanged.
					if (cUnitConversion != 0)
						cNewPrice = cNewPrice * cUnitConversion;
				}
				var cPriceMulti = DataMethods.gcGetDBValue(oClientInfo, "PriceUnit", "tdProducts", "ProductID=" + lProductID.ToString());
				if (cPriceMulti > 0) {
					cNewPrice = cNewPrice * cPriceMulti;
				}
			}



			// The threshold price is applied after conversion and unit scaling and before the
			// event, so handlers see the final list-currency value.
			if (lThresholdID > 0)
				cNewPrice = dorrador.BusinessTasks.Sales.Prices.ThresholdPrices.gcGetThresholdPrice(oClientInfo, lThresholdID, cNewPrice);

			// Handlers of the before-event get the full context and may overwrite `Price`, which
			// is read back before saving.
			var oClientParams = new DynamicObject();
			oClientParams.set_Prop("SchemaID", lSchemaID);
			oClientParams.set_Prop("VersionID", lVersionID);
			oClientParams.set_Prop("ProductID", lProductID);
			oClientParams.set_Prop("VariantID", lVariantID);
			oClientParams.set_Prop("PriceList", lPriceListID);
			oClientParams.set_Prop("Quantity", cQuantity);
			oClientParams.set_Prop("Price", cNewPrice);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CalculationProductEKBatchCalc", "SavePriceListPrice", "", oClientParams);

			cNewPrice = oClientParams.get_cProp("Price");

			string sTable = "tdPriceListProducts";
			// A row is identified by product, price list, variant and quantity, so each scale
			// quantity has at most one row that this method updates.
			string sClause = "ProductID=" + lProductID.ToString() + " AND PriceListID=" + lPriceListID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND Quantity=" + DataTypeFunctions.Str(cQuantity);
			lPriceID = DataMethods.glGetDBValue(oClientInfo, "PriceID", sTable, sClause);
			// An existing row gets only its price changed; otherwise a new ID is taken from the
			// record counter and a row is inserted.
			if (lPriceID != 0)
				DataMethods2.glDBUpdate(oClientInfo, sTable, "Price=" + DataTypeFunctions.Str(cNewPrice), "PriceID=" + lPriceID.ToString());
			else
			{
				lPriceID = RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts");
				string sSql = "INSERT tdPriceListProducts(PriceID,PriceListID,ProductID,Quantity,Price,VariantID) " +
					"VALUES(" + lPriceID.ToString() + ", " +
					(lPriceListID).ToString() + ", " +
					(lProductID).ToString() + ", " +
					DataTypeFunctions.Str(cQuantity) + ", " +
					DataTypeFunctions.Str(cNewPrice) + ", " +
					lVariantID.ToString() + ")";
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}

			return;
		}

		// Prozess öffnen (Zusatz für ein einzelnes Objekt)
		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			// No per-object setup is needed, so this always succeeds.
			return true;
		}

		// Prozess schließen (Zusatz für ein einzelnes Objekt)
		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		// Prozess schließen
		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			// No resources are held between calls, so closing has nothing to release.
			return true;
		}

	}
}
