using System.Collections.Generic;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Common;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Order;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Entities.Search;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Resource;
using dorrador.FrontendApp.ShopConnectorShopware.V6.Service;
using dorrador.Sys.Data;
using RestSharp;

namespace dorrador.FrontendApp.ShopConnectorShopware.V6_4.Resource
{
    /// <summary>The shop's orders: search, read with associations, and move along the order's state machine.</summary>
    public class OrderResource : ShopwareResource<OrderEntity>
    {
        public OrderResource(RestService restService) : base(restService, "order") { }

        public List<OrderEntity> Search(ClientInfo oClientInfo, int lShopID, SearchRequestBody oBody)
        {
            return new SearchResource<OrderEntity>(restService, "order").Search(oClientInfo, lShopID, oBody).Data;
        }

        /// <summary>The order; sResponse is the shop's answer as it came.</summary>
        public OrderEntity Get(ClientInfo oClientInfo, int lShopID, string sOrderId, out string sResponse, List<Parameter> aParams)
        {
            IRestResponse oResponse = restService.Execute(oClientInfo, lShopID, sPath + "/" + sOrderId, Method.GET, null, aParams);
            sResponse = oResponse.Content;
            return RestService.goGetData<OrderEntity>(oResponse) ?? new OrderEntity();
        }

        /// <summary>Runs the transition on the order's state; null when the shop refuses it.</summary>
        public StateMachineState ChangeStatus(ClientInfo oClientInfo, int lShopID, string sOrderId, string sTransition)
        {
            IRestResponse oResponse = restService.Execute(oClientInfo, lShopID, "_action/order/" + sOrderId + "/state/" + sTransition, Method.POST);
            return oResponse.IsSuccessful ? Newtonsoft.Json.JsonConvert.DeserializeObject<StateMachineState>(oResponse.Content) : null;
        }
    }
}
