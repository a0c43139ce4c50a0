/*
 * Answers stock questions about a product from database tables: its main warehouse, whether it has
 * variant or serial-number dimensions, summed warehouse quantities under several filters, and the
 * stock available after planned movements. Every method is static and takes a ClientInfo that
 * carries the connection, division and settings into each DataMethods call, and no state is kept
 * between calls. Queries are built as SQL fragments (select list, table and join text, where
 * clause) and handed to DataMethods, which returns single values or recordsets.
 * gcGetProductAvailableStock sits at the top of the chain: it sums tdProductPlanning, then calls
 * gcGetProductStock, and both use gcGetWarehouseStockNoDispo to adjust for stock in warehouses
 * outside dispo. Overloads fill omitted arguments with 0, -1, false or a null date and forward to
 * the fullest version.
 */
#pragma warning disable 1591
using System;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Stock.StockMovement;
using dorrador.BusinessTasks.Stock.StockReservation;
using dorrador.BusinessTasks.Stock.StockLock;
using dorrador.BusinessTasks.Stock.StockMain;

namespace dorrador.BusinessTasks.Stock.StockMain
{
    /// <summary>
    /// Holds only static methods, so nothing needs to be created or initialised before calling
    /// them.
    /// </summary>
    public class StockProductInfo
    {
        /// <summary>
        /// Uses variant 0, which is the product-level main warehouse row.
        /// </summary>
        public static int glGetMainWarehouseID(ClientInfo oClientInfo, int lProductID)
        {
            return glGetMainWarehouseID(oClientInfo, lProductID, 0);
        }

