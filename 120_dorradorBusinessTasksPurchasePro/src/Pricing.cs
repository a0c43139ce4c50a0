/*
 * Builds, for purchase proposals, a keyed collection of supplier price entries per product and
 * quantity tier, and picks the cheapest supplier from it. gcolGetScaledPrices reads the
 * product-supplier links and finds the supplier of the latest type 3 purchase order. It hands each
 * link row to mAddColEntries, which creates one PricePos for quantity 1 plus one per tier quantity
 * found in supplier prices, supplier discounts and the price-group discount matrix. moGetColEntry
 * fills each entry with price, discount and net unit price from mcGetDeliveryPrice.
 * glGetCheapestSupplier walks that collection, converts the ordered quantity into each supplier's
 * purchase unit and compares totals for the tiers the quantity reaches, while gsGetMinQuantityText
 * checks an ordered quantity against minimum and bundle quantities.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.ProductUnits;
using dorrador.BusinessTasks.Purchase.Prices;

namespace dorrador.BusinessTasks.Purchase.Proposals
{
    /// <summary>
    /// One priced offer of a supplier for a product at one tier quantity, built by moGetColEntry
    /// and stored in the collection under sKey.
    /// </summary>
    public class PricePos
    {
        public int lSupplierID;
        public int lProductID;
        public int lProcurementTime;
        public string sProductNumber;
        public string sProductMatchcode;
        public string sSupplierNumber;
        public string sSupplierMatchcode;
        /// <summary>
        /// Set to "x" when the product's main supplier is this supplier, otherwise empty;
        /// sIsLastSupplier uses the same marker for the supplier of the latest type 3 purchase
        /// order.
        /// </summary>
        public string sIsMainSupplier;
        public string sIsLastSupplier;
        /// <summary>
        /// Tier quantity this entry is priced for, 1 for the _Main entry; cPrice and cDiscount are
        /// fetched for this quantity.
        /// </summary>
        public decimal cQuantity;
        public decimal cMinQuantity;
        public decimal cDiscount;
        public decimal cPrice;
        /// <summary>
        /// Number of units cPrice refers to; mcGetDeliveryPrice treats 0 as 1.
        /// </summary>
        public decimal cPriceUnit;
        /// <summary>
        /// Net price for a single unit after discount, as computed by mcGetDeliveryPrice.
        /// </summary>
        public decimal cDeliveryPrice;
        /// <summary>
        /// Set to true only by glGetCheapestSupplier, on the winning entry.
        /// </summary>
        public bool bCheapest;
        public string sPurchaseUnit;
        /// <summary>
        /// Collection key: ProductID_SupplierID_Main for the quantity 1 entry,
        /// ProductID_SupplierID_Quantity for tier entries.
        /// </summary>
        public string sKey;
        public string sCurrUnit;
        public int lVariantID;
        public int lPriceDecimals;
        public DateTime dtPriceDate;
    }

    public class Pricing
    {
        /// <summary>
        /// Passing -1 for a parameter drops that ID filter and instead limits the rows to active
        /// suppliers or active products; a given ID restricts the query to that supplier or product
        /// without checking its active flag. The entries of each product-supplier row are added
        /// consecutively, which glGetCheapestSupplier relies on when it converts quantities once
        /// per supplier.
        /// </summary>
        public static Collection gcolGetScaledPrices(ref ClientInfo oClientInfo, int lProdID = -1, int lSupplierID = -1)
        {
            Recordset rs;
            string sClause = "";
            Collection col = new Collection();

            if (lSupplierID == -1)
                sClause = sClause.gsClauseAnd("s.InActive=0");
            else
                sClause = sClause.gsClauseAnd("ps.SupplierID=" + lSupplierID.ToString());
            if (lProdID == -1)
                sClause = sClause.gsClauseAnd("p.InActive=0");
            else
                sClause = sClause.gsClauseAnd("ps.ProductID=" + lProdID.ToString());

            rs = DataMethods.grsGetDBRecordset(
                oClientInfo,
                "ps.SupplierID, ps.ProductID, s.SupplierNumber, a.Matchcode, ps.ProcurementTime, " +
                " p.ProductNumber, p.Matchcode as ProdMatch,p.MainSupplier, ps.PurchaseUnit, ps.PriceDate, ps.PriceUnit, ps.CurrUnit, " +
                " p.PriceGroup, ps.PriceDecimals, ps.MinQuantity",
                "tdProductSuppliers ps " +
                " INNER JOIN tdProducts p ON ps.ProductID=p.ProductID" +
                " INNER JOIN tdSuppliers s ON ps.SupplierID=s.SupplierID " +
                " INNER JOIN tdAddresses a ON s.AddressID=a.AddressID",
                sClause,
                "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // and ... der ewige Lieferant

            var oParams = new QueryParams();
            // The last supplier is the supplier of the purchase order with the highest OrderID
            // among type 3 orders containing the product, with 0 passed as the fallback value.
            oParams.AddParam("ProductID", lProdID);
            int lLastSupplierID = DataMethods.glGetDBValuePQ(
                oClientInfo,
                "po.SupplierID",
                " (select max(pos.orderid) as OrderID from tdpurchaseorderpos as pos inner join tdPurchaseOrders as po on po.OrderID = pos.orderid where po.ordertype = 3 and pos.productid = @ProductID ) as LastOrder" +
                " inner join tdPurchaseOrders as po on po.OrderID = LastOrder.OrderID", "", oParams, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Each link row adds its main entry and all its tier entries before the next row is
            // read.
            while (!rs.EOF)
            {
                mAddColEntries(oClientInfo, rs, col, lLastSupplierID);
                rs.MoveNext();
            }

            return col;
        }

        /// <summary>
        /// Adds the quantity 1 entry under the _Main key, then one entry for each further quantity
        /// found in three sources for the current row's product and supplier, each read in
        /// ascending Quantity order. Quantity 1 is skipped in the loops because the _Main entry
        /// already covers it.
        /// </summary>
        private static void mAddColEntries(ClientInfo oClientInfo, Recordset rs, Collection oCol, int lLastSupplierID)
        {
            PricePos oPricePos;
            oPricePos = moGetColEntry(oClientInfo, rs, 1, lLastSupplierID);
            // glGetCheapestSupplier looks up this _Main key to find a supplier's purchase unit.
            oPricePos.sKey = (oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_Main");
            oCol.Add(oPricePos, oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_Main");

            // Preisstaffeln
            Recordset rsDummy = DataMethods.grsGetDBRecordset(
                oClientInfo,
                "Quantity",
                "tdProductSupplierPrices",
                "ProductID=" + rs["ProductID"].lValue.ToString() + " AND SupplierID=" + rs["SupplierID"].lValue.ToString(),
                "",
                "Quantity",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsDummy.EOF)
            {
                if (rsDummy[0].cValue != 1)
                {
                    oPricePos = moGetColEntry(oClientInfo, rs, rsDummy[0].cValue, lLastSupplierID);
                    // The same quantity can occur in more than one source and then yields the same
                    // key; an Add that throws is ignored and the loop goes on.
                    try
                    {
                        oPricePos.sKey = (oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_" + oPricePos.cQuantity.ToString());
                        oCol.Add(oPricePos, oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_" + oPricePos.cQuantity.ToString());
                    }
                    catch
                    {
                    }
                }
                rsDummy.MoveNext();
            }

            // Discount tiers can add quantities without a price tier of their own; moGetColEntry
            // still looks up the price for that quantity.
            rsDummy = DataMethods.grsGetDBRecordset(
                    oClientInfo,
                    "Quantity",
                    "tdProductSupplierDiscounts",
                    "ProductID=" + rs.get_Item("ProductID").lValue.ToString() + " AND SupplierID=" + rs.get_Item("SupplierID").lValue.ToString(),
                    "",
                    "Quantity",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsDummy.EOF)
            {
                if (rsDummy[0].cValue != 1)
                {
                    oPricePos = moGetColEntry(oClientInfo, rs, rsDummy[0].cValue, lLastSupplierID);
                    try
                    {
                        oPricePos.sKey = (oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_" + oPricePos.cQuantity.ToString());
                        oCol.Add(oPricePos, oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_" + oPricePos.cQuantity.ToString());
                    }
                    catch
                    {
                    }
                }
                rsDummy.MoveNext();
            }

            // Mengenrabatt auf Preisgruppe kann an Lieferanten vergeben werden
            if (rs["PriceGroup"].sValue.bIsNotNullOrEmpty())
            {
                // Only quantities from this supplier's discount matrices whose PriceGroupProduct
                // equals the product's price group are added.
                rsDummy = DataMethods.grsGetDBRecordset(
                    oClientInfo,
                    "Quantity",
                    "tdSupplierDiscountMainMatrix mm " +
                    " INNER JOIN tdSupplierDiscountMatrix m ON mm.MainMatrixID=m.MainMatrixID",
                    "mm.SupplierID=" + rs["SupplierID"].lValue.ToString() + " AND m.PriceGroupProduct=" + rs["PriceGroup"].sValue.gs2Sql(),
                    "",
                    "Quantity",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsDummy.EOF)
                {
                    if (rsDummy[0].cValue != 1)
                    {
                        oPricePos = moGetColEntry(oClientInfo, rs, rsDummy[0].cValue, lLastSupplierID);
                        try
                        {
                            oPricePos.sKey = (oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_" + oPricePos.cQuantity.ToString());
                            oCol.Add(oPricePos, oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_" + oPricePos.cQuantity.ToString());
                        }
                        catch
                        {
                        }
                    }
                    rsDummy.MoveNext();
                }
            }
        }

        /// <summary>
        /// Builds one PricePos from the current row of rs for the given tier quantity without
        /// moving rs. Price and discount come from PurchasePrices at the client's booking date in
        /// the supplier's purchase unit.
        /// </summary>
        private static PricePos moGetColEntry(ClientInfo oClientInfo, Recordset rs, decimal cQuantity, int lLastSupplierID)
        {
            PricePos oPricePos = new PricePos();

            // moPricePos refers to the same object as oPricePos, so every assignment below fills
            // the returned entry.
            PricePos moPricePos = oPricePos;

            if (rs.get_Fields("MainSupplier").lValue == rs.get_Fields("SupplierID").lValue)
            {
                moPricePos.sIsMainSupplier = "x";
            }
            else
            {
                moPricePos.sIsMainSupplier = "";
            }

            if (lLastSupplierID == rs.get_Fields("SupplierID").lValue)
            {
                moPricePos.sIsLastSupplier = "x";
            }
            else
            {
                moPricePos.sIsLastSupplier = "";
            }

            moPricePos.sSupplierNumber = rs.get_Fields("SupplierNumber").sValue;
            moPricePos.sSupplierMatchcode = rs.get_Fields("Matchcode").sValue;
            moPricePos.lProcurementTime = rs.get_Fields("ProcurementTime").lValue;
            moPricePos.sProductNumber = rs.get_Fields("ProductNumber").sValue;
            moPricePos.sProductMatchcode = rs.get_Fields("ProdMatch").sValue;
            moPricePos.sPurchaseUnit = rs.get_Fields("PurchaseUnit").sValue;
            moPricePos.dtPriceDate = rs.get_Item("PriceDate").dtValue;
            moPricePos.lProductID = rs.get_Item("ProductID").lValue;
            moPricePos.lSupplierID = rs.get_Item("SupplierID").lValue;
            moPricePos.cQuantity = cQuantity;
            moPricePos.cPriceUnit = rs.get_Item("PriceUnit").cValue;

            // bScaled and lTypeID only receive by-ref outputs of the price and discount calls and
            // are not read afterwards.
            bool bScaled = false;
            int lTypeID = 0;
            moPricePos.cPrice = PurchasePrices.gcGetProductPrice(oClientInfo, moPricePos.lSupplierID, moPricePos.lProductID,
                            moPricePos.cQuantity, "", false, oClientInfo.oClientProperties.dtBookingDate, 0, ref lTypeID, 0, moPricePos.sPurchaseUnit);

            moPricePos.cDiscount = PurchasePrices.gcGetProductDiscount(oClientInfo, moPricePos.lSupplierID, moPricePos.lProductID,
                                                                moPricePos.cQuantity, oClientInfo.oClientProperties.dtBookingDate, ref bScaled, moPricePos.sPurchaseUnit);

            moPricePos.sCurrUnit = rs.get_Item("CurrUnit").sValue;
            moPricePos.lPriceDecimals = rs.get_Item("PriceDecimals").lValue;
            moPricePos.cMinQuantity = rs.get_Item("MinQuantity").cValue;
            // Must stay after the price, discount and price unit assignments; mcGetDeliveryPrice
            // also replaces a zero quantity or price unit on this entry with 1.
            moPricePos.cDeliveryPrice = mcGetDeliveryPrice(oPricePos);

            moPricePos.bCheapest = false;

            return oPricePos;
        }

        /// <summary>
        /// Returns a code and a value separated by a semicolon: MQ;min when the minimum quantity
        /// exceeds cQuantity, else BQ;rounded when cQuantity is not a whole multiple of the bundle
        /// quantity, else OK;. Minimum and bundle quantity are read from the product-supplier link
        /// and, when sUnit is given, converted using the stored purchase unit and sUnit, so
        /// cQuantity is compared in sUnit.
        /// </summary>
        public static string gsGetMinQuantityText(ClientInfo oClientInfo, int lSupplierID, int lProductID, decimal cQuantity, string sUnit)
        {
            decimal cMinQuantity = DataMethods.gcGetDBValue(
                oClientInfo,
                "MinQuantity",
                "tdProductSuppliers",
                "ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString(),
                0,
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            string sPurchaseUnit = DataMethods.gsGetDBValue(
                oClientInfo,
                "PurchaseUnit",
                "tdProductSuppliers",
                "ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The minimum check runs first, so when both checks would fail only MQ is returned.
            if (cMinQuantity > 0)
            {
                if (!String.IsNullOrEmpty(sUnit))
                    ProductUnit.gbConvertUnitToUnit(oClientInfo, cMinQuantity, sPurchaseUnit, lProductID, ref cMinQuantity, "", sUnit);
                if (cMinQuantity > cQuantity)
                    return "MQ;" + cMinQuantity.gsCStr();
            }

            decimal cBundleQuantity = DataMethods.gcGetDBValue(oClientInfo,
                                                               "BundleQuantity",
                                                               "tdProductSuppliers",
                                                               "ProductID=" + lProductID.ToString() + " AND SupplierID=" + lSupplierID.ToString(),
                                                               0,
                                                               dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (cBundleQuantity > 0)
            {
                if (!String.IsNullOrEmpty(sUnit))
                    ProductUnit.gbConvertUnitToUnit(oClientInfo, cBundleQuantity, sPurchaseUnit, lProductID, ref cBundleQuantity, "", sUnit);

                decimal cModuloQuantity = 0;

                // Checked again because the unit conversion may change the value; this keeps the
                // division below from dividing by zero.
                if (cBundleQuantity > 0)
                {
                    // Rounds cQuantity up to the next multiple of the bundle: bundle 12 and
                    // quantity 30 give Fix(2.5)=2 and 24, which is below 30, so 36 and BQ;36;
                    // quantity 24 stays 24 and passes.
                    cModuloQuantity = (cBundleQuantity * DataTypeFunctions.Fix(cQuantity / cBundleQuantity).glCInt());
                    if (cModuloQuantity < cQuantity)
                        cModuloQuantity = cModuloQuantity + cBundleQuantity;
                }

                if (cModuloQuantity > cQuantity)
                    return "BQ;" + cModuloQuantity.gsCStr();
            }
            return "OK;";
        }

        /// <summary>
        /// Return cheapest supplier
        /// <param name="lProdID">Product id</param>
        /// <param name="cQuant">Quantity to order</param>
        /// <param name="sUnit">Unit of Quantity</param>
        /// </summary>
        /// <returns></returns>
        public static int glGetCheapestSupplier(ClientInfo oClientInfo, ref int lProdID, ref decimal cQuant, ref string sUnit)
        {
            Collection col = null;
            // Passes a null collection so the full overload loads the prices for lProdID itself.
            return glGetCheapestSupplier(oClientInfo, ref lProdID, ref cQuant, ref sUnit, ref col);
        }

        /// <summary>
        /// Returns the ID of the supplier with the lowest positive total for cQuant of lProdID, or
        /// -1 when no entry qualifies, and sets bCheapest on the winning entry. A null colPrices is
        /// loaded for the product and handed back through the ref parameter; a passed collection
        /// needs the _Main entry of every supplier it holds.
        /// </summary>
        public static int glGetCheapestSupplier(ClientInfo oClientInfo, ref int lProdID, ref decimal cQuant, ref string sUnit, ref Collection colPrices)
        {
            int lCheapestSupplier = 0;
            decimal cCheapest, cDeliveryPrice;

            BatchPos oBatchPos = new BatchPos();
            int lLastSupplierID, i;
            string sKey = "";

            oBatchPos.cQuantity = cQuant;
            oBatchPos.lProductID = lProdID;
            oBatchPos.sBaseUnit = DataMethods.gsGetDBValue(
                oClientInfo,
                "BaseUnit",
                "tdProducts",
                "ProductID=" + lProdID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (colPrices == null)
                colPrices = gcolGetScaledPrices(ref oClientInfo, lProdID);

            // lLastSupplierID here only tracks the supplier of the previous entry so conversion
            // runs once per run of entries for a supplier; cCheapest -1 means no candidate yet.
            lLastSupplierID = -1;
            cCheapest = -1;

            i = 0;
            foreach (PricePos oPricePos in colPrices)
            {
                if (lLastSupplierID != oPricePos.lSupplierID)
                {
                    // Auf die Basiseinheit des Lieferanten konvertieren
                    oBatchPos.cQuantity = cQuant;
                    // Each supplier starts again from the ordered quantity in sUnit, converted to
                    // that supplier's purchase unit from its _Main entry; the result is read back
                    // from oBatchPos.cQuantity.
                    ProposalBatches.gbConvertQuantity(oClientInfo, oBatchPos, sUnit, ((PricePos)colPrices[oPricePos.lProductID.ToString() + "_" + oPricePos.lSupplierID.ToString() + "_Main"]).sPurchaseUnit);
                    lLastSupplierID = oPricePos.lSupplierID;
                }
                // Quantities below 1 after conversion are raised to 1.
                if (oBatchPos.cQuantity < 1) oBatchPos.cQuantity = 1;

                // Only tiers the order quantity reaches are compared; for 100 units, tiers 1 and
                // 50 qualify but 200 does not.
                if (oPricePos.cQuantity <= oBatchPos.cQuantity)
                {
                    cDeliveryPrice = mcGetDeliveryPrice(oPricePos);
                    cDeliveryPrice = cDeliveryPrice * oBatchPos.cQuantity;
                    // Totals of 0 or less are skipped, and a tie keeps the earlier entry because
                    // the comparison is strict. Example: tier 1 at net 10 gives 1000 for 100
                    // units, tier 50 at net 9 gives 900 and wins.
                    if ((cDeliveryPrice > 0) && ((cCheapest == -1) || (cDeliveryPrice < cCheapest)))
                    {
                        cCheapest = cDeliveryPrice;
                        lCheapestSupplier = oPricePos.lSupplierID;
                        // Price-Entry merken
                        sKey = oPricePos.sKey;
                    }
                }
                i++;
            }

            if (cCheapest == -1)
                return -1;
            else
            {
                ((PricePos)colPrices[sKey]).bCheapest = true;
                return lCheapestSupplier;
            }
        }

        /// <summary>
        /// Builds a WHERE clause with a trailing space, including each ID only when it is above -1
        /// and prefixing column names with sPrefix and a dot when given; with both IDs at -1 it
        /// returns an empty string. Example: 5, -1 and "ps" give "WHERE ps.SupplierID=5 ".
        /// </summary>
        private static string msGetClause(ref int lSupID, ref int lProdID, string sPrefix = "")
        {
            string sClause = "";

            if (sPrefix.bIsNotNullOrEmpty()) sPrefix += ".";

            if (lSupID > -1 || lProdID > -1)
            {
                sClause = "WHERE ";
                if (lSupID > -1)
                    sClause += sPrefix + "SupplierID=" + lSupID.ToString();
                if (lProdID > -1)
                {
                    if (lSupID > -1) sClause += " AND ";
                    sClause += sPrefix + "ProductID=" + lProdID.ToString();
                }
                sClause += " ";
            }

            return sClause;
        }

        /// <summary>
        /// Reads the block of consecutive rows sharing Quantity, LType, SupplierID and ProductID
        /// with the current row, so oRs must be sorted on these columns and not at EOF. Each
        /// non-null Price overwrites cPrice and each non-null Discount overwrites cDiscount, so the
        /// block's last non-null value wins; oPricePos.sCurrUnit must be set beforehand.
        /// </summary>
        private static void mGetConditions(ClientInfo oClientInfo, ref Recordset oRs, ref PricePos oPricePos)
        {
            int lProdID, lSupplierID;
            decimal cQuantity;
            bool bFound = false;

            lProdID = oRs.get_Fields("ProductID").lValue;
            lSupplierID = oRs.get_Fields("SupplierID").lValue;
            cQuantity = oRs.get_Fields("Quantity").cValue;
            int lType = oRs.get_Item("LType").lValue;

            while (oRs.get_Fields("Quantity").cValue == cQuantity
                    && oRs.get_Item("LType").lValue == lType
                    && oRs.get_Fields("SupplierID").lValue == lSupplierID
                    && oRs.get_Fields("ProductID").lValue == lProdID)
            {
                if (!oRs.get_Fields("Price").Value.IsDBNull())
                {
                    oPricePos.cPrice = oRs.get_Fields("Price").cValue;
                    // A price in a currency that is not internal for the current period is
                    // converted at the booking date.
                    if (!Currencies.gbCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod, oPricePos.sCurrUnit))
                        oPricePos.cPrice =
                            Currencies.gcCurrConvert(
                                oClientInfo, oPricePos.cPrice, oClientInfo.oClientProperties.dtBookingDate, oPricePos.sCurrUnit);
                }
                if (!oRs.get_Fields("Discount").Value.IsDBNull()) oPricePos.cDiscount = oRs.get_Fields("Discount").cValue;

                oRs.MoveNext();
                bFound = true;
                // Stops at the end of the recordset so no fields are read past the last row.
                if (oRs.EOF) break;
            }

            // Steps back onto the block's last row so the caller's MoveNext lands on the next
            // block's first row; after EOF this returns to the final row.
            if (bFound) oRs.MovePrevious();
        }

        /// <summary>
        /// Returns the net price of one unit: the price of cQuantity units at cPrice per
        /// cPriceUnit, less cDiscount percent, divided by cQuantity. Example: quantity 10, price
        /// unit 100, price 250, discount 4 give 25, then 24, then 2.4. A zero quantity or price
        /// unit is set to 1 on the passed entry.
        /// </summary>
        private static decimal mcGetDeliveryPrice(PricePos oPricePos)
        {

            if (oPricePos.cQuantity == 0) oPricePos.cQuantity = 1;
            if (oPricePos.cPriceUnit == 0) oPricePos.cPriceUnit = 1;

            decimal cDeliveryPrice = (oPricePos.cQuantity / oPricePos.cPriceUnit) * oPricePos.cPrice;
            cDeliveryPrice = cDeliveryPrice - ((cDeliveryPrice * oPricePos.cDiscount) / 100);
            cDeliveryPrice = cDeliveryPrice / oPricePos.cQuantity;

            return cDeliveryPrice;
        }
    }
}
