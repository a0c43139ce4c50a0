using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Base.ProductUnits;
using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.BusinessTasks.Sales.Prices
{
  /// <summary>Provides methods to get product prices translated from a cache table.</summary>
  public class PriceCache
  {
    /// <summary>Returns discount for the given product and quantity.</summary>
    /// <param name="oClientInfo">Client information and properties (wf)</param>
    /// <param name="lCustomerID">Customer ID (wf)</param>
    /// <param name="lProductID">Product ID (wf)</param>
    /// <param name="cQuantity">Quantity of the product (wf)</param>
    /// <param name="sQuantityUnit">Unit of measurement handled in the calling procedure</param>
    /// <param name="lVariantID">optional VariantID</param>
    public static decimal gcGetProductDiscount(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sQuantityUnit, int lVariantID = -1)
    {
      decimal cConversionFactor = 0.0m;
      bool bOperatorRatio = false;
      // The sign is dropped so negative quantities, such as returns, are priced and cached like
      // the same positive quantity.
      cQuantity = Math.Abs(cQuantity);
      ProductUnit.gbGetUnitConversion(oClientInfo, lProductID, ref cConversionFactor, ref bOperatorRatio, sQuantityUnit);
      // A true ratio flag or a zero factor multiplies. With a factor of 12, a quantity of 2
      // becomes 24 if the flag is set, and 24 becomes 2 if it is not. A zero factor gives a
      // quantity of 0 instead of a division by zero.
      if (bOperatorRatio || cConversionFactor == 0.0m) cQuantity = cQuantity * cConversionFactor;
      else cQuantity = cQuantity / cConversionFactor;

      // From here on the quantity is in the unit the factor converts to, and it is part of the
      // cache key.
      return gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID);
    }

    /// <summary>Returns the discount for the given product and quantity in sales unit.</summary>
    /// <param name="oClientInfo">Client information and properties (wf)</param>
    /// <param name="lCustomerID">Customer ID (wf)</param>
    /// <param name="lProductID">Product ID (wf)</param>
    /// <param name="cQuantity">Quantity of the product (wf)</param>
    /// <param name="lVariantID">optional VariantID</param>
    public static decimal gcGetProductDiscount(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, int lVariantID = -1)
    {
      dorrador.Sys.Data.Recordset oPriceCacheValues;
      string sConditions;
      decimal cPrice = 0.0m;

      // With the cache switched off the table is neither read nor written, and every call is
      // calculated anew.
      if (!bUseCache(oClientInfo)) return SalesPrices.gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID);
      // The quantity is part of the key, so every distinct quantity gets its own row. It is
      // formatted with Str the same way mFillCache stores it, so the lookup matches the inserted
      // row.
      sConditions = "CustomerID=" + lCustomerID + " AND ProductID=" + lProductID + " AND Quantity=" + Str(cQuantity) + " AND VariantID=" + lVariantID;
      oPriceCacheValues = DataMethods.grsGetDBRecordset(oClientInfo, "Discount,CacheDate", "tdPriceCache", sConditions, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (oPriceCacheValues.EOF)
      {
        decimal dummy = 0.0m;
        // One fill calculates and stores both price and discount. Only the discount is wanted
        // here, so the price goes into cPrice and the discount into dummy is thrown away.
        mFillCache(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID, ref dummy, ref cPrice);
        // Price not in Cache--> Base prices from Database.
        return cPrice;
      }
      // A single entry with another booking date empties the whole table, not just this row, so
      // all entries always share one booking date.
      if (oPriceCacheValues["CacheDate"].dtValue != oClientInfo.oClientProperties.dtBookingDate)
      {
        decimal dummy = 0.0m;
        gbClearCache(oClientInfo);
        // Cached Price, but not from the booking date --> Recalculate.
        mFillCache(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID, ref dummy, ref cPrice);
        return cPrice;
      }
      else return oPriceCacheValues[0].cValue;
    }

    /// <summary>Returns price for the given product and quantity.</summary>
    /// <param name="oClientInfo">Client information and properties (wf)</param>
    /// <param name="lCustomerID">Customer ID (wf)</param>
    /// <param name="lProductID">Product ID (wf)</param>
    /// <param name="cQuantity">Quantity of the product (wf)</param>
    /// <param name="sQuantityUnit">Unit of measurement handled in the calling procedure</param>
    /// <param name="lVariantID">optional VariantID</param>
    public static decimal gcGetProductPrice(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sQuantityUnit, int lVariantID = -1)
    {
      decimal cConversionFactor = 0.0m;
      decimal cPrice = 0.0m;
      bool bOperatorRatio = false;
      cQuantity = Math.Abs(cQuantity);
      // The sales unit of the product is the target of the conversion, so the quantity looked up
      // below is in sales units.
      string sSalesUnit = DataMethods.gsGetDBValue(oClientInfo, "SalesUnit", "tdProducts", "ProductID=" + lProductID);
      ProductUnit.gbGetUnitConversion(oClientInfo, lProductID, ref cConversionFactor, ref bOperatorRatio, sQuantityUnit, sSalesUnit);
      if (bOperatorRatio || cConversionFactor == 0.0m) cQuantity = cQuantity * cConversionFactor;
      else cQuantity = cQuantity / cConversionFactor;
      cPrice = gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID);
      
      // The price is scaled back with the same factor and direction as the quantity, so it fits
      // the caller's unit. A zero factor gives a price of 0.
      if (bOperatorRatio || cConversionFactor == 0.0m) return cPrice * cConversionFactor;
      else return cPrice / cConversionFactor;
    }

    /// <summary>Returns the price for the given product and quantity in sales unit.</summary>
    /// <param name="oClientInfo">Client information and properties (wf)</param>
    /// <param name="lCustomerID">Customer ID (wf)</param>
    /// <param name="lProductID">Product ID (wf)</param>
    /// <param name="cQuantity">Quantity of the product (wf)</param>
    /// <param name="lVariantID">optional VariantID</param>
    public static decimal gcGetProductPrice(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, int lVariantID = -1)
    {
      dorrador.Sys.Data.Recordset oPriceCacheValues;
      string sConditions;
      decimal cPrice = 0.0m;
 
      // With the cache switched off the table is neither read nor written, and every call is
      // calculated anew.
      if (!bUseCache(oClientInfo)) return SalesPrices.gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID);
      sConditions = "CustomerID=" + lCustomerID + " AND ProductID=" + lProductID + " AND Quantity=" + Str(cQuantity) + " AND VariantID=" + lVariantID;
      oPriceCacheValues = DataMethods.grsGetDBRecordset(oClientInfo, "Price,CacheDate", "tdPriceCache", sConditions, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (oPriceCacheValues.EOF)
      {
        decimal dummy = 0.0m;
        // The discount from the same fill is stored in the row but discarded here.
        mFillCache(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID, ref cPrice, ref dummy);
        // Price not in Cache--> Base prices from Database.
        return cPrice;
      }
      // A single entry with another booking date empties the whole table, not just this row, so
      // all entries always share one booking date.
      if (oPriceCacheValues["CacheDate"].dtValue != oClientInfo.oClientProperties.dtBookingDate)
      {
        decimal dummy = 0.0m;
        gbClearCache(oClientInfo);
        // Cached Price, but not from the booking date --> Recalculate.
        mFillCache(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID, ref cPrice, ref dummy);
        return cPrice;
      }
      else return oPriceCacheValues[0].cValue;
    }

    /// <summary>Deletes all entries in the PriceCache.</summary>
    /// <param name="oClientInfo">{required} {Structure} Client information like client, user, etc.</param>
    public static bool gbClearCache(ClientInfo oClientInfo)
    {
      // An empty condition deletes every row of the table.
      DataMethods2.glDBDelete(oClientInfo, "tdPriceCache", "");
      return true;
    }

    /// <summary>Returns cache state.</summary>
    /// <param name="oClientInfo">{required} {Structure} Client information and properties</param>
    /// <returns>cache state</returns>
    public static bool bUseCache(ClientInfo oClientInfo)
    {
      return get_bUseCache(oClientInfo);
    }

    /// <summary>Returns cache state.</summary>
    /// <param name="oClientInfo">{required} {Structure} Client information and properties</param>
    /// <returns>cache state</returns>
    public static bool get_bUseCache(ClientInfo oClientInfo)
    {
      // A value of -2 means the setting has not been read in this session yet. Once read, it is
      // kept for the rest of the session.
      int lUsePriceCache = oClientInfo.oSessionCache.glGetValue("Cache", "UsePriceCache", "Value", -2);
      if (lUsePriceCache == -2)
      {
        lUsePriceCache = GeneralProperties.glGetGeneralProperty(oClientInfo, "UsePriceCache");
        // Later calls in this session take the value from the session cache without reading the
        // general property again.
        oClientInfo.oSessionCache.gbSetValue("Cache", "UsePriceCache", "Value", lUsePriceCache);
      }
      return gbCBool(lUsePriceCache);
    }

    /// <summary>Sets cache state.</summary>
    /// <param name="oClientInfo">{required} {Structure} Client information and properties</param>
    /// <param name="bValue">cache state.</param>
    public static void set_bUseCache(ClientInfo oClientInfo, bool bValue)
    {
      // Only the general property is written here. A session that has already cached the setting
      // keeps its old value.
      GeneralProperties.gbSetGeneralProperty(oClientInfo, "UsePriceCache", glCInt(bValue));
    }

    /// <summary>Fills new cache entry.</summary>
    /// <param name="oClientInfo">Client information and properties (wf)</param>
    /// <param name="lCustomerID">Customer ID (wf)</param>
    /// <param name="lProductID">Product ID (wf)</param>
    /// <param name="lVariantID">VariantID (wf)</param>
    /// <param name="cQuantity">Quantity of the product.</param>
    /// <param name="cPrice">Price [out]</param>
    /// <param name="cDiscount">Discount [out]</param>
    private static void mFillCache(ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, int lVariantID, ref decimal cPrice, ref decimal cDiscount)
    {
      // Both values are calculated without the cache, so that one inserted row serves both the
      // price lookup and the discount lookup.
      cPrice = SalesPrices.gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID);
      cDiscount = SalesPrices.gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID);
      string sSQL = "INSERT INTO tdPriceCache(" +
        "CustomerID," + 
        "ProductID," + 
        "VariantID," +
        "Quantity," +
        "Price," +
        "Discount," +
        "CacheDate" +
        ")" +
        "VALUES (" + 
        lCustomerID + "," + 
        lProductID + "," +
        lVariantID + "," +
        Str(cQuantity) + "," +
        Str(cPrice) + "," +
        Str(cDiscount) + "," +
        DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) +
        ")";
      // The row is stamped with the current booking date. A different booking date later makes the
      // lookups clear the table.
      DataMethods2.glDBExecute(oClientInfo, sSQL);
    }
  }

}
