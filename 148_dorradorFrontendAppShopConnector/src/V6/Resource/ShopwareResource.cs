using System.Collections.Generic;
using System.Linq;
using System.Net;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Media;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search.Filter;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using dorrador.FrontendApp.ShopConnectorShopware.V6_4.Response;
using dorrador.Sys.Data;
using Newtonsoft.Json.Linq;
using RestSharp;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6.Resource
{
    /// <summary>Reads and writes the entities under one path of the Admin API (e.g. "product-media").</summary>
    public class ShopwareResource<T>
    {
        protected RestService restService;
        protected string sPath;

        public ShopwareResource(RestService restService, string sPath)
        {
            this.restService = restService;
            this.sPath = sPath;
        }

        /// <summary>The entity with the id, null when the shop has none.</summary>
        public T Get(ClientInfo oClientInfo, int lShopID, string sId, IEnumerable<Parameter> aParams = null)
        {
            IRestResponse oResponse = restService.Execute(oClientInfo, lShopID, sPath + "/" + sId, Method.GET, null, aParams);
            if (oResponse.StatusCode == HttpStatusCode.NotFound) return default(T);
            return RestService.goGetData<T>(oResponse);
        }

        /// <summary>Creates the entity and returns it as the shop stored it.</summary>
        public T Create(ClientInfo oClientInfo, int lShopID, T oEntity)
        {
            return RestService.goGetData<T>(restService.Execute(oClientInfo, lShopID, sPath + "?_response=true", Method.POST, oEntity));
        }

        /// <summary>Writes the entity's set members under its id and returns it as the shop stored it.</summary>
        public T Update(ClientInfo oClientInfo, int lShopID, T oEntity)
        {
            string sId = (string)JObject.FromObject(oEntity)["id"];
            return RestService.goGetData<T>(restService.Execute(oClientInfo, lShopID, sPath + "/" + sId + "?_response=true", Method.PATCH, oEntity));
        }

        public bool Delete(ClientInfo oClientInfo, int lShopID, string sId)
        {
            return restService.Execute(oClientInfo, lShopID, sPath + "/" + sId, Method.DELETE).IsSuccessful;
        }
    }

    /// <summary>Searches the entities of one kind (POST search/{entity}).</summary>
    public class SearchResource<T>
    {
        protected RestService restService;
        protected string sEntity;

        public SearchResource(RestService restService, string sEntity)
        {
            this.restService = restService;
            this.sEntity = sEntity;
        }

        public SearchSuccess<T> Search(ClientInfo oClientInfo, int lShopID, SearchRequestBody oBody)
        {
            IRestResponse oResponse = restService.Execute(oClientInfo, lShopID, "search/" + sEntity, Method.POST, oBody);
            if (!oResponse.IsSuccessful) RestService.goGetData<object>(oResponse);
            return JObject.Parse(oResponse.Content).ToObject<SearchSuccess<T>>();
        }
    }

    /// <summary>The shop's media files: an entry is created first, its file uploaded to it after.</summary>
    public class MediaResource : ShopwareResource<MediaEntity>
    {
        public MediaResource(RestService restService) : base(restService, "media") { }

        /// <summary>Uploads the file's bytes into the media entry; the answer tells whether the shop took it.</summary>
        public IRestResponse Upload(ClientInfo oClientInfo, int lShopID, string sMediaId, string sFileName, string sExtension, byte[] abData)
        {
            var aParams = new List<Parameter>
            {
                new Parameter("fileName", sFileName, ParameterType.QueryString),
                new Parameter("extension", (sExtension ?? "").TrimStart('.'), ParameterType.QueryString),
                new Parameter("application/octet-stream", abData, ParameterType.RequestBody)
            };
            return restService.Execute(oClientInfo, lShopID, "_action/media/" + sMediaId + "/upload", Method.POST, null, aParams);
        }

        /// <summary>The id of the media file with the name and extension, empty when there is none.</summary>
        public string GetMediaIdByFilename(ClientInfo oClientInfo, int lShopID, string sFileName, string sExtension)
        {
            var oSearch = new SearchResource<MediaEntity>(restService, "media").Search(oClientInfo, lShopID, new SearchRequestBody
            {
                Filter = new List<Filter>
                {
                    new MutliFilter("AND", new List<Filter> { new EqualsFilter<string>("fileName", sFileName), new EqualsFilter<string>("fileExtension", (sExtension ?? "").TrimStart('.')) })
                }
            });
            return oSearch.Data.FirstOrDefault()?.Id ?? "";
        }
    }
}