        /// <summary>
        /// Returns the MainWarehouse stored in tdProductStockInfo for the product and variant, or 0
        /// when none is found. The division part of the key depends on the product: when
        /// tdProducts.DivisionDependency is set, the current client's division is used, otherwise
        /// division 0.
        /// </summary>
        public static int glGetMainWarehouseID(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            bool bDivDependency;
            int lWarehouseID;
            string sWhere;
            sWhere = "ProductID=" + lProductID.ToString();
            // Read with default false, so a missing product row is treated as not division
            // dependent and looks up division 0.
            bDivDependency = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", sWhere, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The variant condition is added only after the DivisionDependency lookup, because
            // only the tdProductStockInfo query needs it.
            sWhere = sWhere.gsClauseAnd("VariantID=" + lVariantID.ToString());
            if (bDivDependency)
                sWhere = sWhere.gsClauseAnd("DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            else
                sWhere = sWhere.gsClauseAnd("DivisionNr=0");
            lWarehouseID = DataMethods.glGetDBValue(oClientInfo, "MainWarehouse", "tdProductStockInfo", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Falls back to the product-level row when a variant has no main warehouse of its own.
            // Example: product 12, variant 3 returns 0, so the call repeats with variant 0 and
            // returns that row's warehouse. The recursion stops after one step because the retry
            // passes variant 0, which fails the lVariantID != 0 test.
            if (lWarehouseID == 0 && lVariantID != 0)
                lWarehouseID = glGetMainWarehouseID(oClientInfo, lProductID, 0);

            return lWarehouseID;
        }

        /// <summary>
        /// Reports through the ref flags whether the product has any variant dimensions and any
        /// serial-number dimensions, counted in one query against tdProducts. Returns false when no
        /// tdProducts row matches, and then leaves both flags as the caller set them.
        /// </summary>
        public static bool gbGetVariantInfo(ClientInfo oClientInfo, int lProductID, ref bool bHasVariants, ref bool bHasSerialNumbers)
        {
            Recordset rsDimensions;

            // Two correlated counts over product dimensions joined to their dimension types:
            // IsSerialNumber=0 counts plain variant dimensions and IsSerialNumber=-1 counts
            // serial-number dimensions. The outer query on tdProducts is filtered by ProductID,
            // which is what the EOF test relies on to detect a missing product.
            rsDimensions = DataMethods.grsGetDBRecordset(oClientInfo, " HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                                      "   AND ProductID=" + lProductID.ToString() + 
                                                                      "   AND IsSerialNumber=0), " + // Keine Seriennummer
                                                                      " HasSerialNumbers = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +  
                                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                                      "   AND ProductID=" + lProductID.ToString() +
                                                                      "   AND IsSerialNumber=-1)", 
                                                                      "tdProducts",
                                                                      "ProductID=" + lProductID.ToString(),
                                                                      "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rsDimensions.EOF)
                return false;
            else
            {
                // A NULL count is read as false, and any count above zero sets the flag. For
                // example, two serial-number dimensions give bHasSerialNumbers = true.
                if (DataTypeFunctions.IsDBNull(rsDimensions.get_Fields("HasVariants").Value))
                    bHasVariants = false;
                else
                    bHasVariants = (rsDimensions.get_Fields("HasVariants").lValue > 0);

                if (DataTypeFunctions.IsDBNull(rsDimensions.get_Fields("HasSerialNumbers").Value))
                    bHasSerialNumbers = false;
                else
                    bHasSerialNumbers = (rsDimensions.get_Fields("HasSerialNumbers").lValue > 0);

                return true;
            }
        }

        /// <summary>
        /// Like gbGetVariantInfo, but counts only dimensions whose Mandetory column is -1 and sets
        /// bHasVariants when at least one exists. Returns false and leaves the flag unchanged when
        /// the product row is missing.
        /// </summary>
        public static bool gbGetMainVariantInfo(ClientInfo oClientInfo, int lProductID, ref bool bHasVariants)
        {
            Recordset rsDimensions;

            rsDimensions = DataMethods.grsGetDBRecordset(oClientInfo, " HasVariants = (Select count(*) from tdProductDimensions, tdDimensions, tdDimensionTypes " +
                                                                      " Where tdProductDimensions.DimensionID = tdDimensions.DimensionID " +
                                                                      "   AND tdDimensions.DimensionType = tdDimensionTypes.DimensionTypeID " +
                                                                      "   AND ProductID=" + lProductID.ToString() +
                                                                      "   AND Mandetory=-1)",
                                                                      "tdProducts",
                                                                      "ProductID=" + lProductID.ToString(),
                                                                      "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rsDimensions.EOF)
                return false;
            else
            {
                bHasVariants = (rsDimensions.get_Fields("HasVariants").lValue > 0);
                return true;
            }
        }

        /// <summary>
        /// Berechnet den Bestand einer Produktbestandsinformation
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static string gsProductBalance(ClientInfo oClientInfo)
        {
            // With product 0, the balance covers every warehouse row of every product.
            return gsProductBalance(oClientInfo, 0);
        }

        public static string gsProductBalance(ClientInfo oClientInfo, int lProductID)
        {
            return gsProductBalance(oClientInfo, lProductID, 0);
        }

        public static string gsProductBalance(ClientInfo oClientInfo, int lProductID, int lWarehouseID)
        {
            return gsProductBalance(oClientInfo, lProductID, lWarehouseID, 0);
        }

        /// <summary>
        /// Returns the summed WarehouseQuantity as a string. tdStockMain is joined only when a
        /// product is given, since the product condition needs it; a warehouse filter on its own is
        /// applied to tdStockWarehouses directly. With both IDs 0, the where clause stays empty and
        /// the sum runs over all warehouse rows.
        /// </summary>
        public static string gsProductBalance(ClientInfo oClientInfo, int lProductID, int lWarehouseID, int lDiv)
        {
            string sTable = "";
            string sWhere = "";

            try
            {
                sTable = sTable +  " tdStockWarehouses WITH (NOLOCK)  ";

                if (lProductID != 0)
                {
                    sTable = sTable + " INNER JOIN tdStockMain WITH (NOLOCK) " +
                                      " ON tdStockWarehouses.StockMainID = tdStockMain.StockMainID";
                    sWhere = sWhere + " ProductID=" + lProductID.ToString();
                } 

                if (lWarehouseID != 0)
                {
                    // The AND is inserted only when a product condition already exists, so a
                    // warehouse-only filter starts without a leading AND.
                    if (sWhere.bIsNotNullOrEmpty()) sWhere = sWhere + " AND ";
                    sWhere = sWhere + " WarehouseID=" + lWarehouseID.ToString();
                }

                // The query is passed a default of 0, and the value it returns is converted to a
                // string for the caller.
                return DataTypeFunctions.gsCStr(DataMethods.gcGetDBValue(oClientInfo, "sum(WarehouseQuantity) as SumQuantity", sTable, sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData));
            }
            catch (Exception e)
            {
                // Any exception during building or querying is logged with its message and
                // answered with "0" rather than rethrown, so callers see the same value as for
                // zero stock.
                oClientInfo.LogSysEvent("Fehler in gcProductBalance" + StringFunctions.vbCrLf() + e.Message);
                return "0";
            }
        }

        /// <summary>
        /// Berechnet den Bestand einer Produktbestandsinformation
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static decimal gcGetWarehouseStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lWarehouseID)
        {
            return gcGetWarehouseStock(oClientInfo, lProductID, lVariantID, lWarehouseID, 0);
        }

        /// <summary>
        /// lMovementID is passed only to StockFunctions.gbWithSubWarehouses, which decides whether
        /// sub-warehouses count.
        /// </summary>
        public static decimal gcGetWarehouseStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lWarehouseID, int lMovementID)
        {
            return gcGetWarehouseStock(oClientInfo, lProductID, lVariantID, lWarehouseID, lMovementID, false);
        }

        /// <summary>
        /// Sums WarehouseQuantity from tdStockWarehouses for one product. The sum can be limited to
        /// a warehouse, with or without its sub-warehouses, and to a variant, with or without its
        /// sub-variants. lWarehouseID 0 means all warehouses and lVariantID 0 means all variants.
        /// </summary>
        public static decimal gcGetWarehouseStock(ClientInfo oClientInfo, int lProductID, int lVariantID, int lWarehouseID, int lMovementID, bool bWithSubVariants)
        {
            Recordset rsStockWarehouse;
            string sWhere = "";
            string sTables = "tdStockMain sm WITH (NOLOCK)  INNER JOIN tdStockWarehouses sw WITH (NOLOCK)  ON sm.StockMainID=sw.StockMainID ";

            if (lWarehouseID != 0)
            {
                // When sub-warehouses count, the warehouse's MainParentID decides how the IN list
                // is formed; otherwise only the given warehouse is matched.
                if (StockFunctions.gbWithSubWarehouses(oClientInfo, lProductID, lWarehouseID, lMovementID))
                {
                    int lMainParentID;
                        
                    lMainParentID = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + lWarehouseID.ToString(),0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // A warehouse whose MainParentID is its own ID is a main location. Every
                    // warehouse that names it as MainParentID, itself included, is summed.
                    if (lMainParentID == lWarehouseID) // Ist das Schwarehouse ein Hauptstandort
                    {
                        sWhere = "sw.WarehouseID IN ( SELECT WarehouseID FROM tdWarehouses WHERE MainParentID=" + lWarehouseID.ToString() + ")";
                    }
                    else if (lMainParentID == 0)
                    {
                        // With MainParentID 0, the warehouse is matched by its own ID or as the
                        // parent of others, because its own row does not point back to itself.
                        sWhere = "sw.WarehouseID IN ( SELECT WarehouseID FROM tdWarehouses WHERE WarehouseID=" + lWarehouseID.ToString() + " OR MainParentID=" + lWarehouseID.ToString() + ")";
                    }
                    else
                    {
                        // For any other warehouse, the list is seeded with its own ID and
                        // gGetSubWarehouses appends its sub-warehouses into the same string.
                        // gsHandleINStatementInt then turns that string into the text placed
                        // inside IN (...).
                        string sSubWHs = DataTypeFunctions.gsCStr(lWarehouseID);
                        StockFunctions.gGetSubWarehouses(oClientInfo, lWarehouseID, ref sSubWHs);
                        sSubWHs = DataTools.gsHandleINStatementInt(oClientInfo, "StockProdInfoWarehouseStock", sSubWHs);
                        sWhere = "sw.WarehouseID IN (" + sSubWHs + ")";
                    }
                }
                else
                    sWhere = "sw.WarehouseID=" + lWarehouseID.ToString();
            }

            // The product condition is always added, so the result never mixes products.
            sWhere = sWhere.gsClauseAnd(" sm.productid=" + lProductID.ToString());

            if (lVariantID != 0)
            {
                // With sub-variants, the join to tdProductVariants matches the variant itself or
                // any variant whose MainVariantID is that variant. Example: variant 7 with
                // children 8 and 9 (MainVariantID 7) sums the quantities of 7, 8 and 9. Warehouse
                // rows whose variant has no tdProductVariants row drop out through the inner join.
                if (bWithSubVariants)
                {
                    sTables = sTables + " INNER JOIN tdProductVariants pv WITH (NOLOCK) ON sw.VariantID=pv.VariantID";
                    sWhere = sWhere.gsClauseAnd("(pv.VariantID=" + lVariantID.ToString() + " OR pv.MainVariantID=" + lVariantID.ToString() + ")");
                }
                else
                    sWhere = sWhere.gsClauseAnd("VariantID=" + lVariantID.ToString());
            }

            // SUM without grouping returns a single row, and its first column is returned as the
            // stock.
            rsStockWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(WarehouseQuantity)",
                                                                       sTables,
                                                                       sWhere,
                                                                       "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!rsStockWarehouse.EOF)
                return rsStockWarehouse[0].cValue;
            else
                return 0;
        }

        /// <summary>
        /// Berechnet den Bestand einer Produktbestandsinformation
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static decimal gcGetWarehouseStockNoDispo(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            return gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, 0);
        }

        public static decimal gcGetWarehouseStockNoDispo(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr)
        {
            return gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr, false);
        }

