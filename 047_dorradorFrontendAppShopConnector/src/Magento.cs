/*
 * Implements the shop connector for a Magento REST API. Most operations load the shop's
 * configuration, build a RestClient through goGetClient and hand the work to an order, product,
 * category or general adapter, and most of them catch exceptions and write them to the connector
 * log. goGetClient gets its bearer token from moGetToken, which posts the configured user name and
 * password when no token is cached for the shop and keeps the result in _tokens for the life of
 * the instance. Several steps raise before- or after-events with a DynamicObject, so handlers can
 * replace the base URL or token, change mapped addresses, or cancel stock, invoice and address
 * work. Order state updates read tdSCOrders, then ship, invoice and post the status before they
 * save the new state on the connector order.
 */
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendApp.ShopConnector;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Adapter;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Connector;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Product;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Tools;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using static dorrador.FrontendApp.ShopConnectorMagento.V2_3.Magento;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3
{
    /// <summary>
    /// The token cache is the only state, so one instance can serve several shops: every method
    /// takes the shop ID and loads that shop's configuration itself.
    /// </summary>
    public class Magento : IShopConnector
    {
        #region private-members

        /// <summary>
        /// Bearer tokens cached per shop for the lifetime of this instance. A shop's token is fetched
        /// only while it has none, so a failed fetch leaves none and the next client build tries again.
        /// </summary>
        private readonly Dictionary<int, string> _tokens = new Dictionary<int, string>();
        #endregion
        #region public-members

        /// <summary>
        /// Chooses which part of a Magento order moMapAddress reads; CreateAddress handlers receive
        /// the int value under AddressType.
        /// </summary>
        public enum AddressType
        {
            billing = 0,
            delivery = 1
        }
        #endregion

        #region Get-Adapter
        /// <summary>
        /// Each adapter getter builds a new RestClient, so configuration loading and the GetClient
        /// event run again on every call, while the token comes from the cache once a fetch has
        /// succeeded.
        /// </summary>
        public OrderAdapter goGetOrderAdapter(ClientInfo oClientInfo, int lShopID)
        {
            var client = goGetClient(oClientInfo, lShopID);
            return new OrderAdapter(client);
        }

        public ProductAdapter goGetProductAdapter(ClientInfo oClientInfo, int lShopID)
        {
            var client = goGetClient(oClientInfo, lShopID);
            return new ProductAdapter(client);
        }

        public CategoryAdapter goGetCategoryAdapter(ClientInfo oClientInfo, int lShopID)
        {
            var client = goGetClient(oClientInfo, lShopID);
            return new CategoryAdapter(client);
        }

        public GeneralAdapter goGetGeneralAdapter(ClientInfo oClientInfo, int lShopID)
        {
            var client = goGetClient(oClientInfo, lShopID);
            return new GeneralAdapter(client);
        }
        #endregion
        #region interface-methods


        /// <summary>
        /// Returns true without touching _tokens, so cached tokens stay in use for later calls on
        /// this instance.
        /// </summary>
        public bool gbDisconnect(ClientInfo oClientInfo)
        {
            //    Abmelden vom Shopsystem
            return true;
        }

        /// <summary>
        /// Tests the connection with a real authorised request and returns "OK" for a successful
        /// answer, or otherwise the error text, which is also logged.
        /// </summary>
        public string gsCheckConnection(ClientInfo oClientInfo, int lShopID)
        {
            // This translated default stays the result unless RestSharp supplies an ErrorMessage
            // of its own.
            var sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Fehler beim Verbindungsaufbau. ");
            try
            {
                var client = goGetClient(oClientInfo, lShopID);
                // Asking for a single product keeps the test answer small, but the call still
                // needs a valid URL and token.
                var request = new RestRequest("/V1/products/?searchCriteria[pageSize]=1", Method.GET);
                request.AddHeader("Content-Type", "application/json; charset=utf-8");

                var response = client.Execute(request);

                if (response.IsSuccessful)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Verbindung hergestellt", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    return "OK";
                }
                else
                {
                    if (response.ErrorMessage != null)
                    {
                        sErrorMessage = response.ErrorMessage;
                    }

                    // The HTTP status goes only into the log entry; the caller gets the message
                    // without it.
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, sErrorMessage + " - Status: " + response.StatusCode.ToString(), null, lShopID, wfEnumEventLogEntryTypes.Error);
                }
            }
            catch (Exception e)
            {
                // Exceptions from building the client end up here, such as the content-type check
                // in moGetToken. The method then returns the default message without the exception
                // text.
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, sErrorMessage + e.Message, null, lShopID, wfEnumEventLogEntryTypes.Error);
            }
            return sErrorMessage;
        }

        /// <summary>
        /// Connecting is the same as checking the connection; no session is kept apart from the
        /// token cache.
        /// </summary>
        public string gsConnect(ClientInfo oClientInfo, int lShopID)
        {
            //    Anmeldung an das Shopsystem und Aufbau der Connectorsession
            return gsCheckConnection(oClientInfo, lShopID);
        }


        #endregion
        #region protected methods
        /// <summary>
        /// Builds the client for one shop in a fixed order: load the configuration, set the TLS
        /// protocol, get the token, let event handlers replace URL and token, then add the bearer
        /// header.
        /// </summary>
        protected RestClient goGetClient(ClientInfo oClientInfo, int lShopID)
        {


            //Config laden
            var oShopConfig = new ShopConnectorConfig();
            // Through the "" defaults of get_sProp, any setting that is missing reads as an empty
            // string.
            oShopConfig.bLoad(oClientInfo, lShopID);

            //Bei Fehlern ist der TLS1.2 nicht aktiv
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            //Verbindung
            var baseUrl = oShopConfig.oMember.get_sProp("APIURL", "");
            var userName = oShopConfig.oMember.get_sProp("APIUserName", "");
            var password = oShopConfig.oMember.get_sProp("APIPassword", "");
            // moGetToken runs before the TLS setting below and, when it has to fetch, sets the
            // protocol itself: Tls13 for "1.3" and Tls12 for everything else.
            var token = moGetToken(oClientInfo, lShopID);

            // Bessere Sicherheit
            string sTLSVersion = oShopConfig.oMember.get_sProp("APIWebsiteTLS", "");

            // Only the exact strings "1.3" and "1.2" change the protocol here. Any other value
            // leaves it as set above or by moGetToken.
            if (sTLSVersion == "1.3")
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls13;
            }
            else if (sTLSVersion == "1.2")
            {
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            }

            // GetClient handlers receive the URL, the shop ID, the loaded configuration and the
            // token, and may write new BaseUrl and Token values.
            DynamicObject oParams = new DynamicObject();

            oParams.set_Prop("BaseUrl", baseUrl);
            oParams.set_Prop("ShopID", lShopID);
            oParams.set_Prop("Config", oShopConfig);
            oParams.set_Prop("Token", token);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento23", "GetClient", "", oParams);
            // Both values are read back after the event. A token set by a handler is used for this
            // client only and is not stored in _tokens.
            baseUrl = oParams.get_sProp("BaseUrl", "");
            token = oParams.get_sProp("Token", "");

            var client = new RestClient(baseUrl);
            // With an empty token, for example after a failed token request, the header is just
            // "Bearer " and the shop decides how to answer.
            client.AddDefaultHeader("Authorization", "Bearer " + token);

            return client;
        }



        /// <summary>
        /// Returns the cached token for the shop or requests a new admin token. A new token is
        /// stored only after a successful JSON answer.
        /// </summary>
        protected string moGetToken(ClientInfo oClientInfo, int lShopID)
        {
            //Verbindung

            string _token;
            // When the key is missing, TryGetValue sets _token to null; an entry that holds an
            // empty string is treated like a missing one and fetched again.
            if (!_tokens.TryGetValue(lShopID, out _token) || string.IsNullOrEmpty(_token))
            {
                var oShopConfig = new ShopConnectorConfig();
                oShopConfig.bLoad(oClientInfo, lShopID);

                // For the token request, every value other than "1.3" selects Tls12.
                if (oShopConfig.oMember.get_sProp("APIWebsiteTLS", "") == "1.3")
                {
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls13;
                }
                else
                {
                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
                }

                var baseUrl = oShopConfig.oMember.get_sProp("APIURL", "");
                var userName = oShopConfig.oMember.get_sProp("APIUserName", "");
                var password = oShopConfig.oMember.get_sProp("APIPassword", "");

                // A separate client without an Authorization header is used, because this request
                // carries the credentials in its body.
                var client11 = new RestClient(baseUrl);

                var request11 = new RestRequest("/V1/integration/admin/token", Method.POST);
                // Serialises to {"username": ..., "password": ...} from an anonymous object, so
                // Json.NET handles escaping of special characters in the credentials.
                JObject requestBody = JObject.FromObject(new { username = userName, password = password });


                request11.AddHeader("Content-Type", "application/json");
                request11.AddHeader("Accept", "application/json");
                // In RestSharp the name of a RequestBody parameter serves as the body's content
                // type, so the JSON is sent as application/json.
                request11.AddParameter("application/json", requestBody.ToString(), ParameterType.RequestBody);

                // Execute does not throw on HTTP errors; IsSuccessful is true only for a completed
                // request with a 2xx status.
                var response11 = client11.Execute(request11);

                // A failed token request is only logged and does not throw. The shop keeps no token
                // and the method returns an empty string.
                if (!response11.IsSuccessful)
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Abfragen des Tokens.", null, lShopID, wfEnumEventLogEntryTypes.Error);

                }
                else
                {
                    // The content type is compared as an exact string, so any other spelling of
                    // the type throws, and so does a successful answer such as an HTML page from a
                    // wrong base URL. The message holds the full request URI, and the exception is
                    // not caught in this method, so it reaches the caller of goGetClient.
                    if (response11.ContentType != "application/json; charset=utf-8")
                    {
                        throw new Exception("Fehler beim Abfragen des Tokens. Der ContentType ist nicht konform. Haben sie die richtige URL eingegeben? (" + client11.BuildUri(request11).ToString() + ")");
                    }

                    // The endpoint answers with a JSON string literal. Deserialising it and
                    // calling ToString gives the token without quotes, e.g. "abc" becomes abc.
                    _token = JsonConvert.DeserializeObject(response11.Content).ToString();
                    _tokens[lShopID] = _token;
                }

            }

            // After a failed request this is null when the shop had no entry and an empty string
            // when it had an empty one.
            return _token;
        }

        #endregion
        #region interface-prooperties

        /// <summary>
        /// glExportCatalog
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public int glExportCatalog(ClientInfo oClientInfo, DynamicObject oParams)
        {
            // Returns the ID that the category adapter gives back, or 0 when the catalog has no
            // shop parent or when any step throws.
            int lID = 0;
            string sCatalogName = string.Empty;

            // ShopID and CatalogID default to 0 when the caller does not set them.
            int lShopID = oParams.get_lProp("ShopID", 0);
            //  ID des zu exportierenden Katalogs
            int lCatalogID = oParams.get_lProp("CatalogID", 0);

            try
            {
                //	Konfiguration des Shopsystems laden
                var oShopConfig = new ShopConnectorConfig();
                // Here a failed configuration load stops the export; the thrown exception is
                // logged by the catch below.
                if (!oShopConfig.bLoad(oClientInfo, lShopID))
                {
                    throw new Exception(" Fehler beim Laden der ShopConfiguration");
                }

                // Katalogdaten ermitteln
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "CatalogName, CatalogDesc, CatalogTree", "tdProductCatalogs",
                    "CatalogID=" + lCatalogID, "", "",
                    PublicEnums.wfEnumDataSources.wfDataSourceData);

                // No row for this CatalogID ends the export with 0 through the catch and its log
                // entry.
                if (oRs.EOF)
                    throw new Exception("Fehler beim Lesen der Katalogdaten aus der Datenbank.");

                var sCatalogTree = oRs.get_Item("CatalogTree").sValue;
                sCatalogName = oRs.get_Item("CatalogName").sValue;
                var sCatalogDesc = oRs.get_Item("CatalogDesc").sValue;

                // A parent ID of 0 ends the export with 0 and, unlike the error paths, writes no
                // log entry.
                int lParentID = ShopConnectorCatalogFunctions.glGetShopCatalogParentID(oClientInfo, lShopID, sCatalogTree, lCatalogID);
                if (lParentID == 0) return 0;

                int lCatalogLevelPosition = ShopConnectorCatalogFunctions.glGetCatalogLevelPosition(sCatalogTree);

                var sCatalogAssignmentField = oShopConfig.oMember.get_sProp("CatalogAssignmentField", "");
                var sCatalogAssignmentAttribute = oShopConfig.oMember.get_sProp("CatalogAssignmentAttribute", "");

                // The configured RootCatalogID and the catalog assignment field and attribute are
                // passed along with the catalog data. The adapter's result becomes the method's
                // result.
                lID = goGetCategoryAdapter(oClientInfo, lShopID).Export(oClientInfo, lShopID,
                    oShopConfig.oMember.get_lProp("RootCatalogID", 0), lCatalogID, lParentID, lCatalogLevelPosition,
                        sCatalogTree, sCatalogName, sCatalogDesc, sCatalogAssignmentField, sCatalogAssignmentAttribute);

            }
            catch (Exception e)
            {
                // If the exception came before the database read, sCatalogName is still empty and
                // the message shows only the ID.
                string sErrorMessage = "Fehler beim Export des Katalogs. Katalogname=" + sCatalogName + " CatalogID=" + lCatalogID;
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, sErrorMessage, e, lShopID, wfEnumEventLogEntryTypes.Error);
                return 0;
            }
            return lID;

        }

        /// <summary>
        ///  Export eines Artikels an den Shop
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="lProductID"></param>
        /// <returns></returns>
        public int glExportProduct(ClientInfo oClientInfo, string sParams, int lProductID)
        {
            // sParams is an XML string; txtProductProfileID is any element of that name that has a
            // parent element, and the profile's row in tdSCProductProfiles gives the shop.
            XmlDocument oParams = new XmlDocument();
            oParams.loadXML(sParams);
            int lProductProfileID = DataTypeFunctions.glCInt(oParams.selectSingleNode("//*/txtProductProfileID").text);
            //Shop vom Profil ermitteln
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID, 0);

            // Stays 0 unless the adapter returns a product with an Id, so 0 stands for both an
            // exception and a null product.
            int lVariantID = 0;

            // The product number is read only for the log message below.
            var sSKU = DataMethods.gsGetDBValue(oClientInfo, "ProductNumber", "tdProducts", "ProductID=" + lProductID, "");

            try
            {
                Product entityProduct = null;
                var oProductAdapter = goGetProductAdapter(oClientInfo, lShopID);
                var client = goGetClient(oClientInfo, lShopID);
                // The adapter is given a null product and returns the exported entity, whose Id is
                // returned as the variant ID.
                entityProduct = oProductAdapter.Export(oClientInfo, entityProduct, lProductProfileID, lProductID);

                if (entityProduct != null)
                {
                    lVariantID = entityProduct.Id ?? 0;
                }

            }
            catch (Exception exp)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Allgemeiner Fehler Artikelexport (SKU:" + sSKU + "): " + exp.Message, exp, lShopID, wfEnumEventLogEntryTypes.Error);
            }

            return lVariantID;
        }

        /// <summary>
        ///  Export von Artikelzuordnungen auf den Shop
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <returns></returns>
        public bool gbExportProductLinks(ClientInfo oClientInfo, string sParams)
        {
            // The XML parameters give the product profile, the catalog filter, the product filter
            // and whether products of subcatalogs are included.
            XmlDocument oParams = new XmlDocument();
            oParams.loadXML(sParams);

            int lProductProfileID = DataTypeFunctions.glCInt(oParams.selectSingleNode("//*/txtProductProfileID").text);
            int lShopID = DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + lProductProfileID, 0);
            int lProductCatalogID = DataTypeFunctions.glCInt(oParams.selectSingleNode("//*/txtFilterProductCatalogID").text);
            int lProductID = DataTypeFunctions.glCInt(oParams.selectSingleNode("//*/txtFilterProductID").text);

            var sCatalogTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lProductCatalogID, "");

            bool bExportSubcatalogProducts = DataTypeFunctions.gbCBool(oParams.selectSingleNode("//*/chkExportSubCatalogProducts").text);

            ShopConnectorProductProfileProperties oProductProfileProps = new ShopConnectorProductProfileProperties();
            oProductProfileProps.bLoad(oClientInfo, lProductProfileID);
            // The profile property AddProductsOnlyUpsell is passed to the adapter as the flag for
            // relations that depend on sales orders.
            var bAddSalesOrderDependendRelations = oProductProfileProps.oMember.get_bProp("AddProductsOnlyUpsell", false);

            try
            {
                // The adapter's result is returned directly; false is also the result after an
                // exception, which is logged as a warning.
                return goGetProductAdapter(oClientInfo, lShopID).ExportProductLinks(oClientInfo, lShopID, lProductProfileID, lProductCatalogID, bExportSubcatalogProducts, lProductID, bAddSalesOrderDependendRelations);
            }
            catch (Exception ex2)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikelverbindung konnte nicht übermittelt werden: " + ex2.Message, ex2, lShopID, wfEnumEventLogEntryTypes.Warning);
            }

            return false;


        }



        /// <summary>
        /// <para>
        /// Bestand einer Variante auf den Shop übermitteln.
        /// </para>
        /// <para>
        /// <strong>VariantID:</strong> ID der Variante.
        /// </para>
        /// <para>
        /// <strong>ProductID:</strong> ID des Artikels.
        /// </para>
        /// <para>
        /// <strong>ShopID:</strong> ID des Shops.
        /// </para>
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="oParams"></param>
        /// <returns></returns>
        public bool mbUpdateStock(ClientInfo oClientInfo, DynamicObject oParams)
        {
            // Starts as false, so both a cancelled update and an exception report false.
            var bRet = false;
            var lShopID = oParams.get_lProp("ShopID", 0);

            try
            {
                // The client is put into oParams as RestClient, so UpdateProductStock handlers can
                // call the shop themselves. A handler that sets Cancel skips the adapter.
                var oClient = goGetClient(oClientInfo, lShopID);
                oParams.set_Prop("RestClient", oClient);

                // This event is raised under ShopConnectorMagento while GetClient uses
                // ShopConnectorMagento23, so handlers for the two are registered under different
                // names.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateProductStock", "", oParams);
                bool bCancel = oParams.get_bProp("Cancel", false);
                if (!bCancel)
                {

                    int lVariantID = oParams.get_lProp("VariantID", 0);
                    int lProductID = oParams.get_lProp("ProductID", 0);
                    // The adapter receives the whole oParams, including any values a handler
                    // added.
                    bRet = goGetProductAdapter(oClientInfo, lShopID).UpdateStock(oClientInfo, lProductID, lVariantID, lShopID, oParams);
                }
            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Artikel-Lagerbestand konnte nicht übermittelt werden: " + ex.Message, ex, lShopID, wfEnumEventLogEntryTypes.Error);
                bRet = false;
            }

            return bRet;
        }




        #endregion
        #region order

        /// <summary>
        /// Auftrag erstellen.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lConnectorOrderID"></param>
        /// <returns></returns>
        public bool gbCreateSalesOrder(ClientInfo oClientInfo, int lConnectorOrderID)
        {
            //ConnectorOrder laden bzw. erstellen
            ShopConnectorOrder oConnectorOrder = new ShopConnectorOrder();
            // If the connector order cannot be loaded, a translated error goes to
            // oClientInfo.oErrors rather than to the connector log.
            if (!oConnectorOrder.bLoad(oClientInfo, lConnectorOrderID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Bestelldaten konnten nicht geladen werden."));
                return false;
            }

            int lShopID = oConnectorOrder.oMember.get_lProp("ShopID", 0);
            // int.Parse throws for an empty or non-numeric ShopOrderID; this runs before the try,
            // so the exception reaches the caller.
            int lOrderID = int.Parse(oConnectorOrder.oMember.get_sProp("ShopOrderID", ""));

            #region voller Auftrag?
            // Returns true without further work when the connector order is Ready or later, or
            // when a sales order already references it, so repeated calls do not create a second
            // sales order.
            if (oConnectorOrder.oMember.get_lProp("OrderState", 0) >= (int)wfEnumOrderState.Ready)
            {
                return true;
            }

            if (DataMethods.gbDBExists(oClientInfo, "ReferenceConnectorOrderID", "tdSalesOrders", "ReferenceConnectorOrderID=" + lConnectorOrderID))
            {
                return true;
            }
            #endregion

            ShopConnectorConfig oShopConfig = new ShopConnectorConfig();
            oShopConfig.bLoad(oClientInfo, lShopID);

            ShopConnectorConfigProperties oShopConfigProperties = new ShopConnectorConfigProperties();
            // A failed load is only reported and the method continues, so the properties read
            // later fall back to their defaults, e.g. IgnorePaymentAddressOnOrderImport reads
            // false.
            if (!oShopConfigProperties.bLoad(oClientInfo, lShopID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration"));
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Laden der shopspezifischen Configuration", null, lShopID, wfEnumEventLogEntryTypes.Error);
            }

            //Gastkundendaten
            var iGuestCustomerUsage = oShopConfig.oMember.get_lProp("GuestCustomerUsage", 0);
            var lGuestCustomerID = oShopConfig.oMember.get_lProp("GuestCustomerID", 0);
            // bCustomerChange is true only when SalesOrderImportCustomerConfig is exactly "0".
            var bCustomerChange = oShopConfig.oMember.get_sProp("SalesOrderImportCustomerConfig", "") == "0";
            var bIsB2B = false;
            // This setting chooses how a B2B order is recognised below; any other value leaves
            // bIsB2B false.
            var iB2CB2BDifferentiationConfig = oShopConfig.oMember.get_lProp("B2CB2BDifferentiationConfig", 0);

            //Auftrag initialisieren
            var oSaleOrder = ShopConnectorSalesOrder.binitSalesOrder(oClientInfo, oConnectorOrder);


            try
            {
                #region Aufträge bereits im ERP synchronisiert
                string errorMessage = null;
                // The order is fetched again from the shop by its numeric ID. A missing order or
                // an EntityId of 0 returns false without a log entry.
                var oOrder = goGetOrderAdapter(oClientInfo, lShopID).OrderResource.GetOne(lOrderID, out errorMessage);

                if (oOrder == null || oOrder.EntityId == 0)
                {
                    return false;
                }

                // With the B2B setting, an order whose billing address names a company counts as
                // B2B. With B2BwithVATNumber only a non-empty VatId counts, so a company without a
                // VAT ID stays B2C.
                switch (iB2CB2BDifferentiationConfig)
                {
                    case ((int)wfEnumCustomerType.B2B):
                        if (!string.IsNullOrEmpty(oOrder.BillingAddress.Company))
                        {
                            bIsB2B = true;
                        }
                        break;
                    case ((int)wfEnumCustomerType.B2BwithVATNumber):
                        if (!string.IsNullOrEmpty(oOrder.BillingAddress.VatId))
                        {
                            bIsB2B = true;
                        }
                        break;
                }
                #endregion

                #region Kundendaten verwenden
                // The sales order was initialised before the try, so a null result stops here,
                // after the shop has already been queried.
                if (oSaleOrder == null)
                {
                    return false;
                }
                #endregion

                // Both addresses are mapped from the shop order and then formatted with the same
                // B2B flag, so the comparisons below see formatted values.
                var deliveryAddress = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, AddressType.delivery);
                var paymentAddress = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, AddressType.billing);

                deliveryAddress = ShopConnectorTools.goFormatAddress(oClientInfo, lShopID, deliveryAddress, bIsB2B);
                paymentAddress = ShopConnectorTools.goFormatAddress(oClientInfo, lShopID, paymentAddress, bIsB2B);

                var lPaymentAddressID = 0;
                var bPaymentAddressDifferent = false;
                var bIgnorePaymentAddress = oShopConfigProperties.oMember.get_bProp("IgnorePaymentAddressOnOrderImport", false);

                // Only for a registered shop customer is the payment address compared with the
                // stored main address of the ERP customer on the connector order; a mismatch marks
                // it as different. If the connector order has no CustomerID, the lookup gives
                // AddressID 0 and the comparison uses that ID.
                if (oOrder.CustomerId > 0)
                {
                    lPaymentAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + oConnectorOrder.oMember.get_lProp("CustomerID", 0), 0);
                    if (!mbMatchAddressPayment(oClientInfo, lPaymentAddressID, lShopID, paymentAddress, bIsB2B, AddressType.billing))
                    {
                        bPaymentAddressDifferent = true;
                    }
                }

                // Explicit addresses are written for a guest order when guest usage is 1, or for
                // any order when bCustomerChange is false. Otherwise the else branch applies, e.g.
                // a registered customer with config "0" gets the shipping address from the
                // connector order.
                if ((oOrder.CustomerId == 0 && iGuestCustomerUsage == 1) || !bCustomerChange)
                {
                    oSaleOrder.oMember.set_Prop("VATNumber", oOrder.BillingAddress.VatId);
                    // The delivery address is set when its name, street, postal code or city
                    // differs from the payment address, and always when guest usage is 1.
                    if (bDifferentShippingAddress(oClientInfo, deliveryAddress, paymentAddress) || iGuestCustomerUsage == 1)
                    {
                        SalesOrderMethods.gbSetDeliveryAddress(oClientInfo, ref oSaleOrder,
                            deliveryAddress.get_sProp("Name1", ""),
                            deliveryAddress.get_sProp("Name2", ""),
                            deliveryAddress.get_sProp("Street", ""),
                            null,
                            deliveryAddress.get_sProp("PostalCode", ""),
                            deliveryAddress.get_sProp("City", ""),
                            deliveryAddress.get_sProp("Country", ""));
                    }

                    // Unless IgnorePaymentAddressOnOrderImport is set, a guest order always gets
                    // its payment address, while a registered customer gets it only when it
                    // differs from the stored address.
                    if (!bIgnorePaymentAddress //Abweichende Rechnungsadresse unterbinden
                        && (bPaymentAddressDifferent
                        || oOrder.CustomerId == 0))
                    {
                        SalesOrderMethods.gbSetPaymentAddress(oClientInfo, ref oSaleOrder,
                            paymentAddress.get_sProp("Name1", ""),
                            paymentAddress.get_sProp("Name2", ""),
                            paymentAddress.get_sProp("Street", ""),
                            null,
                            paymentAddress.get_sProp("PostalCode", ""),
                            paymentAddress.get_sProp("City", ""),
                            paymentAddress.get_sProp("Country", ""));
                    }
                }
                else
                {
                    // In this branch the shipping address comes from the connector order record,
                    // not from the freshly mapped shop data.
                    ShopConnectorSalesOrder.gbSetSalesOrderShippingAddress(oClientInfo, ref oSaleOrder, lConnectorOrderID);
                    if (bPaymentAddressDifferent && !bIgnorePaymentAddress)
                    {
                        SalesOrderMethods.gbSetPaymentAddress(oClientInfo, ref oSaleOrder,
                            paymentAddress.get_sProp("Name1", ""),
                            paymentAddress.get_sProp("Name2", ""),
                            paymentAddress.get_sProp("Street", ""),
                            null,
                            paymentAddress.get_sProp("PostalCode", ""),
                            paymentAddress.get_sProp("City", ""),
                            paymentAddress.get_sProp("Country", ""));
                    }
                }

                // Saving is the last step inside the try, so an exception while saving is logged
                // and the method returns false.
                SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSaleOrder);
            }
            catch (Exception exp3)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Abfragen des Anlegen des Belegs. (ShopConnectorOrderID:'" + lConnectorOrderID + "'", exp3, lShopID, wfEnumEventLogEntryTypes.Error);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Compares Name1, Name2, Street, PostalCode and City with ordinal, case-sensitive Equals;
        /// Country is not compared. A key missing on both sides counts as equal because both
        /// default to an empty string, while "Street 1" against "street 1" counts as different.
        /// </summary>
        private bool bDifferentShippingAddress(ClientInfo oClientInfo, DynamicObject oDeliveryAddress, DynamicObject oPaymentAddress)
        {
            if (!oDeliveryAddress.get_sProp("Name1", "").Equals(oPaymentAddress.get_sProp("Name1", ""))) return true;
            if (!oDeliveryAddress.get_sProp("Name2", "").Equals(oPaymentAddress.get_sProp("Name2", ""))) return true;
            if (!oDeliveryAddress.get_sProp("Street", "").Equals(oPaymentAddress.get_sProp("Street", ""))) return true;
            if (!oDeliveryAddress.get_sProp("PostalCode", "").Equals(oPaymentAddress.get_sProp("PostalCode", ""))) return true;
            if (!oDeliveryAddress.get_sProp("City", "").Equals(oPaymentAddress.get_sProp("City", ""))) return true;

            return false;
        }

        /// <summary>
        /// Returns true only when a tdAddresses row with this ID exists and its Name1, Name2,
        /// Street, PostalCode and City all equal the given values. A missing row counts as no
        /// match.
        /// </summary>
        public bool mbMatchAddressPayment(ClientInfo oClientInfo, int lAddressID, int lShopID, DynamicObject oPaymentAddress, bool bIsB2B, AddressType enumAddressType)
        {
            Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdAddresses",
                        "AddressID=" + lAddressID, "", "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

            //vergleichen ob Adresse noch identisch ist
            if (!oRs.EOF)
            {
                // Each column's sValue is compared with ordinal Equals, so any difference in case
                // or spacing means no match.
                if (!oRs.get_Item("Name1").sValue.Equals(oPaymentAddress.get_sProp("Name1", ""))) return false;
                if (!oRs.get_Item("Name2").sValue.Equals(oPaymentAddress.get_sProp("Name2", ""))) return false;
                if (!oRs.get_Item("Street").sValue.Equals(oPaymentAddress.get_sProp("Street", ""))) return false;
                if (!oRs.get_Item("PostalCode").sValue.Equals(oPaymentAddress.get_sProp("PostalCode", ""))) return false;
                if (!oRs.get_Item("City").sValue.Equals(oPaymentAddress.get_sProp("City", ""))) return false;
            }
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Auflisten von ausstehenden Aufträgen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sParams"></param>
        /// <param name="sOrderList"></param>
        /// <returns></returns>
        public bool gbGetOrderList(ClientInfo oClientInfo, string sParams, ref string sOrderList)
        {
            // Both dates stay null unless a value is supplied.
            DateTime? dtBaseDate = null;
            DateTime? dtFromDate = null;

            // sParams has the form shopID;date, where the date may be empty, e.g. "3;". A string
            // without a semicolon throws on the [1] index before the try.
            var lShopID = DataTypeFunctions.glCInt(sParams.Split(';')[0]);
            var sDateTimeToShopSystem = sParams.Split(';')[1];

            try
            {
                var oShopConfig = new ShopConnectorConfig();
                oShopConfig.bLoad(oClientInfo, lShopID);

                string sImportOrderStates = oShopConfig.oMember.get_sProp("ImportOrderStateIDs", "");

                // OrderImportFromDate from the configuration gives an earliest date for the
                // import.
                if (!string.IsNullOrEmpty(oShopConfig.oMember.get_sProp("OrderImportFromDate", "")))
                {
                    dtFromDate = DateTime.Parse(oShopConfig.oMember.get_sProp("OrderImportFromDate", ""));
                }

                /*	Übergeben wurde ein Datum, welches vom Connector gesetzt wird! In erster Linie wurde dieses für Magento voreingestellt.
                 *	Hierbei wird das Datum aus dem letzten fehlerfrei synchronisierten Auftrag übermittelt.
                 */
                if (!string.IsNullOrEmpty(sDateTimeToShopSystem))
                {
                    dtBaseDate = DateTime.Parse(sDateTimeToShopSystem);
                }

                // A lifted comparison is false when either side is null. So the configured date
                // replaces the passed one only when both are set and the configured one is later;
                // with no passed date, dtBaseDate stays null even when OrderImportFromDate is set.
                if (dtFromDate > dtBaseDate) dtBaseDate = dtFromDate;

                // The adapter receives the configured state IDs as one string plus the base date,
                // and returns the order list as a string.
                sOrderList = goGetOrderAdapter(oClientInfo, lShopID).GetList(sImportOrderStates, dtBaseDate);

                // Both a non-empty and an empty list return true. The empty case is only logged,
                // so false always means an exception.
                if (!string.IsNullOrEmpty(sOrderList))
                {
                    return true;
                }

            }

            catch (Exception exp)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Bestellungen konnten nicht abgeholt werden. Ein Fehler ist aufgetreten.", exp, lShopID, wfEnumEventLogEntryTypes.Error);
                return false;
            }

            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Es wurden keine Bestellungen gefunden.", null, lShopID, wfEnumEventLogEntryTypes.Error);
            return true;
        }

        public bool gbImportOrder(ClientInfo oClientInfo, string sParams, ref int lConnectorOrderID)
        {
            // sParams has the form shopID;orderID. The order ID is parsed with int.Parse inside
            // the try, so a non-numeric value is logged and gives false.
            var lShopID = DataTypeFunctions.glCInt(sParams.Split(';')[0]);
            var sOrderID = sParams.Split(';')[1];

            var oShopConfig = new ShopConnectorConfig();
            oShopConfig.bLoad(oClientInfo, lShopID);

            //Gastkundendaten
            var iGuestCustomerUsage = oShopConfig.oMember.get_lProp("GuestCustomerUsage", 0);
            var lGuestCustomerID = oShopConfig.oMember.get_lProp("GuestCustomerID", 0);
            var bCustomerChange = oShopConfig.oMember.get_sProp("SalesOrderImportCustomerConfig", "") == "0";

            var iB2CB2BDifferentiationConfig = oShopConfig.oMember.get_lProp("B2CB2BDifferentiationConfig", 0);

            var sProductAssignmentField = oShopConfig.oMember.get_sProp("ProductAssignmentField", "");
            var sProductAssignmentAttribute = oShopConfig.oMember.get_sProp("ProductAssignmentAttribute", "");

            var bRet = false;

            try
            {
                // The guest, B2B and product assignment settings read above are all handed to
                // OrderAdapter.Import, whose result is written to the ref parameter. Only an ID
                // above 0 counts as success.
                lConnectorOrderID = goGetOrderAdapter(oClientInfo, lShopID).Import(oClientInfo, lShopID, int.Parse(sOrderID), iB2CB2BDifferentiationConfig, iGuestCustomerUsage, bCustomerChange, lGuestCustomerID, sProductAssignmentField, sProductAssignmentAttribute);

                if (lConnectorOrderID > 0)
                {
                    bRet = true;
                }
            }
            catch (Exception ex)
            {
                // If Import throws, lConnectorOrderID keeps the value the caller passed in, and
                // the log message shows that value.
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler Auftragsimport -  (ConnectorOrderID: " + lConnectorOrderID.ToString() + ")", ex, lShopID, wfEnumEventLogEntryTypes.Error);
            }

            return bRet;
        }



        public bool gbInvoiceOrder(ClientInfo oClientInfo, DynamicObject oParams)
        {
            // ShopID and ShopOrderID default to 0; the order number is fetched only for the log
            // message.
            int lShopID = oParams.get_lProp("ShopID", 0);
            int lShopOrderID = oParams.get_lProp("ShopOrderID", 0);

            string sShopOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "ShopOrderNumber", "tdSCOrders", "ShopOrderID = " + lShopOrderID + " AND ShopID = " + lShopID, "");

            try
            {
                // The adapter's result is returned: true when the shop created the invoice.
                return goGetOrderAdapter(oClientInfo, lShopID).Invoice(oClientInfo, lShopID, lShopOrderID);
            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Erstellen der Rechnung im Shopsystem (" + sShopOrderNumber + "). ", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                return false;
            }
        }


        public bool gbSetOrderStateOrder(ClientInfo oClientInfo, DynamicObject oParams)
        {
            // Pushes a new order state in order: shipping for Delivered, then the Invoice event
            // and an invoice for the Invoice state, then the mapped status post to the shop, and
            // last the state saved on the connector order.
            int lShopID = oParams.get_lProp("ShopID", 0);
            int lShopOrderID = oParams.get_lProp("ShopOrderID", 0);
            int lOrderStateID = oParams.get_lProp("OrderStateID", 0);

            ShopConnectorConfig oShopConfig = new ShopConnectorConfig();
            oShopConfig.bLoad(oClientInfo, lShopID);

            ShopConnectorConfigProperties oShopPropConfig = new ShopConnectorConfigProperties();
            oShopPropConfig.bLoad(oClientInfo, lShopID);
            // Each flag counts as set only for the exact string "-1"; any other value keeps the
            // automatic step on.
            bool bDisableAutoInvoice = oShopPropConfig.oMember.get_sProp("DisableAutoInvoiceInfo", "") == "-1";
            bool bDisableAutoPackingSlip = oShopPropConfig.oMember.get_sProp("DisableAutoPackingSlipInfo", "") == "-1";

            int lConnectorOrderID = 0;
            string sShopOrderNumber = string.Empty;
            string sShopPaymentMethod = string.Empty;

            int lOldOrderState = 0;

            // Without a matching tdSCOrders row, number and payment method stay empty and the old
            // state and lConnectorOrderID stay 0, so the later load of the connector order is
            // called with ID 0.
            Recordset rsConnectorOrder = DataMethods.grsGetDBRecordset(oClientInfo, "ShopOrderNumber, ConnectorOrderID, OrderState, ShopPaymentMethod",
                                                                        "tdSCOrders",
                                                                        "ShopOrderID = " + lShopOrderID + " AND ShopID = " + lShopID,
                                                                        "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rsConnectorOrder.EOF)
            {
                lConnectorOrderID = rsConnectorOrder.get_Item("ConnectorOrderID").lValue;
                sShopOrderNumber = rsConnectorOrder.get_Item("ShopOrderNumber").sValue;
                lOldOrderState = rsConnectorOrder.get_Item("OrderState").lValue;
                sShopPaymentMethod = rsConnectorOrder.get_Item("ShopPaymentMethod").sValue;
            }

            try
            {
                DynamicObject oParam = null;

                // Shipping runs first for the Delivered state. Its boolean result is not used, so
                // a failed shipment is logged inside gbShipOrder and this method goes on.
                if (lOrderStateID == DataTypeFunctions.glCInt(wfEnumOrderState.Delivered) && !bDisableAutoPackingSlip)
                {
                    oParam = new DynamicObject();
                    oParam.set_Prop("ShopID", lShopID.ToString());
                    oParam.set_Prop("ShopOrderID", lShopOrderID.ToString());
                    gbShipOrder(oClientInfo, oParam);
                }

                if (!bDisableAutoInvoice)
                {
                    // The Invoice event receives a ready client plus the old and new state IDs, so
                    // a handler can do its own invoicing and set Cancel to skip the built-in one.
                    var oClient = goGetClient(oClientInfo, lShopID);
                    oParam = new DynamicObject();
                    oParam.set_Prop("RestClient", oClient);
                    oParam.set_Prop("ShopID", lShopID);
                    oParam.set_Prop("ShopOrderID", lShopOrderID);
                    oParam.set_Prop("ShopOrderNumber", sShopOrderNumber);
                    oParam.set_Prop("OrderStateID", lOrderStateID);
                    oParam.set_Prop("oldOrderStateID", lOldOrderState);
                    oParam.set_Prop("ShopPaymentMethod", sShopPaymentMethod);

                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "Invoice", "", oParam);

                    bool bCancel = oParam.get_bProp("Cancel", false);
                    if (!bCancel)
                    {
                        // Only the Invoice state creates an invoice; other states raise the event
                        // but invoice nothing.
                        if (lOrderStateID == DataTypeFunctions.glCInt(wfEnumOrderState.Invoice) && !bDisableAutoInvoice)
                        {
                            //	Generieren der Billing-Position...
                            oParam = new DynamicObject();
                            oParam.set_Prop("ShopID", lShopID.ToString());
                            oParam.set_Prop("ShopOrderID", lShopOrderID.ToString());
                            gbInvoiceOrder(oClientInfo, oParam);
                        }

                    }

                }

                // An empty mapped state means nothing is posted to the shop and only the local
                // state is saved.
                string sOrderState = ShopConnectorOrderState.sGetOrderState(oClientInfo, lShopID, lOrderStateID);

                if (sOrderState != "")
                {
                    // For shop order 42 and a mapped state "complete" the body is
                    // {"statuses":{"shopOrderId":42,"stateIdentifier":"complete","stateText":"complete"}}.
                    var data = JObject.FromObject(new { statuses = new { shopOrderId = lShopOrderID, stateIdentifier = sOrderState, stateText = sOrderState } });

                    var client = goGetClient(oClientInfo, lShopID);
                    var request = new RestRequest("V1/orders/", Method.POST);
                    request.AddHeader("Content-Type", "application/json; charset=utf-8");
                    request.AddParameter("text/json", data.ToString(), ParameterType.RequestBody);
                    var response = client.Execute(request);

                    // A failed post returns false before the local save, so the connector order
                    // keeps its old state.
                    if (!response.IsSuccessful)
                    {
                        ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Übertragen des Bestellstatus (" + sShopOrderNumber + ")", null, lShopID, wfEnumEventLogEntryTypes.Error);
                        return false;
                    }
                }

                //ConnectorOrderstate Updaten
                ShopConnectorOrder oConnectorOrder;
                oConnectorOrder = new ShopConnectorOrder();

                if (!oConnectorOrder.bLoad(oClientInfo, lConnectorOrderID))
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Setzen des Bestellstatus (" + sShopOrderNumber + "). Connector-Order konnte nicht aus der Datenbank geladen werden.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    return false;
                }
                // The new state is written to the connector order only after shipping, invoicing
                // and the shop post have run.
                oConnectorOrder.oMember.set_Prop("OrderState", lOrderStateID);
                if (!oConnectorOrder.bSave(oClientInfo))
                {
                    ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Speichern des Bestellstatus (" + sShopOrderNumber + ") in die Datenbank.", null, lShopID, wfEnumEventLogEntryTypes.Error);
                    return false;
                }




            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Setzen des Auftragsstatus der Rechnung im Shopsystem (" + sShopOrderNumber + "). ", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                return false;
            }
            return true;
        }

        public bool gbShipOrder(ClientInfo oClientInfo, DynamicObject oParams)
        {
            // Delegates to OrderAdapter.Ship and returns its result. Any exception is logged with
            // the order number and gives false.
            int lShopID = oParams.get_lProp("ShopID", 0);
            int lShopOrderID = oParams.get_lProp("ShopOrderID", 0);

            string sShopOrderNumber = DataMethods.gsGetDBValue(oClientInfo, "ShopOrderNumber", "tdSCOrders", "ShopOrderID = " + lShopOrderID + " AND ShopID = " + lShopID, "");

            try
            {
                return goGetOrderAdapter(oClientInfo, lShopID).Ship(oClientInfo, lShopID, lShopOrderID);
            }
            catch (Exception ex)
            {
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Fehler beim Erstellen der Rechnung im Shopsystem (" + sShopOrderNumber + "). ", ex, lShopID, wfEnumEventLogEntryTypes.Error);
                return false;
            }
        }

        #region private
        /// <summary>
        /// Kunden anlegen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="oOrder"></param>
        /// <param name="bIsB2B"></param>
        /// <param name="lBillingAddressID"></param>
        /// <returns></returns>
        // CUSTOMER

        public int mlCreateCustomer(ClientInfo oClientInfo, int lShopID, Entities.Order.Order oOrder, bool bIsB2B, int lBillingAddressID)
        {
            // CustomerId.Value throws InvalidOperationException when the order has no customer ID,
            // so this method suits registered customers only.
            var lCustomerID = oOrder.CustomerId.Value;
            var iso2Country = oOrder.BillingAddress.CountryId;

            // The customer is built from the billing address. CreateCustomer handlers see these
            // values with the order, the B2B flag and the billing address ID before
            // glCreateCustomer is called with the shop customer ID as text.
            DynamicObject oMappedCustomerAddress = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, AddressType.billing);

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("Values", oMappedCustomerAddress);
            oParams.set_Prop("Order", oOrder);
            oParams.set_Prop("ShopID", lShopID);
            oParams.set_Prop("IsB2B", bIsB2B);
            oParams.set_Prop("BillingAddress", lBillingAddressID);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MagentoConnector", "CreateCustomer", "", oParams);

            return ShopConnectorTools.glCreateCustomer(oClientInfo, lShopID, lCustomerID.ToString(), iso2Country, oMappedCustomerAddress, bIsB2B, lBillingAddressID);
        }

        /// <summary>
        /// Adresse anlegen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lShopID"></param>
        /// <param name="oOrder"></param>
        /// <param name="bIsB2B"></param>
        /// <param name="enumAddressType"></param>
        /// <param name="sMagentoAddressID"></param>
        /// <returns></returns>
        // CUSTOMER_ADRESS
        public int mlCreateAddress(ClientInfo oClientInfo, int lShopID, Entities.Order.Order oOrder, bool bIsB2B, AddressType enumAddressType, string sMagentoAddressID)
        {
            // Maps the chosen address and raises CreateAddress. A cancelling handler's AddressID
            // is then taken (0 if it sets none); otherwise the address is created through
            // ShopConnectorTools.
            var oMappedCustomerAddress = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, enumAddressType);
            var lAddressID = 0;

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("Values", oMappedCustomerAddress);
            oParams.set_Prop("Order", oOrder);
            oParams.set_Prop("ShopID", lShopID);
            oParams.set_Prop("IsB2B", bIsB2B);
            oParams.set_Prop("MagentoAddressID", sMagentoAddressID);
            oParams.set_Prop("AddressType", (int)enumAddressType);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "MagentoConnector", "CreateAddress", "", oParams);
            var bCancel = oParams.get_bProp("Cancel", false);

            if (bCancel)
            {
                lAddressID = oParams.get_lProp("AddressID", 0);
            }
            else
            {
                // Billing and delivery both pass this check; only an int outside the enum leaves
                // the result at 0.
                if (enumAddressType == AddressType.billing || enumAddressType == AddressType.delivery)
                {
                    lAddressID = ShopConnectorTools.glCreateAddress(oClientInfo, lShopID, sMagentoAddressID, oMappedCustomerAddress, bIsB2B);
                }
            }

            return lAddressID;
        }

        public bool mbUpdateAddress(ClientInfo oClientInfo, int lShopID, int lAddressID, Entities.Order.Order oOrder, bool bIsB2B, AddressType enumAddresType)
        {
            // Maps the order's address of the given type again and passes it to gbUpdateAddress
            // for the stored address lAddressID.
            DynamicObject oMappedCustomerAddress = moMapAddress(oClientInfo, lShopID, oOrder, bIsB2B, enumAddresType);
            return ShopConnectorTools.gbUpdateAddress(oClientInfo, lShopID, lAddressID, oMappedCustomerAddress, bIsB2B);
        }


        protected DynamicObject moMapAddress(ClientInfo oClientInfo, int lShopID, Entities.Order.Order oOrder, bool bIsB2B, AddressType enumAddressType)
        {
            // The e-mail comes from the order itself and is the same for both address types.
            string sEmail = oOrder.CustomerEmail;
            var sFirstName = "";
            var sLastName = "";
            var sCompany = "";
            var sStreetHno = "";
            var sCountry = "";
            var sPostalCode = "";
            var sCity = "";
            var sPrefix = "";
            var sTelephone = "";
            var sShopAddressID = "";
            var sVatId = "";

            // Only the first street line is used; First() throws when the street list is empty.
            if (enumAddressType == AddressType.billing)
            {
                sCompany = oOrder.BillingAddress.Company;
                sFirstName = oOrder.BillingAddress.Firstname;
                sLastName = oOrder.BillingAddress.Lastname;
                sStreetHno = oOrder.BillingAddress.Street.First();
                sCountry = oOrder.BillingAddress.CountryId;
                sPostalCode = oOrder.BillingAddress.Postcode;
                sCity = oOrder.BillingAddress.City;
                sPrefix = oOrder.BillingAddress.Prefix;
                sTelephone = oOrder.BillingAddress.Telephone;
                sShopAddressID = oOrder.BillingAddress.CustomerAddressId.ToString();
                sVatId = oOrder.BillingAddress.VatId;
            }
            else if (enumAddressType == AddressType.delivery)
            {
                // The delivery address comes from the first shipping assignment, and First()
                // throws when there is none. No VAT ID is read here, so EUVATNumber stays empty
                // for delivery addresses.
                var oShippingAddress = oOrder.ExtensionAttributes.ShippingAssignments.First().Shipping.Address;
                sCompany = oShippingAddress.Company;
                sFirstName = oShippingAddress.Firstname;
                sLastName = oShippingAddress.Lastname;
                sStreetHno = oShippingAddress.Street.First();
                sCountry = oShippingAddress.CountryId;
                sPostalCode = oShippingAddress.Postcode; ;
                sCity = oShippingAddress.City;
                sPrefix = oShippingAddress.Prefix;
                sTelephone = oShippingAddress.Telephone;
                sShopAddressID = oShippingAddress.CustomerAddressId.ToString();
            }

            var oMappedCustomerAddress = new DynamicObject();
            oMappedCustomerAddress.set_Prop("FirstName", sFirstName);
            oMappedCustomerAddress.set_Prop("LastName", sLastName);
            oMappedCustomerAddress.set_Prop("EMail", sEmail);
            oMappedCustomerAddress.set_Prop("Street", sStreetHno);
            oMappedCustomerAddress.set_Prop("Country", sCountry);
            oMappedCustomerAddress.set_Prop("PostalCode", sPostalCode);
            oMappedCustomerAddress.set_Prop("City", sCity);
            oMappedCustomerAddress.set_Prop("PhoneNr", sTelephone);
            oMappedCustomerAddress.set_Prop("Company", sCompany);
            oMappedCustomerAddress.set_Prop("ShopAddressID", sShopAddressID);
            oMappedCustomerAddress.set_Prop("EUVATNumber", sVatId);

            // After-event handlers get the finished object and can change its values before it is
            // returned.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ShopConnectorMagento", "MapAddress", "", oMappedCustomerAddress);

            return oMappedCustomerAddress;
        }

        #endregion

        #endregion

        public string gbUpdateProductAttributeMapping(ClientInfo oClientInfo, int lShopID, int lProductProfileID)
        {
            // Returns the fixed success text when both the UpdateProductAttributeMapping handlers
            // and the adapter leave an empty result, otherwise the first non-empty text.
            var sError = string.Empty;

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("lShopID", lShopID);
            oParams.set_Prop("lProductProfileID", lProductProfileID);

            // The client is built before the event so handlers can use it. No try surrounds this
            // method, so token errors reach the caller.
            var client = goGetClient(oClientInfo, lShopID);
            oParams.set_Prop("RestClient", client);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ShopConnectorMagento", "UpdateProductAttributeMapping", "", oParams);
            sError = oParams.get_sProp("Result", "");

            // A handler that sets Result to any text skips the adapter, and that text is returned
            // unchanged.
            if (sError == "") sError = goGetProductAdapter(oClientInfo, lShopID).bGetAttributeValues(oClientInfo, lShopID, lProductProfileID);
            if (sError == "")
            {
                return "Abgleich der Attributwerte erfolgreich";
            }

            return sError;
        }

        public string gsExecuteRequest(ClientInfo oClientInfo, DynamicObject oParams)
        {
            var response = string.Empty;
            int lShopID = oParams.get_lProp("ShopID", 0);
            // Building the client fetches the token if none is cached; the request itself is left
            // to GeneralAdapter.gsExecuteRequest with the given parameters, and exceptions are not
            // caught here.
            var client = goGetClient(oClientInfo, lShopID);

            response = goGetGeneralAdapter(oClientInfo, lShopID).gsExecuteRequest(oClientInfo, lShopID, oParams);

            return response;
        }
    }
}
