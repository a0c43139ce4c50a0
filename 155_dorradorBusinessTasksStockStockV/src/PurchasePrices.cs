using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Purchase.Prices
{
    /// <summary>
    /// A supplier's purchase price and discount for a product (tdProductSupplierPrices,
    /// tdProductSupplierDiscounts): the row of the highest quantity tier not above the quantity,
    /// of the variant, else of the product (VariantID 0).
    /// </summary>
    public class PurchasePrices
    {
        /// <summary>
        /// The price in sCurrUnit (empty: the supplier's currency, tdProductSuppliers.CurrUnit);
        /// lFound is 1 when a price row was found, else 0 and the price 0.
        /// </summary>
        public static decimal gcGetProductPrice(ClientInfo oClientInfo, int lSupplierID, int lProductID, decimal cQuantity, string sCurrUnit, bool bPriceType, DateTime dtDate, int lTaxKey, ref int lFound, double dCurrRate, string sUnit = "", int lVariantID = -1)
        {
            Recordset rs = mrsGetTier(oClientInfo, "Price", "tdProductSupplierPrices", lSupplierID, lProductID, cQuantity, lVariantID);
            lFound = rs.EOF ? 0 : 1;
            if (rs.EOF) return 0;
            decimal cPrice = rs["Price"].cValue;
            QueryParams oParams = new QueryParams("ProductID", lProductID);
            oParams.AddParam("SupplierID", lSupplierID);
            string sSupplierCurr = DataMethods.gsGetDBValuePQ(oClientInfo, "CurrUnit", "tdProductSuppliers", "ProductID=@ProductID AND SupplierID=@SupplierID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!string.IsNullOrEmpty(sCurrUnit) && !string.IsNullOrEmpty(sSupplierCurr) && sCurrUnit != sSupplierCurr)
                cPrice = Currencies.gcCurrConvert(oClientInfo, cPrice, dtDate, sSupplierCurr, 0, sCurrUnit, dCurrRate);
            return cPrice;
        }

        /// <summary>The discount in percent; bFound tells whether a discount row was found.</summary>
        public static decimal gcGetProductDiscount(ClientInfo oClientInfo, int lSupplierID, int lProductID, decimal cQuantity, DateTime dtDate, ref bool bFound, string sUnit = "", int lVariantID = -1)
        {
            Recordset rs = mrsGetTier(oClientInfo, "Discount", "tdProductSupplierDiscounts", lSupplierID, lProductID, cQuantity, lVariantID);
            bFound = !rs.EOF;
            return rs.EOF ? 0 : rs["Discount"].cValue;
        }

        private static Recordset mrsGetTier(ClientInfo oClientInfo, string sField, string sTable, int lSupplierID, int lProductID, decimal cQuantity, int lVariantID)
        {
            QueryParams oParams = new QueryParams("ProductID", lProductID);
            oParams.AddParam("SupplierID", lSupplierID);
            oParams.AddParam("VariantID", lVariantID < 0 ? 0 : lVariantID);
            oParams.AddParam("Quantity", Math.Abs(cQuantity));
            return DataMethods.grsGetDBRecordsetPQ(oClientInfo, "TOP 1 " + sField, sTable,
                "ProductID=@ProductID AND SupplierID=@SupplierID AND VariantID IN (0, @VariantID) AND Quantity<=@Quantity", oParams,
                "", "VariantID DESC, Quantity DESC", PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
    }
}