        /// <summary>
        /// Sums WarehouseQuantity for the product in warehouses whose warehouse type has UseDispo
        /// different from -1, optionally limited to one division and a variant. The stock methods
        /// below subtract this amount to leave out quantities held in such warehouses.
        /// </summary>
        public static decimal gcGetWarehouseStockNoDispo(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr, bool bWithSubVariants)
        {
            Recordset rsStockWarehouse;
            string sWhere;
            string sTables;
            decimal cStock = 0;

            sWhere = "sm.productid=" + lProductID.ToString();
            sTables = "tdStockMain sm WITH (NOLOCK) INNER JOIN tdStockWarehouses sw WITH (NOLOCK) ON sm.StockMainID=sw.StockMainID " +
                                                  "INNER JOIN tdWarehouses w WITH (NOLOCK) ON sw.warehouseid=w.warehouseid INNER JOIN tdWarehouseTypes wt WITH (NOLOCK) ON w.warehousetype=wt.warehousetypeid ";

            // A warehouse belongs to the division when it, or its main parent, has a
            // tdWarehouseDivisions row for that division. lDivisionNr 0 skips the check and counts
            // every warehouse.
            if (lDivisionNr != 0) // Nur Wh der Division
                sWhere = sWhere.gsClauseAnd(" ( EXISTS( SELECT * FROM tdWarehouseDivisions wd1 " +
                                            " WHERE wd1.WarehouseID=w.WarehouseID " +
                                            "   AND wd1.DivisionID=" + lDivisionNr.ToString() + ") " +
                                            " OR EXISTS( SELECT * FROM tdWarehouseDivisions wd2 " +
                                            " WHERE wd2.WarehouseID=w.MainParentID " +
                                            "   AND wd2.DivisionID=" + lDivisionNr.ToString() + ")) ");

            // Variant handling matches gcGetWarehouseStock: 0 means all variants, and
            // bWithSubVariants adds the variant's children through tdProductVariants.
            if (lVariantID != 0)
            {
                if (bWithSubVariants)
                {
                    sTables = sTables + " INNER JOIN tdProductVariants pv WITH (NOLOCK) ON sw.VariantID=pv.VariantID";
                    sWhere = sWhere.gsClauseAnd("(pv.VariantID=" + lVariantID.ToString() + " OR pv.MainVariantID=" + lVariantID.ToString() + ")");
                }
                else
                    sWhere = sWhere.gsClauseAnd("VariantID=" + lVariantID.ToString());
            }

            // The UseDispo condition is added only inside the query call, after the division and
            // variant parts.
            rsStockWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(WarehouseQuantity)", sTables, sWhere.gsClauseAnd(" wt.UseDispo<>-1"), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (!rsStockWarehouse.EOF)
                cStock = rsStockWarehouse[0].cValue;

            return cStock;
        }

