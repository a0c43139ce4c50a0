/*
 * Builds the ShoppingCartTaxTemp data view as a list of the current shopping cart's tax amounts.
 * OnBefore computes the cart's taxes and writes one tsDataViewTemp row for the current client for
 * each tax key with a nonzero amount. It then caches the tax collection in the session. After the
 * query returns those rows, OnAfter takes the collection from the cache. It writes each tax
 * amount, formatted in the customer's currency, into the row with the same tax key.
 */
using System;

using dorrador.Sys.Main;
using dorrador.Sys.Data;

using dorrador.BusinessTasks.CMS.CMSShoppingCart;
using dorrador.Sys.DataViews;

using dorrador.Sys.Tools;
using dorrador.Sys;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    using DataView = dorrador.Sys.DataViews.DataView;

    public class ShoppingCartTaxTemp : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            bool bFound = false;

            foreach (DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "ShoppingCartTaxTemp")
                    bFound = true;
            }
            if (!bFound)
            {
                // DataView nicht überschreiben
                bCancel = false;
                sMsg = "";
                return;
            }

            // The cart ID comes from the ShoppingCart property of the view's user members.
            int nCartID = oDataView.oUserMembers.get_lProp("ShoppingCart");

            Collection oTaxes = null;
            oTaxes = ShoppingCartFunctions.gcolTaxes(oClientInfo, nCartID);
            // Limits the query to the current client's temp rows.
            oDataView.bAddAdditionalClauseField(oClientInfo, "ShoppingCartTaxTemp.ClientID", oClientInfo.sClientID);

            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + " AND DataViewName=" + DataTools.gsStr2Sql("ShoppingCartTaxTemp"));
            foreach (ShoppingCartTax oShoppingCartTax in oTaxes)
            {
                // Taxes with an amount of zero get no row, so they do not appear in the view.
                if (oShoppingCartTax.cAmount != 0)
                {
                    string sSQL = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName) VALUES($1$,$2$,$3$)";
                    sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
                    sSQL = StringFunctions.Replace(sSQL, "$2$", oShoppingCartTax.lTaxKey);
                    sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql("ShoppingCartTaxTemp"));
                    DataMethods2.glDBExecute(oClientInfo, sSQL);
                }
            }
            // Cached under the view name. OnAfter reads the same key and reports an error if
            // nothing is stored there.
            oClientInfo.oSessionCache.gbSetValue("DataView", "Data", "ShoppingCartTaxTemp", oTaxes);

            bCancel = false;
            sMsg = "";
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.ShoppingCartTaxTemp: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            bool bFound = false;

            foreach (DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "ShoppingCartTaxTemp")
                    bFound = true;
            }
            // Views without this table are left untouched, and bError keeps the value it came in
            // with.
            if (!bFound) return;

            string sCurrUnit = "";
            string sCurrSign = "";
            int nCustomerID = 0;
            nCustomerID = ShoppingCartFunctions.glGetCustomerID(oClientInfo);

            // The currency unit is taken from the customer record and its sign from tdCurrencies.
            // Both are looked up once for all rows.
            sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=" + nCustomerID,
                                                 "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sCurrSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sCurrUnit.gs2Sql(),
                                                 "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            Collection oTaxes = null;
            oTaxes = (Collection)oClientInfo.oSessionCache.gvntGetValue("DataView", "Data", "ShoppingCartTaxTemp", oTaxes);
            if (oTaxes == null)
            {
                sMsg = "wfBaseDataViews.ShoppingCartTaxTemp: Error No Taxes";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            while (!oDataView.rsData.EOF)
            {
                int lTaxKey;
                // The row key is the tax key that OnBefore wrote as TempID.
                lTaxKey = oDataView.rsData.get_Item("PK_ShoppingCartTaxTemp").lValue;

                foreach (ShoppingCartTax oShoppingCartTax in oTaxes)
                {
                    if (oShoppingCartTax.lTaxKey == lTaxKey)
                    {
                        string sTempVal;
                        // Both fields get the same formatted amount. TaxSumUnit adds a space and
                        // the currency sign, so an amount text of 7.00 with the sign EUR becomes
                        // 7.00 EUR.
                        sTempVal = Currencies.gsCurrFormat(oClientInfo, oShoppingCartTax.cAmount, sCurrUnit, -1);
                        try
                        {
                            // A view without this column throws here. The error is ignored so the
                            // other column can still be set.
                            oDataView.rsData.get_Fields("ShoppingCartTaxTemp_TaxSum").Value = sTempVal;
                        }
                        catch (Exception)
                        {
                        }
                        try
                        {
                            oDataView.rsData.get_Fields("ShoppingCartTaxTemp_TaxSumUnit").Value = sTempVal + " " + sCurrSign;
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
                oDataView.rsData.MoveNext();
            }
            // Rewinds so that the next reader of the view starts at the first row.
            oDataView.rsData.MoveFirst();
            bError = false;
            sMsg = "";
        }


    }
}
