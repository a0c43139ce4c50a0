/*
 * Works out eBay delivery options and their shipping costs for a product. goGetDeliveryCollection
 * walks the site's eBay shipment conditions, fills a ShipmentCondition for each row with service
 * and location details, and prices each one through gsGetDeliveryCosts. The two cost methods
 * resolve the shipping location to a country ID and a country group, then call
 * mbGetShipmentCountryPrices and mbGetShipmentCountryGroupPrices, which read a base amount and
 * then overwrite it from scale tiers. Both price lookups pass the stored amounts through
 * mbConvertAmount, which adds or removes tax when the stored price type differs from the requested
 * one. Results are converted to the eBay currency when one is configured and returned as text with
 * two decimals.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace  dorrador.BusinessTasks.Sales.Ebay
{
	
	/// <summary>
	/// Holds no state; every member is static and reads its data through oClientInfo on each call.
	/// </summary>
	public class Delivery
	{
		
		/// <summary>
		/// Builds one ShipmentCondition for each eBay shipment condition of the current site;
		/// lVariantID defaults to 0 and is only passed on to the price calculation. An empty
		/// collection comes back when the site has no conditions.
		/// </summary>
		public static Collection goGetDeliveryCollection(ClientInfo oClientInfo, int lProductID, int lVariantID = 0)
		{
			int lSiteID = ToolFunctions.glGetCurrentSiteId(oClientInfo);
			Collection oDeliveries = new Collection();
			Recordset oRecset1 = null;
			// The inner join drops eBay conditions whose ShipmentConditionName has no matching
			// base shipment condition.
			Recordset oRecset = DataMethods.grsGetDBRecordset(oClientInfo, "esc.*,sc.ShipmentCondDesc", "tdebayShipmentConditions esc INNER JOIN tdShipmentConditions sc ON sc.ShipmentCondName=esc.ShipmentConditionName", "SiteID=" + lSiteID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!(oRecset.EOF))
			{
				ShipmentCondition oCond = new ShipmentCondition();
				oCond.lShipmentConditionID = oRecset.get_Item("ShipmentConditionID").lValue;
				oCond.sShippingLocationName = oRecset.get_Item("ShippingLocationName").sValue;
				oCond.lShippingServiceID = oRecset.get_Item("ShippingServiceID").lValue;
				oCond.sShipmentConditionName = oRecset.get_Item("ShipmentConditionName").sValue;
				
				// Looked up by site and the condition's ShippingServiceID; when no service row
				// matches, the service fields of oCond stay at their defaults.
				oRecset1 = DataMethods.grsGetDBRecordsetCache(oClientInfo, "ServiceDesc,Expedited,International,ServiceName", "tdebayShippingServices", "SiteID=" + lSiteID.ToString() + " AND ServiceID=" + oRecset.get_Item("ShippingServiceID").sValue, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!(oRecset1.EOF))
				{
					// Columns are read by position, following the field list above: 0 ServiceDesc,
					// 1 Expedited, 2 International, 3 ServiceName. Reordering that list changes
					// which value lands in which field.
					oCond.sShippingServiceName = oRecset1.get_Item(3).sValue;
					oCond.sShippingServiceDesc = oRecset1.get_Item(0).sValue;
					// Expedited and International are read as integers and turned into booleans.
					oCond.bShippingServiceExpedited = DataTypeFunctions.gbCBool(oRecset1.get_Item(1).lValue);
					oCond.bShippingServiceInternational = DataTypeFunctions.gbCBool(oRecset1.get_Item(2).lValue);
				}
				oRecset1.Close();
				
				oCond.sShippingLocationDesc = DataMethods.gsGetDBValueCache(oClientInfo, "LocationDesc", "tdebayShippingLocations", "SiteID=" + lSiteID.ToString() + " AND LocationName=" + DataTools.gsStr2Sql(oRecset.get_Item("ShippingLocationName").sValue), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				// Each condition is priced separately with the same product and variant, so every
				// delivery option carries its own shipping cost string.
				oCond.sPrice = gsGetDeliveryCosts(oClientInfo, oRecset.get_Item("ShipmentConditionName").sValue, oRecset.get_Item("ShippingLocationName").sValue, lProductID, lVariantID);
				
				oDeliveries.Add(oCond, "");
				oRecset.MoveNext();
			}
			oRecset.Close();
			return oDeliveries;
		}
		
		/// <summary>
		/// Returns the shipping sales price for one condition and location as a number string with
		/// two decimals; an empty condition or location name yields the formatted "0".
		/// </summary>
		public static string gsGetDeliveryCosts(ClientInfo oClientInfo, string sShipmentConditionName, string sShippingLocationName, int lProductID, int lVariantID = 0)
		{
			decimal cSalesAmount = 0;
			decimal cPurchaseAmount = 0;
			string sValue = "0";
			decimal cCalculationAmount = 0;
			
			if (!string.IsNullOrEmpty(sShipmentConditionName))
			{
				if (!string.IsNullOrEmpty(sShippingLocationName))
				{
					// The country ID and the country group come from the same eBay shipment
					// country row of the location; either may be empty, and each non-empty one
					// triggers its own price lookup below.
					string sCountryID = DataMethods.gsGetDBValueCache(oClientInfo, "CountryID", "tdebayShipmentCountries", "ShippingLocationName=" + DataTools.gsStr2Sql(sShippingLocationName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					string sCountryGroupName = DataMethods.gsGetDBValueCache(oClientInfo, "CountryGroupName", "tdebayShipmentCountries", "ShippingLocationName=" + DataTools.gsStr2Sql(sShippingLocationName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					int lCalculationBase = 0;
					decimal cProductWeight = DataMethods.gcGetDBValue(oClientInfo, "ProductWeight", "tdProducts", "ProductID = " + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					// The price list comes from the customer named in the ebayPriceCustomerID
					// property; when that customer has no price list (0), the list of the
					// Template_WebShopCustomer customer is used.
					int lTmp = GeneralProperties.glGetGeneralProperty(oClientInfo, "ebayPriceCustomerID", 0, 0, 0);
					int lPriceListID = DataMethods.glGetDBValue(oClientInfo, "PriceListID", "tdCustomers", "CustomerID = " + lTmp.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lPriceListID == 0)
					{
						lTmp = GeneralProperties.glGetGeneralProperty(oClientInfo, "Template_WebShopCustomer", 0, 0, 0);
						lPriceListID = DataMethods.glGetDBValue(oClientInfo, "PriceListID", "tdCustomers", "CustomerID = " + lTmp.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					}
					
					// ISNULL maps a missing VariantID to 0, so the default lVariantID of 0 matches
					// product rows stored without a variant. When no row matches, the sales price
					// is 0.
					decimal cSalesPrice = DataMethods.gcGetDBValue(oClientInfo, "plp.Price", "tdPriceLists pl INNER JOIN tdPriceListProducts plp ON pl.PriceListID=plp.PriceListID", "pl.PriceListID= " + lPriceListID + " AND plp.ProductID=" + lProductID.ToString() + " AND ISNULL(plp.VariantID,0)=" + lVariantID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					
					
					lCalculationBase = DataMethods.glGetDBValue(oClientInfo, "CalculationBase", "tdShipmentConditions", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentConditionName), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
					
					// CalculationBase picks what the scale tiers are compared against: 0 uses the
					// sales price, 1 the product weight, and any other value leaves
					// cCalculationAmount at 0.
					if (lCalculationBase == 0)
					{
						cCalculationAmount = cSalesPrice;
					}
					else if (lCalculationBase == 1)
					{
						cCalculationAmount = cProductWeight;
					}
					
					// Both lookups receive -1 as the target price type. When a country ID and a
					// country group both exist, the group lookup runs second and resets both
					// amounts to zero before filling them, so its result is the one kept.
					if (!(string.IsNullOrEmpty(sCountryID)))
					{
						mbGetShipmentCountryPrices(oClientInfo, sShipmentConditionName, sCountryID, -1, cCalculationAmount, ref cSalesAmount, ref cPurchaseAmount, lProductID, lVariantID);
					}
					if (!(string.IsNullOrEmpty(sCountryGroupName)))
					{
						mbGetShipmentCountryGroupPrices(oClientInfo, sShipmentConditionName, sCountryGroupName, -1, cCalculationAmount, ref cSalesAmount, ref cPurchaseAmount, lProductID, lVariantID);
					}
					// Only the sales amount is used here; the purchase amount is filled but not
					// returned.
					sValue = DataTypeFunctions.gsCStr(cSalesAmount);
					
					string sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
					string sEbayPrices = DataMethods.gsGetDBValueCache(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName=" + DataTools.gsStr2Sql("ebayCurrency"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					
					// Conversion runs only when the ebayCurrency property is set and differs from
					// the internal currency of the current period, with the booking date as the
					// rate date. Example: internal EUR and ebayCurrency GBP converts; EUR for both
					// leaves the value as it is.
					if (!string.IsNullOrEmpty(sEbayPrices))
					{
						if (!(sInternalCurrency == sEbayPrices))
						{
							sValue = DataTypeFunctions.gsCStr(Currencies.gcCurrConvert(oClientInfo, DataTypeFunctions.gcCCur(sValue), oClientInfo.oClientProperties.dtBookingDate, sInternalCurrency, 0, sEbayPrices, 0, true));
						}
					}
				}
			}
			return DataTypeFunctions.gsFormatNumber(sValue, 2);
		}
		
		/// <summary>
		/// Follows the same path as gsGetDeliveryCosts but returns the purchase amount. No price
		/// list or calculation base is read, so cCalculationAmount stays 0 and a scale row replaces
		/// the base amounts only when its ScaleAmount, after conversion, is zero or less.
		/// </summary>
		public static string gsGetDeliveryPurchaseCosts(ClientInfo oClientInfo, string sShipmentConditionName, string sShippingLocationName, int lProductID, int lVariantID = 0)
		{
			decimal cSalesAmount = 0;
			decimal cPurchaseAmount = 0;
			string sValue = "0";
			decimal cCalculationAmount = 0;
			
			if (!string.IsNullOrEmpty(sShipmentConditionName))
			{
				if (!string.IsNullOrEmpty(sShippingLocationName))
				{
					string sCountryID = DataMethods.gsGetDBValueCache(oClientInfo, "CountryID", "tdebayShipmentCountries", "ShippingLocationName=" + DataTools.gsStr2Sql(sShippingLocationName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					string sCountryGroupName = DataMethods.gsGetDBValueCache(oClientInfo, "CountryGroupName", "tdebayShipmentCountries", "ShippingLocationName=" + DataTools.gsStr2Sql(sShippingLocationName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					int lCalculationBase = 0;
					
					if (!(string.IsNullOrEmpty(sCountryID)))
					{
						mbGetShipmentCountryPrices(oClientInfo, sShipmentConditionName, sCountryID, -1, cCalculationAmount, ref cSalesAmount, ref cPurchaseAmount, lProductID, lVariantID);
					}
					if (!(string.IsNullOrEmpty(sCountryGroupName)))
					{
						mbGetShipmentCountryGroupPrices(oClientInfo, sShipmentConditionName, sCountryGroupName, -1, cCalculationAmount, ref cSalesAmount, ref cPurchaseAmount, lProductID, lVariantID);
					}
					sValue = DataTypeFunctions.gsCStr(cPurchaseAmount);
					
					string sInternalCurrency = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
					string sEbayPrices = DataMethods.gsGetDBValueCache(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName=" + DataTools.gsStr2Sql("ebayCurrency"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (!string.IsNullOrEmpty(sEbayPrices))
					{
						if (!(sInternalCurrency == sEbayPrices))
						{
							sValue = DataTypeFunctions.gsCStr(Currencies.gcCurrConvert(oClientInfo, DataTypeFunctions.gcCCur(sValue), oClientInfo.oClientProperties.dtBookingDate, sInternalCurrency, 0, sEbayPrices, 0, true));
						}
					}
				}
			}
			return DataTypeFunctions.gsFormatNumber(sValue, 2);
		}
		
		/// <summary>
		/// Fills cSalesAmount and cPurchaseAmount for one condition and country: first the base
		/// price from the quantity-0 price row, then the scale tiers. On a failed conversion or
		/// query it logs the message and returns false, and the amounts keep whatever had been set
		/// before the failure.
		/// </summary>
		private static bool mbGetShipmentCountryPrices(ClientInfo oClientInfo, string sShipmentCondName, string sCountryID, int lPriceType, decimal cCalculationAmount, ref decimal cSalesAmount, ref decimal cPurchaseAmount, int lProductID, int lVariantID)
		{
			
			try
			{
				// Reset first, so a condition without a matching row leaves both amounts at zero
				// instead of the caller's values.
				cPurchaseAmount = 0;
				cSalesAmount = 0;
				int lSiteID = GeneralProperties.glGetGeneralProperty(oClientInfo, "ebaySiteId", 0, 0, 0);
				
				Recordset oRecset = null;
				int lPriceTypeAmount = 0;
				decimal cConvertedAmount = 0;
				
				int lCalculationBase = DataMethods.glGetDBValue(oClientInfo, "CalculationBase", "tdShipmentConditions", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				// Because sp.Quantity is tested in the WHERE clause, a country row is only
				// returned together with a quantity-0 price row.
				oRecset = DataMethods.grsGetDBRecordset(oClientInfo, "sc.PriceType,sc.ExemptPriceType,sc.ExemptAmount,sp.Price,PurchaseAmount", "tdShipmentCountries sc LEFT JOIN tdShipmentCountryPrices sp ON sp.ShipmentCondName=sc.ShipmentCondName AND sp.CountryID=sc.CountryID", "sp.Quantity=0 AND sc.ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName) + " AND sc.CountryID=" + DataTools.gsStr2Sql(sCountryID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				// Only the first row is read; its PriceType governs every conversion below.
				if (!(oRecset.EOF))
				{
					cSalesAmount = oRecset.get_Item("Price").cValue;
					cPurchaseAmount = oRecset.get_Item("PurchaseAmount").cValue;
					lPriceTypeAmount = oRecset.get_Item("PriceType").lValue;
				}
				oRecset.Close();
				
				
				// Both base amounts are converted in place from the stored PriceType to
				// lPriceType.
				if (!(mbConvertAmount(oClientInfo, lProductID, sCountryID, cSalesAmount, lPriceTypeAmount, lPriceType, ref cSalesAmount)))
				{
					throw new Exception("Werte konnte nicht konvertiert werden!");
				}
				
				if (!(mbConvertAmount(oClientInfo, lProductID, sCountryID, cPurchaseAmount, lPriceTypeAmount, lPriceType, ref cPurchaseAmount)))
				{
					throw new Exception("Werte konnte nicht konvertiert werden!");
				}
				
				oRecset = DataMethods.grsGetDBRecordset(oClientInfo, "ScaleAmount,PurchaseAmount,SalesAmount", "tdShipmentCountryScalePrices", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName) + " AND CountryID=" + DataTools.gsStr2Sql(sCountryID), "", "ScaleAmount", PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				// Every tier whose threshold is at or below cCalculationAmount overwrites both
				// amounts, so the last qualifying row read wins. Example with tiers read as 0, 50,
				// 100 and an amount of 75: rows 0 and 50 both qualify, and row 50's amounts are
				// returned. The tier amounts are taken as stored, without conversion.
				while (!(oRecset.EOF))
				{
					cConvertedAmount = oRecset.get_Fields("ScaleAmount").cValue;
					// With CalculationBase 0 the threshold is a price, so it goes through the same
					// tax conversion as the amounts; for weight (1) it is compared unchanged.
					if (lCalculationBase == 0)
					{
						if (!(mbConvertAmount(oClientInfo, lProductID, sCountryID, cConvertedAmount, lPriceTypeAmount, lPriceType, ref cConvertedAmount)))
						{
							throw new Exception("Werte konnte nicht konvertiert werden!");
						}
					}
					
					if (cCalculationAmount >= cConvertedAmount)
					{
						cPurchaseAmount = oRecset.get_Item("PurchaseAmount").cValue;
						cSalesAmount = oRecset.get_Item("SalesAmount").cValue;
						oRecset.MoveNext();
					}
					else
					{
						oRecset.MoveNext();
					}
				}
				oRecset.Close();
				return true;
			}
			catch (Exception exc)
			{
				oClientInfo.LogSysEvent(exc.Message);
				return false;
			}
		}
		
		/// <summary>
		/// Does the same for a country group: the base comes from the tdShipmentCountryGroups row,
		/// the tiers from tdShipmentCountryGroupPrices, with the same overwrite rule and the same
		/// logging and false result on failure.
		/// </summary>
		private static bool mbGetShipmentCountryGroupPrices(ClientInfo oClientInfo, string sShipmentCondName, string sCountryGroupName, int lPriceType, decimal cCalculationAmount, ref decimal cSalesAmount, ref decimal cPurchaseAmount, int lProductID, int lVariantID)
		{
			
			
			try
			{
				cPurchaseAmount = 0;
				cSalesAmount = 0;
				int lPriceTypeAmount = 0;
				decimal cConvertedAmount = 0;
				
				int lCalculationBase = DataMethods.glGetDBValue(oClientInfo, "CalculationBase", "tdShipmentConditions", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				Recordset oRecset = DataMethods.grsGetDBRecordset(oClientInfo, "ExemptPriceType,ExemptAmount,PurchaseAmount,SalesAmount,PriceType", "tdShipmentCountryGroups", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName) + " AND CountryGroupName=" + DataTools.gsStr2Sql(sCountryGroupName), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!(oRecset.EOF))
				{
					cSalesAmount = oRecset.get_Item("SalesAmount").cValue;
					cPurchaseAmount = oRecset.get_Item("PurchaseAmount").cValue;
					lPriceTypeAmount = oRecset.get_Item("PriceType").lValue;
				}
				oRecset.Close();
				
				// A group has no country ID, so an empty string is passed and the tax lookup runs
				// without a country.
				if (!(mbConvertAmount(oClientInfo, lProductID, "", cSalesAmount, lPriceTypeAmount, lPriceType, ref cSalesAmount)))
				{
					throw new Exception("Werte konnte nicht konvertiert werden!");
				}
				
				if (!(mbConvertAmount(oClientInfo, lProductID, "", cPurchaseAmount, lPriceTypeAmount, lPriceType, ref cPurchaseAmount)))
				{
					throw new Exception("Werte konnte nicht konvertiert werden!");
				}
				
				
				
				
				oRecset = DataMethods.grsGetDBRecordset(oClientInfo, "ScaleAmount,PurchaseAmount,SalesAmount", "tdShipmentCountryGroupPrices", "ShipmentCondName=" + DataTools.gsStr2Sql(sShipmentCondName) + " AND CountryGroupName=" + DataTools.gsStr2Sql(sCountryGroupName), "", "ScaleAmount", PublicEnums.wfEnumDataSources.wfDataSourceData);
				
				
				while (!(oRecset.EOF))
				{
					cConvertedAmount = oRecset.get_Fields("ScaleAmount").cValue;
					if (lCalculationBase == 0)
					{
						if (!(mbConvertAmount(oClientInfo, lProductID, "", cConvertedAmount, lPriceTypeAmount, lPriceType, ref cConvertedAmount)))
						{
							throw new Exception("Werte konnte nicht konvertiert werden!");
						}
					}
					if (cCalculationAmount >= cConvertedAmount)
					{
						cPurchaseAmount = oRecset.get_Item("PurchaseAmount").cValue;
						cSalesAmount = oRecset.get_Item("SalesAmount").cValue;
						oRecset.MoveNext();
					}
					else
					{
						oRecset.MoveNext();
					}
				}
				oRecset.Close();
				return true;
			}
			catch (Exception exc)
			{
				oClientInfo.LogSysEvent(exc.Message);
				return false;
			}
			
		}
		
		/// <summary>
		/// Moves cAmount between price types by tax. When lAmountPriceType equals lPriceType the
		/// amount is returned unchanged; otherwise tax is computed on it and added when the stored
		/// type is -1, or subtracted for any other stored type. If a tax lookup throws, it logs the
		/// message, returns false and leaves cConvertedAmount untouched.
		/// </summary>
		private static bool mbConvertAmount(ClientInfo oClientInfo, int lProductID, string sCountryID, decimal cAmount, int lAmountPriceType, int lPriceType, ref decimal cConvertedAmount)
		{
			// The tax group is always resolved for variant 0 of the product.
			int lVariantID = 0;
			try
			{
				if (!(lPriceType == lAmountPriceType))
				{
					int lTaxGroup = Tax.glGetTaxGroup(oClientInfo, true, lProductID, lVariantID, sCountryID, -1);
					// The tax key is taken for today's date, not the booking date.
					int lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroup, sCountryID, DateTime.Today);
					decimal cTaxValue = Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cAmount, lAmountPriceType == -1);
					
					// Every call in this class passes -1 as lPriceType, so from them the addition
					// is not reached, and a stored type other than -1 is reduced by its tax.
					// Example: a stored 11.90 with a tax value of 1.90 becomes 10.00.
					if (lAmountPriceType == -1)
					{
						cAmount = cAmount + cTaxValue;
					}
					else
					{
						cAmount = cAmount - cTaxValue;
					}
				}
				
				cConvertedAmount = cAmount;
				return true;
			}
			catch (Exception exc)
			{
				oClientInfo.LogSysEvent(exc.Message);
				return false;
			}
		}
	}
}
