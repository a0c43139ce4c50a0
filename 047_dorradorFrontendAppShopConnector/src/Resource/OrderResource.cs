/*
 * Wraps the Magento order endpoints for reading, listing, updating, deleting, shipping and
 * invoicing orders through the injected IRestClient. Each method reports errors in its own way.
 * GetOne and Update throw with RestSharp's ErrorMessage, GetList throws with the raw body, Delete
 * returns false, and Ship and Invoice read the JSON "message" field. Create always throws
 * NotSupportedException. Ship and Invoice serialize their payload with Serialize.ToJson and return
 * the integer the server sends back.
 */
using System;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Order;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Response;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Serialization;
using RestSharp;
using RestSharp.Deserializers;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource
{
    public class OrderResource : IMagentoResource<Entities.Order.Order>
    {
        private IRestClient restClient;
        
        public OrderResource(IRestClient restClient)
        {
            this.restClient = restClient;
        }

        /// <summary>
        /// Interface overload that delegates to the out overload and discards the raw body it
        /// captures.
        /// </summary>
        public Entities.Order.Order GetOne(int id, string storeViewCode = null)
        {
            string content = null;
            return GetOne(id, out content);
        }

        public Entities.Order.Order GetOne(int id, out string content)
        {
            // The interpolation only concatenates strings: id 42 gives "V1/orders/42".
            RestSharp.RestRequest request = new RestSharp.RestRequest($"{"V1/orders/" + string.Format("{0}", id)}", RestSharp.Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");

            IRestResponse response = restClient.Execute(request);
            // The raw body is stored before the status check, so callers of this overload get the
            // exact JSON text as well as the parsed order.
            content = response.Content;
            if (response.IsSuccessful)
            {
                Entities.Order.Order responseresult = JsonConvert.DeserializeObject<Entities.Order.Order>(response.Content);
                return responseresult;
            }
            else
            {
                // RestSharp fills ErrorMessage for transport errors; for a completed HTTP error
                // status it may be unset, and then the exception carries no server text.
                throw new System.Exception(response.ErrorMessage);
            }
        }

        public System.Collections.Generic.List<Entities.Order.Order> GetList(SearchCriteria searchCriteria)
        {
            RestSharp.RestRequest request = new RestSharp.RestRequest("V1/orders/", RestSharp.Method.GET);

            request.AddHeader("Content-Type", "application/json; charset=utf-8");

            var searchCriteriaDictionary = searchCriteria.ToNameValueCollection();

            foreach (string key in searchCriteriaDictionary)
            {
                request.AddQueryParameter(key, searchCriteriaDictionary[key]);
            }          
            
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                MagentoListResponse<Entities.Order.Order> responseresult = JsonConvert.DeserializeObject<MagentoListResponse<Entities.Order.Order>>(response.Content);
                return responseresult.Items;
            }
            else
            {
                // The unparsed response body becomes the exception text.
                throw new System.Exception(response.Content);
            }
        }

        public Entities.Order.Order Create(Entities.Order.Order entity, string storeViewCode = null)
        {
            throw new System.NotSupportedException();
        }

        public bool Delete(Entities.Order.Order entity)
        {
            // The path is built from the order's own EntityId, so the entity must have been loaded
            // or filled in with that value.
            RestSharp.RestRequest request = new RestSharp.RestRequest($"{"V1/orders/" + entity.EntityId}", RestSharp.Method.DELETE);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");

            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                // Any failure, whether a transport error or an HTTP error status, yields false
                // instead of an exception.
                return (true);
            }
            else
                return false;
        }

        public Entities.Order.Order Update(int id, Entities.Order.Order entity, string storeViewCode = null)
        {
            // The order is sent with POST to the single-order path, and the body comes from
            // Serialize.ToJson rather than Converter.Settings.
            RestSharp.RestRequest request = new RestSharp.RestRequest($"{"V1/orders/" + id}", RestSharp.Method.POST);

            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", Serialize.ToJson(entity), ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            
            if (response.IsSuccessful)
            {
                Entities.Order.Order responseresult = JsonConvert.DeserializeObject<Entities.Order.Order>(response.Content);
                return responseresult;
            }
            else
            {
                throw new System.Exception(response.ErrorMessage);
            }
        }

        /// <summary>
        /// AusbuchenBestellung
        /// </summary>
        /// <param name="id">OrderId</param>
        /// <param name="entity"></param>
        /// <param name="storeViewCode"></param>
        /// <returns></returns>
        /// <example>{"items": [{ "order_item_id": 2, "qty": 2},{ "order_item_id": 3, "qty": 5}], "notify": false, "appendComment": true, "comment": {"extension_attributes": [],"comment": "Testnachricht für Versendung","is_visible_on_front": 0},"tracks": [{"extension_attributes": [],"track_number": "1234567890","title": "Test 1234567890","carrier_code": "custom"}],"packages":[{"extension_attributes": [],"items": [{"order_item_id": 0,"qty": 0}],"weight": 0,"qty": 0,"dimensions": {"extension_attributes": [],"length": 0,"width": 0,"height": 0},"shipping_label":"string","customs": {"extension_attributes": [],"content_type": 0,"content_type_other": "string","non_delivery": 0,"contents_explanation": "string","invoice_number": "string","license_number": "string","certificate_number": "string","restriction_type": 0,"restriction_type_other_explanation": "string"}}],"arguments": {"extension_attributes": []}}</example>
        public int Ship(int id, OrderShipment entity, string storeViewCode = null)
        {
            // Uses the singular "order" segment with a leading slash: id 15 gives
            // "/V1/order/15/ship", unlike the "V1/orders" paths used above.
            RestSharp.RestRequest request = new RestSharp.RestRequest($"/V1/order/{id}/ship", RestSharp.Method.POST);

            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", Serialize.ToJson(entity), ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            
            if (response.IsSuccessful)
            {
                // The endpoint replies with a bare JSON integer, which is returned directly.
                return JsonConvert.DeserializeObject<int>(response.Content);
            }
            else
            {
                string msg = string.Empty;
                // Unlike CategoryResource, only "message" is read here; no "parameters" field is
                // looked at.
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        msg = (joResponse["message"].Value<string>());
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei Ship.";
                }
                throw new System.Exception(msg);
            }
        }
        
        /// <summary>
        /// AusbuchenBestellung
        /// </summary>
        /// <param name="id">OrderId</param>
        /// <param name="entity"></param>
        /// <param name="storeViewCode"></param>
        /// <returns></returns>
        /// <example>{"items": [{ "order_item_id": 2, "qty": 2},{ "order_item_id": 3, "qty": 5}], "notify": false, "appendComment": true, "comment": {"extension_attributes": [],"comment": "Testnachricht für Versendung","is_visible_on_front": 0}, "arguments": {"extension_attributes": []}}</example>
        public int Invoice(int id, OrderInvoice entity, string storeViewCode = null)
        {
            // Example: id 15 gives "/V1/order/15/invoice"; the body follows the example above.
            RestSharp.RestRequest request = new RestSharp.RestRequest($"/V1/order/{id}/invoice", RestSharp.Method.POST);

            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", Serialize.ToJson(entity), ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            
            if (response.IsSuccessful)
            {
                // As with Ship, the bare integer in the reply is the result.
                return JsonConvert.DeserializeObject<int>(response.Content);
            }
            else
            {
                string msg = string.Empty;
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        msg = (joResponse["message"].Value<string>());
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei Invoice.";
                }
                throw new System.Exception(msg);
            }
        }
    }
}