        /// <summary>
        /// Berechnet den externen Bestand
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static decimal gcGetWarehouseStockExternalDispo(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr)
        {
            return gcGetWarehouseStockExternalDispo(oClientInfo, lProductID, lVariantID, lDivisionNr, false);
        }

        /// <summary>
        /// Totals stock that sits in warehouses of type UseDispo=2 and is covered by open external
        /// production planning for the supplier tied to that warehouse. Each group's contribution
        /// is capped at the stock actually present there. Returns 0 without querying when the
        /// WWS256 edition is not licensed in the database.
        /// </summary>
        public static decimal gcGetWarehouseStockExternalDispo(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr, bool bWithSubVariants)
        {
            Recordset rsStockWarehouse;
            string sWhere;
            string sTables;
            decimal cStock = 0;
            int lSupplierID;
            decimal cQuantity;

            if (!Editions.gbCheckDBEditions(oClientInfo, "WWS256")) return 0;

            sWhere = "sm.productid=" + lProductID.ToString();
            sTables = "tdStockMain sm WITH (NOLOCK) INNER JOIN tdStockWarehouses sw WITH (NOLOCK) ON sm.StockMainID=sw.StockMainID " +
                                              "INNER JOIN tdWarehouses w WITH (NOLOCK) ON sw.warehouseid=w.warehouseid INNER JOIN tdWarehouseTypes wt WITH (NOLOCK) ON w.warehousetype=wt.warehousetypeid ";

            if (lDivisionNr != 0) // Nur Wh der Division
                sWhere = sWhere.gsClauseAnd(" ( EXISTS( SELECT * FROM tdWarehouseDivisions wd1 " +
                                            " WHERE wd1.WarehouseID=w.WarehouseID " +
                                            "   AND wd1.DivisionID=" + lDivisionNr.ToString() + ") " +
                                            " OR EXISTS( SELECT * FROM tdWarehouseDivisions wd2 " +
                                            " WHERE wd2.WarehouseID=w.MainParentID " +
                                            "   AND wd2.DivisionID=" + lDivisionNr.ToString() + ")) ");

            if (lVariantID != 0)
            {
                if (bWithSubVariants)
                {
                    sTables = sTables + " INNER JOIN tdProductVariants pv WITH (NOLOCK) ON sw.VariantID=pv.VariantID";
                    sWhere = sWhere.gsClauseAnd("(pv.VariantID=" + lVariantID.ToString() + " OR pv.MainVariantID=" + lVariantID.ToString() + ")");
                }
                else
                    sWhere = sWhere.gsClauseAnd("VariantID=" + lVariantID.ToString());
            }

            // Groups the quantities by main location. ISNULL(w.MainParentID, w.WarehouseID) maps a
            // sub-warehouse to its parent and a warehouse without a parent to itself, so one row
            // comes back per main location.
            rsStockWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(WarehouseQuantity) AS Quantity,ISNULL(w.MainParentID,w.WarehouseID) as WarehouseID", sTables, sWhere.gsClauseAnd(" wt.UseDispo=2"), 
                "ISNULL(w.MainParentID,w.WarehouseID)", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!rsStockWarehouse.EOF)
            {
                // The supplier is found by its DefaultWarehouse being equal to the group's main
                // location. A group with no such supplier (ID 0) adds nothing.
                lSupplierID = DataMethods.glGetDBValue(oClientInfo, "SupplierID", "tdSuppliers", "DefaultWarehouse=" + rsStockWarehouse["WarehouseID"].lValue.ToString(),0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lSupplierID != 0)
                { 
                  // Sums positive planning quantities of type 5 that lead to the supplier through
                  // the external production order position, the external production order and the
                  // purchase order. The variant condition uses lVariantID exactly as given, so
                  // sub-variants are not included here even when bWithSubVariants is set. sWhere
                  // is reused here, after the warehouse query has already consumed it.
                  sWhere = "pp.PlanningType=5" + " AND pp.Quantity>0" + " AND pp.ProductID=" + lProductID.ToString() + 
                       " AND pp.VariantID=" + lVariantID.ToString() + " AND po.SupplierID=" + lSupplierID.ToString();
                  if (lDivisionNr != 0) sWhere = sWhere.gsClauseAnd("pp.DivisionNr=" + lDivisionNr);
                     cQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(pp.Quantity)",
                                                 "tdProductPlanning pp " +
                                                 " INNER JOIN tdExternalProductionOrderPos epop ON pp.OrderPosID=epop.OrderPosID" +
                                                 " INNER JOIN tdExternalProductionOrders epo ON epo.OrderID=epop.OrderID " + 
                                                 " INNER JOIN tdPurchaseOrders po ON epo.PurchaseOrderID=po.OrderID",
                                                 sWhere,0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Caps the planned quantity at the group's stock. Example: stock 40 with 55
                    // planned adds 40, while stock 40 with 10 planned adds 10.
                    if (cQuantity > rsStockWarehouse["Quantity"].cValue)
                        cQuantity = rsStockWarehouse["Quantity"].cValue;
                    cStock = cStock + cQuantity;
                }

                // Moves to the next main-location group; the loop ends at EOF.
                rsStockWarehouse.MoveNext();
            }

