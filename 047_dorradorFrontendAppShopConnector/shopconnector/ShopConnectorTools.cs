// Helpers of the shop-connector framework (namespace dorrador.FrontendApp.ShopConnector) that the
// shop plug-ins call; no part holds them, so only the called members are written here.
using System.Collections.Generic;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.ShopConnector
{
    /// <summary>
    /// Lookups and writes that link shop data (customers, addresses, currencies, catalogs, prices)
    /// to ERP tables.
    /// </summary>
    public static class ShopConnectorTools
    {
        /// <summary>The customer of a shop customer (tdSCCustomers), else the one with the e-mail address.</summary>
        public static int glCustomer(ClientInfo oClientInfo, int lShopID, string sShopCustomerID, string sCustomerNumber, string sEMail, int lDefault = 0)
        {
            // A null shop customer ID or e-mail is bound as an empty string.
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ShopCustomerID", sShopCustomerID ?? "");
            oParams.AddParam("EMail", sEMail ?? "");
            // The ShopCustomerID<>'' condition keeps an empty shop ID from matching mappings
            // stored with an empty shop customer ID.
            int lCustomerID = DataMethods.glGetDBValuePQ(oClientInfo, "CustomerID", "tdSCCustomers", "ShopID=@ShopID AND ShopCustomerID=@ShopCustomerID AND ShopCustomerID<>''", oParams, 0);
            // The e-mail lookup runs only when the shop mapping gave no customer and an e-mail is
            // given. It goes through the customer's address.
            if (lCustomerID == 0 && !string.IsNullOrEmpty(sEMail))
                lCustomerID = DataMethods.glGetDBValuePQ(oClientInfo, "c.CustomerID", "tdCustomers c INNER JOIN tdAddresses a ON c.AddressID=a.AddressID", "a.EMail=@EMail", oParams, 0);
            // When both lookups give 0 the caller's default is returned, e.g. a fallback customer
            // for guest orders.
            return lCustomerID == 0 ? lDefault : lCustomerID;
        }

        /// <summary>The ERP currency of a shop currency: the shop's mapping (tdSCShopCurrencies), else the code itself (tdCurrencies); empty when unknown.</summary>
        public static string gsGetCurrency(ClientInfo oClientInfo, int lShopID, string sShopCurrency)
        {
            // One parameter set serves both queries; the second uses only @Curr.
            var oParams = new QueryParams("Curr", sShopCurrency ?? "");
            oParams.AddParam("ShopID", lShopID);
            string sCurrency = DataMethods.gsGetDBValuePQ(oClientInfo, "CurrUnit", "tdSCShopCurrencies", "ShopID=@ShopID AND ShopValue=@Curr", oParams, "");
            // For "EUR" with no shop mapping, the second query returns "EUR" when tdCurrencies has
            // that unit, else "".
            return sCurrency != "" ? sCurrency : DataMethods.gsGetDBValuePQ(oClientInfo, "CurrUnit", "tdCurrencies", "CurrUnit=@Curr", oParams, "");
        }

        /// <summary>Name1/Name2 of an address: the company, else first and last name.</summary>
        public static DynamicObject goFormatAddress(ClientInfo oClientInfo, int lShopID, DynamicObject oAddress, bool bIsB2B)
        {
            // Trim removes the space when a part is missing, e.g. only LastName "B" gives "B".
            string sName = (oAddress.get_sProp("FirstName", "") + " " + oAddress.get_sProp("LastName", "")).Trim();
            string sCompany = oAddress.get_sProp("Company", "");
            // For a B2B address with Company "X", FirstName "A" and LastName "B", Name1 is "X" and
            // Name2 is "A B". For B2C, or an empty company, Name1 is "A B" and Name2 is "".
            oAddress.set_Prop("Name1", bIsB2B && sCompany != "" ? sCompany : sName);
            oAddress.set_Prop("Name2", bIsB2B && sCompany != "" ? sName : "");
            // The same object that was passed in is changed and returned.
            return oAddress;
        }

        public static int glCreateAddress(ClientInfo oClientInfo, int lShopID, string sShopAddressID, DynamicObject oValues, bool bIsB2B, int lAddressType = 0)
        {
            // Sets Name1 and Name2 in oValues before they are read for the insert, so the caller's
            // object is changed too.
            goFormatAddress(oClientInfo, lShopID, oValues, bIsB2B);
            // The new key is drawn from RecordID before the insert and is the method's result.
            int lAddressID = RecordID.glGetNextRecordID(oClientInfo, "tdAddresses");
            var oParams = new QueryParams("ID", lAddressID);
            // Any of the eight fields missing from oValues is written as an empty string.
            foreach (var s in new[] { "Name1", "Name2", "Street", "PostalCode", "City", "Country", "EMail", "PhoneNr" })
                oParams.AddParam(s, oValues.get_sProp(s, ""));
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1, Name2, Street, PostalCode, City, Country, EMail, PhoneNr) VALUES (@ID, @Name1, @Name2, @Street, @PostalCode, @City, @Country, @EMail, @PhoneNr)", oParams);
            // Only a non-empty shop address ID is mapped in tdSCAddresses, which is what
            // ShopConnectorAddress.glGetAddressID reads later.
            if (!string.IsNullOrEmpty(sShopAddressID))
            {
                oParams = new QueryParams("ShopID", lShopID);
                oParams.AddParam("ShopAddressID", sShopAddressID);
                oParams.AddParam("AddressID", lAddressID);
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdSCAddresses (ShopID, ShopAddressID, AddressID) VALUES (@ShopID, @ShopAddressID, @AddressID)", oParams);
            }
            return lAddressID;
        }

        public static bool gbUpdateAddress(ClientInfo oClientInfo, int lShopID, int lAddressID, DynamicObject oValues, bool bIsB2B, int lAddressType = 0)
        {
            // Sets Name1 and Name2 in oValues before the update, as glCreateAddress does.
            goFormatAddress(oClientInfo, lShopID, oValues, bIsB2B);
            var oParams = new QueryParams("ID", lAddressID);
            // All eight columns are overwritten, so a field missing from oValues blanks its
            // column.
            foreach (var s in new[] { "Name1", "Name2", "Street", "PostalCode", "City", "Country", "EMail", "PhoneNr" })
                oParams.AddParam(s, oValues.get_sProp(s, ""));
            // True when at least one row has the given AddressID.
            return DataMethods2.glDBExecutePQ(oClientInfo, "UPDATE tdAddresses SET Name1=@Name1, Name2=@Name2, Street=@Street, PostalCode=@PostalCode, City=@City, Country=@Country, EMail=@EMail, PhoneNr=@PhoneNr WHERE AddressID=@ID", oParams) > 0;
        }

        /// <summary>A customer on the address (a new one when lAddressID is 0), joined to the shop customer.</summary>
        public static int glCreateCustomer(ClientInfo oClientInfo, int lShopID, string sShopCustomerID, string sCountry, DynamicObject oValues, bool bIsB2B, int lAddressID)
        {
            // A new address made here gets no shop address mapping, because it is created with an
            // empty shop address ID.
            if (lAddressID == 0) lAddressID = glCreateAddress(oClientInfo, lShopID, "", oValues, bIsB2B);
            var oConfig = new ShopConnectorConfig();
            // The shop's settings supply the payment conditions; when the shop row is missing,
            // get_lProp falls back to 0.
            oConfig.bLoad(oClientInfo, lShopID);
            int lCustomerID = RecordID.glGetNextRecordID(oClientInfo, "tdCustomers");
            var oParams = new QueryParams("ID", lCustomerID);
            oParams.AddParam("AddressID", lAddressID);
            oParams.AddParam("PaymentConditions", oConfig.oMember.get_lProp("PaymentConditions", 0));
            oParams.AddParam("EUVATNumber", oValues.get_sProp("EUVATNumber", ""));
            // @ID is bound twice, so the new customer's CustomerNumber equals its CustomerID.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, PaymentConditions, EUVATNumber) VALUES (@ID, @AddressID, @ID, @PaymentConditions, @EUVATNumber)", oParams);
            oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ShopCustomerID", sShopCustomerID ?? "");
            oParams.AddParam("CustomerID", lCustomerID);
            // A null shop customer ID is stored as an empty string. glCustomer skips such
            // mappings, so that customer is found again only by e-mail.
            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdSCCustomers (ShopID, ShopCustomerID, CustomerID) VALUES (@ShopID, @ShopCustomerID, @CustomerID)", oParams);
            return lCustomerID;
        }

        /// <summary>Shop field → value of the product profile's field mappings (tdSCProductProfileFieldMappings).</summary>
        public static Dictionary<string, string> goGetProductFieldMapping(ClientInfo oClientInfo, int lProductID, int lVariantID, int lProductProfileID, bool b1 = false, bool b2 = false)
        {
            // Keys are shop field names; a repeated shop field keeps the value of the last mapping
            // row.
            var aFields = new Dictionary<string, string>();
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ShopField, ProductField", "tdSCProductProfileFieldMappings", "ProductProfileID=@ID", new QueryParams("ID", lProductProfileID));
            for (; !rs.EOF; rs.MoveNext())
                aFields[rs["ShopField"].sValue] = DataMethods.gsGetDBValuePQ(oClientInfo, rs["ProductField"].sValue, "tdProducts", "ProductID=@ID", new QueryParams("ID", lProductID), "");
            return aFields;
        }

        public static int glGetPriceList(ClientInfo oClientInfo, int lProductProfileID, int lPriceListID)
        {
            return lPriceListID;
        }

        /// <summary>The tier prices (Quantity &gt; 0, Price) of the product in the price list (tdPriceListProducts).</summary>
        public static Recordset grsGetProductPrices(ClientInfo oClientInfo, int lProductID, int lVariantID, int lPriceListID, bool b1 = false)
        {
            var oParams = new QueryParams("ProductID", lProductID);
            oParams.AddParam("VariantID", lVariantID);
            oParams.AddParam("PriceListID", lPriceListID);
            // Only rows with a positive quantity are returned, sorted by ascending quantity, e.g.
            // 1 at 10.00 and then 10 at 9.00.
            return DataMethods.grsGetDBRecordsetPQ(oClientInfo, "Quantity, Price", "tdPriceListProducts", "ProductID=@ProductID AND VariantID=@VariantID AND PriceListID=@PriceListID AND Quantity>0", oParams, "", "Quantity");
        }

        /// <summary>The shop's tax class of an ERP taxation (tdSCShopTaxTypes).</summary>
        public static string gsGetShopTaxType(ClientInfo oClientInfo, int lShopID, int lTaxation)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("Taxation", lTaxation);
            // "" when the shop has no tax class for this taxation.
            return DataMethods.gsGetDBValuePQ(oClientInfo, "ShopTaxType", "tdSCShopTaxTypes", "ShopID=@ShopID AND Taxation=@Taxation", oParams, "");
        }

        public static bool mbProductDescLanguageEntryExist(ClientInfo oClientInfo, int lProductID, string sLanguage)
        {
            var oParams = new QueryParams("ProductID", lProductID);
            oParams.AddParam("Language", sLanguage ?? "");
            // Counts matching description rows, so any number above zero means the language
            // exists. A null language is queried as "".
            return DataMethods.glGetDBValuePQ(oClientInfo, "COUNT(*)", "tdProductDesc", "ProductID=@ProductID AND Language=@Language", oParams, 0) > 0;
        }

        public static string msGetProductTables()
        {
            // Aliases wp, p and mf are what msGetProductTableFields and callers' clauses refer to.
            // The LEFT JOIN keeps products that have no manufacturer.
            return "tdWebShopProducts wp INNER JOIN tdProducts p ON wp.ProductID=p.ProductID LEFT JOIN tdManufacturers mf ON p.ManufacturerID=mf.ManufacturerID";
        }

        public static string msGetProductTableFields()
        {
            // Name1 and Name2 come back as pName1 and pName2, and these fields only work with the
            // tables from msGetProductTables.
            return "p.ProductID, p.ProductNumber, p.Name1 AS pName1, p.Name2 AS pName2, p.Taxation, p.InActive, p.ProductWeight";
        }

        /// <summary>The contact with the e-mail address (tdContacts), 0 when there is none.</summary>
        public static int glContact(ClientInfo oClientInfo, int lShopID, string sEMail)
        {
            // A null e-mail is looked up as "".
            return DataMethods.glGetDBValuePQ(oClientInfo, "ContactID", "tdContacts", "EMail=@EMail", new QueryParams("EMail", sEMail ?? ""), 0);
        }

        /// <summary>Writes a request to the shop, or the shop's answer, into the shop's log.</summary>
        public static bool bLogRequest(ClientInfo oClientInfo, int lShopID, string sMethod, string sUrl, string sContent)
        {
            // Method, URL and content are joined with spaces and trimmed, e.g. "GET", "/V1/orders"
            // and "" give "GET /V1/orders". The entry is logged as Information, and the method
            // returns true after logging.
            ShopConnectorGeneral.CreateLogEntry(oClientInfo, (sMethod + " " + sUrl + " " + sContent).Trim(), null, lShopID);
            return true;
        }
    }

    public static class ShopConnectorAddress
    {
        public static int glGetAddressID(ClientInfo oClientInfo, int lShopID, string sShopAddressID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("ShopAddressID", sShopAddressID ?? "");
            // 0 when the shop address was never mapped, e.g. one created through glCreateCustomer.
            return DataMethods.glGetDBValuePQ(oClientInfo, "AddressID", "tdSCAddresses", "ShopID=@ShopID AND ShopAddressID=@ShopAddressID", oParams, 0);
        }
    }

    public static class ShopConnectorCatalogFunctions
    {
        /// <summary>The shop category of the parent catalog (the catalog whose tree is this tree without its last position), else the shop's root.</summary>
        public static int glGetShopCatalogParentID(ClientInfo oClientInfo, int lShopID, string sCatalogTree, int lCatalogID)
        {
            // A trailing dot is removed first, e.g. "0001.0003." becomes "0001.0003".
            string sTree = (sCatalogTree ?? "").TrimEnd('.');
            var oParams = new QueryParams("ShopID", lShopID);
            // The parent tree keeps everything up to and including the last dot, e.g. "0001.0003"
            // gives "0001.". A top-level "0001" has no dot and gives "".
            oParams.AddParam("ParentTree", sTree.Contains(".") ? sTree.Substring(0, sTree.LastIndexOf('.') + 1) : "");
            int lShopParent = DataMethods.glGetDBValuePQ(oClientInfo, "sc.ShopCatalogID", "tdSCCatalogs sc INNER JOIN tdProductCatalogs pc ON pc.CatalogID=sc.CatalogID",
                "sc.ShopID=@ShopID AND pc.CatalogTree=@ParentTree", oParams, 0);
            // When no shop category matches the parent tree, the shop's RootCatalogID is used.
            if (lShopParent == 0) lShopParent = DataMethods.glGetDBValuePQ(oClientInfo, "RootCatalogID", "tdSCShops", "ShopID=@ShopID", oParams, 0);
            return lShopParent;
        }

        /// <summary>The catalog's position on its level: the last position of its tree, e.g. 0001.0003. gives 3.</summary>
        public static int glGetCatalogLevelPosition(string sCatalogTree)
        {
            // Splits after dropping the trailing dot, so "0001.0003." gives the parts "0001" and
            // "0003".
            var aTree = (sCatalogTree ?? "").TrimEnd('.').Split('.');
            return DataTypeFunctions.glCInt(aTree[aTree.Length - 1]);
        }

        /// <summary>The tree path of the next catalog on the same level (last position + 1), e.g. 0001.0003. gives 0001.0004.</summary>
        public static string gsBuildNextPositionCatalogTree(string sCatalogTree)
        {
            var aTree = (sCatalogTree ?? "").TrimEnd('.').Split('.');
            string sLast = aTree[aTree.Length - 1];
            // Keeps the width of the last part, e.g. "0009" becomes "0010". PadLeft never
            // shortens, so "9999" becomes "10000".
            aTree[aTree.Length - 1] = (DataTypeFunctions.glCInt(sLast) + 1).ToString().PadLeft(sLast.Length, '0');
            // The trailing dot is added back, e.g. "0001.0003." gives "0001.0004.".
            return string.Join(".", aTree) + ".";
        }
    }

    public static class ShopConnectorOrderState
    {
        /// <summary>The shop's state of an ERP order state (tdSCOrderStates), empty when not mapped.</summary>
        public static string sGetOrderState(ClientInfo oClientInfo, int lShopID, int lOrderStateID)
        {
            var oParams = new QueryParams("ShopID", lShopID);
            oParams.AddParam("OrderState", lOrderStateID);
            // "" when the shop has no state for this ERP order state.
            return DataMethods.gsGetDBValuePQ(oClientInfo, "ShopOrderState", "tdSCOrderStates", "ShopID=@ShopID AND OrderState=@OrderState", oParams, "");
        }
    }

    public static class ShopConnectorSalesOrder
    {
        /// <summary>A new sales order for the connector order's customer with its positions (tdSCOrderPositions).</summary>
        public static SalesOrder binitSalesOrder(ClientInfo oClientInfo, ShopConnectorOrder oConnectorOrder)
        {
            // The shop's settings give the sales order type, with 2 when SalesOrderType is not
            // set.
            var oConfig = new ShopConnectorConfig();
            oConfig.bLoad(oClientInfo, oConnectorOrder.oMember.get_lProp("ShopID", 0));
            SalesOrder oOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, oConfig.oMember.get_lProp("SalesOrderType", 2), "", oConnectorOrder.oMember.get_lProp("CustomerID", 0));
            // null when the sales order could not be created; no positions are read then.
            if (oOrder == null) return null;
            int lConnectorOrderID = oConnectorOrder.oMember.get_lProp("ConnectorOrderID", 0);
            // Stores the connector order's ID on the sales order, linking it to its shop order.
            oOrder.oMember.set_Prop("ReferenceConnectorOrderID", lConnectorOrderID);
            oOrder.oMember.set_Prop("DeliveryDate", System.DateTime.Today);
            // Positions are read in PositionNumber order, so the sales order keeps the shop's line
            // order.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ShopProductID, PositionQuantity", "tdSCOrderPositions", "ConnectorOrderID=@ID", new QueryParams("ID", lConnectorOrderID), "", "PositionNumber");
            for (; !rs.EOF; rs.MoveNext())
            {
                var oPos = new SalesOrderPos();
                oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct);
                // The product is found from the shop product ID. A line whose product cannot be
                // set is skipped, and the order is still built from the other lines.
                if (!SalesOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, ShopConnectorProduct.glGetProductID(oClientInfo, oConnectorOrder.oMember.get_lProp("ShopID", 0), rs["ShopProductID"].sValue), true)) continue;
                // The quantity is set after the product.
                oPos.oMember.set_Prop("Quantity", rs["PositionQuantity"].cValue);
                oOrder.Positions.bAdd(oPos, -1);
            }
            // Recalculated once after all positions are added, so the totals include every line.
            SalesOrderMethods.gbRecalcOrder(oClientInfo, oOrder);
            return oOrder;
        }

        /// <summary>The address of the connector order's shop shipping address on the sales order.</summary>
        public static bool gbSetSalesOrderShippingAddress(ClientInfo oClientInfo, ref SalesOrder oSalesOrder, int lConnectorOrderID)
        {
            var oConnectorOrder = new ShopConnectorOrder();
            // Loads the connector order by its ConnectorOrderID.
            oConnectorOrder.bLoad(oClientInfo, lConnectorOrderID);
            int lAddressID = ShopConnectorAddress.glGetAddressID(oClientInfo, oConnectorOrder.oMember.get_lProp("ShopID", 0), oConnectorOrder.oMember.get_sProp("ShopShippingAddress", ""));
            // When the shop shipping address has no mapped address, the result is true and the
            // delivery address stays as it was. Otherwise the result is that of setting the
            // delivery address.
            return lAddressID == 0 || SalesOrderMethods.gbSetDeliveryAddressID(oClientInfo, oSalesOrder, lAddressID);
        }
    }
}
