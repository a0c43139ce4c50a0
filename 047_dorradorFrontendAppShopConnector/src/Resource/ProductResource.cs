/*
 * Wraps the Magento REST product endpoints in synchronous calls that each build a RestSharp
 * request, send it through the injected IRestClient, and turn the reply into entities, a bool, a
 * string or a decimal. Most methods follow the same path: build a relative URL, often prefixed
 * with a store view code where an empty code becomes "all", set a JSON content type header,
 * serialize a wrapper entity as the body, execute, and deserialize on success. On failure most
 * methods throw an Exception whose message is the raw body or the JSON "message" field; GetOne by
 * SKU returns null on 404, GetAttributeValues returns null, UpdateChilds logs and returns false,
 * and CreateAttributeValue returns null when the error mentions "exists". The client is the only
 * shared state, and the relative paths mean its base address must be set before any call.
 */
namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource
{
    using Entities.Product;
    using Entities.Product.Converter;
    using Entities.Tools;
    using dorrador.FrontendApp.ShopConnector;
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using RestSharp;
    using RestSharp.Authenticators;
    using Response;
    using System;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Linq;
    using System.Net;

    /// <summary>
    /// Holds no state besides the client, so one instance can serve any sequence of calls; every
    /// method blocks until its single HTTP round trip (two for CreateAttribute's fallback)
    /// completes.
    /// </summary>
    public class ProductResource
    {
        /// <summary>
        /// Reused for every request; all paths here are relative, so they resolve against whatever
        /// base address this client was configured with.
        /// </summary>
        private IRestClient restClient;
        public ProductResource(IRestClient restClient)
        {
            this.restClient = restClient;
        }
        /// <summary>
        /// Finds a product by numeric entity id through the search endpoint instead of a direct
        /// GET, because the direct V1/products path is keyed by SKU in the overload below.
        /// Exceptions from GetList are not caught here and reach the caller.
        /// </summary>
        public Product GetOne(int id, string storeViewCode = null)
        {
            var searchCriteria = new SearchCriteria();
            var filterGroup = new FilterGroup();
            // For id 42 this yields one filter group with field entity_id, condition eq and value
            // "42", which SearchCriteria later flattens into query parameters.
            filterGroup.Filters.Add(new Filter("entity_id", "eq", id.ToString()));
            searchCriteria.FilterGroups.Add(filterGroup);
            var entities = this.GetList(searchCriteria);

            // An empty result list gives null; if several products matched, only the first in
            // server order is returned.
            if (entities.Count > 0)
                return entities.First();
            else
                return null;
        }
        /// <summary>
        /// Fetches one product by SKU. The ref parameter receives the raw response body on every
        /// outcome, including failures, so the caller can inspect or log it even when null is
        /// returned or an exception is thrown.
        /// </summary>
        public Product GetOne(string sku, ref string content)
        {
            var request = new RestRequest("V1/products/" + sku, Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            IRestResponse response = restClient.Execute(request);
            content = response.Content;
            if (response.IsSuccessful)
            {
                return JsonConvert.DeserializeObject<Product>(response.Content);
            }
            else
            {
                // A missing SKU is not an error here: 404 maps to null, while every other failing
                // status throws.
                if (response.StatusCode == HttpStatusCode.NotFound)
                {
                    return null;
                }
                else
                {
                    String sResponseMessage = string.Empty;
                    // Only this exact content type string is parsed; any other type, including one
                    // without the charset suffix, leaves the message empty and an Exception with
                    // an empty message is thrown.
                    if (response.ContentType.Equals("application/json; charset=utf-8"))
                    {
                        JObject joResponse = JObject.Parse(response.Content);
                        if (joResponse["message"] != null)
                        {
                            sResponseMessage = joResponse["message"].Value<String>();
                        }
                        else
                        {
                            // A JSON error body without a "message" key falls back to this fixed
                            // German text.
                            sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                        }
                    }

                    throw new Exception(sResponseMessage);
                }
            }

        }
        /// <summary>
        /// Runs a product search and returns only the items. The caller's SearchCriteria decides
        /// paging and filtering; nothing here limits the number of results.
        /// </summary>
        public List<Product> GetList(SearchCriteria searchCriteria)
        {
            var request = new RestRequest("V1/products/", Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            NameValueCollection nameValues = searchCriteria.ToNameValueCollection();

            // Iterating a NameValueCollection yields its keys; the indexer returns the values for
            // a key joined by commas, so each key becomes exactly one query parameter.
            foreach (String sKey in nameValues)
            {
                request.AddQueryParameter(sKey, nameValues[sKey]);
            }

            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                // The response is a list envelope; only its Items list is returned, so any total
                // count the envelope carries is dropped here.
                var entities = JsonConvert.DeserializeObject<MagentoListResponse<Product>>(response.Content);
                return entities.Items;
            }
            else
            {
                // The message uses the transport-level ErrorMessage rather than the response body,
                // so server-side error text is not included.
                throw new Exception("Abfrage der Produktliste gescheitert: " + response.ErrorMessage);
            }

        }
        /// <summary>
        /// Creates a product under the given store view and returns the product as the server
        /// echoes it back, including fields the server fills in.
        /// </summary>
        public Product Create(ClientInfo oClientInfo, int lShopID, Product entity, string storeViewCode, int lTimeout = 0)
        {
            // Only the empty string is mapped to "all"; a null code concatenates as nothing,
            // giving the path "/V1/products/".
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            // With storeViewCode "default" the request goes to "default/V1/products/".
            var request = new RestRequest(storeViewCode + "/V1/products/", Method.POST);
            // A timeout of zero or less leaves the request without its own timeout, so the
            // client's setting applies.
            if (lTimeout > 0)
            {
                request.Timeout = lTimeout;
            }
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            // The product is wrapped in ProductPostEntity so that the JSON nests it under the
            // wrapper's property, serialized with the shared Converter.Settings.
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductPostEntity() { Product = entity }, Converter.Settings),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return JsonConvert.DeserializeObject<Product>(response.Content);
            }
            else
            {
                String sResponseMessage = string.Empty;
                // Only JSON or HTML error bodies become the message; any other content type
                // produces an Exception with an empty message.
                if (response.ContentType.Equals("application/json; charset=utf-8") || response.ContentType.Equals("text/html"))
                {
                    sResponseMessage = response.Content;
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Posts an attribute-to-attribute-set assignment built from the entity; returns true on
        /// success and throws with the raw body otherwise, so false is never returned.
        /// </summary>
        public bool AssignAttribute(ProductAttributeSet entity, string storeViewCode, int lTimeout = 0)
        {
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            var request = new RestRequest(storeViewCode + "/V1/products/attribute-sets/attributes/", Method.POST);
            if (lTimeout > 0)
            {
                request.Timeout = lTimeout;
            }
            request = new RestRequest(storeViewCode + "/V1/products/attribute-sets/attributes/", Method.POST);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(entity, Converter.Settings),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                String sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8") || response.ContentType.Equals("text/html"))
                {
                    sResponseMessage = response.Content;
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Deletes the special prices passed in and returns true, or throws; false is never
        /// returned.
        /// </summary>
        public bool bRemoveSpecialPrice(ProductSpecialPrice[] entity, string storeViewCode, int lTimeout = 0)
        {
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            var request = new RestRequest(storeViewCode + "/V1/products/special-price-delete/", Method.POST);
            if (lTimeout > 0)
            {
                request.Timeout = lTimeout;
            }
            request = new RestRequest(storeViewCode + "/V1/products/special-price-delete/", Method.POST);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            // The anonymous object produces the body {"prices": [...]}; it goes through
            // JObject.FromObject with default Json.NET settings, not Converter.Settings.
            object oValue = new
            {
                prices = entity
            };
            request.AddParameter("text/json", JObject.FromObject(oValue),
                ParameterType.RequestBody);
            
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                // This German default stays as the message when the error body is neither JSON nor
                // HTML.
                String sResponseMessage = "Fehler beim loeschen des Special Price";
                if (response.ContentType.Equals("application/json; charset=utf-8") || response.ContentType.Equals("text/html"))
                {
                    sResponseMessage = response.Content;
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Asks for the special price of one SKU and returns the price of the first entry, or 0. A
        /// result of 0 means either no special price, an empty or null reply, or a price of exactly
        /// zero; the caller cannot tell these apart.
        /// </summary>
        public decimal bExistsSpecialPrice(string sSKU, string storeViewCode, int lTimeout = 0)
        {
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            var request = new RestRequest(storeViewCode + "/V1/products/special-price-information/", Method.POST);
            if (lTimeout > 0)
            {
                request.Timeout = lTimeout;
            }
            request = new RestRequest(storeViewCode + "/V1/products/special-price-information/", Method.POST);
            // The endpoint takes an array of SKUs, so the single SKU is wrapped; for "ABC" the
            // body becomes {"skus":["ABC"]}.
            String[] asSKU = new String[1];
            asSKU[0] = sSKU;
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            object oValue = new
            {
                skus = asSKU
            };
            request.AddParameter("text/json", JObject.FromObject(oValue),
                ParameterType.RequestBody);

            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                try
                {
                    // A reply of JSON null deserializes to null and is handled by the outer branch
                    // below.
                    var entity = JsonConvert.DeserializeObject<ProductSpecialPrice[]>(response.Content);
                    if (entity != null)
                    {
                        if (entity.Length > 0)
                        {
                            // Only the first entry is looked at; further entries for other store
                            // views or date ranges are ignored.
                            if (entity[0].price == 0.0m)
                            {
                                return 0.0m;
                            }
                            else
                            {
                                return decimal.Parse(entity[0].price.ToString());
                            }
                        }
                        else
                        {
                            return 0.0m;
                        }

                    }
                    else
                    {
                        return 0.0m;
                    }
                }
                catch (Exception e)
                {
                    // Deserialization and parsing errors are rethrown with a German prefix and
                    // only the inner message, so the original stack trace is not kept.
                    throw new Exception("Fehler beim ermitteln der bestehenden Sonderpeise: " + e.Message);
                }

            }
            else
            {
                String sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8") || response.ContentType.Equals("text/html"))
                {
                    sResponseMessage = response.Content;
                }

                throw new Exception(sResponseMessage);
            }

        }

        /// <summary>
        /// Creates a product attribute and returns it; if the server reports that it already
        /// exists, the existing attribute is fetched and returned instead, so the call also works
        /// when repeated.
        /// </summary>
        public ProductAttribute CreateAttribute(ProductAttribute entity, string storeViewCode, int lTimeout = 0)
        {
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            // The path is kept in a variable because the fallback GET appends the attribute code
            // to the same base.
            var sURL = storeViewCode + "/V1/products/attributes/";
            var request = new RestRequest(sURL, Method.POST);
            if (lTimeout > 0)
            {
                request.Timeout = lTimeout;
            }
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductAttributePostEntity() { Attribute = entity }, Converter.Settings),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return JsonConvert.DeserializeObject<ProductAttribute>(response.Content);
            }
            else
            {
                String sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8") || response.ContentType.Equals("text/html"))
                {
                    sResponseMessage = response.Content;
                }

                // The already-exists case is detected only by the substring "exists" in the error
                // body; for attribute_code "color" under "all" the follow-up GET goes to
                // "all/V1/products/attributes/color".
                if (sResponseMessage.Contains("exists"))
                {
                    request = new RestRequest(sURL + entity.attribute_code, Method.GET);
                    request.AddHeader("Content-Type", "application/json; charset=utf-8");
                    response = restClient.Execute(request);
                    if (response.IsSuccessful)
                    {
                        return JsonConvert.DeserializeObject<ProductAttribute>(response.Content);
                    }
                }
                // If the fallback GET also fails, the original create error is thrown, not the
                // GET's.
                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Lists the options of one attribute without a store view prefix. Failures do not throw:
        /// null is returned and the raw body is written to sMessage, which keeps its previous value
        /// on success.
        /// </summary>
        public ProductAttributeValue[] GetAttributeValues(string sAttributeCode, ref String sMessage)
        {
            // For "color" the path becomes "V1/products/attributes/color/options".
            var path = "V1/products/attributes/{attributeCode}/options".Replace("{attributeCode}", sAttributeCode) ?? "";
            var request = new RestRequest(path, Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return JsonConvert.DeserializeObject<ProductAttributeValue[]>(response.Content);
            }
            else
            {
                sMessage = response.Content;
                return null;
            }

        }

        /// <summary>
        /// Adds an option to an attribute and returns the new option's id taken from the response
        /// text, or null when none can be extracted or the option already exists.
        /// </summary>
        public string CreateAttributeValue(ProductAttributeValue entity, string storeViewCode = "all", string sAttributeCode = "", int lTimeout = 0)
        {
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            // The trailing slash is appended after substitution, giving e.g.
            // "all/V1/products/attributes/color/options/" for the default store view.
            var sPath = "V1/products/attributes/{attributeCode}/options".Replace("{attributeCode}", sAttributeCode) + "/";
            var request = new RestRequest(storeViewCode + "/" + sPath, Method.POST);
            if (lTimeout > 0)
            {
                request.Timeout = lTimeout;
            }
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductAttributeValuePostEntity() { AttributeValue = entity }, Converter.Settings),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                // The id is read by splitting the raw body at underscores and taking the second
                // part with quotes removed; a body such as "\"id_123\"" yields "123", a body
                // without an underscore yields null, and for "a_b_c" only "b" is returned.
                var sSplitResponse = response.Content.Split('_');
                if (sSplitResponse.Count() > 1)
                {
                    return sSplitResponse[1].Replace("\"", "");
                }
                else
                {
                    return null;
                }
            }
            else
            {
                String sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8") || response.ContentType.Equals("text/html"))
                {
                    sResponseMessage = response.Content;
                }
                // An error containing "exists" returns null, the same value as a success without
                // an underscore, so callers cannot tell the two apart.
                if (sResponseMessage.Contains("exists"))
                {
                    return null;
                }
                else
                {
                    throw new Exception(sResponseMessage);
                }

            }

        }
        /// <summary>
        /// Deletes the product whose path segment is built from entity.Id; returns true on success
        /// and otherwise throws, so false is never returned.
        /// </summary>
        public bool Delete(Product entity)
        {
            var request = new RestRequest("V1/products/" + entity.Id.ToString(), Method.DELETE);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                String sResponseMessage = string.Empty;
                // Only an exact JSON content type is parsed; other error bodies give an Exception
                // with an empty message.
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Searches attribute-set groups the same way GetList searches products: criteria become
        /// query parameters, only the envelope's Items are returned, and failures throw with the
        /// transport ErrorMessage.
        /// </summary>
        public List<ProductAttributeGroup> GetAttributeSetGroups(SearchCriteria searchCriteria)
        {
            var request = new RestRequest("V1/products/attribute-sets/groups/list/", Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            NameValueCollection nameValues = searchCriteria.ToNameValueCollection();

            foreach (String sKey in nameValues)
            {
                request.AddQueryParameter(sKey, nameValues[sKey]);
            }

            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                var entities = JsonConvert.DeserializeObject<MagentoListResponse<ProductAttributeGroup>>(response.Content);
                return entities.Items;
            }
            else
            {
                throw new Exception("Abfrage der Attributegruppen gescheitert: " + response.ErrorMessage);
            }

        }

        /// <summary>
        /// Updates a product addressed by entity.Sku in the given store view with a PUT and returns
        /// the server's version of it.
        /// </summary>
        public Product Update(ClientInfo oClientInfo, int id, Product entity, string storeViewCode, int lTimeout = 0, int lShopID=0)
        {
            if (storeViewCode == "")
            {
                storeViewCode = "all";
            }
            var request = new RestRequest(storeViewCode + "/V1/products/" + entity.Sku + "/", Method.PUT);
            if (lTimeout>0)
            {
                request.Timeout = 900000;
            }
            
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductPostEntity() { Product = entity }, Converter.Settings),
                ParameterType.RequestBody);
            // The two log entries bracket the HTTP call so the log shows how long the update round
            // trip took for this shop.
            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Update Request Start", null,lShopID);
            IRestResponse response = restClient.Execute(request);
            ShopConnectorGeneral.CreateLogEntry(oClientInfo, "Update Request Ende", null, lShopID);
            if (response.IsSuccessful)
            {
                return JsonConvert.DeserializeObject<Product>(response.Content);
            }
            else
            {
                // This German default stays as the message when the error body is not the exact
                // JSON content type.
                String sResponseMessage = "Fehler beim Update des Produktes";
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                        if (joResponse["fieldName"] != null)
                        {
                            // The server message may contain a %fieldName placeholder; with
                            // message "%fieldName is required" and fieldName "sku" the thrown text
                            // is "sku is required".
                            sResponseMessage = sResponseMessage.Replace("%fieldName", joResponse["fieldName"].Value<String>());
                        }
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Sends one product link with a PUT under the fixed "all" scope, wrapped in
        /// ProductLinkPutEntity and serialized without Converter.Settings; returns true or throws
        /// with the parsed message.
        /// </summary>
        public bool UpdateLink(string sku, ProductLink productLink)
        {

            var request = new RestRequest("all/V1/products/"+sku + "/links", Method.PUT);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductLinkPutEntity() { Entity = productLink}),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                string sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                        if (joResponse["fieldName"] != null)
                        {
                            sResponseMessage = sResponseMessage.Replace("%fieldName", joResponse["fieldName"].Value<String>());
                        }
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Posts a list of product links under the fixed "all" scope, wrapped in the Items property
        /// of ProductLinksPostEntity; returns true or throws.
        /// </summary>
        public bool UpdateLinks(string sku, List<ProductLink> productLinks)
        {

            var request = new RestRequest("all/V1/products/" + sku + "/links", Method.POST);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductLinksPostEntity() { Items = productLinks}),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                string sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                        if (joResponse["fieldName"] != null)
                        {
                            sResponseMessage = sResponseMessage.Replace("%fieldName", joResponse["fieldName"].Value<String>());
                        }
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Posts a configurable option for the parent SKU under the "all" scope; the error message
        /// gets the same %fieldName substitution as Update, and failures always throw.
        /// </summary>
        public bool SetConfigurableAttribute(string sku, ConfigurableProductOption option)
        {

            var request = new RestRequest("all/V1/configurable-products/" + sku + "/options", Method.POST);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ConfigurableProductOptionPostEntity() {option = option}),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                string sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {                        
                        sResponseMessage =  joResponse["message"].Value<String>();

                        if (joResponse["fieldName"] != null)
                        {
                            sResponseMessage = sResponseMessage.Replace("%fieldName", joResponse["fieldName"].Value<String>());

                        }

                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Attaches a child SKU to a configurable parent. Failures are not thrown: the error text
        /// is written to the shop's log as an Information entry and false is returned, so callers
        /// must check the result.
        /// </summary>
        public bool UpdateChilds(ClientInfo oClientInfo, string sku, string childSKU, int lShopID)
        {
            var request = new RestRequest("all/V1/configurable-products/" + sku + "/child", Method.POST);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductChildPostEntity() { childSku= childSKU }),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                string sResponseMessage = string.Empty;
                // The literal is on the left, so a null ContentType yields false here instead of a
                // NullReferenceException.
                if ("application/json; charset=utf-8".Equals(response.ContentType))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                        if (joResponse["parameters"] != null)
                        {
                            // Only the first element of "parameters" replaces %1; a message
                            // "Product %1 already attached" with parameters ["ABC"] becomes
                            // "Product ABC already attached".
                            sResponseMessage = sResponseMessage.Replace("%1", joResponse["parameters"][0].ToString());
                        }
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Child-Update.";
                    }
                }
                // The log receives an empty message when the error body was not the exact JSON
                // content type.
                ShopConnectorGeneral.CreateLogEntry(oClientInfo, sResponseMessage, null, lShopID, wfEnumEventLogEntryTypes.Information);
                return false;
            }

        }

        /// <summary>
        /// Updates stock through the stock item path with a fixed item id of 1 under the "all"
        /// scope; returns true or throws with the parsed message.
        /// </summary>
        public bool UpdateStockItem(string sku, StockItem item)
        {

            var request = new RestRequest("all/V1/products/" + sku + "/stockItems/1", Method.PUT);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductStockItemPutEntity() { StockItem = item}),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                string sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                        if (joResponse["fieldName"] != null)
                        {
                            sResponseMessage = sResponseMessage.Replace("%fieldName", joResponse["fieldName"].Value<String>());
                        }
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
        /// <summary>
        /// Sends the same stock item PUT, to the same path and with the same wrapper, as
        /// UpdateStockItem; returns true or throws with the parsed message.
        /// </summary>
        public bool LinkConfigurableProducts(string sku, StockItem item)
        {

            var request = new RestRequest("all/V1/products/" + sku + "/stockItems/1", Method.PUT);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(new ProductStockItemPutEntity() { StockItem = item }),
                ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                return true;
            }
            else
            {
                string sResponseMessage = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        sResponseMessage = joResponse["message"].Value<String>();
                        if (joResponse["fieldName"] != null)
                        {
                            sResponseMessage = sResponseMessage.Replace("%fieldName", joResponse["fieldName"].Value<String>());
                        }
                    }
                    else
                    {
                        sResponseMessage = "Unbekannter Fehler in Resource bei Update.";
                    }
                }

                throw new Exception(sResponseMessage);
            }

        }
    }
}
