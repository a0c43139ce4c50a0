/*
 * Wraps the Magento REST category endpoints behind IMagentoResource<Category>. Each call builds
 * one RestSharp request and sends it through the injected IRestClient. Create and Update wrap the
 * category in a CategoryPostEntity and serialize it with Converter.Settings, while GetOne, GetList
 * and Move read the reply with Newtonsoft. Every method except Delete handles failure the same
 * way: a non-successful response becomes a System.Exception whose text comes from the JSON
 * "message" field, or from a fixed fallback text. The class keeps no state besides the client, so
 * its methods can be called in any order.
 */
using System;
using System.Linq;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Category;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Entities.Tools;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Response;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using RestSharp;
using RestSharp.Deserializers;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource
{
    public class CategoryResource : IMagentoResource<Category>
    {
        /// <summary>
        /// Relative paths such as "V1/categories" are resolved against whatever base address this
        /// injected client carries.
        /// </summary>
        private IRestClient restClient;
        
        /// <summary>
        /// The client is not checked here, so a null client only fails at the first Execute call,
        /// with a NullReferenceException.
        /// </summary>
        public CategoryResource(IRestClient restClient)
        {
            this.restClient = restClient;
        }
        
        /// <summary>
        /// Returns a new Category deserialized from the server's reply rather than the instance
        /// passed in, so server-assigned fields appear only on the returned object.
        /// </summary>
        public Category Create(Category entity, string storeViewCode = "all")
        {
            CategoryPostEntity postEntity = new CategoryPostEntity();
            postEntity.Category = entity;
            // The category is posted to the collection path; the entity's Id is not part of it.
            RestSharp.RestRequest request = new RestSharp.RestRequest("V1/categories", RestSharp.Method.POST);
            // With ParameterType.RequestBody, RestSharp takes the first argument of AddParameter
            // as the body's content type, so the serialized JSON is sent unchanged as the raw
            // body.
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(postEntity, Converter.Settings),ParameterType.RequestBody);
            
            // Execute is synchronous and does not throw on HTTP error statuses or transport
            // failures; both cases end with IsSuccessful set to false.
            IRestResponse response = restClient.Execute(request);

            // IsSuccessful needs a completed response with a 2xx status code.
            if (response.IsSuccessful)
            {
                // The reply is read with Newtonsoft's default settings, not with the
                // Converter.Settings used to build the request.
                return JsonConvert.DeserializeObject<Category>(response.Content);
            }
            else
            {
                string msg = string.Empty;
                // The content type is compared as an exact string, so any other value, such as an
                // HTML error page, skips parsing and the exception below carries an empty message.
                if (response.ContentType.Equals("application/json; charset=utf-8"))
                {
                    // JObject.Parse throws a JsonReaderException if the body is not a JSON object,
                    // and that exception then reaches the caller instead of the one below.
                    JObject joResponse = JObject.Parse(response.Content);
                    if (joResponse["message"] != null)
                    {
                        msg = (joResponse["message"].Value<string>());
                        if (joResponse["parameters"] != null)
                        {
                            JArray pparameters = JArray.FromObject(joResponse["parameters"]);
                            for (int i = 0; i < pparameters.Count<JToken>(); i++)
                                msg.Replace("%i", pparameters[i].Value<string>());
                        }
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei Create.";
                }
                // A plain System.Exception is thrown, so callers cannot tell the HTTP status apart
                // from the message text alone.
                throw new System.Exception(msg);
            }
        }

        /// <summary>
        /// Category deletion is not offered by this resource; every call throws.
        /// </summary>
        public bool Delete(Category entity)
        {
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Ruft die Liste von Kategorien ab.
        /// </summary>
        /// <param name="searchCriteria"></param>
        /// <returns></returns>
        /// <remarks>
        /// <para>/V1/categories/?filterGroups[0][filters][0][field]=id&filterGroups[0][filters][0][value]=10&filterGroups[0][filters][0][conditionType]=eq&fields=items[*],filterGroups[0][filters][0][field]</para>
        /// <para>/rest/V1/categories/?filterGroups[0][filters][0][field]=is_active&filterGroups[0][filters][0][value]=true&filterGroups[0][filters][0][conditionType]=eq</para>
        /// <para>werte?filterGroups[0][filters][0][field]=Field&filterGroups[0][filters][0][value]=%&filterGroups[0][filters][0][conditionType]=eq</para>
        /// </remarks>

        public System.Collections.Generic.List<Category> GetList(SearchCriteria searchCriteria)
        {
            // Sent to the collection path with a trailing slash; the filters travel only in the
            // query string.
            RestSharp.RestRequest request = new RestSharp.RestRequest("V1/categories/", RestSharp.Method.GET);

            request.AddHeader("Content-Type", "application/json; charset=utf-8");

            // A null searchCriteria throws here, before any request is sent.
            var searchCriteriaDictionary = searchCriteria.ToNameValueCollection();

            // Each key of the flattened criteria becomes one query parameter, using bracketed
            // names such as those in the remarks above.
            foreach (string key in searchCriteriaDictionary)
            {
                request.AddQueryParameter(key, searchCriteriaDictionary[key]);
            }          
            
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                // Only Items is returned; total_count and search_criteria from the reply are
                // dropped, and Items is null if the body has no "items" field.
                MagentoListResponse<Category>  responseresult = JsonConvert.DeserializeObject<MagentoListResponse<Category>>(response.Content);
                return  responseresult.Items;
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
                        if (joResponse["parameters"] != null)
                        {
                            JArray pparameters = JArray.FromObject(joResponse["parameters"]);
                            for (int i = 0; i < pparameters.Count<JToken>(); i++)
                                msg.Replace("%i", pparameters[i].Value<string>());
                        }
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei GetList.";
                }
                throw new System.Exception(msg);
            }
        }

        /// <summary>
        /// The storeViewCode default of null means the unscoped path is used unless a store code is
        /// passed.
        /// </summary>
        public Category GetOne(int id, string storeViewCode = null)
        {
            // aufbau der url - teil 1
                
            string resource;
            // Example: id 7 with storeViewCode "default" gives "default/V1/categories/7"; with
            // null it gives "V1/categories/7".
            if (storeViewCode != null)
            {
                resource = string.Format("{0}/{1}{2}", storeViewCode, "V1/categories/", id);
            }
            else
            {
                resource = string.Format("{0}{1}", "V1/categories/", id);
            }

            RestSharp.RestRequest request = new RestSharp.RestRequest(resource,RestSharp.Method.GET);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                // On success the single category object in the body is mapped onto a new Category.
                return JsonConvert.DeserializeObject<Category>(response.Content);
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
                        if (joResponse["parameters"] != null)
                        {
                            JArray pparameters = JArray.FromObject(joResponse["parameters"]);
                            for (int i = 0; i < pparameters.Count<JToken>(); i++)
                                msg.Replace("%i", pparameters[i].Value<string>());
                        }
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei Update.";
                }
                throw new System.Exception(msg);
            }
        }
        
        /// <summary>
        /// Example: Move(5, 3, null) sends a PUT to "V1/categories/5/move" with parent_id 3 and
        /// after_id taken from the null argument.
        /// </summary>
        public bool Move(int id, int? parentId = null, int? afterId = null)
        {
            RestSharp.RestRequest request = new RestSharp.RestRequest($"V1/categories/{id}/move", RestSharp.Method.PUT);

            JObject wrapper = new JObject();
            // JObject.Add accepts int? through JToken's implicit conversion, and a null argument
            // becomes a JSON null value.
            wrapper.Add("parent_id", parentId);
            wrapper.Add("after_id", afterId);
            
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(wrapper, Converter.Settings),ParameterType.RequestBody);
            IRestResponse response = restClient.Execute(request);
            if (response.IsSuccessful)
            {
                // The endpoint replies with a bare JSON boolean, which is deserialized directly as
                // the result.
                return JsonConvert.DeserializeObject<bool>(response.Content);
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
                        if (joResponse["parameters"] != null)
                        {
                            JArray pparameters = JArray.FromObject(joResponse["parameters"]);
                            for (int i = 0; i < pparameters.Count<JToken>(); i++)
                                msg.Replace("%i", pparameters[i].Value<string>());
                        }
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei Update.";
                }
                throw new System.Exception(msg);
            }
        }

        /// <summary>
        /// Unlike GetOne, storeViewCode defaults to "all", so a call without it goes to
        /// "all/V1/categories/{id}", for example "all/V1/categories/12"; only an explicit null
        /// drops the prefix.
        /// </summary>
        public Category Update(int id, Category entity, string storeViewCode = "all")
        {
            // aufbau der url - teil 1
                
            string resource;
            if (storeViewCode != null)
            {
                resource = string.Format("{0}/{1}{2}", storeViewCode, "V1/categories/", id);
            }
            else
            {
                resource = string.Format("{0}{1}", "V1/categories/", id);
            }
            
            CategoryPostEntity postEntity = new CategoryPostEntity();
            postEntity.Category = entity;
            // The whole wrapped entity is sent with PUT to the single-item path built above.
            RestSharp.RestRequest request = new RestSharp.RestRequest(resource, RestSharp.Method.PUT);
            request.AddHeader("Content-Type", "application/json; charset=utf-8");
            request.AddParameter("text/json", JsonConvert.SerializeObject(postEntity, Converter.Settings),ParameterType.RequestBody);
            
            IRestResponse response = restClient.Execute(request);

            if (response.IsSuccessful)
            {
                // Returns the category as the server echoes it back after the update.
                return JsonConvert.DeserializeObject<Category>(response.Content);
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
                        if (joResponse["parameters"] != null)
                        {
                            JArray pparameters = JArray.FromObject(joResponse["parameters"]);
                            for (int i = 0; i < pparameters.Count<JToken>(); i++)
                                msg.Replace("%i", pparameters[i].Value<string>());
                        }
                    }
                    else
                        msg = "Unbekannter Fehler in Resource bei Update.";
                }
                throw new System.Exception(msg);
            }
        }
    }
}
