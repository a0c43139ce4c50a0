/*
 * Works out sales prices, discounts and quantity scale breakpoints for a customer and product by
 * reading price tables and trying sources in a fixed order. gcGetProductPrice tries the project
 * price, customer price, price list, price-group matrix and a markup on the valuation price, and
 * returns the first nonzero result after gcConvertPrice has applied unit factor, currency, tax and
 * rounding. A price hit records its source in the session cache under SalesPrices/ProductPrice.
 * gcGetProductDiscount reads that entry to decide whether discounts apply, so the price lookup has
 * to run first. Lists and matrices are resolved through replacement, action and base chains
 * checked by gbValid.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.Prices
   {

   /// <summary>
   /// Klasse zur Ermittlung von Preisen und Rabatten im Verkauf
   /// </summary>
   public class SalesPrices
      {

      #region "Customer Price"

      /// <summary>
      /// Ermittelt den Kunden- bzw. Projektpreis
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Produktes</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] Nettopreis?</param>
      /// <param name="dtDate">[In] Preisgültigkeitsdatum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="cConversion">[Out] Mengenkonversion</param>
      /// <param name="bDirection">[Out] Richtung der Konversion</param>
      /// <param name="dCurrRate">[In, Optional] Währungskurs</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Kundenpreis</returns>
      public static decimal gcGetCustomerProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, ref decimal cConversion, bool bDirection, double dCurrRate = 0, int lVariantID = -1)
         {
         // Returns the customer-specific scale price, or 0. A tdProductCustomers row for the
         // customer and product must exist, and it supplies the decimals, the currency and an
         // optional customer unit. A variant row is tried before the VariantID=0 row. Within each,
         // the row with the largest Quantity not above the requested quantity wins: rows at 1, 10
         // and 50 with quantity 20 leave 1 and 10, and the descending sort puts 10 first. Event
         // handlers may change the price before it is converted.
         decimal cReturnPrice = 0;
         Recordset oRecordset;

         // Customer and product condition shared by the header query and the variant query, and
         // extended further down for the base-variant query.
         string sFilter = "CustomerID=" +
                          lCustomerID.ToString() +
                          " AND ProductID=" +
                          lProductID.ToString();

         
         // Suchen des Preises 
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "PriceDecimals,CurrUnit,CustomerUnit", "tdProductCustomers", sFilter, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         // Without a header row the method returns 0 before any event is raised, so the
         // after-event at the end is reached only for customers that have such a row.
         if (oRecordset.EOF)
            return 0;

         bool bCustomerPriceType;
         string sPriceCurrUnit;
         decimal cCustomerConversion = 0;
         bool bCustomerDirection = false;
         // When a customer unit is set, the customer's scale quantities are compared in that unit.
         // The requested quantity is therefore converted before the lookup, and the factor and
         // direction are kept so mcConvertPriceCustomerUnit can scale the found price back.
         string sCustomerUnit = oRecordset["CustomerUnit"].sValue;
         if (sCustomerUnit.bIsNotNullOrEmpty())
            {
            gbGetUnitConversion(oClientInfo, lProductID, sCustomerUnit, ref cCustomerConversion, ref bCustomerDirection);
            // Direction true with a nonzero factor divides; otherwise the quantity is multiplied.
            // Factor 12 and quantity 24 give 2 when the direction is true and 288 when it is
            // false. A factor of 0 takes the multiplication branch and yields quantity 0.
            if ((bCustomerDirection) && (cCustomerConversion != 0))
               cQuantity /= cCustomerConversion;
            else
               cQuantity *= cCustomerConversion;
            }

         // Currency of the stored customer prices; gcConvertPrice converts from it when it differs
         // from sCurrUnit.
         sPriceCurrUnit = oRecordset.get_Fields("CurrUnit").sValue;
         // Net or gross is taken from the customer master, not from the product-customer row.
         // Nonzero becomes true, which gcConvertPrice treats as a gross source price.
         bCustomerPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
         // lDecimals is a ref parameter, so the caller's value is replaced here even when no price
         // is found below.
         lDecimals = oRecordset.get_Fields("PriceDecimals").lValue;
         oRecordset.Close();

         // Only a real variant ID gets its own lookup; 0 and the default -1 go straight to the
         // base-variant query.
         if ((lVariantID != 0) &&
             ((lVariantID != -1)))
            {
            // The variant query appends to sFilter without storing the result, so the later
            // base-variant filter is still built from the plain customer and product condition.
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo,
                                                        "Price,PriceID",
                                                        "tdProductCustomerPrices",
                                                        sFilter + " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND VariantID=" + lVariantID.ToString(),
                                                        "",
                                                        "Quantity DESC",
                                                        PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               cReturnPrice = oRecordset.get_Fields("Price").cValue;
               // Universeller Hook -> Javascript Einstiegspunkt!
               DynamicObject oObject = new DynamicObject();
               oObject.set_Prop("CustomerID", lCustomerID);
               oObject.set_Prop("ProductID", lProductID);
               oObject.set_Prop("VariantID", lVariantID);
               oObject.set_Prop("Quantity", cQuantity);
               oObject.set_Prop("PriceID", oRecordset["PriceID"].lValue);
               oObject.set_Prop("Price", cReturnPrice);
               // Handlers receive the found PriceID and Price and may replace Price. A handler
               // that sets it to 0 makes this branch fall through to the base-variant lookup.
               Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetCustomerProductPrice", "", oObject);
               cReturnPrice = oObject.get_cProp("Price", 0);
               
               // The session entry Type=CustomerPrice is what gcGetProductDiscount checks against
               // the NoDiscountsOnCustomerPrices property.
               if (cReturnPrice != 0)
                  {
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "CustomerPrice");
                  // Here gcConvertPrice rounds to lDecimals before mcConvertPriceCustomerUnit
                  // scales and rounds again. The base-variant path below instead defers rounding
                  // when a customer unit is set.
                  cReturnPrice = gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bCustomerPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
                  cReturnPrice = mcConvertPriceCustomerUnit(oClientInfo, sCustomerUnit, cReturnPrice, bCustomerDirection, cCustomerConversion, lDecimals, sCurrUnit);
                  return cReturnPrice;
                  }
               }
            }

         // Base-variant lookup with the quantity bound. When a customer unit is set, the quantity
         // here is already in that unit.
         sFilter = sFilter +
                   " AND Quantity<=" +
                   DataTypeFunctions.Str(cQuantity) +
                   " AND VariantID=0";
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price, PriceID", "tdProductCustomerPrices", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (!oRecordset.EOF)
            {
            cReturnPrice = oRecordset.get_Fields("Price").cValue;
            // Universeller Hook -> Javascript Einstiegspunkt!
            DynamicObject oObject = new DynamicObject();
            oObject.set_Prop("CustomerID", lCustomerID);
            oObject.set_Prop("ProductID", lProductID);
            oObject.set_Prop("VariantID", 0);
            oObject.set_Prop("Quantity", cQuantity);
            oObject.set_Prop("PriceID", oRecordset["PriceID"].lValue);
            oObject.set_Prop("Price", cReturnPrice);
            // Same event name as in the variant branch, but handlers see VariantID 0, which marks
            // a base-variant hit.
            Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetCustomerProductPrice", "", oObject);
            cReturnPrice = oObject.get_cProp("Price", 0);
                  
            if (cReturnPrice != 0)
               {
               oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "CustomerPrice");
               // Passing 99 as decimals makes gcConvertPrice skip rounding, so rounding happens
               // once, after scaling to the customer unit. Take factor 12, direction false, two
               // decimals and 0.123 per unit: rounding after scaling gives 1.476 → 1.48, while
               // rounding first would give 0.12 × 12 = 1.44.
               if (sCustomerUnit.bIsNotNullOrEmpty())
                  {
                  cReturnPrice = gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bCustomerPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, 99, cConversion, bDirection);
                  cReturnPrice = mcConvertPriceCustomerUnit(oClientInfo, sCustomerUnit, cReturnPrice, bCustomerDirection, cCustomerConversion, lDecimals, sCurrUnit);
                  }
               else
                  {
                  // Without a customer unit the price is rounded to the header's decimals inside
                  // gcConvertPrice, and no further scaling applies.
                  cReturnPrice = gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bCustomerPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
                  }
               return cReturnPrice;
               }
            }

         // Universeller Hook -> Javascript Ausstiegspunkt!
         DynamicObject oObject2 = new DynamicObject();
         // Reached when no nonzero customer price remains. After-event handlers may supply Price,
         // which is returned as is, without currency, tax or unit conversion; otherwise 0 is
         // returned. Quantity is the converted value and VariantID the value passed in.
         oObject2.set_Prop("CustomerID", lCustomerID);
         oObject2.set_Prop("ProductID", lProductID);
         oObject2.set_Prop("VariantID", lVariantID);
         oObject2.set_Prop("Quantity", cQuantity);
         Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPrices", "GetCustomerProductPrice", "", oObject2);
         return oObject2.get_cProp("Price", 0);
         }

      /// <summary>
      /// Scales a price that was found for a customer-unit quantity back by the customer unit
      /// factor, then rounds it. With an empty customer unit the price comes back unchanged and
      /// unrounded.
      /// </summary>
      private static decimal mcConvertPriceCustomerUnit(Sys.Data.ClientInfo oClientInfo, string sCustomerUnit, decimal cPrice, bool bDir2, decimal cConv2, int lDecimals, string sCurrUnit)
         {
         if (sCustomerUnit.bIsNotNullOrEmpty())
            {
            // Uses the same direction rule as the quantity conversion in
            // gcGetCustomerProductPrice, so the price is divided or multiplied by the factor in
            // the same way the quantity was.
            if ((bDir2) && (cConv2 != 0))
               cPrice /= cConv2;
            else
               cPrice *= cConv2;

            // A value of -1 selects the currency rounding of sCurrUnit through
            // Currencies.gcCurrRound. Any other value is cast to short and used as the number of
            // decimals.
            if (lDecimals == -1)
               cPrice = Currencies.gcCurrRound(oClientInfo, cPrice, sCurrUnit);
            else
               cPrice = DataTypeFunctions.gcRound(cPrice, (short)lDecimals);
            }

         return cPrice;
         }

      #endregion

      #region "Project Price"

      /// <summary>
      /// Preis eines Produktes aus der Projekt-Preisliste;
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lProjectID">[In] ID des Projektes</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] 1 = Preis brutto; 0 = Preis netto</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="cConversion">[Out] Umrechnungsfaktor der Mengeneinheiten</param>
      /// <param name="bDirection">[Out] Richtung</param>
      /// <param name="dCurrRate">[Optional]Umrechnungskurs</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Preis; 0, falls nicht gefunden</returns>
      public static decimal gcGetProjectProductPrice(Sys.Data.ClientInfo oClientInfo, int lProjectID, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, ref decimal cConversion, bool bDirection, double dCurrRate = 0, int lVariantID = -1)
         {
         // Returns the project's scale price for the product, or 0. It returns 0 when the project
         // is missing, when the date lies outside the project's price period, when the product has
         // no tdProductProjects row, or when no nonzero price is stored. Decimals and currency
         // come from the tdProductProjects row; net or gross comes from the customer master.
         // Unlike the customer price, no event is raised here.
         string sFilter;
         decimal cReturnPrice;
         Recordset oRecordset;

         // Den Gültigkeitszeitraum des Projektes ermitteln
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "PricesValidFrom,PricesValidTo", "tdProjects", "ProjectID=" + lProjectID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         // Unknown project: no price.
         if (oRecordset.EOF)
            return 0;

         // Each bound applies only when gbDate accepts it as a set date. Both comparisons are
         // strict, so a date equal to a bound is still inside the period, while a date one day
         // before PricesValidFrom returns 0.
         if ((DataTypeFunctions.gbDate(oRecordset["PricesValidFrom"].dtValue)) &&
             (dtDate < oRecordset["PricesValidFrom"].dtValue))
            return 0;
         if ((DataTypeFunctions.gbDate(oRecordset["PricesValidTo"].dtValue)) &&
             (dtDate > oRecordset["PricesValidTo"].dtValue))
            return 0;

         // Project and product condition shared by the header query and both price queries.
         sFilter = "ProjectID=" + lProjectID.ToString() +
                   " AND ProductID=" + lProductID.ToString();

         // Preis aus der Projektpreisliste ermitteln 
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, 
                                                    "PriceDecimals,CurrUnit",
                                                    "tdProductProjects", 
                                                    sFilter,
                                                    "",
                                                    "",
                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);

         // Without a project-product header there are no decimals or currency, so no price is
         // returned.
         if (oRecordset.EOF)
            return 0;

         string sPriceCurrUnit = oRecordset.get_Fields("CurrUnit").sValue;

         // The price type comes from the customer passed in, not from the project, and is used as
         // the source type in gcConvertPrice.
         bool bProductPriceType = DataMethods.glGetDBValue(oClientInfo, "PriceType", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
         // Overwrites the caller's decimals before it is known whether a price exists.
         lDecimals = oRecordset.get_Fields("PriceDecimals").lValue;

         oRecordset.Close();

         // Variant-specific project price first; 0 and -1 skip it.
         if ((lVariantID != 0) &&
             ((lVariantID != -1)))
            {
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdProductProjectPrices", sFilter + " AND VariantID=" + lVariantID.ToString(), "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               cReturnPrice = oRecordset.get_Fields("Price").cValue;
               oRecordset.Close();
               oRecordset = null;
               // A stored 0 does not count as a price and falls through to the base-variant query.
               if (cReturnPrice != 0)
                  {
                  // Records Type=ProjectPrice in the session. gcGetProductDiscount treats only
                  // PriceList and CustomerPrice specially, so this entry leaves discounts
                  // unaffected.
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "ProjectPrice");
                  return gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bProductPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
                  }
               }
            else
               {
               oRecordset.Close();
               oRecordset = null;
               }
            }

         // Base-variant scale price: the largest Quantity not above the requested quantity.
         sFilter = sFilter + " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND VariantID=0";
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdProductProjectPrices", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (!oRecordset.EOF)
            {
            cReturnPrice = oRecordset.get_Fields("Price").cValue;
            oRecordset.Close();
            oRecordset = null;
            if (cReturnPrice != 0)
               {
               oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "ProjectPrice");
               return gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bProductPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
               }
            }
         else
            {
            oRecordset.Close();
            oRecordset = null;
            }

         // A return of 0 lets gcGetProductPrice continue with the customer price.
         return 0;
         }

      #endregion

      #region "Price List Price"

      /// <summary>
      /// Preis aus der Preisliste des Kunden ermitteln;
      /// </summary>
      /// <remarks>Rückgabewert 0, falls kein Preis gefunden wurde</remarks>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] 1 = Preis brutto; 0 = Preis netto</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="cConversion">[Out] Umrechnungsfaktor der Mengeneinheiten</param>
      /// <param name="bDirection">[Out] Richtung</param>
      /// <param name="dCurrRate">[Optional] Umrechnungskurs</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Preis; 0, falls nicht gefunden</returns>
      public static decimal gcGetPriceListProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, double dCurrRate = 0, int lVariantID = -1)
         {
         // Overload without a project; it passes project 0, so the project price list is skipped.
         return gcGetPriceListProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, 0, dCurrRate, lVariantID);
         }

      /// <summary>
      /// Preis aus der Preisliste des Kunden ermitteln unter Berücksichtigung des Projektes;
      /// </summary>
      /// <remarks>Rückgabewert 0, falls kein Preis gefunden wurde</remarks>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] 1 = Preis brutto; 0 = Preis netto</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="cConversion">[Out] Umrechnungsfaktor der Mengeneinheiten</param>
      /// <param name="bDirection">[Out] Richtung</param>
      /// <param name="lProjectID">[In] Projekt (0 = kein Projekt)</param>
      /// <param name="dCurrRate">[Optional] Umrechnungskurs</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Preis; 0, falls nicht gefunden</returns>
      public static decimal gcGetPriceListProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, int lProjectID, double dCurrRate = 0, int lVariantID = -1)
         {
         // Uses the division from the client properties.
         return gcGetPriceListProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, lProjectID, oClientInfo.oClientProperties.lDivisionNr, dCurrRate, lVariantID);
         }

      /// <summary>
      /// Preis aus der Preisliste des Kunden ermitteln unter Berücksichtigung des Projektes;
      /// </summary>
      /// <remarks>Rückgabewert 0, falls kein Preis gefunden wurde</remarks>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] 1 = Preis brutto; 0 = Preis netto</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="cConversion">[Out] Umrechnungsfaktor der Mengeneinheiten</param>
      /// <param name="bDirection">[Out] Richtung</param>
      /// <param name="lProjectID">[In] Projekt (0 = kein Projekt)</param>
      /// <param name="lDivisionNr">[In] Mandant</param>
      /// <param name="dCurrRate">[Optional] Umrechnungskurs</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Preis; 0, falls nicht gefunden</returns>
      public static decimal gcGetPriceListProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, int lProjectID, int lDivisionNr, double dCurrRate = 0, int lVariantID = -1)
         {
         // Chooses a price list in a fixed order and takes the first one that is set and accepted
         // by gbValid. The order is the project's list, the list for the customer and the
         // product's ProductGroup, the customer's division-specific list, the customer's own list,
         // lists along the customer group tree, and the division's list. The chosen list, or 0, is
         // handed to the list-ID overload, which returns 0 for 0.
         int lPriceList = 0;
         if (lProjectID != 0)
            {
            // A project list rejected by gbValid, because it is inactive or outside
            // ValidFrom/ValidTo, falls back to the next source rather than ending the search.
            lPriceList = DataMethods.glGetDBValueCache(oClientInfo, "Pricelist", "tdProjects", "ProjectID=" + lProjectID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if ((lPriceList != 0) &&
                (gbValid(oClientInfo, lPriceList, dtDate, true) == false))
               lPriceList = 0;
            }

         string sCustomerGroup;
         if (lPriceList == 0)
            {
            // sPriceGroup holds the product's ProductGroup value, which is the key of the
            // customer's product-group entry.
            string sPriceGroup = DataMethods.gsGetDBValueCache(oClientInfo, "ProductGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            lPriceList = DataMethods.glGetDBValueCache(oClientInfo, "PricelistID", "tdProductGroupCustomers", "CustomerID=" + lCustomerID.ToString() + " AND ProductGroup=" + sPriceGroup.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if ((lPriceList != 0) &&
                (gbValid(oClientInfo, lPriceList, dtDate, true) == false))
               lPriceList = 0;
            }

         if (lPriceList == 0)
            {
            // The customer's list for the given division.
            lPriceList = DataMethods.glGetDBValueCache(oClientInfo, "Pricelist", "tdCustomerDivisionData", "CustomerID=" + lCustomerID.ToString() + " AND DivisionNr=" + lDivisionNr.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if ((lPriceList != 0) &&
                (gbValid(oClientInfo, lPriceList, dtDate, true) == false))
               lPriceList = 0;
            }

         if (lPriceList == 0)
            {
            // The customer's general list, independent of the division.
            lPriceList = DataMethods.glGetDBValueCache(oClientInfo, "PricelistID", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if ((lPriceList != 0) &&
                (gbValid(oClientInfo, lPriceList, dtDate, true) == false))
               lPriceList = 0;
            }

         if (lPriceList == 0)
            {
            // Starts from the customer's group, which an event handler in gsGetCustomerGroup may
            // supply, and moves to further groups found by shortening the tree value. At each
            // group the division-specific group list is tried before the group's own list.
            sCustomerGroup = gsGetCustomerGroup(oClientInfo, lCustomerID, lDivisionNr);
            while (sCustomerGroup.bIsNotNullOrEmpty())
               {
               lPriceList = DataMethods.glGetDBValue(oClientInfo, "Pricelist", "tdCustomerGroupDivisionData", "CustomerGroup=" + DataTools.gsStr2Sql(sCustomerGroup) + " AND DivisionNr=" + lDivisionNr.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
               // gbValid returns false for list 0, so a missing entry and a rejected list both
               // leave 0 here.
               if (gbValid(oClientInfo, lPriceList, dtDate, true) == false)
                  lPriceList = 0;
               if (lPriceList != 0)
                  break;

               lPriceList = DataMethods.glGetDBValue(oClientInfo, "PricelistID", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (gbValid(oClientInfo, lPriceList, dtDate, true) == false)
                  lPriceList = 0;
               if (lPriceList != 0)
                  break;

               // Next group: the last five characters of the CustomerGroupTree value are cut off,
               // and the group stored with that shortened tree value is tried. A tree value of 15
               // characters becomes 10. A value shorter than 10 characters ends the walk, and so
               // does an empty group name from the lookup.
               sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (StringFunctions.Len(sCustomerGroup) < 10)
                  break;
               sCustomerGroup = StringFunctions.Left(sCustomerGroup, StringFunctions.Len(sCustomerGroup) - 5);
               sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + sCustomerGroup.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               }
            }

         // Last resort: the division's list, found by a DivisionID equal to lDivisionNr.
         if (lPriceList == 0)
            {
            lPriceList = DataMethods.glGetDBValue(oClientInfo, "PricelistID", "tdDivisions", "DivisionID=" + lDivisionNr.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if ((lPriceList != 0) &&
                (gbValid(oClientInfo, lPriceList, dtDate, true) == false))
               lPriceList = 0;
            }

         // lPriceList can still be 0 here; the list-ID overload then returns 0.
         return gcGetPriceListProductPrice(oClientInfo, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, lPriceList, dCurrRate, lVariantID);
         }

      /// <summary>
      /// Preis aus der angegebenen Preisliste ermitteln.
      /// </summary>
      /// <remarks>Rückgabewert 0, falls kein Preis gefunden wurde</remarks>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] 1 = Preis brutto; 0 = Preis netto</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="cConversion">[Out] Umrechnungsfaktor der Mengeneinheiten</param>
      /// <param name="bDirection">[Out] Richtung</param>
      /// <param name="lPriceList">[In] ID  der Preisliste</param>
      /// <param name="dCurrRate">[Optional] Umrechnungskurs</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Preis; 0, falls nicht gefunden</returns>
      public static decimal gcGetPriceListProductPrice(Sys.Data.ClientInfo oClientInfo, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, int lPriceList, double dCurrRate, int lVariantID)
         {
         // Returns the scale price from the given list, or 0, after resolving the list with
         // glGetPriceList. The variant price is tried first, then VariantID=0, each taking the
         // largest Quantity not above the requested one. The list header supplies decimals,
         // currency and net or gross. After conversion, an after-event may change the price and
         // the decimals.
         Recordset oRecordset;
         decimal cReturnPrice;
         string sPriceCurrUnit = "";
         bool bPriceListPriceType = false;

         if (lPriceList != 0)
            {

            lPriceList = glGetPriceList(oClientInfo, lPriceList, dtDate, lProductID);

            cReturnPrice = 0;
            string sFilter;
            // Any nonzero ID, including -1, is used in the VariantID filter. gcGetProductPrice
            // passes IDs already mapped by mlGetMainVariantID, which turns -1 into 0.
            if (lVariantID != 0)
               {
               sFilter = "PriceListID=" + lPriceList.ToString() +
                         " AND ProductID=" + lProductID.ToString() +
                         " AND Quantity<=" +
                         DataTypeFunctions.Str(cQuantity) +
                         " AND VariantID=" +
                         lVariantID.ToString();
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdPriceListProducts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);

               if (!oRecordset.EOF)
                  {
                  cReturnPrice = oRecordset.get_Fields("Price").cValue;
                  // Records PriceList as the source together with the effective list ID;
                  // gcGetProductDiscount uses these to check NoDiscounts.
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "PriceList");
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "PriceList", lPriceList);
                  }
               oRecordset.Close();
               oRecordset = null;
               }

            // A stored variant price of 0 counts as missing and falls back to the base variant.
            if (cReturnPrice == 0)
               {
               sFilter = "PriceListID=" + lPriceList.ToString() +
                         " AND ProductID=" + lProductID.ToString() +
                         " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) +
                         " AND VariantID=0";
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdPriceListProducts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!oRecordset.EOF)
                  {
                  cReturnPrice = oRecordset.get_Fields("Price").cValue;
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "PriceList");
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "PriceList", lPriceList);
                  }
               oRecordset.Close();
               oRecordset = null;
               }

            // Header values are read only when a price was found. Without a header row the
            // currency stays empty and the price type stays net.
            if (cReturnPrice != 0)
               {
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "PriceType,CurrUnit,PriceDecimals,GrossTaxKey", "tdPriceLists", "PriceListID=" + lPriceList.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!oRecordset.EOF)
                  {
                  lDecimals = oRecordset.get_Fields("PriceDecimals").lValue;
                  sPriceCurrUnit = oRecordset.get_Fields("CurrUnit").sValue;
                  bPriceListPriceType = oRecordset.get_Fields("PriceType").lValue != 0;
                     
                  // Der vom Produkt vorgegebene Steuerschlüssel ist nur für Nettopreise vorgesehen
                  if ((bPriceListPriceType) && (!bPriceType) && (oRecordset["GrossTaxKey"].lValue == -1))
                     {
                     // Replaces the caller's tax key with one derived from the product's tax group
                     // (taxation 1, no EU country) at the booking date. A gross list price is then
                     // reduced to net with that key.
                     int lGenTaxGroup = Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, "");
                     lTaxKey = Sys.Main.Tax.glGetTaxKey(oClientInfo, lGenTaxGroup, "", oClientInfo.oClientProperties.dtBookingDate);
                     }
                  }
               oRecordset.Close();
               oRecordset = null;

               // Written again after the header read, with the same values as at the hit.
               oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "PriceList");
               oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "PriceList", lPriceList);
               // Converts from the list's currency and price type to the caller's.
               cReturnPrice = gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bPriceListPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);

               // After-event handlers see the converted price and decimals and may return
               // different ones; both values are read back.
               DynamicObject oObject = new DynamicObject();
               oObject.set_Prop("ProductID", lProductID);
               oObject.set_Prop("PriceList", lPriceList);
               oObject.set_Prop("Price", cReturnPrice);
               oObject.set_Prop("Decimals", lDecimals);

               Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPrices", "GetPriceListProductPrice", "", oObject);
               cReturnPrice = oObject.get_cProp("Price", 0);
               lDecimals = oObject.get_lProp("Decimals", 0);

               return cReturnPrice;
               }
            }

         return 0;
         }

      /// <summary>
      /// Preis aus der angegebenen Preisliste ermitteln; die Menge wird vorher aus der Mengeneinheit umgerechnet.
      /// </summary>
      /// <remarks>Rückgabewert 0, falls kein Preis gefunden wurde</remarks>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="sCurrUnit">[In] Währung</param>
      /// <param name="bPriceType">[In] 1 = Preis brutto; 0 = Preis netto</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lTaxKey">[In] Steuerschlüssel</param>
      /// <param name="lDecimals">[Out] Nachkommastellen</param>
      /// <param name="sQuantityUnit">[In] Mengeneinheit</param>
      /// <param name="lPriceList">[In] ID  der Preisliste</param>
      /// <param name="dCurrRate">[In] Umrechnungskurs</param>
      /// <param name="lVariantID">[In] Variante</param>
      /// <returns>Preis; 0, falls nicht gefunden</returns>
      public static decimal gcGetPriceListProductPrice(Sys.Data.ClientInfo oClientInfo, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, string sQuantityUnit, int lPriceList, double dCurrRate, int lVariantID)
         {
         // Overload for a quantity given in sQuantityUnit. The quantity is converted into the
         // product's price unit first, then the list-ID overload is called with the same factor
         // and direction for price scaling.
         decimal cConversion = 0;
         bool bDirection = false;

         // Negative quantities are looked up by their absolute value.
         cQuantity = System.Math.Abs(cQuantity);
         gbGetUnitConversion(oClientInfo, lProductID, sQuantityUnit, ref cConversion, ref bDirection);
         // Direction true or a zero factor multiplies; otherwise the quantity is divided. Factor 6
         // with direction true turns 3 into 18; with direction false, 18 becomes 3.
         if ((bDirection == true) || (cConversion == 0))
            cQuantity *= cConversion;
         else
            cQuantity /= cConversion;

         return gcGetPriceListProductPrice(oClientInfo, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, lPriceList, dCurrRate, lVariantID);
         }

      #endregion

      #region "Price Matrix Price"

      /// <summary>
      /// Gets the product price, based on a price matrix.
      /// </summary>
      public static decimal gcGetPriceGroupMatrixProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, double dCurrRate = 0)
         {
         // Overload without a project.
         return gcGetPriceGroupMatrixProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, 0, dCurrRate);
         }

      /// <summary>
      /// Gets the product price, based on a price matrix.
      /// </summary>
      public static decimal gcGetPriceGroupMatrixProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, int lProjectID, double dCurrRate = 0)
         {
         // Overload using the division from the client properties.
         return gcGetPriceGroupMatrixProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, lProjectID, dCurrRate, oClientInfo.oClientProperties.lDivisionNr);
         }

      /// <summary>
      /// Gets the product price, based on a price matrix.
      /// </summary>
      public static decimal gcGetPriceGroupMatrixProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, int lProjectID, double dCurrRate, int lDivisionNr)
         {

         // Returns a price from tdPriceMatrix for a pair of customer price group and product price
         // group, or 0. Both groups must be found. The customer group comes from the project, the
         // customer or the customer group tree; the product group comes from the product, its
         // product group tree or its manufacturer. Header values come from tdPriceGroupsCustomers
         // for the customer price group.
         string sPriceGroupCustomer;
         if (lProjectID != 0)
            sPriceGroupCustomer = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProjects", "ProjectID=" + lProjectID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         else
            sPriceGroupCustomer = "";

         string sCustomerGroup;

         // The project's group takes precedence; an empty value falls back to the customer's
         // PriceGroup.
         if (sPriceGroupCustomer.bIsNullOrEmpty())
            sPriceGroupCustomer = DataMethods.gsGetDBValueCache(oClientInfo, "PriceGroup", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

         if (sPriceGroupCustomer.bIsNullOrEmpty())
            {
            // Walks the customer group tree, cutting five characters per step as in
            // gcGetPriceListProductPrice, and stops at the first group with a PriceGroup.
            sCustomerGroup = gsGetCustomerGroup(oClientInfo, lCustomerID, lDivisionNr);
            while (sCustomerGroup.bIsNotNullOrEmpty())
               {
               sPriceGroupCustomer = DataMethods.gsGetDBValueCache(oClientInfo, "PriceGroup", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (sPriceGroupCustomer.bIsNotNullOrEmpty())
                  break;

               sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (StringFunctions.Len(sCustomerGroup) < 10)
                  break;
               sCustomerGroup = StringFunctions.Left(sCustomerGroup, StringFunctions.Len(sCustomerGroup) - 5);
               sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + sCustomerGroup.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               }
            }

         string sPriceGroupProduct;
         string sPriceGroupName;
         string sCurrUnitMatrix = "";
         bool bPriceGroupCustomerPriceType = false;
         Recordset oRecordset;
         string sFilter;
         int lManufacturerID;

         // Product price group: the product's own value first.
         sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (sPriceGroupProduct.bIsNullOrEmpty())
            {
            sPriceGroupName = DataMethods.gsGetDBValue(oClientInfo, "ProductGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (sPriceGroupName.bIsNotNullOrEmpty())
               {
               sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProductGroups", "ProductGroupName=" + sPriceGroupName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (sPriceGroupProduct.bIsNotNullOrEmpty())
                  break;

               // sCustomerGroup is reused here to hold the ProductGroupTree value. The product
               // group found under the shortened tree value is tried next, and a value under ten
               // characters ends the walk.
               sCustomerGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sPriceGroupName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (StringFunctions.Len(sCustomerGroup) < 10)
                  break;
               sCustomerGroup = StringFunctions.Left(sCustomerGroup, StringFunctions.Len(sCustomerGroup) - 5);
               sPriceGroupName = DataMethods.gsGetDBValueCache(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupTree=" + sCustomerGroup.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               }
            }

         // The manufacturer's price group is the last product-side source.
         if (sPriceGroupProduct.bIsNullOrEmpty())
            {
            lManufacturerID = DataMethods.glGetDBValue(oClientInfo, "ManufacturerID", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lManufacturerID != 0)
               sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdManufacturers", "ManufacturerID=" + lManufacturerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

         // A matrix price needs both sides; with either group missing the method returns 0.
         if ((sPriceGroupCustomer.bIsNotNullOrEmpty()) && (sPriceGroupProduct.bIsNotNullOrEmpty()))
            {
            // Without a header row the currency stays empty, the type stays net and lDecimals
            // keeps its value.
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo,
                                                       "CurrUnit,PriceDecimals,PriceType",
                                                       "tdPriceGroupsCustomers",
                                                       "PriceGroupName=" + sPriceGroupCustomer.gs2Sql(),
                                                       "",
                                                       "",
                                                       PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               sCurrUnitMatrix = oRecordset.get_Fields("CurrUnit").sValue;
               bPriceGroupCustomerPriceType = oRecordset.get_Fields("PriceType").bValue;
               lDecimals = oRecordset.get_Fields("PriceDecimals").lValue;
               }
            oRecordset.Close();
            // Through the descending sort, the largest matrix quantity not above the requested
            // quantity wins.
            sFilter = "PriceGroupCustomer=" + sPriceGroupCustomer.gs2Sql() +
                      " AND PriceGroupProduct=" + sPriceGroupProduct.gs2Sql() +
                      " AND Quantity<=" + DataTypeFunctions.Str(cQuantity);
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdPriceMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               // A NULL price skips to the final 0. A stored 0 is converted and returned as 0,
               // which callers also treat as no price.
               if (!DataTypeFunctions.IsDBNull(oRecordset.get_Fields("Price").Value))
                  {
                  decimal cReturnPrice = oRecordset.get_Fields("Price").cValue;
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "PriceMatrix");
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "PriceGroupCustomer", sPriceGroupCustomer);
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "PriceGroupProduct", sPriceGroupProduct);
                  return gcConvertPrice(oClientInfo, cReturnPrice, sCurrUnitMatrix, bPriceGroupCustomerPriceType, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
                  }
               }
            oRecordset.Close();
            }
         return 0;
         }

      #endregion

      #region "Markup Price"

      /// <summary>
      /// Gets the product markup price.
      /// </summary>
      public static decimal gcGetPriceMarkupProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, double dCurrRate = 0)
         {
         // Overload with variant 0 and division 0, so only the product's base valuation price is
         // read.
         return gcGetPriceMarkupProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, dCurrRate, 0, 0);
         }

      /// <summary>
      /// Gets the product markup price.
      /// </summary>
      public static decimal gcGetPriceMarkupProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, decimal cConversion, bool bDirection, double dCurrRate, int lVariantID, int lDivisionNr)
         {
         // Returns the valuation price raised by the product's PriceMarkup percentage, or 0 when
         // no markup is set.
         decimal cReturnPrice = 0;
         decimal cMarkup;

         cMarkup = DataMethods.gcGetDBValue(oClientInfo, "PriceMarkup", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (cMarkup != 0)
            {
            // Markup prices are rounded to two decimals in gcConvertPrice, and the caller sees
            // lDecimals 2.
            lDecimals = 2;
            // Reads the valuation price from the most specific tdProductStockInfo row first. The
            // order is variant and division, variant with division 0, base variant with the
            // division, then base variant with division 0. Each later query runs only while the
            // price is still 0.
            if (lVariantID > 0 &&
                lDivisionNr > 0)
               cReturnPrice = DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND DivisionNr=" + lDivisionNr.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if ((cReturnPrice == 0) &&
                (lVariantID > 0))
               cReturnPrice = DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString() + " AND DivisionNr=0", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if ((cReturnPrice == 0) &&
                (lDivisionNr > 0))
               cReturnPrice = DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=" + lProductID.ToString() + " AND VariantID=0 AND DivisionNr=" + lDivisionNr.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (cReturnPrice == 0)
               cReturnPrice = DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", "ProductID=" + lProductID.ToString() + " AND VariantID=0 AND DivisionNr=0", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Percentage markup: a valuation price of 80 with PriceMarkup 25 gives 80 × 125 / 100
            // = 100, and a markup of -10 gives 72. If no valuation price is found the result is 0,
            // but Type is still written as PriceMarkup.
            cReturnPrice = cReturnPrice * (100 + cMarkup) / 100;
            oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductPrice", "Type", "PriceMarkup");

            // Price conversion
            string sPriceCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, Sys.Main.Period.glDate2Period(oClientInfo, dtDate));
            // The source is the internal currency of the period that contains dtDate, treated as a
            // net price.
            return gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, false, sCurrUnit, bPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
            }

         return 0;
         }

      #endregion

      #region "Initial Price"

      /// <summary>
      /// Gets the product price.
      /// </summary>
      public static decimal gcGetProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, int lVariantID = -1)
         {
         // Overload with no quantity unit; the next overload then uses the product's SalesUnit.
         return gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, lVariantID, "");
         }

      /// <summary>
      /// Gets the product price.
      /// </summary>
      public static decimal gcGetProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, int lVariantID, string sUnit)
         {
         // Derives the currency, net or gross and the tax key from the customer master, and prices
         // at the booking date. Returns 0 for an unknown customer.
         int lDecimals;
         int lTaxKey;
         int lTaxGroup;
         int lTaxation;


         Recordset oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "CurrencyUnit,PriceType,TaxEUCountry,Taxation", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (oRecordset.EOF)
            return 0;

         // The tax group comes from the product, the customer's taxation and the customer's EU
         // country; the tax key is taken for the booking date.
         lTaxation = oRecordset["Taxation"].lValue;
         lTaxGroup = Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, lTaxation, oRecordset["TaxEUCountry"].sValue);
         lTaxKey = Sys.Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, oRecordset["TaxEUCountry"].sValue, oClientInfo.oClientProperties.dtBookingDate);
         // An empty unit defaults to the product's SalesUnit, so the quantity is read as sales
         // units.
         if (sUnit.bIsNullOrEmpty())
            sUnit = DataMethods.gsGetDBValue(oClientInfo, "SalesUnit", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

         lDecimals = 2;
         // The literal 0 binds to dCurrRate, not to a project ID, because the argument after it is
         // a string.
         return gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, oRecordset["CurrencyUnit"].sValue, oRecordset["PriceType"].bValue,
            oClientInfo.oClientProperties.dtBookingDate, lTaxKey, ref lDecimals, 0, sUnit, lVariantID);
         }

      /// <summary>
      /// Gets the product price.
      /// </summary>
      public static decimal gcGetProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, double dCurrRate = 0, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Overload without a project.
         return gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, 0, dCurrRate, sQuantityUnit, lVariantID);
         }

      /// <summary>
      /// Gets the product price.
      /// </summary>
      public static decimal gcGetProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, int lProjectID, double dCurrRate = 0, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Overload with the division from the client properties.
         return gcGetProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, lProjectID, oClientInfo.oClientProperties.lDivisionNr, dCurrRate, sQuantityUnit, lVariantID);
         }

      /// <summary>
      /// Gets the product price.
      /// </summary>
      public static decimal gcGetProductPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lDecimals, int lProjectID, int lDivisionNr, double dCurrRate = 0, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Central price search. It returns the first nonzero price from an event handler, the
         // project price, the customer price, the price list, the price-group matrix or the markup
         // price, each already converted to sCurrUnit and bPriceType. It returns 0 when none
         // applies. lDecimals reports the rounding used by the source that answered.
         decimal cReturnPrice;

         decimal cConversion = 0;
         bool bDirection = false;


         try
            {
            // -1 means rounding by currency; sources that read their own decimals overwrite it.
            lDecimals = -1;

            cQuantity = System.Math.Abs(cQuantity);
            // The quantity is converted into the product's price unit. cConversion and bDirection
            // are handed on so each source can scale its per-unit price.
            gbGetUnitConversion(oClientInfo, lProductID, sQuantityUnit, ref cConversion, ref bDirection);
            if ((bDirection == true) || (cConversion == 0))
               cQuantity *= cConversion;
            else
               cQuantity /= cConversion;

            // -1 and 0 become 0. Other IDs are replaced by their MainVariantID; a variant without
            // such a row becomes 0 and is priced as the base product.
            if (lVariantID != 0)
               lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);

            // Universeller Hook -> Javascript Einstiegspunkt!
            DynamicObject oObject = new DynamicObject();
            oObject.set_Prop("CustomerID", lCustomerID);
            oObject.set_Prop("ProductID", lProductID);
            oObject.set_Prop("Quantity", cQuantity);
            oObject.set_Prop("CurrUnit", sCurrUnit);
            oObject.set_Prop("PriceType", DataTypeFunctions.glCInt(bPriceType));
            oObject.set_Prop("Date", dtDate);
            oObject.set_Prop("TaxKey", lTaxKey);
            oObject.set_Prop("Decimals", lDecimals);
            oObject.set_Prop("Conversion", cConversion);
            oObject.set_Prop("Direction", DataTypeFunctions.glCInt(bDirection));
            oObject.set_Prop("CurrRate", dCurrRate);
            oObject.set_Prop("VariantID", lVariantID);
            oObject.set_Prop("ProjectID", lProjectID);
            oObject.set_Prop("DivisionNr", lDivisionNr);
            // Before-event: a handler that returns true and either sets a nonzero Price or sets
            // DoCancel ends the search with that value, unconverted. DoCancel without a Price
            // returns 0.
            if (Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetProductPrice", "", oObject))
               {
               cReturnPrice = oObject.get_cProp("Price", 0);
               if ((cReturnPrice != 0) ||
                   (oObject.get_bProp("DoCancel", false)))
                  {
                  return cReturnPrice;
                  }
               }

            // The project price is tried only when a project is given; 0 from it continues the
            // search.
            if (lProjectID != 0)
               {
               cReturnPrice = gcGetProjectProductPrice(oClientInfo, lProjectID, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, ref cConversion, bDirection, dCurrRate, lVariantID);
               if (cReturnPrice != 0)
                  {
                  return cReturnPrice;
                  }
               }

            // The customer price is tried even when a project exists but gave no price.
            cReturnPrice = gcGetCustomerProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, ref cConversion, bDirection, dCurrRate, lVariantID);
            if (cReturnPrice != 0)
               {
               return cReturnPrice;
               }

            // Nullpreis? Dann nur dieser aus dem Kundenpreis
            if (Sys.Main.GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "CustomerProductNullPrices", false))
               {
               // With CustomerProductNullPrices set, any tdProductCustomerPrices row for the
               // customer and product, of any variant or quantity, stops the search with 0. A
               // customer price of 0 is therefore not replaced by a list price.
               if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductCustomerPrices", "CustomerID=" + lCustomerID.ToString() + " AND ProductID=" + lProductID.ToString()))
                  return 0;
               }

            // Universeller Hook -> Javascript Ausstiegspunkt!
            oObject.set_Prop("Price", cReturnPrice);
            // Second hook, before the price lists. Only DoCancel returns the handler's Price; a
            // Price set without DoCancel is replaced by the price-list result on the next line.
            if (Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetProductPriceBeforePricelistPrice", "", oObject))
               {
               cReturnPrice = oObject.get_cProp("Price", 0);
               if ((oObject.get_bProp("DoCancel", false)))
                  {
                  return cReturnPrice;
                  }
               }

            // The price list is chosen by project, customer, group and division as described in
            // that overload.
            cReturnPrice = gcGetPriceListProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, lProjectID, lDivisionNr, dCurrRate, lVariantID);
            if (cReturnPrice != 0)
               {
               return cReturnPrice;
               }

            // The matrix price needs both a customer price group and a product price group.
            cReturnPrice = gcGetPriceGroupMatrixProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, lProjectID, dCurrRate, lDivisionNr);
            if (cReturnPrice != 0)
               {
               return cReturnPrice;
               }

            // Markup is the last source; only products with PriceMarkup set produce a value.
            cReturnPrice = gcGetPriceMarkupProductPrice(oClientInfo, lCustomerID, lProductID, cQuantity, sCurrUnit, bPriceType, dtDate, lTaxKey, ref lDecimals, cConversion, bDirection, dCurrRate, lVariantID, lDivisionNr);
            if (cReturnPrice != 0)
               {
               return cReturnPrice;
               }

            return 0;
            }
         catch (Exception e)
            {
            // The message is written to the client's system event log before the exception is
            // rethrown to the caller.
            oClientInfo.LogSysEvent(e.Message);
            throw e;
            }
         }

      #endregion

      #region "Product Price 2"

      /// <summary>
      /// Gets the product price.
      /// </summary>
      public static decimal gcGetProductPrice2(Sys.Data.ClientInfo oClientInfo, int lPriceList, int lProductID, decimal cQuantity, DateTime dtDate, ref int lDecimals, string sQuantityUnit = "", int lTaxBusinessPartner = 1, string sEUCountry = "", int nUsePriceType = 0, int lVariantID = -1, DateTime dtDeliveryDate = new DateTime())
         {
         // Prices from a given price list only: no customer, project or hook sources, and the
         // session cache is not touched. The result stays in the list's currency. nUsePriceType
         // chooses net or gross: 0 keeps the list's type, 1 forces net and 2 forces gross. The tax
         // key comes from the product's tax group at the delivery date.
         decimal cReturnPrice;
         Recordset oRecordset;
         string sFilter;

         string sPriceCurrUnit = "";
         bool bPriceListPriceType = false;
         string sTargetCurrUnit;
         bool bTargetPriceType = false;
         double dCurrRate;
         int lTax = 0, lTaxKey;

         decimal cConversion = 0;
         bool bDirection = false;

         try
            {
            // Decimals start at -1 and stay there when no price is found.
            lDecimals = -1;

            cQuantity = System.Math.Abs(cQuantity);
            gbGetUnitConversion(oClientInfo, lProductID, sQuantityUnit, ref cConversion, ref bDirection);
            if ((bDirection == true) || (cConversion == 0))
               cQuantity *= cConversion;
            else
               cQuantity /= cConversion;

            if (lVariantID != 0)
               lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);

            // Kundenspezifische Preisliste suchen
            if (lPriceList != 0)
               {
               // Resolves replacement, action and base lists for the product, as in the other list
               // lookups.
               lPriceList = glGetPriceList(oClientInfo, lPriceList, dtDate, lProductID);

               cReturnPrice = 0;
               if (lVariantID != 0)
                  {
                  sFilter = "PriceListID=" + lPriceList.ToString() +
                            " AND ProductID=" + lProductID.ToString() +
                            " AND Quantity<=" +
                            DataTypeFunctions.Str(cQuantity) +
                            " AND VariantID=" +
                            lVariantID.ToString();
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdPriceListProducts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);

                  if (!oRecordset.EOF)
                     cReturnPrice = oRecordset.get_Fields("Price").cValue;

                  oRecordset.Close();
                  oRecordset = null;
                  }

               if (cReturnPrice == 0)
                  {
                  sFilter = "PriceListID=" + lPriceList.ToString() +
                            " AND ProductID=" + lProductID.ToString() +
                            " AND Quantity<=" +
                            DataTypeFunctions.Str(cQuantity) +
                            " AND VariantID=0";
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Price", "tdPriceListProducts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (!oRecordset.EOF)
                     cReturnPrice = oRecordset.get_Fields("Price").cValue;

                  oRecordset.Close();
                  oRecordset = null;
                  }

               // The header is read only after a hit; a missing header leaves an empty currency
               // and a net type.
               if (cReturnPrice != 0)
                  {
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "PriceType,CurrUnit,PriceDecimals", "tdPriceLists", "PriceListID=" + lPriceList.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (!oRecordset.EOF)
                     {
                     lDecimals = oRecordset.get_Fields("PriceDecimals").lValue;
                     sPriceCurrUnit = oRecordset.get_Fields("CurrUnit").sValue;
                     bPriceListPriceType = oRecordset.get_Fields("PriceType").bValue;
                     }

                  oRecordset.Close();
                  oRecordset = null;

                  // Preisliste
                  sTargetCurrUnit = sPriceCurrUnit;
                  // nUsePriceType 0 keeps the list's net or gross type and uses the business
                  // partner's taxation; 1 and 2 use taxation 1. Other values leave net as the
                  // target and the tax group at 0.
                  switch (nUsePriceType)
                     {
                     case 0:
                        bTargetPriceType = bPriceListPriceType;
                        lTax = Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, lTaxBusinessPartner, sEUCountry);
                        break;
                     case 1:
                        bTargetPriceType = false;
                        lTax = Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, sEUCountry);
                        break;
                     case 2:
                        bTargetPriceType = true;
                        lTax = Sys.Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, 1, sEUCountry);
                        break;
                     }

                  // falls das Liefer Datum nicht initialisiert wurde, nehmen wir den Buchungsdatum
                  if (!DataTypeFunctions.gbDate(dtDeliveryDate))
                     dtDeliveryDate = dtDate;
                  // An unset delivery date (the default new DateTime()) falls back to dtDate, so
                  // the tax key is taken for the delivery date whenever one is given.
                  lTaxKey = Sys.Main.Tax.glGetTaxKey(oClientInfo, lTax, "", dtDeliveryDate);
                  dCurrRate = 0;
                  // Source and target currency are the same, so no currency conversion happens;
                  // only tax, rounding and unit scaling apply.
                  return gcConvertPrice(oClientInfo, cReturnPrice, sPriceCurrUnit, bPriceListPriceType, sTargetCurrUnit, bTargetPriceType, lTaxKey, dCurrRate, dtDate, lDecimals, cConversion, bDirection);
                  }
               }

            return 0;
            }
         catch (Exception e)
            {
            oClientInfo.LogSysEvent(e.Message);
            throw e;
            }
         }

      #endregion

      #region "Product Scaled Price"

      /// <summary>
      /// Returns all valid scales for a product
      /// </summary>
      public static string gsGetProductScaledPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, DateTime dtDate, int lVariantID = -1)
         {
         return gsGetProductScaledPrice(oClientInfo, lCustomerID, lProductID, dtDate, lVariantID, oClientInfo.oClientProperties.lDivisionNr);
         }

      /// <summary>
      /// Returns all valid scales for a product
      /// </summary>
      public static string gsGetProductScaledPrice(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, DateTime dtDate, int lVariantID, int lDivisionNr)
         {
         // Builds a semicolon list of the quantities at which a price or discount changes,
         // starting with 0, then sorted and deduplicated by msSort. Customer-specific price scales
         // are used when present, otherwise those of the customer's price list. Customer discount
         // scales are added. The discount list's scales are added only when neither customer
         // prices nor customer discounts exist.
         Recordset oRecordset;
         string sFilter;
         string sSortString = "";

         try
            {
            if (lCustomerID != 0)
               {
               // Erst die Preise für den Kunden für eventuell variantenspezifische
               // Konditionen
               if (lVariantID != 0)
                  {
                  // dahin auch die Mutter prüfen
                  lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);
                  }

               // A variant with no customer price rows falls back to the base variant's rows.
               if (lVariantID != 0)
                  {
                  oRecordset = DataMethods.grsGetDBRecordset
                  (
                     oClientInfo, "Quantity", "tdProductCustomerPrices",
                     "CustomerID=" + lCustomerID.ToString() + " AND ProductID = " + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString()
                     , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData
                  );

                  if (oRecordset.EOF)
                     oRecordset = DataMethods.grsGetDBRecordset(
                                       oClientInfo, "Quantity", "tdProductCustomerPrices",
                                       "CustomerID=" + lCustomerID.ToString() + " AND ProductID = " + lProductID.ToString() + " AND VariantID=0"
                                       , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData
                                    );
                  }
               else
                  oRecordset = DataMethods.grsGetDBRecordset(
                                    oClientInfo, "Quantity", "tdProductCustomerPrices",
                                    "CustomerID=" + lCustomerID.ToString() + " AND ProductID = " + lProductID.ToString() + " AND VariantID=0"
                                    , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData
                                 );

               bool bPriceFound;
               // No customer price scales: the customer's PriceListID, or the first valid list
               // along the customer group tree, supplies the scales.
               if (oRecordset.EOF)
                  {
                  // Alle Staffelmengen

                  int lPriceList = DataMethods.glGetDBValue(oClientInfo, "PriceListID", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                  // Wenn das die Tochter ist, muß es für den Main genauso nachgesehen werden
                  // und sobald was gefunden wird, wird die Suche abgebrochen
                  if (lPriceList == 0)
                     {
                     // Only the tdCustomerGroups list is tried at each group here; the walk cuts
                     // five characters per step, as in the price lookup.
                     string sCustomerGroup = gsGetCustomerGroup(oClientInfo, lCustomerID, lDivisionNr);
                     while (sCustomerGroup.bIsNotNullOrEmpty())
                        {
                        lPriceList = DataMethods.glGetDBValue(oClientInfo, "PricelistID", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (gbValid(oClientInfo, lPriceList, dtDate, true) == false)
                           lPriceList = 0;
                        if (lPriceList != 0)
                           break;

                        sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (StringFunctions.Len(sCustomerGroup) < 10)
                           break;
                        sCustomerGroup = StringFunctions.Left(sCustomerGroup, StringFunctions.Len(sCustomerGroup) - 5);
                        sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + sCustomerGroup.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                     }

                  // The scales come from the effective list after replacement, action and base
                  // resolution for this product.
                  int lEffectivePriceList = glGetPriceList(oClientInfo, lPriceList, dtDate, lProductID);

                  if (lVariantID != 0)
                     {
                     sFilter = "PriceListID=" + lEffectivePriceList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString();
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdPriceListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                     if (oRecordset.EOF)
                        {
                        sFilter = "PriceListID=" + lEffectivePriceList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=0";
                        oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdPriceListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                     }
                  else
                     {
                     sFilter = "PriceListID=" + lEffectivePriceList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=0";
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdPriceListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                     }

                  // Remembers whether customer-specific prices exist; the discount list below is
                  // consulted only when they do not.
                  bPriceFound = false;
                  }
               else
                  bPriceFound = true;
               // Bei einem Kunden- oder Preisliste

               sSortString = "0";
               // The string starts at 0, so 0 leads the result unless a stored quantity is
               // negative. Customer rows at 10 and 50 give "0;10;50" here.
               while (!oRecordset.EOF)
                  {
                  sSortString += ";";
                  sSortString += oRecordset.get_Fields("Quantity").sValue;
                  oRecordset.MoveNext();
                  }
               oRecordset.Close();
               oRecordset = null;

               // Discount scales: the customer's variant rows first, then the base-variant rows.
               int lDiscountList = 0;
               int lNextDiscountList = 0;

               // Wieder erst die spezifischen
               if (lVariantID != 0)
                  {
                  oRecordset = DataMethods.grsGetDBRecordset
                   (
                      oClientInfo, "Quantity", "tdProductCustomerDiscounts",
                      "CustomerID=" + lCustomerID.ToString() + " AND ProductID = " + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString()
                      , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData
                   );

                  if (oRecordset.EOF)
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdProductCustomerDiscounts",
                                                                "CustomerID=" + lCustomerID.ToString() + " AND ProductID = " + lProductID.ToString() + " AND VariantID=0"
                                                                , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  }
               else
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdProductCustomerDiscounts",
                                                             "CustomerID=" + lCustomerID.ToString() + " AND ProductID = " + lProductID.ToString() + " AND VariantID=0"
                                                             , "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

               // The discount list is read only when the customer has neither price rows nor
               // discount rows of its own.
               if ((oRecordset.EOF) && (!bPriceFound))
                  {
                  lNextDiscountList = DataMethods.glGetDBValueCache(oClientInfo, "DiscountListID", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                  lDiscountList = glGetDiscountList(oClientInfo, lNextDiscountList, dtDate, lProductID);
                  if (lVariantID != 0)
                     {
                     sFilter = "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString();
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdDiscountListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);

                     if (oRecordset.EOF)
                        {
                        sFilter = "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=0";
                        oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdDiscountListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                     }
                  else
                     {
                     sFilter = "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=0";
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdDiscountListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                     }
                  }

               while (!oRecordset.EOF)
                  {
                  sSortString += ";";
                  sSortString += oRecordset.get_Fields("Quantity").sValue;
                  oRecordset.MoveNext();
                  }
               oRecordset.Close();
               oRecordset = null;
               }

            // Customer rows at 10 and 50 with a discount row at 20 give "0;10;50;20", which msSort
            // returns as "0;10;20;50".
            return msSort(ref sSortString);
            }
         catch (Exception e)
            {
            oClientInfo.LogSysEvent(e.Message);
            throw e;
            }
         }

      /// <summary>
      /// Returns all valid scales for a product
      /// </summary>
      public static string gsGetProductScaledPrice2(Sys.Data.ClientInfo oClientInfo, int lPriceList, int lProductID, DateTime dtDate, int lVariantID = -1)
         {
         // Returns the quantities of the given price list, after resolution, sorted by Quantity in
         // the query and separated by semicolons. There is no leading 0 and duplicates are not
         // removed. The result is empty for list 0 or when the product is not in the list.
         Recordset oRecordset;
         string sFilter;
         string sSortString = "";

         try
            {
            if (lPriceList != 0)
               {


               if (lVariantID != 0)
                  {
                  // dahin auch die Mutter prüfen
                  lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);
                  }

               // Preisliste
               lPriceList = glGetPriceList(oClientInfo, lPriceList, dtDate, lProductID);

               if (lVariantID != 0)
                  {
                  sFilter = "PriceListID=" + lPriceList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString();
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdPriceListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (oRecordset.EOF)
                     {
                     sFilter = "PriceListID=" + lPriceList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=0";
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdPriceListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                     }
                  }
               else
                  {
                  sFilter = "PriceListID=" + lPriceList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=0";
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Quantity", "tdPriceListProducts", sFilter, "", "Quantity", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  }

               // The separator is added only before the second and later values.
               while (!oRecordset.EOF)
                  {
                  if (sSortString.bIsNotNullOrEmpty()) sSortString += ";";
                  sSortString += oRecordset.get_Fields("Quantity").sValue;
                  oRecordset.MoveNext();
                  }
               oRecordset.Close();
               oRecordset = null;
               }

            return sSortString;
            }
         catch (Exception e)
            {
            oClientInfo.LogSysEvent(e.Message);
            throw e;
            }
         }

      #endregion

      #region "Discount"

      /// <summary>
      /// Gets the product discount.
      /// </summary>
      public static decimal gcGetProductDiscount(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, int lVariantID = -1)
         {
         // Overload at the booking date with no quantity unit; the bExternal value set by the
         // callee is discarded.
         bool bExternal = true;
         return gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, oClientInfo.oClientProperties.dtBookingDate, ref bExternal, "", lVariantID);
         }

      /// <summary>
      /// Gets the product discount.
      /// </summary>
      public static decimal gcGetProductDiscount(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, DateTime dtDate, ref bool bExternal, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Overload without a project.
         return gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, dtDate, ref bExternal, 0, sQuantityUnit, lVariantID);
         }

      /// <summary>
      /// Gets the product discount.
      /// </summary>
      public static decimal gcGetProductDiscount(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, DateTime dtDate, ref bool bExternal, int lProjectID, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Overload with the division from the client properties.
         return gcGetProductDiscount(oClientInfo, lCustomerID, lProductID, cQuantity, dtDate, ref bExternal, lProjectID, oClientInfo.oClientProperties.lDivisionNr, sQuantityUnit, lVariantID);
         }

      /// <summary>
      /// Ermittelt den ersten Rabatt lt. Konditionstabelle des Kunden bzw.
      /// der Rabattliste für ein Produkt.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="dtDate">[In] Rabattdatum</param>
      /// <param name="bExternal">[In, Out] Anzeigen</param>
      /// <param name="lProjectID">[In] Projekt - 0 wenn kein Projekt</param>
      /// <param name="lDivisionNr">[In] Mandant</param>
      /// <param name="sQuantityUnit">[In, Optional] Mengeneingabeeinheit</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>ermittelten Rabatt;nicht gefunden: 0</returns>
      public static decimal gcGetProductDiscount(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lProductID, decimal cQuantity, DateTime dtDate, ref bool bExternal, int lProjectID, int lDivisionNr, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Returns the first discount found, combined with the customer's additional discount, or
         // 0. Sources are tried in order: event handler, project discount, customer product
         // discount, customer product group discount, customer discount, discount list, and
         // discount matrix. bExternal reports whether the discount is to be shown. It starts from
         // the customer's show method and can be replaced by a list's or price group's
         // ExternalDiscount flag.
         SalesPrices.wfEnumShowDiscountMethod nShowDiscount = glGetCustomerShowDiscountMethod(oClientInfo, lCustomerID);
         decimal cDiscount;
         string sCustomerGroup, sMatrixFilter, sPriceGroup;
         int lDiscountListID = 0;
         string sPriceGroupCustomer = "";
         string sFilter;
         Recordset oRecordset;
         string sPriceGroupName;
         int lManufacturerID;
         int lMainMatrixID;
         string sPriceType;
         bool bReplaceDiscounts;
         int lPriceList;

         decimal cConversion = 0;
         bool bDirection = false;

         try
            {
            // DefaultYes and Yes start as shown, DefaultNo and No as hidden. Only the two Default
            // values can later be overridden by a list or group flag.
            if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes) ||
                (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.Yes))
               bExternal = true;
            else
               bExternal = false;

            // Products without GetsDiscount get 0 before any hook runs, so they do not receive the
            // additional discount either.
            if (!DataMethods.gbGetDBValue(oClientInfo, "GetsDiscount", "tdProducts", "ProductID=" + lProductID.ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
               return 0;

            bReplaceDiscounts = false;
            // The price source recorded in this session decides whether discounts apply. A price
            // list with NoDiscounts returns 0, and a customer price may stop the search after the
            // customer discount table.
            sPriceType = oClientInfo.oSessionCache.gsGetValue("SalesPrices", "ProductPrice", "Type", "");
            if (sPriceType == "PriceList")
               {
               lPriceList = oClientInfo.oSessionCache.glGetValue("SalesPrices", "ProductPrice", "PriceList", 0);
               if (lPriceList != 0)
                  {
                  if (DataTypeFunctions.gbCBool(DataMethods.glGetDBValueCache(oClientInfo, "NoDiscounts", "tdPriceLists", "PriceListID=" + lPriceList.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData)))
                     return 0;
                  }
               }
            else if (sPriceType == "CustomerPrice")
               bReplaceDiscounts = Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoDiscountsOnCustomerPrices", false);

            // Same quantity conversion as in gcGetProductPrice, so scale quantities are compared
            // in the price unit.
            cQuantity = System.Math.Abs(cQuantity);
            gbGetUnitConversion(oClientInfo, lProductID, sQuantityUnit, ref cConversion, ref bDirection);
            if ((bDirection == true) || (cConversion == 0))
               cQuantity *= cConversion;
            else
               cQuantity /= cConversion;

            if (lVariantID != 0)
               lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);

            // Universeller Hook -> Javascript Einstiegspunkt!
            // Die Rabatte ersetzen?
            DynamicObject oObject = new DynamicObject();
            oObject.set_Prop("CustomerID", lCustomerID);
            oObject.set_Prop("ProductID", lProductID);
            oObject.set_Prop("Quantity", cQuantity);
            oObject.set_Prop("Date", dtDate);
            oObject.set_Prop("Conversion", cConversion);
            oObject.set_Prop("Direction", DataTypeFunctions.glCInt(bDirection));
            oObject.set_Prop("VariantID", lVariantID);
            oObject.set_Prop("ProjectID", lProjectID);
            oObject.set_Prop("DivisionNr", lDivisionNr);
            oObject.set_Prop("External", bExternal);
            
            // Before-event: a nonzero Discount or a DoCancel from a handler is returned unchanged,
            // without the additional discount, together with the handler's External flag.
            if (Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetProductDiscount", "", oObject))
               {
               cDiscount = oObject.get_cProp("Discount", 0);
               if ((cDiscount != 0) ||
                   (oObject.get_bProp("DoCancel", false)))
                  {
                  bExternal = oObject.get_bProp("External", false);
                  return cDiscount;
                  }
               }

            // Project discounts apply only inside the project's price period; a project without a
            // row counts as valid.
            if (lProjectID != 0)
               {
               cDiscount = 0;
               bool bPeriodValid = true;
               // Den Gültigkeitszeitraum des Projektes ermitteln
               oRecordset = DataMethods.grsGetDBRecordsetCache(oClientInfo, "PricesValidFrom,PricesValidTo", "tdProjects", "ProjectID=" + lProjectID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!oRecordset.EOF)
                  {
                  if ((DataTypeFunctions.gbDate(oRecordset["PricesValidFrom"].dtValue)) &&
                      (dtDate < oRecordset["PricesValidFrom"].dtValue))
                     bPeriodValid = false;
                  if ((DataTypeFunctions.gbDate(oRecordset["PricesValidTo"].dtValue)) &&
                      (dtDate > oRecordset["PricesValidTo"].dtValue))
                     bPeriodValid = false;
                  }
               oRecordset.Close();

               // Variant row first; a stored 0 falls through to the base-variant row.
               if (bPeriodValid)
                  {
                  if (lVariantID != 0)
                     {
                     sFilter = "ProjectID=" + lProjectID.ToString() +
                               " AND ProductID=" + lProductID.ToString() +
                               " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND VariantID=" + lVariantID.ToString();
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductProjectDiscounts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                     if (!oRecordset.EOF)
                        cDiscount = oRecordset.get_Fields("Discount").cValue;

                     oRecordset.Close();
                     oRecordset = null;
                     if (cDiscount != 0)
                        {
                        oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "ProjectDiscount");
                        return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
                        }
                     }

                  sFilter = "ProjectID=" + lProjectID.ToString() +
                            " AND ProductID=" + lProductID.ToString();
                  sFilter = sFilter +
                            " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND VariantID=0";
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductProjectDiscounts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (!oRecordset.EOF)
                     {
                     oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "ProjectDiscount");
                     // A base-variant row is returned even when its discount is 0, which ends the
                     // search with only the additional discount.
                     return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, oRecordset.get_Fields("Discount").cValue);
                     }
                  oRecordset.Close();
                  oRecordset = null;
                  }
               }

            // Konditionstabelle des Kunden
            decimal cCustomerQuantity = cQuantity;
            // The customer discount table may be kept in the customer's unit. Its quantity is
            // converted separately, so the later lists and the matrix still use cQuantity.
            string sCustomerUnit = DataMethods.gsGetDBValue(oClientInfo, "CustomerUnit", "tdProductCustomers", "CustomerID=" + lCustomerID.ToString() + " AND ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sCustomerUnit.bIsNotNullOrEmpty())
               {
               bool bCustomerDirection = false;
               decimal cCustomerConversion = 0;
               gbGetUnitConversion(oClientInfo, lProductID, sCustomerUnit, ref cCustomerConversion, ref bCustomerDirection);
               // Same rule as for the customer price: direction true with a nonzero factor
               // divides; otherwise the quantity is multiplied.
               if ((bCustomerDirection == true) && (cCustomerConversion != 0))
                  cCustomerQuantity = cQuantity / cCustomerConversion;
               else
                  cCustomerQuantity = cQuantity * cCustomerConversion;
               }

            // Variant-specific customer discount; a stored 0 moves on to the base-variant row.
            cDiscount = 0;
            if (lVariantID != 0)
               {
               sFilter = "CustomerID=" + lCustomerID.ToString() +
                         " AND ProductID=" + lProductID.ToString();
               sFilter = sFilter +
                         " AND Quantity<=" + DataTypeFunctions.Str(cCustomerQuantity) + " AND VariantID=" + lVariantID.ToString();
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductCustomerDiscounts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!oRecordset.EOF)
                  cDiscount = oRecordset.get_Fields("Discount").cValue;

               oRecordset.Close();
               oRecordset = null;
               if (cDiscount != 0)
                  {
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "CustomerProductDiscount");
                  return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
                  }
               }

            sFilter = "CustomerID=" + lCustomerID.ToString() +
                      " AND ProductID=" + lProductID.ToString();
            sFilter = sFilter +
                      " AND Quantity<=" + DataTypeFunctions.Str(cCustomerQuantity) + " AND VariantID=0";
            // Any base-variant row ends the search, including one with 0.
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductCustomerDiscounts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "CustomerProductDiscount");
               return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, oRecordset.get_Fields("Discount").cValue);
               }

            // With NoDiscountsOnCustomerPrices set and a customer price in effect, the search ends
            // just below with 0 and no additional discount, once the customer discount table has
            // been checked.
            oRecordset.Close();
            oRecordset = null;

            // Die Ersetzung des Preises jetzt erst hier, also dass wenn
            // der Manager den Preis geandert hat und der Artikel eine Konditionsstabelle hat,
            // dann wird auch die Konditionsstabele geprueft
            if (bReplaceDiscounts)
               return cDiscount;

            // Universeller Hook -> Javascript Ausstiegspunkt!
            // Die Rabatte ersetzen?
            oObject.set_Prop("Discount", cDiscount);
            // Second hook, before the group, customer, list and matrix discounts. Only DoCancel
            // returns the handler's Discount; otherwise its value is overwritten by the customer
            // discount read at the latest.
            if (Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetCustomerProductGroupDiscount", "", oObject))
               {
               cDiscount = oObject.get_cProp("Discount", 0);
               if ((oObject.get_bProp("DoCancel", false)))
                  {
                  bExternal = oObject.get_bProp("External", false);
                  return cDiscount;
                  }
               }

            // sPriceGroup holds the product's ProductGroup value here, which is the key of
            // tdProductGroupCustomers.
            sPriceGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            sFilter = "CustomerID=" + lCustomerID.ToString() +
                      " AND ProductGroup=" + sPriceGroup.gs2Sql();
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdProductGroupCustomers", sFilter, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               // An entry whose Discount text is non-empty ends the search, so an explicit 0 for
               // the group takes precedence over later sources. An empty Discount text does not
               // end the search.
               if (oRecordset["Discount"].sValue.bIsNotNullOrEmpty())
                  {
                  cDiscount = oRecordset.get_Fields("Discount").cValue;
                  oRecordset.Close();
                  oRecordset = null;
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "CustomerProductGroupDiscount");
                  return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
                  }
               }

            sFilter = "CustomerID=" + lCustomerID.ToString();
            // The customer's flat discount; 0 means none, and the search continues with the
            // discount lists.
            cDiscount = DataMethods.gcGetDBValueCache(oClientInfo, "Discount", "tdCustomers", sFilter, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (cDiscount != 0)
               {
               oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "CustomerDiscount");
               return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
               }

            // Ermittlung der Rabattliste
            if (lProjectID != 0)
               {
               // Discount list chain: the project list, the customer list, lists along the
               // customer group tree, then the division list. Each must pass gbValid for discount
               // lists.
               lDiscountListID = DataMethods.glGetDBValueCache(oClientInfo, "DiscountList", "tdProjects", "ProjectID=" + lProjectID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!gbValid(oClientInfo, lDiscountListID, dtDate, false))
                  lDiscountListID = 0;
               }

            if (lDiscountListID == 0)
               {
               lDiscountListID = DataMethods.glGetDBValueCache(oClientInfo, "DiscountListID", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!gbValid(oClientInfo, lDiscountListID, dtDate, false))
                  lDiscountListID = 0;
               }

            if (lDiscountListID == 0)
               {
               // Group tree walk with the same five-character shortening as for price lists;
               // sMatrixFilter only carries the tree value.
               sCustomerGroup = gsGetCustomerGroup(oClientInfo, lCustomerID, lDivisionNr);
               while (sCustomerGroup.bIsNotNullOrEmpty())
                  {
                  lDiscountListID = DataMethods.glGetDBValueCache(oClientInfo, "discountlistID", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (gbValid(oClientInfo, lDiscountListID, dtDate, false) == false)
                     lDiscountListID = 0;
                  if (lDiscountListID != 0)
                     break;

                  sMatrixFilter = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (StringFunctions.Len(sMatrixFilter) < 10)
                     break;
                  sMatrixFilter = StringFunctions.Left(sMatrixFilter, StringFunctions.Len(sMatrixFilter) - 5);
                  sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + sMatrixFilter.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  }
               }

            if (lDiscountListID == 0)
               {
               // Die Rabattliste des Mandanten
               lDiscountListID = DataMethods.glGetDBValueCache(oClientInfo, "DiscountlistID", "tdDivisions", "DivisionID=" + lDivisionNr.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
               // The division's list must also be valid for dtDate.
               if (!gbValid(oClientInfo, lDiscountListID, dtDate, false))
                  lDiscountListID = 0;
               }

            if (lDiscountListID != 0)
               {
               // The chosen list is resolved through replacement, action and base lists for this
               // product before its scales are read.
               lDiscountListID = glGetDiscountList(oClientInfo, lDiscountListID, dtDate, lProductID);
               if (lVariantID != 0)
                  {
                  sFilter = "DiscountListID=" + lDiscountListID.ToString() +
                            " AND ProductID=" + lProductID.ToString() +
                            " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) +
                            " AND VariantID=" + lVariantID.ToString();
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountListProducts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (!oRecordset.EOF)
                     {
                     cDiscount = oRecordset.get_Fields("Discount").cValue;
                     oRecordset.Close();
                     oRecordset = null;
                     // For DefaultNo and DefaultYes the list's ExternalDiscount flag decides; Yes
                     // and No keep the customer's setting.
                     if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultNo) ||
                         (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes))
                        bExternal = DataMethods.glGetDBValue(oClientInfo, "ExternalDiscount", "tdDiscountLists", "DiscountListID=" + lDiscountListID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                     return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
                     }
                  else
                     {
                     oRecordset.Close();
                     oRecordset = null;
                     }
                  }

               sFilter = "DiscountListID=" + lDiscountListID.ToString() +
                         " AND ProductID=" + lProductID.ToString() +
                         " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) +
                         " AND VariantID=0";
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountListProducts", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (!oRecordset.EOF)
                  {
                  cDiscount = oRecordset.get_Fields("Discount").cValue;
                  oRecordset.Close();
                  oRecordset = null;
                  // Only the base-variant hit records the DiscountList source in the session
                  // cache.
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "DiscountList");
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "DiscountList", lDiscountListID);
                  if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultNo) ||
                      (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes))
                     bExternal = DataMethods.glGetDBValue(oClientInfo, "ExternalDiscount", "tdDiscountLists", "DiscountListID=" + lDiscountListID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                  return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
                  }
               else
                  {
                  oRecordset.Close();
                  oRecordset = null;
                  }
               } 

            // jetzt mal die Preisgruppen-Matrix
            cDiscount = 0;
            // Matrix discount: the customer price group comes from the project, the customer or
            // the customer group tree, as for the matrix price.
            if (lProjectID != 0)
               sPriceGroupCustomer = DataMethods.gsGetDBValueCache(oClientInfo, "PriceGroup", "tdProjects", "ProjectID=" + lProjectID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (sPriceGroupCustomer.bIsNullOrEmpty())
               sPriceGroupCustomer = DataMethods.gsGetDBValueCache(oClientInfo, "PriceGroup", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (sPriceGroupCustomer.bIsNullOrEmpty())
               {
               sCustomerGroup = gsGetCustomerGroup(oClientInfo, lCustomerID, lDivisionNr);
               while (sCustomerGroup.bIsNotNullOrEmpty())
                  {
                  sPriceGroupCustomer = DataMethods.gsGetDBValueCache(oClientInfo, "PriceGroup", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (sPriceGroupCustomer.bIsNotNullOrEmpty())
                     break;

                  sMatrixFilter = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + DataTools.gsStr2Sql(sCustomerGroup), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (StringFunctions.Len(sMatrixFilter) < 10)
                     break;
                  sMatrixFilter = StringFunctions.Left(sMatrixFilter, StringFunctions.Len(sMatrixFilter) - 5);
                  sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroupName", "tdCustomerGroups", "CustomerGroupTree=" + sMatrixFilter.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  }
               }

            // The product price group comes from the product, its product group tree or its
            // manufacturer.
            sPriceGroup = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sPriceGroup.bIsNullOrEmpty())
               {
               sPriceGroupName = DataMethods.gsGetDBValue(oClientInfo, "ProductGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               while (sPriceGroupName.bIsNotNullOrEmpty())
                  {
                  sPriceGroup = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProductGroups", "ProductGroupName=" + sPriceGroupName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (sPriceGroup.bIsNotNullOrEmpty()) break;

                  sCustomerGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sPriceGroupName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (StringFunctions.Len(sCustomerGroup) < 10)
                     break;
                  sCustomerGroup = StringFunctions.Left(sCustomerGroup, StringFunctions.Len(sCustomerGroup) - 5);
                  sPriceGroupName = DataMethods.gsGetDBValueCache(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupTree=" + sCustomerGroup.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  }
               }

            if (sPriceGroup.bIsNullOrEmpty())
               {
               // Die Artikelgruppe des Herstellers
               lManufacturerID = DataMethods.glGetDBValue(oClientInfo, "ManufacturerID", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (lManufacturerID != 0)
                  sPriceGroup = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdManufacturers", "ManufacturerID=" + lManufacturerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               }

            lMainMatrixID = 0;
            // Unlike the matrix price, one group is enough to look for a discount matrix.
            // glGetDiscountMatrix starts from the first valid matrix of type 0.
            if ((sPriceGroupCustomer.bIsNotNullOrEmpty()) || (sPriceGroup.bIsNotNullOrEmpty()))
               lMainMatrixID = glGetDiscountMatrix(oClientInfo, 0, dtDate, sPriceGroup, sPriceGroupCustomer);

            if (lMainMatrixID != 0)
               {
               if (sPriceGroupCustomer.bIsNotNullOrEmpty())
                  {
                  // A missing tdPriceGroupsCustomers row yields the default -1, which counts as
                  // shown.
                  if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultNo) ||
                      (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes))
                     bExternal = DataMethods.glGetDBValue(oClientInfo, "ExternalDiscount", "tdPriceGroupsCustomers", "PriceGroupName=" + sPriceGroupCustomer.gs2Sql(), -1, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                  }

               sFilter = "PriceGroupCustomer=" + sPriceGroupCustomer.gs2Sql() +
                         " AND PriceGroupProduct=" + sPriceGroup.gs2Sql() +
                         " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND MainMatrixID=" + lMainMatrixID.ToString();

               // The saved names record which group pair actually matched, including '*'
               // wildcards, for the session cache.
               string sSavePriceGroupCustomer = sPriceGroupCustomer;
               string sSavePriceGroupProduct = sPriceGroup;
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
               // Fallback order: the exact pair, then the customer group with product '*', then
               // '*' with the product group. Each query takes the largest matrix quantity not
               // above cQuantity.
               if (oRecordset.EOF)
                  {
                  oRecordset.Close();
                  sFilter = "PriceGroupCustomer=" + sPriceGroupCustomer.gs2Sql() +
                            " AND PriceGroupProduct='*' " +
                            " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND MainMatrixID=" + lMainMatrixID.ToString();

                  sSavePriceGroupCustomer = sPriceGroupCustomer;
                  sSavePriceGroupProduct = "*";
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  if (oRecordset.EOF)
                     {
                     oRecordset.Close();
                     sFilter = "PriceGroupCustomer='*' " +
                               " AND PriceGroupProduct=" + sPriceGroup.gs2Sql() +
                               " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND MainMatrixID=" + lMainMatrixID.ToString();

                     sSavePriceGroupCustomer = "*";
                     sSavePriceGroupProduct = sPriceGroup;
                     oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                     }
                  }

               // A NULL discount falls through to the final return.
               if (!oRecordset.EOF)
                  {
                  if (!DataTypeFunctions.IsDBNull(oRecordset.get_Fields("Discount").Value))
                     {
                     oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "DiscountMatrix");
                     oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "PriceGroupCustomer", sSavePriceGroupCustomer);
                     oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "PriceGroupProduct", sSavePriceGroupProduct);
                     oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "DiscountMatrix", lMainMatrixID);

                     cDiscount = oRecordset.get_Fields("Discount").cValue;
                     return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, cDiscount);
                     }
                  }
               oRecordset.Close();
               }

            // No discount found: the additional discount alone is returned. For example, an
            // AddDiscount of 5 gives 100 - 100 × 95 / 100 = 5.
            return gcGetCustomerAddDiscount(oClientInfo, lCustomerID, 0);
            }
         catch (Exception e)
            {
            oClientInfo.LogSysEvent(e.Message);
            throw e;
            }
         }

      /// <summary>
      /// Addiert auf den Gesamtrabatt einen Zusatzrabatt hinzu.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="cDiscount">[In] Rabatt</param>
      /// <returns>Rabatt + Zusatzrabatt</returns>
      public static decimal gcGetCustomerAddDiscount(Sys.Data.ClientInfo oClientInfo, int lCustomerID, decimal cDiscount)
         {
         // Combines a discount with the customer's AddDiscount. When the general property
         // SalesOrders_CalcCustomerAddDiscount is 0, the two are chained: 10 and 5 give 100 - 90 ×
         // 95 / 100 = 14.5. Any other value adds them, giving 15. An AddDiscount of 0 returns the
         // discount unchanged.
         decimal cAddDiscount;
         cAddDiscount = System.Convert.ToDecimal(0);

         cAddDiscount = DataMethods.gcGetDBValueCache(oClientInfo, "AddDiscount", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), System.Convert.ToDecimal(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (cAddDiscount == 0)
            return cDiscount;

         int lParam = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOrders_CalcCustomerAddDiscount");
         if (lParam == 0) cDiscount = 100 - (100 - cDiscount) * (100 - cAddDiscount) / 100;
         else cDiscount += cAddDiscount;

         return cDiscount;
         }

      /// <summary>
      /// Ermittlung des Discount mit Hilfe eines Discountlisten.
      /// Rückgabewert 0, falls kein Preis gefunden wurde
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lDiscountList">[In] ID der Discountliste</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="bExternal">[In, Out] Zeigen ?</param>
      /// <param name="lProjectID">[In] Projekt</param>
      /// <param name="lDivisionNr">[In] Mandant</param>
      /// <param name="sQuantityUnit">[In, Optional] Mengeneingabeeinheit</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Rabatt</returns>
      public static decimal gcGetDiscountListProductDiscount(Sys.Data.ClientInfo oClientInfo, int lDiscountList, int lCustomerID, int lProductID, decimal cQuantity, DateTime dtDate, ref bool bExternal, int lProjectID, int lDivisionNr, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Returns the scale discount from an explicitly given discount list, without the
         // additional discount and without the customer or matrix sources.
         SalesPrices.wfEnumShowDiscountMethod nShowDiscount = glGetCustomerShowDiscountMethod(oClientInfo, lCustomerID);
         if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes) ||
             (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.Yes))
            bExternal = true;
         else
            bExternal = false;

         // bExternal is set before this check, so list 0 still reports the customer's show method.
         if (lDiscountList == 0)
            return 0;

         // Same NoDiscounts check against the session's last price source as in
         // gcGetProductDiscount.
         string sPriceType = oClientInfo.oSessionCache.gsGetValue("SalesPrices", "ProductPrice", "Type", "");
         if (sPriceType == "PriceList")
            {
            int lPriceList = oClientInfo.oSessionCache.glGetValue("SalesPrices", "ProductPrice", "PriceList", 0);
            if (lPriceList != 0)
               {
               if (DataMethods.gbGetDBValue(oClientInfo, "NoDiscounts", "tdPriceLists", "PriceListID=" + lPriceList.ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData))
                  return 0;
               }
            }

         decimal cConversion = 0;
         bool bDirection = false;
         cQuantity = System.Math.Abs(cQuantity);
         gbGetUnitConversion(oClientInfo, lProductID, sQuantityUnit, ref cConversion, ref bDirection);
         if ((bDirection == true) || (cConversion == 0))
            cQuantity *= cConversion;
         else
            cQuantity /= cConversion;

         if (lVariantID != 0)
            lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);

         // The list is resolved for this product before the variant and base-variant scales are
         // read.
         lDiscountList = glGetDiscountList(oClientInfo, lDiscountList, dtDate, lProductID);
         string sFilter;
         Recordset oRecordset;
         decimal cDiscount;
         if (lVariantID != 0)
            {
            sFilter = "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProductID.ToString() + " AND Quantity<=" +
                DataTypeFunctions.Str(cQuantity) + " AND VariantID=" +
                lVariantID.ToString();

            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountListProducts", sFilter, "",  "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!oRecordset.EOF)
               {
               cDiscount = oRecordset.get_Fields("Discount").cValue;
               if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultNo) ||
                   (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes))
                  bExternal = DataMethods.glGetDBValue(oClientInfo, "ExternalDiscount", "tdDiscountLists", "DiscountListID=" + lDiscountList.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
               return cDiscount;
               }
            }

         sFilter = "DiscountListID=" + lDiscountList.ToString() +
                   " AND ProductID=" + lProductID.ToString() +
                   " AND Quantity<=" +
                   DataTypeFunctions.Str(cQuantity) +
                   " AND VariantID=0";
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountListProducts", sFilter, "",  "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (!oRecordset.EOF)
            {
            cDiscount = oRecordset.get_Fields("Discount").cValue;
            oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "DiscountList");
            oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "DiscountList", lDiscountList);
            if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultNo) || (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes))
               bExternal = DataMethods.glGetDBValue(oClientInfo, "ExternalDiscount", "tdDiscountLists", "DiscountListID=" + lDiscountList.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
            return cDiscount;
            }

         return 0;
         }

      /// <summary>
      /// Ermittlung des Discount mit Hilfe der Discountgruppen-Matrix
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="sPriceGroup">[In] Preisgruppe</param>
      /// <param name="lCustomerID">[In] ID des Kunden</param>
      /// <param name="lProductID">[In] ID des Artikels</param>
      /// <param name="cQuantity">[In] Menge</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="bExternal">[In, Out] Anzeigen</param>
      /// <param name="lProjectID">[In] Projekt</param>
      /// <param name="lDivisionNr">[In] Mandant</param>
      /// <param name="sQuantityUnit">[In, Optional] Mengeneingabeeinheit</param>
      /// <param name="lVariantID">[In, Optional] Variante</param>
      /// <returns>Rabatt</returns>
      public static decimal gcGetDiscountGroupProductDiscount(Sys.Data.ClientInfo oClientInfo, string sPriceGroup, int lCustomerID, int lProductID, decimal cQuantity, DateTime dtDate, ref bool bExternal, int lProjectID, int lDivisionNr, string sQuantityUnit = "", int lVariantID = -1)
         {
         // Returns a discount from the discount matrix for a given customer price group and the
         // product's price group, without the additional discount. The product group comes from
         // the product, its product group tree or its manufacturer. The wildcard fallback order
         // matches gcGetProductDiscount.
         SalesPrices.wfEnumShowDiscountMethod nShowDiscount = glGetCustomerShowDiscountMethod(oClientInfo, lCustomerID);
         if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes) ||
             (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.Yes))
            bExternal = true;
         else
            bExternal = false;

         // An empty customer price group returns 0 after bExternal has been set.
         if (sPriceGroup.bIsNullOrEmpty())
            return 0;

         string sPriceType = oClientInfo.oSessionCache.gsGetValue("SalesPrices", "ProductPrice", "Type", "");
         if (sPriceType == "PriceList")
            {
            int lPriceList = oClientInfo.oSessionCache.glGetValue("SalesPrices", "ProductPrice", "PriceList", 0);
            if (lPriceList != 0)
               {
               if (DataMethods.gbGetDBValue(oClientInfo, "NoDiscounts", "tdPriceLists", "PriceListID=" + lPriceList.ToString(), System.Convert.ToBoolean(0), PublicEnums.wfEnumDataSources.wfDataSourceData))
                  return 0;
               }
            }

         decimal cConversion = (decimal)0.0;
         bool bDirection = false;
         cQuantity = System.Math.Abs(cQuantity);
         gbGetUnitConversion(oClientInfo, lProductID, sQuantityUnit, ref cConversion, ref bDirection);
         if ((bDirection == true) || (cConversion == 0))
            cQuantity *= cConversion;
         else
            cQuantity /= cConversion;

         if (lVariantID != 0)
            lVariantID = mlGetMainVariantID(oClientInfo, lProductID, lVariantID);

         // The group passed in takes the customer side of the matrix.
         string sPriceGroupCustomer = sPriceGroup;
         string sPriceGroupProduct = "";
         int lMainMatrixID = 0;
         sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (sPriceGroupProduct.bIsNullOrEmpty())
            {
            string sPriceGroupName = DataMethods.gsGetDBValue(oClientInfo, "ProductGroup", "tdProducts", "ProductID=" + lProductID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (sPriceGroupName.bIsNotNullOrEmpty())
               {
               sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdProductGroups", "ProductGroupName=" + sPriceGroupName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (sPriceGroupProduct.bIsNotNullOrEmpty())
                  break;

               string sCustomerGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sPriceGroupName.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (StringFunctions.Len(sCustomerGroup) < 10)
                  break;
               sCustomerGroup = StringFunctions.Left(sCustomerGroup, StringFunctions.Len(sCustomerGroup) - 5);
               sPriceGroupName = DataMethods.gsGetDBValueCache(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupTree=" + sCustomerGroup.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
               }
            }

         if (sPriceGroupProduct.bIsNullOrEmpty())
            {
            // Die Artikelgruppe des Herstellers
            int lManufacturerID = DataMethods.glGetDBValue(oClientInfo, "ManufacturerID", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lManufacturerID != 0)
               sPriceGroupProduct = DataMethods.gsGetDBValue(oClientInfo, "PriceGroup", "tdManufacturers", "ManufacturerID=" + lManufacturerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

         // sPriceGroupCustomer is non-empty at this point, so a matrix is looked up even without a
         // product group.
         if (sPriceGroupProduct.bIsNotNullOrEmpty() || sPriceGroupCustomer.bIsNotNullOrEmpty())
            lMainMatrixID = glGetDiscountMatrix(oClientInfo, 0, dtDate, sPriceGroupProduct, sPriceGroupCustomer);

         if (lMainMatrixID != 0)
            {
            if (sPriceGroupCustomer.bIsNotNullOrEmpty())
               {
               if ((nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultNo) ||
                   (nShowDiscount == SalesPrices.wfEnumShowDiscountMethod.DefaultYes))
                  bExternal = DataMethods.glGetDBValue(oClientInfo, "ExternalDiscount", "tdPriceGroupsCustomers", "PriceGroupName=" + sPriceGroupCustomer.gs2Sql(), -1, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
               }

            string sFilter = "PriceGroupCustomer=" + sPriceGroupCustomer.gs2Sql() +
                             " AND PriceGroupProduct=" + sPriceGroupProduct.gs2Sql() +
                             " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND MainMatrixID=" + lMainMatrixID.ToString();

            string sSavePriceGroupCustomer = sPriceGroupCustomer;
            string sSavePriceGroupProduct = sPriceGroupProduct;
            Recordset oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (oRecordset.EOF)
               {
               oRecordset.Close();
               sFilter = "PriceGroupCustomer=" + sPriceGroupCustomer.gs2Sql() +
                         " AND PriceGroupProduct='*' " +
                         " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND MainMatrixID=" + lMainMatrixID.ToString();

               sSavePriceGroupCustomer = sPriceGroupCustomer;
               sSavePriceGroupProduct = "*";
               oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
               if (oRecordset.EOF)
                  {
                  oRecordset.Close();
                  sFilter = "PriceGroupCustomer='*' " +
                            " AND PriceGroupProduct=" + sPriceGroupProduct.gs2Sql() +
                            " AND Quantity<=" + DataTypeFunctions.Str(cQuantity) + " AND MainMatrixID=" + lMainMatrixID.ToString();

                  sSavePriceGroupCustomer = "*";
                  sSavePriceGroupProduct = sPriceGroupProduct;
                  oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "Discount", "tdDiscountMatrix", sFilter, "", "Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                  }

               }

            if (!oRecordset.EOF)
               {
               if (!DataTypeFunctions.IsDBNull(oRecordset.get_Fields("Discount").Value))
                  {
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "Type", "DiscountMatrix");
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "PriceGroupCustomer", sSavePriceGroupCustomer);
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "PriceGroupProduct", sSavePriceGroupProduct);
                  oClientInfo.oSessionCache.gbSetValue("SalesPrices", "ProductDiscount", "DiscountMatrix", lMainMatrixID);
                  return oRecordset.get_Fields("Discount").cValue;
                  }
               }
            oRecordset.Close();
            }
         return 0;
         }

      #endregion

      #region "General"

      /// <summary>
      /// Rechnet einen Preis von einer Währung in die andere um und berücksichtigt dabei die Mehrwertsteuer
      /// der übergebenen Mehrwertsteuergruppe
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="cPrice">[In] Preis</param>
      /// <param name="sSourceCurrUnit">[In]Währungseinheit des ursprünglichen Preises</param>
      /// <param name="bSourcePriceType">[In] 1 = Preis brutto, 2 = Preis netto</param>
      /// <param name="sTargetCurrUnit">[In] Zielwährung</param>
      /// <param name="bTargetPriceType">[In] 1 = Preis brutto, 2 = Preis netto</param>
      /// <param name="lTaxKey">[In] Mehrwertsteuerschlüssel</param>
      /// <param name="dCurrRateTarget">[In] Eventueller fester Kurs der Zielwährung</param>
      /// <param name="dtDate">[In] Gültigkeitsdatum</param>
      /// <param name="lDecimals">[In] Gerundet auf</param>
      /// <param name="cPriceConversion">Umrechnungsfaktor, wenn der Preis nicht auf die Basiseinheit berechnet ist</param>
      /// <param name="bPriceConversionDirection">Richtung der Umrechnung eine wahr - wenn die Quantity dividiert wird </param>
      /// <returns>Umgerechneter Preis</returns>
      public static decimal gcConvertPrice(Sys.Data.ClientInfo oClientInfo, decimal cPrice, string sSourceCurrUnit, bool bSourcePriceType, string sTargetCurrUnit, bool bTargetPriceType, int lTaxKey, double dCurrRateTarget, DateTime dtDate, int lDecimals, decimal cPriceConversion, bool bPriceConversionDirection)
         {
         // Applies unit scaling, currency conversion, net or gross tax and rounding to a stored
         // price. By default the price is scaled by the unit factor first: multiplied when the
         // direction is true, divided otherwise. Currency is converted through
         // Currencies.gcCurrConvert when the two currency strings differ. Gross to net subtracts,
         // and net to gross adds, the tax value Tax.gcGetTaxValue2 returns for lTaxKey. lDecimals
         // -1 rounds by the target currency, values below 99 round to that many places, and 99 or
         // more leaves the price unrounded.
         decimal cReturnPrice = cPrice;
         // Set when the general property SalesPriceRoundBeforeConversion is on; scaling then moves
         // after rounding. With factor 10, direction true, two decimals and 2.344, the default
         // gives 23.44, while the property gives 2.34 → 23.40.
         bool bPriceConversionAfterConversion = false;

         // A factor of 0 means no unit scaling, the same as 1.
         if (cPriceConversion == 0)
            cPriceConversion = 1;

         // Umrechnung in die Basiseinheit des Artikels (Kundenmengeneinheit)
         if (cPriceConversion != 1)
            if (Sys.Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesPriceRoundBeforeConversion", false))
               bPriceConversionAfterConversion = true;
            else
               {
               // Umgerechnet werden soll, daß die Einheit im Datensatz aufzuteilen ist!
               if (bPriceConversionDirection)
                  cReturnPrice *= cPriceConversion;
               else
                  cReturnPrice /= cPriceConversion;
               }

         // Preis auf Mengeneinheit umgerechnet!
         // Umrechnung von Währung in Währung. Der Preis in Preisliste ist jeweils pro Basiseinheit
         if (sSourceCurrUnit != sTargetCurrUnit)
            cReturnPrice = Sys.Main.Currencies.gcCurrConvert(oClientInfo, cReturnPrice, dtDate, sSourceCurrUnit, 0, sTargetCurrUnit, dCurrRateTarget, false);

         // Mehrwertsteuerbehandlung
         if ((bSourcePriceType) && (!bTargetPriceType))
            cReturnPrice = cReturnPrice - Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cReturnPrice, false);
         else if ((!bSourcePriceType) & (bTargetPriceType))
            cReturnPrice = cReturnPrice + Sys.Main.Tax.gcGetTaxValue2(oClientInfo, lTaxKey, cReturnPrice, true);

         // Der Preis muß auf die Nachkommastellen der Geräte-Einstellung gerundet werden
         if (lDecimals == -1)
            cReturnPrice = Sys.Main.Currencies.gcCurrRound(oClientInfo, cReturnPrice, sTargetCurrUnit);
         else if (lDecimals < 99)
            cReturnPrice = DataTypeFunctions.gcRound(cReturnPrice, (short)lDecimals);

         // Preis wieder von Basiseinheit umgrechnen auf Mengeneinheit
         if (bPriceConversionAfterConversion)
            {
            // Postponed scaling with the same direction rule as the early step; the result is not
            // rounded again.
            if (bPriceConversionDirection)
               cReturnPrice *= cPriceConversion;
            else
               cReturnPrice /= cPriceConversion;
            }

         return cReturnPrice;
         }

      /// <summary>
      /// Test ob aktuelles Datum in der Gültigkeitsspanne der Liste liegt?
      /// Rückgabewert FALSCH, falls nicht,
      /// sonst WAHR.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lListID">[In] ID der Liste</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="bPriceList">[In] Preisliste/Rabattliste</param>
      /// <returns>Ergebnis</returns>
      public static bool gbValid(Sys.Data.ClientInfo oClientInfo, int lListID, DateTime dtDate, bool bPriceList)
         {
         // true selects price lists (type 0), false selects discount lists (type 1).
         int lType = 0;
         if (!bPriceList)
            lType = 1;

         return gbValid(oClientInfo, lListID, dtDate, lType);
         }

      /// <summary>
      /// Test ob aktuelles Datum in der Gültigkeitsspanne der Liste liegt?
      /// Rückgabewert 0, falls nicht,
      /// sonst 1.
      /// lType:
      ///        0 - Preisliste
      ///        1 - Rabattliste
      ///        2 - Rabattmatrix
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lListID">[In] ID der Liste</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lType">[In] Preisliste/Rabattliste</param>
      /// <returns>Ergebnis</returns>
      public static bool gbValid(Sys.Data.ClientInfo oClientInfo, int lListID, DateTime dtDate, int lType)
         {
         // Tells whether a price list, discount list or discount matrix may be used on dtDate. It
         // needs a nonzero ID and no InActive flag, and dtDate must lie within ValidFrom and
         // ValidTo where these are set.
         string sTable = "";
         string sHauptschlüssel = "";

         // ID 0 is never valid, which lets callers pass an empty lookup result straight in.
         if (lListID == 0)
            return false;

         if (lType == 0)
            {
            sTable = "tdPriceLists";
            sHauptschlüssel = "PriceListID";
            }
         else if (lType == 1)
            {
            sTable = "tdDiscountLists";
            sHauptschlüssel = "DiscountListID";
            }
         else if (lType == 2)
            {
            sTable = "tdDiscountMatrixMain";
            sHauptschlüssel = "MainMatrixID";
            }

         // InActive is read as a cached string and converted with gbCBool.
         if (Sys.Tools.DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oClientInfo, "InActive", sTable, sHauptschlüssel + "=" + lListID.ToString(), "")))
            return false;

         // DateTime(0) is the default for a missing value; bounds count only when gbDate accepts
         // them.
         DateTime dtValidFrom = DataMethods.gdtGetDBValue(oClientInfo, "ValidFrom", sTable, sHauptschlüssel + "=" + lListID.ToString(), new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
         DateTime dtValidTo = DataMethods.gdtGetDBValue(oClientInfo, "ValidTo", sTable, sHauptschlüssel + "=" + lListID.ToString(), new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
         // Both comparisons are strict, so a dtDate equal to ValidFrom or ValidTo is inside the
         // range. The comparison uses the full DateTime, including the time of day.
         if (DataTypeFunctions.gbDate(dtValidFrom))
            {
            if (dtDate < dtValidFrom)
               return false;
            }
         if (DataTypeFunctions.gbDate(dtValidTo))
            {
            if (dtDate > dtValidTo)
               return false;
            }

         return true;
         }

      /// <summary>
      /// Ermittelt die Umrechnungseinheiten eines Artikels in einer Mengeneinheit in die
      /// Basiseinheit und umgekehrt.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lProductID">[In] Artikel-ID</param>
      /// <param name="sQuantityUnit">[In] Mengeneinheit</param>
      /// <param name="cConversion">[In, Out] Umrechnungsfaktor</param>
      /// <param name="bDirection">[In, Out] Wert wenn in Basiseinheit aufgeteilt</param>
      /// <returns>1 Ermittlung erfolgreich, 0 nicht erfolgreich</returns>
      public static bool gbGetUnitConversion(Sys.Data.ClientInfo oClientInfo, int lProductID, string sQuantityUnit, ref decimal cConversion, ref bool bDirection)
         {
         // Finds the factor and direction between the quantity unit and the product's price unit.
         // The price unit is SalesPriceUnit, else SalesUnit, else BaseUnit; an empty quantity unit
         // means BaseUnit. Equal units give factor 1 and direction true; otherwise
         // ProductUnit.gbGetUnitConversion supplies both. Callers in this class ignore the return
         // value and use cConversion and bDirection as they are left.
         Recordset oRecordset;
         string sBaseUnit;
         string sPriceUnit;

         // Defaults are set before any lookup, so an unknown product returns false with factor 1
         // and direction true.
         cConversion = 1;
         bDirection = true;

         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "BaseUnit,SalesUnit,SalesPriceUnit", "tdProducts", "ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (oRecordset.EOF)
            return false;
         sBaseUnit = oRecordset.get_Fields("BaseUnit").sValue;

         // NULL checks decide the fallback; a field holding an empty string is taken as it is.
         if (!DataTypeFunctions.IsDBNull(oRecordset.get_Fields("SalesPriceUnit").Value))
            sPriceUnit = oRecordset.get_Fields("SalesPriceUnit").sValue;
         else if (!DataTypeFunctions.IsDBNull(oRecordset.get_Fields("SalesUnit").Value))
            sPriceUnit = oRecordset.get_Fields("SalesUnit").sValue;
         else
            sPriceUnit = sBaseUnit;

         oRecordset.Close();


         // Die Menge bzw. die Mengeneingabeeinheit ins Stauffern
         if (sQuantityUnit.bIsNullOrEmpty())
            sQuantityUnit = sBaseUnit;

         // Unit names are compared as plain strings.
         if (sPriceUnit == sQuantityUnit)
            {
            return true;
            }
         else
            {
            // Erst die Basiseinheit prüfen, ob es eine Umrechnung gibt
            if (ProductUnit.gbGetUnitConversion(oClientInfo, lProductID, ref cConversion, ref bDirection, sQuantityUnit, sPriceUnit) == false)
               return false;
            else
               return true;
            }
         }

      /// <summary>
      /// Ermittelt welche Preisliste jetzt für einen selber gültig ist.
      /// Wurde die Preisliste durch eine andere Preisliste ausgewechselt, so wird diese gültige Preisliste bestimmt.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lStartListID">[In] Startpreisliste die zu prüfen ist</param>
      /// <param name="dtDate">[In] Bezugsdatum</param>
      /// <param name="lProductID">[In] Artikel im Sichtbereich</param>
      /// <returns>Rückgabewert:  Valider ID aus der Liste</returns>
      public static int glGetPriceList(Sys.Data.ClientInfo oClientInfo, int lStartListID, DateTime dtDate, int lProductID)
         {
         // Resolves the list actually used for a product. The start list is first replaced through
         // tdPriceListReplace. An action list that contains the product then wins; failing that,
         // the list itself wins if it contains the product; otherwise its base list is searched
         // recursively. When no list in the chain contains the product, the last list reached is
         // returned and the price queries find no row.
         int lActionListID, lBaseListID;


         // diesen Pricelist suchen
         int lOriginalListID = lStartListID;
         // lOriginalListID keeps the ID passed into this call for the base-list guard below.
         lStartListID = glGetPriceListReplace(oClientInfo, lStartListID, dtDate);

         // Die Aktionslisten berücksichtigen wenn gezeigt wird
         if (oClientInfo.oSessionCache.glGetValue("B2B", "ShopProductPrice", "IgnoreActionPriceList", 0) == 0)
            {
            // Action lists are skipped when the B2B session value IgnoreActionPriceList is set.
            // Dated action lists from tdPriceListActionLists come first; a result equal to the
            // start list means none was found.
            lActionListID = glGetPriceListActionList(oClientInfo, lStartListID, dtDate, lProductID);
            if (lActionListID == lStartListID)
               lActionListID = 0;
            if (lActionListID == 0)
               {
               // Kommt der Besuch von Aktion
               lActionListID = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "ActionPriceList", "tdPriceLists", "PriceListID=" + lStartListID.ToString(), "0", PublicEnums.wfEnumDataSources.wfDataSourceData));
               // Fallback: the list's own ActionPriceList field, read as text and converted, used
               // only when gbValid accepts it.
               if (gbValid(oClientInfo, lActionListID, dtDate, true) == false)
                  lActionListID = 0;
               }
            // ist da was auf dem artikel
            if (lActionListID != 0)
               {
               // An action list is used only when it contains the product; the product ID is then
               // stored as InActionPriceList in the B2B session entries.
               if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPriceListProducts", "PriceListID=" + lActionListID.ToString() + " AND ProductID=" + lProductID.ToString()))
                  {
                  // im Shop merken (kann später auf der Seite mehr verwendet werden)
                  oClientInfo.oSessionCache.gbSetValue("B2B", "ShopProductPrice", "InActionPriceList", lProductID);
                  return lActionListID;
                  }
               }
            }

         // Ist der Artikel in der aktuellen Preisliste
         if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPriceListProducts", "PriceListID=" + lStartListID.ToString() + " AND ProductID=" + lProductID.ToString()))
            {
            return lStartListID;
            }
         else
            {
            // Den Artikel in der Basispreisliste suchen
            lBaseListID = DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "BasePriceList", "tdPriceLists", "PriceListID=" + lStartListID.ToString(), "0", PublicEnums.wfEnumDataSources.wfDataSourceData));
            // The base list must pass gbValid; otherwise the current list is returned.
            if (gbValid(oClientInfo, lBaseListID, dtDate, true) == false)
               lBaseListID = 0;
            // The base list is followed unless it equals the replaced list or the list passed into
            // this call.
            if ((lBaseListID != 0)
                && (lBaseListID != lStartListID)
                && (lOriginalListID != lBaseListID)) // Verhindert eine Endlosschleife
               {
               // Rekursiv die neue Basisliste im Fokus
               return glGetPriceList(oClientInfo, lBaseListID, dtDate, lProductID);
               }
            else
               return lStartListID;
            }
         }

      /// <summary>
      /// Ermittelt welche Discountliste jetzt für einen selber gültig ist.
      /// Wurde die Discountliste durch eine andere Discountliste ausgewechselt, so wird diese gültige Discountliste bestimmt.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lStartListID">[In] Startdiscoundliste die zu prüfen ist</param>
      /// <param name="dtDate">[In] Bezugsdatum</param>
      /// <param name="lProductID">[In] Artikel im Sichtbereich</param>
      /// <returns>Rückgabewert:  Valider ID aus der Liste</returns>
      public static int glGetDiscountList(Sys.Data.ClientInfo oClientInfo, int lStartListID, DateTime dtDate, int lProductID)
         {
         // Resolves discount lists the way glGetPriceList resolves price lists. The steps are
         // replacement via tdDiscountListReplace, then the list's ActionDiscountList if it is
         // valid and contains the product, then the list itself, then its base list recursively.
         // Unlike price lists, there are no dated action lists and no session flag.
         int lActionListID, lBaseListID;

         // diesen Pricelist suchen
         lStartListID = glGetDiscountListReplace(oClientInfo, lStartListID, dtDate);

         // Kommt der Besuch von Aktion
         lActionListID = DataMethods.glGetDBValueCache(oClientInfo, "ActionDiscountList", "tdDiscountLists", "DiscountListID=" + lStartListID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
         // The action list must pass gbValid for discount lists.
         if (gbValid(oClientInfo, lActionListID, dtDate, false) == false)
            lActionListID = 0;

         // ist da was auf dem artikel
         if (lActionListID != 0)
            {
            if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdDiscountListProducts", "DiscountListID=" + lActionListID.ToString() + " AND ProductID=" + lProductID.ToString()))
               {
               return lActionListID;
               }
            }

         // Ist der Artikel in der aktuellen Preisliste
         if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdDiscountListProducts", "DiscountListID=" + lStartListID.ToString() + " AND ProductID=" + lProductID.ToString()))
            {
            return lStartListID;
            }
         else
            {
            // Den Artikel in der Basispreisliste suchen
            lBaseListID = DataMethods.glGetDBValueCache(oClientInfo, "BaseDiscountList", "tdDiscountLists", "DiscountListID=" + lStartListID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A base list that fails gbValid ends the search at the current list.
            if (gbValid(oClientInfo, lBaseListID, dtDate, false) == false)
               lBaseListID = 0;
            if (lBaseListID != 0)
               {
               // Rekursiv die neue Basisliste im Fokus
               return glGetDiscountList(oClientInfo, lBaseListID, dtDate, lProductID);
               }
            else
               return lStartListID;
            }
         }

      /// <summary>
      /// Ermittelt welche Discountliste jetzt für einen selber gültig ist.
      /// Wurde die Discountliste durch eine andere Discountliste ausgewechselt, so wird diese gültige Discountliste bestimmt.
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lStartMatrixID">[In] Startmatrix die zu prüfen ist</param>
      /// <param name="dtDate">[In] Bezugsdatum</param>
      /// <param name="sPriceGroupProduct">[In] Produktpreisgruppe</param>
      /// <param name="sPriceGroupCustomer">[In] Kundenpreisgruppe</param>
      /// <returns>Rückgabewert:  Valider ID aus der Matrix</returns>
      public static int glGetDiscountMatrix(Sys.Data.ClientInfo oClientInfo, int lStartMatrixID, DateTime dtDate, string sPriceGroupProduct, string sPriceGroupCustomer)
         {
         // Finds the discount matrix to read for a pair of price groups, and an event handler may
         // decide it. Otherwise, when no start matrix is given, the first valid matrix of
         // DiscountMatrixType 0 is taken. Its action matrix, the matrix itself or its base matrix
         // is then chosen, depending on which one holds an exact row for the group pair.
         int lActionMatrixID, lBaseMatrixID;
         Recordset oRecordset;

         DynamicObject oObject = new DynamicObject();
         oObject.set_Prop("StartMatrixID", lStartMatrixID);
         oObject.set_Prop("Date", dtDate);
         oObject.set_Prop("PriceGroupProduct", sPriceGroupProduct);
         oObject.set_Prop("PriceGroupCustomer", sPriceGroupCustomer);
         // A handler that returns true and sets Exit decides the matrix ID, 0 by default.
         if (Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetDiscountMatrix", "", oObject))
            {
            if (oObject.get_bProp("Exit", false))
               return oObject.get_lProp("DiscountMatrixID", 0);
            }


         // The start matrix search is ordered by StartMatrix and MainMatrixDesc; the first row
         // accepted by gbValid with type 2 wins.
         if (lStartMatrixID == 0)
            {
            oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "MainMatrixID", "tdDiscountMatrixMain", "DiscountMatrixType=0", "",  "StartMatrix,MainMatrixDesc", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oRecordset.EOF)
               {
               if (gbValid(oClientInfo, oRecordset[0].lValue, dtDate, 2))
                  {
                  lStartMatrixID = oRecordset["MainMatrixID"].lValue;
                  break;
                  }
               oRecordset.MoveNext();
               }
            }

         // No valid matrix of type 0: no matrix discount.
         if (lStartMatrixID == 0)
            return 0;

         // diesen Pricelist suchen
         lActionMatrixID = DataMethods.glGetDBValue(oClientInfo, "ActionDiscountMatrix", "tdDiscountMatrixMain", "MainMatrixID=" + lStartMatrixID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
         // The action matrix must be valid on dtDate.
         if (gbValid(oClientInfo, lActionMatrixID, dtDate, 2) == false)
            lActionMatrixID = 0;

         // ist da was auf dem artikel
         if (lActionMatrixID != 0)
            {
            // Only an exact row for both group names makes a matrix win here. Wildcard rows are
            // not checked, so they are reached only through the matrix finally returned.
            if (DataMethods.gbDBExists(oClientInfo, "PriceGroupProduct", "tdDiscountMatrix", 
                                      "MainMatrixID=" + lActionMatrixID.ToString() + 
                                      " AND PriceGroupProduct=" + DataTools.gsStr2Sql(sPriceGroupProduct) + 
                                      " AND PriceGroupCustomer=" + DataTools.gsStr2Sql(sPriceGroupCustomer)))
               {
               return lActionMatrixID;
               }
            }

         // Ist der Artikel in der aktuellen Preisliste
         if (DataMethods.gbDBExists(oClientInfo, "PriceGroupProduct", "tdDiscountMatrix", 
                                    "MainMatrixID=" + lStartMatrixID.ToString() + 
                                    " AND PriceGroupProduct=" + DataTools.gsStr2Sql(sPriceGroupProduct) + 
                                    " AND PriceGroupCustomer=" + DataTools.gsStr2Sql(sPriceGroupCustomer)))
            {
            return lStartMatrixID;
            }
         else
            {
            // Die Matrix in der Basismatrix suchen
            lBaseMatrixID = DataMethods.glGetDBValue(oClientInfo, "BaseDiscountMatrix", "tdDiscountMatrixMain", "MainMatrixID=" + lStartMatrixID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Base matrices are followed recursively while each is valid. Without one, the start
            // matrix is returned even if it holds no exact row, so the callers' wildcard queries
            // run against it.
            if (gbValid(oClientInfo, lBaseMatrixID, dtDate, 2) == false)
               lBaseMatrixID = 0;
            if (lBaseMatrixID != 0)
               {
               // Rekursiv die neue Basisliste im Fokus
               return glGetDiscountMatrix(oClientInfo, lBaseMatrixID, dtDate, sPriceGroupProduct, sPriceGroupCustomer);
               }
            else
               return lStartMatrixID;
            }
         }

      /// <summary>
      /// Ermittelt die Ersatz-Preisliste
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lPriceList">[In] Preisliste</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <returns>Eigene ID falls nicht gefunden</returns>
      public static int glGetPriceListReplace(Sys.Data.ClientInfo oClientInfo, int lPriceList, DateTime dtDate)
         {
         // The checked list and the start list are the same at the outset; the start ID is what
         // ends the recursion when the chain comes back to it.
         return mlGetPriceListReplace(oClientInfo, lPriceList, lPriceList, dtDate);
         }

      /// <summary>
      /// Ermittelt die Ersatz-Discountliste
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lDiscountList">[In] Preisliste</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <returns>Eigene ID falls nicht gefunden</returns>
      public static int glGetDiscountListReplace(Sys.Data.ClientInfo oClientInfo, int lDiscountList, DateTime dtDate)
         {
         // Same setup as for price lists, for the discount replacement chain.
         return mlGetDiscountListReplace(oClientInfo, lDiscountList, lDiscountList, dtDate);
         }

      /// <summary>
      /// Ermittelt die Aktionspreisliste
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lPriceList">[In] Preisliste</param>
      /// <param name="dtDate">[In] Datum</param>
      /// <param name="lProductID">[In] Artikel</param>
      /// <returns>Eigene ID falls nicht gefunden</returns>
      public static int glGetPriceListActionList(Sys.Data.ClientInfo oClientInfo, int lPriceList, DateTime dtDate, int lProductID)
         {
         // Returns the deepest action list that contains the product, or lPriceList itself when
         // none applies.
         return mlGetPriceListActionList(oClientInfo, lPriceList, lPriceList, dtDate, lProductID);
         }

      /// <summary>
      /// Liefert die Zahlen in aufsteigender Form
      /// </summary>
      /// <param name="sSortString">[In, Out] Zahlen mit Delimiter getrennt</param>
      /// <param name="sDelimiter">[In, Optional] Begrenzungszeichen, default ;</param>
      /// <returns>Sortierte Zahlen</returns>
      private static string msSort(ref string sSortString, string sDelimiter = ";")
         {
         // Sorts the delimited decimal values in ascending order and drops duplicates. It writes
         // the minimum, then keeps searching for the smallest value greater than the last one
         // written until none is left. "0;10;50;20;10" becomes "0;10;20;50".
         string[] asValues;
         string sRerturnString;
         decimal cMinValue, cOldValue;

         asValues = StringFunctions.Split(sSortString, sDelimiter);

         // Minimalwert suchen
         cMinValue = 0;
         // First pass: the minimum of all values, via Convert.ToDecimal.
         for (int i = 0; i <= BasicFunctions.UBound(asValues); i++)
            {
            if (i == 0)
               cMinValue = System.Convert.ToDecimal(asValues[i]);
            else
               {
               if (cMinValue > System.Convert.ToDecimal(asValues[i]))
                  cMinValue = System.Convert.ToDecimal(asValues[i]);
               }
            }
         sRerturnString = DataTypeFunctions.gsCStr(cMinValue);
         cOldValue = cMinValue;

         // Der nächste größere Lösen, es gibt noch ein größerer als Null

         do
            {
            // cMinValue holds the value written last. While cMinValue equals cOldValue, no
            // candidate has been found yet; after that, cOldValue holds the smallest value seen so
            // far that is greater than cMinValue.
            cMinValue = cOldValue;
            for (int i = 0; i <= BasicFunctions.UBound(asValues); i++)
               {
               if ((cMinValue == cOldValue) || (cOldValue > System.Convert.ToDecimal(asValues[i])))
                  {
                  if (cMinValue < System.Convert.ToDecimal(asValues[i]))
                     cOldValue = System.Convert.ToDecimal(asValues[i]);
                  }
               }

            // When no larger value is found the loop ends. Equal values never pass the strict
            // comparison, so each value appears once.
            if (cMinValue != cOldValue)
               sRerturnString = sRerturnString + sDelimiter + cOldValue.ToString();
            } while (cMinValue != cOldValue);

         return sRerturnString;
         }

      /// <summary>
      /// Ermittelt die Hauptvariante einer Variante, falls Staffeln gefiltert und verglichen
      /// werden sollen
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lProductID">[In] Produktid</param>
      /// <param name="lVariantID">[In] Variantenid</param>
      /// <returns>ID der Hauptvariante</returns>
      private static int mlGetMainVariantID(Sys.Data.ClientInfo oClientInfo, int lProductID, int lVariantID)
         {
         // 0 and -1 both mean no variant.
         if (lVariantID == 0)
            return 0;

         if (lVariantID == -1)
            return 0;

         // dahin auch die Mutter prüfen
         return DataMethods.glGetDBValue(oClientInfo, "MainVariantID", "tdProductVariants", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
         }

      /// <summary>
      /// Ermittelt welche Preisliste jetzt für einen selber gültig ist.
      /// Wurde die Preisliste durch eine andere Preisliste ausgewechselt, so wird diese gültige Preisliste bestimmt.
      /// Rekursive Funktion
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lPriceList">[In] zu prüfende Preisliste</param>
      /// <param name="lStartList">[In] Start ID - Endlosschleifenabfang</param>
      /// <param name="dtDate">[In] Bezugsdatum</param>
      /// <returns>Rückgabewert:  Valider ID aus der Liste</returns>
      private static int mlGetPriceListReplace(Sys.Data.ClientInfo oClientInfo, int lPriceList, int lStartList, DateTime dtDate)
         {
         // Follows tdPriceListReplace from lPriceList to the list that replaces it on dtDate,
         // recursively: with A replaced by B and B by C, the result is C. A replacement that is
         // missing or fails gbValid ends the chain at the current list, and reaching lStartList
         // again returns lStartList.
         int lReplacePriceList;

         // A replacement row applies when dtDate lies between DateFrom and DateTo, with either
         // bound left NULL meaning open. A row with both bounds NULL matches none of the three
         // cases.
         string sFilter = "PriceListID=" + lPriceList.ToString() +
                          " AND ( (DateFrom<=" + DataTools.gsDate2Sql(dtDate) +
                          " AND DateTo>=" + DataTools.gsDate2Sql(dtDate) + ") OR " +
                          " (DateFrom<=" + DataTools.gsDate2Sql(dtDate) + " AND DateTo IS NULL) OR " +
                          " (DateFrom IS NULL AND DateTo>=" + DataTools.gsDate2Sql(dtDate) + ") ) ";

         lReplacePriceList = DataMethods.glGetDBValue(oClientInfo, "ReplaceListID", "tdPriceListReplace", sFilter, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

         DynamicObject oObject = new DynamicObject();
         oObject.set_Prop("PriceList", lPriceList);
         oObject.set_Prop("StartList", lStartList);
         oObject.set_Prop("Date", dtDate);
         oObject.set_Prop("ReplaceList", lReplacePriceList);

         // After-event handlers may substitute a different replacement list, including 0 for none.
         if (Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPrices", "GetPriceListReplace", "", oObject))
            {
            lReplacePriceList = oObject.get_lProp("ReplaceList", 0);
            }

         if (lReplacePriceList == 0)
            return lPriceList;

         // Ist die Preisliste überhaupt gültig
         if (gbValid(oClientInfo, lReplacePriceList, dtDate, true) == false)
            return lPriceList;

         // Endlosschleife! Ende!
         if (lReplacePriceList == lStartList)
            return lStartList;

         return mlGetPriceListReplace(oClientInfo, lReplacePriceList, lStartList, dtDate);
         }

      /// <summary>
      /// Ermittelt welche Discountliste jetzt für einen selber gültig ist.
      /// Wurde die Discountliste durch eine andere Discountliste ausgewechselt, so wird diese gültige Discountliste bestimmt.
      /// Rekursive Funktion
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lDiscountList">[In] zu prüfende Discountliste</param>
      /// <param name="lStartList">[In] Start ID - Endlosschleifenabfang</param>
      /// <param name="dtDate">[In] Bezugsdatum</param>
      /// <returns>Rückgabewert:  Valider ID aus der Liste</returns>
      private static int mlGetDiscountListReplace(Sys.Data.ClientInfo oClientInfo, int lDiscountList, int lStartList, DateTime dtDate)
         {
         // Same replacement chain for discount lists, via tdDiscountListReplace and the
         // GetDiscountListReplace event.
         int lReplaceDiscountList;

         string sFilter = "DiscountListID=" + lDiscountList.ToString() +
                          " AND ( (DateFrom<=" + DataTools.gsDate2Sql(dtDate) +
                          " AND DateTo>=" + DataTools.gsDate2Sql(dtDate) + ") OR " +
                          " (DateFrom<=" + DataTools.gsDate2Sql(dtDate) + " AND DateTo IS NULL) OR " +
                          " (DateFrom IS NULL AND DateTo>=" + DataTools.gsDate2Sql(dtDate) + ") ) ";

         lReplaceDiscountList = DataMethods.glGetDBValue(oClientInfo, "ReplaceListID", "tdDiscountListReplace", sFilter, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

         DynamicObject oObject = new DynamicObject();
         oObject.set_Prop("DiscountList", lDiscountList);
         oObject.set_Prop("StartList", lStartList);
         oObject.set_Prop("Date", dtDate);
         oObject.set_Prop("ReplaceList", lReplaceDiscountList);

         if (Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesPrices", "GetDiscountListReplace", "", oObject))
            {
            lReplaceDiscountList = oObject.get_lProp("ReplaceList", 0);
            }

         if (lReplaceDiscountList == 0)
            return lDiscountList;

         // Ist die Discountliste überhaupt gültig
         if (gbValid(oClientInfo, lReplaceDiscountList, dtDate, false) == false)
            return lDiscountList;

         // Endlosschleife!
         if (lReplaceDiscountList == lStartList)
            return lStartList;

         return mlGetDiscountListReplace(oClientInfo, lReplaceDiscountList, lStartList, dtDate);
         }

      /// <summary>
      /// Ermittelt welche Aktionspreisliste jetzt für die die Preisliste aktiv ist
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lPriceList">[In] zu prüfende Preisliste</param>
      /// <param name="lStartList">[In] Start ID - Endlosschleifenabfang</param>
      /// <param name="dtDate">[In] Bezugsdatum</param>
      /// <param name="lProductID">[In] Artikelnummer</param>
      /// <returns>aktive Preisliste</returns>
      private static int mlGetPriceListActionList(Sys.Data.ClientInfo oClientInfo, int lPriceList, int lStartList, DateTime dtDate, int lProductID)
         {
         // Looks for an action list of lPriceList that is valid on dtDate and contains the
         // product, taking the first in DateFrom order. It recurses into that list, so action
         // lists of action lists are followed. Returns lPriceList when none qualifies.
         Recordset oRecordset;
         string sFilter;
         bool bFound;

         // Same open-ended date window as in the replacement lookups.
         sFilter = "PriceListID=" + lPriceList.ToString() +
                   " AND ( (DateFrom<=" + DataTools.gsDate2Sql(dtDate) +
                   " AND DateTo>=" + DataTools.gsDate2Sql(dtDate) + ") OR " +
                   " (DateFrom<=" + DataTools.gsDate2Sql(dtDate) + " AND DateTo IS NULL) OR " +
                   " (DateFrom IS NULL AND DateTo>=" + DataTools.gsDate2Sql(dtDate) + ") ) ";
         oRecordset = DataMethods.grsGetDBRecordset(oClientInfo, "ActionListID", "tdPriceListActionLists", sFilter, "", "DateFrom", PublicEnums.wfEnumDataSources.wfDataSourceData);
         while (!oRecordset.EOF)
            {
            // Ist der Artikel in der Aktionsliste
            int lActionID = oRecordset["ActionListID"].lValue;
            // The action list must pass gbValid and contain the product.
            bFound = gbValid(oClientInfo, lActionID, dtDate, true);
            if (bFound)
               bFound = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPriceListProducts", "PriceListID=" + lActionID.ToString() + " AND ProductID=" + lProductID.ToString());
            // An action list equal to lStartList is skipped, so the chain does not lead back to
            // the list it started from.
            if (lActionID == lStartList)
               bFound = false;

            if (bFound)
               return mlGetPriceListActionList(oClientInfo, lActionID, lStartList, dtDate, lProductID);

            oRecordset.MoveNext();
            }

         return lPriceList;
         }

      /// <summary>
      /// Ermittelt eine Kundengruppe
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] Kunde</param>
      /// <param name="lDivisionNr">[In] Mandant</param>
      /// <returns>Kundengruppe</returns>
      private static string gsGetCustomerGroup(Sys.Data.ClientInfo oClientInfo, int lCustomerID, int lDivisionNr)
         {
         // Universeller Hook -> Javascript Einstiegspunkt!
         // Du kannst hier die Kundengruppe ermitteln
         DynamicObject oObject = new DynamicObject();
         // Supplies the customer group for the tree walks. A handler of the GetCustomerGroup
         // before-event may provide it; otherwise the customer's CustomerGroup field is used.
         // lDivisionNr is only passed to the handler.
         oObject.set_Prop("CustomerID", lCustomerID);
         oObject.set_Prop("DivisionNr", lDivisionNr);
         Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesPrices", "GetCustomerGroup", "", oObject);
         if (oObject.get_sProp("CustomerGroup", "").bIsNotNullOrEmpty())
            return oObject.get_sProp("CustomerGroup", "");
         else
            return DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
         }

      /// <summary>
      /// Ermittelt den Anzeigewert des Rabatts des Kunden
      /// </summary>
      /// <param name="oClientInfo">[In, Out] Referenz auf das <c>ClientInfo</c>-Objekt</param>
      /// <param name="lCustomerID">[In] Kunde</param>
      /// <returns>Wert</returns>
      public static SalesPrices.wfEnumShowDiscountMethod glGetCustomerShowDiscountMethod(Sys.Data.ClientInfo oClientInfo, int lCustomerID)
         {
         // Show-discount method: the customer's ShowDiscounts, else the value of the customer's
         // group, else DefaultYes. The group is read directly from tdCustomers.CustomerGroup,
         // without the GetCustomerGroup event. Nonzero values are cast to the enum as they are.
         int nShowDiscounts;

         nShowDiscounts = DataMethods.glGetDBValueCache(oClientInfo, "ShowDiscounts", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
         if (nShowDiscounts == 0)
            {
            // Kundengruppe ermitteln
            string sCustomerGroup = DataMethods.gsGetDBValueCache(oClientInfo, "CustomerGroup", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            nShowDiscounts = DataMethods.glGetDBValueCache(oClientInfo, "ShowDiscounts", "tdCustomerGroups", "CustomerGroupName=" + sCustomerGroup.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

         if (nShowDiscounts == 0)
            return SalesPrices.wfEnumShowDiscountMethod.DefaultYes;
         else
            return (SalesPrices.wfEnumShowDiscountMethod) nShowDiscounts;
         }

      /// <summary>
      /// Wie sollen Rabatte für Kunden angezeigt werden
      /// </summary>
      public enum wfEnumShowDiscountMethod
         {
         /// <summary>
         /// Ja wenn der Artikel es erlaubt
         /// </summary>
         DefaultYes = 1,
         /// <summary>
         /// Nein wenn der Artikel es erlaubt
         /// </summary>
         DefaultNo = 2,
         /// <summary>
         /// Ja
         /// </summary>
         Yes = 3,
         /// <summary>
         /// Nein
         /// </summary>
         No = 4
         }
      #endregion
      }
   }
