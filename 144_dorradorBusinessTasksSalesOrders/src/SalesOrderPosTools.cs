/*
 * Moves stock variant and serial number data between sales order positions (and their nested
 * combinations) and the XML form of a stock VariantInfo object. The gsGet methods copy a
 * position's or combination's product, quantity, unit and warehouse data, plus each variant line,
 * into a VariantInfo and return its XML. The gbSet methods parse such XML, replace the stored
 * variant lines, convert each quantity into position and base units, and then update totals,
 * prices and weights. When a position with exactly one variant has combinations,
 * mInheritCombVariants carries its dimension values over to the combination products. Setting a
 * position's variants also links the documents of each variant's charge to the order, and a
 * separate pair of methods looks up duty rate numbers for a position.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dorrador.Sys.Data; 
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Document;
using dorrador.Sys.Xml; 

using dorrador.BusinessTasks.Sales.Prices;


namespace dorrador.BusinessTasks.Sales.Orders
{
  /// <summary>
  /// Stateless holder of helpers: every member is static and works only on the objects and client
  /// context passed in.
  /// </summary>
  public class SalesOrderPosTools
  {
    /// <summary>
    /// Scans the product's dimension rows once. A row whose DimensionType is 2 sets
    /// bHasSerialNumbers; every other row sets bHasVariants, and such a row with a nonzero
    /// Mandetory value also sets bHasMainVariants. All three flags start false, so a product with
    /// no dimension rows reports none of them, and the result is always true.
    /// </summary>
    public static bool gbGetProductVariantInfo(ClientInfo oClientInfo, int lProductID, ref bool bHasVariants, ref bool bHasMainVariants, ref bool bHasSerialNumbers)
    {
      bHasVariants = false; 
      bHasMainVariants = false; 
      bHasSerialNumbers = false; 

      var oRs = DataMethods.grsGetDBRecordset(oClientInfo, "DimensionType,Mandetory", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID", "ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      while (!(oRs.EOF))
      {
        if (oRs.get_Fields("DimensionType").lValue == 2)
        {
          bHasSerialNumbers = true; 
        }
        else 
        {
          bHasVariants = true; 
          if (oRs.get_Fields("Mandetory").lValue != 0)
            bHasMainVariants = true; 
        }
        oRs.MoveNext(); 
      }
      oRs.Close();

      return true; 
    }

    /// <summary>
    /// Resolves IDs to objects before building XML: it reads the position's OrderID, loads the
    /// whole order and searches its positions for the matching OrderPosID. An unknown position, a
    /// failed load or an unknown combination ID each yield an empty string. lOrderPosCombID 0 means
    /// the position itself; any other value is searched depth-first through the position's
    /// combination tree.
    /// </summary>
    public static string gsGetStockVariantXml(ClientInfo oClientInfo, int lOrderPosID, int lOrderPosCombID, bool bOnlyConfigs, bool bNewPos)
    {
      int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData); 
      if (lOrderID == 0)
        return ""; 

      var oOrder = new SalesOrder(); 
      if (!(oOrder.gbLoad(oClientInfo, lOrderID, false)))
        return ""; 

      SalesOrderPos oPos = null; 
      var bFound = false; 
      foreach (SalesOrderPos oItem in oOrder.Positions)
      {
        if (oItem.oMember.get_lProp("OrderPosID", 0) == lOrderPosID)
        {
          bFound = true; 
          oPos = oItem; 
          break;
        }
      }

      if (!(bFound))
        return ""; 

      if (lOrderPosCombID == 0)
        return gsGetStockVariantXml(oClientInfo, oOrder, oPos, bOnlyConfigs, bNewPos);

      var oComb = goGetSalesOrderPosComb(oClientInfo, oPos, lOrderPosCombID, oPos.Combinations); 
      if (oComb == null)
        return ""; 

      return gsGetStockVariantXmlComb(oClientInfo, oOrder, oPos, oComb, bOnlyConfigs);
    }

    public static string gsGetStockVariantXml(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, bool bOnlyConfigs = false)
    {
      return gsGetStockVariantXml(oClientInfo, oSalesOrder, oSalesPos, bOnlyConfigs, false);
    }

    /// <summary>
    /// Returns an empty string when the position has neither variants nor serial numbers, or when
    /// the order type can't be initialised, so callers can treat empty as nothing to show.
    /// </summary>
    public static string gsGetStockVariantXml(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, bool bOnlyConfigs, bool bNewPos)
    {
      var oMem = oSalesPos.oMember; 
      if (oMem.get_lProp("HasVariants", 0) == 0 && oMem.get_lProp("HasSerialNumbers", 0) == 0)
        return ""; 

      var oOrderType = new SalesOrderType(); 
      if (!(oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0))))
        return ""; 

      var oVarInfo = new BusinessTasks.Stock.StockVariants.VariantInfo(); 
      oVarInfo.oMember.set_Prop("SalesOrderID", oSalesOrder.lOrderID);
      oVarInfo.oMember.set_Prop("SalesOrderPosID", oMem.get_lProp("OrderPosID", 0));
      oVarInfo.oMember.set_Prop("ProductID", oMem.get_lProp("ProductID", 0));
      oVarInfo.oMember.set_Prop("ProductNumber", oMem.get_sProp("ProductNumber", ""));
      oVarInfo.oMember.set_Prop("Matchcode", oMem.get_sProp("Name1", ""));
      oVarInfo.oMember.set_Prop("Quantity", oMem.get_cProp("Quantity", 0));
      oVarInfo.oMember.set_Prop("Unit", oMem.get_sProp("Unit", ""));
      oVarInfo.oMember.set_Prop("UnitDecimals", oMem.get_lProp("QuantityDecimals", 0));
      oVarInfo.oMember.set_Prop("HasVariants", oMem.get_lProp("HasVariants", 0));
      oVarInfo.oMember.set_Prop("HasSerialNumbers", oMem.get_lProp("HasSerialNumbers", 0));
      oVarInfo.oMember.set_Prop("WarehouseID", oMem.get_lProp("WarehouseID", 0));

      // A consignment warehouse on the order replaces the position's warehouse, unless the order
      // type's lWarehouseStock is 2 or -2.
      if (oSalesOrder.oMember.get_lProp("ConsignmentWarehouse") != 0
        && DataTypeFunctions.Abs(oOrderType.lWarehouseStock) != 2)
        oVarInfo.oMember.set_Prop("WarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse"));

      // The sign of lWarehouseStock drives three flags: a positive value adds quantity, zero
      // disables serial numbers, and any nonzero value shows all variants. Example:
      // lWarehouseStock -1 gives AddQuantity false, DisableSerialNumbers false and ShowAllVariants
      // true.
      oVarInfo.oMember.set_Prop("AddQuantity", DataTypeFunctions.glCInt(oOrderType.lWarehouseStock > 0));
      oVarInfo.oMember.set_Prop("DisableSerialNumbers", DataTypeFunctions.glCInt(oOrderType.lWarehouseStock == 0));
      oVarInfo.oMember.set_Prop("ShowAllVariants", DataTypeFunctions.glCInt(oOrderType.lWarehouseStock != 0));
      // The general property Sales_ShowAllVariantsOnAllOrderTypes overrides the two flags derived
      // from the order type, so even an order type with lWarehouseStock 0 allows serial numbers
      // and shows all variants.
      if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_ShowAllVariantsOnAllOrderTypes", false, 0, 0))
      {
        oVarInfo.oMember.set_Prop("DisableSerialNumbers", false);
        oVarInfo.oMember.set_Prop("ShowAllVariants", true);
      }
      oVarInfo.oMember.set_Prop("PosID", oMem.get_lProp("StockPosID", 0));


      // The direction is negative when lWarehouseStock is below zero, and a negative position
      // quantity flips it once more. Example: lWarehouseStock 1 and Quantity -3 give bNeg true, so
      // the inward movement type is chosen. With lWarehouseStock 2 or -2 the result is a transfer
      // in both directions.
      var bNeg = oOrderType.lWarehouseStock < 0;
      //abhängig vom vorzeichen der Menge
      if (oMem.get_cProp("Quantity", 0) < 0)
      // Richung invertieren
        bNeg = !(bNeg);

      if (bNeg)
      {
        if (DataTypeFunctions.Abs(oOrderType.lWarehouseStock) != 2)
          oVarInfo.oMember.set_Prop("MovementTypeID", (int)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeInward);
        else
          oVarInfo.oMember.set_Prop("MovementTypeID", (int)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeTransfer);
      }
      else
      {
        if (DataTypeFunctions.Abs(oOrderType.lWarehouseStock) != 2)
          oVarInfo.oMember.set_Prop("MovementTypeID", (int)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeLeafin);
        else
          oVarInfo.oMember.set_Prop("MovementTypeID", (int)BusinessTasks.Stock.StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeTransfer);
      }

      // ShowSingle becomes -1 only for existing positions whose product has VariantPrices set; for
      // a new position it stays 0.
      oVarInfo.oMember.set_Prop("ShowSingle", 0);
      if (!bNewPos)
      {
        if (DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + oMem.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
          oVarInfo.oMember.set_Prop("ShowSingle", -1);
      }

      // Each stored variant line becomes one VariantInfoPos, in the position's variant order. It
      // carries the line's quantity and variant ID, the description read from tdProductVariants,
      // and the line's serial number ident groups.
      foreach (SalesOrderPosVar oPosVar in oSalesPos.Variants)
      {
        var oVarInfoPos = new BusinessTasks.Stock.StockVariants.VariantInfoPos(); 
        oVarInfoPos.cQuantity = oPosVar.oMember.get_cProp("Quantity", 0);
        oVarInfoPos.lVariantID = oPosVar.oMember.get_lProp("VariantID", 0);
        oVarInfoPos.sVariantDesc = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + oVarInfoPos.lVariantID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

        foreach (object oIdentGroup in oPosVar.SerialNumbers)
          oVarInfoPos.IdentGroups.Add(oIdentGroup, "", -1, -1); 
  
        oVarInfo.VariantPositions.Add(oVarInfoPos, "", -1, -1); 
      }

      // Line breaks are stripped from the generated XML, so the result is a single-line string.
      return StringFunctions.Replace(oVarInfo.sXML(bOnlyConfigs), StringFunctions.vbCrLf(), "", true);
    }

    public static bool gbSetStockVariantXml(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, string sXmlVar)
    {
      return gbSetStockVariantXml(oClientInfo, oSalesOrder, oSalesPos, sXmlVar, false);
    }

    /// <summary>
    /// Parses the XML and rebuilds the position's variant lines from it. Returns false when the
    /// position has no variants or serial numbers or the XML can't be parsed. Returns true, with
    /// the position untouched, when a before-event handler sets ExitEvent. bSetWarehouse only has
    /// an effect when the caller passes true and the general property
    /// SalesSetSerialNumberWarehouseInPos is also set.
    /// </summary>
    public static bool gbSetStockVariantXml(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, string sXmlVar, bool bSetWarehouse)
    {
      if (bSetWarehouse)
        bSetWarehouse = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesSetSerialNumberWarehouseInPos", false, 0, 0);

      var oMem = oSalesPos.oMember; 
      if (oMem.get_lProp("HasVariants", 0) == 0 && oMem.get_lProp("HasSerialNumbers", 0) == 0)
        return false; 

      decimal cQT = 0;
      decimal cQB = 0;

      var bVariantPrices = DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + oMem.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
      SalesOrderPosVar oPosVar; 
      // iPosVarVariantID keeps the first variant the position had before the rebuild, and is read
      // only when the product has variant prices. iSampleVariantID ends up as the last variant
      // read from the XML. The two are compared further down to decide whether prices are
      // refreshed.
      var iPosVarVariantID = 0;
      var iSampleVariantID = 0;

      if(bVariantPrices)
      {
        if(oSalesPos.Variants.Count() > 0)
        {
          oPosVar = (SalesOrderPosVar) oSalesPos.Variants[0];
          iPosVarVariantID = oPosVar.oMember.get_lProp("VariantID", 0); 
        }
      }

      var oVarInfo = new BusinessTasks.Stock.StockVariants.VariantInfo(); 
      if (!(oVarInfo.bSetXml(sXmlVar)))
        return false; 

      // Handlers of the SetStockVariantXml before-event receive the order, the position, the raw
      // XML and the parsed VariantInfo. A handler can take over the whole update by setting
      // ExitEvent.
      var oDyn = new DynamicObject();
      oDyn.set_Prop("Order", oSalesOrder );
      oDyn.set_Prop("OrderPos", oSalesPos );
      oDyn.set_Prop("XmlVar", sXmlVar);
      oDyn.set_Prop("VarInfo", oVarInfo );
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "SetStockVariantXml", "", oDyn);
      if(oDyn.get_bProp("ExitEvent"))
        return true;

      // Existing variant lines are dropped before the XML's lines are added, so the XML replaces
      // them rather than merging with them.
      oSalesPos.gClearVariants(); 

      var sUnit = oMem.get_sProp("Unit", ""); 
      var sBaseUnit = oMem.get_sProp("BaseUnit", ""); 
      foreach (BusinessTasks.Stock.StockVariants.VariantInfoPos oItem in oVarInfo.VariantPositions)
      {
        oPosVar = new SalesOrderPosVar(); 
        oPosVar.oMember.set_Prop("VariantID", oItem.lVariantID);
        iSampleVariantID = oItem.lVariantID;

        foreach (object oIdentGroup in oItem.IdentGroups)
          oPosVar.SerialNumbers.Add(oIdentGroup, "", -1, -1); 

        //Gesamtbestandseinheit des Auftrags in Einheit der Variante umrechnen
        decimal cQ = oItem.cQuantity; //variant quantity
        decimal cBQ;
        // The unit is read from the VariantInfo header, so all lines share one unit. The variant
        // quantity is first turned into base units: unchanged if it is the base unit, multiplied
        // by the position's UnitConversion if it is the position's unit, otherwise multiplied by
        // the tdProductUnits conversion for that unit. A conversion of zero or below is treated as
        // 1.
        var sVarUnit = oVarInfo.oMember.get_sProp("Unit", ""); 
        if (sVarUnit == sBaseUnit)
          cBQ = cQ;
        else if (sVarUnit == sUnit)
        {
          decimal cVarConv = oMem.get_cProp("UnitConversion", 0);
          if (cVarConv <= 0)
            cVarConv = 1;

          cBQ = cQ * cVarConv; //convert variant quantity to base units quantity
        }
        else 
        {
          decimal cVarConv = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + oMem.get_lProp("ProductID", 0).ToString() + " AND Unit=" +
            DataTools.gsStr2Sql(sVarUnit), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

          if (cVarConv <= 0)
            cVarConv = 1;

          cBQ = cQ * cVarConv; //convert variant quantity to base units quantity
        }

        decimal cConv = oMem.get_cProp("UnitConversion", 0);
        if (cConv <= 0)
          cConv = 1;

        // Example: position UnitConversion 12, QuantityDecimals 0, variant quantity 2.5 in the
        // position unit. Base is 30, position quantity is 30 / 12 = 2.5, which is rounded to 3,
        // and base is recomputed as 3 × 12 = 36, so quantity and base quantity stay consistent
        // after rounding.
        cQ = cBQ / cConv; //umrechnung basismengeneinheit in positions-einheit
        cQ = DataTypeFunctions.gcRound(cQ, oMem.get_lProp("QuantityDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundUp); //and immer aufrunden

        cBQ = cQ * cConv; // und zurückrechnung auf basismengeneinheit für saubere gesamtmenge

        oPosVar.oMember.set_Prop("Quantity", cQ);
        oPosVar.oMember.set_Prop("BaseQuantity", cBQ); 

        // Running totals over all lines, in position and base units, become the position's new
        // quantity after the loop.
        cQT += cQ;
        cQB += cBQ;

        oSalesPos.Variants.Add(oPosVar, "", -1, -1); 

        // Each parsed line may also link documents of its charge to the order; the return value is
        // not used here.
        gbSetChargeDocumentReference(oClientInfo, oSalesOrder, oItem);
      }
      // The XML totals are summed as given, and the position keeps its original sign. A negative
      // position quantity gets the negated totals, while zero or positive takes them as they are.
      // Example: old Quantity -4 and lines of 1 and 2 give Quantity -3.
      if (oMem.get_cProp("Quantity", 0) >= 0)
      {
        oMem.set_Prop("Quantity", cQT);
        oMem.set_Prop("BaseQuantity", cQB);
      }
      else
      {
        oMem.set_Prop("Quantity", -cQT);
        oMem.set_Prop("BaseQuantity", -cQB);
      }

      if (bSetWarehouse)
      {
        // A returned warehouse ID of -1 leaves the position's warehouse as it was.
        int iWarehouseID = BusinessTasks.Stock.StockVariants.StockVariant.glGetSerialNumberWarehouseID(oClientInfo, oVarInfo);
        if (iWarehouseID != -1)
          oMem.set_Prop("WarehouseID", iWarehouseID);
      }

      // Prices are recomputed only for variant-priced products without a manual price. Even then
      // it happens only when the position has no ReferencePosID or the variant changed. Example: a
      // referenced position that had variant 17 and gets 17 again as the last XML line keeps its
      // price.
      if (bVariantPrices && !oMem.get_bProp("PriceManual", false))
      {
        if (oMem.get_lProp("ReferencePosID") == 0 || !(iPosVarVariantID == iSampleVariantID)) //only get new prices if varinats are different
        {
          // GetsDiscount is saved before the two refresh calls and written back after them, so the
          // position ends with the same GetsDiscount value it had before.
          var bGetsDiscount = oMem.get_bProp("GetsDiscount", false);
          SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, oSalesPos);
          SalesOrderPosMethods.gbRefreshProductValuationPrice(oClientInfo, oSalesOrder, oSalesPos);
          oMem.set_Prop("GetsDiscount", bGetsDiscount);
        }
      }

      // mInheritCombVariants is called directly here, so the CombinationsMark check in
      // gInheritCombVariants does not apply. It runs after quantities and prices are set, and the
      // weight refresh comes last.
      if(oSalesPos.Combinations.Count() > 0)
        mInheritCombVariants(oClientInfo, oSalesPos, oSalesPos.Combinations);

      SalesOrderPosMethods.gbRefreshPosVariantsWeight(oClientInfo, oSalesPos);

      return true; 
    }

    
    public static bool gbSetStockVariantXmlNewPos(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oFirstPos, string sXmlVar)
    {
      return gbSetStockVariantXmlNewPos(oClientInfo, oSalesOrder, oFirstPos, sXmlVar, false); 
    }

    /// <summary>
    /// Works like gbSetStockVariantXml, but for a freshly entered position. If the product has
    /// variant prices, or is a resource-list product type with the general property
    /// OrderSplitComponentVariantPos set, each XML line after the first gets its own new position.
    /// Otherwise every line goes into oFirstPos. The early returns match the other setter, and the
    /// SetStockVariantXmlNewPos before-event can end the work through ExitEvent.
    /// </summary>
    public static bool gbSetStockVariantXmlNewPos(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oFirstPos, string sXmlVar, bool bSetWarehouse)
    {
      if (bSetWarehouse)
        bSetWarehouse = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesSetSerialNumberWarehouseInPos", false, 0, 0);


      var oMem = oFirstPos.oMember; 
      if (oMem.get_lProp("HasVariants", 0) == 0 && oMem.get_lProp("HasSerialNumbers", 0) == 0)
        return false; 

      var lProductID = oFirstPos.oMember.get_lProp("ProductID", 0);
      var bVariantPrices = DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
      var bIsRessource = DataMethods.gbGetDBValue(oClientInfo, "pt.IsResourceList", "tdProductTypes pt INNER JOIN tdProducts p ON pt.ProductTypeID=p.ProductType", "p.ProductID=" + lProductID.ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (bIsRessource)
        bIsRessource = GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderSplitComponentVariantPos", false, 0, 0);


      var oVarInfo = new BusinessTasks.Stock.StockVariants.VariantInfo();
      if (!(oVarInfo.bSetXml(sXmlVar)))
        return false;


      var oDyn = new DynamicObject();
      oDyn.set_Prop("Order", oSalesOrder);
      oDyn.set_Prop("FirstPos", oFirstPos);
      oDyn.set_Prop("XmlVar", sXmlVar);
      oDyn.set_Prop("VariantPrices", bVariantPrices);
      oDyn.set_Prop("VarInfo", oVarInfo);
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "SetStockVariantXmlNewPos", "", oDyn);
      if (oDyn.get_bProp("ExitEvent"))
        return true;

      oFirstPos.gClearVariants();
      // iUsePos is the index passed to the order's bAdd for new positions, or -1. It starts at 1
      // and counts positions up to oFirstPos. Example: oFirstPos is the third of five positions,
      // so iUsePos is 3. If it is the last position, or is not found, the value reaches the
      // position count or more and is reset to -1. iUsePos and sPosNumber are only filled when the
      // product has variant prices.
      var iUsePos = -1; 
      var sPosNumber = ""; 
      if (bVariantPrices)
      {
        iUsePos = 1; 
        foreach (SalesOrderPos oItemPos in oSalesOrder.Positions)
        {
          if (oItemPos == oFirstPos)
            break;
    
          iUsePos = iUsePos + 1; 
        }
        if (!(iUsePos < oSalesOrder.Positions.lCount()))
          iUsePos = -1; 

        sPosNumber = oFirstPos.oMember.get_sProp("PosNumber", "");
      }

      var bFirst = true;
      decimal cQTTot = 0;
      decimal cQBTot = 0;

      SalesOrderPos oPos;
      SalesOrderPosVar oPosVar;
      foreach (BusinessTasks.Stock.StockVariants.VariantInfoPos oItem in oVarInfo.VariantPositions)
      {
        // && binds tighter than ||, so the first line always uses oFirstPos. Later lines use it
        // only when neither variant prices nor the resource split apply.
        if (bFirst || !bVariantPrices && !bIsRessource)
          oPos = oFirstPos;
        else
        {
          oPos = new SalesOrderPos();
          oPos.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
          SalesOrderPosMethods.gbSetProduct(oClientInfo, oSalesOrder, oPos, lProductID, true);

          // New positions get numbers that follow the first position's PosNumber. When that is
          // empty, as it always is in the resource-only case, the order's next position number is
          // used.
          if(sPosNumber.bIsNullOrEmpty())
            oPos.oMember.set_Prop("PosNumber", oSalesOrder.gsGetNextPositionNumber(oClientInfo));
          else
          {
            sPosNumber = SalesOrderTools.gsGetNextPositionNumber(oClientInfo, sPosNumber);
            oPos.oMember.set_Prop("PosNumber", sPosNumber);
          }

          // The index is advanced after each insert, so consecutive new positions get consecutive
          // indexes; -1 stays -1.
          oSalesOrder.Positions.bAdd(oPos, iUsePos);
          if (iUsePos > -1)
            iUsePos = iUsePos + 1;

          oPos.gClearVariants();
        }

        // Units are read from the position the line lands in. For new positions they come from
        // gbSetProduct, called for the same product.
        var sUnit = oPos.oMember.get_sProp("Unit", "");
        var sBaseUnit = oPos.oMember.get_sProp("BaseUnit", "");

        oPosVar = new SalesOrderPosVar();
        oPosVar.oMember.set_Prop("VariantID", oItem.lVariantID);
        foreach (object oIdentGroup in oItem.IdentGroups)
          oPosVar.SerialNumbers.Add(oIdentGroup, "", -1, -1);

        //Gesamtbestandseinheit des Auftrags in Einheit der Variante umrechnen
        decimal cQ = oItem.cQuantity; //variant quantity
        decimal cBQ;
        var sVarUnit = oVarInfo.oMember.get_sProp("Unit", "");
        // The conversion and rounding are the same as in gbSetStockVariantXml, rounded up to the
        // target position's QuantityDecimals. Example: tdProductUnits conversion 6 for the variant
        // unit, position conversion 12, QuantityDecimals 0 and quantity 5. Base is 30, position
        // quantity is 2.5, which is rounded to 3, and base becomes 36.
        if (sVarUnit == sBaseUnit)
          cBQ = cQ;
        else if (sVarUnit == sUnit)
        {
          decimal cVarConv = oPos.oMember.get_cProp("UnitConversion", 0);
          if (cVarConv <= 0)
            cVarConv = 1;

          cBQ = cQ * cVarConv; //convert variant quantity to base units quantity
        }
        else
        {
          decimal cVarConv = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" +
            DataTools.gsStr2Sql(sVarUnit), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

          if (cVarConv <= 0)
            cVarConv = 1;

          cBQ = cQ * cVarConv; //convert variant quantity to base units quantity
        }

        decimal cConv = oPos.oMember.get_cProp("UnitConversion", 0);
        if (cConv <= 0)
          cConv = 1;

        cQ = cBQ / cConv; //umrechnung basismengeneinheit in positions-einheit
        cQ = DataTypeFunctions.gcRound(cQ, oPos.oMember.get_lProp("QuantityDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundUp); //and immer aufrunden

        cBQ = cQ * cConv; // und zurückrechnung auf basismengeneinheit für saubere gesamtmenge
        oPosVar.oMember.set_Prop("Quantity", cQ);
        oPosVar.oMember.set_Prop("BaseQuantity", cBQ);

        // The totals are used only when all lines share oFirstPos.
        cQTTot += cQ;
        cQBTot += cBQ;

        oPos.Variants.Add(oPosVar, "", -1, -1);

        // With split positions, each one is finished right away. Its quantity is its single line,
        // then price, valuation price and weight are refreshed. Combination variants are inherited
        // only when CombinationsMark is 1, and the serial number warehouse is applied.
        if (bVariantPrices || bIsRessource)
        {
          oPos.oMember.set_Prop("Quantity", cQ);
          oPos.oMember.set_Prop("BaseQuantity", cBQ);

          SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, oPos);
          SalesOrderPosMethods.gbRefreshProductValuationPrice(oClientInfo, oSalesOrder, oPos);

          SalesOrderPosMethods.gbRefreshPosVariantsWeight(oClientInfo, oPos);

          gInheritCombVariants(oClientInfo, oPos);

          if (bSetWarehouse)
          {
            int iWarehouseID = BusinessTasks.Stock.StockVariants.StockVariant.glGetSerialNumberWarehouseID(oClientInfo, oVarInfo);
            if (iWarehouseID != -1)
              oPos.oMember.set_Prop("WarehouseID", iWarehouseID);
          }
        }

        // When the SalesAddProcurementTime general property selects procurement time for new
        // positions, the order is first recalculated if the position has combinations, and then
        // the delivery date is computed. This runs for every line, including lines that went into
        // oFirstPos.
        if (GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesAddProcurementTime") == (int)PublicEnums.wfEnumCalcProcurementTime.wfCalcProcurementTimeNewPositions)
        {
          if (oPos.Combinations.Count() > 0)
            SalesOrderMethods.gbRecalcOrder(oClientInfo, oSalesOrder);

          SalesOrderPosMethods.gbCalcProductDeliveryDate(oClientInfo, oSalesOrder, oPos, true);
        }
        // A fresh event object is used for each line's after-event, so oDyn no longer refers to
        // the before-event object.
        oDyn = new DynamicObject(); 
        oDyn.set_Prop("SalesOrderPos", oPos);
        oDyn.set_Prop("SalesPosVar", oPosVar);
        oDyn.set_Prop("Order", oSalesOrder);
        SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "SetSalesOrderPosVariant", "", oDyn);

        bFirst = false;
      }

      //query property in case we didn't get new pos from variant prices
      if (!bVariantPrices && !bIsRessource)
      {
        oFirstPos.oMember.set_Prop("Quantity", cQTTot);
        oFirstPos.oMember.set_Prop("BaseQuantity", cQBTot);

        SalesOrderPosMethods.gbRefreshProductPrice(oClientInfo, oSalesOrder, oFirstPos);
        SalesOrderPosMethods.gbRefreshProductValuationPrice(oClientInfo, oSalesOrder, oFirstPos);

        if (bSetWarehouse)
        {
          int iWarehouseID = BusinessTasks.Stock.StockVariants.StockVariant.glGetSerialNumberWarehouseID(oClientInfo, oVarInfo);
          if (iWarehouseID != -1)
            oFirstPos.oMember.set_Prop("WarehouseID", iWarehouseID);
        }
      }

      // These last steps run on oFirstPos in every case, even when it was already handled inside
      // the loop.
      if (oFirstPos.Combinations.Count() > 0)
        mInheritCombVariants(oClientInfo, oFirstPos, oFirstPos.Combinations);

      SalesOrderPosMethods.gbRefreshPosVariantsWeight(oClientInfo, oFirstPos);

      return true; 
    }

    public static string gsGetStockVariantXmlComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderPosComb oComb, bool bOnlyConfigs = false)
    {
      return gsGetStockVariantXmlComb(oClientInfo, oSalesOrder, oSalesPos, oComb, bOnlyConfigs, false);
    }

    /// <summary>
    /// Works like the position version, but for one combination line. The quantity is multiplied by
    /// QuantityFactor, decimals come from the parent position, and no order or position IDs are
    /// set. bChangeQuantitySign negates each variant line's quantity in the XML.
    /// </summary>
    public static string gsGetStockVariantXmlComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderPosComb oComb, bool bOnlyConfigs, bool bChangeQuantitySign)
    {
      var oMem = oComb.oMember; 
      if (oMem.get_lProp("HasVariants", 0) == 0 && oMem.get_lProp("HasSerialNumbers", 0) == 0)
        return ""; 

      var oOrderType = new SalesOrderType(); 
      if (!(oOrderType.gbInit(oClientInfo, oSalesOrder.oMember.get_lProp("OrderType", 0))))
        return ""; 

      var oVarInfo = new BusinessTasks.Stock.StockVariants.VariantInfo(); 
      oVarInfo.oMember.set_Prop("ProductID", oMem.get_lProp("ProductID", 0));
      oVarInfo.oMember.set_Prop("ProductNumber", oMem.get_sProp("ProductNumber", ""));
      oVarInfo.oMember.set_Prop("Matchcode", oMem.get_sProp("Name1", ""));
      // Example: Quantity 2 with QuantityFactor 3 gives 6. A missing QuantityFactor defaults to 0,
      // so the quantity becomes 0.
      oVarInfo.oMember.set_Prop("Quantity", oMem.get_cProp("Quantity") * oMem.get_cProp("QuantityFactor", 0)); //multiply with quantity factor so we get a real quantity
      oVarInfo.oMember.set_Prop("Unit", oMem.get_sProp("Unit", ""));
      oVarInfo.oMember.set_Prop("UnitDecimals", oSalesPos.oMember.get_lProp("QuantityDecimals", 0));
      oVarInfo.oMember.set_Prop("HasVariants", oMem.get_lProp("HasVariants", 0));
      oVarInfo.oMember.set_Prop("HasSerialNumbers", oMem.get_lProp("HasSerialNumbers", 0));
      oVarInfo.oMember.set_Prop("WarehouseID", oMem.get_lProp("WarehouseID", 0));

      // Warehouse precedence runs in three steps. The combination's own warehouse comes first. It
      // is replaced by the parent position's nonzero warehouse when
      // OrderStockBooking_UsePosWarehouseOnComb is set. It is replaced again by the order's
      // consignment warehouse, unless lWarehouseStock is 2 or -2.
      if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderStockBooking_UsePosWarehouseOnComb", false))
      if (oSalesPos.oMember.get_lProp("WarehouseID") != 0)
          oVarInfo.oMember.set_Prop("WarehouseID", oSalesPos.oMember.get_lProp("WarehouseID"));

      if (oSalesOrder.oMember.get_lProp("ConsignmentWarehouse") != 0
      && DataTypeFunctions.Abs(oOrderType.lWarehouseStock) != 2)
        oVarInfo.oMember.set_Prop("WarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse"));

      // Unlike the position version, the Sales_ShowAllVariantsOnAllOrderTypes property is not
      // consulted here.
      oVarInfo.oMember.set_Prop("AddQuantity", DataTypeFunctions.glCInt(oOrderType.lWarehouseStock > 0));
      oVarInfo.oMember.set_Prop("DisableSerialNumbers", DataTypeFunctions.glCInt(oOrderType.lWarehouseStock == 0)); 
      oVarInfo.oMember.set_Prop("ShowAllVariants", DataTypeFunctions.glCInt(oOrderType.lWarehouseStock != 0));
      oVarInfo.oMember.set_Prop("PosID", oMem.get_lProp("StockPosID", 0));

      // ShowSingle depends only on the product's VariantPrices; there is no new-position case.
      oVarInfo.oMember.set_Prop("ShowSingle", 0);
      if(DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + oMem.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
        oVarInfo.oMember.set_Prop("ShowSingle", -1);


      foreach (SalesOrderPosCombVar oPosVar in oComb.Variants)
      {
        var oVarInfoPos = new BusinessTasks.Stock.StockVariants.VariantInfoPos(); 
        oVarInfoPos.cQuantity = oPosVar.oMember.get_cProp("Quantity", 0);
        if (bChangeQuantitySign)
          oVarInfoPos.cQuantity = -oVarInfoPos.cQuantity;

        oVarInfoPos.lVariantID = oPosVar.oMember.get_lProp("VariantID", 0);
        oVarInfoPos.sVariantDesc = DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdProductVariants", "VariantID=" + oVarInfoPos.lVariantID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

        foreach (object oIdentGroup in oPosVar.SerialNumbers)
          oVarInfoPos.IdentGroups.Add(oIdentGroup, "", -1, -1); 

        oVarInfo.VariantPositions.Add(oVarInfoPos, "", -1, -1); 
      }

      return StringFunctions.Replace(oVarInfo.sXML(bOnlyConfigs), StringFunctions.vbCrLf(), "", true);
    }

    /// <summary>
    /// Rebuilds a combination's variant lines from XML. The base unit is read from tdProducts
    /// instead of from the member. Quantities are converted but not rounded, so both values keep
    /// full precision. The combination's own quantity is left unchanged, and only the parent
    /// position's weight is refreshed. Returns false when the combination has no variants or serial
    /// numbers, or the XML can't be parsed.
    /// </summary>
    public static bool gbSetStockVariantXmlComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderPosComb oComb, string sXmlVar)
    {
      var oMem = oComb.oMember; 
      if (oMem.get_lProp("HasVariants", 0) == 0 && oMem.get_lProp("HasSerialNumbers", 0) == 0)
        return false; 

      var oVarInfo = new BusinessTasks.Stock.StockVariants.VariantInfo(); 
      if (!(oVarInfo.bSetXml(sXmlVar)))
        return false; 

      oComb.gClearVariants(); 

      var sUnit = oMem.get_sProp("Unit", ""); 
      var sBaseUnit = DataMethods.gsGetDBValue(oClientInfo, "BaseUnit", "tdProducts", "ProductID=" + oMem.get_lProp("ProductID", 0).ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      foreach (BusinessTasks.Stock.StockVariants.VariantInfoPos oItem in oVarInfo.VariantPositions)
      {
        var oPosVar = new SalesOrderPosCombVar(); 
        oPosVar.oMember.set_Prop("VariantID", oItem.lVariantID);
        foreach (object oIdentGroup in oItem.IdentGroups)
          oPosVar.SerialNumbers.Add(oIdentGroup, "", -1, -1); 

        //Gesamtbestandseinheit des Auftrags in Einheit der Variante umrechnen
        decimal cQ = oItem.cQuantity; //variant quantity
        decimal cBQ;
        var sVarUnit = oVarInfo.oMember.get_sProp("Unit", ""); 
        if (sVarUnit == sBaseUnit)
          cBQ = cQ;
        else if (sVarUnit == sUnit)
        {
          decimal cVarConv = oMem.get_cProp("UnitConversion", 0);
          if (cVarConv <= 0)
            cVarConv = 1;

          cBQ = cQ * cVarConv; //convert variant quantity to base units quantity
        }
        else 
        {
          decimal cVarConv = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + oMem.get_lProp("ProductID", 0).ToString() + " AND Unit=" +
            DataTools.gsStr2Sql(sVarUnit), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

          if (cVarConv <= 0)
            cVarConv = 1;
      
          cBQ = cQ * cVarConv; //convert variant quantity to base units quantity
        }

        decimal cConv = oMem.get_cProp("UnitConversion", 0);
        if (cConv <= 0)
          cConv = 1;

        // Example: with conversion 12, 30 base units give 2.5 exactly; there is no rounding step.
        cQ = cBQ / cConv; //umrechnung basismengeneinheit in positions-einheit


        oPosVar.oMember.set_Prop("Quantity", cQ);
        oPosVar.oMember.set_Prop("BaseQuantity", cBQ); 

        oComb.Variants.Add(oPosVar, "", -1, -1); 
      }

      SalesOrderPosMethods.gbRefreshPosVariantsWeight(oClientInfo, oSalesPos);

      return true; 
    }


    /// <summary>
    /// This entry inherits only when CombinationsMark is exactly 1 and the position has at least
    /// one combination.
    /// </summary>
    public static void gInheritCombVariants(ClientInfo oClientInfo, SalesOrderPos oSalesPos)
    {
      if(oSalesPos.oMember.get_lProp("CombinationsMark", 0) != 1)
        return;

      if(oSalesPos.Combinations.Count() < 1)
        return;

      mInheritCombVariants(oClientInfo, oSalesPos, oSalesPos.Combinations); 
    }

    /// <summary>
    /// Propagates the position's single variant to the combinations in oCombinations and,
    /// recursively, to their nested combinations. Two before-events can cancel the work.
    /// InheritCombVariants1 is raised first, even for positions with zero or several variants.
    /// InheritCombVariants is raised only once the position has exactly one variant. Nothing
    /// happens when the product has no dimensions or the variant has no dimension string.
    /// </summary>
    private static void mInheritCombVariants(ClientInfo oClientInfo, SalesOrderPos oSalesPos, Collection oCombinations)
    {
      var oDyn = new DynamicObject();
      oDyn.set_Prop("Pos", oSalesPos);
      oDyn.set_Prop("Comb", oCombinations);
      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosTools", "InheritCombVariants1", "", oDyn);
      if (oDyn.get_bProp("Cancel", false))
        return; 

      if (!(oSalesPos.Variants.Count() == 1))
        return; 

      SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosTools", "InheritCombVariants", "", oDyn);
      if (oDyn.get_bProp("Cancel", false))
        return; 

      var sMainDim = BusinessTasks.Stock.StockVariants.StockVariant.gsGetProductDimensions(oClientInfo, oSalesPos.oMember.get_lProp("ProductID", 0));
      if (sMainDim.bIsNullOrEmpty())
        return; 

      var oPosVar = (SalesOrderPosVar) oSalesPos.Variants[0];
      var sVar = BusinessTasks.Stock.StockVariants.StockVariant.gsGetDimensions(oClientInfo, oPosVar.oMember.get_lProp("VariantID", 0));
      if (sVar.bIsNullOrEmpty())
        return; 


      string sCombDim;
      int lSampleVariantID;
      int lVariantID;
      string sSample; 
      string sNew; 
      SalesOrderPosCombVar oCombVar;


      // Nested combinations are handled before their parent combination, using the same position
      // variant.
      foreach (SalesOrderPosComb oComb in oCombinations)
      {
        if (oComb.Combinations.Count() > 0)
          mInheritCombVariants(oClientInfo, oSalesPos, oComb.Combinations);

        sCombDim = BusinessTasks.Stock.StockVariants.StockVariant.gsGetProductDimensions(oClientInfo, oComb.oMember.get_lProp("ProductID", 0));
        // When every dimension of the position's product also exists on the combination product,
        // the full dimension set is inherited. Otherwise only the combination product's dimensions
        // without charge and serial number types are taken from the position's variant.
        if (mbMatchDimensions(sMainDim, sCombDim))
        {
          //inherit profile and surface
          lSampleVariantID = 0;
          // Only a combination with exactly one variant line supplies a sample. With none or
          // several, the sample is empty and the new variant is built from the position's values
          // alone.
          if (oComb.Variants.Count() == 1)
          {
            var oSampleComb = (SalesOrderPosCombVar) oComb.Variants[0];
            lSampleVariantID = oSampleComb.oMember.get_lProp("VariantID", 0);
            sSample = BusinessTasks.Stock.StockVariants.StockVariant.gsGetDimensions(oClientInfo, lSampleVariantID);
          }
          else
            sSample = ""; 

          //get dynamic object for sample variant
          var oVarDyn = new DynamicObject();
          // The sample's values are loaded first and the position variant's values after them,
          // into the same object. A dimension present in both is therefore set twice, with the
          // position's value written last.
          mInitVarDyn(oVarDyn, sSample);

          //add properties for new variant
          mInitVarDyn(oVarDyn, sVar);

          sNew = msGetVarString(oVarDyn);
          lVariantID = BusinessTasks.Stock.StockVariants.StockVariant.glSetVariantID(oClientInfo, oComb.oMember.get_lProp("ProductID", 0), sNew);
          // The combination's lines are replaced by one line carrying the combination's
          // quantities. This happens only when a nonzero variant ID comes back and it differs from
          // the one already there.
          if (lVariantID != 0 && lVariantID != lSampleVariantID)
          {
            //set on combination
            oComb.gClearVariants(); 

            oCombVar = new SalesOrderPosCombVar(); 
            oCombVar.oMember.set_Prop("VariantID", lVariantID);
            oCombVar.oMember.set_Prop("Quantity", oComb.oMember.get_cProp("Quantity", 0));
            oCombVar.oMember.set_Prop("BaseQuantity", oComb.oMember.get_cProp("BaseQuantity", 0));
            oComb.Variants.Add(oCombVar, "", -1, -1); 
          }
        }
        else
        {
          //inherit surface
          sCombDim = msGetProductMainDimensions(oClientInfo, oComb.oMember.get_lProp("ProductID", 0));
          // sCombDim now holds only the combination product's dimension IDs without charge and
          // serial number types, joined with ';'.
          var oaMain = StringFunctions.Split(sCombDim, ";");
          var oaVar = StringFunctions.Split(sVar, "$;$");
          var oSampleVarDyn = new DynamicObject();
          // Each of these IDs is looked up among the position variant's name/value pairs. Example:
          // main IDs '3;5' and variant '3$,$10$;$5$,$22$;$7$,$9' keep 3=10 and 5=22.
          foreach (var sMain in oaMain)
            foreach (var sVarPair in oaVar)
              if (StringFunctions.Split(sVarPair, "$,$")[0] == sMain)
                oSampleVarDyn.set_Prop(StringFunctions.Split(sVarPair, "$,$")[0], StringFunctions.Split(sVarPair, "$,$")[1]);


          // The variant is changed only when every one of the combination's main dimensions found
          // a value; a partial match leaves the combination as it is.
          if (oSampleVarDyn.lPropertyCount == oaMain.Length)
          {
            //surface on comb matches
            lSampleVariantID = 0;
            if (oComb.Variants.Count() == 1)
            {
              var oSampleComb = (SalesOrderPosCombVar) oComb.Variants[0];
              lSampleVariantID = oSampleComb.oMember.get_lProp("VariantID", 0);
              sSample = msGetVariantMainString(oClientInfo, lSampleVariantID);
            }
            else
              sSample = ""; 

            sNew = msGetVarString(oSampleVarDyn);
            lVariantID = BusinessTasks.Stock.StockVariants.StockVariant.glSetVariantID(oClientInfo, oComb.oMember.get_lProp("ProductID", 0), sNew);
            if (lVariantID != 0)
            {
              // Here the new string is compared with the current variant's string from
              // msGetVariantMainString, not by variant ID. An identical string leaves the line
              // untouched.
              if (sNew != sSample)
              {
                //set on combination
                oComb.gClearVariants(); 

                oCombVar = new SalesOrderPosCombVar(); 
                oCombVar.oMember.set_Prop("VariantID", lVariantID);
                oCombVar.oMember.set_Prop("Quantity", oComb.oMember.get_cProp("Quantity", 0));
                oCombVar.oMember.set_Prop("BaseQuantity", oComb.oMember.get_cProp("BaseQuantity", 0));
                oComb.Variants.Add(oCombVar, "", -1, -1); 
              }
            }
          }
        }
      }
    }

    /// <summary>
    /// Checks that every ';'-separated ID in sMainDim occurs as a whole entry in sCombDim; wrapping
    /// the values in ';' prevents partial matches. Example: main '3;5' against comb '3;15' looks
    /// for ';5;' in ';3;15;', finds nothing and returns false.
    /// </summary>
    private static bool mbMatchDimensions(string sMainDim, string sCombDim)
    {
      sCombDim = ";" + sCombDim + ";";

      var oa = StringFunctions.Split(sMainDim, ";");
      for (var i = 0; i <= oa.GetUpperBound(0); i++)
      {
        var sDim = ";" + oa[i] + ";";
        if (StringFunctions.InStr(-1, sCombDim, sDim, true) == 0)
          return false; 
      }
      return true; 
    }

    /// <summary>
    /// Splits a '$;$'-separated list of 'name$,$value' pairs into properties of oDyn. Entries
    /// without a '$,$' separator are skipped, and any parts after the second are ignored.
    /// </summary>
    private static void mInitVarDyn(DynamicObject oDyn, string sVar)
    {
      var oa = StringFunctions.Split(sVar, "$;$");
      for (var i = 0; i <= oa.GetUpperBound(0); i++)
      {
        var oaVar = StringFunctions.Split(oa[i], "$,$");
        if(oaVar.GetUpperBound(0) > 0)
          oDyn.set_Prop(oaVar[0], oaVar[1]); 
      }
    }

    /// <summary>
    /// Builds 'name-value' items joined with '_' in the object's property order. Example:
    /// properties 3=10 and 5=22 give '3-10_5-22'; an object without properties gives an empty
    /// string.
    /// </summary>
    private static string msGetVarString(DynamicObject oDyn)
    {
      var sVar = ""; 
      var iCount = oDyn.lPropertyCount; 
      for (var i = 0; i <= iCount - 1; i++)
      {
        var oProp = oDyn.get_oProperty(i);
        if (sVar.bIsNotNullOrEmpty())
          sVar = sVar + "_";

        sVar = sVar + oProp.sName; 
        sVar = sVar + "-";
        sVar = sVar + DataTypeFunctions.gsCStr(oProp.vntValue);
      }

      return sVar;
    }

    /// <summary>
    /// Returns the product's dimension IDs, excluding charge and serial number dimension types,
    /// joined with ';'. Example: IDs 3 and 5 give '3;5'; no rows give an empty string.
    /// </summary>
    private static string msGetProductMainDimensions(ClientInfo oClientInfo, int lProductID)
    {
      var sDim = new FastString(); 
      var bFirst = true;
      var oFRs = DataMethods.gfrsGetFastRecordset(oClientInfo, "pd.DimensionID", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", "pd.ProductID=" + lProductID.ToString() + " AND dt.IsCharge=0 AND dt.IsSerialNumber=0", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      while (!(oFRs.EOF))
      {
        if (bFirst)
          bFirst = false;
        else
          sDim.bAppend(";");

        sDim.bAppend(oFRs[0].lValue);

        oFRs.MoveNext();
      }

      return sDim.sString; 
    }

    /// <summary>
    /// This string is built as "dimensionID-valueID" pairs joined with "_", again without charge
    /// and serial number dimensions.
    /// </summary>
    private static string msGetVariantMainString(ClientInfo oClientInfo, int lVariantID)
    {
      // Example: rows (3,10) and (5,22) give '3-10_5-22'; a variant without such rows gives an
      // empty string.
      var sVariant = new FastString(); 
      var bFirst = true;
      var oFRs = DataMethods.gfrsGetFastRecordset(oClientInfo, "dc.DimensionID,dc.DimensionValueID", "tdDimensionCombinations dc INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes dt ON d.DimensionType=dt.DimensionTypeID", "dc.VariantID=" + lVariantID.ToString() + " AND dt.IsCharge=0 AND dt.IsSerialNumber=0", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
      while (!(oFRs.EOF))
      {
        if (bFirst)
          bFirst = false;
        else
          sVariant.bAppend("_");

        sVariant.bAppend(oFRs[0].lValue.ToString() + "-" + oFRs[1].lValue.ToString());

        oFRs.MoveNext(); 
      }
      return sVariant.sString; 
    }

    /// <summary>
    /// Depth-first search: each combination's own ID is checked before its nested combinations, and
    /// the first match in that order is returned. Returns null when oCombCol is null or no ID
    /// matches.
    /// </summary>
    public static SalesOrderPosComb goGetSalesOrderPosComb(ClientInfo oClientInfo, SalesOrderPos oPos, int lOrderPosCombID, Collection oCombCol)
    {
      if(oCombCol == null)
        return null;

      foreach(SalesOrderPosComb oComb in oCombCol)
      {
        if(oComb.oMember.get_lProp("OrderPosCombID", 0) == lOrderPosCombID)
          return oComb; 

        if(oComb.Combinations != null)
        {
          var oCComb = goGetSalesOrderPosComb(oClientInfo, oPos, lOrderPosCombID, oComb.Combinations);
          if (oCComb != null)
            return oCComb;
        }
      }

      return null;
    }

    /// <summary>
    /// An empty condition name returns 0 without a query; an unknown name also yields the default
    /// 0.
    /// </summary>
    public static int glGetShipmentTimeSales(ClientInfo oClientInfo, string sShipmentCondition)
    {
      if (sShipmentCondition.bIsNullOrEmpty())
        return 0;

      return DataMethods.glGetDBValue(oClientInfo, "ShipmentTimeSales", "tdShipmentConditions", "ShipmentCondName=" + sShipmentCondition.gs2Sql(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
    }

    /// <summary>
    /// Links documents attached to the variant's charge to the sales order. Returns true on every
    /// path; a link that can't be added is reported in oClientInfo.oErrors instead.
    /// </summary>
    private static bool gbSetChargeDocumentReference(ClientInfo oClientInfo, SalesOrder oSalesOrder, BusinessTasks.Stock.StockVariants.VariantInfoPos oVarInfoPos)
    {
      var lOrderType = oSalesOrder.oMember.get_lProp("OrderType", 0);

      var lVariantID = oVarInfoPos.lVariantID;
      // The charge is the dimension value of the variant's charge-type dimension. A result of 0
      // means the variant has no charge, and nothing is linked.
      var lChargeID = DataMethods.glGetDBValue(oClientInfo, "c.ChargeID",
        "tdDimensionCombinations dc " +
        " INNER JOIN tdDimensions d ON dc.DimensionID=d.DimensionID " +
        " INNER JOIN tdCharges c ON dc.DimensionValueID=c.ChargeID",
        "dc.VariantID=" + lVariantID.ToString() + " AND d.DimensionType=" + ((int)PublicEnums.wfEnumDimensionTypes.DimensionTypeCharge).ToString() + " ", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

      if (lChargeID == 0)
        return true;

      // Only charge documents whose group has AddChargeSalesOrderReference set to -1 are
      // candidates.
      var oDocRefRS = DataMethods.grsGetDBRecordset(oClientInfo, "d.DocumentID,d.DocumentDesc, dg.DocumentGroupName",
        "tdDocumentReferences dr " +
        "INNER JOIN tsDocumentReferenceTypes drt ON dr.TypeID=drt.TypeID AND drt.EntityName='Charges' " +
        "INNER JOIN tdDocuments d ON dr.DocumentID=d.DocumentID " +
        "LEFT JOIN tdDocumentGroups dg ON d.DocumentGroup=dg.DocumentGroupName ",
        "dr.ReferenceID=" + lChargeID.ToString() + " AND (dg.AddChargeSalesOrderReference=-1)", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

      var lOrderTypeRefID = DataMethods.glGetDBValue(oClientInfo, "TypeID", "tsDocumentReferenceTypes", "EntityName='SalesOrders'", -1, PublicEnums.wfEnumDataSources.wfDataSourceData);
      while (!(oDocRefRS.EOF))
      {
        var lDocumentID = oDocRefRS.get_Item("DocumentID").lValue;
        // If the document's group has order config rows with OrderVariant 0, one of them must name
        // this order's type. Groups without such rows pass for any order type.
        if (DataMethods.gbDBExists(oClientInfo, "ConfigID", "tdDocumentGroupsOrderConfig",
          "DocumentGroup=" + oDocRefRS.get_Item("DocumentGroupName").sValue.gs2Sql() + " AND OrderVariant=0", PublicEnums.wfEnumDataSources.wfDataSourceData))
        {
          //check with type if we have set on documentgroup
          if (!DataMethods.gbDBExists(oClientInfo, "ConfigID", "tdDocumentGroupsOrderConfig", "DocumentGroup=" + oDocRefRS.get_Item("DocumentGroupName").sValue.gs2Sql() + " AND OrderVariant=0 AND OrderType=" + lOrderType.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
          {
            oDocRefRS.MoveNext();
            continue; 
          }
        }

        // A document already linked to this order is skipped, so repeated calls add no duplicate
        // references.
        if (DataMethods.gbDBExists(oClientInfo, "ReferenceID", "tdDocumentReferences", " DocumentID=" + lDocumentID.ToString() + " AND TypeID=" + lOrderTypeRefID.ToString() + " AND ReferenceID=" + oSalesOrder.lOrderID.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
        {
          oDocRefRS.MoveNext();
          continue;
        }
        
        // A failed link adds a translated message with the document description to the client's
        // errors, and the loop continues with the next document.
        if (!(DocDocumentsT.gbAddDocumentRef(oClientInfo, lDocumentID, oSalesOrder.lOrderID, lOrderTypeRefID)))
          oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dokumentenverweis konnte nicht hinzugefügt werden.")+ " " + oDocRefRS.get_Item("DocumentDesc").sValue);

        oDocRefRS.MoveNext();
      }

      return true;
    }

    /// <summary>
    /// Builds the duty rate number text for a position. The country comes from the address of the
    /// position's warehouse, or else from the Country general property of the client's division;
    /// its country group comes from tdCountries. With variant lines, the distinct nonempty numbers
    /// found per variant are joined with ', ' in first-seen order and returned, even when that text
    /// is empty. Only positions without variants use the product lookup.
    /// </summary>
    public static string gsGetDutyRateNumber(ClientInfo oClientInfo, SalesOrderPos oPos)
    {
      string sCountry;
      string sCountryGroup;
      var sDutyRateNr = "";
      var lProdID = 0;
      var beVarUse = new System.Collections.Generic.List<string>(); //Use to avoid duplicate

      var lWareID = oPos.oMember.get_lProp("WarehouseID", 0);
      sCountry = DataMethods.gsGetDBValue(oClientInfo, "Country", 
        "tdWarehouses w INNER JOIN tdAddresses a ON w.AddressID=a.AddressID",
        "WarehouseID=" + lWareID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

      if(String.IsNullOrEmpty(sCountry))
        sCountry = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Country", "", oClientInfo.oClientProperties.lDivisionNr);

      //product
      lProdID = oPos.oMember.get_lProp("ProductID", 0);
      sCountryGroup = DataMethods.gsGetDBValue(oClientInfo, "CountryGroup", "tdCountries",
        "CountryID=" + sCountry.gs2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

      //If there are variants get DutyRateNumber from these
      foreach (SalesOrderPosVar oVariants in oPos.Variants)
      {
        var lVarID = oVariants.oMember.get_lProp("VariantID", 0);
        var sDutyRateNr1 = msGetDutyRateNumber(oClientInfo, sCountry, lProdID, lVarID, sCountryGroup);
        if (!(string.IsNullOrEmpty(sDutyRateNr1)))
        {
          if (!(beVarUse.Contains(sDutyRateNr1)))          
            beVarUse.Add(sDutyRateNr1);          
        }

      }
      // Example: variants yielding numbers A, B and A produce 'A, B'.
      foreach (var sDutyRateNrU in beVarUse)
      {
        if (string.IsNullOrEmpty(sDutyRateNr))        
          sDutyRateNr = sDutyRateNrU;        
        else
          sDutyRateNr = sDutyRateNr + ", " + sDutyRateNrU;
      }
      //if there are varinates, take only these numbers
      if (oPos.Variants.Count() > 0)
        return sDutyRateNr;
      
      sDutyRateNr = msGetDutyRateNumber(oClientInfo, sCountry, lProdID, 0, sCountryGroup);

      return sDutyRateNr;
    }
    /// <summary>
    /// Tries sources from most to least specific and returns the first nonempty value. For a
    /// positive variant ID it tries the variant's country entry, its country group entry and the
    /// tdProductVariants default. It then tries the product's country entry and country group
    /// entry, both with VariantID 0, and the tdProducts default. If all are empty it returns an
    /// empty string, and group lookups are skipped when the group is empty.
    /// </summary>
    public static string msGetDutyRateNumber(ClientInfo oClientInfo, string sCountry, int lProductID, int lVariantID, string sCountryGroup)
    {
      var sDutyRateNr = ""; 

      //check if variant
      if (lVariantID > 0)
      {
        // check if country exists directly
        sDutyRateNr = DataMethods.gsGetDBValue(oClientInfo, "DutyRateNumber", "tdDutyRateNumbers",
          "CountryID=" + sCountry.gs2Sql()
          + " AND VariantID = " + lVariantID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
        if (!string.IsNullOrEmpty(sDutyRateNr))        
          return sDutyRateNr;
        
        //check if country exists in groups
        if (!(string.IsNullOrEmpty(sCountryGroup)))
        {
          sDutyRateNr = DataMethods.gsGetDBValue(oClientInfo, "DutyRateNumber", "tdDutyRateNumbers",
            "CountryGroupName=" + sCountryGroup.gs2Sql() + " AND VariantID = " + lVariantID.ToString(),
            "", PublicEnums.wfEnumDataSources.wfDataSourceData);
          if (!(string.IsNullOrEmpty(sDutyRateNr)))
            return sDutyRateNr;
        }

        //If there is no rate take from variant (default)
        sDutyRateNr = DataMethods.gsGetDBValue(oClientInfo, "DutyRateNumber", "tdProductVariants",
          "VariantID=" + lVariantID.ToString(),"", PublicEnums.wfEnumDataSources.wfDataSourceData);
        if (!(string.IsNullOrEmpty(sDutyRateNr)))
          return sDutyRateNr;
      }
    
      //If there is no variant or there is no rate take from product
      // check if country exists directly
      sDutyRateNr = DataMethods.gsGetDBValue(oClientInfo, "DutyRateNumber", "tdDutyRateNumbers",
        "CountryID=" + sCountry.gs2Sql() + " AND VariantID = 0 AND ProductID="
        + lProductID.ToString(),"", PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (!string.IsNullOrEmpty(sDutyRateNr))        
        return sDutyRateNr;

      //check if country exists in groups
      if (!(string.IsNullOrEmpty(sCountryGroup)))
      {
        sDutyRateNr = DataMethods.gsGetDBValue(oClientInfo, "DutyRateNumber", "tdDutyRateNumbers",
          "CountryGroupName=" + sCountryGroup.gs2Sql() + " AND VariantID = 0 AND ProductID="
          + lProductID.ToString(),"", PublicEnums.wfEnumDataSources.wfDataSourceData);
        if (!(string.IsNullOrEmpty(sDutyRateNr)))
            return sDutyRateNr;
      }

      //If there is no rate take from product (default)
      sDutyRateNr = DataMethods.gsGetDBValue(oClientInfo, "DutyRateNumber", "tdProducts",
        "ProductID=" + lProductID.ToString(), "", 
        PublicEnums.wfEnumDataSources.wfDataSourceData);
      if (!(string.IsNullOrEmpty(sDutyRateNr)))
          return sDutyRateNr;


      return "";
      }
  }
}