            return cStock;
        }

        /// <summary>
        /// Berechnet den Bestand einer Produktbestandsinformation
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static decimal gcGetProductStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit)
        {
            return gcGetProductStock(oClientInfo, lProductID, lVariantID, sUnit, 0);
        }

        /// <summary>
        /// Returns the product's stock, optionally for one division and converted to sUnit. A
        /// before-event "GetProductStock" is raised first with ProductID, VariantID, Unit and
        /// DivisionNr. If the call returns false, the "Stock" property of the parameter object
        /// (default 0) is returned and nothing else runs.
        /// </summary>
        public static decimal gcGetProductStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit, int lDivisionNr)
        {
            int lProductTypeID;
            bool bIsStock;
            decimal cStock;
            decimal cStockNoDispo;
            DynamicObject oParam = new DynamicObject();
            oParam.set_Prop("ProductID", lProductID);
            oParam.set_Prop("VariantID", lVariantID);
            oParam.set_Prop("Unit", sUnit);
            oParam.set_Prop("DivisionNr", lDivisionNr);

            if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StockMainStockProductInfo", "GetProductStock", "", oParam))
                return oParam.get_cProp("Stock", 0);

            cStock = 0;

            // If the product's type has IsStock 0, or no product or type value is found, the
            // method returns 0 without reading stock.
            lProductTypeID = DataMethods.glGetDBValue(oClientInfo, "ProductType", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            bIsStock = DataMethods.glGetDBValue(oClientInfo, "IsStock", "tdProductTypes", "ProductTypeID=" + lProductTypeID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;

            if (!bIsStock) return 0;

            // With the WWS or KFM2 edition, stock is read per division and variant from
            // tdProductStockInfo. Otherwise the Stock column of tdProducts is used, and that read
            // ignores division and variant.
            if (Editions.gbCheckDBEditions(oClientInfo, "WWS,KFM2"))
                cStock = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo WITH (NOLOCK)", "DivisionNr=" + lDivisionNr.ToString() + " AND ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            else
                cStock = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProducts", "ProductID=" + lProductID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The no-dispo amount is always queried but only subtracted when
            // SalesShowStockWithoutLocked is nonzero. gcGetProductAvailableStock subtracts it in
            // the opposite case, so available stock deducts it once under either setting.
            cStockNoDispo = gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked", 0) != 0)
                cStock = cStock - cStockNoDispo;

            // Unit conversion runs last, after the no-dispo amount has been subtracted in the
            // stored unit; an empty sUnit keeps the stored unit. lFoundType starts at 4 and is
            // passed by ref together with the unit relation and factor, which are not used
            // afterwards.
            if (sUnit.bIsNotNullOrEmpty())
            {
                string sUnitRel = "";
                decimal cFactor = 0;
                int lFoundType = 4;
                ProductUnit.gbConvertToTargetUnit(oClientInfo, cStock, sUnit, lProductID, ref cStock, ref sUnitRel, ref cFactor, ref lFoundType); 
            }

            return cStock;
        }

        /// <summary>
        /// Berechnet den Bestand einer Produktbestandsinformation
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit)
        {
            // Passes -1 for the exclusion arguments, which switches the exclusion clause off.
            return gcGetProductAvailableStock(oClientInfo, lProductID, lVariantID, sUnit, -1, -1, -1, 0);
        }

        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit, int lDivisionNr)
        {
            return gcGetProductAvailableStock(oClientInfo, lProductID, lVariantID, sUnit, -1, -1, -1, lDivisionNr);
        }

        /// <summary>
        /// Berechnet den Bestand einer Produktbestandsinformation
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns>Bestand</returns>
        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit, int lExcludeType, int lExcludeOrderPosID, int lExcludeMainPosID)
        {
            return gcGetProductAvailableStock(oClientInfo, lProductID, lVariantID, sUnit, lExcludeType, lExcludeOrderPosID, lExcludeMainPosID, 0);
        }

        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit, int lExcludeType, int lExcludeOrderPosID, int lExcludeMainPosID, int lDivisionNr)
        {
            return gcGetProductAvailableStock(oClientInfo, lProductID, lVariantID, sUnit, lExcludeType, lExcludeOrderPosID, lExcludeMainPosID, lDivisionNr, DataTypeFunctions.dtNull);
        }

        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit, int lExcludeType, int lExcludeOrderPosID, int lExcludeMainPosID, int lDivisionNr, DateTime dtDate)
        {
            return gcGetProductAvailableStock(oClientInfo, lProductID, lVariantID, sUnit, lExcludeType, lExcludeOrderPosID, lExcludeMainPosID, lDivisionNr, dtDate, false);
        }
        
        /// <summary>
        /// Returns stock minus the summed tdProductPlanning quantities, in sUnit, so positive
        /// planning quantities lower the result and negative ones raise it. Example: stock 100 with
        /// planning rows 50 and -20 gives 100 - 30 = 70. Planning rows can be limited by purchase
        /// setting, variant, an excluded position, division and a delivery-date cutoff.
        /// </summary>
        public static decimal gcGetProductAvailableStock(ClientInfo oClientInfo, int lProductID, int lVariantID, string sUnit, int lExcludeType, int lExcludeOrderPosID, int lExcludeMainPosID, int lDivisionNr, DateTime dtDate, bool bFilterPurchase)
        {
            string sWhere;
            decimal cQuantity, cStock;

            // With the FIL user edition but without WWS, the ERPAvailability value of tdProducts
            // is used as the planning sum and none of the filters below apply.
            if (Editions.gbCheckUserEditions(oClientInfo, "FIL") && !Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                cQuantity = DataMethods.gcGetDBValue(oClientInfo, "ERPAvailability", "tdProducts", "ProductID=" + lProductID.ToString(),0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            else
            {
                sWhere = "ProductID=" + lProductID.ToString();

                // bFilterPurchase keeps only positive planning quantities. Otherwise
                // StockAvailableWithPurchase decides: 0 drops planning types 1 and 8, 2 keeps only
                // positive quantities, and any other value keeps every row.
                if (bFilterPurchase)
                {
                    sWhere = sWhere.gsClauseAnd("Quantity>0");
                }
                else if (GeneralProperties.glGetGeneralProperty(oClientInfo, "StockAvailableWithPurchase", 0) == 0)
                    sWhere = sWhere.gsClauseAnd("PlanningType NOT IN (1,8)");
                else if (GeneralProperties.glGetGeneralProperty(oClientInfo, "StockAvailableWithPurchase", 0) == 2)
                    sWhere = sWhere.gsClauseAnd("Quantity>0");
                // This condition is appended with a plain leading AND because sWhere already holds
                // the product condition at this point.
                if (lVariantID != 0) sWhere = sWhere + " AND VariantID=" + lVariantID.ToString();

                // Excludes planning rows that match the type and every given position at once,
                // since the clause keeps a row when any of the values differs. Example: type 3
                // with OrderPosID 17 and MainPosID 0 gives (PlanningType<>3 OR OrderPosID<>17),
                // removing only type-3 rows for position 17. A type of -1 disables the clause, and
                // position values of 0 or less are left out of it.
                if (lExcludeType > -1)
                {
                    sWhere = sWhere + " AND (PlanningType<>" + lExcludeType.ToString();
                    if (lExcludeOrderPosID > 0) sWhere = sWhere + " OR OrderPosID<>" + lExcludeOrderPosID.ToString();
                    if (lExcludeMainPosID > 0) sWhere = sWhere + " OR MainPosID<>" + lExcludeMainPosID.ToString();
                    sWhere += ")";
                }

                if (lDivisionNr != 0) sWhere = sWhere.gsClauseAnd("DivisionNr=" + lDivisionNr.ToString());

                // The date cutoff applies only when gbDate accepts dtDate; the dtNull forwarded by
                // the shorter overloads is meant to skip it. StockAvailableDeliveryDateMethod
                // selects how rows are cut, and values other than 1, 2 and 3 add no cutoff.
                if (DataTypeFunctions.gbDate(dtDate))
                {
                    int lMethod = GeneralProperties.glGetGeneralProperty(oClientInfo, "StockAvailableDeliveryDateMethod");

                    if (lMethod == 1) // Alle Kommissionieraufträge bis zum gewünschten Datum/Abzüglich Positionen ohne Plandatum
                    {
                        // Adding one day and comparing with < covers the whole requested day: a
                        // request for day D keeps rows delivered before D+1. Rows without a
                        // delivery date fail the comparison and drop out.
                        sWhere = sWhere.gsClauseAnd("DeliveryDate<" + dtDate.AddDays(1).gs2Sql());
                    }
                    else if (lMethod == 2) // Alle Kommissionieraufträge bis zum gewünschten Datum/Zuzüglich Positionen ohne Plandatum
                    {
                        // Keeps all positive quantities regardless of date, but negative ones only
                        // up to the requested day.
                        sWhere = sWhere.gsClauseAnd("(Quantity>0 OR DeliveryDate<" + dtDate.AddDays(1).gs2Sql() + ")");
                    }
                    else if (lMethod == 3) // bis zum nächsten Zugang
                    {
                        // Cuts at the next incoming date from mdtGetNextEntrance instead of
                        // dtDate. When gbDate rejects that date, no cutoff is added.
                        DateTime dtEntrance;
                        dtEntrance = mdtGetNextEntrance(oClientInfo, lProductID);
                        if (DataTypeFunctions.gbDate(dtEntrance))
                            sWhere = sWhere.gsClauseAnd("DeliveryDate<" + dtEntrance.gs2Sql());
                    }

                }

                // If the query returns no value, the default 0 is used as the planning sum.
                cQuantity = DataMethods.gcGetDBValue(oClientInfo, "SUM(Quantity)",
                                                 "tdProductPlanning WITH (NOLOCK)",
                                                 sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            }  

            {
                // The planning sum is converted to sUnit before subtraction so it is in the same
                // unit as the value gcGetProductStock returns.
                string sUnitRelDiff = "";
                decimal cRelDiff = 0;
                int lFoundType = 4;
                ProductUnit.gbConvertToTargetUnit(oClientInfo, cQuantity, sUnit, lProductID, ref cQuantity, ref sUnitRelDiff, ref cRelDiff, ref lFoundType); 
            }

            cStock = gcGetProductStock(oClientInfo, lProductID, lVariantID, sUnit, lDivisionNr);

            // When SalesShowStockWithoutLocked is 0, gcGetProductStock has not removed the
            // no-dispo stock, so it is converted to sUnit and removed here.
            if (GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesShowStockWithoutLocked", 0) == 0)
            {
                decimal cNoDispo = gcGetWarehouseStockNoDispo(oClientInfo, lProductID, lVariantID, lDivisionNr);
                if (sUnit.bIsNotNullOrEmpty())
                {
                    string sUnitRelNoDispo = "";
                    decimal cRelNoDispo = 0;
                    int lFoundTypeNoDispo = 4;
                    ProductUnit.gbConvertToTargetUnit(oClientInfo, cNoDispo, sUnit, lProductID, ref cNoDispo, ref sUnitRelNoDispo, ref cRelNoDispo, ref lFoundTypeNoDispo);
                }
                cStock = cStock - cNoDispo;
            }
            
            // The result can be negative when planned demand exceeds stock.
            cQuantity = cStock - cQuantity;

            return cQuantity;
        }

        /// <summary>
        /// Returns the earliest DeliveryDate among planning rows with negative quantity for the
        /// product; gcGetProductAvailableStock uses it as the next incoming date. Product 0 returns
        /// dtNull without querying, and the query falls back to a DateTime with zero ticks when no
        /// value is found.
        /// </summary>
        private static DateTime mdtGetNextEntrance(ClientInfo oClientInfo, int lProductID)
        {
            if (lProductID == 0)
            {
                return DataTypeFunctions.dtNull;
            }

            return DataMethods.gdtGetDBValue(oClientInfo, "MIN(DeliveryDate)", "tdProductPlanning",
                "ProductID=" + lProductID.ToString() + " AND Quantity<0", new DateTime(0), PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
    }
}
