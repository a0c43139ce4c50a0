/*
 * Keeps the stock valuation rows in tdProductStockInfo up to date for each product. A row holds
 * stock quantity and the mean, last, average purchase, average stock, manufacturing and valuation
 * prices, for the all-divisions row (DivisionNr 0) and for single divisions, both for the main
 * product and its main variant. bSetValuation applies one booking: it loads settings and old
 * values, runs mbSetProductInfo on the all-divisions row and on the booking division, then runs
 * mbUpdateOtherWarehouses on the other divisions of the warehouse, first for VariantID 0 and then
 * for the variant. bRecalcValuation and bRecalcWarehouse rebuild rows from current warehouse
 * quantities through mbRecalc. The price helpers pass results through instance fields that the SQL
 * builders read later, so their call order matters.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Purchase.Prices;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Tools.DataTypeFunctions;

namespace dorrador.BusinessTasks.Stock.StockValuation
{
    /// <summary>
    /// An instance holds the state of one booking or one recalculation run. Fields set by one call
    /// stay in place for the next call on the same instance, because nothing resets them between
    /// calls. Settings, baselines and the mnReplace values therefore carry over when an instance is
    /// reused, as bRecalcWarehouse does for each product row.
    /// </summary>
    public class Valuation
    {
        /// <summary>
        /// The product whose rows are written. mbInit sets it from the ProductID property, and
        /// bRecalcWarehouse sets it for each product row it visits.
        /// </summary>
        private int mlProductID = 0;
        /// <summary>
        /// The main variant ID. mbInit maps the incoming VariantID through glGetMainVariantID, and
        /// the variant queries here match rows on MainVariantID or on this ID directly.
        /// </summary>
        private int mlVariantID = 0;
        /// <summary>
        /// The booking quantity. On Add it is added to Stock and on Remove it is subtracted. It is
        /// also the weight of the booking in the mean purchase price formulas.
        /// </summary>
        private decimal mcNewQuantity = 0.0m;
        /// <summary>
        /// The booking's unit price. It is weighted into the mean purchase price, and it becomes
        /// the mean outright when the old stock is exactly 0 or when ChangeMEKOnNegativeQuantities
        /// is 2 and the old stock is negative.
        /// </summary>
        private decimal mcNewPrice = 0.0m;
        /// <summary>
        /// Add selects the receipt path, which recalculates prices and raises Stock. Remove only
        /// lowers Stock and refreshes the average stock price. If both are set, the builders
        /// replace the Add SET text with the Remove text.
        /// </summary>
        private bool mbAdd = false;
        private bool mbRemove = false;
        /// <summary>
        /// Receipts recompute the last and average purchase prices only when this flag is set, and
        /// only then are those columns written.
        /// </summary>
        private bool mbChangeEK = false;
        /// <summary>
        /// Receipts recompute the last and average manufacturing prices only when this flag is set,
        /// and only then are those columns written.
        /// </summary>
        private bool mbChangeManufacturing = false;
        /// <summary>
        /// The booking warehouse. Together with its MainParentID it decides which divisions
        /// mbUpdateOtherWarehouses visits and which products bRecalcWarehouse recalculates.
        /// </summary>
        private int mlWarehouseID = 0;
        /// <summary>
        /// Transfer bookings keep the stored mean purchase price. mbSetMeanPurchasePrice returns
        /// early for them and sets mbLeaveMeanPurchasePrice.
        /// </summary>
        private bool mbTransferWarehouse = false;
        /// <summary>
        /// The StockValuationPurchasePriceType setting. With 0, purchase prices come from the stock
        /// journal only. Other values take purchases from tdStatPurchaseDetail and take only
        /// production order receipts from the journal.
        /// </summary>
        private int mlStockValuationPurchasePriceType = 0;
        /// <summary>
        /// Values read from the DivisionNr 0 row before the booking is applied. The all-divisions
        /// branch of mbSetMeanPurchasePrice uses them.
        /// </summary>
        private decimal mcOldMeanPurchasePriceAllDiv = 0.0m;
        private decimal mcOldStockAllDiv = 0.0m;
        private decimal mcOldCalcPurchasePriceAllDiv = 0.0m;
        private decimal mcOldCalcPurchasePrice2AllDiv = 0.0m;
        /// <summary>
        /// The same values for the division being written. bSetValuation loads them for the booking
        /// division, then mbUpdateOtherWarehouses overwrites them for each other division it
        /// visits. They only describe the row currently in progress.
        /// </summary>
        private decimal mcOldMeanPurchasePriceDiv = 0.0m;
        private decimal mcOldStockDiv = 0.0m;
        private decimal mcOldCalcPurchasePriceDiv = 0.0m;
        private decimal mcOldCalcPurchasePrice2Div = 0.0m;
        /// <summary>
        /// The ChangeMEKOnNegativeQuantities setting, used while the old stock is negative. With 2
        /// the booking price becomes the mean at once. With -1 any positive receipt uses the
        /// product's replacement price, even when stock stays negative.
        /// </summary>
        private int mlChangeMEKOnNegativeQuantities = 0;

        /// <summary>
        /// Price results. The mbSet helpers fill them, the SQL builders read them, and the gc
        /// properties expose them.
        /// </summary>
        private decimal mcLastPurchasePrice = 0.0m;
        private decimal mcAverageStockPrice = 0.0m;
        private decimal mcAveragePurchasePrice = 0.0m;
        private decimal mcMeanPurchasePrice = 0.0m;
        private decimal mcLastManufacturingPrice = 0.0m;
        private decimal mcAverageManufacturingPrice = 0.0m;

        /// <summary>
        /// Price kinds stored as integers in the tdProducts columns RevenueBase,
        /// ReplaceMeanPurchasePrice and ReplaceNullValuation. gsGetValuationPriceField maps each
        /// kind to its tdProductStockInfo column.
        /// </summary>
        public enum wfEnumStockRevenueBase
        {
            wfStockRevenueBaseMeanPurchasePrice = 1,
            wfStockRevenueBaseAverageStockPrice = 2,
            wfStockRevenueBaseLastPurchasePrice = 3,
            wfStockRevenueBaseAveragePurchasePrice = 4,
            wfStockRevenueBaseCalcPrice = 5,
            wfStockRevenueBaseLastManufacturingPrice = 6,
            wfStockRevenueBaseAverageManufacturingPrice = 7,
            wfStockRevenueBaseCalcPrice2 = 8,
            wfStockRevenueBaseMainSupplier = 9,
            /// <summary>
            /// Only the mean purchase price replacement handles this value, by setting the mean to
            /// 0. Every other switch in the class sends it to its default case.
            /// </summary>
            wfStockRevenueSetNull = 10
        }
        /// <summary>
        /// The last value read from ReplaceMeanPurchasePrice in mbSetMeanPurchasePrice. The update
        /// builders check it for the two calc-price kinds and then set MeanPurchasePrice from a
        /// column instead of a number. It starts at 0, which matches no member.
        /// </summary>
        private wfEnumStockRevenueBase mnReplaceType = 0;
        /// <summary>
        /// The last ReplaceNullValuation value read. It decides which column fills ValuationPrice
        /// on rows where ValuationPrice is still 0.
        /// </summary>
        private wfEnumStockRevenueBase mnReplaceNullValuation = 0;

        /// <summary>
        /// When true, the builders leave MeanPurchasePrice out of the update, so the stored value
        /// stays.
        /// </summary>
        private bool mbLeaveMeanPurchasePrice = false;
        /// <summary>
        /// mbSetAverageStockPrice sets this when it finds no positive stock, and the invoice path
        /// sets it too. The builders then keep the stored AverageStockPrice.
        /// </summary>
        private bool mbLeaveAverageStockPrice = false;

        /// <summary>
        /// Read-only. Only mbInit and bRecalcWarehouse set it.
        /// </summary>
        public int glProductID
        {
            get
            {
                return mlProductID;
            }
        }

        public int glVariantID
        {
            get
            {
                return mlVariantID;
            }
        }

        /// <summary>
        /// The gc setters let code holding this instance replace a computed price before the SQL is
        /// built. That includes handlers of the events that receive the instance as the Valuation
        /// property.
        /// </summary>
        public decimal gcLastPurchasePrice
        {
            get
            {
                return mcLastPurchasePrice;
            }
            set
            {
                mcLastPurchasePrice = value;
            }
        }

        public decimal gcAverageStockPrice
        {
            get
            {
                return mcAverageStockPrice;
            }
            set
            {
                mcAverageStockPrice = value;
            }
        }

        public decimal gcAveragePurchasePrice
        {
            get
            {
                return mcAveragePurchasePrice;
            }
            set
            {
                mcAveragePurchasePrice = value;
            }
        }

        public decimal gcMeanPurchasePrice
        {
            get
            {
                return mcMeanPurchasePrice;
            }
            set
            {
                mcMeanPurchasePrice = value;
            }
        }

        public decimal gcLastManufacturingPrice
        {
            get
            {
                return mcLastManufacturingPrice;
            }
            set
            {
                mcLastManufacturingPrice = value;
            }
        }

        public decimal gcAverageManufacturingPrice
        {
            get
            {
                return mcAverageManufacturingPrice;
            }
            set
            {
                mcAverageManufacturingPrice = value;
            }
        }

        /// <summary>
        /// While bSetValuation runs, this may read 1 for an invoice on a non-stock product. The
        /// stored setting is restored before the method returns.
        /// </summary>
        public int glStockValuationPurchasePriceType
        {
            get
            {
                return mlStockValuationPurchasePriceType;
            }
        }

        /// <summary>
        /// The Changed property. The booking edits an existing journal position, and that
        /// position's old and new quantity and price are in the mcMain fields.
        /// </summary>
        private bool mbPositionChanged = false;
        /// <summary>
        /// The OnlyAllDivisions setting. bSetValuation turns it on when only one division exists
        /// and off for division-dependent products. When it is on, the division row is copied from
        /// the DivisionNr 0 row instead of being computed.
        /// </summary>
        private bool mbOnlyAllDivisions = false;
        /// <summary>
        /// The Ignore settings. Each one switches off one price helper and leaves that column out
        /// of the update.
        /// </summary>
        private bool mbIgnoreAverageStockPrice = false;
        private bool mbIgnoreLastPurchasePrice = false;
        private bool mbIgnoreAveragePurchasePrice = false;
        private bool mbIgnoreLastManufacturingPrice = false;
        private bool mbIgnoreAverageManufacturingPrice = false;
        /// <summary>
        /// The number of tdDivisions rows, cached in the session under Stock/DivisionCount/All.
        /// </summary>
        private int mlDivisionCount = 0;
        /// <summary>
        /// The product's DivisionDependency flag, cached in the session under the product ID.
        /// </summary>
        private bool mbDivisionDependency = false;
        /// <summary>
        /// An invoice booking refreshes only the last and average purchase prices. It books
        /// quantity 0, keeps the mean and average stock price, and mbUpdateOtherWarehouses returns
        /// at once for it.
        /// </summary>
        private bool mbFromInvoice = false;
        /// <summary>
        /// The edited position's old and new price and quantity. They are read only on the
        /// mbPositionChanged paths.
        /// </summary>
        private decimal mcMainNewPrice = 0.0m;
        private decimal mcMainOldPrice = 0.0m;
        private decimal mcMainNewQuantity = 0.0m;
        private decimal mcMainOldQuantity = 0.0m;
        private int mlJournalMainID = 0;
        /// <summary>
        /// When positive, mbSetMeanPurchasePrice replays the journal from this row through
        /// gcReCalcMeanPrice instead of using the plain correction formula.
        /// </summary>
        private int mlJournalWarehouseID = 0;
        /// <summary>
        /// The booking division. With 0, the division pass of mbSetProductInfo falls back to the
        /// client's current division.
        /// </summary>
        private int mlDivisionNr = 0;

        /// <summary>
        /// Applies one stock booking to the valuation rows. It returns false after logging when a
        /// step fails. It returns true when it finishes, or when the before-event handler or the
        /// invoice path ends it early. Exceptions raise the deadlock message, are logged and are
        /// rethrown as wfAppException.
        /// </summary>
        public bool bSetValuation(ClientInfo oClientInfo, DynamicObject oProps)
        {
            try
            {
                // Handlers may set CancelSetValuation to skip all work. CancelValue then becomes
                // the result.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StockValuation", "SetValuation", "", oProps);
                if (oProps.get_bProp("CancelSetValuation", false))
                    return oProps.get_bProp("CancelValue", false);
                // mbInit must run first, because every later step reads the fields it fills from
                // oProps.
                if (!mbInit(oClientInfo, oProps))
                {
                    oClientInfo.LogSysEvent("bSetValuation - mbInit" + DynamicObjectTools.gsXml(oProps));
                    return false;
                }
                // Settings load next, because the division mode and the price decisions below
                // depend on them.
                if (!mbInitStockProperties(oClientInfo))
                {
                    oClientInfo.LogSysEvent("bSetValuation - mbInitStockProperties");
                    return false;
                }
                // The invoice path may switch the purchase price type for this call only. The
                // saved value is written back before each later return. The early return on type 0
                // returns the value unchanged.
                int journalStockValuationPurchasePriceType = mlStockValuationPurchasePriceType;
                if (mbFromInvoice)
                {
                    // For a product whose type is not IsStock, the type is forced to 1, so
                    // purchase prices come from the purchase statistics. A stock product under
                    // type 0 returns true without writing anything.
                    if (mlStockValuationPurchasePriceType == 0)
                    {
                        bool isStock = DataMethods.gbGetDBValue(oClientInfo, "IsStock", "tdProducts p INNER JOIN tdProductTypes pt ON p.ProductType = pt.ProductTypeID", "p.ProductID=" + mlProductID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        if (!isStock)
                            mlStockValuationPurchasePriceType = 1;
                    }
                    if (mlStockValuationPurchasePriceType == 0)
                        return true;
                    // The invoice counts as a zero-quantity receipt that only refreshes purchase
                    // prices. Quantity and price are zeroed, manufacturing and average stock work
                    // is switched off, and the mean and average stock price are flagged to stay.
                    mbAdd = true;
                    mcNewQuantity = 0.0m;
                    mcNewPrice = 0.0m;
                    mbChangeEK = true;
                    mbChangeManufacturing = false;
                    mbIgnoreAverageManufacturingPrice = true;
                    mbIgnoreAverageStockPrice = true;
                    mbIgnoreLastManufacturingPrice = true;
                    mbLeaveAverageStockPrice = true;
                    mbLeaveMeanPurchasePrice = true;
                }
                // The division count is cached in the session, so repeated bookings skip the count
                // query.
                if (oClientInfo.oSessionCache.gbExistsValue("Stock", "DivisionCount", "All"))
                    mlDivisionCount = oClientInfo.oSessionCache.glGetValue("Stock", "DivisionCount", "All", 1);
                else
                {
                    mlDivisionCount = DataMethods.glGetDBCount(oClientInfo, "tdDivisions", "", "*", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oClientInfo.oSessionCache.gbSetValue("Stock", "DivisionCount", "All", mlDivisionCount);
                }
                // The division dependency is cached for each product ID, because it is read on
                // every booking.
                if (oClientInfo.oSessionCache.gbExistsValue("Stock", "DivisionDependency", DataTypeFunctions.gsCStr(mlProductID)))
                    mbDivisionDependency = DataTypeFunctions.gbCBool(oClientInfo.oSessionCache.glGetValue("Stock", "DivisionDependency", DataTypeFunctions.gsCStr(mlProductID), 0));
                else
                {
                    mbDivisionDependency = DataMethods.gbGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + mlProductID, false, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oClientInfo.oSessionCache.gbSetValue("Stock", "DivisionDependency", DataTypeFunctions.gsCStr(mlProductID), mbDivisionDependency);
                }
                // Loads the main product's rows (VariantID 0), sorted by DivisionNr. The
                // DivisionNr 0 row becomes the all-divisions baseline, and the booking division's
                // row becomes the division baseline. Rows of other divisions are skipped. With
                // DivisionNr 0 the second branch never matches, so the division baseline keeps its
                // current values.
                Recordset rsOldValuation = DataMethods.grsGetDBRecordset(oClientInfo, "Stock, MeanPurchasePrice, DivisionNr,CalcPurchasePrice,CalcPurchasePrice2", "tdProductStockInfo", "ProductID=" + mlProductID + " AND VariantID=0", "", "DivisionNr", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsOldValuation.EOF)
                {
                    if (rsOldValuation.get_Fields("DivisionNr").lValue == 0)
                    {
                        mcOldMeanPurchasePriceAllDiv = rsOldValuation.get_Fields("MeanPurchasePrice").cValue;
                        mcOldStockAllDiv = rsOldValuation.get_Fields("Stock").cValue;
                        mcOldCalcPurchasePriceAllDiv = rsOldValuation.get_Fields("CalcPurchasePrice").cValue;
                        mcOldCalcPurchasePrice2AllDiv = rsOldValuation.get_Fields("CalcPurchasePrice2").cValue;
                    }
                    else if (rsOldValuation.get_Fields("DivisionNr").lValue == mlDivisionNr)
                    {
                        mcOldMeanPurchasePriceDiv = rsOldValuation.get_Fields("MeanPurchasePrice").cValue;
                        mcOldStockDiv = rsOldValuation.get_Fields("Stock").cValue;
                        mcOldCalcPurchasePriceDiv = rsOldValuation.get_Fields("CalcPurchasePrice").cValue;
                        mcOldCalcPurchasePrice2Div = rsOldValuation.get_Fields("CalcPurchasePrice2").cValue;
                    }
                    rsOldValuation.MoveNext();
                }
                // With a single division the division row mirrors the all-divisions row. A
                // division-dependent product still gets its own division calculation.
                if (!mbOnlyAllDivisions)
                    if (mlDivisionCount == 1)
                        mbOnlyAllDivisions = true;
                if (mbDivisionDependency)
                {
                    mbOnlyAllDivisions = false;
                }
                // The all-divisions row is written first. The OnlyAllDivisions branch below copies
                // exactly that row into the division row.
                if (!mbSetProductInfo(oClientInfo, true, 0, mlDivisionNr))
                {
                    oClientInfo.LogSysEvent("bSetValuation - mbSetProductInfo(True, 0)");
                    mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                    return false;
                }
                // In division mode the booking division is computed from its own baseline.
                // Otherwise mbSetValuationFromAllDivisions copies the DivisionNr 0 row, and its
                // result is not checked.
                if (!mbOnlyAllDivisions)
                {
                    if (!mbSetProductInfo(oClientInfo, false, 0, mlDivisionNr))
                    {
                        oClientInfo.LogSysEvent("bSetValuation - mbSetProductInfo(False, 0)");
                        mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                        return false;
                    }
                }
                else
                    mbSetValuationFromAllDivisions(oClientInfo, 0);
                // Next come the other divisions linked to the warehouse or its main parent. This
                // pass overwrites the division baseline fields.
                if (!mbUpdateOtherWarehouses(oClientInfo, 0))
                {
                    oClientInfo.LogSysEvent("bSetValuation - mbUpdateOtherWarehouses(oClientInfo, 0)");
                    mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                    return false;
                }
                // For a variant, the same three passes repeat on the variant's rows. Only the
                // stock and mean baselines are reloaded; the calc-price baselines keep the main
                // product's values.
                if (mlVariantID != 0)
                {
                    // The baselines are zeroed first, so a variant without rows starts from zero
                    // stock. The loop may break at the division row because the ascending
                    // DivisionNr sort puts the 0 row ahead of any positive division.
                    rsOldValuation = DataMethods.grsGetDBRecordset(oClientInfo, "Stock, MeanPurchasePrice, DivisionNr", "tdProductStockInfo", "ProductID=" + mlProductID + " AND VariantID=" + mlVariantID, "", "DivisionNr", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    mcOldMeanPurchasePriceAllDiv = 0.0m;
                    mcOldStockAllDiv = 0.0m;
                    mcOldMeanPurchasePriceDiv = 0.0m;
                    mcOldStockDiv = 0.0m;
                    while (!rsOldValuation.EOF)
                    {
                        if (rsOldValuation.get_Fields("DivisionNr").lValue == 0)
                        {
                            mcOldMeanPurchasePriceAllDiv = rsOldValuation.get_Fields("MeanPurchasePrice").cValue;
                            mcOldStockAllDiv = rsOldValuation.get_Fields("Stock").cValue;
                        }
                        else if (rsOldValuation.get_Fields("DivisionNr").lValue == mlDivisionNr)
                        {
                            mcOldMeanPurchasePriceDiv = rsOldValuation.get_Fields("MeanPurchasePrice").cValue;
                            mcOldStockDiv = rsOldValuation.get_Fields("Stock").cValue;
                            break;
                        }
                        rsOldValuation.MoveNext();
                    }
                    if (!mbSetProductInfo(oClientInfo, true, mlVariantID, mlDivisionNr))
                    {
                        oClientInfo.LogSysEvent("bSetValuation - mbSetProductInfo(True, " + mlVariantID + ")");
                        mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                        return false;
                    }
                    if (!mbOnlyAllDivisions)
                    {
                        if (!mbSetProductInfo(oClientInfo, false, mlVariantID, mlDivisionNr))
                        {
                            oClientInfo.LogSysEvent("bSetValuation - mbSetProductInfo(False, " + mlVariantID + ")");
                            mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                            return false;
                        }
                    }
                    else
                        mbSetValuationFromAllDivisions(oClientInfo, mlVariantID);
                    if (!mbUpdateOtherWarehouses(oClientInfo, mlVariantID))
                    {
                        oClientInfo.LogSysEvent("bSetValuation - mbUpdateOtherWarehouses(" + mlVariantID + ")");
                        mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                        return false;
                    }
                }
                // The after-event is raised only on success. The purchase price type is restored
                // before returning true.
                SysEvents.gbRaiseAfterEventObject(oClientInfo, "StockValuation", "SetValuation", "", oProps);
                mlStockValuationPurchasePriceType = journalStockValuationPurchasePriceType;
                return true;
            }
            catch (Exception ex)
            {
                // A deadlock adds a user message before the exception is logged and rethrown.
                mDeadlockMsg(oClientInfo, ex.Message);
                oClientInfo.LogSysEvent("bSetValuation - " + ex.Message);
                throw new wfAppException("Fehler bei bSetValuation:" + ex.Message);
            }
        }

        /// <summary>
        /// Rebuilds the valuation for every warehouse, for DivisionNr 0 and every division. It
        /// stops at the first warehouse that fails and logs that warehouse's ID.
        /// </summary>
        public bool bRecalcValuation(ClientInfo oClientInfo)
        {
            Recordset rsWarehouse;
            rsWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "WarehouseID", "tdWarehouses", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsWarehouse.EOF)
            {
                if (!bRecalcWarehouse(oClientInfo, rsWarehouse.get_Item("WarehouseID").lValue, -1))
                {
                    oClientInfo.LogSysEvent("Fehler in bRecalcValuation:" + rsWarehouse.get_Item("WarehouseID").lValue);
                    return false;
                }
                rsWarehouse.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// By default it also visits products stocked in warehouses under the same main parent.
        /// </summary>
        public bool bRecalcWarehouse(ClientInfo oClientInfo, int lWarehouseID, int lDivisionID)
        {
            return bRecalcWarehouse(oClientInfo, lWarehouseID, lDivisionID, true);
        }

        /// <summary>
        /// Rebuilds the stock info rows of every product stocked in a warehouse. With lDivisionID
        /// above 0 only that division is recalculated. With -1, DivisionNr 0 and every tdDivisions
        /// division are recalculated. With 0, DivisionNr 0 and the divisions linked to the
        /// warehouse or its main parent are recalculated. Errors yield only false plus the deadlock
        /// message.
        /// </summary>
        public bool bRecalcWarehouse(ClientInfo oClientInfo, int lWarehouseID, int lDivisionID, bool bWithParentProducts)
        {
            Recordset rsProducts;
            Recordset rsWarehouses;
            string sSQL;
            int lMainParentID;

            try
            {
                mlWarehouseID = lWarehouseID;
                // The main parent ID is cached for each warehouse in the session. A value of 0
                // means the warehouse is its own main parent, which the next step applies.
                if (oClientInfo.oSessionCache.gbExistsValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(mlWarehouseID)))
                    lMainParentID = oClientInfo.oSessionCache.glGetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(mlWarehouseID), 0);
                else
                {
                    lMainParentID = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + mlWarehouseID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oClientInfo.oSessionCache.gbSetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(mlWarehouseID), lMainParentID);
                }
                if (lMainParentID == 0)
                    lMainParentID = mlWarehouseID;
                // The recordset is called rsWarehouses, but it holds DivisionID values. It is read
                // only on the branch that recalculates several divisions.
                if (lDivisionID == -1)
                    rsWarehouses = DataMethods.grsGetDBRecordsetCache(oClientInfo, "DivisionID", "tdDivisions", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                    rsWarehouses = DataMethods.grsGetDBRecordsetCache(oClientInfo, "DivisionID", "tdWarehouseDivisions", "(WarehouseID=" + mlWarehouseID + " OR WarehouseID=" + lMainParentID + ")", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                // With parent products, warehouses that share the main parent contribute their
                // products too. For a top-level warehouse 7, the filter becomes WarehouseID=7 OR
                // MainParentID=7, so its child warehouses are included.
                if (bWithParentProducts)
                    sSQL = "(w.WarehouseID=" + mlWarehouseID + " OR w.MainParentID=" + lMainParentID + ")";
                else
                    sSQL = "w.WarehouseID=" + mlWarehouseID;
                rsProducts = DataMethods.grsGetDBRecordset(oClientInfo, "ProductID,VariantID", "tdStockMain " +
                                " INNER JOIN tdStockWarehouses ON tdStockMain.StockMainID = tdStockWarehouses.StockMainID " +
                                " INNER JOIN tdWarehouses w ON tdStockWarehouses.WarehouseID = w.WarehouseID ", sSQL, "ProductID,VariantID", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsProducts.EOF)
                {
                    // Product and variant go into the instance fields that mbRecalc reads. Each
                    // row is recalculated for the main product (VariantID 0) and for its variant;
                    // with VariantID 0 both calls target the same row.
                    mlProductID = rsProducts.get_Fields("ProductID").lValue;
                    mlVariantID = rsProducts.get_Fields("VariantID").lValue;
                    if (lDivisionID > 0)
                    {
                        if (!mbRecalc(oClientInfo, lDivisionID, 0))
                        {
                            return false;
                        }
                        if (!mbRecalc(oClientInfo, lDivisionID, mlVariantID))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        if (!mbRecalc(oClientInfo, 0, 0))
                        {
                            return false;
                        }
                        if (!mbRecalc(oClientInfo, 0, mlVariantID))
                        {
                            return false;
                        }
                        // Rewinds the division list so every product visits all divisions.
                        rsWarehouses.MoveFirst();
                        while (!rsWarehouses.EOF)
                        {
                            if (!mbRecalc(oClientInfo, rsWarehouses.get_Fields("DivisionID").lValue, 0))
                            {
                                return false;
                            }
                            if (!mbRecalc(oClientInfo, rsWarehouses.get_Fields("DivisionID").lValue, mlVariantID))
                            {
                                return false;
                            }
                            rsWarehouses.MoveNext();
                        }
                    }
                    rsProducts.MoveNext();
                }
                rsWarehouses.Close();
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Public entry point to mbRecalc. mbRecalc works on mlProductID, which only mbInit and
        /// bRecalcWarehouse set, so the instance must already hold a product from one of them.
        /// </summary>
        public bool gbRecalc(ClientInfo oClientInfo, int lDivision, int lVariantID)
        {
            return mbRecalc(oClientInfo, lDivision, lVariantID);
        }

        /// <summary>
        /// Recomputes one stock info row from current warehouse quantities instead of from a
        /// booking. Both the mean and the average stock price become the weighted price of positive
        /// stock, and Stock becomes the summed warehouse quantity. The row is then updated, or
        /// inserted if missing. Handlers of the Recalc before-event receive this instance and can
        /// set Return and Result to replace the work.
        /// </summary>
        private bool mbRecalc(ClientInfo oClientInfo, int lDivision, int lVariantID)
        {
            decimal cStock;
            string sWhere, sUpdate, sSQL;
            wfEnumStockRevenueBase lBaseType;
            DynamicObject props = new DynamicObject();
            props.set_Prop("DivisionNr", lDivision);
            props.set_Prop("VariantID", lVariantID);
            props.set_Prop("Valuation", this);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StockValuation", "Recalc", "", props);
            if (props.get_bProp("Return", false)) return props.get_bProp("Result", false);
            try
            {
                // If the average cannot be computed, nothing is written for this row.
                if (!mbSetAverageStockPrice(oClientInfo, lDivision, lVariantID))
                {
                    return false;
                }
                // The mean purchase price is reset to the average stock price; the journal history
                // is not consulted.
                mcMeanPurchasePrice = mcAverageStockPrice;
                QueryParams qp = new QueryParams();
                qp.AddParamInt("ProductID", mlProductID);
                qp.AddParamInt("Division", lDivision);
                qp.AddParamInt("VariantID", lVariantID);
                string clsVariant;
                // For a variant, quantities of every variant with this MainVariantID are summed.
                if (lVariantID != 0)
                    clsVariant = " AND VariantID IN (SELECT VariantID FROM tdProductVariants WHERE MainVariantID=@VariantID)";
                else
                    clsVariant = "";
                // A division sums the warehouses linked to it directly or through their main
                // parent. Division 0 sums the warehouses linked to any division above 0, so a
                // warehouse without a division link adds nothing.
                if (lDivision != 0)
                {
                    cStock = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(sw.WarehouseQuantity)", "tdStockMain sm " +
                        " INNER JOIN tdStockWarehouses sw ON sm.StockMainID=sw.StockMainID " +
                        " INNER JOIN tdWarehouses w ON sw.WarehouseID=w.WarehouseID",
                        "ProductID=@ProductID" + clsVariant + " AND EXISTS(SELECT wd.DivisionID FROM tdWarehouseDivisions wd " +
                        " WHERE wd.DivisionID=@Division " +
                        "  AND (wd.WarehouseID=w.WarehouseID OR wd.WarehouseID=w.MainParentID))", qp, 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                else
                {
                    cStock = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(sw.WarehouseQuantity)", "tdStockMain sm " +
                        " INNER JOIN tdStockWarehouses sw ON sm.StockMainID=sw.StockMainID " +
                        " INNER JOIN tdWarehouses w ON sw.WarehouseID=w.WarehouseID",
                        "ProductID=@ProductID" + clsVariant + " AND EXISTS(SELECT wd.DivisionID FROM tdWarehouseDivisions wd " +
                        " WHERE wd.DivisionID>0 " +
                        "  AND (wd.WarehouseID=w.WarehouseID OR wd.WarehouseID=w.MainParentID))", qp, 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
                // sWhere holds the SET list here, and sUpdate holds the WHERE clause.
                sWhere = "Stock=" + Str(cStock);
                sWhere += ",MeanPurchasePrice=" + Str(mcMeanPurchasePrice);
                sWhere += ",AverageStockPrice=" + Str(mcAverageStockPrice);
                // ValuationPrice changes here only for the mean and average-stock revenue bases;
                // other bases keep the stored value.
                lBaseType = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                switch (lBaseType)
                {
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                        sWhere += ",ValuationPrice=" + Str(mcMeanPurchasePrice);
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                        sWhere += ",ValuationPrice=" + Str(mcAverageStockPrice);
                        break;
                }
                sUpdate = "DivisionNr=" + lDivision + " AND ProductID=" + mlProductID + " AND VariantID=" + lVariantID;
                // If the update does not report exactly one row, a row is inserted.
                // MeanPurchasePrice is not among the inserted columns, and revenue bases other
                // than mean and average stock insert ValuationPrice 0.
                if (DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sWhere, sUpdate) != 1)
                {
                    sSQL = "Insert tdProductStockInfo (ProductID,DivisionNr,Stock,AverageStockPrice,ValuationPrice,VariantID) VALUES($1$,$2$,$3$,$7$,$8$,$9$)";
                    sSQL = sSQL.Replace("$1$", mlProductID.ToString());
                    sSQL = sSQL.Replace("$2$", lDivision.ToString());
                    sSQL = sSQL.Replace("$3$", Str(cStock));
                    sSQL = sSQL.Replace("$4$", Str(mcMeanPurchasePrice));
                    sSQL = sSQL.Replace("$7$", Str(mcAverageStockPrice));
                    switch (lBaseType)
                    {
                        case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                            sSQL = sSQL.Replace("$8$", Str(mcMeanPurchasePrice));
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                            sSQL = sSQL.Replace("$8$", Str(mcAverageStockPrice));
                            break;
                        default:
                            sSQL = sSQL.Replace("$8$", "0");
                            break;
                    }
                    sSQL = sSQL.Replace("$9$", lVariantID.ToString());
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1)
                        return false;
                }
                // Rows whose ValuationPrice is still 0 take the column named by
                // ReplaceNullValuation. MainSupplier computes the supplier price instead, and
                // other values change nothing.
                mnReplaceNullValuation = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                switch (mnReplaceNullValuation)
                {
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                        sWhere = "ValuationPrice = MeanPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                        sWhere = "ValuationPrice = AverageStockPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                        sWhere = "ValuationPrice = LastPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                        sWhere = "ValuationPrice = AveragePurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                        sWhere = "ValuationPrice = AverageManufacturingPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                        sWhere = "ValuationPrice = LastManufacturingPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                        sWhere = "ValuationPrice = CalcPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                        sWhere = "ValuationPrice = CalcPurchasePrice2";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMainSupplier:
                        sWhere = "ValuationPrice = " + Str(gcGetSupplierPrice(oClientInfo, mlProductID));
                        break;
                    default:
                        sWhere = "";
                        break;
                }
                if (sWhere.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sWhere, sUpdate + " AND ValuationPrice=0");
                // The DivisionNr 0 main-product row is mirrored into tdProducts. The SET text
                // joins the product to that row, so a product without one gets ValuationPrice and
                // Stock 0.
                if (lDivision == 0)
                {
                    sWhere = "ValuationPrice=ISNULL(psi.ValuationPrice,0), Stock = ISNULL(psi.Stock, 0)FROM tdProducts p LEFT JOIN tdProductStockInfo psi ON p.ProductID = psi.ProductID AND psi.DivisionNr = 0 AND psi.VariantID = 0";
                    sUpdate = "p.ProductID=$1$";
                    sWhere = sWhere.Replace("$1$", mlProductID.ToString());
                    sUpdate = sUpdate.Replace("$1$", mlProductID.ToString());
                    DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sWhere, sUpdate);
                }
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Applies the booking to every division linked to the booking warehouse or its main
        /// parent, except the booking's own division. For each one it loads that row's stored
        /// prices into the fields (zero if the row is missing), recomputes the average stock and
        /// mean prices, then updates the row or inserts it. Invoice bookings return true at once.
        /// </summary>
        private bool mbUpdateOtherWarehouses(ClientInfo oClientInfo, int lVariantID)
        {
            Recordset rsDivision;
            Recordset rsValuation;
            string sWhere = "", sUpdate;
            string sSQL;
            if (mbFromInvoice)
                return true;
            try
            {
                int lMainParentID;
                if (oClientInfo.oSessionCache.gbExistsValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(mlWarehouseID)))
                    lMainParentID = oClientInfo.oSessionCache.glGetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(mlWarehouseID), 0);
                else
                {
                    lMainParentID = DataMethods.glGetDBValue(oClientInfo, "MainParentID", "tdWarehouses", "WarehouseID=" + mlWarehouseID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    oClientInfo.oSessionCache.gbSetValue("Stock", "MainParentID", DataTypeFunctions.gsCStr(mlWarehouseID), lMainParentID);
                }
                // The booking division is excluded, because mbSetProductInfo has already written
                // it. The list is read through the recordset cache.
                rsDivision = DataMethods.grsGetDBRecordsetCache(oClientInfo, "DivisionID", "tdWarehouseDivisions", "(WarehouseID=" + mlWarehouseID + " OR WarehouseID=" + lMainParentID + ") AND DivisionID <> " + mlDivisionNr, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsDivision.EOF)
                {
                    rsValuation = DataMethods.grsGetDBRecordset(oClientInfo, "Stock, MeanPurchasePrice, DivisionNr,AveragePurchasePrice,CalcPurchasePrice,CalcPurchasePrice2,AverageStockPrice,LastPurchasePrice,LastManufacturingPrice,AverageManufacturingPrice", "tdProductStockInfo", "ProductID=" + mlProductID + " AND DivisionNr=" + rsDivision.get_Fields("DivisionID").lValue + " AND VariantID= " + lVariantID, "", "DivisionNr", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // The row's own prices are loaded because the ValuationPrice switch and the
                    // insert below read these fields. A missing row starts from zero everywhere.
                    if (!rsValuation.EOF)
                    {
                        mcOldMeanPurchasePriceDiv = rsValuation.get_Fields("MeanPurchasePrice").cValue;
                        mcOldCalcPurchasePriceDiv = rsValuation.get_Fields("CalcPurchasePrice").cValue;
                        mcOldCalcPurchasePrice2Div = rsValuation.get_Fields("CalcPurchasePrice2").cValue;
                        mcOldStockDiv = rsValuation.get_Fields("Stock").cValue;
                        mcAveragePurchasePrice = rsValuation.get_Fields("AveragePurchasePrice").cValue;
                        mcAverageStockPrice = rsValuation.get_Fields("AverageStockPrice").cValue;
                        mcLastPurchasePrice = rsValuation.get_Fields("LastPurchasePrice").cValue;
                        mcLastManufacturingPrice = rsValuation.get_Fields("LastManufacturingPrice").cValue;
                        mcAverageManufacturingPrice = rsValuation.get_Fields("AverageManufacturingPrice").cValue;
                    }
                    else
                    {
                        mcOldMeanPurchasePriceDiv = 0.0m;
                        mcOldCalcPurchasePriceDiv = 0.0m;
                        mcOldCalcPurchasePrice2Div = 0.0m;
                        mcOldStockDiv = 0.0m;
                        mcAveragePurchasePrice = 0.0m;
                        mcAverageStockPrice = 0.0m;
                        mcLastPurchasePrice = 0.0m;
                        mcLastManufacturingPrice = 0.0m;
                        mcAverageManufacturingPrice = 0.0m;
                    }
                    // The average stock price is recomputed from the warehouses of this division.
                    if (!mbIgnoreAverageStockPrice)
                    {
                        if (!mbSetAverageStockPrice(oClientInfo, rsDivision.get_Fields("DivisionID").lValue, lVariantID))
                        {
                            oClientInfo.LogSysEvent("mbUpdateOtherWarehouses - mbSetAverageStockPrice( " + rsDivision.get_Fields("DivisionID").lValue + "," + lVariantID + ")");
                            return false;
                        }
                    }
                    // With bAllDivisions false, the mean is computed from the division baseline
                    // just loaded. Last and average purchase prices are not recomputed here.
                    if (mbAdd)
                    {
                        if (!mbSetMeanPurchasePrice(oClientInfo, false))
                        {
                            oClientInfo.LogSysEvent("mbUpdateOtherWarehouses - mbSetMeanPurchasePrice(False)");
                            return false;
                        }
                    }
                    // Unlike mbSetProductInfo, this SET text writes no purchase or manufacturing
                    // price columns, so those keep their stored values.
                    if (mbAdd)
                    {
                        sWhere = "Stock=Stock + " + Str(mcNewQuantity);
                        if (!mbLeaveMeanPurchasePrice)
                        {
                            if (mnReplaceType == wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice)
                                sWhere += ",MeanPurchasePrice=CalcPurchasePrice";
                            else if (mnReplaceType == wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2)
                                sWhere += ",MeanPurchasePrice=CalcPurchasePrice2";
                            else
                                sWhere += ",MeanPurchasePrice=" + Str(mcMeanPurchasePrice);
                        }
                        if (!mbIgnoreAverageStockPrice)
                        {
                            if (!mbLeaveAverageStockPrice)
                                sWhere += ",AverageStockPrice=" + Str(mcAverageStockPrice);
                        }
                    }
                    // A removal replaces the Add text and lowers Stock by the booking quantity.
                    if (mbRemove)
                    {
                        sWhere = "Stock=Stock - " + Str(mcNewQuantity);
                        if (!mbLeaveAverageStockPrice)
                            sWhere += ",AverageStockPrice=" + Str(mcAverageStockPrice);
                    }
                    // ValuationPrice is written on every branch. For the last, average purchase
                    // and manufacturing bases it receives the value just read from the row itself.
                    wfEnumStockRevenueBase lRevenueBase = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    switch (lRevenueBase)
                    {
                        case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                            sWhere += ",ValuationPrice = " + Str(mcMeanPurchasePrice);
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                            sWhere += ",ValuationPrice = " + Str(mcAverageStockPrice);
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                            sWhere += ",ValuationPrice = " + Str(mcLastPurchasePrice);
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                            sWhere += ",ValuationPrice = " + Str(mcAveragePurchasePrice);
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                            sWhere += ",ValuationPrice = CalcPurchasePrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                            sWhere += ",ValuationPrice = CalcPurchasePrice2";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                            sWhere += ",ValuationPrice = " + Str(mcLastManufacturingPrice);
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                            sWhere += ",ValuationPrice = " + Str(mcAverageManufacturingPrice);
                            break;
                        default:
                            sWhere += ",ValuationPrice = 0";
                            break;
                    }
                    sUpdate = "DivisionNr=" + rsDivision.get_Fields("DivisionID").lValue + " AND ProductID=" + mlProductID + " AND VariantID=" + lVariantID;
                    decimal multiplicator;
                    // Insert fallback. A receipt inserts the booking quantity and a removal
                    // inserts its negative, so removing 4 from a missing row inserts Stock -4.
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sWhere, sUpdate) != 1)
                    {
                        if (mbAdd)
                        {
                            sSQL = "Insert tdProductStockInfo (ProductID,DivisionNr,Stock,MeanPurchasePrice,AverageStockPrice,ValuationPrice,VariantID) VALUES($1$,$2$,$3$,$4$,$7$,$8$,$9$)";
                            multiplicator = 1;
                        }
                        else
                        {
                            sSQL = "Insert tdProductStockInfo (ProductID,DivisionNr,Stock,AverageStockPrice,ValuationPrice,VariantID) VALUES($1$,$2$,$3$,$7$,$8$,$9$)";
                            multiplicator = -1;
                        }
                        sSQL = sSQL.Replace("$1$", mlProductID.ToString());
                        sSQL = sSQL.Replace("$2$", rsDivision.get_Fields("DivisionID").lValue.ToString());
                        sSQL = sSQL.Replace("$3$", Str(multiplicator * mcNewQuantity));
                        sSQL = sSQL.Replace("$4$", Str(mcMeanPurchasePrice));
                        // When average stock prices are ignored, the inserted AverageStockPrice is
                        // 0.
                        if (!mbIgnoreAverageStockPrice)
                            sSQL = sSQL.Replace("$7$", Str(mcAverageStockPrice));
                        else
                            sSQL = sSQL.Replace("$7$", "0");
                        switch (lRevenueBase)
                        {
                            case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                                sSQL = sSQL.Replace("$8$", Str(mcMeanPurchasePrice));
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                                sSQL = sSQL.Replace("$8$", Str(mcAverageStockPrice));
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                                sSQL = sSQL.Replace("$8$", Str(mcLastPurchasePrice));
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                                sSQL = sSQL.Replace("$8$", Str(mcAveragePurchasePrice));
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                                sSQL = sSQL.Replace("$8$", Str(mcLastManufacturingPrice));
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                                sSQL = sSQL.Replace("$8$", Str(mcAverageManufacturingPrice));
                                break;
                            default:
                                sSQL = sSQL.Replace("$8$", "0");
                                break;
                        }
                        sSQL = sSQL.Replace("$9$", lVariantID.ToString());
                        if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1)
                        {
                            oClientInfo.LogSysEvent("mbUpdateOtherWarehouses - sSQL: " + sSQL);
                            return false;
                        }
                    }
                    // As in mbSetProductInfo, a ValuationPrice still at 0 is filled from the
                    // product's ReplaceNullValuation column.
                    mnReplaceNullValuation = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    switch (mnReplaceNullValuation)
                    {
                        case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                            sSQL = "ValuationPrice = MeanPurchasePrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                            sSQL = "ValuationPrice = AverageStockPrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                            sSQL = "ValuationPrice = LastPurchasePrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                            sSQL = "ValuationPrice = AveragePurchasePrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                            sSQL = "ValuationPrice = AverageManufacturingPrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                            sSQL = "ValuationPrice = LastManufacturingPrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                            sSQL = "ValuationPrice = CalcPurchasePrice";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                            sSQL = "ValuationPrice = CalcPurchasePrice2";
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseMainSupplier:
                            sSQL = "ValuationPrice = " + Str(gcGetSupplierPrice(oClientInfo, mlProductID));
                            break;
                        default:
                            sSQL = "";
                            break;
                    }
                    if (sSQL.bIsNotNullOrEmpty())
                        DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sSQL, sUpdate + " AND ValuationPrice=0");

                    rsDivision.MoveNext();
                }
                rsDivision.Close();
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                oClientInfo.LogSysEvent("mbUpdateOtherWarehouses - " + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Sets mcLastPurchasePrice for the product or main variant, across all divisions or for
        /// the booking division only. The journal source is the newest positive receipt of a
        /// movement type with ChangeEK -1. The statistics source is TurnOver divided by Quantity of
        /// the newest purchase detail line. Type 0 always uses the journal.
        /// </summary>
        private bool mbSetLastPurchasePrice(ClientInfo oClientInfo, bool bAllDivision, int lVariantID)
        {
            try
            {
                string sTablesStock;
                string sClause = "";
                string sTablesPurchase;
                string sClausePurchase;
                bool bFromJournal;

                sTablesStock = "tdStockJournalMain";
                sTablesStock += " inner join tdStockSessionPos on tdStockJournalMain.PosID = tdStockSessionPos.PosID";
                sTablesStock += " inner join tdStockMovementTypes on tdStockMovementTypes.MovementID = tdStockSessionPos.MovementType";
                sTablesStock += " inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID ";
                // Only receipts count, meaning rows with a positive QuantityAdded on movement
                // types flagged ChangeEK -1.
                sClause = "tdStockJournalWarehouse.QuantityAdded  > 0";
                sClause += " AND ChangeEK = -1";
                sClause += " AND tdStockJournalMain.ProductID= " + mlProductID;
                if (lVariantID != 0)
                {
                    sTablesStock += " inner join tdProductVariants on tdProductVariants.VariantID=tdStockJournalWarehouse.VariantID ";
                    sClause += " AND MainVariantID= " + lVariantID;
                }
                if (!bAllDivision)
                    sClause += " AND tdStockJournalMain.DivisionNr = " + mlDivisionNr;

                sTablesPurchase = "tdStatPurchaseDetail sd ";
                sClausePurchase = "sd.Quantity > 0";
                sClausePurchase = sClausePurchase.gsClauseAnd("sd.ProductID=" + mlProductID);
                // Purchase detail lines are skipped when a position of an order type with
                // Fincancials 2 references them.
                sClausePurchase = sClausePurchase.gsClauseAnd(" NOT EXISTS( SELECT pop2.OrderPosID  FROM tdPurchaseOrderPos pop2  INNER JOIN tdPurchaseOrders po2 ON pop2.OrderID=po2.OrderID  INNER JOIN tdPurchaseOrderTypes pot2 ON po2.OrderType=pot2.OrderType  WHERE pop2.ReferencePosID>0 AND pop2.ReferencePosID=sd.OrderPosID AND pot2.Fincancials=2)");
                if (lVariantID != 0)
                {
                    sTablesPurchase += " inner join tdPurchaseOrderPosVariants popv on sd.OrderPosID=popv.OrderPosID ";
                    sTablesPurchase += " inner join tdProductVariants pv on pv.VariantID=popv.VariantID ";
                    sClausePurchase = sClausePurchase.gsClauseAnd("pv.MainVariantID= " + lVariantID);
                }
                if (!bAllDivision)
                    sClausePurchase = sClausePurchase.gsClauseAnd("sd.DivisionNr=" + mlDivisionNr);

                // For types other than 0, the journal wins only when its newest production-order
                // receipt is later than the newest purchase, or when no purchase date is found.
                // Without a production date, statistics are used.
                bFromJournal = (mlStockValuationPurchasePriceType == 0);
                if (!bFromJournal)
                {
                    // A zero DateTime is the default when no row matches, and gbDate decides
                    // whether the date counts as present.
                    DateTime dtLastProduction = DataMethods.gdtGetDBValue(oClientInfo, "top 1 tdStockJournalMain.MovementDate", sTablesStock, sClause.gsClauseAnd("tdStockSessionPos.ReferenceEntity = 'BasicProductionOrders'") + " order by tdStockJournalMain.MovementDate Desc, tdStockSessionPos.PosID Desc", new DateTime(0L), PublicEnums.wfEnumDataSources.wfDataSourceData);
                    DateTime dtLastPurchase = DataMethods.gdtGetDBValue(oClientInfo, "top 1 sd.PurchaseDate", sTablesPurchase, sClausePurchase + " ORDER BY sd.PurchaseDate DESC, sd.OrderPosID DESC", new DateTime(0L), PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (DataTypeFunctions.gbDate(dtLastProduction))
                    {
                        if (DataTypeFunctions.gbDate(dtLastPurchase))
                            bFromJournal = dtLastProduction > dtLastPurchase;
                        else
                            bFromJournal = true;
                    }
                }
                // If no row matches, the price becomes 0. Ties on the date are broken by the
                // highest position ID.
                if (bFromJournal)
                    mcLastPurchasePrice = DataMethods.gcGetDBValue(oClientInfo, "top 1 tdStockJournalMain.Price", sTablesStock, sClause + " order by tdStockJournalMain.MovementDate Desc, tdStockSessionPos.PosID Desc", 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                    mcLastPurchasePrice = DataMethods.gcGetDBValue(oClientInfo, "top 1 (sd.TurnOver/sd.Quantity)", sTablesPurchase, sClausePurchase + " ORDER BY sd.PurchaseDate DESC, sd.OrderPosID DESC", 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Sets mcAverageStockPrice to the weighted price of positive warehouse stock. For example,
        /// 10 units at 4 and 30 at 6 give (40 + 180) / 40 = 5.5. Without positive stock the price
        /// is 0 and mbLeaveAverageStockPrice tells the builders to keep the stored value; otherwise
        /// the flag is cleared.
        /// </summary>
        private bool mbSetAverageStockPrice(ClientInfo oClientInfo, int lDivision, int lVariantID)
        {
            try
            {
                string sTablesStock, sClauseStock;
                Recordset rsTmp;
                string sNoLock = "";
                // The general property StockValuationAverageWithNoLock adds a NOLOCK table hint to
                // every table in the query.
                bool bNoLock = GeneralProperties.gbGetGeneralProperty(oClientInfo, "StockValuationAverageWithNoLock", false);
                if (bNoLock)
                {
                    sNoLock = " WITH (NOLOCK) ";
                }

                // The stock property AverageStockCheckWarehouseType excludes warehouse types whose
                // NoCalcAverageStock is not 0.
                bool bCalcAverageStock = DataTypeFunctions.gbCBool(DataMethods.gsGetDBValueCache(oClientInfo, "PropertyValue", "tdStockProperties", "PropertyName='AverageStockCheckWarehouseType'"));
                sTablesStock = "tdStockMain" + sNoLock;
                sTablesStock += " inner join tdStockWarehouses " + sNoLock + " on tdStockMain.StockMainID=tdStockWarehouses.StockMainID";
                sClauseStock = "tdStockMain.ProductID=" + mlProductID;
                if (lVariantID != 0)
                {
                    sTablesStock += " inner join tdProductVariants " + sNoLock + " on tdProductVariants.VariantID=tdStockWarehouses.VariantID";
                    sClauseStock += " AND MainVariantID=" + lVariantID;
                }
                // Only stock rows with a positive Quantity enter the average.
                sClauseStock += " AND Quantity > 0";
                // The warehouse join is needed by both the division filter and the warehouse type
                // filter.
                if (lDivision != 0 | bCalcAverageStock)
                    sTablesStock += " INNER JOIN tdWarehouses w " + sNoLock + " ON tdStockWarehouses.WarehouseID=w.WarehouseID";
                // A division counts warehouses linked to it directly or through their main parent.
                if (lDivision != 0)
                    sClauseStock = sClauseStock + " AND EXISTS(SELECT wd.DivisionID FROM tdWarehouseDivisions wd " + " WHERE wd.DivisionID=" + lDivision + "   AND (wd.WarehouseID=w.WarehouseID OR wd.WarehouseID=w.MainParentID))";
                if (bCalcAverageStock)
                {
                    sTablesStock += " INNER JOIN tdWarehouseTypes wt " + sNoLock + " ON w.WarehouseType=wt.WarehouseTypeID ";
                    sClauseStock = sClauseStock + " AND wt.NoCalcAverageStock=0";
                }


                rsTmp = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(WarehouseQuantity * Price) as SumPrice, sum(WarehouseQuantity) as Quantity", sTablesStock, sClauseStock, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // SUM over no rows yields NULL, which is taken to mean no stock at all.
                if (DataTypeFunctions.IsDBNull(rsTmp.get_Fields("Quantity").Value))
                {
                    mcAverageStockPrice = 0.0m;
                    mbLeaveAverageStockPrice = true;
                    return true;
                }
                mbLeaveAverageStockPrice = false;
                if (rsTmp.get_Fields("Quantity").cValue <= 0.0m)
                {
                    mcAverageStockPrice = 0.0m;
                    mbLeaveAverageStockPrice = true;
                }
                else
                    mcAverageStockPrice = rsTmp.get_Fields("SumPrice").cValue / rsTmp.get_Fields("Quantity").cValue;
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Sets mcAveragePurchasePrice as total price over total quantity of receipts in the
        /// valuation window. Type 0 uses journal receipts only. Other types add production-order
        /// journal receipts to purchase statistics; for example, production of 10 units worth 50
        /// plus purchases of 30 units worth 210 give 260 / 40 = 6.5. A Stock_ValuationDays value of
        /// -1 turns the calculation off and gives 0.
        /// </summary>
        private bool mbSetAveragePurchasePrice(ClientInfo oClientInfo, bool bAllDivision, int lVariantID)
        {
            string sTablesJournal, sClauseJournal;
            string s;
            Recordset rsTmp;
            decimal cSumPrice, cSumQuantity;
            string sDebug = "";
            try
            {
                s = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Stock_ValuationDays", lDivision: 0);
                if (s == "-1")
                {
                    mcAveragePurchasePrice = 0.0m;
                    return true;
                }
                cSumQuantity = 0.0m;
                cSumPrice = 0.0m;
                bool bGetJournal = (mlStockValuationPurchasePriceType == 0);
                // sDebug collects the query parts and is only written to the log when an exception
                // occurs.
                sDebug = "Start" + StringFunctions.vbCrLf();
                sTablesJournal = "tdStockJournalMain";
                sTablesJournal = sTablesJournal + " inner join tdStockSessionPos on tdStockJournalMain.PosID = tdStockSessionPos.PosID";
                sTablesJournal = sTablesJournal + " inner join tdStockMovementTypes on tdStockMovementTypes.MovementID = tdStockSessionPos.MovementType";
                sTablesJournal = sTablesJournal + " inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID ";
                sDebug = sDebug + sTablesJournal + StringFunctions.vbCrLf();
                sClauseJournal = "tdStockJournalWarehouse.QuantityAdded > 0";
                sClauseJournal += " AND ChangeEK = -1";
                sClauseJournal += " AND tdStockJournalMain.ProductID= " + mlProductID;
                sDebug = sDebug + sClauseJournal + StringFunctions.vbCrLf();
                if (!bAllDivision)
                    sClauseJournal += " AND tdStockJournalMain.DivisionNr = " + mlDivisionNr;
                sDebug = sDebug + sClauseJournal + StringFunctions.vbCrLf();
                if (lVariantID != 0)
                {
                    sTablesJournal += " inner join tdProductVariants on tdProductVariants.VariantID=tdStockJournalWarehouse.VariantID";
                    sClauseJournal += " AND MainVariantID= " + lVariantID;
                }
                sDebug = sDebug + sTablesJournal + StringFunctions.vbCrLf();
                sDebug = sDebug + sClauseJournal + StringFunctions.vbCrLf();
                sDebug = sDebug + s + StringFunctions.vbCrLf();
                // A nonzero Stock_ValuationDays keeps only movements from the last that many days.
                // A Stock_ValuationDate that parses as a date adds a fixed start date, and both
                // limits can apply together.
                if (DataTypeFunctions.glCInt(s) != 0)
                    sClauseJournal += " AND tdStockJournalMain.MovementDate >= " + DataTools.gsDate2Sql(DateTime.Now.AddDays(-DataTypeFunctions.glCInt(s)));
                sDebug = sDebug + sClauseJournal + StringFunctions.vbCrLf();
                s = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Stock_ValuationDate", lDivision: 0);
                sDebug = sDebug + s + StringFunctions.vbCrLf();
                if (DataTypeFunctions.gbDate(s))
                    sClauseJournal += " AND tdStockJournalMain.MovementDate >= " + DataTools.gsDate2Sql(s);
                sDebug = sDebug + sClauseJournal + StringFunctions.vbCrLf();
                // For statistics-based types, the journal supplies only production order receipts,
                // and purchases come from tdStatPurchaseDetail.
                if (!bGetJournal)
                    sClauseJournal = sClauseJournal.gsClauseAnd("tdStockSessionPos.ReferenceEntity = 'BasicProductionOrders'");
                rsTmp = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(tdStockJournalWarehouse.QuantityAdded * tdStockJournalMain.Price) as SumPrice, sum(tdStockJournalWarehouse.QuantityAdded) as Quantity", sTablesJournal, sClauseJournal, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sDebug = sDebug + "RecordSet" + StringFunctions.vbCrLf();
                if (!rsTmp.EOF)
                {
                    // Journal only: a NULL quantity, meaning no rows, returns 0 at once, and a
                    // zero quantity also gives 0.
                    if (bGetJournal)
                    {
                        if (DataTypeFunctions.IsDBNull(rsTmp.get_Fields("Quantity").Value))
                        {
                            sDebug = sDebug + "Quantity NULL" + StringFunctions.vbCrLf();
                            mcAveragePurchasePrice = 0.0m;
                            return true;
                        }
                        else if (rsTmp.get_Fields("Quantity").cValue == 0.0m)
                        {
                            sDebug = sDebug + "Quantity 0" + StringFunctions.vbCrLf();
                            mcAveragePurchasePrice = 0.0m;
                        }
                        else
                            mcAveragePurchasePrice = rsTmp.get_Fields("SumPrice").cValue / rsTmp.get_Fields("Quantity").cValue;
                        sDebug = sDebug + mcAveragePurchasePrice + StringFunctions.vbCrLf();
                    }
                    else
                    {
                        // The journal sums are kept so they can be combined with the statistics
                        // sums below.
                        cSumQuantity = rsTmp.get_Item("Quantity").cValue;
                        cSumPrice = rsTmp.get_Item("SumPrice").cValue;
                    }
                }
                else
                {
                    sDebug = sDebug + "rs.EOF" + StringFunctions.vbCrLf();
                    mcAveragePurchasePrice = 0.0m;
                }
                // Purchase statistics use the same exclusion, variant and division filters as
                // mbSetLastPurchasePrice, and the same day and date window applied to
                // PurchaseDate.
                if (mlStockValuationPurchasePriceType != 0)
                {
                    sTablesJournal = "tdStatPurchaseDetail sd ";
                    sClauseJournal = "sd.Quantity > 0";
                    sClauseJournal = sClauseJournal.gsClauseAnd("sd.ProductID=" + mlProductID);
                    sClauseJournal = sClauseJournal.gsClauseAnd(" NOT EXISTS( SELECT pop2.OrderPosID  FROM tdPurchaseOrderPos pop2  INNER JOIN tdPurchaseOrders po2 ON pop2.OrderID=po2.OrderID  INNER JOIN tdPurchaseOrderTypes pot2 ON po2.OrderType=pot2.OrderType  WHERE pop2.ReferencePosID>0 AND pop2.ReferencePosID=sd.OrderPosID AND pot2.Fincancials=2)");
                    if (lVariantID != 0)
                    {
                        sTablesJournal += " inner join tdPurchaseOrderPosVariants popv on sd.OrderPosID=popv.OrderPosID ";
                        sTablesJournal += " inner join tdProductVariants pv on pv.VariantID=popv.VariantID ";
                        sClauseJournal = sClauseJournal.gsClauseAnd("pv.MainVariantID= " + lVariantID);
                    }
                    if (!bAllDivision)
                        sClauseJournal = sClauseJournal.gsClauseAnd("sd.DivisionNr=" + mlDivisionNr);
                    s = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Stock_ValuationDays", lDivision: 0);
                    if (DataTypeFunctions.glCInt(s) != 0)
                        sClauseJournal += " AND sd.PurchaseDate >= " + DataTools.gsDate2Sql(DateTime.Now.AddDays(-DataTypeFunctions.glCInt(s)));
                    s = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Stock_ValuationDate", lDivision: 0);
                    if (DataTypeFunctions.gbDate(s))
                        sClauseJournal += " AND sd.PurchaseDate >= " + DataTools.gsDate2Sql(s);
                    rsTmp = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(sd.TurnOver) as SumPrice, sum(sd.Quantity) as Quantity", sTablesJournal, sClauseJournal, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sDebug = sDebug + "RecordSet" + StringFunctions.vbCrLf();
                    if (!rsTmp.EOF)
                    {
                        cSumQuantity += rsTmp.get_Item("Quantity").cValue;
                        cSumPrice += rsTmp.get_Item("SumPrice").cValue;
                    }
                    else
                    {
                        sDebug = sDebug + "rs.EOF" + StringFunctions.vbCrLf();
                    }
                    // A zero total quantity gives 0 instead of dividing by it.
                    if (cSumQuantity == 0.0m)
                    {
                        mcAveragePurchasePrice = 0.0m;
                    }
                    else
                    {
                        mcAveragePurchasePrice = cSumPrice / cSumQuantity;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                oClientInfo.LogSysEvent(sDebug);
                oClientInfo.LogSysEvent(ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Computes mcMeanPurchasePrice for a receipt from either the all-divisions or the division
        /// baseline. It returns with mbLeaveMeanPurchasePrice set when nothing changes. Negative
        /// old stock goes through ChangeMEKOnNegativeQuantities and the product's replacement
        /// price. Otherwise the old mean and the booking are weighted: 10 in stock at 5.00 plus 5
        /// at 8.00 gives (50 + 40) / 15 = 6.00.
        /// </summary>
        private bool mbSetMeanPurchasePrice(ClientInfo oClientInfo, bool bAllDivisions)
        {
            bool bPriceChange = false;

            // Invoices and transfers keep the baseline mean and flag it to stay.
            if (mbFromInvoice || mbTransferWarehouse)
            {
                if (bAllDivisions)
                    mcMeanPurchasePrice = mcOldMeanPurchasePriceAllDiv;
                else
                    mcMeanPurchasePrice = mcOldMeanPurchasePriceDiv;
                mbLeaveMeanPurchasePrice = true;
                return true;
            }
            try
            {
                // An edited position counts as a price change when the booking quantity differs in
                // size from the position's quantity change and the position's price or quantity
                // changed. A position changed from 5 to 8 and booked as 3 does not count, but the
                // same change booked as 5 does.
                if (mbPositionChanged)
                {
                    if (Math.Abs(mcNewQuantity) != Math.Abs((mcMainNewQuantity - mcMainOldQuantity)))
                    {
                        if (mcMainNewPrice != mcMainOldPrice || mcMainNewQuantity != mcMainOldQuantity)
                            bPriceChange = true;
                    }
                }
                // Nothing changes without a price change, a changed position price or a nonzero
                // quantity, so the stored mean stays.
                if (!bPriceChange && mcMainNewPrice == mcMainOldPrice && mcNewQuantity == 0.0m)
                {
                    mbLeaveMeanPurchasePrice = true;
                    return true;
                }
                mbLeaveMeanPurchasePrice = false;
                bool bChangeRequired = false;
                // Division branch, which uses the division baseline. The branch for DivisionNr 0
                // below follows the same rules with the all-divisions baseline.
                if (!bAllDivisions)
                {
                    // With negative old stock, setting 2 takes the booking price at once. A
                    // receipt that lifts stock to 0 or above uses the replacement price, as does
                    // any positive receipt under setting -1; for example, old stock -3 plus 5
                    // gives 2 and triggers it.
                    if (mcOldStockDiv < 0)
                    {
                        if (mlChangeMEKOnNegativeQuantities == 2)
                        {
                            mcMeanPurchasePrice = mcNewPrice;
                            return true;
                        }
                        if (mcOldStockDiv + mcNewQuantity >= 0)
                        {
                            bChangeRequired = true;
                        }
                        else if (mlChangeMEKOnNegativeQuantities == -1)
                        {
                            if (mcNewQuantity > 0)
                                bChangeRequired = true;
                        }
                    }
                    if (bChangeRequired || bPriceChange)
                    {
                        // The replacement price is chosen by the product's
                        // ReplaceMeanPurchasePrice. The calc kinds take the baseline here, but the
                        // builders then write MeanPurchasePrice from the CalcPurchasePrice column
                        // directly. The mean kind keeps the stored mean. A value outside the list
                        // leaves mcMeanPurchasePrice as it is, and that value is written.
                        mnReplaceType = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "ReplaceMeanPurchasePrice", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        switch (mnReplaceType)
                        {
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                                mcMeanPurchasePrice = mcAveragePurchasePrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                                mcMeanPurchasePrice = mcAverageStockPrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                                mcMeanPurchasePrice = mcLastPurchasePrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                                mcMeanPurchasePrice = mcOldCalcPurchasePriceDiv;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                                mcMeanPurchasePrice = mcOldCalcPurchasePrice2Div;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                                mcMeanPurchasePrice = mcAverageManufacturingPrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                                mcMeanPurchasePrice = mcLastManufacturingPrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseMainSupplier:
                                mcMeanPurchasePrice = gcGetSupplierPrice(oClientInfo, mlProductID);
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                                mbLeaveMeanPurchasePrice = true;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueSetNull:
                                mcMeanPurchasePrice = 0.0m;
                                break;
                        }
                    }
                    else if ((mcOldStockDiv + mcNewQuantity <= 0.0m))
                    {
                        // Parmameters resulting from negative balance: only adaption to quantity, no changes on meanprice
                        mbLeaveMeanPurchasePrice = true;
                    }
                    else if (mcOldStockDiv <= 0.0m)
                    {
                        // This branch is reached only with old stock exactly 0, because negative
                        // old stock was handled above. The booking price becomes the mean.
                        mcMeanPurchasePrice = mcNewPrice;
                    }
                    else if (mbPositionChanged)
                    {
                        // An edited position whose price changed needs a correction for the
                        // quantity already booked at the old price.
                        if (mcMainNewPrice != mcMainOldPrice)
                        {
                            decimal cMeanPriceCorrect;
                            cMeanPriceCorrect = 0.0m;
                            // gcReCalcMeanPrice replays the journal from the edited row. A result
                            // of 0 means it could not, and the formula below is used instead.
                            if (mlJournalWarehouseID > 0)
                            {
                                cMeanPriceCorrect = gcReCalcMeanPrice(oClientInfo, mlJournalWarehouseID, mlDivisionNr, mlProductID, mlVariantID, mcMainOldQuantity, mcMainOldPrice, mcMainNewQuantity, mcMainNewPrice);
                            }
                            if (cMeanPriceCorrect != 0.0m)
                            {
                                mcMeanPurchasePrice = cMeanPriceCorrect;
                            }
                            else
                            {
                                // Fallback formula: spread the price change of the old position
                                // quantity over the old stock, then weight in the booking. With a
                                // mean of 6 on 15 units and a position of 5 repriced from 8 to 9,
                                // this gives 6 + 1 × 5 / 15 ≈ 6.333, which a zero booking quantity
                                // leaves unchanged.
                                mcMeanPurchasePrice = mcOldMeanPurchasePriceDiv + (mcMainNewPrice - mcMainOldPrice) * mcMainOldQuantity / mcOldStockDiv;
                                mcMeanPurchasePrice = (mcOldStockDiv * mcMeanPurchasePrice + mcNewQuantity * mcNewPrice) / (mcOldStockDiv + mcNewQuantity);
                            }
                        }
                        else
                            mcMeanPurchasePrice = (mcOldStockDiv * mcOldMeanPurchasePriceDiv + mcNewQuantity * mcNewPrice) / (mcOldStockDiv + mcNewQuantity);
                    }
                    else
                        mcMeanPurchasePrice = (mcOldStockDiv * mcOldMeanPurchasePriceDiv + mcNewQuantity * mcNewPrice) / (mcOldStockDiv + mcNewQuantity);
                }
                else
                {
                    // All-divisions branch: the same rules as above, using the DivisionNr 0
                    // baseline and the all-divisions calc prices.
                    if (mcOldStockAllDiv < 0)
                    {
                        if (mlChangeMEKOnNegativeQuantities == 2)
                        {
                            mcMeanPurchasePrice = mcNewPrice;
                            return true;
                        }
                        if (mcOldStockAllDiv + mcNewQuantity >= 0)
                        {
                            bChangeRequired = true;
                        }
                        else if (mlChangeMEKOnNegativeQuantities == -1)
                        {
                            if (mcNewQuantity > 0)
                                bChangeRequired = true;
                        }
                    }
                    if ((bChangeRequired || bPriceChange))
                    {
                        mnReplaceType = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "ReplaceMeanPurchasePrice", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        // This branch also reads ReplaceNullValuation. mbSetProductInfo reads it
                        // again before using it.
                        mnReplaceNullValuation = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                        switch (mnReplaceType)
                        {
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                                mcMeanPurchasePrice = mcAveragePurchasePrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                                mcMeanPurchasePrice = mcAverageStockPrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                                mcMeanPurchasePrice = mcLastPurchasePrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                                mcMeanPurchasePrice = mcOldCalcPurchasePriceAllDiv;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                                mcMeanPurchasePrice = mcOldCalcPurchasePrice2AllDiv;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                                mcMeanPurchasePrice = mcAverageManufacturingPrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                                mcMeanPurchasePrice = mcLastManufacturingPrice;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseMainSupplier:
                                mcMeanPurchasePrice = gcGetSupplierPrice(oClientInfo, mlProductID);
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                                mbLeaveMeanPurchasePrice = true;
                                break;
                            case wfEnumStockRevenueBase.wfStockRevenueSetNull:
                                mcMeanPurchasePrice = 0.0m;
                                break;
                        }
                    }
                    else if ((mcOldStockAllDiv + mcNewQuantity <= 0.0m))
                    {
                        mbLeaveMeanPurchasePrice = true;
                    }
                    else if (mcOldStockAllDiv <= 0.0m)
                    {
                        mcMeanPurchasePrice = mcNewPrice;
                    }
                    else if (mbPositionChanged)
                    {
                        if (mcMainNewPrice != mcMainOldPrice)
                        {
                            decimal cMeanPriceCorrect;
                            cMeanPriceCorrect = 0.0m;
                            if (mlJournalWarehouseID > 0)
                            {
                                // The replay here runs with DivisionNr 0, so it starts from the
                                // all-divisions stock and mean.
                                cMeanPriceCorrect = gcReCalcMeanPrice(oClientInfo, mlJournalWarehouseID, 0, mlProductID, mlVariantID, mcMainOldQuantity, mcMainOldPrice, mcMainNewQuantity, mcMainNewPrice);
                            }
                            if (cMeanPriceCorrect != 0.0m)
                            {
                                mcMeanPurchasePrice = cMeanPriceCorrect;
                            }
                            else
                            {
                                mcMeanPurchasePrice = mcOldMeanPurchasePriceAllDiv + (mcMainNewPrice - mcMainOldPrice) * mcMainOldQuantity / mcOldStockAllDiv;
                                mcMeanPurchasePrice = (mcOldStockAllDiv * mcMeanPurchasePrice + mcNewQuantity * mcNewPrice) / (mcOldStockAllDiv + mcNewQuantity);
                            }
                        }
                        else
                            mcMeanPurchasePrice = (mcOldStockAllDiv * mcOldMeanPurchasePriceAllDiv + mcNewQuantity * mcNewPrice) / (mcOldStockAllDiv + mcNewQuantity);
                    }
                    else
                        mcMeanPurchasePrice = (mcOldStockAllDiv * mcOldMeanPurchasePriceAllDiv + mcNewQuantity * mcNewPrice) / (mcOldStockAllDiv + mcNewQuantity);
                }
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Sets mcLastManufacturingPrice to the price of the newest receipt of a
        /// ChangeManufacturing movement, ordered by movement date and then position. It is 0 when
        /// there is none. The ORDER BY is appended to the clause string itself.
        /// </summary>
        private bool mbSetLastManufacturingPrice(ClientInfo oClientInfo, bool bAllDivision, int lVariantID)
        {
            try
            {
                string sTablesStock, sClauseStock;
                sTablesStock = "tdStockJournalMain";
                sTablesStock = sTablesStock + " inner join tdStockSessionPos on tdStockJournalMain.PosID = tdStockSessionPos.PosID";
                sTablesStock = sTablesStock + " inner join tdStockMovementTypes on tdStockMovementTypes.MovementID = tdStockSessionPos.MovementType";
                sTablesStock = sTablesStock + " inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID ";
                sClauseStock = "tdStockJournalWarehouse.QuantityAdded  > 0";
                sClauseStock += " AND ChangeManufacturing = -1";
                sClauseStock = sClauseStock + " AND tdStockJournalMain.ProductID= " + mlProductID;
                if (lVariantID != 0)
                {
                    sTablesStock += " inner join tdProductVariants on tdProductVariants.VariantID=tdStockJournalWarehouse.VariantID ";
                    sClauseStock = sClauseStock + " AND MainVariantID= " + lVariantID;
                }
                if (bAllDivision)
                    sClauseStock += " order by tdStockJournalMain.MovementDate Desc, tdStockSessionPos.PosID Desc";
                else
                    sClauseStock = sClauseStock + " AND tdStockJournalMain.DivisionNr = " + mlDivisionNr + " order by tdStockJournalMain.MovementDate Desc, tdStockSessionPos.PosID Desc";
                mcLastManufacturingPrice = DataMethods.gcGetDBValue(oClientInfo, "top 1 tdStockJournalMain.Price", sTablesStock, sClauseStock, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Sets mcAverageManufacturingPrice the same way the journal part of
        /// mbSetAveragePurchasePrice works, but for ChangeManufacturing movements. It is the
        /// weighted receipt price inside the Stock_ValuationDays and Stock_ValuationDate window,
        /// and 0 when there are no receipts.
        /// </summary>
        private bool mbSetAverageManufacturingPrice(ClientInfo oClientInfo, bool bAllDivision, int lVariantID)
        {
            try
            {
                string sTablesStock, sClauseStock;
                Recordset rsTmp;
                string s;
                sTablesStock = "tdStockJournalMain";
                sTablesStock = sTablesStock + " inner join tdStockSessionPos on tdStockJournalMain.PosID = tdStockSessionPos.PosID";
                sTablesStock = sTablesStock + " inner join tdStockMovementTypes on tdStockMovementTypes.MovementID = tdStockSessionPos.MovementType";
                sTablesStock = sTablesStock + " inner join tdStockJournalWarehouse on tdStockJournalMain.JournalMainID = tdStockJournalWarehouse.JournalMainID ";
                sClauseStock = "tdStockJournalWarehouse.QuantityAdded > 0";
                sClauseStock += " AND ChangeManufacturing = -1";
                sClauseStock += " AND tdStockJournalMain.ProductID= " + mlProductID;
                if (!bAllDivision)
                    sClauseStock += " AND tdStockJournalMain.DivisionNr = " + mlDivisionNr;
                if (lVariantID != 0)
                {
                    sTablesStock += " inner join tdProductVariants on tdProductVariants.VariantID=tdStockJournalWarehouse.VariantID";
                    sClauseStock += " AND MainVariantID= " + lVariantID;
                }
                s = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Stock_ValuationDays", lDivision: 0);
                // A nonzero day count limits receipts to that many days back from now.
                if (Convert.ToDouble(s) != 0)
                    sClauseStock += " AND tdStockJournalMain.MovementDate >= " + DataTools.gsDate2Sql(DateTime.Now.AddDays(-Convert.ToDouble(s)));
                s = GeneralProperties.gsGetGeneralProperty(oClientInfo, "Stock_ValuationDate", lDivision: 0);
                if (DataTypeFunctions.gbDate(s))
                    sClauseStock += " AND tdStockJournalMain.MovementDate >= " + DataTools.gsDate2Sql(s);
                rsTmp = DataMethods.grsGetDBRecordset(oClientInfo, "SUM(tdStockJournalWarehouse.QuantityAdded * tdStockJournalMain.Price) as SumPrice, sum(tdStockJournalWarehouse.QuantityAdded) as Quantity", sTablesStock, sClauseStock, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // SUM over no rows yields NULL, which gives 0.
                if (DataTypeFunctions.IsDBNull(rsTmp.get_Fields("Quantity").Value))
                {
                    mcAverageManufacturingPrice = 0.0m;
                    return true;
                }
                if (rsTmp.get_Fields("Quantity").cValue == 0.0m)
                    mcAverageManufacturingPrice = 0.0m;
                else
                    mcAverageManufacturingPrice = rsTmp.get_Fields("SumPrice").cValue / rsTmp.get_Fields("Quantity").cValue;
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Copies stock and every price column from the DivisionNr 0 row into the booking
        /// division's row for the given variant, inserting when the update changes no row. It
        /// returns true without writing when there is no DivisionNr 0 row, and false when the
        /// insert affects no row.
        /// </summary>
        private bool mbSetValuationFromAllDivisions(ClientInfo oClientInfo, int lVariantID)
        {
            Recordset rsDivision;
            string sWhere, sSQL;
            rsDivision = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductStockInfo", "DivisionNr=0 " + " AND ProductID=" + mlProductID + " AND VariantID=" + lVariantID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (rsDivision.EOF)
                return true;
            while (!rsDivision.EOF)
            {
                sWhere = "Stock=$3$,MeanPurchasePrice=$4$,LastPurchasePrice=$5$,AveragePurchasePrice=$6$,AverageStockPrice=$7$,ValuationPrice=$8$,LastManufacturingPrice=$10$,AverageManufacturingPrice=$11$";
                sWhere = sWhere.Replace("$3$", DataTypeFunctions.Str(rsDivision.get_Item("Stock").cValue));
                sWhere = sWhere.Replace("$4$", DataTypeFunctions.Str(rsDivision.get_Item("MeanPurchasePrice").cValue));
                sWhere = sWhere.Replace("$5$", DataTypeFunctions.Str(rsDivision.get_Item("LastPurchasePrice").cValue));
                sWhere = sWhere.Replace("$6$", DataTypeFunctions.Str(rsDivision.get_Item("AveragePurchasePrice").cValue));
                sWhere = sWhere.Replace("$7$", DataTypeFunctions.Str(rsDivision.get_Item("AverageStockPrice").cValue));
                sWhere = sWhere.Replace("$8$", DataTypeFunctions.Str(rsDivision.get_Item("ValuationPrice").cValue));
                sWhere = sWhere.Replace("$10$", DataTypeFunctions.Str(rsDivision.get_Item("LastManufacturingPrice").cValue));
                sWhere = sWhere.Replace("$11$", DataTypeFunctions.Str(rsDivision.get_Item("AverageManufacturingPrice").cValue));
                // Unlike the other builders, this one inserts only when the update reports 0 rows.
                if (DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sWhere, "DivisionNr=" + mlDivisionNr + " AND ProductID=" + mlProductID + " AND VariantID=" + lVariantID) == 0)
                {
                    sSQL = "Insert tdProductStockInfo (ProductID,DivisionNr,Stock,MeanPurchasePrice,LastPurchasePrice,AveragePurchasePrice,AverageStockPrice,ValuationPrice,VariantID,LastManufacturingPrice,AverageManufacturingPrice) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)";
                    sSQL = sSQL.Replace("$1$", mlProductID.ToString());
                    sSQL = sSQL.Replace("$2$", mlDivisionNr.ToString());
                    sSQL = sSQL.Replace("$3$", DataTypeFunctions.Str(rsDivision.get_Item("Stock").cValue));
                    sSQL = sSQL.Replace("$4$", DataTypeFunctions.Str(rsDivision.get_Item("MeanPurchasePrice").cValue));
                    sSQL = sSQL.Replace("$5$", DataTypeFunctions.Str(rsDivision.get_Item("LastPurchasePrice").cValue));
                    sSQL = sSQL.Replace("$6$", DataTypeFunctions.Str(rsDivision.get_Item("AveragePurchasePrice").cValue));
                    sSQL = sSQL.Replace("$7$", DataTypeFunctions.Str(rsDivision.get_Item("AverageStockPrice").cValue));
                    sSQL = sSQL.Replace("$8$", DataTypeFunctions.Str(rsDivision.get_Item("ValuationPrice").cValue));
                    sSQL = sSQL.Replace("$9$", lVariantID.ToString());
                    sSQL = sSQL.Replace("$10$", DataTypeFunctions.Str(rsDivision.get_Item("LastManufacturingPrice").cValue));
                    sSQL = sSQL.Replace("$11$", DataTypeFunctions.Str(rsDivision.get_Item("AverageManufacturingPrice").cValue));
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) == 0)
                        return false;
                }
                rsDivision.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Passes -1 as the variant.
        /// </summary>
        public static decimal gcGetSupplierPrice(ClientInfo oClientInfo, int lProductID)
        {
            return gcGetSupplierPrice(oClientInfo, lProductID, -1);
        }
        /// <summary>
        /// Net unit price from the product's main supplier. It is the price for quantity 1 at the
        /// booking date, in the internal currency and with the supplier's tax key, divided by the
        /// supplier price unit (0 read as 1), less the discount percent. For example, 120 per 10
        /// units with discount 25 gives 12 × 75 / 100 = 9. It returns 0 when there is no main
        /// supplier.
        /// </summary>
        public static decimal gcGetSupplierPrice(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            decimal cTmp;
            int lTaxGroupID, lTaxKey;
            Recordset rsProduct;
            int lSupplier = 0;
            int lTaxation = 0;
            string sEUCountry = "";
            string sCurrencyUnit;
            decimal cQuantity = 1;

            rsProduct = DataMethods.grsGetDBRecordset(oClientInfo, "MainSupplier", "tdProducts", "ProductID=" + lProductID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsProduct.EOF)
                lSupplier = rsProduct.get_Item("MainSupplier").lValue;
            if (lSupplier == 0)
                return 0.0m;
            rsProduct = null;
            rsProduct = DataMethods.grsGetDBRecordset(oClientInfo, "taxation,taxeucountry", "tdSuppliers", "SupplierID=" + lSupplier, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsProduct.EOF)
            {
                lTaxation = rsProduct.get_Item("taxation").lValue;
                sEUCountry = rsProduct.get_Item("taxeucountry").sValue;
            }
            rsProduct = null;
            // The tax group comes from the supplier's taxation and EU country, and the tax key
            // from that group at the booking date.
            sCurrencyUnit = Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);
            lTaxGroupID = Tax.glGetTaxGroup(oClientInfo, false, lProductID, lTaxation, sEUCountry);
            lTaxKey = Tax.glGetTaxKey(oClientInfo, lTaxGroupID, sEUCountry, oClientInfo.oClientProperties.dtBookingDate);
            decimal cPriceUnit = DataMethods.gcGetDBValue(oClientInfo, "PriceUnit", "tdProductSuppliers", "SupplierID=" + lSupplier + " AND ProductID=" + lProductID, 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (cPriceUnit == 0.0m)
                cPriceUnit = 1.0m;
            // Passed by reference to gcGetProductPrice; the value is not read afterwards.
            int lCreateProductSupplier = 4;
            cTmp = PurchasePrices.gcGetProductPrice(oClientInfo, lSupplier, lProductID, cQuantity, sCurrencyUnit, false, oClientInfo.oClientProperties.dtBookingDate, lTaxKey, ref lCreateProductSupplier, 0.0d, "", lVariantID);
            cTmp = cTmp / cPriceUnit;
            bool bFoundArticle = true;
            decimal cDiscount = PurchasePrices.gcGetProductDiscount(oClientInfo, lSupplier, lProductID, cQuantity, oClientInfo.oClientProperties.dtBookingDate, ref bFoundArticle, "", lVariantID);
            return cTmp * (100 - cDiscount) / 100;
        }
        /// <summary>
        /// Division -1 selects the client's current division.
        /// </summary>
        public static decimal gcGetProductValuationPrice(ClientInfo oClientInfo, int lProductID, int lVariantID)
        {
            return gcGetProductValuationPrice(oClientInfo, lProductID, lVariantID, -1);
        }
        /// <summary>
        /// Reads the stored ValuationPrice of a product. The variant counts only when the product
        /// has VariantPrices set, and the division only when the product is division dependent;
        /// otherwise DivisionNr 0 is read. It returns 0 for product 0 or a missing row.
        /// </summary>
        public static decimal gcGetProductValuationPrice(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr)
        {
            bool bVariant;
            string sWhere;
            bool bDivisionDependency = false;
            if (lProductID == 0)
                return 0.0m;
            if (lVariantID != 0)
            {
                bVariant = DataMethods.glGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
                if (!bVariant)
                    lVariantID = 0;
            }
            if (lDivisionNr == -1)
            {
                lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
            }
            sWhere = "ProductID=" + lProductID + " AND VariantID=" + lVariantID;
            if (lDivisionNr != 0)
                bDivisionDependency = DataMethods.glGetDBValue(oClientInfo, "DivisionDependency", "tdProducts", "ProductID=" + lProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData) != 0;
            if (bDivisionDependency)
                sWhere = sWhere + " AND DivisionNr=" + lDivisionNr;
            else
                sWhere += " AND DivisionNr=0";
            return DataMethods.gcGetDBValue(oClientInfo, "ValuationPrice", "tdProductStockInfo", sWhere, 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Adds a translated user error when the exception text contains "deadlock". Callers still
        /// log, rethrow or return false as before.
        /// </summary>
        private void mDeadlockMsg(ClientInfo oClientInfo, string sErrText)
        {
            if (StringFunctions.InStr(-1, sErrText, "deadlock") > 0)
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Artikelbewertung war während der Verarbeitung von einem anderen Benutzer gesperrt, bitte Verarbeiten Sie erneut."));
        }

        /// <summary>
        /// Maps a price kind to its tdProductStockInfo column. MainSupplier, SetNull and unlisted
        /// values fall back to ValuationPrice.
        /// </summary>
        public static string gsGetValuationPriceField(ClientInfo oClientInfo, wfEnumStockRevenueBase lValuationPriceType)
        {
            string sField = "ValuationPrice";

            if (lValuationPriceType != wfEnumStockRevenueBase.wfStockRevenueBaseMainSupplier)
            {
                switch (lValuationPriceType)
                {
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                        sField = "MeanPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                        sField = "AverageStockPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                        sField = "LastPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                        sField = "AveragePurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                        sField = "CalcPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                        sField = "LastManufacturingPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                        sField = "AverageManufacturingPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                        sField = "CalcPurchasePrice2";
                        break;
                }
            }
            return sField;
        }

        /// <summary>
        /// Recomputes the mean purchase price after a journal position's quantity or price was
        /// edited, working back from the stored mean. Rows from the edited one onward are read
        /// newest first, and each later receipt is taken out. At the edited row the old booking is
        /// swapped for the new one, and then the later rows are replayed forward.
        /// </summary>
        public static decimal gcReCalcMeanPrice(ClientInfo oClientInfo,
            int lJournalWarehouseID,
            int lDivisionNr,
            int lProductID,
            int lMainVariantID,
            decimal cQuantityOld,
            decimal cPriceOld,
            decimal cQuantityNew,
            decimal cPriceNew)
        {
            string sTables;
            string sClause;
            string sWhereClause;
            decimal cWarehouseQuantity;
            decimal cMeanPurchasePrice;
            bool bFlag = false;
            Recordset rsTemp;

            sTables = "tdStockJournalMain sjm " +
                " INNER JOIN tdStockJournalWarehouse sjw ON sjw.JournalMainID=sjm.JournalMainID " +
                " INNER JOIN tdStockSessionPos sp ON sjm.PosID = sp.PosID " +
                " INNER JOIN tdStockMovementTypes smt ON sp.MovementType = smt.MovementID";
            sClause = "sjm.ProductID = " + lProductID;
            // Only journal rows from the edited one onward are needed, because the unwinding
            // starts at the current stored state.
            sClause = sClause.gsClauseAnd("sjw.JournalWarehouseID >= " + lJournalWarehouseID);
            if (lMainVariantID != 0)
            {
                sTables += " INNER JOIN tdProductVariants pv ON sjw.VariantID = pv.VariantID ";
                sClause = sClause.gsClauseAnd("pv.MainVariantID = " + lMainVariantID);
            }
            // For a division, only warehouses linked directly to that division count.
            if (lDivisionNr != 0)
            {
                sTables += " INNER JOIN tdWarehouses w ON w.WarehouseID = sjw.WarehouseID " +
                    " INNER JOIN tdWarehouseDivisions wd ON w.WarehouseID = wd.WarehouseID AND wd.DivisionID =" + lDivisionNr;
            }

            sWhereClause = "DivisionNr=" + lDivisionNr + " AND ProductID=" + lProductID + " AND VariantID=" + lMainVariantID;
            cWarehouseQuantity = DataMethods.gcGetDBValue(oClientInfo, "Stock", "tdProductStockInfo", sWhereClause, 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // It returns 0, which callers read as no result, when the stored stock is not
            // positive.
            if (cWarehouseQuantity <= 0)
                return 0;
            cMeanPurchasePrice = DataMethods.gcGetDBValue(oClientInfo, "MeanPurchasePrice", "tdProductStockInfo", sWhereClause, 0.0m, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Example: stored stock 20 at mean 7. A later receipt of 10 at 8 unwinds to 10 units
            // at (140 − 80) / 10 = 6. The edited receipt of 4 at 5, repriced to 6, gives (60 − 20)
            // / 6 ≈ 6.667 on 6 units, then (40 + 24) / 10 = 6.4. Replaying the later receipt
            // yields (64 + 80) / 20 = 7.2.
            rsTemp = DataMethods.grsGetDBRecordset(oClientInfo, "sjw.QuantityAdded, sjw.QuantityRemoved, sjw.JournalWarehouseID, sjm.Price, smt.TransferWarehouse, smt.AddPosition", sTables, sClause.gsClauseAnd("sjw.JournalWarehouseID>=" + lJournalWarehouseID), "", "sjw.JournalWarehouseID DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsTemp.EOF)
            {
                // At the edited row, positions that are not additions only change the quantity.
                // When the stock at this point does not exceed the old quantity, the new price
                // becomes the mean.
                if (rsTemp.get_Item("JournalWarehouseID").lValue == lJournalWarehouseID)
                {
                    if (rsTemp.get_Item("AddPosition").lValue == 0)
                    {
                        cWarehouseQuantity = cWarehouseQuantity - cQuantityOld + cQuantityNew;
                    }
                    else if (cWarehouseQuantity <= cQuantityOld)
                    {
                        cMeanPurchasePrice = cPriceNew;
                        cWarehouseQuantity = cWarehouseQuantity - cQuantityOld + cQuantityNew;
                    }
                    else
                    {
                        // take back the old booking, then add the new one
                        cMeanPurchasePrice = (cMeanPurchasePrice * cWarehouseQuantity - cQuantityOld * cPriceOld) / (cWarehouseQuantity - cQuantityOld);
                        cWarehouseQuantity -= cQuantityOld;
                        cMeanPurchasePrice = (cMeanPurchasePrice * cWarehouseQuantity + cQuantityNew * cPriceNew) / (cWarehouseQuantity + cQuantityNew);
                        cWarehouseQuantity += cQuantityNew;
                    }
                    // The flag marks that the edited row was found; without it the method returns
                    // 0.
                    bFlag = true;
                    break;
                }
                decimal cQuantityAdded = rsTemp.get_Item("QuantityAdded").cValue;
                decimal cQuantityRemoved = rsTemp.get_Item("QuantityRemoved").cValue;
                // The stock before a row equals the stock after it, minus what it added, plus what
                // it removed.
                decimal cWarehouseQuantityHistory = cWarehouseQuantity + cQuantityRemoved - cQuantityAdded;
                // It returns 0 when the unwound stock would not be positive, because dividing by
                // it would not yield a mean.
                if (cWarehouseQuantityHistory <= 0)
                    return 0;
                // Transfers and removals change only the quantity. Only true receipts are taken
                // out of the mean.
                if (rsTemp.get_Item("TransferWarehouse").lValue == -1)
                {
                    cWarehouseQuantity = cWarehouseQuantityHistory;
                }
                else if (cQuantityRemoved > 0)
                {
                    cWarehouseQuantity = cWarehouseQuantityHistory;
                }
                else if (cQuantityAdded > 0)
                {
                    cMeanPurchasePrice = (cMeanPurchasePrice * cWarehouseQuantity - cQuantityAdded * rsTemp.get_Item("Price").cValue) / cWarehouseQuantityHistory;
                    cWarehouseQuantity = cWarehouseQuantityHistory;
                }
                rsTemp.MoveNext();
            }
            // After the break the cursor stays on the edited row, so MovePrevious steps to the
            // next newer row, and the replay runs up to the newest.
            if (bFlag)
            {
                rsTemp.MovePrevious();
                while (!rsTemp.BOF)
                {
                    decimal cQuantityAdded = rsTemp.get_Item("QuantityAdded").cValue;
                    decimal cQuantityRemoved = rsTemp.get_Item("QuantityRemoved").cValue;
                    // Going forward, the stock after a row is the stock before it minus removals
                    // plus additions.
                    decimal cWarehouseQuantityNext = cWarehouseQuantity - cQuantityRemoved + cQuantityAdded;
                    if (rsTemp.get_Item("TransferWarehouse").lValue == -1)
                    {
                        cWarehouseQuantity = cWarehouseQuantityNext;
                    }
                    else if (cQuantityRemoved > 0)
                    {
                        cWarehouseQuantity = cWarehouseQuantityNext;
                    }
                    else if (cQuantityAdded > 0)
                    {
                        cMeanPurchasePrice = (cMeanPurchasePrice * cWarehouseQuantity + cQuantityAdded * rsTemp.get_Item("Price").cValue) / (cWarehouseQuantity + cQuantityAdded);
                        cWarehouseQuantity = cWarehouseQuantityNext;
                    }
                    rsTemp.MovePrevious();
                }
                return cMeanPurchasePrice;
            }
            else
                return 0;
        }

        /// <summary>
        /// Writes a fresh AverageStockPrice to the DivisionNr 0 row and to each division's row of a
        /// product or main variant, using a temporary instance. Rows without positive stock are
        /// left as they are, and missing rows are not created. It returns true whenever it
        /// completes.
        /// </summary>
        public static bool gbRefreshAverageStockPrice(ClientInfo oClientInfo, int lProductID, int lMainVariantID)
        {
            Valuation oValuation = new Valuation();
            oValuation.mlProductID = lProductID;
            QueryParams qp = new QueryParams();
            qp.AddParamInt("ProductID", lProductID);
            qp.AddParamInt("VariantID", lMainVariantID);
            string sUpdate = "AverageStockPrice=@Price";
            string sUpdateClause = "ProductID=@ProductID AND VariantID=@VariantID AND DivisionNr=@DivisionNr";
            oValuation.mbSetAverageStockPrice(oClientInfo, 0, lMainVariantID);
            if (!oValuation.mbLeaveAverageStockPrice)
            {
                qp.AddParamInt("DivisionNr", 0);
                qp.AddParamCurr("Price", oValuation.mcAverageStockPrice);
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdProductStockInfo", sUpdate, sUpdateClause, qp);
            }
            Recordset rsTmp = DataMethods.grsGetDBRecordset(oClientInfo, "DivisionID", "tdDivisions", "", "", "DivisionID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsTmp.EOF)
            {
                int lDivision = rsTmp.get_Item(0).lValue;
                oValuation.mbSetAverageStockPrice(oClientInfo, lDivision, lMainVariantID);
                if (!oValuation.mbLeaveAverageStockPrice)
                {
                    qp.AddParamInt("DivisionNr", lDivision);
                    qp.AddParamCurr("Price", oValuation.mcAverageStockPrice);
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdProductStockInfo", sUpdate, sUpdateClause, qp);
                }
                rsTmp.MoveNext();
            }
            return true;
        }

        /// <summary>
        /// Copies the booking from oProps into fields. Any exception while reading is logged and
        /// gives false.
        /// </summary>
        private bool mbInit(ClientInfo oClientInfo, DynamicObject oProps)
        {
            try
            {
                mlProductID = oProps.get_lProp("ProductID", 0);
                mcNewQuantity = oProps["NewQuantity"];
                mcNewPrice = oProps["NewPrice"];
                mbAdd = oProps.get_bProp("Add", false);
                mbRemove = oProps.get_bProp("Remove", false);
                mbChangeEK = oProps.get_bProp("ChangeEK", false);
                mbChangeManufacturing = oProps.get_bProp("ChangeManufacturing", false);
                mlWarehouseID = oProps.get_lProp("WarehouseID", 0);
                int lVariantID = oProps.get_lProp("VariantID", 0);
                // The variant is stored as its main variant, so every later query works on the
                // main variant's rows.
                mlVariantID = Stock.StockVariants.StockVariant.glGetMainVariantID(oClientInfo, mlProductID, lVariantID);
                mbPositionChanged = oProps.get_bProp("Changed", false);
                mbFromInvoice = oProps.get_bProp("FromInvoice", false);
                mbTransferWarehouse = oProps.get_bProp("TransferWarehouse", false);
                mcMainOldPrice = oProps["MainOldPrice"];
                mcMainNewPrice = oProps["MainNewPrice"];
                mcMainOldQuantity = oProps["MainOldQuantity"];
                mcMainNewQuantity = oProps["MainNewQuantity"];
                mlJournalMainID = oProps.get_lProp("JournalMainID", 0);
                mlJournalWarehouseID = oProps.get_lProp("JournalWarehouseID", 0);
                mlDivisionNr = oProps.get_lProp("DivisionNr", 0);
                return true;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("wfStockValuation.Valuation.mbInit:" + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Reads the cached name and value rows of tdStockProperties into the matching setting
        /// fields. Unknown names are ignored, settings without a row keep their current field
        /// values, and any exception gives false.
        /// </summary>
        private bool mbInitStockProperties(ClientInfo oClientInfo)
        {
            try
            {
                Recordset rsStockProp = DataMethods.grsGetDBRecordsetCache(oClientInfo, "PropertyName,PropertyValue", "tdStockProperties", "", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsStockProp.EOF)
                {
                    switch (rsStockProp.get_Item("PropertyName").sValue)
                    {
                        case "OnlyAllDivisions":
                            mbOnlyAllDivisions = rsStockProp.get_Item("PropertyValue").bValue;
                            break;
                        case "IgnoreAverageStockPrice":
                            mbIgnoreAverageStockPrice = rsStockProp.get_Item("PropertyValue").bValue;
                            break;
                        case "IgnoreLastPurchasePrice":
                            mbIgnoreLastPurchasePrice = rsStockProp.get_Item("PropertyValue").bValue;
                            break;
                        case "IgnoreAveragePurchasePrice":
                            mbIgnoreAveragePurchasePrice = rsStockProp.get_Item("PropertyValue").bValue;
                            break;
                        case "IgnoreUseLastManufacturingPrice":
                            mbIgnoreLastManufacturingPrice = rsStockProp.get_Item("PropertyValue").bValue;
                            break;
                        case "IgnoreUseAverageManufacturingPrice":
                            mbIgnoreAverageManufacturingPrice = rsStockProp.get_Item("PropertyValue").bValue;
                            break;
                        case "StockValuationPurchasePriceType":
                            mlStockValuationPurchasePriceType = rsStockProp.get_Item("PropertyValue").lValue;
                            break;
                        case "ChangeMEKOnNegativeQuantities":
                            mlChangeMEKOnNegativeQuantities = rsStockProp.get_Item("PropertyValue").lValue;
                            break;
                    }
                    rsStockProp.MoveNext();
                }
                rsStockProp.Close();
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Applies the booking to one stock info row: DivisionNr 0 when bAllDivisions is set,
        /// otherwise lDivision, then the booking division, then the client's division. It
        /// recomputes prices, builds the update from Add or Remove and the revenue base, inserts
        /// when no single row was updated, fills a zero ValuationPrice, and mirrors the DivisionNr
        /// 0 row into tdProducts. Failures are logged and give false.
        /// </summary>
        private bool mbSetProductInfo(ClientInfo oClientInfo, bool bAllDivisions, int lVariantID, int lDivision)
        {
            decimal multiplicator;
            string sSQL;
            string sWhere = "";
            wfEnumStockRevenueBase lRevenueBase;
            if (bAllDivisions)
            {
                lDivision = 0;
            }
            else if (lDivision == 0)
            {
                lDivision = mlDivisionNr;
                if (lDivision == 0)
                    lDivision = oClientInfo.oClientProperties.lDivisionNr;
            }
            try
            {
                // Last and average prices are computed before mbSetMeanPurchasePrice, because its
                // replacement case reads them.
                if (!mbIgnoreLastPurchasePrice)
                {
                    if (mbAdd && mbChangeEK)
                    {
                        if (!mbSetLastPurchasePrice(oClientInfo, bAllDivisions, lVariantID))
                        {
                            oClientInfo.LogSysEvent("mbSetProductInfo - mbSetLastPurchasePrice (" + bAllDivisions + "," + lVariantID + ")");
                            return false;
                        }
                    }
                }
                if (!mbIgnoreLastManufacturingPrice)
                {
                    if (mbAdd && mbChangeManufacturing)
                    {
                        if (!mbSetLastManufacturingPrice(oClientInfo, bAllDivisions, lVariantID))
                        {
                            oClientInfo.LogSysEvent("mbSetProductInfo - mbSetLastManufacturingPrice (" + bAllDivisions + "," + lVariantID + ")");
                            return false;
                        }
                    }
                }
                // The average stock price is recomputed for receipts and removals alike.
                if (!mbIgnoreAverageStockPrice)
                {
                    if (!mbSetAverageStockPrice(oClientInfo, lDivision, lVariantID))
                    {
                        oClientInfo.LogSysEvent("mbSetProductInfo - mbSetAverageStockPrice (" + bAllDivisions + "," + lVariantID + ")");
                        return false;
                    }
                }
                if (mbAdd)
                {
                    if (!mbIgnoreAveragePurchasePrice)
                    {
                        if (mbChangeEK)
                        {
                            if (!mbSetAveragePurchasePrice(oClientInfo, bAllDivisions, lVariantID))
                            {
                                oClientInfo.LogSysEvent("mbSetProductInfo - mbSetAveragePurchasePrice (" + bAllDivisions + "," + lVariantID + ")");
                                return false;
                            }
                        }
                    }
                    if (!mbIgnoreAverageManufacturingPrice)
                    {
                        if (mbChangeManufacturing)
                        {
                            if (!mbSetAverageManufacturingPrice(oClientInfo, bAllDivisions, lVariantID))
                            {
                                oClientInfo.LogSysEvent("mbSetProductInfo - mbSetAverageManufacturingPrice (" + bAllDivisions + "," + lVariantID + ")");
                                return false;
                            }
                        }
                    }
                }
                // The mean is computed only for receipts; removals keep the stored mean.
                if (mbAdd)
                {
                    if (!mbSetMeanPurchasePrice(oClientInfo, bAllDivisions))
                    {
                        oClientInfo.LogSysEvent("mbSetProductInfo - mbSetMeanPurchasePrice (" + bAllDivisions + ")");
                        return false;
                    }
                }
                // Handlers receive this instance and can change the price fields through the gc
                // setters before the SQL is built.
                DynamicObject oProps = new DynamicObject();
                oProps.set_Prop("Valuation", this);
                oProps.set_Prop("AllDivisions", bAllDivisions);
                oProps.set_Prop("VariantID", lVariantID);
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "StockValuation", "SetProductInfo_ProductStockInfo", "", oProps);
                if (mbAdd)
                {
                    sWhere = "Stock=Stock + " + Str(mcNewQuantity);
                    // The calc-price replacements copy the column value inside the database
                    // instead of using the field.
                    if (!mbLeaveMeanPurchasePrice)
                    {
                        if (mnReplaceType == wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice)
                            sWhere += ",MeanPurchasePrice=CalcPurchasePrice";
                        else if (mnReplaceType == wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2)
                            sWhere += ",MeanPurchasePrice=CalcPurchasePrice2";
                        else
                            sWhere += ",MeanPurchasePrice=" + Str(mcMeanPurchasePrice);
                    }
                    if (mbChangeEK)
                    {
                        if (!mbIgnoreLastPurchasePrice)
                            sWhere += ",LastPurchasePrice=" + Str(mcLastPurchasePrice);
                        if (!mbIgnoreAveragePurchasePrice)
                            sWhere += ",AveragePurchasePrice=" + Str(mcAveragePurchasePrice);
                    }
                    if (mbChangeManufacturing)
                    {
                        if (!mbIgnoreLastManufacturingPrice)
                            sWhere += ",LastManufacturingPrice=" + Str(mcLastManufacturingPrice);
                        if (!mbIgnoreAverageManufacturingPrice)
                            sWhere += ",AverageManufacturingPrice=" + Str(mcAverageManufacturingPrice);
                    }
                    // The average stock price is written only when positive stock was found and
                    // the setting does not ignore it.
                    if (!mbLeaveAverageStockPrice)
                    {
                        if (!mbIgnoreAverageStockPrice)
                            sWhere += ",AverageStockPrice=" + Str(mcAverageStockPrice);
                    }
                }
                // A removal replaces the Add text and lowers Stock.
                if (mbRemove)
                {
                    sWhere = "Stock=Stock - " + Str(mcNewQuantity);
                    if (!mbLeaveAverageStockPrice)
                    {
                        if (!mbIgnoreAverageStockPrice)
                            sWhere += ",AverageStockPrice=" + Str(mcAverageStockPrice);
                    }
                }
                // The revenue base sets ValuationPrice. Most bases update it only on the matching
                // kind of receipt. The calc bases copy their column on every call. Average stock
                // uses the stored column when the average was left unchanged, and an unknown base
                // writes 0.
                lRevenueBase = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "RevenueBase", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                switch (lRevenueBase)
                {
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                        if (mbAdd & !mbLeaveMeanPurchasePrice)
                            sWhere += ",ValuationPrice = " + Str(mcMeanPurchasePrice);
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                        if (mbChangeEK & mbAdd)
                            sWhere += ",ValuationPrice = " + Str(mcLastPurchasePrice);
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                        if (mbLeaveAverageStockPrice)
                            sWhere += ",ValuationPrice = AverageStockPrice";
                        else
                            sWhere += ",ValuationPrice = " + Str(mcAverageStockPrice);
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                        if (mbChangeEK && mbAdd)
                            sWhere += ",ValuationPrice = " + Str(mcAveragePurchasePrice);
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                        sWhere += ",ValuationPrice = CalcPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                        sWhere += ",ValuationPrice = CalcPurchasePrice2";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                        if (mbChangeManufacturing && mbAdd)
                            sWhere += ",ValuationPrice = " + Str(mcLastManufacturingPrice);
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                        if (mbChangeManufacturing && mbAdd)
                            sWhere += ",ValuationPrice = " + Str(mcAverageManufacturingPrice);
                        break;
                    default:
                        sWhere += ",ValuationPrice = 0";
                        break;
                }
                string sUpdate;
                if (bAllDivisions)
                    sUpdate = "DivisionNr=0 AND ProductID=" + mlProductID;
                else
                    sUpdate = "DivisionNr=" + lDivision + " AND ProductID=" + mlProductID;
                sUpdate += " AND VariantID=" + lVariantID;
                // If the SET text is empty, both the update and the insert are skipped; this
                // happens when neither Add nor Remove is set and the revenue base adds nothing.
                if (!string.IsNullOrEmpty(sWhere) && DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sWhere, sUpdate) != 1)
                {
                    // A receipt inserts all price columns. A removal inserts negative stock
                    // without the mean, last and average purchase prices.
                    if (mbAdd)
                    {
                        sSQL = "Insert tdProductStockInfo (ProductID,DivisionNr,Stock,MeanPurchasePrice,LastPurchasePrice,AveragePurchasePrice,AverageStockPrice,ValuationPrice,VariantID,LastManufacturingPrice,AverageManufacturingPrice) VALUES($1$,$2$,$3$,$4$,$5$,$6$,$7$,$8$,$9$,$10$,$11$)";
                        multiplicator = 1;
                    }
                    else
                    {
                        sSQL = "Insert tdProductStockInfo (ProductID,DivisionNr,Stock,AverageStockPrice,ValuationPrice,VariantID,LastManufacturingPrice,AverageManufacturingPrice) VALUES($1$,$2$,$3$,$7$,$8$,$9$,$10$,$11$)";
                        multiplicator = -1;
                    }
                    sSQL = sSQL.Replace("$1$", mlProductID.ToString());
                    if (bAllDivisions)
                        sSQL = sSQL.Replace("$2$", "0");
                    else
                        sSQL = sSQL.Replace("$2$", lDivision.ToString());
                    sSQL = sSQL.Replace("$3$", Str(multiplicator * mcNewQuantity));
                    sSQL = sSQL.Replace("$4$", Str(mcMeanPurchasePrice));
                    sSQL = sSQL.Replace("$5$", Str(mcLastPurchasePrice));
                    sSQL = sSQL.Replace("$6$", Str(mcAveragePurchasePrice));
                    sSQL = sSQL.Replace("$7$", Str(mcAverageStockPrice));
                    // In the insert, the calc revenue bases and unlisted bases get ValuationPrice
                    // 0, which the null-valuation step below may then fill.
                    switch (lRevenueBase)
                    {
                        case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                            sSQL = sSQL.Replace("$8$", Str(mcMeanPurchasePrice));
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                            sSQL = sSQL.Replace("$8$", Str(mcAverageStockPrice));
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                            sSQL = sSQL.Replace("$8$", Str(mcLastPurchasePrice));
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                            sSQL = sSQL.Replace("$8$", Str(mcAveragePurchasePrice));
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                            sSQL = sSQL.Replace("$8$", Str(mcLastManufacturingPrice));
                            break;
                        case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                            sSQL = sSQL.Replace("$8$", Str(mcAverageManufacturingPrice));
                            break;
                        default:
                            sSQL = sSQL.Replace("$8$", "0");
                            break;
                    }
                    sSQL = sSQL.Replace("$9$", lVariantID.ToString());
                    sSQL = sSQL.Replace("$10$", Str(mcLastManufacturingPrice));
                    sSQL = sSQL.Replace("$11$", Str(mcAverageManufacturingPrice));
                    if (DataMethods2.glDBExecute(oClientInfo, sSQL) != 1)
                    {
                        oClientInfo.LogSysEvent("mbSetProductInfo - sSQL - " + sSQL);
                        return false;
                    }
                }
                // A ValuationPrice still at 0 takes the column named by ReplaceNullValuation.
                // MainSupplier here asks for the supplier price of the current variant.
                mnReplaceNullValuation = (wfEnumStockRevenueBase)DataMethods.glGetDBValue(oClientInfo, "ReplaceNullValuation", "tdProducts", "ProductID=" + mlProductID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                switch (mnReplaceNullValuation)
                {
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMeanPurchasePrice:
                        sSQL = "ValuationPrice = MeanPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageStockPrice:
                        sSQL = "ValuationPrice = AverageStockPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastPurchasePrice:
                        sSQL = "ValuationPrice = LastPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAveragePurchasePrice:
                        sSQL = "ValuationPrice = AveragePurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseAverageManufacturingPrice:
                        sSQL = "ValuationPrice = AverageManufacturingPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseLastManufacturingPrice:
                        sSQL = "ValuationPrice = LastManufacturingPrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice:
                        sSQL = "ValuationPrice = CalcPurchasePrice";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseCalcPrice2:
                        sSQL = "ValuationPrice = CalcPurchasePrice2";
                        break;
                    case wfEnumStockRevenueBase.wfStockRevenueBaseMainSupplier:
                        sSQL = "ValuationPrice = " + Str(gcGetSupplierPrice(oClientInfo, mlProductID, mlVariantID));
                        break;
                    default:
                        sSQL = "";
                        break;
                }
                if (sSQL.bIsNotNullOrEmpty())
                    DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", sSQL, sUpdate + " AND ValuationPrice=0");
                // Only the all-divisions pass updates tdProducts, from the VariantID 0 row even on
                // a variant pass. Unlike the other steps, a failed update here fails the call.
                if (bAllDivisions)
                {
                    sWhere = "ValuationPrice=ISNULL(psi.ValuationPrice,0), Stock = ISNULL(psi.Stock, 0)" +
                        "FROM tdProducts p LEFT JOIN tdProductStockInfo psi ON p.ProductID = psi.ProductID" +
                        " AND psi.DivisionNr = 0 AND psi.VariantID = 0";
                    sUpdate = "p.ProductID=$1$";
                    sWhere = sWhere.Replace("$1$", mlProductID.ToString());
                    sUpdate = sUpdate.Replace("$1$", mlProductID.ToString());
                    if (DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sWhere, sUpdate) != 1)
                    {
                        oClientInfo.LogSysEvent("mbSetProductInfo - Set : " + sWhere + " Clause:" + sUpdate);
                        return false;
                    }
                }
                return true;
            }
            catch (Exception ex)
            {
                mDeadlockMsg(oClientInfo, ex.Message);
                return false;
            }
        }
    }
}
