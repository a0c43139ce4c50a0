using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Tax determination: the product's tax class (tdProductTaxes per EU country, else
    /// tdProducts.Taxation) and the partner's taxation select a tax group in tdTaxMatrix
    /// (TaxGroupThreshold where the delivery threshold of the EU country is exceeded,
    /// tdTaxEUThresholds); the group, country and date select a tax key in tdTaxKeys (TaxKey,
    /// TaxKeyDesc, TaxRate, PrintText, TaxCalculation, TaxGroup, TaxEUCountry, ValidFrom).
    /// </summary>
    public class Tax
    {
        public static int glGetTaxGroup(ClientInfo oClientInfo, bool bSales, int lProductID, int lTaxation, string sEUCountry, int lPeriod = -1, int lDivision = 0)
        {
            QueryParams oParams = new QueryParams("ProductID", lProductID);
            oParams.AddParam("EUCountry", sEUCountry ?? "");
            int lTaxProduct = DataMethods.glGetDBValuePQ(oClientInfo, "TaxID", "tdProductTaxes", "ProductID=@ProductID AND EUCountry=@EUCountry", oParams, -1);
            if (lTaxProduct == -1) lTaxProduct = DataMethods.glGetDBValuePQ(oClientInfo, "Taxation", "tdProducts", "ProductID=@ProductID", oParams, 0);

            if (lPeriod <= 0) lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
            oParams.AddParam("TaxYear", lPeriod / 1000);
            bool bThreshold = !string.IsNullOrEmpty(sEUCountry) &&
                DataMethods.gbGetDBValuePQ(oClientInfo, "ThresholdExeeded", "tdTaxEUThresholds", "EUCountry=@EUCountry AND TaxYear=@TaxYear", oParams, false);

            QueryParams oMatrix = new QueryParams("TaxProduct", lTaxProduct);
            oMatrix.AddParam("TaxBusinessPartner", lTaxation);
            oMatrix.AddParam("SalesTax", bSales ? -1 : 0);
            return DataMethods.glGetDBValuePQ(oClientInfo, bThreshold ? "TaxGroupThreshold" : "TaxGroup", "tdTaxMatrix",
                "TaxProduct=@TaxProduct AND TaxBusinessPartner=@TaxBusinessPartner AND SalesTax=@SalesTax", oMatrix, 0);
        }

        /// <summary>
        /// The tax key of the group valid on dtDate, the key of the EU country before a key for
        /// all countries (TaxEUCountry ''); 0 when there is none.
        /// </summary>
        public static int glGetTaxKey(ClientInfo oClientInfo, int lTaxGroup, string sEUCountry, DateTime dtDate)
        {
            QueryParams oParams = new QueryParams("TaxGroup", lTaxGroup);
            oParams.AddParam("EUCountry", sEUCountry ?? "");
            oParams.AddParamDateTime("Date", dtDate);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "TaxKey", "tdTaxKeys",
                "TaxGroup=@TaxGroup AND (TaxEUCountry=@EUCountry OR TaxEUCountry='') AND ValidFrom<=@Date", oParams, "",
                "CASE WHEN TaxEUCountry='' THEN 1 ELSE 0 END, ValidFrom DESC");
            return rs.EOF ? 0 : rs["TaxKey"].lValue;
        }

        public static decimal gcGetTaxRate2(ClientInfo oClientInfo, int lTaxKey)
        {
            return DataMethods.gcGetDBValueCachePQ(oClientInfo, "TaxRate", "tdTaxKeys", "TaxKey=@TaxKey", new QueryParams("TaxKey", lTaxKey), 0);
        }

        public static decimal gcGetTaxRate(ClientInfo oClientInfo, int lTaxGroup, string sEUCountry, DateTime dtDate)
        {
            return gcGetTaxRate2(oClientInfo, glGetTaxKey(oClientInfo, lTaxGroup, sEUCountry, dtDate));
        }

        /// <summary>
        /// The tax of an amount: on top of a net amount (root), else contained in a gross amount.
        /// </summary>
        public static decimal gcGetTaxValue2(ClientInfo oClientInfo, int lTaxKey, decimal cValue, bool root = false)
        {
            decimal cRate = gcGetTaxRate2(oClientInfo, lTaxKey);
            return root ? cValue * cRate / 100 : cValue * cRate / (100 + cRate);
        }

        public static decimal gcGetTaxValue(ClientInfo oClientInfo, int lTaxGroup, string sEUCountry, DateTime dtDate, decimal cValue, bool bNet = false)
        {
            return gcGetTaxValue2(oClientInfo, glGetTaxKey(oClientInfo, lTaxGroup, sEUCountry, dtDate), cValue, bNet);
        }

        public static int glGetTaxCalculation(ClientInfo oClientInfo, int lTaxKey)
        {
            return DataMethods.glGetDBValueCachePQ(oClientInfo, "TaxCalculation", "tdTaxKeys", "TaxKey=@TaxKey", new QueryParams("TaxKey", lTaxKey), 0);
        }

        public static string gsGetTaxGroupDesc(ClientInfo oClientInfo, int lTaxKey)
        {
            return DataMethods.gsGetDBValueCachePQ(oClientInfo, "TaxKeyDesc", "tdTaxKeys", "TaxKey=@TaxKey", new QueryParams("TaxKey", lTaxKey), "");
        }

        /// <summary>
        /// The customer's taxation (tdCustomers.Taxation). sTaxEUCountry gets the customer's EU
        /// country, or the delivery country where that is an EU country (tdTaxEUCountries).
        /// </summary>
        public static int glGetCustomerDeliveryTax(ClientInfo oClientInfo, int lCustomerID, string sDeliveryCountry, ref string sTaxEUCountry)
        {
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "Taxation,TaxEUCountry", "tdCustomers", "CustomerID=@CustomerID", new QueryParams("CustomerID", lCustomerID));
            if (rs.EOF) return 0;
            sTaxEUCountry = rs["TaxEUCountry"].sValue;
            if (string.IsNullOrEmpty(sTaxEUCountry) && !string.IsNullOrEmpty(sDeliveryCountry) &&
                DataMethods.gbDBExistsPQ(oClientInfo, "CountryID", "tdTaxEUCountries", "CountryID=@CountryID", new QueryParams("CountryID", sDeliveryCountry)))
                sTaxEUCountry = sDeliveryCountry;
            return rs["Taxation"].lValue;
        }

        public static int glGetCustomerDeliveryTax(ClientInfo oClientInfo, int lCustomerID, string sDeliveryCountry)
        {
            string sTaxEUCountry = "";
            return glGetCustomerDeliveryTax(oClientInfo, lCustomerID, sDeliveryCountry, ref sTaxEUCountry);
        }

        /// <summary>
        /// The code an accounting program (lAppType) uses for the tax key on sales (TaxCode) or,
        /// with the 2, on purchases (TaxCode2), valid on dtDate (tdTaxKeyTaxCodes).
        /// </summary>
        public static int glGetTaxKeyTaxCode(ClientInfo oClientInfo, int lAppType, int lTaxKey, DateTime dtDate)
        {
            return mlTaxCode(oClientInfo, "TaxCode", lAppType, lTaxKey, dtDate);
        }

        public static int glGetTaxKeyTaxCode2(ClientInfo oClientInfo, int lAppType, int lTaxKey, DateTime dtDate)
        {
            return mlTaxCode(oClientInfo, "TaxCode2", lAppType, lTaxKey, dtDate);
        }

        private static int mlTaxCode(ClientInfo oClientInfo, string sField, int lAppType, int lTaxKey, DateTime dtDate)
        {
            QueryParams oParams = new QueryParams("AppType", lAppType);
            oParams.AddParam("TaxKey", lTaxKey);
            oParams.AddParamDateTime("Date", dtDate);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, sField, "tdTaxKeyTaxCodes", "AppType=@AppType AND TaxKey=@TaxKey AND ValidFrom<=@Date",
                oParams, "", "ValidFrom DESC");
            return rs.EOF ? 0 : rs[sField].lValue;
        }
    }
}
