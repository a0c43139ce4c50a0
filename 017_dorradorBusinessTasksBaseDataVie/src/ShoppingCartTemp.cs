/*
 * Fills the ShoppingCartTemp data view with the listed product positions of the user's shopping
 * cart. OnBefore loads the cart named by the view's ShoppingCart user member and replaces this
 * client's tsDataViewTemp rows for the view. It writes one row per product and variant, numbered
 * in cart order, and caches the loaded cart in the session. The view's query returns those rows.
 * OnAfter matches each row to a cart position by product and variant. It copies the position's
 * properties into the row's ShoppingCartTemp fields and its Price into Products_CustomerPrice.
 */
using System;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataViews;

using dorrador.BusinessTasks.CMS.CMSShoppingCart;
using dorrador.Sys.Tools;
using dorrador.Sys;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    using DataView = dorrador.Sys.DataViews.DataView;

    public class ShoppingCartTemp : ISysEvents2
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
                if (oDataViewTable.sDataViewName == "ShoppingCartTemp")
                    bFound = true;
            }
            if (!bFound)
            {
                // DataView nicht überschreiben
                bCancel = false;
                sMsg = "";
                return;
            }

            // Limits the query to this client's temp rows, which are the ones written below.
            oDataView.bAddAdditionalClauseField(oClientInfo, "ShoppingCartTemp.ClientID", oClientInfo.sClientID);

            // The cart to load comes from the ShoppingCart property of the view's user members.
            int nCartID = oDataView.oUserMembers.get_lProp("ShoppingCart");

            ShoppingCart oShoppingCart = new ShoppingCart();
            oShoppingCart.gbLoad(oClientInfo, nCartID);

            // Removes the rows left from this client's previous call before new ones are written.
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTemp", "ClientID=" + DataTools.gsStr2Sql(oClientInfo.sClientID) + 
                " AND DataViewName=" + DataTools.gsStr2Sql("ShoppingCartTemp"));
            int nViewOrder = 1;
            foreach (ShoppingCartPos oShoppingCartPos in oShoppingCart.Positions)
            {
                // Only positions that belong to this cart, have a ProductID other than 0 and have
                // Hidden_Additional equal to 0 get a row.
                if (oShoppingCartPos.Members.get_lProp("CartID") == nCartID)
                {
                    if (oShoppingCartPos.Members.get_lProp("ProductID") != 0)
                    {
                        if (oShoppingCartPos.Members.get_lProp("Hidden_Additional") == 0)
                        {
                            // TempID holds the ProductID and TempSubID the VariantID, which
                            // together form the key OnAfter matches on. ViewOrder keeps the cart's
                            // order.
                            string sSQL = "INSERT tsDataViewTemp (ClientID, TempID, DataViewName,TempSubID,ViewOrder) VALUES($1$,$2$,$3$,$4$,$5$)";
                            sSQL = StringFunctions.Replace(sSQL, "$1$", DataTools.gsStr2Sql(oClientInfo.sClientID));
                            sSQL = StringFunctions.Replace(sSQL, "$2$", oShoppingCartPos.Members.get_lProp("ProductID"));
                            sSQL = StringFunctions.Replace(sSQL, "$3$", DataTools.gsStr2Sql("ShoppingCartTemp"));
                            sSQL = StringFunctions.Replace(sSQL, "$4$", oShoppingCartPos.Members.get_lProp("VariantID"));
                            sSQL = StringFunctions.Replace(sSQL, "$5$", DataTypeFunctions.gsCStr(nViewOrder));
                            DataMethods2.glDBExecute(oClientInfo, sSQL);
                            // The counter advances only for inserted rows, so skipped positions
                            // leave no gaps. For example, positions A, hidden B and C get 1 and 2.
                            nViewOrder++;
                        }
                    }
                }
            }
            // OnAfter needs this cached cart and reports an error if the key holds nothing.
            oClientInfo.oSessionCache.gbSetValue("DataView", "Data", "ShoppingCartTemp", oShoppingCart);

            bCancel = false;
            sMsg = "";
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.ShoppingCartTemp: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            bool bFound = false;

            foreach (DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "ShoppingCartTemp")
                    bFound = true;
            }
            if (!bFound) return;

            ShoppingCart oShoppingCart = null;
            oShoppingCart = (ShoppingCart)oClientInfo.oSessionCache.gvntGetValue("DataView", "Data", "ShoppingCartTemp", oShoppingCart);

            if (oShoppingCart == null)
            {
                sMsg = "wfBaseDataViews.ShoppingCartTemp: Error No ShoppingCart";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            int nCurrent_CartID = 0;
            // Positions are matched against the cart's Current_CartID property, not the
            // ShoppingCart user member that OnBefore used.
            nCurrent_CartID = oShoppingCart.Members.get_lProp("Current_CartID");

            string sCurrUnit = "";
            string sCurrSign = "";
            int nCustomerID = 0;
            nCustomerID = ShoppingCartFunctions.glGetCustomerID(oClientInfo);

            sCurrUnit = DataMethods.gsGetDBValue(oClientInfo, "CurrencyUnit", "tdCustomers", "CustomerID=" + nCustomerID,
                                                 "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sCurrSign = DataMethods.gsGetDBValue(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=" + sCurrUnit.gs2Sql(),
                                                 "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Records whether any row was read, so the recordset is rewound only when it has rows.
            bool bRowsRead = false;
            while (!oDataView.rsData.EOF)
            {
                bRowsRead = true;
                int nProductID;
                // PK_ShoppingCartTemp carries the ProductID that OnBefore stored as TempID.
                nProductID = oDataView.rsData.get_Item("PK_ShoppingCartTemp").lValue;

                int VariantID;
                // If the TempSubID column cannot be read, the variant is taken as 0, so only
                // positions with VariantID 0 match.
                try
                {
                    VariantID = oDataView.rsData.get_Item("ShoppingCartTemp_TempSubID").lValue;
                }
                catch
                {
                    VariantID = 0;
                }

                foreach (ShoppingCartPos oShoppingCartPos in oShoppingCart.Positions)
                {
                    if (oShoppingCartPos.Members.get_lProp("CartID") == nCurrent_CartID)
                    {
                        int nViewPrefixLen;
                        // Fields named as ShoppingCartTemp, separator, property are filled from
                        // the name after the prefix. For example, ShoppingCartTemp_Quantity has a
                        // prefix of length 16, so Quantity is read from character 18 on.
                        nViewPrefixLen = StringFunctions.Len("ShoppingCartTemp");
                        // If several positions share a product and variant, each one overwrites
                        // the row in turn, and the last one in Positions decides the values.
                        if (oShoppingCartPos.Members.get_lProp("ProductID") == nProductID && 
                            oShoppingCartPos.Members.get_lProp("VariantID") == VariantID)
                        {
                            // Felder des Hauptartikels einfüllen
                            foreach (Field oDVField in oDataView.rsData.Fields)
                            {
                                DataTypeFunctions.wfEnumDataTypes dtype;
                                dtype = oDVField.Type;
                                if (StringFunctions.UCase(StringFunctions.Left(oDVField.Name, nViewPrefixLen)) ==
                                    StringFunctions.UCase("ShoppingCartTemp"))
                                {
                                    // Fields without a matching position property keep the value
                                    // the query returned.
                                    if (oShoppingCartPos.Members.bPropExists(StringFunctions.Mid(oDVField.Name, nViewPrefixLen + 2)))
                                    {
                                        switch (dtype)
                                        {
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeDateTime:
                                                oDVField.Value = oShoppingCartPos.Members.get_dtProp(StringFunctions.Mid(oDVField.Name,
                                                                    nViewPrefixLen + 2), new DateTime(0));
                                                break;
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeInt:
                                                oDVField.Value = oShoppingCartPos.Members.get_lProp(StringFunctions.Mid(oDVField.Name,
                                                                    nViewPrefixLen + 2));
                                                break;
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeNumber:
                                                oDVField.Value = oShoppingCartPos.Members.get_cProp(StringFunctions.Mid(oDVField.Name,
                                                                    nViewPrefixLen + 2));
                                                break;
                                            case DataTypeFunctions.wfEnumDataTypes.wfDataTypeString:
                                                oDVField.Value = oShoppingCartPos.Members.get_sProp(StringFunctions.Mid(oDVField.Name,
                                                                    nViewPrefixLen + 2));
                                                break;
                                        }
                                    }
                                }
                                // Products_CustomerPrice lies outside the prefix, so it is set
                                // separately from the position's Price when the position has that
                                // property.
                                if (oDVField.Name == "Products_CustomerPrice")
                                    if (oShoppingCartPos.Members.bPropExists("Price"))
                                        oDataView.rsData.get_Item("Products_CustomerPrice").Value = oShoppingCartPos.Members.get_cProp("Price");
                            }
                        }
                    }
                }
                oDataView.rsData.MoveNext();
            }
            if (bRowsRead)
                oDataView.rsData.MoveFirst();
            bError = false;
            sMsg = "";
        }
    }
}
