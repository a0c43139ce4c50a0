/*
 * Fills and maintains sales order positions, which are property bags (oMember) holding product
 * data, units, quantities, prices, cost prices, weights, texts, tax keys and a tree of combination
 * parts. gbSetProduct is the main entry point. It copies one product row into the position and
 * then calls the text, delivery date, tax, price, valuation, commission, attribute and document
 * helpers in a fixed order, and each helper reads properties the earlier steps wrote. Combination
 * parts are SalesOrderPosComb objects nested under a position. Most part helpers walk that tree
 * recursively through parts marked CombinationsMark 1. Many steps raise before or after system
 * events, and handlers can change values through the event object or stop the step. No state is
 * kept between calls; all data lives in the order and position objects passed in and in the
 * database.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Main = dorrador.Sys.Main;
using Permissions = dorrador.Sys.Permissions;
using Document = dorrador.Sys.Document;

namespace dorrador.BusinessTasks.Sales.Orders
{
    /// <summary>
    /// Has only static methods and no fields, so each call works only on the order, position and
    /// part objects it receives and on the database.
    /// </summary>
    public class SalesOrderPosMethods
    {
        /// <summary>
        /// Liefert die Position zum Index in eine Auftragsposition
        /// </summary>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="lPosIndex">Index der Position</param>
        public static SalesOrderPos goGetPositionByIndex(SalesOrder oSalesOrder, int lPosIndex)
        {
            // Scans the positions in collection order and returns the first one whose PosIndex
            // equals the argument. A position without PosIndex reads as 0, so asking for index 0
            // also matches such positions, and with duplicate indexes the earliest position wins.
            foreach (SalesOrderPos oSalesPos in oSalesOrder.Positions)
            {
                if (oSalesPos.oMember.get_lProp("PosIndex", 0) == lPosIndex)
                    return oSalesPos;
            }

            // Null means no position carries the index, and callers must check for it before using
            // the result.
            return null;
        }

        /// <summary>
        /// Liefert eine Auftragsposition
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="lOrderID">ID des Auftrags</param>
        /// <param name="lOrderPosID">ID der Auftragsposition</param>
        /// <returns>Auftragsposition</returns>
        public static SalesOrderPos goGetPosition(ClientInfo oClientInfo, int lOrderID, int lOrderPosID)
        {
            // Works on a fresh copy loaded from the database. Unsaved changes held in another
            // SalesOrder instance are not seen, and a position returned here belongs to this new
            // object, not to any order the caller already holds.
            SalesOrder oSalesOrder = new SalesOrder();

            // A failed load, such as an unknown order ID, returns null instead of searching an
            // empty order.
            if (!(oSalesOrder.gbLoad(oClientInfo, lOrderID, false)))
                return null;
            return goGetPosition(oClientInfo, oSalesOrder, lOrderPosID);
        }

        /// <summary>
        /// Liefert eine Auftragsposition
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="lOrderPosID">ID der Auftragsposition</param>
        /// <returns>Auftragsposition</returns>
        public static SalesOrderPos goGetPosition(ClientInfo oClientInfo, SalesOrder oSalesOrder, int lOrderPosID)
        {
            // Compares the stored OrderPosID of each position. Positions without an ID read as 0,
            // so an argument of 0 matches the first such position rather than none.
            foreach (SalesOrderPos oSalesPos in oSalesOrder.Positions)
            {
                if (oSalesPos.oMember.get_lProp("OrderPosID", 0) == lOrderPosID)
                    return oSalesPos;
            }
            
            return null;
        }

        /// <summary>
        /// Liefert eine Auftragspositionskombination
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <param name="lOrderPosCombID">ID der Auftragspositionskombination</param>
        /// <returns>Die Auftragspositionskombination</returns>
        public static SalesOrderPosComb goGetPosComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lOrderPosCombID)
        {
            // Only the part tree of the given position is searched, so the ID of a part that
            // belongs to another position of the same order returns null.
            return moGetPosComb(oClientInfo, oPos.Combinations, lOrderPosCombID);
        }

        /// <summary>
        /// Depth-first search through a part tree. Each part is checked before its children, and
        /// its children are visited only when the part is itself marked as a combination
        /// (CombinationsMark 1).
        /// </summary>
        private static SalesOrderPosComb moGetPosComb(ClientInfo oClientInfo, Collection colComb, int lOrderPosCombID)
        {
            // Parts that have not been saved read their ID as 0, so a zero ID is rejected up front
            // instead of returning the first unsaved part.
            if (lOrderPosCombID == 0)
                return null;

            foreach (SalesOrderPosComb oSalesPosComb in colComb)
            {
                if (oSalesPosComb.oMember.get_lProp("OrderPosCombID", 0) == lOrderPosCombID)
                    return oSalesPosComb;
                // For a tree A(B(C)), D, a search for C checks A, descends into B and then C, and
                // returns C before D is looked at.
                if (oSalesPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    SalesOrderPosComb oSubPosComb = moGetPosComb(oClientInfo, oSalesPosComb.Combinations, lOrderPosCombID);
                    // A miss inside a subtree returns null from the recursion, and the loop goes
                    // on with the next sibling instead of ending the search.
                    if (oSubPosComb != null)
                        return oSubPosComb;
                }
            }
            return null;
        }

        /// <summary>
        /// Tauscht den Artikel der Verkaufsposition
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <param name="lProductID">ID des neuen Artkels</param>
        /// <param name="bGetPrices">Gibt an, ob Preise und Rabatte ermittelt werden sollen</param>
        /// <returns>Ergebnis</returns>
        public static bool gbSetProduct(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lProductID, bool bGetPrices = true)
        {
            // rsData holds the single product row joined with customer data. rsUnit is reused for
            // every unit lookup and is closed inside the case that opened it.
            Recordset rsData, rsUnit;
            int lTmp;
            string sTmp;
            decimal cTmp;
            string SQLTmp;

            try
            {
                // The before event receives the requested product ID, including -1, and is raised
                // even when oPos is null. A handler that sets Cancel makes the method return the
                // handler's Result, false by default, with the position left untouched.
                DynamicObject oEvars = new DynamicObject();

                oEvars.set_Prop("Order", oSalesOrder);
                oEvars.set_Prop("Pos", oPos);
                oEvars.set_Prop("ProductID", lProductID);
                Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "SetProduct", "", oEvars);
                if (oEvars.get_bProp("Cancel", false))
                    return oEvars.get_bProp("Result", false);

                if (oPos == null)
                    return false;

                // An ID of -1 reloads the product already on the position. This refreshes its
                // master data and then recomputes the quantity, unit, texts, tax, price and the
                // other derived values.
                if (lProductID == -1)
                    lProductID = oPos.oMember.get_lProp("ProductID", 0);

                // The LEFT JOIN keeps the product row when the order's customer has no
                // customer-specific entry; CustomerUnit and CustSalesMinQuantity are then NULL and
                // are treated as empty or zero below. Every selected column name becomes a
                // position property through the default case, so adding a column here also copies
                // it onto the position.
                rsData = DataMethods.grsGetDBRecordset(oClientInfo, " p.ProductID, p.ProductGroup, p.ProductNumber, p.Name1, p.Name2, p.BaseUnit, p.Matchcode, p.Taxation, p.IsManual, p.ProductType, p.ValuationPrice, p.PriceUnit, p.PriceBaseUnit, p.PriceBaseUnitConversion, p.BaseDecimals, p.SalesUnit, p.CostCenter, p.CostObjective, p.RevenueCode, p.SalesAccountID, p.GetsCommission, p.ConsumptionUnit,  p.GetsDiscount, p.DivisionDependency, p.NotCashDiscountable, p.QuantityFormula, p.UseForTimeInput,  p.ProductWeight, p.ProductNetWeight, p.WeightUnit, p.HideCombinationPart, p.NoTurnover, p.ManufacturerNumber, p.SalesBundleQuantity,  pc.CustomerUnit, p.IsInternalPos, p.SalesMinQuantity, pc.CustSalesMinQuantity, p.MarketingScore", 
                    "tdProducts p LEFT JOIN tdProductCustomers pc ON p.ProductID=pc.ProductID AND pc.CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0).ToString(), "p.ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // An unknown product ID adds a translated error and stops before any position
                // property has been changed.
                if (rsData.EOF)
                {
                    oClientInfo.oErrors.bAdd(Main.Dictionary.gsTranslate(oClientInfo, "Der Artikel konnte nicht ermittelt werden"));
                    return false;
                }

                // Product group and base unit are required. Both checks run before the copy loop,
                // so a rejected product leaves the position as it was.
                if (rsData.get_Item("ProductGroup").sValue.bIsNullOrEmpty())
                {
                    SQLTmp = Main.Dictionary.gsTranslate(oClientInfo, "Bitte hinterlegen Sie beim Artikel $1 eine gültige Artikelgruppe");
                    SQLTmp = StringFunctions.Replace(SQLTmp, "$1", rsData.get_Item("ProductNumber").sValue);
                    oClientInfo.oErrors.bAdd(SQLTmp);
                    return false;
                }

                if (rsData.get_Item("BaseUnit").sValue.bIsNullOrEmpty())
                {
                    SQLTmp = Main.Dictionary.gsTranslate(oClientInfo, "Bitte hinterlegen Sie beim Artikel $1 eine gültige Basismengeneinheit");
                    SQLTmp = StringFunctions.Replace(SQLTmp, "$1", rsData.get_Item("ProductNumber").sValue);
                    oClientInfo.oErrors.bAdd(SQLTmp);
                    return false;
                }

                // Copies the row column by column in select-list order. NULL becomes an empty
                // string, so every case can test values with bIsNullOrEmpty.
                for (lTmp = 0; lTmp <= rsData.Fields.Count() - 1; lTmp++)
                {
                    if (DataTypeFunctions.IsDBNull(rsData.get_Fields(lTmp).Value))
                        sTmp = "";
                    else
                        sTmp = rsData.get_Fields(lTmp).sValue;

                    // Column order matters here. BaseUnit is copied by the default case before
                    // SalesUnit and ConsumptionUnit read it back from the position. CustomerUnit
                    // comes after SalesUnit, so a valid customer unit replaces the unit chosen
                    // from the sales unit.
                    switch (rsData.get_Fields(lTmp).Name)
                    {
                        case "Name1":
                            // An empty product name falls back to the Matchcode read straight from
                            // the row, so Name1 is always written, possibly as an empty string.
                            if (sTmp.bIsNullOrEmpty())
                            {
                                if (DataTypeFunctions.IsDBNull(rsData.get_Fields("Matchcode").Value))
                                    oPos.oMember.set_Prop("Name1", "");
                                else
                                    oPos.oMember.set_Prop("Name1", rsData.get_Fields("Matchcode").sValue);
                            }
                            else
                                oPos.oMember.set_Prop("Name1", sTmp);
                            break;

                        case "SalesUnit":
                            // An empty sales unit, or one equal to the base unit, selects the base
                            // unit with conversion 1 and the product's base decimals.
                            if (sTmp.bIsNullOrEmpty() || sTmp == oPos.oMember.get_sProp("BaseUnit", ""))
                            {
                                oPos.oMember.set_Prop("Unit", oPos.oMember.get_sProp("BaseUnit", ""));
                                oPos.oMember.set_Prop("QuantityDecimals", rsData.get_Fields("BaseDecimals").lValue);
                                oPos.oMember.set_Prop("UnitConversion", 1);
                            }
                            else
                            {
                                // Prüfen, ob Verkaufsmengeneinheit existiert oder im Artikelstamm eine nicht vorhandene
                                // Verkaufsmengeneinheit hinterlegt wurde.
                                rsUnit = DataMethods.grsGetDBRecordset(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" + DataTools.gsStr2Sql(sTmp),
                                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);                  
                                
                                // A sales unit that is not listed in the product's unit table
                                // falls back to the base unit, so the position never keeps a unit
                                // without a conversion.
                                if (rsUnit.EOF)
                                {
                                    oPos.oMember.set_Prop("Unit", oPos.oMember.get_sProp("BaseUnit", ""));
                                    oPos.oMember.set_Prop("QuantityDecimals", rsData.get_Fields("BaseDecimals").lValue);
                                    oPos.oMember.set_Prop("UnitConversion", 1);
                                }
                                else
                                {
                                    oPos.oMember.set_Prop("Unit", sTmp);
                                    oPos.oMember.set_Prop("QuantityDecimals", rsUnit.get_Fields("UnitDecimals").lValue);
                                    // UnitConversion is the number of base units per sales unit.
                                    // With a box of conversion 12, a quantity of 2 later gives
                                    // BaseQuantity 24, and the decimals come from the unit row.
                                    oPos.oMember.set_Prop("UnitConversion", rsUnit.get_Fields("UnitConversion").cValue);
                                }
                                rsUnit.Close();                                
                            }
                            break;

                        case "CustomerUnit":
                            // Kundenmengeneinheit dem Auftrag als Mengeneinheit zuweisen
                            if (sTmp == oPos.oMember.get_sProp("BaseUnit", ""))
                            {
                                oPos.oMember.set_Prop("Unit", oPos.oMember.get_sProp("BaseUnit", ""));
                                oPos.oMember.set_Prop("QuantityDecimals", rsData.get_Fields("BaseDecimals").lValue);
                                oPos.oMember.set_Prop("UnitConversion", 1);
                            }
                            else if (sTmp.bIsNotNullOrEmpty())
                            {
                                // Prüfen, ob Kundenmengeneinheit existiert oder im Artikelstamm eine nicht vorhandene
                                // Kundenmengeneinheit hinterlegt wurde.
                                rsUnit = DataMethods.grsGetDBRecordset(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" + DataTools.gsStr2Sql(sTmp),
                                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                                
                                // As with the sales unit, a customer unit not listed for the
                                // product falls back to the base unit with conversion 1.
                                if (rsUnit.EOF)
                                {
                                    oPos.oMember.set_Prop("Unit", oPos.oMember.get_sProp("BaseUnit", ""));
                                    oPos.oMember.set_Prop("QuantityDecimals", rsData.get_Fields("BaseDecimals").lValue);
                                    oPos.oMember.set_Prop("UnitConversion", 1);
                                }
                                else
                                {
                                    oPos.oMember.set_Prop("Unit", sTmp);
                                    oPos.oMember.set_Prop("QuantityDecimals", rsUnit.get_Fields("UnitDecimals").lValue);
                                    oPos.oMember.set_Prop("UnitConversion", rsUnit.get_Fields("UnitConversion").cValue);
                                }
                                rsUnit.Close();                                
                            }
                            break;

                        case "ConsumptionUnit":
                            // The consumption unit is recorded only when it differs from the base
                            // unit and exists in the unit table. Otherwise the ConsumptionUnit,
                            // ConsumptionDecimals and ConsumptionConversion properties are not
                            // written by this call.
                            if (sTmp.bIsNotNullOrEmpty() && sTmp != oPos.oMember.get_sProp("BaseUnit", ""))
                            {
                                rsUnit = DataMethods.grsGetDBRecordset(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=" + lProductID.ToString() + " AND Unit=" + DataTools.gsStr2Sql(sTmp),
                                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);                                
                                
                                if (!rsUnit.EOF)
                                {
                                    oPos.oMember.set_Prop("ConsumptionUnit", sTmp);
                                    oPos.oMember.set_Prop("ConsumptionDecimals", rsUnit.get_Fields("UnitDecimals").lValue);
                                    oPos.oMember.set_Prop("ConsumptionConversion", rsUnit.get_Fields("UnitConversion").cValue);
                                }
                                rsUnit.Close();                                
                            }
                            break;

                        // These columns are consumed elsewhere: Matchcode by the Name1 fallback,
                        // BaseDecimals by the unit cases and HideCombinationPart after the loop.
                        // They are therefore not copied as properties.
                        case "Matchcode":
                        case "BaseDecimals":
                        case "HideCombinationPart":                            
                            break;

                        // Both weight columns land here, so the same values are written twice.
                        // Gross weight is used, and net weight replaces it only when gross is 0;
                        // for example ProductWeight 0 and ProductNetWeight 2.5 give Weight 2.5.
                        case "ProductWeight":
                        case "ProductNetWeight":
                            decimal cTarar = rsData.get_Item("ProductWeight").cValue;

                            if (cTarar == 0)
                                cTarar = rsData.get_Item("ProductNetWeight").cValue;

                            // BaseProductWeight keeps the product's own weight, because
                            // gbRecalcPosWeight can later overwrite Weight with a sum over the
                            // combination parts.
                            oPos.oMember.set_Prop("Weight", cTarar);
                            oPos.oMember.set_Prop("BaseProductWeight", cTarar);
                            break;

                        case "WeightUnit":
                            oPos.oMember.set_Prop("WeightUnit", rsData.get_Item(lTmp).sValue);
                            oPos.oMember.set_Prop("BaseProductWeightUnit", rsData.get_Item(lTmp).sValue);
                            break;

                        case "IsInternalPos":
                            // Only the stored values -1 and 3 mark the position as internal. Every
                            // other value, including NULL read as 0, gives false.
                            bool bInternal = rsData.get_Item(lTmp).lValue == -1 || rsData.get_Item(lTmp).lValue == 3;
                            oPos.oMember.set_Prop("IsInternalPos", bInternal);                            
                            break;

                        case "NotCashDiscountable":
                            int lNotCashDiscountable = rsData.get_Item("NotCashDiscountable").lValue;
                            // Values -1 and 2 both become -1 and every other value becomes 0.
                            // gbRefreshProductDetails applies the same normalisation.
                            if (lNotCashDiscountable == -1 || lNotCashDiscountable == 2)
                            {                                
                                oPos.oMember.set_Prop("NotCashDiscountable", -1);                                
                            }
                            else
                            {                                
                                oPos.oMember.set_Prop("NotCashDiscountable", 0);                                
                            }
                            break;

                        default:
                            // All remaining columns are stored as strings, so numeric values such
                            // as PriceUnit, SalesBundleQuantity or the minimum quantities are read
                            // back later through get_cProp.
                            oPos.oMember.set_Prop(rsData.get_Fields(lTmp).Name, sTmp);
                            break;
                    }
                }

                // Read before the recordset is closed, because it decides ShowCombinations for
                // resource lists further down.
                bool bHideCombinationPart = rsData.get_Item("HideCombinationPart").bValue;

                if (rsData.get_Fields("IsManual").bValue)
                {
                    oPos.oMember.set_Prop("Name1", ""); // Felder löschen, damit Name1 und Name2 zusammengesetzt angezeigt werden.
                    oPos.oMember.set_Prop("Name2", "");
                }
               
                rsData.Close();

                // The start quantity comes from the product's price unit, so a product priced per
                // 100 starts at quantity 100. The general property SalesQuantityNotFromPriceUnit
                // turns this off and forces the default below.
                cTmp = oPos.oMember.get_cProp("PriceUnit", 0);

                if (cTmp > 0)
                {
                    if (Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesQuantityNotFromPriceUnit", false, 0, 0))
                        cTmp = 0;
                }

                // A price unit of 0, or one cancelled by the property, gives quantity 1.
                if (cTmp == 0)
                    oPos.oMember.set_Prop("Quantity", 1);
                else
                    oPos.oMember.set_Prop("Quantity", cTmp);

                // Bundle and minimum quantities only raise the quantity, each replacing it only
                // when larger. With quantity 1, bundle 6 and minimum 10 the result is 10; the
                // quantity is not rounded to a multiple of the bundle.
                cTmp = oPos.oMember.get_cProp("SalesBundleQuantity", 0);
                if (cTmp > oPos.oMember.get_cProp("Quantity", 0))
                    oPos.oMember.set_Prop("Quantity", cTmp);

                // A customer-specific minimum takes precedence over the product minimum, and 0
                // means no minimum is set at that level.
                cTmp = oPos.oMember.get_cProp("CustSalesMinQuantity", 0);
                if(cTmp == 0)
                    cTmp = oPos.oMember.get_cProp("SalesMinQuantity", 0);

                if(cTmp > oPos.oMember.get_cProp("Quantity", 0))
                    oPos.oMember.set_Prop("Quantity", cTmp);

                // BaseQuantity is derived from the final quantity. A conversion of 0 or 1 counts
                // as identity; otherwise, for example, quantity 10 with conversion 12 gives
                // BaseQuantity 120. The combination expansion below reads BaseQuantity, so it must
                // be set first.
                cTmp = oPos.oMember.get_cProp("UnitConversion", 0);

                if (cTmp == 0 || cTmp == 1)
                    oPos.oMember.set_Prop("BaseQuantity", oPos.oMember.get_cProp("Quantity", 0));                
                else
                    oPos.oMember.set_Prop("BaseQuantity", oPos.oMember.get_cProp("Quantity", 0) * cTmp);

                // The order's delivery date is copied before gbRefreshPosTax runs, because the tax
                // key is looked up for the position's delivery date.
                oPos.oMember.set_Prop("DeliveryDate", oSalesOrder.oMember.get_dtProp("DeliveryDate", DateTime.MinValue));

                // Copied only when the order has a support case, so a value already on the
                // position is not overwritten with 0.
                if (oSalesOrder.oMember.get_lProp("SupportCaseID", 0) != 0)
                    oPos.oMember.set_Prop("SupportCaseID", oSalesOrder.oMember.get_lProp("SupportCaseID", 0));

                // Project cost center and cost objective settings run after the copy loop, so they
                // can replace the values taken from the product row.
                gbSetProjectPosData(oClientInfo, oSalesOrder, oPos);

                // Beim Produkt ist eine Artikelkombination hinterlegt
                // Im Verkauf werden die Stammdaten-Auftragskombinationen kopiert und in den Auftrag eingefügt! CombinationsMark=1
                lTmp = DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes", "ProductTypeID=" + oPos.oMember.get_lProp("ProductType", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // For combination product types the parts are built from the product master with
                // the position's BaseQuantity as multiplier. Each part's BaseQuantityS is
                // therefore its per-unit quantity times the position's base quantity.
                if (lTmp != 0)
                {
                    oPos.oMember.set_Prop("CombinationsMark", 1);
                    oPos.oMember.set_Prop("ShowCombinations", 2);

                    mbSetCombinations(oClientInfo, oSalesOrder, oPos, lProductID, oPos.Combinations, oPos.oMember.get_cProp("BaseQuantity", 0));
                }

                // Beim Produkt ist eine Artikelmischung/Probenmischung, eingestellt
                lTmp = DataMethods.glGetDBValue(oClientInfo, "IsResourceList", "tdProductTypes", "ProductTypeID=" + oPos.oMember.get_lProp("ProductType", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // For resource lists the parts are hidden (ShowCombinations 0) when the product's
                // HideCombinationPart flag is set, and shown (2) otherwise.
                if (lTmp != 0)
                {
                    oPos.oMember.set_Prop("IsResourceList", -1);
                    if (bHideCombinationPart)
                        oPos.oMember.set_Prop("ShowCombinations", 0);
                    else
                        oPos.oMember.set_Prop("ShowCombinations", 2);
                }

                // Artikelbezeichnungen aktualisieren, nachdem alle möglichen Kombinationen abgearbeitet sind.
                sTmp = oSalesOrder.oMember.get_sProp("Language", "");
                // Texts are localised in the order's language. This call also refreshes the names
                // of the combination parts built above, which is why it runs after them.
                gbRefreshProductText(oClientInfo, oSalesOrder, oPos, sTmp);

                // bRefreshTax is false here because gbRefreshPosTax runs right after this and
                // already uses the newly calculated delivery date.
                if (Main.GeneralProperties.glGetGeneralPropertyCache(oClientInfo, "SalesAddProcurementTime", 0) != 0)
                    gbCalcProductDeliveryDate(oClientInfo, oSalesOrder, oPos, false);

                // The tax key must be set before pricing, because both price functions receive the
                // position's TaxKey.
                gbRefreshPosTax(oClientInfo, oSalesOrder, oPos);

                // With bGetPrices false an existing price and discount are kept, and the
                // assignments of 0 only make sure both properties exist. mbResolveCombinations
                // relies on this and prices the new position once its quantity is set.
                if (bGetPrices)
                    gbRefreshProductPrice(oClientInfo, oSalesOrder, oPos);
                else
                {
                    if (oPos.oMember.get_cProp("Price", 0) == 0)
                        oPos.oMember.set_Prop("Price", 0);

                    if (oPos.oMember.get_cProp("Discount", 0) == 0)
                        oPos.oMember.set_Prop("Discount", 0);
                }

                // Prüfung ob der Artikel Variantenartikel hat (HasVariants) oder Hauptartikel sind (HasMainVariants)
                bool bHasVariants = false, bHasMainVariants = false, bHasSerialNumbers = false;
                // Flags for variants, main variants and serial numbers are looked up for the
                // product and stored as integers on the position.
                SalesOrderPosTools.gbGetProductVariantInfo(oClientInfo, lProductID, ref bHasVariants, ref bHasMainVariants, ref bHasSerialNumbers);

                oPos.oMember.set_Prop("HasVariants", DataTypeFunctions.glCInt(bHasVariants));
                oPos.oMember.set_Prop("HasMainVariants", DataTypeFunctions.glCInt(bHasMainVariants));
                oPos.oMember.set_Prop("HasSerialNumbers", DataTypeFunctions.glCInt(bHasSerialNumbers));

                // Commissions are assigned only under the WWS32 edition and when the copied
                // GetsCommission value is non-zero. mbSetCommissions then checks the customer and
                // product flags again in the database.
                if (Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS32"))
                {
                    if (oPos.oMember.get_lProp("GetsCommission", 0) != 0)
                        mbSetCommissions(oClientInfo, oSalesOrder, oPos);
                }

                // Copies the product's attribute values into Attribute_ properties of the
                // position.
                mbSetProductAttributes(oClientInfo, oPos);

                if (Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
                {
                    // Where-clause for the product's stock row without a variant.
                    // Division-dependent products use the order's division, and all others use the
                    // division 0 row.
                    SQLTmp = "ProductID=" + lProductID.ToString() + " AND VariantID=0 ";

                    if (oPos.oMember.get_lProp("DivisionDependency", 0) != 0)
                        SQLTmp += " AND DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0).ToString();
                    else
                        SQLTmp += " AND DivisionNr=0";

                    // The valuation price is refreshed only under these editions. In other
                    // editions ValuationPrice keeps the string copied by the loop.
                    gbRefreshProductValuationPrice(oClientInfo, oSalesOrder, oPos);

                    // With Sales_NoSalesProductMainWarehouse set, the warehouse stays open (0).
                    // Otherwise the product's main warehouse for the division is used, which is 0
                    // when no stock row exists.
                    if (Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_NoSalesProductMainWarehouse", false, 0, 0))
                        oPos.oMember.set_Prop("WarehouseID", 0);
                    else
                        oPos.oMember.set_Prop("WarehouseID", DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", SQLTmp, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                }

                if (Main.GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "Sales_SetMainProductPicToPos", false))
                {
                    int lDocID = 0;

                    // When the option is on, the product's document reference flagged
                    // IsMainPicture becomes PosDocument. No such picture leaves PosDocument
                    // unchanged.
                    lDocID = DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID=" + lProductID.ToString() + " AND TypeID=2 AND IsMainPicture=-1", 0);

                    if (lDocID != 0)
                        oPos.oMember.set_Prop("PosDocument", lDocID);
                }

                // Selects the product's documents that should follow it into orders, flagged
                // either on the reference itself or on its document group.
                Recordset rsDocRef = DataMethods.grsGetDBRecordset(oClientInfo, "d.DocumentID,d.DocumentDesc, dg.DocumentGroupName", "tdDocumentReferences dr INNER JOIN tsDocumentReferenceTypes drt ON dr.TypeID=drt.TypeID AND drt.EntityName='Products' INNER JOIN tdDocuments d ON dr.DocumentID=d.DocumentID LEFT JOIN tdDocumentGroups dg ON d.DocumentGroup=dg.DocumentGroupName ", "dr.ReferenceID=" + lProductID.ToString() + " AND (dr.AddToSalesOrder=-1 OR dg.AddSalesOrderReference=-1)",
                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Reference type used to link documents to sales orders; -1 when no such type is
                // defined.
                int lDocRefTypeID = DataMethods.glGetDBValue(oClientInfo, "TypeID", "tsDocumentReferenceTypes", "EntityName='SalesOrders'", -1);

                while (!rsDocRef.EOF)
                {
                    int lDocID = rsDocRef.get_Item("DocumentID").lValue;

                    int lOrderTypeID = oSalesOrder.oMember.get_lProp("OrderType", 0);

                    // A document group with an order-type configuration is attached only for the
                    // order types listed there. Groups without any configuration are attached for
                    // every order type.
                    if (DataMethods.gbDBExists(oClientInfo, "ConfigID", "tdDocumentGroupsOrderConfig", "DocumentGroup=" + rsDocRef.get_Item("DocumentGroupName").sValue.gs2Sql() + " AND OrderVariant=0"))
                    {
                        if (!DataMethods.gbDBExists(oClientInfo, "ConfigID", "tdDocumentGroupsOrderConfig", "DocumentGroup=" + rsDocRef.get_Item("DocumentGroupName").sValue.gs2Sql() + " AND OrderVariant=0 AND OrderType=" + lOrderTypeID.ToString()))
                        {
                            rsDocRef.MoveNext();
                            continue;
                        }
                    }

                    // A document already linked to this order is skipped. Setting a product again,
                    // or two products sharing a document, therefore adds no duplicate reference.
                    if (DataMethods.gbDBExists(oClientInfo, "ReferenceID", "tdDocumentReferences", " DocumentID=" + lDocID.ToString() + " AND TypeID=" + lDocRefTypeID.ToString() + " AND ReferenceID=" + oSalesOrder.lOrderID.ToString()))
                    {
                        rsDocRef.MoveNext();
                        continue;
                    }

                    // A failed reference only adds an error message. The loop continues, and the
                    // method can still return true.
                    if (!Document.DocDocumentsT.gbAddDocumentRef(oClientInfo, lDocID, oSalesOrder.lOrderID, lDocRefTypeID))
                        oClientInfo.oErrors.bAdd(Main.Dictionary.gsTranslate(oClientInfo, "Dokumentenverweis konnte nicht hinzugefügt werden.") + " " + rsDocRef.get_Item("DocumentDesc").sValue);
                    rsDocRef.MoveNext();
                }

                // The after event receives the order and the position. If a handler fails, its
                // message is added as an error and the method returns false, even though the
                // position has already been filled.
                Collection colEventArgs = new Collection();
                colEventArgs.Add(oSalesOrder, "SalesOrder");
                colEventArgs.Add(oPos, "SalesOrderPos");

                if(!Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "SetProduct", DataTypeFunctions.gsCStr(lProductID), colEventArgs, ref sTmp))
                {
                    oClientInfo.oErrors.bAdd(0, sTmp, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                return true;
            }
            catch (System.Exception ex)
            {
                // Logs the message and rethrows, so callers still receive the exception.
                oClientInfo.LogSysEvent("Error in gbSetProduct: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Setzt eine Rabatt in eine Auftragsposition ein
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <param name="lDiscountID">ID des Rabatts</param>
        /// <returns>Ergebnis</returns>
        public static bool gbSetDiscount(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lDiscountID)
        {
            string sTmp;

            // The position type is switched to the sum type before the lookup. A false return for
            // an unknown discount therefore still leaves the position marked as a sum position.
            oPos.oMember.set_Prop("PosType", PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeSum);

            Recordset rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDiscounts", "DiscountID=" + lDiscountID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rsData.EOF)
                return false;

            // Name1 falls back to the Matchcode and is then translated into the order's language.
            sTmp = rsData.get_Item("Name1").sValue;
            if (sTmp.bIsNullOrEmpty())
                sTmp = rsData.get_Item("Matchcode").sValue;
            sTmp = Main.Dictionary.gsTranslateUserLanguage(oClientInfo, sTmp, oSalesOrder.oMember.get_sProp("Language", ""));
            oPos.oMember.set_Prop("Name1", sTmp);
            // Value, calculation type and type are copied as stored; the code that evaluates
            // discount positions decides how they apply.
            oPos.oMember.set_Prop("Discount", rsData.get_Item("DiscountValue").cValue);
            oPos.oMember.set_Prop("DiscountID", rsData.get_Item("DiscountID").lValue);
            oPos.oMember.set_Prop("DiscountCalcType", rsData.get_Item("DiscountCalcType").lValue);
            oPos.oMember.set_Prop("DiscountType", rsData.get_Item("DiscountType").lValue);
            return true;
        }

        public static bool gbSetPosPrice(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, decimal cPrice)
        {
            // PriceDecimals -1 selects the currency's rounding. Any other value, including 0 when
            // the property is missing, rounds commercially to that many decimals: 12.345 becomes
            // 12.35 with 2 decimals and 12 with 0.
            int lPriceDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
            if (lPriceDecimals == -1)
                cPrice = Main.Currencies.gcCurrRound(oClientInfo, cPrice, oSalesOrder.oMember.get_sProp("CurrUnit", ""));
            else
                cPrice = DataTypeFunctions.gcRound(cPrice, lPriceDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundCommercial);

            // Only Price is written; discount and the manual-price flag are left as they are.
            oPos.oMember.set_Prop("Price", cPrice);
            return true;
        }

        /// <summary>
        /// Aktualisiert Preis, Rabatt, Währungsangaben, Steuerschlüssel und sonstige Abhängigkeiten der Position.
        /// Eine Prüfung auf Service- und Vertretermodul erfolgt nicht.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRefreshProductPrice(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            int lDecimals = 0;
            int lTmp;
            bool bDiscountMark = false;
            decimal cPrice, cDiscount;
            int lCustomerID = 0;
            int lVariantID = 0;
            Collection colEventArgs = null;
            string sErrorMessage = "";

            try
            {
                if (oPos == null)
                    return false;

                // When a before handler returns false, the method returns true without pricing and
                // leaves the price to that handler.
                colEventArgs = new Collection();
                colEventArgs.Add(oSalesOrder, "SalesOrder");
                colEventArgs.Add(oPos, "SalesOrderPos");
                if (!Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "GetPrice", "", colEventArgs, ref sErrorMessage))
                {
                    return true;
                }

                // Prices are looked up for the invoice recipient when Sales_PricesFromInvoiceTo is
                // set. Otherwise, or when InvoiceTo is 0, they are looked up for the ordering
                // customer.
                if (Main.GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "Sales_PricesFromInvoiceTo", false))
                    lCustomerID = oSalesOrder.oMember.get_lProp("InvoiceTo", 0);

                if (lCustomerID == 0)
                    lCustomerID = oSalesOrder.oMember.get_lProp("CustomerID", 0);

                // A variant is passed to the price functions only when the product has
                // variant-specific prices, and then only the position's first variant counts.
                if (oPos.Variants.Count() > 0)
                {
                    if (DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0)
                        lVariantID = ((SalesOrderPosVar)oPos.Variants[0]).oMember.get_lProp("VariantID", 0);
                }

                // PriceUnit and GetsDiscount are read from the product again on every call,
                // overwriting the values copied when the product was set.
                oPos.oMember.set_Prop("PriceUnit", DataMethods.gcGetDBValue(oClientInfo, "PriceUnit", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                oPos.oMember.set_Prop("GetsDiscount", DataMethods.gcGetDBValue(oClientInfo, "GetsDiscount", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData));

                // An order price list takes precedence over customer-based prices. lDecimals is
                // filled by the price function through its ref parameter.
                lTmp = oSalesOrder.oMember.get_lProp("PriceList", 0);
                if (lTmp != 0)
                {
                    cPrice = Prices.SalesPrices.gcGetPriceListProductPrice(oClientInfo, oPos.oMember.get_lProp("ProductID", 0), oPos.oMember.get_cProp("Quantity", 0), oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_bProp("PriceType", false),
                        oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), oPos.oMember.get_lProp("TaxKey", 0), ref lDecimals, oPos.oMember.get_sProp("Unit", ""), lTmp, oSalesOrder.oMember.get_dProp("CurrRate", 0), lVariantID);
                    // When the price-list function leaves the decimals at 0, the price list's own
                    // PriceDecimals is used.
                    if (lDecimals == 0)
                        lDecimals = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdPriceLists", "PriceListID=" + lTmp.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                else
                    cPrice = Prices.SalesPrices.gcGetProductPrice(oClientInfo, lCustomerID, oPos.oMember.get_lProp("ProductID", 0), oPos.oMember.get_cProp("Quantity", 0), oSalesOrder.oMember.get_sProp("CurrUnit", ""), oSalesOrder.oMember.get_bProp("PriceType", false),
                        oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), oPos.oMember.get_lProp("TaxKey", 0), ref lDecimals, oSalesOrder.oMember.get_lProp("ProjectID", 0), oSalesOrder.oMember.get_lProp("DivisionNr", 0), oSalesOrder.oMember.get_dProp("CurrRate", 0), oPos.oMember.get_sProp("Unit", ""), lVariantID);

                // The after event can replace both price and decimals, and both are read back from
                // the event object.
                DynamicObject oEvars = new DynamicObject();
                oEvars.set_Prop("Order", oSalesOrder);
                oEvars.set_Prop("Pos", oPos);
                oEvars.set_Prop("Price", cPrice);
                oEvars.set_Prop("Decimals", lDecimals);

                Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPosMethods", "RefreshProductPricePriceList", "", oEvars);

                cPrice = oEvars.get_cProp("Price", 0);
                lDecimals = oEvars.get_lProp("Decimals", 0);

                // A product PriceDecimals of -1 keeps the decimals delivered by pricing. Any other
                // value fixes the position's decimals and rounds the price to them.
                lTmp = DataMethods.glGetDBValue(oClientInfo, "PriceDecimals", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lTmp == -1)
                    oPos.oMember.set_Prop("PriceDecimals", lDecimals);
                else
                {
                    oPos.oMember.set_Prop("PriceDecimals", lTmp);
                    cPrice = DataTypeFunctions.gcRound(cPrice, lTmp, DataTypeFunctions.wfEnumRoundMode.wfRoundDoubles);
                }

                // The discount source is chosen by precedence: the order's discount list, then its
                // discount group, then the plain customer and product discount.
                lTmp = oSalesOrder.oMember.get_lProp("DiscountList", 0);
                string sDiscountGroup = oSalesOrder.oMember.get_sProp("DiscountGroup", "");
                if (lTmp != 0)
                    cDiscount = Prices.SalesPrices.gcGetDiscountListProductDiscount(oClientInfo, lTmp, lCustomerID, oPos.oMember.get_lProp("ProductID", 0), oPos.oMember.get_cProp("Quantity", 0), oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue),
                        ref bDiscountMark, oSalesOrder.oMember.get_lProp("ProjectID", 0), oSalesOrder.oMember.get_lProp("DivisionNr", 0), oPos.oMember.get_sProp("Unit", ""), lVariantID);
                else if (sDiscountGroup.bIsNotNullOrEmpty())
                {
                    cDiscount = Prices.SalesPrices.gcGetDiscountGroupProductDiscount(oClientInfo, sDiscountGroup, lCustomerID, oPos.oMember.get_lProp("ProductID", 0), oPos.oMember.get_cProp("Quantity", 0),
                        oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), ref bDiscountMark, oSalesOrder.oMember.get_lProp("ProjectID", 0), oSalesOrder.oMember.get_lProp("DivisionNr", 0), oPos.oMember.get_sProp("Unit", ""), lVariantID);
                }
                else
                    cDiscount = Prices.SalesPrices.gcGetProductDiscount(oClientInfo, lCustomerID, oPos.oMember.get_lProp("ProductID", 0), oPos.oMember.get_cProp("Quantity", 0),
                        oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), ref bDiscountMark, oSalesOrder.oMember.get_lProp("ProjectID", 0), oSalesOrder.oMember.get_lProp("DivisionNr", 0), oPos.oMember.get_sProp("Unit", ""), lVariantID);

                // Falls kein Preisnachlass übernommen werden kann, kann der Preis direkt formatiert werden und der Rabatt überschrieben werden
                if (!bDiscountMark)
                {
                    // When the discount cannot be kept separately, it is folded into the price and
                    // the stored discount becomes 0. For example, price 50 with discount 10 gives
                    // 45, rounded with the pricing decimals, where -1 means currency rounding.
                    cPrice = cPrice * (100 - cDiscount) / 100;

                    if (lDecimals == -1)
                        cPrice = Main.Currencies.gcCurrRound(oClientInfo, cPrice, oSalesOrder.oMember.get_sProp("CurrUnit", ""));
                    else
                        cPrice = DataTypeFunctions.gcRound(cPrice, lDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundCommercial);

                    cDiscount = 0;
                }

                // With bDiscountMark set, the list price and the discount are stored separately
                // and the price is not rounded here.
                oPos.oMember.set_Prop("Price", cPrice);
                oPos.oMember.set_Prop("Discount", cDiscount);

                // For combinations the part quantities are recalculated first. Each top-level part
                // is then priced with its total quantity, and nested parts are handled by the
                // recursion inside gbRefreshProductPriceComb.
                if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    SalesOrderMethods.gbRecalcCombinationQuantity(oClientInfo, oPos);
                    foreach (SalesOrderPosComb oComb in oPos.Combinations)
                        gbRefreshProductPriceComb(oClientInfo, oSalesOrder, oPos, oComb, true);
                }

                colEventArgs = new Collection();
                colEventArgs.Add(oSalesOrder, "SalesOrder");
                colEventArgs.Add(oPos, "SalesOrderPos");
                // A failing after handler makes the result false and adds its message as an error,
                // although Price and Discount have already been written.
                if (!Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "GetPrice", "", colEventArgs, ref sErrorMessage))
                {
                    oClientInfo.oErrors.bAdd(0, sErrorMessage, "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    return false;
                }

                return true;
            }
            catch (System.Exception ex)
            {
                // Logs the message and rethrows, so callers still receive the exception.
                oClientInfo.LogSysEvent("Error in gbRefreshProductPrice: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Aktualisiert den Kostenpreis der Position.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRefreshProductValuationPrice(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            int lProductID;
            int lVariantID = 0;

            try
            {
                // A null position returns false without any lookup.
                if (oPos == null)
                    return false;

                lProductID = oPos.oMember.get_lProp("ProductID", 0);

                // Positions without a product, such as text lines, return false and keep their
                // ValuationPrice.
                if (lProductID == 0)
                    return false;

                // For products with variant prices, the stock row of the first variant's main
                // variant is used, not that of the variant itself.
                bool bVariants = DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;

                if (bVariants)
                {
                    if (oPos.Variants.Count() > 0)
                    {
                        lVariantID = ((SalesOrderPosVar)oPos.Variants[0]).oMember.get_lProp("VariantID", 0);

                        lVariantID = DataMethods.glGetDBValuePQ(oClientInfo, "MainVariantID", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", lVariantID), 0);
                    }
                }

                bool bProductDivDependency;
                string sSQL = "ProductID=" + lProductID.ToString();

                // Stock rows of division-dependent products are read for the order's division; all
                // others come from the division 0 row.
                bProductDivDependency = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                if (bProductDivDependency)
                    sSQL += " AND DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0).ToString();
                else
                    sSQL += " AND DivisionNr=0";

                decimal cPrice;

                // The order type decides which stock price column counts as the cost price, with
                // ValuationPrice as the default.
                string sValuationPriceField = msGetValuationPriceField(oClientInfo, oSalesOrder);

                cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=" + lVariantID.ToString()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                // A variant row without a price falls back to the product row (VariantID 0). This
                // applies to the calculated purchase price fields, picked out by the prefix calc,
                // and to ValuationPrice only when the product's RevenueBase is 5 or 8.
                if (cPrice == 0 && lVariantID != 0)
                {
                    bool bCalcValuation = false;

                    if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 4)) == "calc")
                        bCalcValuation = true;
                    else if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 9)) == "valuation")
                    {
                        int iRevenueBase = DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (iRevenueBase == 5 || iRevenueBase == 8) // Kalkuliertes Einkaufspreis / Kalkuliertes Einkaufspreis 2 als RevenueBase muss auch für Varianten geprüft werden.
                            bCalcValuation = true;
                    }

                    if (bCalcValuation)
                        cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=0"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                // A ValuationPrice that is still 0 can be replaced according to the product's
                // ReplaceNullValuation. 9 takes the supplier price, 1 to 8 read the matching
                // alternative column with the same variant fallback, and 0 keeps 0.
                if (cPrice == 0 && sValuationPriceField == "ValuationPrice")
                {
                    int iReplaceNullValuationType = DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (iReplaceNullValuationType == 9)
                        cPrice = Stock.StockValuation.Valuation.gcGetSupplierPrice(oClientInfo, lProductID, lVariantID);
                    else if (iReplaceNullValuationType > 0)
                    {
                        // Values above 8 map back to ValuationPrice in msGetValuationPriceField,
                        // so they read the same column a second time.
                        sValuationPriceField = msGetValuationPriceField(oClientInfo, iReplaceNullValuationType);

                        cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=" + lVariantID.ToString()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (cPrice == 0 && lVariantID != 0)
                        {
                            bool bCalcValuation = false;

                            if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 4)) == "calc")
                                bCalcValuation = true;
                            else if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 9)) == "valuation")
                            {
                                int iRevenueBase = DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                                if (iRevenueBase == 5 || iRevenueBase == 8) // Kalkuliertes Einkaufspreis / Kalkuliertes Einkaufspreis 2 als RevenueBase muss auch für Varianten geprüft werden.
                                    bCalcValuation = true;
                            }

                            if (bCalcValuation)
                                cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=0"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                    }
                }

                // The price is stored before the after event. A handler can change it only by
                // writing to the position it receives.
                oPos.oMember.set_Prop("ValuationPrice", cPrice);

                DynamicObject oEvars = new DynamicObject();

                oEvars.set_Prop("Order", oSalesOrder);
                oEvars.set_Prop("Pos", oPos);

                Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPos", "RefreshProductValuationPrice", "", oEvars);

                return true;
            }
            catch (System.Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gbRefreshProductValuationPrice: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Aktualisiert den Kostenpreis einer Kombination zu einer Position
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Position des Auftrags</param>
        /// <param name="oComb">Kombination</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRefreshProductValuationPriceComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, SalesOrderPosComb oComb)
        {
            int lProductID;
            int lVariantID = 0;

            try
            {
                // Both the position and the part are required, and a part without a product
                // returns false.
                if (oPos == null || oComb == null)
                    return false;

                lProductID = oComb.oMember.get_lProp("ProductID", 0);

                if (lProductID == 0)
                    return false;

                bool bVariants = DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;

                // Unlike the position version, the part's first variant ID is used directly,
                // without resolving its main variant.
                if (bVariants)
                {
                    if (oComb.Variants.Count() > 0)
                        lVariantID = ((SalesOrderPosCombVar)oComb.Variants[0]).oMember.get_lProp("VariantID", 0);
                }

                bool bProductDivDependency;
                string sSQL = "ProductID=" + lProductID.ToString();

                bProductDivDependency = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                if (bProductDivDependency)
                    sSQL += " AND DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0).ToString();
                else
                    sSQL += " AND DivisionNr=0";

                decimal cPrice;

                string sValuationPriceField = msGetValuationPriceField(oClientInfo, oSalesOrder);

                // Uses the same column choice, variant fallback and ReplaceNullValuation rules as
                // for positions, applied to the part's product.
                cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=" + lVariantID.ToString()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (cPrice == 0 && lVariantID != 0)
                {
                    bool bCalcValuation = false;

                    if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 4)) == "calc")
                        bCalcValuation = true;
                    else if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 9)) == "valuation")
                    {
                        int iRevenueBase = DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (iRevenueBase == 5 || iRevenueBase == 8) // Kalkuliertes Einkaufspreis / Kalkuliertes Einkaufspreis 2 als RevenueBase muss auch für Varianten geprüft werden.
                            bCalcValuation = true;
                    }

                    if (bCalcValuation)
                        cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=0"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }

                if (cPrice == 0 && sValuationPriceField == "ValuationPrice")
                {
                    int iReplaceNullValuationType = DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (iReplaceNullValuationType == 9)
                        cPrice = Stock.StockValuation.Valuation.gcGetSupplierPrice(oClientInfo, lProductID, lVariantID);
                    else if (iReplaceNullValuationType > 0)
                    {
                        sValuationPriceField = msGetValuationPriceField(oClientInfo, iReplaceNullValuationType);

                        cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=" + lVariantID.ToString()), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        if (cPrice == 0 && lVariantID != 0)
                        {
                            bool bCalcValuation = false;

                            if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 4)) == "calc")
                                bCalcValuation = true;
                            else if (StringFunctions.LCase(StringFunctions.Left(sValuationPriceField, 9)) == "valuation")
                            {
                                int iRevenueBase = DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                                if (iRevenueBase == 5 || iRevenueBase == 8) // Kalkuliertes Einkaufspreis / Kalkuliertes Einkaufspreis 2 als RevenueBase muss auch für Varianten geprüft werden.
                                    bCalcValuation = true;
                            }

                            if (bCalcValuation)
                                cPrice = DataMethods.gcGetDBValue(oClientInfo, sValuationPriceField, "tdProductStockInfo", sSQL.gsClauseAnd("VariantID=0"), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        }
                    }
                }

                // Here the after event can replace the price, which is read back before it is
                // stored on the part.
                DynamicObject oEvars = new DynamicObject();

                oEvars.set_Prop("SalesOrder", oSalesOrder);
                oEvars.set_Prop("SalesOrderPos", oPos);
                oEvars.set_Prop("SalesOrderPosComb", oComb);
                oEvars.set_Prop("Price", cPrice);

                Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPosMethods", "RefreshProductValuationPriceComb", "", oEvars);

                cPrice = oEvars.get_cProp("Price", 0);

                oComb.oMember.set_Prop("ValuationPrice", cPrice);

                return true;
            }
            catch (System.Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gbRefreshProductValuationPriceComb: " + ex.Message);
                throw ex;
            }
        }

        public static bool gbRefreshProductValuationPriceCombAll(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, Collection oCombinations)
        {
            // A null collection ends the recursion.
            if (oCombinations == null)
                return true;

            // Children are refreshed before their parent part. The results of the single calls are
            // not checked, so the method returns true whenever no exception occurs.
            foreach (SalesOrderPosComb oComb in oCombinations)
            {
                gbRefreshProductValuationPriceCombAll(oClientInfo, oSalesOrder, oSalesPos, oComb.Combinations);
                gbRefreshProductValuationPriceComb(oClientInfo, oSalesOrder, oSalesPos, oComb);
            }

            return true;
        }

        /// <summary>
        /// Aktualisiert die Artikelbezeichnung sowie die Artikel- und Dimensionsinformationen
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <param name="sLanguage">Belegsprache</param>
        /// <returns>Ergebnis</returns> 
        public static bool gbRefreshProductText(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, string sLanguage)
        {
            Recordset rsData, rsCustomerData;
            int lProductID, lCustomerID, lProjectID;
            string sTmp, sInternalLanguage;
            string sOrderPosText = "";
            string sOrderPosDimension = "";
            string sOrderPosDescription = "";

            // Sales_ProductTexts decides which description parts reach PosText: 1 drops the
            // dimension text, 3 drops the description, 2 drops both, and other values keep both.
            int iProductTextType = Main.GeneralProperties.glGetGeneralPropertyCache(oClientInfo, "Sales_ProductTexts", 0);

            try
            {
                // A before handler can set DoCancel to skip the refresh, and the method then
                // reports success without changes.
                DynamicObject oEvars = new DynamicObject();

                oEvars.set_Prop("Order", oOrder);
                oEvars.set_Prop("Pos", oPos);
                oEvars.set_Prop("Language", sLanguage);

                Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "RefreshProductText", "", oEvars);

                if (oEvars.get_bProp("DoCancel", false))
                    return true;

                if (oPos == null)
                    return false;

                // Positions with a type above 3 are left unchanged and return false.
                if (oPos.oMember.get_lProp("PosType", 0) > 3)
                    return false;

                lProductID = oPos.oMember.get_lProp("ProductID", 0);
                lCustomerID = oOrder.oMember.get_lProp("CustomerID", 0);

                // Customer-specific names and description for this product and the order's
                // customer. The recordset stays open until its names are applied after the product
                // texts.
                rsCustomerData = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2,ReferenceNumber,DescriptionText", "tdProductCustomers", "ProductID=" + lProductID.ToString() + " AND CustomerID=" + lCustomerID.ToString(),
                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsCustomerData.EOF)
                    sOrderPosText = rsCustomerData.get_Item("DescriptionText").sValue;

                // The internal language defaults to D. Names in this language come from the
                // product master, and names in all other languages come from tdProductDesc.
                sInternalLanguage = Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D", 0, 0);
                //Prüfen ob die Sprache des Auftrags gegebenfalls auf die interne Sprache gesetzt werden soll.
                string sProductLang = sLanguage;
                // With the fallback property set, a language without a tdProductDesc row for the
                // product is replaced by the internal language, so the master names are used.
                bool bProductTextFallback = Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderRefreshProductTextFallback", false, 0, 0);

                if (bProductTextFallback)
                {
                    bool bLangExist = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductDesc", $"ProductID={lProductID} AND Language={sLanguage.gs2Sql()}");
                    if (!bLangExist)
                        sProductLang = sInternalLanguage;
                }

                // Name2 is cleared whenever Name1 is found, so a second line from an earlier
                // product does not remain. A NULL name leaves the current value.
                if (sProductLang == sInternalLanguage)
                {
                    rsData = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2", "tdProducts", "ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("Name1").Value))
                    {
                        oPos.oMember.set_Prop("Name1", rsData.get_Fields("Name1").sValue);
                        oPos.oMember.set_Prop("Name2", "");
                    }

                    if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("Name2").Value))
                        oPos.oMember.set_Prop("Name2", rsData.get_Fields("Name2").sValue);
                    rsData.Close();
                }

                // The description row is read for the internal language too, because description
                // and dimension texts exist only in tdProductDesc.
                rsData = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2,DescriptionText,DimensionText", "tdProductDesc", "ProductID=" + lProductID.ToString() + " AND Language=" + sProductLang.gs2Sql(),
                    "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (!rsData.EOF)
                {
                    // Names from tdProductDesc apply only to other languages; for the internal
                    // language the master names set above stay.
                    if (sProductLang != sInternalLanguage)
                    {
                        if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("Name1").Value))
                        {
                            oPos.oMember.set_Prop("Name1", rsData.get_Fields("Name1").sValue);
                            oPos.oMember.set_Prop("Name2", "");
                        }

                        if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("Name2").Value))
                            oPos.oMember.set_Prop("Name2", rsData.get_Fields("Name2").sValue);
                    }

                    sOrderPosDescription = rsData.get_Fields("DescriptionText").sValue;
                    sOrderPosDimension = rsData.get_Fields("DimensionText").sValue;

                    if(iProductTextType == 1) // Artikelinformation
                        sOrderPosDimension = "";
                    else if (iProductTextType == 3) // Artikelzusatzinformation
                        sOrderPosDescription = "";
                    else if(iProductTextType == 2) // Keine Artikelinformation und Artikelzusatzinformation 
                    {
                        sOrderPosDimension = "";
                        sOrderPosDescription = "";
                    }

                    // A customer description replaces the product description but not the
                    // dimension text.
                    if (sOrderPosText.bIsNotNullOrEmpty())
                        sOrderPosDescription = sOrderPosText;

                    // The two parts are joined with an HTML line break only when both are present.
                    // Description A and dimension B give A<br>B, while an empty dimension gives
                    // just A.
                    if (sOrderPosDescription.bIsNotNullOrEmpty() && sOrderPosDimension.bIsNotNullOrEmpty())
                        oPos.oMember.set_Prop("PosText", sOrderPosDescription + "<br>" + sOrderPosDimension);
                    else
                        oPos.oMember.set_Prop("PosText", sOrderPosDescription + sOrderPosDimension);
                }
                else
                {
                    // Without a description row in that language, PosText changes only when a
                    // customer description exists; otherwise the old text stays.
                    if(sOrderPosText.bIsNotNullOrEmpty())
                        oPos.oMember.set_Prop("PosText", sOrderPosText);
                }
                
                rsData.Close();

                //Ersetzen des "txtPos" in der posText. Das verhindert, dass nachgeladene Kombinationspositionen gelöscht werden.
                sTmp = oPos.oMember.get_sProp("PosText", "");
                sTmp = StringFunctions.Replace(sTmp, "<DIV id=txtPos", "<DIV id=copy", false);
                sTmp = StringFunctions.Replace(sTmp, "<TR id=trPos", "<TR id=copy", false);
                sTmp = StringFunctions.Replace(sTmp, " name=\"txtPos", " name=\"copy", false);
                oPos.oMember.set_Prop("PosText", sTmp);

                // Names apply in rising precedence: master or language text, then
                // customer-specific names, then project-specific names below. Each NULL value
                // keeps the previous one.
                if (!rsCustomerData.EOF)
                {
                    if (!DataTypeFunctions.IsDBNull(rsCustomerData.get_Fields("Name1").Value))
                    {
                        oPos.oMember.set_Prop("Name1", rsCustomerData.get_Fields("Name1").sValue);
                        oPos.oMember.set_Prop("Name2", "");
                    }

                    if (!DataTypeFunctions.IsDBNull(rsCustomerData.get_Fields("Name2").Value))
                        oPos.oMember.set_Prop("Name2", rsCustomerData.get_Fields("Name2").sValue);

                    if (!DataTypeFunctions.IsDBNull(rsCustomerData.get_Fields("ReferenceNumber").Value))
                        oPos.oMember.set_Prop("ReferenceNumber", rsCustomerData.get_Fields("ReferenceNumber").sValue);
                }
                rsCustomerData.Close();

                lProjectID = oOrder.oMember.get_lProp("ProjectID", 0);

                // Project-specific product names and the reference number apply only when the
                // order has a project.
                if (lProjectID != 0)
                {
                    rsData = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2,ReferenceNumber", "tdProductProjects", "ProductID=" + lProductID.ToString() + " AND ProjectID=" + lProjectID.ToString(),
                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    if (!rsData.EOF)
                    {
                        if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("Name1").Value))
                        {
                            oPos.oMember.set_Prop("Name1", rsData.get_Fields("Name1").sValue);
                            oPos.oMember.set_Prop("Name2", "");
                        }

                        if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("Name2").Value))
                            oPos.oMember.set_Prop("Name2", rsData.get_Fields("Name2").sValue);

                        if (!DataTypeFunctions.IsDBNull(rsData.get_Fields("ReferenceNumber").Value))
                            oPos.oMember.set_Prop("ReferenceNumber", rsData.get_Fields("ReferenceNumber").sValue);
                    }
                    rsData.Close();
                }

                // Part names are refreshed with the same language rules, starting from the
                // language passed in.
                if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mRefreshCombinationsText(oClientInfo, oPos.Combinations, sLanguage, sInternalLanguage);

                // The after event receives the same object as the before event, including any
                // changes a handler made to it.
                Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPosMethods", "RefreshProductText", "", oEvars);

                return true;
            }
            catch (System.Exception ex)
            {
                oClientInfo.LogSysEvent("Error in gbRefreshProductText: " + ex.Message);
                throw ex;
            }
        }

        /// <summary>
        /// Setzt die Mengeneinheit für eine Position
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oSalesPos">Auftragsposition</param>
        /// <param name="sUnit">Mengeneinheit</param>
        /// <returns>Ergebnis</returns>
        public static bool gbSetProductUnit(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, string sUnit)
        {
            int lProductID;
            string sSQL;
            decimal cUnitConversion, cQuantity;
            int lQuantityDecimals = 0;
            bool bSet;

            // The old conversion is captured before it is overwritten, because a manual price is
            // scaled by it.
            decimal cOldUnitconversion = oSalesPos.oMember.get_cProp("UnitConversion", 0);

            lProductID = oSalesPos.oMember.get_lProp("ProductID", 0);
            // A position without a product cannot change its unit.
            if (lProductID == 0)
                return false;

            // The base unit always has conversion 1 and uses the product's base decimals.
            if (sUnit == oSalesPos.oMember.get_sProp("BaseUnit", ""))
            {
                cUnitConversion = 1;
                lQuantityDecimals = DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
            {
                sSQL = "ProductID=" + lProductID.ToString() + " AND Unit=" + DataTools.gsStr2Sql(sUnit);
                // The default of -1 marks a unit that is not listed for the product as invalid. A
                // stored conversion of 0 is treated as 1.
                cUnitConversion = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", sSQL, -1, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (cUnitConversion >= 0)
                {
                    if (cUnitConversion == 0)
                        cUnitConversion = 1;

                    lQuantityDecimals = DataMethods.glGetDBValue(oClientInfo, "UnitDecimals", "tdProductUnits", sSQL, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
            }

            // Before handlers can replace the unit, its conversion and its decimals. A conversion
            // still below 0 afterwards makes the method return false with the position unchanged.
            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("Order", oSalesOrder);
            oEvars.set_Prop("Pos", oSalesPos);
            oEvars.set_Prop("Unit", sUnit);
            oEvars.set_Prop("UnitConversion", cUnitConversion);
            oEvars.set_Prop("QuantityDecimals", lQuantityDecimals);

            Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "SetProductUnit", "", oEvars);

            sUnit = oEvars.get_sProp("Unit", "");
            cUnitConversion = oEvars.get_cProp("UnitConversion", 0);
            lQuantityDecimals = oEvars.get_lProp("QuantityDecimals", 0);

            if (cUnitConversion < 0)
                return false;

            oSalesPos.oMember.set_Prop("Unit", sUnit);
            oSalesPos.oMember.set_Prop("UnitConversion", cUnitConversion);
            oSalesPos.oMember.set_Prop("QuantityDecimals", lQuantityDecimals);

            // The quantity is rebuilt from the base quantity and rounded up, and then the base
            // quantity is realigned. BaseQuantity 25 in a unit of 12 with 0 decimals gives 2.08,
            // rounded up to 3, so BaseQuantity becomes 36.
            cQuantity = oSalesPos.oMember.get_cProp("BaseQuantity", 0) / cUnitConversion;
            cQuantity = DataTypeFunctions.gcRound(cQuantity, lQuantityDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
            oSalesPos.oMember.set_Prop("Quantity", cQuantity);
            oSalesPos.oMember.set_Prop("BaseQuantity", cQuantity * cUnitConversion);

            // Each variant's quantities are converted the same way, so variant totals can also
            // grow through rounding up.
            foreach (SalesOrderPosVar oSalesPosVar in oSalesPos.Variants)
            {
                cQuantity = oSalesPosVar.oMember.get_cProp("BaseQuantity", 0) / cUnitConversion;
                cQuantity = DataTypeFunctions.gcRound(cQuantity, lQuantityDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                oSalesPosVar.oMember.set_Prop("Quantity", cQuantity);
                oSalesPosVar.oMember.set_Prop("BaseQuantity", cQuantity * cUnitConversion);
            }                        

            bSet = false;
            bool bPriceManual = oSalesPos.oMember.get_bProp("PriceManual", false);            
            
            // Manually priced positions follow SalesKeepPriceOnUnitChange. Positions without a
            // manual price are always repriced.
            if (bPriceManual)
            {
                int iKeepPriceOnUnitChange = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesKeepPriceOnUnitChange");
                decimal cDiscount = oSalesPos.oMember.get_cProp("Discount", 0);
                if(iKeepPriceOnUnitChange == 2) // Preis und Rabatt ändern (Auch bei manuell eingegebenen Preisen)
                { 
                    if (cOldUnitconversion == 0)
                        cOldUnitconversion = 1; // Nur theoretisch abfangen, dass kein Division durch 0 entsteht.

                    decimal cPrice = oSalesPos.oMember.get_cProp("Price", 0);

                    // Scales the price by the ratio of the conversions: 1.50 per piece (old
                    // conversion 1) becomes 18.00 per box of 12. The result is rounded up to the
                    // position's price decimals, or by currency when they are negative.
                    cPrice = (cPrice * cUnitConversion) / cOldUnitconversion;

                    if (oSalesPos.oMember.get_lProp("PriceDecimals", 0) < 0)
                        cPrice = Main.Currencies.gcCurrRound(oClientInfo, cPrice, oSalesOrder.oMember.get_sProp("CurrUnit", ""));
                    else
                        cPrice = DataTypeFunctions.gcRound(cPrice, oSalesPos.oMember.get_lProp("PriceDecimals", 0), DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
                    
                    oSalesPos.oMember.set_Prop("Price", cPrice);

                    bSet = true;                    
                }
                else
                    bSet = gbRefreshProductPrice(oClientInfo, oSalesOrder, oSalesPos);

                // Setting 0 restores the discount held before the price refresh and sets
                // PriceManual again, because gbRefreshProductPrice has just written its own
                // discount.
                if (iKeepPriceOnUnitChange == 0)
                {                    
                    // Falls der manuelle Preis beibehalten werden soll, wird nochmal der originale Rabatt gesetzt.
                    oSalesPos.oMember.set_Prop("Discount", cDiscount);
                    oSalesPos.oMember.set_Prop("PriceManual", -1);
                }
            }
            else
                bSet = gbRefreshProductPrice(oClientInfo, oSalesOrder, oSalesPos);

            // True after scaling the price, otherwise the result of gbRefreshProductPrice.
            return bSet;
        }

        /// <summary>
        /// Summiert das Gewicht einer Auftragsposition inkl. Varianten, Kombinationen und Kombinationsvarianten.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRecalcPosWeight(ClientInfo oClientInfo, SalesOrderPos oPos)
        {
            // Passes no order, so event handlers receive a null Order.
            return gbRecalcPosWeight(oClientInfo, oPos, null);
        }

        /// <summary>
        /// Summiert das Gewicht einer Auftragsposition inkl. Varianten, Kombinationen und Kombinationsvarianten.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <param name="oOrder">Auftrag</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRecalcPosWeight(ClientInfo oClientInfo, SalesOrderPos oPos, SalesOrder oOrder)
        {            
            // Combination positions first get their unit weight. Method 1 keeps the product's own
            // weight; other methods set Weight to the sum over the parts in kg, and method 2 adds
            // the product's own weight to that sum.
            if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
            {
                int lWeightCalcMethod = DataTypeFunctions.glCInt(Main.GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "SalesOrders_CalcCombinationsWeight", "0"));
                if (lWeightCalcMethod == 1)
                {
                    oPos.oMember.set_Prop("Weight", oPos.oMember.get_cProp("BaseProductWeight", 0));
                    oPos.oMember.set_Prop("WeightUnit", oPos.oMember.get_sProp("BaseProductWeightUnit", ""));
                }
                else
                    mbRecalcCombinationsWeight(oClientInfo, oPos, null, oPos.Combinations, lWeightCalcMethod);
            }

            decimal cWeightS = 0;

            decimal cBaseQuantity = oPos.oMember.get_cProp("BaseQuantity", 0);

            // With variants, the total is the sum of variant weight times variant base quantity. A
            // variant without its own weight uses the position's Weight.
            if (oPos.oMember.get_bProp("HasVariants", false))
            {
                decimal cVarWeight, cVarBaseQuantity;
                decimal cSumBaseQuantity = 0;

                foreach (SalesOrderPosVar oSalesPosVar in oPos.Variants)
                {
                    cVarBaseQuantity = oSalesPosVar.oMember.get_cProp("BaseQuantity", 0);
                    cSumBaseQuantity += cVarBaseQuantity;
                    cVarWeight = oSalesPosVar.oMember.get_cProp("VariantWeight", 0);

                    if (cVarWeight == 0)
                        cVarWeight = oPos.oMember.get_cProp("Weight", 0);

                    cWeightS += cVarWeight * cVarBaseQuantity;
                }

                // When all variant quantities are 0, the plain weight times base quantity is used.
                // When they cover less than the position, the sum is scaled up: base quantity 10
                // with variants 4 at 2 and 2 at 3 gives 14, scaled by 10/6 to 23.33. Larger
                // variant totals are not scaled down.
                if (cSumBaseQuantity == 0)
                    cWeightS = oPos.oMember.get_cProp("Weight", 0) * oPos.oMember.get_cProp("BaseQuantity", 0);
                else if (cSumBaseQuantity < cBaseQuantity)
                    cWeightS = cWeightS * cBaseQuantity / cSumBaseQuantity;
            }
            else
                cWeightS = oPos.oMember.get_cProp("Weight", 0) * cBaseQuantity;

            // WeightS is in the position's WeightUnit; no unit conversion happens here.
            oPos.oMember.set_Prop("WeightS", cWeightS);

            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("Order", oOrder);
            oEvars.set_Prop("Pos", oPos);

            // The after event lets handlers adjust the computed totals on the position.
            Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPosMethods", "RecalcPosWeight", "", oEvars);

            return true;
        }

        /// <summary>
        /// Weist das Gewicht eines Artikels dem Gewicht einer Auftragsposition zu, wobei Varianten und Kombinationen berücksichtigt werden.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRefreshPosWeight(ClientInfo oClientInfo, SalesOrderPos oPos)
        {
            decimal cWeight;

            // Columns are read by index in select order: 0 WeightUnit, 1 gross, 2 net. Gross
            // weight is preferred, and net weight is used when gross is 0.
            Recordset rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "WeightUnit,ProductWeight,ProductNetWeight", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // An unknown product keeps the current weights, but variant and part weights are still
            // refreshed.
            if (!rsHlp.EOF)
            {
                cWeight = rsHlp.get_Item(1).cValue;
                if (cWeight == 0)
                    cWeight = rsHlp.get_Item(2).cValue;

                // Both the current and the base weight are set, so a later combination
                // recalculation can start from the product's own weight.
                oPos.oMember.set_Prop("WeightUnit", rsHlp.get_Item(0).sValue);
                oPos.oMember.set_Prop("Weight", cWeight);
                oPos.oMember.set_Prop("BaseProductWeightUnit", rsHlp.get_Item(0).sValue);
                oPos.oMember.set_Prop("BaseProductWeight", cWeight);
            }

            gbRefreshPosVariantsWeight(oClientInfo, oPos);

            return true;
        }

        /// <summary>
        /// Aktualisiert das Gewicht für alle Varianten einer Auftragsposition
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRefreshPosVariantsWeight(ClientInfo oClientInfo, SalesOrderPos oPos)
        {

            // Variant weights are reloaded only when the position is flagged as having variants.
            // Each uses gross weight, with net weight as fallback.
            if (oPos.oMember.get_bProp("HasVariants", false))
            {
                decimal cWeight;
                foreach (SalesOrderPosVar oSalesPosVar in oPos.Variants)
                {
                    cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (cWeight == 0)
                        cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantNetWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    oSalesPosVar.oMember.set_Prop("VariantWeight", cWeight);
                }
            }

            // For combination positions, part weights are reloaded recursively.
            if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                mbRefreshCombinationsWeight(oClientInfo, oPos, oPos.Combinations);

            return true;
        }

        /// <summary>
        /// Aktualisiert die Kombinationen eines Auftrags
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <returns>Ergebnis</returns>
        public static bool gbRefreshCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            int lCombinations;
            
            // Only orders in state 0 are changed; any later state returns false without touching
            // the parts.
            if (oSalesOrder.oMember.get_lProp("OrderState", 0) > 0)
                return false;

            // Beim Produkt ist eine Artikelkombination hinterlegt
            // Im Verkauf werden die Stammdaten-Auftragskombinationen kopiert und in den Auftrag eingefügt! CombinationsMark=1
            lCombinations = DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes", "ProductTypeID=" + oPos.oMember.get_lProp("ProductType", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // A product type that is not a combination removes all existing parts.
            if (lCombinations == 0)
            {
                oPos.gClearCombinations();
                return true;
            }

            oPos.oMember.set_Prop("CombinationsMark", 1);
            oPos.oMember.set_Prop("ShowCombinations", 2);
            // Parts are built from the product master with BaseQuantity as multiplier and added to
            // the position's parts collection.
            mbSetCombinations(oClientInfo, oSalesOrder, oPos, oPos.oMember.get_lProp("ProductID", 0), oPos.Combinations, oPos.oMember.get_cProp("BaseQuantity", 0));

            return true;
        }

        /// <summary>
        /// Setzt die Kombinationen einer Artikelkombination in die Kombinationsstruktur
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <param name="lProductID">ProduktID</param>
        /// <param name="colComb">Kombinationen</param>
        /// <param name="cQuantityFactor">Mengenfaktor</param>
        /// <returns>Ergebnis</returns>
        private static bool mbSetCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lProductID, Collection colComb, decimal cQuantityFactor)
        {
            SalesOrderPosComb oSalesPosComb;
            Recordset rsSub, rsHlp, rsCombination;
            bool bCombination;
            bool bResult;
            decimal cQuantity, cUnitconversion, cTarar;
            SalesOrderPosCombVar oSalesPosVar;
            string sWhere;

            bool bHasVariants = false;
            bool bHasMainVariants = false;
            bool bHasSerialNumbers = false;
            bool bProductDivDependency;            

            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("SalesOrder", oSalesOrder);
            oEvars.set_Prop("SalesOrderPos", oPos);
            oEvars.set_Prop("ProductID", lProductID);
            oEvars.set_Prop("QuantityFactor", cQuantityFactor);

            // The before event can replace the quantity factor, and the new value is used only
            // when its handlers succeed.
            if (Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "SetCombinations", "", oEvars))
                cQuantityFactor = oEvars.get_cProp("QuantityFactor", 0);

            // Component rows of the product are ordered by PosIndex, so the parts keep the master
            // order.
            rsSub = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductCombinations", "MainProductID=" + lProductID.ToString(), "", "PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rsSub.EOF)
            {
                // Suchen des Subproducts; falls hier der Produkttyp "Artikelkombination"
                // steht, muss diese Logik wiederholt werden
                rsCombination = DataMethods.grsGetDBRecordset(oClientInfo,
                    "ProductID,ProductType,ProductGroup,Name1,Name2,ValuationPrice,BaseUnit,ProductNumber,ConsumptionUnit, Matchcode,CostCenter, CostObjective, SalesAccountID, RevenueCode, ProductWeight, ProductNetWeight, WeightUnit", "tdProducts", "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString(), "",
                    "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // A component whose product no longer exists is skipped without an error.
                if (!rsCombination.EOF)
                {
                    oSalesPosComb = new SalesOrderPosComb();
                    // The part is initialised from the product columns, so it carries product ID,
                    // type, names, units, weights and cost data.
                    DynamicObjectTools.gbInit(oSalesPosComb.oMember, rsCombination);

                    if (oSalesPosComb.oMember.get_sProp("Name1", "").bIsNullOrEmpty())
                        oSalesPosComb.oMember.set_Prop("Name1", rsCombination.get_Fields("Matchcode").sValue);

                    // OrderPosID and OrderID link the part to its position and order; both read 0
                    // until they have been saved.
                    oSalesPosComb.oMember.set_Prop("OrderPosID", oPos.oMember.get_lProp("OrderPosID", 0));
                    oSalesPosComb.oMember.set_Prop("OrderID", oSalesOrder.lOrderID);
                    oSalesPosComb.oMember.set_Prop("PosIndex", rsSub.get_Fields("PosIndex").lValue);

                    if (!DataTypeFunctions.IsDBNull(rsSub.get_Fields("PosNumber").Value))
                        oSalesPosComb.oMember.set_Prop("PosNumber", rsSub.get_Fields("PosNumber").sValue);

                    oSalesPosComb.oMember.set_Prop("HideCombinationPart", rsSub.get_Fields("HideCombinationPart").lValue);
                    oSalesPosComb.oMember.set_Prop("Unit", rsSub.get_Fields("Unit").sValue);
                    oSalesPosComb.oMember.set_Prop("BaseUnit", rsCombination.get_Fields("BaseUnit").sValue);                    

                    // Converts the component unit to the component's base unit. An unknown or zero
                    // conversion is taken as 1.
                    if (rsSub.get_Fields("Unit").sValue == rsCombination.get_Fields("BaseUnit").sValue)
                        cUnitconversion = 1;
                    else
                    {
                        cUnitconversion = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + rsCombination.get_Fields("ProductID").lValue.ToString() + " AND Unit=" + DataTools.gsStr2Sql(rsSub.get_Fields("Unit").sValue), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (cUnitconversion == 0)
                            cUnitconversion = 1;
                    }

                    oSalesPosComb.oMember.set_Prop("UnitConversion", cUnitconversion);
                    // Quantity and BaseQuantity stay per parent unit as in the master, while
                    // BaseQuantityS is the total: 2 per unit with a factor of 5 gives
                    // BaseQuantityS 10.
                    oSalesPosComb.oMember.set_Prop("Quantity", rsSub.get_Fields("Quantity").cValue);
                    oSalesPosComb.oMember.set_Prop("BaseQuantity", rsSub.get_Fields("BaseQuantity").cValue);
                    oSalesPosComb.oMember.set_Prop("BaseQuantityS", rsSub.get_Fields("BaseQuantity").cValue * cQuantityFactor);
                    oSalesPosComb.oMember.set_Prop("ValuationPrice", rsCombination.get_Fields("ValuationPrice").cValue);
                    oSalesPosComb.oMember.set_Prop("CostCenter", rsCombination.get_Fields("CostCenter").lValue);
                    oSalesPosComb.oMember.set_Prop("CostObjective", rsCombination.get_Fields("CostObjective").lValue);
                    oSalesPosComb.oMember.set_Prop("RevenueCode", rsCombination.get_Fields("RevenueCode").sValue);
                    oSalesPosComb.oMember.set_Prop("SalesAccountID", rsCombination.get_Fields("SalesAccountID").lValue);
                    // Gross weight with net weight as fallback, also stored as the base weight for
                    // later recalculation.
                    cTarar = rsCombination.get_Fields("ProductWeight").cValue;

                    if (cTarar == 0)
                        cTarar = rsCombination.get_Item("ProductNetWeight").cValue;

                    oSalesPosComb.oMember.set_Prop("Weight", cTarar);
                    oSalesPosComb.oMember.set_Prop("WeightUnit", rsCombination.get_Fields("WeightUnit").sValue);
                    oSalesPosComb.oMember.set_Prop("BaseProductWeight", cTarar);
                    oSalesPosComb.oMember.set_Prop("BaseProductWeightUnit", rsCombination.get_Fields("WeightUnit").sValue);

                    // A consumption unit is recorded only when it differs from the position's base
                    // unit and is listed for the component.
                    if (!DataTypeFunctions.IsDBNull(rsCombination.get_Fields("ConsumptionUnit").Value))
                    {
                        if (rsCombination.get_Fields("ConsumptionUnit").sValue != oPos.oMember.get_sProp("BaseUnit", ""))
                        {
                            rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=" + rsCombination.get_Fields("ProductID").lValue.ToString() + " AND Unit=" + DataTools.gsStr2Sql(rsCombination.get_Fields("ConsumptionUnit").sValue),
                                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (!rsHlp.EOF)
                            {
                                oSalesPosComb.oMember.set_Prop("ConsumptionUnit", rsCombination.get_Fields("ConsumptionUnit").sValue);
                                oSalesPosComb.oMember.set_Prop("ConsumptionDecimals", rsHlp.get_Fields("UnitDecimals").lValue);
                                oSalesPosComb.oMember.set_Prop("ConsumptionConversion", rsHlp.get_Fields("UnitConversion").cValue);
                            }
                            rsHlp.Close();
                        }
                    }

                    // Prüfung ob der Artikel Variantenartikel hat (HasVariants) oder Hauptartikel sind (HasMainVariants)                        
                    SalesOrderPosTools.gbGetProductVariantInfo(oClientInfo, rsSub.get_Fields("SubProductID").lValue, ref bHasVariants, ref bHasMainVariants, ref bHasSerialNumbers);

                    // Variant, main variant and serial number flags of the component product.
                    oSalesPosComb.oMember.set_Prop("HasVariants", DataTypeFunctions.glCInt(bHasVariants));
                    oSalesPosComb.oMember.set_Prop("HasMainVariants", DataTypeFunctions.glCInt(bHasMainVariants));
                    oSalesPosComb.oMember.set_Prop("HasSerialNumbers", DataTypeFunctions.glCInt(bHasSerialNumbers));

                    // Haben wir Varianten oder Chargen?
                    if (rsSub.get_Fields("VariantID").lValue > 0)
                    {
                        // A variant fixed in the master row becomes the part's only variant, and
                        // no quantity is stored on it.
                        oSalesPosVar = new SalesOrderPosCombVar();

                        oSalesPosVar.oMember.set_Prop("VariantID", rsSub.get_Fields("VariantID").lValue);
                        oSalesPosComb.Variants.Add(oSalesPosVar, "", -1, -1);
                    }

                    // Replaces the ValuationPrice copied from the product with the cost price
                    // chosen for the order type, now that the variant is known.
                    gbRefreshProductValuationPriceComb(oClientInfo, oSalesOrder, oPos, oSalesPosComb);

                    // Da das Lager aktuell nur für WWS funktioniert überspringe ich den Block falls wir
                    // nicht im WWS oder KFM sind.
                    if (Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
                    {
                        // Main warehouse lookup as for positions, using the component's stock row
                        // for variant 0 and its division dependency.
                        sWhere = "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString() + " AND VariantID=0 ";

                        // Prüfung ob der Artikel divisionsabhängig ist.
                        bProductDivDependency = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                        if (bProductDivDependency)
                            sWhere += " AND DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0).ToString();
                        else
                            sWhere += " AND DivisionNr=0";

                        if (Main.GeneralProperties.gbGetGeneralPropertyCache(oClientInfo, "Sales_NoSalesProductMainWarehouse", false))
                            oSalesPosComb.oMember.set_Prop("WarehouseID", 0);
                        else
                            oSalesPosComb.oMember.set_Prop("WarehouseID", DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                    }

                    // A component that is itself a combination gets its own parts recursively,
                    // with the factor times its base quantity. This keeps BaseQuantityS
                    // cumulative: factor 5 and 2 per unit pass 10 to the grandchildren.
                    bCombination = DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes", "ProductTypeID=" + rsCombination.get_Fields("ProductType").lValue.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                    // Artikelkombination
                    if (bCombination)
                    {
                        oSalesPosComb.oMember.set_Prop("CombinationsMark", 1);

                        cQuantity = cQuantityFactor * rsSub.get_Fields("BaseQuantity").cValue;
                        bResult = mbSetCombinations(oClientInfo, oSalesOrder, oPos, rsSub.get_Fields("SubProductID").lValue, oSalesPosComb.Combinations, cQuantity);
                        // A failed recursion ends the whole build with false, and the current part
                        // is not added.
                        if (!bResult)
                            return false;
                    }
                    else
                        oSalesPosComb.oMember.set_Prop("CombinationsMark", 0);

                    // The part is appended only after its subtree is complete.
                    colComb.Add(oSalesPosComb, "", -1, -1);
                }

                rsSub.MoveNext();
            }
            rsSub.Close();

            // Once all parts exist, variant and part weights are reloaded for the whole position.
            gbRefreshPosVariantsWeight(oClientInfo, oPos);

            return true;
        }

        /// <summary>
        /// Setzt die Kombinationen eines Artikels in die Kombinationsstruktur einer Auftragsposition
        /// </summary>
        public static bool gbSetSalesOrderPosComb(ClientInfo oClientInfo, int lOrderID, int lOrderPosID, Collection colSalesOrderPosComb, int lProductID, decimal cQuantityFactor, int lPosIndex, bool bCombination)
        {
            SalesOrderPosComb oSalesPosComb;
            Recordset rsSub, rsSub2, rsHlp;
            string sOrderLang, sInternalLang;
            bool bCombination2;
            decimal cUnitconversion, cQuantity, cTarar;

            bool bHasVariants = false;
            bool bHasMainVariants = false;
            bool bHasSerialNumbers = false;

            // With bCombination the parts come from the product's master components. Otherwise one
            // row is built from the product itself, with cQuantityFactor as quantity and base
            // quantity, its base unit, no variant and lPosIndex as index, so a single product can
            // be inserted as a part.
            if (bCombination)
                rsSub = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductCombinations", "MainProductID=" + lProductID.ToString(), "", "PosIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);
            else
                rsSub = DataMethods.grsGetDBRecordset(oClientInfo, "ProductID as MainProductID, CAST(" + lPosIndex.ToString() + " AS Int) as PosIndex,ProductID as SubProductID, CAST(" + cQuantityFactor.ToString() + " AS Money) AS Quantity," +
                    "BaseUnit as Unit, CAST(" + cQuantityFactor.ToString() + " as Money) AS BaseQuantity, 0 AS VariantID", "tdProducts", "ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);


            while (!rsSub.EOF)
            {
                rsSub2 = DataMethods.grsGetDBRecordset(oClientInfo,
                    "ProductID,ProductType,ProductGroup,Matchcode,Name1,Name2,ValuationPrice,BaseUnit,ProductNumber,ConsumptionUnit,CostCenter, CostObjective, SalesAccountID, RevenueCode, ProductWeight, ProductNetWeight, WeightUnit, HideCombinationPart",
                    "tdProducts", "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Products that no longer exist are skipped silently.
                if (!rsSub2.EOF)
                {
                    oSalesPosComb = new SalesOrderPosComb();
                    DynamicObjectTools.gbInit(oSalesPosComb.oMember, rsSub2);

                    if (oSalesPosComb.oMember.get_sProp("Name1", "").bIsNullOrEmpty())
                        oSalesPosComb.oMember.set_Prop("Name1", rsSub2.get_Fields("Matchcode").sValue);

                    // The IDs come from the arguments, so the caller decides which order and
                    // position the parts belong to.
                    oSalesPosComb.oMember.set_Prop("OrderPosID", lOrderPosID);
                    oSalesPosComb.oMember.set_Prop("OrderID", lOrderID);

                    // Index and HideCombinationPart come from the master row for components, and
                    // from the product itself for a single inserted product.
                    if (bCombination)
                    {
                        oSalesPosComb.oMember.set_Prop("PosIndex", rsSub.get_Fields("PosIndex").lValue);
                        oSalesPosComb.oMember.set_Prop("HideCombinationPart", rsSub.get_Fields("HideCombinationPart").lValue);
                    }
                    else
                    {
                        oSalesPosComb.oMember.set_Prop("PosIndex", lPosIndex);
                        oSalesPosComb.oMember.set_Prop("HideCombinationPart", rsSub2.get_Fields("HideCombinationPart").lValue);
                    }

                    oSalesPosComb.oMember.set_Prop("Unit", rsSub.get_Fields("Unit").sValue);
                    oSalesPosComb.oMember.set_Prop("BaseUnit", rsSub2.get_Fields("BaseUnit").sValue);

                    if (rsSub.get_Fields("Unit").sValue == rsSub2.get_Fields("BaseUnit").sValue)
                        cUnitconversion = 1;
                    else
                    {
                        cUnitconversion = DataMethods.gcGetDBValue(oClientInfo, "UnitConversion", "tdProductUnits", "ProductID=" + rsSub2.get_Fields("ProductID").lValue.ToString() + " AND Unit=" + DataTools.gsStr2Sql(rsSub.get_Fields("Unit").sValue), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (cUnitconversion == 0)
                            cUnitconversion = 1;
                    }

                    oSalesPosComb.oMember.set_Prop("UnitConversion", cUnitconversion);
                    oSalesPosComb.oMember.set_Prop("Quantity", rsSub.get_Fields("Quantity").cValue);
                    oSalesPosComb.oMember.set_Prop("BaseQuantity", rsSub.get_Fields("BaseQuantity").cValue);
                    // BaseQuantityS is the row's base quantity times the factor, the same rule as
                    // in mbSetCombinations.
                    oSalesPosComb.oMember.set_Prop("BaseQuantityS", rsSub.get_Fields("BaseQuantity").cValue * cQuantityFactor);
                    cTarar = rsSub2.get_Fields("ProductWeight").cValue;

                    if (cTarar == 0)
                        cTarar = rsSub2.get_Fields("ProductNetWeight").cValue;

                    oSalesPosComb.oMember.set_Prop("Weight", cTarar);
                    oSalesPosComb.oMember.set_Prop("WeightUnit", rsSub2.get_Fields("WeightUnit").sValue);
                    oSalesPosComb.oMember.set_Prop("BaseProductWeight", cTarar);
                    oSalesPosComb.oMember.set_Prop("BaseProductWeightUnit", rsSub2.get_Fields("WeightUnit").sValue);

                    if (!DataTypeFunctions.IsDBNull(rsSub2.get_Fields("ConsumptionUnit").Value))
                    {
                        if (rsSub2.get_Fields("ConsumptionUnit").sValue != rsSub2.get_Fields("BaseUnit").sValue)
                        {
                            rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "UnitConversion,UnitDecimals", "tdProductUnits", "ProductID=" + rsSub2.get_Fields("ProductID").lValue.ToString() + " AND Unit=" + DataTools.gsStr2Sql(rsSub2.get_Fields("ConsumptionUnit").sValue),
                                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                            if (!rsHlp.EOF)
                            {
                                oSalesPosComb.oMember.set_Prop("ConsumptionUnit", rsSub2.get_Fields("ConsumptionUnit").sValue);
                                oSalesPosComb.oMember.set_Prop("ConsumptionDecimals", rsHlp.get_Fields("UnitDecimals").lValue);
                                oSalesPosComb.oMember.set_Prop("ConsumptionConversion", rsHlp.get_Fields("UnitConversion").cValue);
                            }
                            rsHlp.Close();
                        }
                    }

                    // Prüfung ob der Artikel Variantenartikel hat (HasVariants) oder Hauptartikel sind (HasMainVariants)                        
                    SalesOrderPosTools.gbGetProductVariantInfo(oClientInfo, rsSub.get_Fields("SubProductID").lValue, ref bHasVariants, ref bHasMainVariants, ref bHasSerialNumbers);

                    oSalesPosComb.oMember.set_Prop("HasVariants", DataTypeFunctions.glCInt(bHasVariants));
                    oSalesPosComb.oMember.set_Prop("HasMainVariants", DataTypeFunctions.glCInt(bHasMainVariants));
                    oSalesPosComb.oMember.set_Prop("HasSerialNumbers", DataTypeFunctions.glCInt(bHasSerialNumbers));

                    bool bProductDivDependency;
                    string sWhere, sVariantWhere;

                    // Under these editions the warehouse and the valuation price come from stock
                    // rows. The division is read from the saved order row, and the valuation price
                    // is the ValuationPrice column of the row's variant.
                    if (Permissions.Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM"))
                    {
                        sWhere = "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString() + " AND VariantID=0 ";
                        sVariantWhere = "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString() + " AND VariantID=" + rsSub.get_Item("VariantID").lValue.ToString();

                        // Prüfung ob der Artikel divisionsabhängig ist.
                        bProductDivDependency = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                        if (bProductDivDependency)
                        {
                            int lDivision = DataMethods.glGetDBValue(oClientInfo, "DivisionNr", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                            sWhere += " AND DivisionNr=" + lDivision.ToString();
                            sVariantWhere += " AND DivisionNr=" + lDivision.ToString();
                        }
                        else
                        {
                            sWhere += " AND DivisionNr=0";
                            sVariantWhere += " AND DivisionNr=0";
                        }

                        if (Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_NoSalesProductMainWarehouse", false, 0, 0))
                            oSalesPosComb.oMember.set_Prop("WarehouseID", 0);
                        else
                            oSalesPosComb.oMember.set_Prop("WarehouseID", DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));

                        oSalesPosComb.oMember.set_Prop("ValuationPrice", DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", sVariantWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                    }

                    // Nested combinations recurse with the cumulative factor and index -1, so
                    // their parts are appended in master order.
                    bCombination2 = DataMethods.glGetDBValue(oClientInfo, "IsCombination", "tdProductTypes", "ProductTypeID=" + rsSub2.get_Fields("ProductType").lValue.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                    // Artikelkombination
                    if (bCombination2)
                    {
                        oSalesPosComb.oMember.set_Prop("CombinationsMark", 1);
                        cQuantity = cQuantityFactor * rsSub.get_Fields("BaseQuantity").cValue;
                        gbSetSalesOrderPosComb(oClientInfo, lOrderID, lOrderPosID, oSalesPosComb.Combinations, rsSub.get_Fields("SubProductID").lValue, cQuantity, -1, true);
                    }
                    else
                        oSalesPosComb.oMember.set_Prop("CombinationsMark", 0);

                    // A non-negative lPosIndex inserts the part at that place in the collection;
                    // -1 appends it.
                    if (lPosIndex > -1)
                        colSalesOrderPosComb.Add(oSalesPosComb, "", lPosIndex, -1);
                    else
                        colSalesOrderPosComb.Add(oSalesPosComb, "", -1, -1);

                    // Names are localised with the saved order's language. The internal language
                    // uses the product master and other languages use tdProductDesc; a missing row
                    // there keeps the names from initialisation.
                    sOrderLang = DataMethods.gsGetDBValue(oClientInfo, "Language", "tdSalesOrders", "OrderID=" + lOrderID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sInternalLang = Main.GeneralProperties.gsGetGeneralProperty(oClientInfo, "InternalLanguage", "D", 0, 0);
                    if (sOrderLang == sInternalLang)
                    {
                        rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2", "tdProducts", "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name1").Value))
                            oSalesPosComb.oMember.set_Prop("Name1", rsHlp.get_Fields("Name1").sValue);
                        if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name2").Value))
                            oSalesPosComb.oMember.set_Prop("Name2", rsHlp.get_Fields("Name2").sValue);
                        rsHlp.Close();
                    }
                    else
                    {
                        rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2", "tdProductDesc", "ProductID=" + rsSub.get_Fields("SubProductID").lValue.ToString() + " AND Language=" + sOrderLang.gs2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (!rsHlp.EOF)
                        {
                            if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name1").Value))
                                oSalesPosComb.oMember.set_Prop("Name1", rsHlp.get_Fields("Name1").sValue);
                            if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name2").Value))
                                oSalesPosComb.oMember.set_Prop("Name2", rsHlp.get_Fields("Name2").sValue);
                        }
                        rsHlp.Close();
                    }

                    // Names of nested parts follow the same language rules.
                    if (oSalesPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                        mRefreshCombinationsText(oClientInfo, oSalesPosComb.Combinations, sOrderLang, sInternalLang);
                }

                rsSub.MoveNext();
            }
            rsSub.Close();

            return true;
        }

        public static bool gbRefreshProductPriceComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, SalesOrderPosComb oComb)
        {
            // Without bUseQuantity the part is priced for a quantity of 1.
            return gbRefreshProductPriceComb(oClientInfo, oSalesOrder, oPos, oComb, false);
        }

        public static bool gbRefreshProductPriceComb(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, SalesOrderPosComb oComb, bool bUseQuantity)
        {
            int lTmp, lDummy = 0;
            bool bDummy = false;
            decimal cPrice, cDiscount;
            int lVariantID = 0;
            decimal cQuantity = 1;

            // Only the first variant of the part is passed to pricing.
            if (oComb.Variants.Count() > 0)
                lVariantID = ((SalesOrderPosCombVar)oComb.Variants[0]).oMember.get_lProp("VariantID", 0);

            // With bUseQuantity the part's total quantity BaseQuantityS selects quantity-dependent
            // prices and discounts.
            if (bUseQuantity)
                cQuantity = oComb.oMember.get_cProp("BaseQuantityS", 0);

            // Same source precedence as for positions, but priced in the part's base unit. The
            // decimals returned into lDummy are discarded, and the result is not rounded.
            lTmp = oSalesOrder.oMember.get_lProp("PriceList", 0);
            if (lTmp != 0)
                cPrice = Prices.SalesPrices.gcGetPriceListProductPrice(oClientInfo, oComb.oMember.get_lProp("ProductID", 0), cQuantity, oSalesOrder.oMember.get_sProp("CurrUnit", ""),
                    oSalesOrder.oMember.get_bProp("PriceType", false), oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), oPos.oMember.get_lProp("TaxKey", 0), ref lDummy,
                    oComb.oMember.get_sProp("BaseUnit", ""), lTmp, oSalesOrder.oMember.get_dProp("CurrRate", 0), lVariantID);
            else
                cPrice = Prices.SalesPrices.gcGetProductPrice(oClientInfo, oSalesOrder.oMember.get_lProp("CustomerID", 0), oComb.oMember.get_lProp("ProductID", 0), cQuantity, oSalesOrder.oMember.get_sProp("CurrUnit", ""),
                    oSalesOrder.oMember.get_bProp("PriceType", false), oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), oPos.oMember.get_lProp("TaxKey", 0), ref lDummy, oSalesOrder.oMember.get_lProp("ProjectID", 0),
                    oSalesOrder.oMember.get_dProp("CurrRate", 0), oComb.oMember.get_sProp("BaseUnit", ""), lVariantID);

            // Discount list first, then discount group, then the customer and product discount.
            // Whether the discount could be kept separately is ignored here.
            lTmp = oSalesOrder.oMember.get_lProp("DiscountList", 0);
            string sDiscountGroup = oSalesOrder.oMember.get_sProp("DiscountGroup", "");
            if (lTmp != 0)
                cDiscount = Prices.SalesPrices.gcGetDiscountListProductDiscount(oClientInfo, lTmp, oSalesOrder.oMember.get_lProp("CustomerID", 0), oComb.oMember.get_lProp("ProductID", 0), cQuantity, oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue),
                    ref bDummy, oSalesOrder.oMember.get_lProp("ProjectID", 0), oSalesOrder.oMember.get_lProp("DivisionNr", 0), oComb.oMember.get_sProp("BaseUnit", ""), lVariantID);
            else if (sDiscountGroup.bIsNotNullOrEmpty())
            {
                cDiscount = Prices.SalesPrices.gcGetDiscountGroupProductDiscount(oClientInfo, sDiscountGroup, oSalesOrder.oMember.get_lProp("CustomerID", 0),
                    oComb.oMember.get_lProp("ProductID", 0), cQuantity, oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), ref bDummy,
                    oSalesOrder.oMember.get_lProp("ProjectID", 0), oSalesOrder.oMember.get_lProp("DivisionNr", 0), oComb.oMember.get_sProp("BaseUnit", ""), lVariantID);
            }
            else
                cDiscount = Prices.SalesPrices.gcGetProductDiscount(oClientInfo, oSalesOrder.oMember.get_lProp("CustomerID", 0), oComb.oMember.get_lProp("ProductID", 0), cQuantity, oSalesOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue),
                    ref bDummy, oSalesOrder.oMember.get_lProp("ProjectID", 0), oComb.oMember.get_sProp("BaseUnit", ""), lVariantID);


            // The discount is always folded into the part price: 20 with a 25 percent discount
            // gives 15. The result is stored as SalesPrice, not as Price.
            cPrice = cPrice * (100 - cDiscount) / 100;

            oComb.oMember.set_Prop("SalesPrice", cPrice);

            // Nested parts are priced with the same quantity mode.
            if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
            {
                foreach (SalesOrderPosComb oSubComb in oComb.Combinations)
                    gbRefreshProductPriceComb(oClientInfo, oSalesOrder, oPos, oSubComb, bUseQuantity);
            }

            DynamicObject oEvars = new DynamicObject();
            oEvars.set_Prop("Order", oSalesOrder);
            oEvars.set_Prop("Pos", oPos);
            oEvars.set_Prop("Comb", oComb);
            Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderComb", "GetSalesPrice", "", oEvars);
            return true;
        }

        /// <summary>
        /// Berechnet den Verkaufspreis einer Position aus ihren Kombinationen neu und speichert den Auftrag
        /// </summary>
        public static bool gbRecalcCombSalesPrice(ClientInfo oClientInfo, int lOrderID, int lOrderPosID)
        {
            // Loads the order, recalculates one position and saves the order. An order that cannot
            // be loaded, or a position that is not found, gives false.
            SalesOrder oOrder = new SalesOrder();

            if (oOrder.gbLoad(oClientInfo, lOrderID, false))
            {
                foreach (SalesOrderPos oPos in oOrder.Positions)
                {
                    if (oPos.oMember.get_lProp("OrderPosID", 0) == lOrderPosID)
                    {
                        bool bResult = gbRecalcCombSalesPrice(oClientInfo, oOrder, oPos);
                        if (bResult)
                        {
                            // A save result of 0 counts as failure.
                            if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false) == 0)
                                bResult = false;
                        }
                        return bResult;
                    }
                }
            }
            return false;
        }

        public static bool gbRecalcCombSalesPrice(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            decimal cPrice, cSumPrice = 0, cPriceUnit;
            int lDecimals;

            // All part prices are refreshed with total quantities before they are summed.
            foreach (SalesOrderPosComb oComb in oPos.Combinations)
                gbRefreshProductPriceComb(oClientInfo, oOrder, oPos, oComb, true);

            // Each part adds its price per price unit times its per-unit base quantity: price 10
            // per 100 with BaseQuantity 50 adds 5. Nested parts use the summed price of their own
            // children instead of their SalesPrice.
            foreach (SalesOrderPosComb oComb in oPos.Combinations)
            {
                if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    cPrice = mcGetCombPrice(oClientInfo, oOrder, oPos, oComb);
                else
                    cPrice = oComb.oMember.get_cProp("SalesPrice", 0);

                // A missing or zero price unit counts as 1.
                cPriceUnit = DataMethods.gcGetDBValue(oClientInfo, "PriceUnit", "tdProducts", "ProductID=" + oComb.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (cPriceUnit == 0)
                    cPriceUnit = 1;

                cSumPrice += cPrice * oComb.oMember.get_cProp("BaseQuantity", 0) / cPriceUnit;
            }

            cSumPrice *= 10000; // Dem Standard-Mengenrunden einen 'Lift' mitgeben, wird beim Runden hinten wieder rausgehauen
            // The scaled-up sum is converted using the position's unit and product and then scaled
            // back, so the multiplication and division must stay together.
            Base.ProductUnits.ProductUnit.gbConvertToBaseUnit(oClientInfo, cSumPrice, oPos.oMember.get_sProp("Unit", ""), oPos.oMember.get_lProp("ProductID", 0), ref cSumPrice);
            cSumPrice /= 10000;

            // Rounded with the position's price decimals, or by currency when they are -1.
            lDecimals = oPos.oMember.get_lProp("PriceDecimals", 0);
            if (lDecimals == -1)
                cSumPrice = Main.Currencies.gcCurrRound(oClientInfo, cSumPrice, oOrder.oMember.get_sProp("CurrUnit", ""));
            else
                cSumPrice = DataTypeFunctions.gcRound(cSumPrice, lDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundDoubles);

            oPos.oMember.set_Prop("Price", cSumPrice);
            
            // The position's discount is reset unless NoPosDiscountResetOnCombRecalc is set.
            if (!Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "NoPosDiscountResetOnCombRecalc", false, 0, 0))            
                oPos.oMember.set_Prop("Discount", 0);  
            

            return true;
        }

        private static decimal mcGetCombPrice(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, SalesOrderPosComb oCombParent)
        {
            // Sums the children of a nested part by per-unit base quantity and price unit,
            // recursing through further nested parts. The nested part's own SalesPrice is not part
            // of the sum.
            decimal cPrice, cSumPrice = 0, cPriceUnit;

            foreach (SalesOrderPosComb oComb in oCombParent.Combinations)
            {
                if (oComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    cPrice = mcGetCombPrice(oClientInfo, oOrder, oPos, oComb);
                else
                    cPrice = oComb.oMember.get_cProp("SalesPrice", 0);

                cPriceUnit = DataMethods.gcGetDBValue(oClientInfo, "PriceUnit", "tdProducts", "ProductID=" + oComb.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (cPriceUnit == 0)
                    cPriceUnit = 1;

                cSumPrice += cPrice * oComb.oMember.get_cProp("BaseQuantity", 0) / cPriceUnit;
            }

            return cSumPrice;
        }

        public static bool gbSetDeliveryDate(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, DateTime dtDeliveryDate)
        {
            // An invalid date falls back to the order's delivery date. The tax key is then
            // refreshed, because it depends on the delivery date.
            if (!DataTypeFunctions.gbDate(dtDeliveryDate))
                dtDeliveryDate = oSalesOrder.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);

            oSalesPos.oMember.set_Prop("DeliveryDate", dtDeliveryDate);

            return gbRefreshPosTax(oClientInfo, oSalesOrder, oSalesPos);
        }

        /// <summary>
        /// Aktualisiert den Steuerschlüssel für die Position
        /// </summary>
        public static bool gbRefreshPosTax(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos)
        {
            int lProductID, lTaxGroup;

            lProductID = oSalesPos.oMember.get_lProp("ProductID", 0);

            // Positions without a product keep their tax key and report success.
            if (lProductID == 0)
                return true;

            // The tax group depends on product, order taxation, EU country, booking period and
            // division.
            lTaxGroup = Main.Tax.glGetTaxGroup(oClientInfo, true, lProductID, oSalesOrder.oMember.get_lProp("Taxation", 0), oSalesOrder.oMember.get_sProp("TaxEUCountry", ""), oSalesOrder.oMember.get_lProp("BookingPeriod", -1), oSalesOrder.oMember.get_lProp("DivisionNr", 0));

            DateTime dtDeliveryDate = oSalesPos.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);
            // The tax key is taken for the position's delivery date, or for the order's when the
            // position has no valid date.
            if (!DataTypeFunctions.gbDate(dtDeliveryDate))
                dtDeliveryDate = oSalesOrder.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);

            oSalesPos.oMember.set_Prop("TaxKey", Main.Tax.glGetTaxKey(oClientInfo, lTaxGroup, oSalesOrder.oMember.get_sProp("TaxEUCountry", ""), dtDeliveryDate));

            return true;
        }

        /// <summary>
        /// Löst Artikelkombination auf, ohne dass alle Positionen neu formatiert werden.
        /// </summary>
        public static bool gbResolveCombination(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lPos, bool bTempOrderPosIDs)
        {
            // Passes bKeepValuationPrice false, so new positions keep the cost price that
            // gbSetProduct determined instead of the part's.
            return gbResolveCombination(oClientInfo, oSalesOrder, oPos, lPos, bTempOrderPosIDs, false);
        }
        public static bool gbResolveCombination(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lPos, bool bTempOrderPosIDs, bool bKeepValuationPrice)
        {
            // New positions are inserted right after index lPos. The combination position then
            // gets PosDeleted -1, and its previous flag is stored in tmpPosResolveDeleted so it
            // can be restored.
            bool bResult = mbResolveCombinations(oClientInfo, oSalesOrder, oPos, oPos.Combinations, lPos, bTempOrderPosIDs, bKeepValuationPrice);
            oPos.oMember.set_Prop("tmpPosResolveDeleted", oPos.oMember.get_bProp("PosDeleted", false));
            oPos.oMember.set_Prop("PosDeleted", -1);
            return bResult;
        }

        /// <summary>
        /// Löst alle Artikelkombination auf, ohne dass alle Positionen neu formatiert werden.
        /// </summary>
        public static bool gbResolveCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bTempOrderPosIDs)
        {
            return gbResolveCombinations(oClientInfo, oSalesOrder, bTempOrderPosIDs, null, false);
        }

        public static bool gbResolveCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bTempOrderPosIDs, System.Collections.Generic.List<int> lstOrderPosIDs)
        {
            return gbResolveCombinations(oClientInfo, oSalesOrder, bTempOrderPosIDs, lstOrderPosIDs, false);
        }

        public static bool gbResolveCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder, bool bTempOrderPosIDs, System.Collections.Generic.List<int> lstOrderPosIDs, bool bKeepValuationPrice)
        {
            SalesOrderPos oSalesPos;
            bool bResult = true;
            int i;

            int iCount = oSalesOrder.Positions.lCount();

            int iStart = 0;
            bool bResolveAll = false;
            // A null list means every combination position is resolved.
            if (lstOrderPosIDs == null)
            {
                bResolveAll = true;
                lstOrderPosIDs = new System.Collections.Generic.List<int>();
            }

            // Iterates from the last position backwards, so positions inserted after index i do
            // not shift the positions still to be visited.
            for (i = iCount - 1, iStart = 0 ; i >= iStart ; i += -1)
            {
                oSalesPos = oSalesOrder.Positions[i];
                if (oSalesPos.oMember.get_lProp("CombinationsMark", 0) == 1 && (bResolveAll || lstOrderPosIDs.Contains(oSalesPos.oMember.get_lProp("OrderPosID", 0))))
                {
                    if (!gbResolveCombination(oClientInfo, oSalesOrder, oSalesPos, i, bTempOrderPosIDs, bKeepValuationPrice))
                    {
                        bResult = false;
                        // Stops at the first failure; positions resolved before it stay resolved.
                        break;
                    }
                }
            }
            return bResult;
        }

        private static bool mbResolveCombinations(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, Collection oCombinations, int lPos, bool bTempOrderPosIDs, bool bKeepValuationPrice)
        {
            decimal cUnitconversion;
            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("Order", oSalesOrder);
            oEvars.set_Prop("Pos", oPos);
            oEvars.set_Prop("Combinations", oCombinations);

            // The same event object is used for the before event, for each added position and for
            // the after event.
            Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "mbResolveCombinations", "", oEvars);

            foreach (SalesOrderPosComb oSalesPosComb in oCombinations)
            {
                // Nested parts are resolved down to their leaves; only parts that are not
                // combinations become positions.
                if (oSalesPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    if (!mbResolveCombinations(oClientInfo, oSalesOrder, oPos, oSalesPosComb.Combinations, lPos, bTempOrderPosIDs, bKeepValuationPrice))
                        return false;
                }
                else
                {
                    SalesOrderPos oSalesPosNew = new SalesOrderPos();
                    oSalesPosNew.gbNew(oClientInfo, PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
                    // The new position gets the part's product without pricing, so the price can
                    // be determined once its quantity is final.
                    gbSetProduct(oClientInfo, oSalesOrder, oSalesPosNew, oSalesPosComb.oMember.get_lProp("ProductID", 0), false);
                    // The part's unit is applied only when it differs from the unit chosen by
                    // gbSetProduct.
                    if (oSalesPosComb.oMember.get_sProp("Unit", "") != oSalesPosNew.oMember.get_sProp("Unit", ""))
                    {
                        gbSetProductUnit(oClientInfo, oSalesOrder, oSalesPosNew, oSalesPosComb.oMember.get_sProp("Unit", ""));
                    }

                    // The part's total quantity becomes the base quantity, and the position number
                    // is inherited from the combination position.
                    oSalesPosNew.oMember.set_Prop("BaseQuantity", oSalesPosComb.oMember.get_cProp("BaseQuantityS", 0));
                    oSalesPosNew.oMember.set_Prop("PosNumber", oPos.oMember.get_sProp("PosNumber", ""));
                    oSalesPosNew.oMember.set_Prop("WarehouseID", oSalesPosComb.oMember.get_lProp("WarehouseID", 0));

                    // Quantity is the base quantity expressed in the part's unit: BaseQuantityS 24
                    // with conversion 12 gives 2, and a conversion of 0 or 1 leaves it unchanged.
                    cUnitconversion = oSalesPosComb.oMember.get_cProp("UnitConversion", 0);
                    if (cUnitconversion == 0 || cUnitconversion == 1)
                        oSalesPosNew.oMember.set_Prop("Quantity", oSalesPosComb.oMember.get_cProp("BaseQuantityS", 0));
                    else
                        oSalesPosNew.oMember.set_Prop("Quantity", oSalesPosComb.oMember.get_cProp("BaseQuantityS", 0) / cUnitconversion);

                    // Temporary IDs combine the position ID and the part ID, e.g. 15-7, so the new
                    // positions can be traced to their source before saving.
                    if (bTempOrderPosIDs)
                        oSalesPosNew.oMember.set_Prop("OrderPosID", oPos.oMember.get_lProp("OrderPosID", 0).ToString() + "-" + oSalesPosComb.oMember.get_lProp("OrderPosCombID", 0).ToString());

                    // Setze Variante
                    if (oSalesPosComb.Variants.Count() > 0)
                    {
                        // Every part variant is copied with its quantities, and the position is
                        // flagged as having variants.
                        oSalesPosNew.oMember.set_Prop("HasVariants", true);

                        SalesOrderPosVar oSalesPosVar;
                        foreach (SalesOrderPosCombVar oVar in oSalesPosComb.Variants)
                        {
                            oSalesPosVar = new SalesOrderPosVar();

                            oSalesPosVar.oMember.set_Prop("VariantID", oVar.oMember.get_lProp("VariantID", 0));
                            oSalesPosVar.oMember.set_Prop("Quantity", oVar.oMember.get_cProp("Quantity", 0));
                            oSalesPosVar.oMember.set_Prop("BaseQuantity", oVar.oMember.get_cProp("BaseQuantity", 0));

                            oSalesPosNew.Variants.Add(oSalesPosVar, "", -1, -1);
                        }
                    }

                    // Prices are determined now that product, unit, quantity and variants are set.
                    gbRefreshProductPrice(oClientInfo, oSalesOrder, oSalesPosNew);

                    // With bKeepValuationPrice, the part's cost price replaces the one found by
                    // gbSetProduct.
                    if (bKeepValuationPrice)
                    {
                        oSalesPosNew.oMember.set_Prop("ValuationPrice", oSalesPosComb.oMember.get_cProp("ValuationPrice", 0));
                    }

                    // Handlers can set Skip to drop a position. Otherwise it is inserted after the
                    // last one added, which keeps the parts in their order.
                    oEvars.set_Prop("Skip", false);
                    oEvars.set_Prop("NewPos", oSalesPosNew);
                    Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "mbResolveCombinationsAddPos", "", oEvars);
                    if (!oEvars.get_bProp("Skip", false))
                    {
                        lPos += 1;
                        oSalesOrder.Positions.bAdd(oSalesPosNew, lPos);
                    }
                }
            }

            Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "SalesOrderPosMethods", "mbResolveCombinations", "", oEvars);

            return true;
        }

        /// <summary>
        /// Setzt für die Auftragsposition die Verkäuferinformationen
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <returns>Ergebnis</returns>
        public static bool gbSetCommissions(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            // Public entry point for the same assignment that gbSetProduct performs.
            return mbSetCommissions(oClientInfo, oSalesOrder, oPos);
        }

        internal static bool mbSetCommissions(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            SalesOrderPosComm oSalesPosComm;
            Recordset rsHlp;
            int lHlp;
            string sErrorMessage = "";

            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("SalesOrder", oSalesOrder);
            oEvars.set_Prop("SalesOrderPos", oPos);

            // A handler that sets Exit ends the method, and the result is true only when no error
            // message came back.
            Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPos", "SetCommissions", "", oEvars, ref sErrorMessage);

            if (oEvars.get_bProp("Exit", false))
                return sErrorMessage.bIsNullOrEmpty();

            // Customer and product must both be flagged GetsCommission; otherwise nothing is added
            // and the result is true.
            lHlp = DataMethods.glGetDBValue(oClientInfo, "GetsCommission", "tdCustomers", "CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lHlp == 0)
                return true;

            lHlp = DataMethods.glGetDBValue(oClientInfo, "GetsCommission", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lHlp == 0)
                return true;

            // Representatives assigned to the customer for the position's product group, or for
            // all groups ('*').
            rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "RepresentativeID", "tdCustomerRepresentatives", "CustomerID=" + oSalesOrder.oMember.get_lProp("CustomerID", 0).ToString() + " AND (ProductGroup='*' OR ProductGroup=" + DataTools.gsStr2Sql(oPos.oMember.get_sProp("ProductGroup", "")) + ")",
                "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Without such assignments the order header's representative is used, if there is one.
            if (rsHlp.EOF)
            {
                var lRepresentativeID = oSalesOrder.oMember.get_lProp("RepresentativeID", 0);

                // Vertreter aus dem Kopf
                if (lRepresentativeID != 0)
                {
                    oSalesPosComm = new SalesOrderPosComm();
                    oSalesPosComm.gbSetRepresentative(oClientInfo, oSalesOrder, oPos, lRepresentativeID);
                    oPos.Commissions.Add(oSalesPosComm, "", -1, -1);
                }
            }
            else
                while (!rsHlp.EOF)
                {
                    // Each representative found adds one commission entry. Existing entries are
                    // kept, so repeated calls add more.
                    oSalesPosComm = new SalesOrderPosComm();
                    oSalesPosComm.gbSetRepresentative(oClientInfo, oSalesOrder, oPos, rsHlp.get_Fields("RepresentativeID").lValue);
                    oPos.Commissions.Add(oSalesPosComm, "", -1, -1);

                    rsHlp.MoveNext();
                }

            rsHlp.Close();

            return true;
        }

        private static void mRefreshCombinationsText(ClientInfo oClientInfo, Collection colComb, string sLanguage, string sInternalLang)
        {
            // A null collection ends the recursion.
            if (colComb == null)
                return;

            int lProductID;
            Recordset rsHlp;
            // Read once for all parts on this level.
            bool bProductTextFallback = Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderRefreshProductTextFallback", false, 0, 0);

            foreach (SalesOrderPosComb oSalesPosComb in colComb)
            {
                lProductID = oSalesPosComb.oMember.get_lProp("ProductID", 0);
                //Prüfen ob die Sprache des Auftrags gegebenfalls auf die interne Sprache gesetzt werden soll.
                string sProductLang = sLanguage;
                // With the fallback set, a part that has no description in the order language uses
                // the internal language.
                if (bProductTextFallback)
                {
                    bool bLangExist = DataMethods.gbDBExists(oClientInfo, "ProductID", "tdProductDesc", $"ProductID={lProductID} AND Language={sLanguage.gs2Sql()}");
                    if (!bLangExist)
                        sProductLang = sInternalLang;
                }

                // The internal language reads master names, and other languages read
                // tdProductDesc, where a missing row keeps the current names. NULL names are never
                // copied.
                if (sProductLang == sInternalLang)
                {
                    rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2", "tdProducts", "ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name1").Value))
                        oSalesPosComb.oMember.set_Prop("Name1", rsHlp.get_Fields("Name1").sValue);
                    if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name2").Value))
                        oSalesPosComb.oMember.set_Prop("Name2", rsHlp.get_Fields("Name2").sValue);
                    rsHlp.Close();
                }
                else
                {
                    rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "Name1,Name2", "tdProductDesc", "ProductID=" + lProductID.ToString() + " AND Language=" + sLanguage.gs2Sql(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (!rsHlp.EOF)
                    {
                        if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name1").Value))
                            oSalesPosComb.oMember.set_Prop("Name1", rsHlp.get_Fields("Name1").sValue);
                        if (!DataTypeFunctions.IsDBNull(rsHlp.get_Fields("Name2").Value))
                            oSalesPosComb.oMember.set_Prop("Name2", rsHlp.get_Fields("Name2").sValue);
                    }
                    rsHlp.Close();
                }

                // Recurses into nested parts with the original language.
                if (oSalesPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mRefreshCombinationsText(oClientInfo, oSalesPosComb.Combinations, sLanguage, sInternalLang);
            }
        }

        /// <summary>
        /// Setzt für die Auftragsposition die Attribute des Artikels
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesPos">Auftragsposition</param>
        /// <returns>Ergebnis</returns>
        public static bool mbSetProductAttributes(ClientInfo oClientInfo, SalesOrderPos oSalesPos)
        {
            // Copies the values stored under entity 2000 for the position's product ID, NULL
            // values included.
            return gbTransferAttributes(oClientInfo, oSalesPos, 2000, oSalesPos.oMember.get_lProp("ProductID", 0), true);
        }

        /// <summary>
        /// Überträgt die Attribute eines Datensatzes in die Auftragsposition
        /// </summary>
        public static bool gbTransferAttributes(ClientInfo oClientInfo, SalesOrderPos oSalesPos, int lSrcEntityID, int lSrcRecordID, bool bWithNullValues)
        {
            Recordset rsAttrNames, rsAttrValues;
            string sFilter, sAttrName;

            // Builds a delimited list of the attribute names targeted at entity 3100; names A and
            // B give $;$A$;$B$;$ once closed below.
            sFilter = "";
            rsAttrNames = DataMethods.grsGetDBRecordset(oClientInfo, "AttributeName", "tdAttributeTargets", "AttributeEntity=3100", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsAttrNames.EOF)
            {
                sFilter += "$;$" + rsAttrNames.get_Item(0).sValue;
                rsAttrNames.MoveNext();
            }

            // Without any target attributes nothing is copied.
            if (sFilter.bIsNullOrEmpty())
                return true;

            // The closing delimiter lets each name be matched with delimiters on both sides, so a
            // column ColorCode does not match the name Color.
            sFilter += "$;$";

            sAttrName = "EntityID=" + lSrcEntityID.ToString() + " AND RecordID=" + lSrcRecordID.ToString();
            rsAttrValues = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", sAttrName, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A source record without attribute values leaves the position unchanged.
            if (rsAttrValues.EOF)
                return true;

            foreach (Field rsField in rsAttrValues.Fields)
            {
                // Only columns prefixed attr_ hold values, and the property name is the lower-case
                // rest of the column name.
                sAttrName = StringFunctions.LCase(rsField.Name);
                if (StringFunctions.Left(sAttrName, 5) == "attr_")
                {
                    sAttrName = StringFunctions.Mid(sAttrName, 6);
                    // NULL values are copied only when bWithNullValues is set; otherwise existing
                    // position values stay.
                    if (bWithNullValues || !DataTypeFunctions.IsDBNull(rsField.Value))
                    {
                        if (StringFunctions.InStr(-1, sFilter, "$;$" + sAttrName + "$;$", false) > 0)
                            oSalesPos.oMember.set_Prop("Attribute_" + sAttrName, rsField.Value);
                    }
                }
            }

            return true;
        }

        // Kombinationen zusammenzählen falls rekursiv
        private static bool mbRecalcCombinationsWeight(ClientInfo oClientInfo, SalesOrderPos oPos, SalesOrderPosComb oComb, Collection oCol, int lCalcMethod)
        {
            // Accumulates the parts' per-unit weight in kg for the parent given by oComb, or for
            // the position when oComb is null.
            decimal cSumWeightParent = 0;

            foreach (SalesOrderPosComb oPosComb in oCol)
            {
                // Nested parts get their own unit weight first. Method 1 uses their product
                // weight; other methods recurse, so their Weight becomes the kg sum of their
                // children.
                if (oPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    if (lCalcMethod == 1)
                    {
                        oPosComb.oMember.set_Prop("Weight", oPosComb.oMember.get_cProp("BaseProductWeight", 0));
                        oPosComb.oMember.set_Prop("WeightUnit", oPosComb.oMember.get_cProp("BaseProductWeightUnit", 0));
                    }
                    else
                        mbRecalcCombinationsWeight(oClientInfo, oPos, oPosComb, oPosComb.Combinations, lCalcMethod);
                }

                decimal cWeightS = 0;

                decimal cBaseQuantity = oPosComb.oMember.get_cProp("BaseQuantity", 0);

                if (oPosComb.oMember.get_bProp("HasVariants", false))
                {
                    decimal cVarWeight, cCumQuantity = 0;
                    decimal cVarBaseQuantity = 0;

                    foreach (SalesOrderPosCombVar oSalesPosVar in oPosComb.Variants)
                    {
                        // Variant quantities are divided by the position's base quantity to get a
                        // per-unit share comparable with the part's BaseQuantity.
                        cVarBaseQuantity = oSalesPosVar.oMember.get_cProp("BaseQuantity", 0);

                        // Umrechnung vorher sicherstellen
                        if (oPos.oMember.get_cProp("BaseQuantity", 0) != 0)
                            cVarBaseQuantity = cVarBaseQuantity / oPos.oMember.get_cProp("BaseQuantity", 0);

                        cCumQuantity += cVarBaseQuantity;

                        cVarWeight = oSalesPosVar.oMember.get_cProp("VariantWeight", 0);

                        if (cVarWeight == 0)
                            cVarWeight = oPosComb.oMember.get_cProp("BaseProductWeight", 0);

                        cWeightS += cVarWeight * cVarBaseQuantity;
                    }

                    // As for positions, zero variant quantities use weight times base quantity,
                    // and a shortfall is scaled up. The part's Weight then becomes the average
                    // weight per base unit.
                    if (cCumQuantity == 0)
                        cWeightS = oPosComb.oMember.get_cProp("Weight", 0) * cBaseQuantity;
                    else if (cCumQuantity < cBaseQuantity)
                        cWeightS = cWeightS * cBaseQuantity / cCumQuantity;

                    if (cBaseQuantity != 0)
                        oPosComb.oMember.set_Prop("Weight", cWeightS / cBaseQuantity);
                }
                else
                    cWeightS = oPosComb.oMember.get_cProp("Weight", 0) * cBaseQuantity;

                decimal cWeight = cWeightS;
                
                // WeightS is the part's total weight: its unit weight times its total quantity
                // BaseQuantityS.
                oPosComb.oMember.set_Prop("WeightS", oPosComb.oMember.get_cProp("Weight", 0) * oPosComb.oMember.get_cProp("BaseQuantityS", 0));                
                        
                // Per parent unit, each part adds its weight times BaseQuantity converted to kg.
                // Two parts of 0.5 kg and one of 0.3 kg give 1.3.
                cSumWeightParent += Base.ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, cWeight, oPosComb.oMember.get_sProp("WeightUnit", ""));
            }

            // The parent's weight is always stored in Kg.
            if (oComb == null)
            {
                oPos.oMember.set_Prop("WeightUnit", "Kg");
                oPos.oMember.set_Prop("Weight", cSumWeightParent);
            }
            else
            {
                oComb.oMember.set_Prop("WeightUnit", "Kg");
                oComb.oMember.set_Prop("Weight", cSumWeightParent);
            }

            // Method 2 adds the parent's own product weight converted to kg: 1.3 plus a parent
            // weight of 0.2 gives 1.5.
            if (lCalcMethod == 2)
            {
                // die Position muss selber auch noch einberechnet werden
                if (oComb == null)
                {
                    cSumWeightParent = Base.ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, oPos.oMember.get_cProp("BaseProductWeight", 0), oPos.oMember.get_sProp("BaseProductWeightUnit", ""));
                    oPos.oMember.set_Prop("WeightUnit", "Kg");
                    oPos.oMember.set_Prop("Weight", oPos.oMember.get_cProp("Weight", 0) + cSumWeightParent);
                }
                else
                {
                    cSumWeightParent = Base.ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, oComb.oMember.get_cProp("BaseProductWeight", 0), oComb.oMember.get_sProp("BaseProductWeightUnit", ""));
                    oComb.oMember.set_Prop("WeightUnit", "Kg");
                    oComb.oMember.set_Prop("Weight", oComb.oMember.get_cProp("Weight", 0) + cSumWeightParent);
                }
            }

            return true;
        }

        private static bool mbRefreshCombinationsWeight(ClientInfo oClientInfo, SalesOrderPos oPos, Collection oCol)
        {
            Recordset rsHlp;
            decimal cWeight;

            foreach (SalesOrderPosComb oPosComb in oCol)
            {
                // Reloads each part's weight from its product, with gross preferred, then its
                // variant weights, and then recurses into nested parts. An unknown product keeps
                // the current part weight.
                rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "WeightUnit,ProductWeight,ProductNetWeight", "tdProducts", "ProductID=" + oPosComb.oMember.get_lProp("ProductID", 0).ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsHlp.EOF)
                {
                    cWeight = rsHlp.get_Item(1).cValue;
                    if (cWeight == 0)
                        cWeight = rsHlp.get_Item(2).cValue;

                    oPosComb.oMember.set_Prop("WeightUnit", rsHlp.get_Item(0).sValue);
                    oPosComb.oMember.set_Prop("Weight", cWeight);
                    oPosComb.oMember.set_Prop("BaseProductWeightUnit", rsHlp.get_Item(0).sValue);
                    oPosComb.oMember.set_Prop("BaseProductWeight", cWeight);
                }

                if (oPosComb.oMember.get_bProp("HasVariants", false))
                {
                    foreach (SalesOrderPosCombVar oSalesPosVar in oPosComb.Variants)
                    {
                        cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (cWeight == 0)
                            cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantNetWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        oSalesPosVar.oMember.set_Prop("VariantWeight", cWeight);
                    }
                }

                if (oPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mbRefreshCombinationsWeight(oClientInfo, oPos, oPosComb.Combinations);
            }

            return true;
        }
        private static string msGetValuationPriceField(ClientInfo oClientInfo, int lValuationPriceType)
        {
            string sValuationPriceField;

            // Maps the numeric valuation type to a stock price column; 0 and any unlisted value
            // give ValuationPrice.
            sValuationPriceField = "ValuationPrice";
            switch (lValuationPriceType)
            {
                case 1:
                    sValuationPriceField = "MeanPurchasePrice";
                    break;
                case 2:
                    sValuationPriceField = "AverageStockPrice";
                    break;
                case 3:
                    sValuationPriceField = "LastPurchasePrice";
                    break;
                case 4:
                    sValuationPriceField = "AveragePurchasePrice";
                    break;
                case 5:
                    sValuationPriceField = "CalcPurchasePrice";
                    break;
                case 6:
                    sValuationPriceField = "LastManufacturingPrice";
                    break;
                case 7:
                    sValuationPriceField = "AverageManufacturingPrice";
                    break;
                case 8:
                    sValuationPriceField = "CalcPurchasePrice2";
                    break;
            }

            return sValuationPriceField;
        }

        private static string msGetValuationPriceField(ClientInfo oClientInfo, SalesOrder oSalesOrder)
        {
            string sValuationPriceField = "ValuationPrice";
            int iValuationPriceType;

            try
            {
                // The type is read from the order type through a cache. A missing entry yields 0
                // and thus ValuationPrice, and any exception also falls back to ValuationPrice.
                iValuationPriceType = DataMethods.glGetDBValueCache(oClientInfo, "ValuationPriceType", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0).ToString(), 0);
            }
            catch
            {
                return sValuationPriceField;
            }

            return msGetValuationPriceField(oClientInfo, iValuationPriceType);
        }

        /// <summary>
        /// Ermittelt den Liefertermin einer Position anhand der Wiederbeschaffungszeit bzw. des verfügbaren Bestands
        /// und der Versandzeit und trägt ihn in die Position ein.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oSalesOrder">Auftrag</param>
        /// <param name="oPos">Auftragsposition</param>
        /// <param name="bRefreshTax">Gibt an, ob der Steuerschlüssel aktualisiert werden soll</param>
        public static bool gbCalcProductDeliveryDate(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, bool bRefreshTax)
        {
            int lOutput;
            int lProcurementTime;
            DateTime dtDeliveryDate = DateTime.MinValue;
            // SalesAddProcurementTime selects the method. 0 does nothing, -1 adds the product's
            // procurement time to the booking date, and 2 uses stock and planning. Other values
            // start from no date, so the clamps below give the later of the order date and the
            // order delivery date.
            int lCalc = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesAddProcurementTime", 0, 0, 0);
            if (lCalc == 0)
                return true;

            // Only order types with StateOutput 1 get a calculated date.
            lOutput = DataMethods.glGetDBValue(oClientInfo, "StateOutput", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lOutput != 1)
                return true;

            lProcurementTime = DataMethods.glGetDBValue(oClientInfo, "ProcurementTime", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lCalc == -1)
            {
                dtDeliveryDate = oClientInfo.oClientProperties.dtBookingDate.AddDays(lProcurementTime);
            }
            else if (lCalc == 2)
                dtDeliveryDate = mdtGetCalcProductPosDeliveryDate(oClientInfo, oSalesOrder, oPos);

            // Shipment days of the order's shipment condition are added: procurement 10 plus
            // shipment 2 gives the booking date plus 12 days.
            dtDeliveryDate = dtDeliveryDate.AddDays(SalesOrderPosTools.glGetShipmentTimeSales(oClientInfo, oSalesOrder.oMember.get_sProp("ShipmentCondition", "")));

            // The result is never earlier than the order date or the order's delivery date.
            if (dtDeliveryDate < oSalesOrder.oMember.get_dtProp("OrderDate", DateTime.MinValue))
                dtDeliveryDate = oSalesOrder.oMember.get_dtProp("OrderDate", DateTime.MinValue);

            if (dtDeliveryDate < oSalesOrder.oMember.get_dtProp("DeliveryDate", DateTime.MinValue))
                dtDeliveryDate = oSalesOrder.oMember.get_dtProp("DeliveryDate", DateTime.MinValue);

            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("Order", oSalesOrder);
            oEvars.set_Prop("Pos", oPos);
            oEvars.set_Prop("DeliveryDate", dtDeliveryDate);

            // A before handler can replace the date before it is stored.
            Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "CalcProductDeliveryDate", "", oEvars);

            dtDeliveryDate = oEvars.get_dtProp("DeliveryDate", DateTime.MinValue);

            // Mehrwertsteuer und Lieferdatum eintragen
            if (bRefreshTax)
                gbSetDeliveryDate(oClientInfo, oSalesOrder, oPos, dtDeliveryDate);
            else
                oPos.oMember.set_Prop("DeliveryDate", dtDeliveryDate);

            return true;
        }

        /// <summary>
        /// Ermittelt das frühestmögliche Lieferdatum eines Artikels anhand von Bestand, Dispositionsplanung und Wiederbeschaffungszeit.
        /// </summary>
        private static DateTime mdtGetCalcProductDeliveryDate(ClientInfo oClientInfo, int lProductID, int lVariantID, decimal cBaseQuantity, int lOrderPosID)
        {
            int lProductType;
            bool  bCalc;
            // All dates start from the client's booking date.
            DateTime dtDeliveryDate = oClientInfo.oClientProperties.dtBookingDate;

            lProductType = DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Products whose type is not kept in stock are deliverable at the booking date.
            bCalc = DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + lProductType.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
            if (!bCalc)
                return dtDeliveryDate;

            DateTime dtMinDeliveryDate;
            int lProcurementTime;
            lProcurementTime = DataMethods.glGetDBValue(oClientInfo, "ProcurementTime", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            dtMinDeliveryDate = dtDeliveryDate.AddDays(lProcurementTime);

            // A product without a procurement time counts as deliverable immediately.
            if (lProcurementTime == 0)
                return dtDeliveryDate;

            int lDivisionNr;
            int lDivisionNr2;
            lDivisionNr = 0;
            lDivisionNr2 = 0;
            // DivisionNr limits the stock row and DivisionNr2 limits the planning rows; 0 means no
            // limit for planning and the division 0 stock row.
            if (Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesShowStockDivisionOnly", false, 0, 0))
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
            if (Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesShowAvailableDivisionOnly", false, 0, 0))
                lDivisionNr2 = oClientInfo.oClientProperties.lDivisionNr;

            DynamicObject oEvars = new DynamicObject();

            oEvars.set_Prop("OrderPosID", lOrderPosID);
            oEvars.set_Prop("ProductID", lProductID);
            oEvars.set_Prop("VariantID", lVariantID);
            oEvars.set_Prop("BaseQuantity", cBaseQuantity);
            oEvars.set_Prop("DivisionNr", lDivisionNr);
            oEvars.set_Prop("DivisionNr2", lDivisionNr2);

            Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderPosMethods", "GetCalcProductDeliveryDate", "", oEvars);

            // A handler that sets Return supplies the date itself; otherwise it can still change
            // both division filters.
            if (oEvars.get_bProp("Return", false))
                return oEvars.get_dtProp("DeliveryDate", DateTime.MinValue);

            lDivisionNr = oEvars.get_lProp("DivisionNr", 0);
            lDivisionNr2 = oEvars.get_lProp("DivisionNr2", 0);

            // Stock of the division row, reduced by the amount that gcGetWarehouseStockNoDispo
            // returns for product, variant and division.
            decimal cStock = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo WITH (NOLOCK)", "DivisionNr=" + lDivisionNr.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Disponierender Bestand
            cStock = cStock - Stock.StockMain.StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);

            // Planned positive quantities of other order positions that fall before the earliest
            // procurement date.
            string sWhere = "ProductID=" + lProductID.ToString();
            sWhere = sWhere.gsClauseAnd("Quantity>0 AND OrderPosID<>" + lOrderPosID.ToString());

            if (lVariantID != 0)
                sWhere = sWhere.gsClauseAnd("VariantID=" + lVariantID.ToString());
            if (lDivisionNr2 != 0)
                sWhere = sWhere.gsClauseAnd("DivisionNr=" + lDivisionNr2.ToString());

            sWhere = sWhere.gsClauseAnd("DeliveryDate<" + dtMinDeliveryDate.gs2Sql());
            decimal cReserve = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning WITH (NOLOCK)", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // If the stock minus these planned quantities still covers the requested base
            // quantity, the booking date is returned.
            if (cStock - cReserve >= cBaseQuantity)
                return dtDeliveryDate;

            FastRecordset rs;
            string sWhereDate;
            DateTime dtDelDate = DateTime.MinValue;
            sWhere = "ProductID=" + lProductID.ToString();
            if (lVariantID != 0)
                sWhere = sWhere.gsClauseAnd("VariantID=" + lVariantID.ToString());
            if (lDivisionNr2 != 0)
                sWhere = sWhere.gsClauseAnd("DivisionNr=" + lDivisionNr2.ToString());
            // With SalesCalcDeliveryDateOnlyConfirmed, unconfirmed planning rows of type 1 with a
            // non-positive quantity are ignored.
            if (Main.GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesCalcDeliveryDateOnlyConfirmed", false, 0, 0))
                sWhere = sWhere.gsClauseAnd("(PlanningType<>1 OR Quantity>0 OR IsConfirmed<>0)");
            sWhereDate = sWhere.gsClauseAnd("DeliveryDate<" + dtMinDeliveryDate.gs2Sql());
            // Planning dates before the procurement date, latest first.
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "DeliveryDate", "tdProductPlanning", sWhereDate, "DeliveryDate", "DeliveryDate DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Each date becomes the candidate while the stock minus all planned quantities up to
            // that date covers the need, and the walk stops at the first date that does not. With
            // stock 8, need 5 and cumulative quantities 2 up to day 9 and 4 up to day 6, day 9 is
            // kept and day 6 stops the walk.
            while (!rs.EOF)
            {
                sWhereDate = sWhere.gsClauseAnd("DeliveryDate<=" + rs[0].dtValue.gs2Sql());
                cReserve = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)", "tdProductPlanning WITH (NOLOCK)", sWhereDate, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (cStock - cReserve >= cBaseQuantity)
                {
                    dtDelDate = rs[0].dtValue;
                }
                else
                {
                    break;
                }
                rs.MoveNext();
            }

            // A found date gets SalesCalcDeliveryDateAddDays added; without one, the earliest
            // procurement date is returned.
            if (DataTypeFunctions.gbDate(dtDelDate))
            {
                lProcurementTime = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesCalcDeliveryDateAddDays", 0, 0, 0);
                if (lProcurementTime != 0)
                    dtDelDate = dtDelDate.AddDays(lProcurementTime);

                return dtDelDate;
            }
            else
                return dtMinDeliveryDate;
        }

        internal static DateTime mdtGetCalcProductPosDeliveryDate(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos)
        {
            // Positions with parts take the latest date over all parts.
            if (oPos.Combinations.Count() > 0)
                return mdtGetCalcProductPosCombDeliveryDate(oClientInfo, oSalesOrder, oPos, oPos.Combinations);

            int lVariantID = 0, lVariantID2;
            // A main variant is used only when all variants share it. Variants of main variants 3
            // and 3 give 3, while 3 and 4 give 0, meaning the product level.
            foreach (SalesOrderPosVar oVar in oPos.Variants)
            {
                lVariantID2 = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, oPos.oMember.get_lProp("ProductID", 0), oVar.oMember.get_lProp("VariantID", 0));
                if (lVariantID == 0)
                    lVariantID = lVariantID2;

                if (lVariantID != lVariantID2)
                {
                    lVariantID = 0;
                    break;
                }
            }

            // The position's own planning rows are excluded through its OrderPosID.
            DateTime dtDeliveryDate = mdtGetCalcProductDeliveryDate(oClientInfo, oPos.oMember.get_lProp("ProductID", 0), lVariantID, oPos.oMember.get_cProp("BaseQuantity", 0), oPos.oMember.get_lProp("OrderPosID", 0));
            return dtDeliveryDate;
        }

        private static DateTime mdtGetCalcProductPosCombDeliveryDate(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, Collection oCombinations)
        {
            // Starts at the booking date and keeps the latest date of any part. Parts with
            // children recurse, and leaves are checked with their total quantity BaseQuantityS.
            DateTime dtDateNewMax = oClientInfo.oClientProperties.dtBookingDate;

            foreach (SalesOrderPosComb oComb in oCombinations)
            {
                DateTime dtDateNew;

                if (oComb.Combinations.Count() > 0)
                    dtDateNew = mdtGetCalcProductPosCombDeliveryDate(oClientInfo, oSalesOrder, oPos, oComb.Combinations);
                else
                {
                    int lVariantID = 0, lVariantID2;
                    foreach (SalesOrderPosCombVar oVar in oComb.Variants)
                    {
                        lVariantID2 = SalesOrderPosVarTools.glGetMainVariantID(oClientInfo, oComb.oMember.get_lProp("ProductID", 0), oVar.oMember.get_lProp("VariantID", 0));
                        if (lVariantID == 0)
                            lVariantID = lVariantID2;

                        if (lVariantID != lVariantID2)
                        {
                            lVariantID = 0;
                            break;
                        }
                    }

                    dtDateNew = mdtGetCalcProductDeliveryDate(oClientInfo, oComb.oMember.get_lProp("ProductID", 0), lVariantID, oComb.oMember.get_cProp("BaseQuantityS", 0), oPos.oMember.get_lProp("OrderPosID", 0));
                }

                if (dtDateNew > dtDateNewMax)
                    dtDateNewMax = dtDateNew;
            }

            return dtDateNewMax;
        }

        /// <summary>
        /// Aktualisiert die Artikelinformationen einer Position aus dem Artikelstamm.
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        /// <returns>Ergebnis</returns> 
        public static bool gbRefreshProductDetails(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            int lProductID = 0;

            // Product columns refreshed on the position without touching names, units, quantities
            // or prices.
            string[] saFieldsCopy = new string[]
            {"ManufacturerNumber", "Taxation", "CostCenter", "CostObjective", "RevenueCode", "SalesAccountID", "GetsCommission", "GetsDiscount", "NotCashDiscountable", "QuantityFormula", "SalesBundleQuantity", "ProductGroup"};

            lProductID = oPos.oMember.get_lProp("ProductID", 0);
            // Positions without a product, or whose product no longer exists, are left unchanged.
            if (lProductID == 0)
                return true;

            Recordset rsData = DataMethods.grsGetDBRecordset(oClientInfo, String.Join(",", saFieldsCopy), "tdProducts", "ProductID=" + lProductID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rsData.EOF)
                return true;

            // Values are copied with their database type, except NotCashDiscountable, which is
            // normalised as in gbSetProduct.
            foreach (Field oField in rsData.Fields)
            {
                switch (oField.Name)
                {
                    case "NotCashDiscountable":
                        if (oField.lValue == -1 || oField.lValue == 2)
                        {
                            oPos.oMember.set_Prop(oField.Name, -1);
                        }
                        else
                        {
                            oPos.oMember.set_Prop(oField.Name, 0);
                        }
                        break;

                    default:
                        oPos.oMember.set_Prop(oField.Name, oField.Value);
                        break;
                }
            }

            // Project cost settings run last, so they can replace the product's cost center and
            // cost objective.
            gbSetProjectPosData(oClientInfo, oOrder, oPos);

            return true;
        }


        /// <summary>
        /// Ermittelt die Attribute eines Artikels
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oOrder">Auftrag</param>
        /// <param name="oPos">Position</param>
        public static bool gbRefreshProductAttributes(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            // Attribute values stored under entity 2000 for the position's product; a product
            // without values changes nothing.
            Recordset rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAttributeValues", "EntityID=2000 AND RecordID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rsData.EOF)
                return true;

            foreach (Field rsField in rsData.Fields)
            {
                // Each attr_ column is copied, NULL included, when an attribute target with that
                // name exists for entity 3100. The property keeps the column's case after the
                // prefix, and each column costs one query.
                if (!rsField.Name.ToLower().StartsWith("attr_"))
                    continue;
                string AttributeName = rsField.Name.Substring(5);
                if (!DataMethods.gbDBExists(oClientInfo, "*", "tdAttributeTargets", "AttributeName=" + AttributeName.gs2Sql() + " AND AttributeEntity=3100"))
                {
                    continue;
                }
                oPos.oMember.set_Prop("Attribute_" + AttributeName, rsField.Value);
            }

            return true;
        }

        /// <summary>
        /// Texte am Ende des Positionstexts anfügen
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oOrder">Objekt Order</param>
        /// <param name="oPos">Objekt Position</param>
        /// <param name="sTextIDs">Semikolonseparierte Liste der Text-IDs</param>
        public static bool gbAddOrderPosTexts(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos, string sTextIDs)
        {
            // Texts are appended in the order of the semicolon-separated IDs.
            string[] saTextIDs = StringFunctions.Split(sTextIDs, ";");
            string sPosText = oPos.oMember.get_sProp("PosText", "");
            foreach (string sTextID in saTextIDs)
            {
                int iTextID = DataTypeFunctions.glCInt(sTextID);
                // Entries that convert to 0, such as empty ones, are skipped.
                if (iTextID == 0) continue;
                string sText = DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderPosTexts", "TextID=" + iTextID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Each text is wrapped in a div unless it already starts with one, compared in
                // lower case. An ID with no text therefore appends an empty div.
                if (StringFunctions.LCase(StringFunctions.Left(sText, 5)) != "<div>")
                    sText = "<div>" + sText + "</div>";

                sPosText += sText;
            }

            oPos.oMember.set_Prop("PosText", sPosText);

            return true;
        }

        /// <summary>
        /// Auftrags-Positionsdaten vom Projektinformation füllen
        /// </summary>
        /// <param name="oClientInfo">ClientInfo</param>
        /// <param name="oOrder">Auftragsobjekt</param>
        /// <param name="oPos">Positionsobjekt</param>
        public static bool gbSetProjectPosData(ClientInfo oClientInfo, SalesOrder oOrder, SalesOrderPos oPos)
        {
            int lProjectID = oOrder.oMember.get_lProp("ProjectID", 0);

            // Without a project nothing changes.
            if (lProjectID == 0)
                return true;

            // Only the settings 2 and 3 write the project's cost center, and a project cost center
            // of 0 keeps the position's value.
            int lFlag = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Projects_CostCenterSalesOrders", 0, 0, 0);
            if (lFlag > 0)
            {
                int lCenter = DataMethods.glGetDBValue(oClientInfo, "CostCenter", "tdProjects", "ProjectID=" + lProjectID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lCenter != 0)
                {
                    if (lFlag == 2 || lFlag == 3)
                    {
                        oPos.oMember.set_Prop("CostCenter", lCenter);
                    }
                }
            }

            // The same rule applies to the cost objective.
            lFlag = Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Projects_CostObjectiveSalesOrders", 0, 0, 0);
            if (lFlag > 0)
            {
                int lObjective = DataMethods.glGetDBValue(oClientInfo, "CostObjective", "tdProjects", "ProjectID=" + lProjectID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lObjective != 0)
                {
                    if (lFlag == 2 || lFlag == 3)
                    {
                        oPos.oMember.set_Prop("CostObjective", lObjective);
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Ermittelt die Nettogewicht eines Artikels
        /// </summary>
        public static bool gbReadPosNetWeight(ClientInfo oClientInfo, SalesOrderPos oPos)
        {
            decimal cWeight;

            Recordset rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "WeightUnit,ProductWeight,ProductNetWeight", "tdProducts", "ProductID=" + oPos.oMember.get_lProp("ProductID", 0).ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsHlp.EOF)
            {
                // Net weight is preferred here, with gross weight as fallback, the reverse of
                // gbRefreshPosWeight. The values go into separate net properties, so gross weights
                // stay untouched.
                cWeight = rsHlp.get_Item(2).cValue;
                if (cWeight == 0)
                    cWeight = rsHlp.get_Item(1).cValue;

                oPos.oMember.set_Prop("NetWeightUnit", rsHlp.get_Item(0).sValue);
                oPos.oMember.set_Prop("NetWeight", cWeight);
                oPos.oMember.set_Prop("BaseProductNetWeightUnit", rsHlp.get_Item(0).sValue);
                oPos.oMember.set_Prop("BaseProductNetWeight", cWeight);
            }

            // Variant and part net weights are read even when the product is unknown.
            gbReadPosVariantsNetWeight(oClientInfo, oPos);

            return true;
        }

        /// <summary>
        /// Ermittelt die Nettogewicht einer Var auftragsposition 
        /// </summary> 
        public static bool gbReadPosVariantsNetWeight(ClientInfo oClientInfo, SalesOrderPos oPos)
        {
            // Variant net weight with gross fallback, read only when the position is flagged as
            // having variants.
            if (oPos.oMember.get_bProp("HasVariants", false))
            {
                decimal cWeight;
                foreach (SalesOrderPosVar oSalesPosVar in oPos.Variants)
                {
                    cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantNetWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (cWeight == 0)
                        cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    oSalesPosVar.oMember.set_Prop("VariantNetWeight", cWeight);
                }
            }

            if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
                mReadCombinationsNetWeight(oClientInfo, oPos, oPos.Combinations);

            return true;
        }

        private static bool mReadCombinationsNetWeight(ClientInfo oClientInfo, SalesOrderPos oPos, Collection oCol)
        {
            Recordset rsHlp;
            decimal cWeight;

            foreach (SalesOrderPosComb oPosComb in oCol)
            {
                // For each part: net weight with gross fallback, then variant net weights, then
                // nested parts.
                rsHlp = DataMethods.grsGetDBRecordset(oClientInfo, "WeightUnit,ProductWeight,ProductNetWeight", "tdProducts", "ProductID=" + oPosComb.oMember.get_lProp("ProductID", 0).ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (!rsHlp.EOF)
                {
                    cWeight = rsHlp.get_Item(2).cValue;
                    if (cWeight == 0)
                        cWeight = rsHlp.get_Item(1).cValue;

                    oPosComb.oMember.set_Prop("NetWeightUnit", rsHlp.get_Item(0).sValue);
                    oPosComb.oMember.set_Prop("NetWeight", cWeight);
                    oPosComb.oMember.set_Prop("BaseProductNetWeightUnit", rsHlp.get_Item(0).sValue);
                    oPosComb.oMember.set_Prop("BaseProductNetWeight", cWeight);
                }

                if (oPosComb.oMember.get_bProp("HasVariants", false))
                {
                    foreach (SalesOrderPosCombVar oSalesPosVar in oPosComb.Variants)
                    {
                        cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantNetWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (cWeight == 0)
                            cWeight = DataMethods.gcGetDBValuePQ(oClientInfo, "VariantWeight", "tdProductVariants", "VariantID=@VariantID", new QueryParams("VariantID", oSalesPosVar.oMember.get_lProp("VariantID", 0)), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                        oSalesPosVar.oMember.set_Prop("VariantNetWeight", cWeight);
                    }
                }

                if (oPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                    mReadCombinationsNetWeight(oClientInfo, oPos, oPosComb.Combinations);
            }

            return true;
        }


        /// <summary>
        /// Summiert das Nettogewicht einer Auftragsposition inkl. Varianten, Kombinationen und Kombinationsvarianten.
        /// </summary>
        public static bool gbRecalcPosNetWeight(ClientInfo oClientInfo, SalesOrderPos oPos)
        {
            // Mirrors gbRecalcPosWeight for net weights, with the same calculation methods and
            // scaling, but raises no event.
            if (oPos.oMember.get_lProp("CombinationsMark", 0) == 1)
            {
                int lWeightCalcMethod = DataTypeFunctions.glCInt(Main.GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "SalesOrders_CalcCombinationsWeight", "0"));
                if (lWeightCalcMethod == 1)
                {
                    oPos.oMember.set_Prop("NetWeight", oPos.oMember.get_cProp("BaseProductNetWeight", 0));
                    oPos.oMember.set_Prop("NetWeightUnit", oPos.oMember.get_sProp("BaseProductNetWeightUnit", ""));
                }
                else
                    mbRecalcCombinationsNetWeight(oClientInfo, oPos, null, oPos.Combinations, lWeightCalcMethod);
            }

            decimal cNetWeightS = 0;

            decimal cBaseQuantity = oPos.oMember.get_cProp("BaseQuantity", 0);

            if (oPos.oMember.get_bProp("HasVariants", false))
            {
                decimal cVarWeight, cCumQuantity = 0;
                decimal cVarBaseQuantity = 0;

                foreach (SalesOrderPosVar oSalesPosVar in oPos.Variants)
                {
                    cVarBaseQuantity = oSalesPosVar.oMember.get_cProp("BaseQuantity", 0);
                    cCumQuantity += cVarBaseQuantity;
                    cVarWeight = oSalesPosVar.oMember.get_cProp("VariantNetWeight", 0);

                    if (cVarWeight == 0)
                        cVarWeight = oPos.oMember.get_cProp("NetWeight", 0);

                    cNetWeightS += cVarWeight * cVarBaseQuantity;
                }

                // Zero variant quantities use the unit net weight times the base quantity, and a
                // shortfall is scaled up to the position's base quantity.
                if (cCumQuantity == 0)
                    cNetWeightS = oPos.oMember.get_cProp("NetWeight", 0) * oPos.oMember.get_cProp("BaseQuantity", 0);
                else if (cCumQuantity < cBaseQuantity)
                    cNetWeightS = cNetWeightS * cBaseQuantity / cCumQuantity;
            }
            else
                cNetWeightS = oPos.oMember.get_cProp("NetWeight", 0) * cBaseQuantity;

            // NetWeightS is in the position's NetWeightUnit.
            oPos.oMember.set_Prop("NetWeightS", cNetWeightS);

            return true;
        }

        // Kombinationen zusammenzählen falls rekursiv
        private static bool mbRecalcCombinationsNetWeight(ClientInfo oClientInfo, SalesOrderPos oPos, SalesOrderPosComb oComb, Collection oCol, int lCalcMethod)
        {
            // Net-weight twin of mbRecalcCombinationsWeight. The parts' per-unit net weights,
            // converted to kg, are summed into the parent, and method 2 adds the parent's own net
            // weight.
            decimal cSumWeightParent = 0;

            foreach (SalesOrderPosComb oPosComb in oCol)
            {
                if (oPosComb.oMember.get_lProp("CombinationsMark", 0) == 1)
                {
                    if (lCalcMethod == 1)
                    {
                        oPosComb.oMember.set_Prop("NetWeight", oPosComb.oMember.get_cProp("BaseProductNetWeight", 0));
                        oPosComb.oMember.set_Prop("NetWeightUnit", oPosComb.oMember.get_cProp("BaseProductNetWeightUnit", 0));
                    }
                    else
                        mbRecalcCombinationsNetWeight(oClientInfo, oPos, oPosComb, oPosComb.Combinations, lCalcMethod);
                }

                decimal cWeightS = 0;

                decimal cBaseQuantity = oPosComb.oMember.get_cProp("BaseQuantity", 0);

                if (oPosComb.oMember.get_bProp("HasVariants", false))
                {
                    decimal cVarWeight, cCumQuantity = 0;
                    decimal cVarBaseQuantity = 0;

                    foreach (SalesOrderPosCombVar oSalesPosVar in oPosComb.Variants)
                    {
                        cVarBaseQuantity = oSalesPosVar.oMember.get_cProp("BaseQuantity", 0);

                        // Umrechnung vorher sicherstellen
                        if (oPos.oMember.get_cProp("BaseQuantity", 0) != 0)
                            cVarBaseQuantity = cVarBaseQuantity / oPos.oMember.get_cProp("BaseQuantity", 0);

                        cCumQuantity += cVarBaseQuantity;

                        cVarWeight = oSalesPosVar.oMember.get_cProp("VariantNetWeight", 0);

                        if (cVarWeight == 0)
                            cVarWeight = oPosComb.oMember.get_cProp("BaseProductNetWeight", 0);

                        cWeightS += cVarWeight * cVarBaseQuantity;
                    }

                    if (cCumQuantity == 0)
                        cWeightS = oPosComb.oMember.get_cProp("NetWeight", 0) * cBaseQuantity;
                    else if (cCumQuantity < cBaseQuantity)
                        cWeightS = cWeightS * cBaseQuantity / cCumQuantity;

                    if (cBaseQuantity != 0)
                        oPosComb.oMember.set_Prop("NetWeight", cWeightS / cBaseQuantity);
                }
                else
                    cWeightS = oPosComb.oMember.get_cProp("NetWeight", 0) * cBaseQuantity;

                decimal cWeight = cWeightS;

                // NetWeightS is the part's total net weight: unit net weight times BaseQuantityS.
                oPosComb.oMember.set_Prop("NetWeightS", oPosComb.oMember.get_cProp("NetWeight", 0) * oPosComb.oMember.get_cProp("BaseQuantityS", 0));

                cSumWeightParent += Base.ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, cWeight, oPosComb.oMember.get_sProp("NetWeightUnit", ""));
            }

            if (oComb == null)
            {
                oPos.oMember.set_Prop("NetWeightUnit", "Kg");
                oPos.oMember.set_Prop("NetWeight", cSumWeightParent);
            }
            else
            {
                oComb.oMember.set_Prop("NetWeightUnit", "Kg");
                oComb.oMember.set_Prop("NetWeight", cSumWeightParent);
            }

            if (lCalcMethod == 2)
            {
                // die Position muss selber auch noch einberechnet werden
                if (oComb == null)
                {
                    cSumWeightParent = Base.ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, oPos.oMember.get_cProp("BaseProductNetWeight", 0), oPos.oMember.get_sProp("BaseProductNetWeightUnit", ""));
                    oPos.oMember.set_Prop("NetWeightUnit", "Kg");
                    oPos.oMember.set_Prop("NetWeight", oPos.oMember.get_cProp("NetWeight", 0) + cSumWeightParent);
                }
                else
                {
                    cSumWeightParent = Base.ProductUnits.WeightUnits.gcConvertToKg(oClientInfo, oComb.oMember.get_cProp("BaseProductNetWeight", 0), oComb.oMember.get_sProp("BaseProductNetWeightUnit", ""));
                    oComb.oMember.set_Prop("NetWeightUnit", "Kg");
                    oComb.oMember.set_Prop("NetWeight", oComb.oMember.get_cProp("NetWeight", 0) + cSumWeightParent);
                }
            }

            return true;
        }
    }
}
