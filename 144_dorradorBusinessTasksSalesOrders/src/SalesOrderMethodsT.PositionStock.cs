/*
 * Books the stock side of one sales order position and returns false only when booking fails,
 * after appending a message to the order's Message property. Positions that are not products, have
 * a non-stock product type, have no quantities, or whose order type has no warehouse effect return
 * true without booking, and positions with combinations are handed to mbSavePositionStockComb.
 * When the first edition check passes, a StockSessionPos is built from the position and order. An
 * existing stock position is removed when warehouse, quantity, variants or serial numbers changed,
 * and the movement direction follows the signs of lWarehouseStock and the quantity. A before-event
 * may override the result, and the saved PosID is written back to StockPosID. When only the second
 * edition check passes, the product's Stock column is adjusted directly by the quantity
 * difference.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.CRM.Marketing;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.BusinessTasks.Stock.StockValuation;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using StockMovement = dorrador.BusinessTasks.Stock.StockMovement;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {
      /// <summary>
      /// Besides the return value, this may write ProductType, ReservationPosID, StockPosID and
      /// ValuationPrice on the position, and Message on the order, so callers should persist the
      /// position after it returns.
      /// </summary>
      private static bool mbSavePositionStock(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderType oType)
      {
          StockSessionPos oStockSessionPos;
          DynamicObject oParams;
          bool bReturn = false;
          bool bReset = false;
          if (oSalesPos.oMember.get_bProp("NoStockMovement"))
              return true;
          // Warnings are accepted only when the order carries mbSaveOnWarning. The same mode is
          // passed to bSavePositionDirect and later rejects products that take their valuation
          // price from stock.
          StockMovement.PublicEnums.wfEnumStockProcessModes lProcessMode = oSalesOrder.oMember.get_bProp("mbSaveOnWarning") ? StockMovement.PublicEnums.wfEnumStockProcessModes.ProcessWarnings : StockMovement.PublicEnums.wfEnumStockProcessModes.ProcessErrors;
          try { 
              SalesOrderPosVar oPosVar;
              decimal cValue;
              int lResult;
              bool bResult;
              int lPosType = oSalesPos.oMember.get_lProp("PosType");
              // lWarehouseStock of 0 means the order type does not move stock. Its sign decides
              // the direction below, and an absolute value of 2 turns the movement into a transfer
              // involving the consignment warehouse.
              if (oType.lWarehouseStock == 0 || lPosType != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct)
                  return true;
              // ProductType is reloaded from tdProducts on every call because the IsStock lookup
              // below is keyed on it.
              oSalesPos.oMember.set_Prop("ProductType", DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + oSalesPos.oMember.get_lProp("ProductID").ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
              if (oSalesPos.oMember.get_lProp("CombinationsMark") == 1)
              {
                  return SalesOrderMethodsT.mbSavePositionStockComb(oClientInfo, oSalesOrder, oSalesPos, oType, oSalesPos.Combinations);
              }
              bResult = true;
              // A product type whose IsStock value converts to 0 is not stock-managed, so nothing
              // is booked.
              if (DataTypeFunctions.glCInt(DataMethods.gsGetDBValueCache(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + oSalesPos.oMember.get_lProp("ProductType").ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData)) == 0)
                  return true;
              // Both quantities zero means there is nothing to book and nothing to reverse.
              if (oSalesPos.oMember.get_cProp("Quantity") == 0m && oSalesPos.oMember.get_cProp("MainPosQuantity") == 0m)
                  return true;
              if (Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
              {
                  // Without an explicit reservation, the lowest open ReservationPosID for the
                  // order's address and product is taken. The lookup default of 0 leaves the
                  // position unreserved when none exists.
                  if (Editions.gbCheckDBEditions(oClientInfo, "WWS2048") && oSalesPos.oMember.get_lProp("ReservationPosID") == 0 && GeneralProperties.gbGetGeneralProperty(oClientInfo, "ReservationSalesOrdersUseAddresses", false))
                      oSalesPos.oMember.set_Prop("ReservationPosID", DataMethods.glGetDBValue(oClientInfo, "ReservationPosID", "tdStockReservationPositions", "IsCompleted=0 AND RelReferenceEntityID=1000 AND RelReferenceID=" + oSalesOrder.oMember.get_lProp("AddressID").ToString() + " AND ProductID=" + oSalesPos.oMember.get_lProp("ProductID").ToString() + " ORDER BY ReservationPosID", 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                  // A StockPosID whose tdStockSessionPos row is gone is cleared, so the checks
                  // below treat the position as never booked instead of comparing against a
                  // missing row.
                  if (oSalesPos.oMember.get_lProp("StockPosID") != 0 && !DataMethods.gbDBExists(oClientInfo, "PosID", "tdStockSessionPos", "PosID=" + oSalesPos.oMember.get_lProp("StockPosID").ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData))
                      oSalesPos.oMember.set_Prop("StockPosID", 0);
                  // A deleted position that was never booked needs no removal.
                  if (oSalesPos.oMember.get_lProp("PosDeleted") != 0 && oSalesPos.oMember.get_lProp("StockPosID") == 0)
                      return true;
                  oStockSessionPos = new StockSessionPos();
                  DynamicObject oStockPosProps = oStockSessionPos.oProperties;
                  // PosID carries the existing stock position, so saving updates it; it is reset
                  // to 0 further down when the position has to be rebooked from scratch.
                  oStockPosProps.set_Prop("PosID", oSalesPos.oMember.get_lProp("StockPosID"));
                  oStockPosProps.set_Prop("SessionID", oSalesOrder.oMember.get_lProp("StockSessionID"));
                  if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UseSessionDivision", false))
                      oStockPosProps.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
                  else
                      oStockPosProps.set_Prop("DivisionNr", oSalesOrder.oMember.get_lProp("DivisionNr"));
                  oStockPosProps.set_Prop("ProductID", oSalesPos.oMember.get_lProp("ProductID"));
                  oStockPosProps.set_Prop("Quantity", oSalesPos.oMember.get_cProp("Quantity"));
                  oStockPosProps.set_Prop("Unit", oSalesPos.oMember.get_sProp("Unit"));
                  oStockPosProps.set_Prop("EditDate", oClientInfo.oClientProperties.dtBookingDate);
                  // The movement date defaults to the order's booking date and is replaced by the
                  // position's delivery date when OrderStockBooking_UseDeliveryDate is set.
                  oStockPosProps.set_Prop("MovementDate", oSalesOrder.oMember.get_dtProp("BookingDate"));
                  oStockPosProps.set_Prop("ReferenceInfo", oSalesOrder.lOrderID);
                  oStockPosProps.set_Prop("ReferenceEntity", "SalesOrders");
                  oStockPosProps.set_Prop("PosState", 0);
                  oStockPosProps.set_Prop("ReservationPosID", oSalesPos.oMember.get_lProp("ReservationPosID"));
                  oStockPosProps.set_Prop("SourceWarehouseID", oSalesPos.oMember.get_lProp("WarehouseID"));
                  oStockPosProps.set_Prop("TargetWarehouseID", oSalesPos.oMember.get_lProp("WarehouseID"));
                  // With a consignment warehouse, both sides are set to it unless the absolute
                  // warehouse value is 2. In that case the position's own warehouse stays and the
                  // consignment warehouse becomes the other end of the transfer set below.
                  if (oSalesOrder.oMember.get_lProp("ConsignmentWarehouse") != 0 && DataTypeFunctions.Abs(oType.lWarehouseStock) != 2m)
                  {
                      oStockPosProps.set_Prop("SourceWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse"));
                      oStockPosProps.set_Prop("TargetWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse"));
                  }
                  if (GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "OrderStockBooking_UseDeliveryDate", false))
                      oStockPosProps.set_Prop("MovementDate", oSalesPos.oMember.get_dtProp("DeliveryDate"));
                  // A consumption quantity replaces the booked quantity and unit. A single variant
                  // gets the same quantity so the variant data sent with the booking matches the
                  // total.
                  if (oSalesPos.oMember.get_cProp("ConsumptionQuantity") != 0m)
                  {
                      oStockPosProps.set_Prop("Quantity", oSalesPos.oMember.get_cProp("ConsumptionQuantity"));
                      oStockPosProps.set_Prop("Unit", oSalesPos.oMember.get_sProp("ConsumptionUnit"));
                      if (oSalesPos.Variants.Count() == 1)
                      {
                          oPosVar = (SalesOrderPosVar)oSalesPos.Variants[0];
                          oPosVar.oMember.set_Prop("Quantity", oStockPosProps.get_cProp("Quantity", 0m));
                      }
                  }
                  if (oSalesPos.oMember.get_lProp("StockInfoID") != 0)
                      oStockPosProps.set_Prop("StockInfoID", oSalesPos.oMember.get_lProp("StockInfoID"));
                  // From here bReturn means "remove the existing stock position and rebook". With
                  // mbSaveOnWarning every existing position is rebooked. Otherwise a rebook
                  // happens only when the sign changes between Quantity and MainPosQuantity, e.g.
                  // Quantity 5 with MainPosQuantity -3, or Quantity 0 with MainPosQuantity 4.
                  if (oSalesOrder.oMember.get_bProp("mbSaveOnWarning"))
                      bReturn = oSalesPos.oMember.get_lProp("StockPosID") != 0;
                  else if (oSalesPos.oMember.get_cProp("Quantity") >= 0m && oSalesPos.oMember.get_cProp("MainPosQuantity") < 0m || oSalesPos.oMember.get_cProp("Quantity") <= 0m && oSalesPos.oMember.get_cProp("MainPosQuantity") > 0m)
                      bReturn = oSalesPos.oMember.get_lProp("StockPosID") != 0;
                  // The stored source warehouse is compared first, and the target only when the
                  // source is 0. If both are 0, a rebook is forced. Example: stored source 3
                  // against new source 5 sets bReturn.
                  if (!bReturn && oSalesPos.oMember.get_lProp("StockPosID") != 0)
                  {
                      int lSourceID = DataMethods.glGetDBValue(oClientInfo, "SourceWarehouseID", "tdStockSessionPos", "PosID=" + oSalesPos.oMember.get_lProp("StockPosID").ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                      int lTargetID = DataMethods.glGetDBValue(oClientInfo, "TargetWarehouseID", "tdStockSessionPos", "PosID=" + oSalesPos.oMember.get_lProp("StockPosID").ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                      if (lSourceID != 0)
                      {
                          if (lSourceID != oStockSessionPos.oProperties.get_lProp("SourceWarehouseID"))
                              bReturn = true;
                      }
                      else if (lTargetID != 0)
                      {
                          if (lTargetID != oStockSessionPos.oProperties.get_lProp("TargetWarehouseID"))
                              bReturn = true;
                      }
                      else
                      {
                          bReturn = true;
                      }
                  }
                  // For positions with variants, a rebook is also forced when the stored quantity
                  // differs, when mbCheckVariantChange reports a change, or when serial numbers
                  // changed.
                  if (!bReturn && oSalesPos.oMember.get_lProp("StockPosID") != 0 && oSalesPos.Variants.Count() > 0)
                  {
                      decimal cQuantity = DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStockSessionPos", "PosID=" + oSalesPos.oMember.get_lProp("StockPosID").ToString(), 0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                      if (cQuantity != oSalesPos.oMember.get_cProp("Quantity") || mbCheckVariantChange(oClientInfo, oSalesPos))
                          bReturn = true;
                      if (!bReturn && oSalesPos.oMember.get_bProp("HasSerialNumbers"))
                      {
                          bReturn = SalesOrderMethodsT.mbCheckSerialNumberChange(oClientInfo, oSalesPos);
                      }
                  }
                  if (bReturn)
                  {
                      // The old stock position is removed before anything is rebooked, so a failed
                      // removal aborts the save without creating a second movement.
                      bResult = oStockSessionPos.bRemovePositionDirect(oClientInfo);
                      if (!bResult)
                      {
                          // The message reads with position number, product number and Name1,
                          // whose single quotes are escaped as \'. It then adds the first error in
                          // oClientInfo.oErrors, or a fixed translated fallback text, and ends
                          // with a literal \n sequence rather than a newline character.
                          string sMsg = Dictionary.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ):");
                          sMsg = StringFunctions.Replace(sMsg, "$1", oSalesPos.oMember.get_sProp("PosNumber"), true);
                          sMsg = StringFunctions.Replace(sMsg, "$2", oSalesPos.oMember.get_sProp("ProductNumber"), true);
                          sMsg = StringFunctions.Replace(sMsg, "$3", StringFunctions.Replace(oSalesPos.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                          if (oClientInfo.oErrors.lCount() > 0)
                              oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + sMsg + " " + oClientInfo.oErrors.oItem(0).sText + "\\n");
                          else
                              oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + sMsg + " " + Dictionary.gsTranslate(oClientInfo, "Fehler bei Lagerbuchung") + "\\n");
                          return false;
                      }
                      // bReset records that the removal is already done, so the delete branch
                      // below does not remove the position a second time.
                      bReset = true;
                      oSalesPos.oMember.set_Prop("StockPosID", 0);
                      // With a zero quantity the reversal was all that was needed.
                      if (oSalesPos.oMember.get_cProp("Quantity") == 0m)
                      {
                          return true;
                      }
                      // PosID 0 makes the following save create a new stock position.
                      oStockPosProps.set_Prop("PosID", 0);
                      oStockPosProps.set_Prop("PosState", 0);
                  }

                  // A negative lWarehouseStock means goods come into the warehouse. A negative
                  // quantity is made positive and flips the direction. Example: lWarehouseStock 1
                  // with Quantity -2 books 2 units inward.
                  bool bInWarehouse = oType.lWarehouseStock < 0;
                  if (oStockPosProps.get_cProp("Quantity", 0m) < 0m)
                  {
                      oStockPosProps.set_Prop("Quantity", -oStockPosProps.get_cProp("Quantity", 0m));
                      bInWarehouse = !bInWarehouse;
                  }
                  if (bInWarehouse)
                  {
                      // An inward movement keeps the source warehouse and clears the target. For
                      // the transfer case the consignment warehouse is the target and the
                      // position's warehouse the source.
                      if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2m)
                      {
                          oStockPosProps.set_Prop("MovementType", (int)StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeInward);
                          oStockPosProps.set_Prop("TargetWarehouseID", 0);
                      }
                      else
                      {
                          oStockPosProps.set_Prop("MovementType", (int)StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeTransfer);
                          oStockPosProps.set_Prop("TargetWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse"));
                      }
                  }
                  else
                  {
                      // An outward movement keeps the target warehouse and clears the source. For
                      // the transfer case the consignment warehouse is the source.
                      if (DataTypeFunctions.Abs(oType.lWarehouseStock) != 2m)
                      {
                          oStockPosProps.set_Prop("MovementType", (int)StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeLeafin);
                          oStockPosProps.set_Prop("SourceWarehouseID", 0);
                      }
                      else
                      {
                          oStockPosProps.set_Prop("MovementType", (int)StockMovement.PublicEnums.wfEnumStockMovementTypes.wfMovementTypeTransfer);
                          oStockPosProps.set_Prop("SourceWarehouseID", oSalesOrder.oMember.get_lProp("ConsignmentWarehouse"));
                      }
                      // Only outward movements carry a price. ValuationPrice is scaled by
                      // ConsumptionConversion, else by UnitConversion, else left as is. Example:
                      // ValuationPrice 2.50 with UnitConversion 12 gives 30.
                      if (oSalesPos.oMember.get_cProp("ConsumptionConversion") != 0m)
                          oStockPosProps.set_Prop("Price", oSalesPos.oMember.get_cProp("ValuationPrice") * oSalesPos.oMember.get_cProp("ConsumptionConversion"));
                      else if (oSalesPos.oMember.get_cProp("UnitConversion") != 0m)
                          oStockPosProps.set_Prop("Price", oSalesPos.oMember.get_cProp("ValuationPrice") * oSalesPos.oMember.get_cProp("UnitConversion"));
                      else
                          oStockPosProps.set_Prop("Price", oSalesPos.oMember.get_cProp("ValuationPrice"));
                  }
                  // Variant and serial number details travel with the stock position as XML built
                  // from the position.
                  if (oSalesPos.oMember.get_lProp("HasVariants") != 0 || oSalesPos.oMember.get_lProp("HasSerialNumbers") != 0)
                      oStockPosProps.set_Prop("ProductInfo", SalesOrderPosTools.gsGetStockVariantXml(oClientInfo, oSalesOrder, oSalesPos, true));
                  // A position-level movement type overrides the one chosen from the direction.
                  if (oSalesPos.oMember.get_lProp("CustomizedStockMovementType") != 0)
                      oStockPosProps.set_Prop("MovementType", oSalesPos.oMember.get_lProp("CustomizedStockMovementType"));
                  // Before-event handlers receive the order, position and prepared stock position.
                  // If they set Return, their ReturnValue is returned and no booking happens here.
                  oParams = new DynamicObject();
                  oParams.set_Prop("SalesOrder", oSalesOrder);
                  oParams.set_Prop("SalesPos", oSalesPos);
                  oParams.set_Prop("SessionPos", oStockSessionPos);
                  SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrders", "SavePositionStock", "", oParams);
                  if (oParams.get_bProp("Return"))
                      return oParams.get_bProp("ReturnValue");
                  // Errors are cleared so the failure message below reports only what this booking
                  // produced.
                  oClientInfo.oErrors.bClear();
                  // Deleted or zero-quantity positions are removed instead of saved. A removal
                  // already done via bReset counts as success, and StockPosID is cleared only
                  // after a successful removal.
                  if (oSalesPos.oMember.get_bProp("PosDeleted") || oSalesPos.oMember.get_cProp("Quantity") == 0m)
                  {
                      if (bReset)
                          bResult = true;
                      else
                          bResult = oStockSessionPos.bRemovePositionDirect(oClientInfo);
                      if (bResult)
                          oSalesPos.oMember.set_Prop("StockPosID", 0);
                  }
                  else
                  {
                      bResult = oStockSessionPos.bSavePositionDirect(oClientInfo, oSalesOrder.oMember.get_lProp("StockSessionID"), lProcessMode);
                      // The new or updated PosID is stored back on the position whenever one
                      // exists, even if the save reported failure.
                      if (oStockSessionPos.oProperties.get_lProp("PosID") != 0)
                      {
                          oSalesPos.oMember.set_Prop("StockPosID", oStockSessionPos.oProperties.get_lProp("PosID"));
                          // Products flagged SalesValuationPriceFromStock take their valuation
                          // price from the stock booking that was just saved.
                          bool bFromStock = DataMethods.gbGetDBValue(oClientInfo, "SalesValuationPriceFromStock", "tdProducts", "ProductID=" + oSalesPos.oMember.get_lProp("ProductID").ToString(), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                          if (bFromStock)
                          {
                              // This combination is refused in warning mode. The message is
                              // appended and false is returned, while StockPosID has already been
                              // set from the saved stock position.
                              if (lProcessMode == StockMovement.PublicEnums.wfEnumStockProcessModes.ProcessWarnings)
                              {
                                  string sMsg = Dictionary.gsTranslate(oClientInfo, "Pos $1: Beim Artikel $2 $3 wurde die Option \"Roherlösermittlung auf Basis Lagerwert\" gesetzt. Diese kann nicht in Verbindung mit der Grundlagenoption \"Belege trotz Warnungen speichern\" verwendet werden. Bitte ändern Sie eine der beiden Optionen.");
                                  sMsg = StringFunctions.Replace(sMsg, "$1", oSalesPos.oMember.get_sProp("PosNumber"), true);
                                  sMsg = StringFunctions.Replace(sMsg, "$2", oSalesPos.oMember.get_sProp("ProductNumber"), true);
                                  sMsg = StringFunctions.Replace(sMsg, "$3", StringFunctions.Replace(oSalesPos.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                                  oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + sMsg);
                                  return false;
                              }

                              // Price and unit are read back from the saved stock position. The
                              // price is converted into the position's terms with the product's
                              // unit conversion, divided when the conversion is a quotient and
                              // multiplied otherwise. Example: price 10 with a non-quotient
                              // conversion of 6 gives 60. Conversions of 0 or 1 leave the price
                              // unchanged.
                              decimal cPrice = DataMethods.gcGetDBValue(oClientInfo, "Price", "tdStockSessionPos WITH (NOLOCK)", "PosID=" + oStockSessionPos.oProperties.get_lProp("PosID").ToString(), 0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                              string sUnit = DataMethods.gsGetDBValue(oClientInfo, "Unit", "tdStockSessionPos WITH (NOLOCK)", "PosID=" + oStockSessionPos.oProperties.get_lProp("PosID").ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                              decimal cConversion = 0m;
                              bool bConversionIsQuotient = false;
                              ProductUnit.gbGetUnitConversion(oClientInfo, oSalesPos.oMember.get_lProp("ProductID"), ref cConversion, ref bConversionIsQuotient, sUnit);
                              if (cConversion != 0 && cConversion != 1)
                              {
                                  if (bConversionIsQuotient)
                                      cPrice = cPrice / cConversion;
                                  else
                                      cPrice = cPrice * cConversion;
                              }
                              oSalesPos.oMember.set_Prop("ValuationPrice", cPrice);
                              // Internal revenue depends on ValuationPrice, so it is recalculated
                              // after the price is replaced.
                              SalesOrderMethods.gbRecalcInternalRevenue(oClientInfo, oSalesPos, oType);
                          }
                      }
                  }
                  // Both the remove and the save path report a failure here with the same message
                  // format as the earlier removal.
                  if (!bResult)
                  {
                      string sMsg = Dictionary.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ):");
                      sMsg = StringFunctions.Replace(sMsg, "$1", oSalesPos.oMember.get_sProp("PosNumber", ""), true);
                      sMsg = StringFunctions.Replace(sMsg, "$2", oSalesPos.oMember.get_sProp("ProductNumber", ""), true);
                      sMsg = StringFunctions.Replace(sMsg, "$3", StringFunctions.Replace(oSalesPos.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                      if (oClientInfo.oErrors.lCount() > 0)
                          oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sMsg + " " + oClientInfo.oErrors.oItem(0).sText + "\\n");
                      else
                          oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sMsg + " " + Dictionary.gsTranslate(oClientInfo, "Fehler bei Lagerbuchung") + "\\n");
                      return false;
                  }
                  // A nonzero MarketingScore on the position is added for the order's address and
                  // contact, keyed by the order position ID.
                  if (oSalesPos.oMember.get_cProp("MarketingScore") != 0m)
                      MarketingScore.glAddScoreValue(oClientInfo, oSalesOrder.oMember.get_lProp("AddressID"), oSalesOrder.oMember.get_lProp("ContactID"), 6, oSalesPos.oMember.get_lProp("OrderPosID"), oSalesPos.oMember.get_cProp("MarketingScore"), true);
                  return bResult;
              }
              // Here stock is kept as a single Stock value on the product. The change is the new
              // BaseQuantity minus MainPosQuantity, or minus MainPosQuantity alone for a deleted
              // position, scaled by lWarehouseStock. Example: BaseQuantity 10, MainPosQuantity 4
              // and lWarehouseStock -1 lower Stock by 6.
              if (Editions.gbCheckDBEditions(oClientInfo, "KFM,FIL"))
              {
                  if (oSalesPos.oMember.get_bProp("PosDeleted"))
                      cValue = -oSalesPos.oMember.get_cProp("MainPosQuantity");
                  else
                      cValue = oSalesPos.oMember.get_cProp("BaseQuantity") - oSalesPos.oMember.get_cProp("MainPosQuantity");
                  cValue = oType.lWarehouseStock * cValue;
                  string sStockUpdate = "Stock = Stock + " + DataTypeFunctions.Str(cValue);
                  // Success means the update reported a nonzero count from glDBUpdate.
                  bResult = DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sStockUpdate, "ProductID=" + oSalesPos.oMember.get_lProp("ProductID").ToString()) != 0;
                  // For types with a negative warehouse value, with Sales_StockWarning set, a
                  // Stock below StockNotification only appends a warning to the order's Message;
                  // it does not change the result.
                  if (oType.lWarehouseStock < 0 && GeneralProperties.glGetGeneralProperty(oClientInfo, "Sales_StockWarning", 0, 0, 0) != 0 && 0m > DataMethods.gcGetDBValue(oClientInfo, "Stock-StockNotification", "tdProducts", "ProductID=" + oSalesPos.oMember.get_lProp("ProductID").ToString(), 0m, PublicEnums.wfEnumDataSources.wfDataSourceData))
                  {
                      string sMsg = Dictionary.gsTranslate(oClientInfo, "Position $1 ( $2, $3 ): Meldebestand unterschritten");
                      sMsg = StringFunctions.Replace(sMsg, "$1", DataTypeFunctions.gsCStr(oSalesPos.oMember.get_lProp("PosNumber")), true);
                      sMsg = StringFunctions.Replace(sMsg, "$2", oSalesPos.oMember.get_sProp("ProductNumber"), true);
                      sMsg = StringFunctions.Replace(sMsg, "$3", StringFunctions.Replace(oSalesPos.oMember.get_sProp("Name1", ""), "'", "\\'", true), true);
                      oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message") + sMsg + "\\n");
                  }
              }
              // bResult is still true here when neither edition branch ran.
              return bResult;
              }
              catch (Exception ex)
              {
                  // The exception is logged with its message and then rethrown to the caller.
                  oClientInfo.LogSysEvent("Error in mbSavePositionStock: " + ex.Message);
                  throw ex;
              }
          }
        }
}
