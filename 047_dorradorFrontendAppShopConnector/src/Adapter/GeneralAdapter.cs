/*
 * Sends a generic REST request, described by a DynamicObject, to the shop through GeneralResource,
 * turning a numeric method code into an HTTP verb and returning the response text.
 */
using dorrador.FrontendApp.ShopConnector;
using dorrador.FrontendApp.ShopConnectorMagento.V2_3.Resource;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using RestSharp;

namespace dorrador.FrontendApp.ShopConnectorMagento.V2_3.Adapter
{
    public class GeneralAdapter
    {
        protected GeneralResource generalResource;

        public GeneralResource GeneralResource { get { return generalResource; } }

        public GeneralAdapter(IRestClient restClient)
        {
            generalResource = new GeneralResource(restClient);

        }
        /// <summary>
        /// Reads URL, Method and SerializedObject from oParams, using an empty string or 0 when a
        /// value is absent, and returns whatever sExecuteRequest returns for this shop.
        /// </summary>
        public string gsExecuteRequest(Sys.Data.ClientInfo oClientInfo, int lShopID, DynamicObject oParams)
        {
            string sReturn = string.Empty;
            Method oMethod = Method.POST;
            string sURL = oParams.get_sProp("URL", "");
            int lMethod = oParams.get_lProp("Method", 0);
            string sSerializedObject = oParams.get_sProp("SerializedObject", "");

            // Code 2 selects PUT and code 3 selects GET; any other value, including a missing one
            // read as 0, keeps POST.
            switch (lMethod)
            {
                case 2:
                    oMethod = Method.PUT;
                    break;
                case 3:
                    oMethod = Method.GET;
                    break;
                default:
                    break;
            }

            sReturn = generalResource.sExecuteRequest(oClientInfo, lShopID, sURL, oMethod, sSerializedObject);
            return sReturn;
        }
    }
}
