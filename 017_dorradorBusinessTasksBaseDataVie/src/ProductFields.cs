/*
 * Computes customer prices, stock availability and a first variant for rows of the "Products" data
 * view. OnBefore runs first. When the view contains the Products table and requests any of these
 * computed fields, it adds the product ID, sales unit, base unit and discount flag as data fields
 * so they get loaded. OnAfter then scans the loaded columns to decide which of the three groups to
 * fill. It resolves the customer, currency and no-price settings once, then walks every row and
 * writes formatted values into the recordset. The customer comes from mlGetCustomerID, which tries
 * a chain of fallbacks.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Sales.Prices;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
	public class ProductFields : ISysEvents2
	{
		public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}

		public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			bool bDoAction = false;

			oDataView = (dorrador.Sys.DataViews.DataView)oParam;

            // Only views containing the Products table are touched. Other views return unchanged.
            foreach (DataViewTable table in oDataView.DataViewTables)
            {
                if (table.sDataViewName == "Products")
                    bDoAction = true;
            }

            if (!bDoAction)
                return;
			
			// bDoAction is reused here. From this point it means that at least one computed field
			// is requested.
			bDoAction = false;
			foreach (DataViewField oField in oDataView.DataViewFields)
			{
				if (oField.sFieldName == "CustomerPrice" ||
					oField.sFieldName == "CustomerPriceCurr" ||
					oField.sFieldName == "CustomerPriceSum" ||
					oField.sFieldName == "CustomerPriceCurrSum" ||
					oField.sFieldName == "SalesUnitPrice" ||
					oField.sFieldName == "Availability" ||
					oField.sFieldName == "AvailabilityUnit" ||
					oField.sFieldName == "AvailabilityStock" ||
                    oField.sFieldName == "AvailabilityStockUnit" ||
                    oField.sFieldName == "FirstVariantID")
                    bDoAction = true;
			}

            if (bDoAction)
            {
                // OnAfter depends on these columns. It reads the product ID for every lookup, the
                // sales unit with the base unit as fallback, and GetsDiscount to decide whether a
                // discount applies.
                oDataView.bAddDataFields(oClientInfo, "Products_ProductID");
                oDataView.bAddDataFields(oClientInfo, "Products_Salesunit");
                oDataView.bAddDataFields(oClientInfo, "Products_baseunit");
                oDataView.bAddDataFields(oClientInfo, "Products_GetsDiscount");
            }
        }

		public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			dorrador.Sys.DataViews.DataView oDataView;
			string sUnit;
			bool bDoPrice = false, bDoAvailable = false, bDoFirstVariantID = false;
			int lCustomerID, lVariantID = 0;
			decimal cActualQty;
            int lProductID;
			string sCurrUnit, sCurrSign;
			decimal cPrice;

			string sAvailabilityTemp;
            FastRecordset rsPriceFilter = null;

			string sNoPriceCSource = String.Empty;
			bool bNoPrice = false;
			string sNoPriceText = String.Empty;
			string sNoPriceTextFromDB = String.Empty;
			bool bExistPriceCurr = false;

            oDataView = (dorrador.Sys.DataViews.DataView)oParam;

			// Check if the correct dataview is selected
			if (oDataView.rsData == null)
			{
				sMsg = "wfBaseDataViews.ProductFields: Error rsData is nothing";
				oClientInfo.LogSysEvent(sMsg);
				bError = true;
				return;
			}
			else
			{
				// Names here carry the "Products_" prefix of the loaded recordset, unlike the bare
				// field names checked in OnBefore.
				foreach (Field oField in oDataView.rsData.Fields)
				{
					if (oField.Name == "Products_CustomerPrice" ||
						oField.Name == "Products_CustomerPriceCurr" ||
						oField.Name == "Products_CustomerPriceSum" ||
						oField.Name == "Products_CustomerPriceCurrSum")
                        bDoPrice = true;

					// Products_SalesUnitPrice is filled with the row's unit text, not with a
					// price.
					if (oField.Name == "Products_SalesUnitPrice")
                        bExistPriceCurr = true;

					if (oField.Name == "Products_Availability" ||
						oField.Name == "Products_AvailabilityUnit" ||
						oField.Name == "Products_AvailabilityStock" ||
                        oField.Name == "Products_AvailabilityStockUnit")
                        bDoAvailable = true;

					if (oField.Name == "Products_FirstVariantID")
                        bDoFirstVariantID = true;
				}
				
				// If no needed field is in dataview, return
				if (!(bDoPrice || bDoAvailable || bDoFirstVariantID))
					return;

				// Vorbereitungen fuer Preise
				lCustomerID = this.mlGetCustomerID(oClientInfo);
				// Looks up the currency unit of the resolved customer and then its display sign.
				// Both lookups default to an empty string when no row is found.
				sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=" + lCustomerID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sCurrSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sCurrUnit.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				// The VariantsMain combo query is read once here and reused for every row. Its $P1
				// placeholder is replaced by each product ID.
				sNoPriceCSource = DataMethods.gsGetDBValue(oClientInfo, "SourceQuery", "tsDataCombo", "DataComboName=" + DataTools.gsStr2Sql("VariantsMain"), String.Empty, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				// When the UseNoPriceText property is set, a default text is translated once for
				// the session's user language. If the session holds no language, the client's
				// current language is used.
				bNoPrice = DataTypeFunctions.gbCBool(DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" + DataTools.gsStr2Sql("UseNoPriceText"), false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
				if (bNoPrice)
				{
					var sUserLanguage = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_UserLanguage", oClientInfo.oClientProperties.sCurrentLanguage);
                    sNoPriceTextFromDB = Dictionary.gsTranslateUserLanguage(oClientInfo, "Preis auf Anfrage", sUserLanguage);
				}

				while (!oDataView.rsData.EOF)
				{
                    // Salesunit ermitteln
                    if (oDataView.rsData.get_Item("Products_Salesunit").sValue.bIsNullOrEmpty())
                        sUnit = oDataView.rsData.get_Item("Products_baseunit").sValue;
                    else
                        sUnit = oDataView.rsData.get_Item("Products_Salesunit").sValue;
					
					if (bExistPriceCurr)
                        oDataView.rsData.get_Item("Products_SalesUnitPrice").Value = sUnit;

					// FirstVariantID ermitteln
					if (bDoFirstVariantID)
					{
						// Runs the VariantsMain query for this product and takes the VariantID of
						// its first row. A product with no result row gets 0.
						lProductID = oDataView.rsData.get_Item("Products_ProductID").lValue;
						var sqlWithoutParams = DataMethods.gsGetDBValue(oClientInfo, "SourceQuery", "tsDataCombo", "DataComboName='VariantsMain'", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						var sql = StringFunctions.Replace(sqlWithoutParams, "$P1", lProductID, true);
                        Recordset rsDefaultVariant = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sql);
						if (rsDefaultVariant.EOF)
							oDataView.rsData.get_Item("Products_FirstVariantID").Value = 0;
						else
							oDataView.rsData.get_Item("Products_FirstVariantID").Value = rsDefaultVariant.get_Item("VariantID").lValue;
					}
					
					// Price and discount
					if (bDoPrice)
					{
						lProductID = oDataView.rsData.get_Item("Products_ProductID").lValue;

						// VariantID ermitteln
						try
						{
							// The variant is resolved in this order: the view's VariantID user
							// member, then the first column of the first VariantsMain row for the
							// product, then the row's ShoppingCartTemp_TempSubID. An exception in
							// the first two steps resets it to 0, so the cart column is tried
							// next.
							lVariantID = oDataView.oUserMembers.get_lProp("VariantID", 0);
							if (lVariantID == 0)
							{
								if (sNoPriceCSource.Length > 0)
								{
									rsPriceFilter = DataMethods.gfrsGetFastRecordsetDirect(oClientInfo, StringFunctions.Replace(sNoPriceCSource, "$P1", lProductID, true));
									if (!rsPriceFilter.EOF)
										lVariantID = rsPriceFilter.get_Fields(0).lValue;

									rsPriceFilter.Close();
								}
							}
						}
						catch
						{
							lVariantID = 0;
						}
						if (lVariantID == 0)
						{
							try
							{
                                lVariantID = oDataView.rsData.get_Item("ShoppingCartTemp_TempSubID").lValue;
							}
							catch (Exception)
							{
							}
						}
						try
						{
                            // The quantity falls back from ShoppingCartTemp_SalesQuantity to
                            // ShoppingCartTemp_Quantity and then to 1, so views without cart
                            // columns price a single unit.
                            cActualQty = oDataView.rsData.get_Item("ShoppingCartTemp_SalesQuantity").cValue;
						}
						catch (Exception)
						{
							try
							{
                                cActualQty = oDataView.rsData.get_Item("ShoppingCartTemp_Quantity").cValue;
							}
							catch (Exception)
							{
								cActualQty = 1;
							}
						}

						// Price read
						try
						{
							// A value that can already be read as a number from
							// Products_CustomerPrice is kept. Only when that read throws is the
							// price computed from the price cache, using customer, product,
							// quantity, unit and variant.
							cPrice = oDataView.rsData.get_Item("Products_CustomerPrice").cValue;
						}
						catch (Exception)
						{
                            cPrice = PriceCache.gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cActualQty, sUnit, lVariantID);
							// The discount is a percentage and applies only when GetsDiscount is
							// -1. For example, price 20 with discount 10 gives 20 * (100 - 10) /
							// 100 = 18.
							if (oDataView.rsData.get_Item("Products_GetsDiscount").lValue == -1)
								cPrice = cPrice * (100 - PriceCache.gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cActualQty, sUnit, lVariantID)) / 100;
						}
						try
						{
							// Each target column is written in its own try, so a failure on one
							// column skips only that value.
							oDataView.rsData.get_Item("Products_CustomerPrice").Value = Currencies.gsCurrFormat(oClientInfo, cPrice, sCurrUnit, -1);
						}
						catch (Exception)
						{
						}
						try
						{
							oDataView.rsData.get_Item("Products_CustomerPriceCurr").Value = Currencies.gsCurrFormat(oClientInfo, cPrice, sCurrUnit, -1) + " " + sCurrSign;
						}
						catch (Exception)
						{
						}
						try
						{
							// The plain sum is stored unformatted as price times quantity, for
							// example 18 * 3 = 54. The Curr variant below formats the same product
							// and appends the currency sign.
							oDataView.rsData.get_Item("Products_CustomerPriceSum").Value = cPrice * cActualQty;
						}
						catch (Exception)
						{
						}
						try
						{
							oDataView.rsData.get_Item("Products_CustomerPriceCurrSum").Value = Currencies.gsCurrFormat(oClientInfo, cPrice * cActualQty, sCurrUnit, -1) + " " + sCurrSign;
						}
						catch (Exception)
						{
						}

                        if (bNoPrice)
                        {
                            // A product-specific NoPriceText takes precedence. An empty one falls
                            // back to the translated default.
                            sNoPriceText = DataMethods.gsGetDBValue(oClientInfo, "NoPriceText", "tdWebShopProducts", "ProductID=" + lProductID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (string.IsNullOrEmpty(sNoPriceText))
                                sNoPriceText = sNoPriceTextFromDB;

                            // Preis auf Anfrage, wenn Preis == 0
                            if (cPrice == 0)
                            {
                                // Only a zero price is replaced, and only in columns that exist.
                                // The text overwrites the formatted values written above.
                                if (oDataView.rsData.Fields.get_bItemExists("Products_CustomerPrice"))
                                    oDataView.rsData.get_Item("Products_CustomerPrice").Value = sNoPriceText;
                                if (oDataView.rsData.Fields.get_bItemExists("Products_CustomerPriceCurr"))
                                    oDataView.rsData.get_Item("Products_CustomerPriceCurr").Value = sNoPriceText;
                                if (oDataView.rsData.Fields.get_bItemExists("Products_CustomerPriceSum"))
                                    oDataView.rsData.get_Item("Products_CustomerPriceSum").Value = sNoPriceText;
                                if (oDataView.rsData.Fields.get_bItemExists("Products_CustomerPriceCurrSum"))
                                    oDataView.rsData.get_Item("Products_CustomerPriceCurrSum").Value = sNoPriceText;
                            }
                        }
                    }

					// Availability read
					if (bDoAvailable)
					{
						// Available stock and physical stock are both fetched in the row's unit
						// with 0 passed for the variant. Each is then formatted by the product's
						// unit rules, and the Unit columns append the unit text.
						lProductID = oDataView.rsData.get_Item("Products_ProductID").lValue;
						decimal cAvailable = StockProductInfo.gcGetProductAvailableStock(oClientInfo, lProductID, 0, sUnit);
						decimal cStock = StockProductInfo.gcGetProductStock(oClientInfo, lProductID, 0, sUnit);
						sAvailabilityTemp = ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, lProductID, sUnit, cAvailable);

						try
						{
							oDataView.rsData.get_Item("Products_Availability").Value = sAvailabilityTemp;
						}
						catch (Exception)
						{
						}
						try
						{
							oDataView.rsData.get_Item("Products_AvailabilityUnit").Value = sAvailabilityTemp + " " + sUnit;
						}
						catch (Exception)
						{
						}
						sAvailabilityTemp = ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, lProductID, sUnit, cStock);
						try
						{
							oDataView.rsData.get_Item("Products_AvailabilityStock").Value = sAvailabilityTemp;
						}
						catch (Exception)
						{
						}
						try
						{
							oDataView.rsData.get_Item("Products_AvailabilityStockUnit").Value = sAvailabilityTemp + " " + sUnit;
						}
						catch (Exception)
						{
						}
					}

					oDataView.rsData.MoveNext();
				}

				// Rewinds the cursor, which the row loop left at EOF, so consumers start at the
				// first row again.
				oDataView.rsData.MoveFirst();

				bError = false;
				sMsg = "";
			}
		}

		/// <summary>
		/// Returns the customer whose prices apply. First, if UseDeliveryTemplateCustomer for CMSID
		/// 1 is -1 and the session has a country, it tries that country's default customer and then
		/// its country group's. After that come the session's Global_CustomerID, the default
		/// customer of the country flagged Webshopdefault=-1, that of the country group flagged
		/// WebshopDefault=-1, and finally the Template_WebShopCustomer general property. Each later
		/// step runs only while the result is still 0, and 0 is returned when every step fails.
		/// </summary>
		private int mlGetCustomerID(ClientInfo oClientInfo)
		{
			int lCustomer = 0;
            if (DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdCMSGeneralProperties", "PropertyName=" + DataTools.gsStr2Sql("UseDeliveryTemplateCustomer") + " AND CMSID=1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) == -1)
			{
				var country = oClientInfo.oSessionCache.gsGetValue("DataView", "Info", "Global_CountryID", string.Empty);
				if (country.Length > 0)
				{
					lCustomer = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "CountryID=" + DataTools.gsStr2Sql(country), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// Reached only when the country has no default customer of its own. The group
					// is matched through the country's CountryGroup name.
					if (lCustomer == 0)
						lCustomer = DataMethods.glGetDBValue(oClientInfo, "cg.DefaultCustomer", "tdCountries c LEFT JOIN tdCountryGroups cg ON c.CountryGroup=cg.CountryGroupName", "c.CountryID=" + DataTools.gsStr2Sql(country), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				}
			}

            if (lCustomer == 0)
                lCustomer = oClientInfo.oSessionCache.glGetValue("DataView", "Info", "Global_CustomerID", 0);

            //Eine ID ist noch nicht bestimmt -> wir nehmen den Default aus der Länder-tabelle
			if (lCustomer == 0)
				lCustomer = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountries", "Webshopdefault=-1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            //Immer noch keine ID -> wir nehmen den Default aus der Ländergruppen-tabelle
			if (lCustomer == 0)
				lCustomer = DataMethods.glGetDBValue(oClientInfo, "DefaultCustomer", "tdCountryGroups", "WebshopDefault=-1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            //Immer noch keine ID -> wir nehmen den Default aus den allgemeinen Properties
            if (lCustomer == 0)
                lCustomer = GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer", null, 0, 0);

			return lCustomer;
		}
	}
}
