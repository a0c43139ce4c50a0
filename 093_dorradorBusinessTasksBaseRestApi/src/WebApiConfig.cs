/*
 * Serves entity sets as OData-style JSON through GET api/{entityset}. The assembly attribute runs
 * Start before the application starts, and Start registers a global Basic authentication filter
 * and the one route. When the login succeeds, the filter puts a principal on the request that
 * carries the login's client ID. EntitySetController reads that principal in mbRegistered. It then
 * hands the request to the data access, which fills the entity collection and the OData count and
 * next link that Get copies into the body.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Filters;
using System.Web.Http.OData;
using System.Web.Http.OData.Extensions;
using System.Web.Http.OData.Routing;
using Microsoft.Data.Edm.Library;

[assembly: PreApplicationStartMethod(typeof(dorrador.BusinessTasks.Base.RestApi.WebApiConfig), "Start")]

namespace dorrador.BusinessTasks.Base.RestApi
{
    /// <summary>
    /// The REST API's start in the web application: GET api/{entity set} reaches the entity set's
    /// data access class; Basic authentication logs the API in (LoginMethods.LoginToGlobalMf) and
    /// hands its session on in the BasicAuthenticationIdentity that IDataAccess.goCreateEDM reads.
    /// </summary>
    public static class WebApiConfig
    {
        public static void Start()
        {
            // Configure runs Register on the global configuration and then initializes it.
            GlobalConfiguration.Configure(Register);
        }

        public static void Register(HttpConfiguration oConfig)
        {
            // Added globally, so the filter runs for every request to every controller.
            oConfig.Filters.Add(new BasicAuthenticationFilter());
            // Every api/{entityset} path goes to EntitySetController, and the segment arrives as
            // Get's entityset parameter.
            oConfig.Routes.MapHttpRoute("RestApi", "api/{entityset}", new { controller = "EntitySet" });
        }

        internal static string gsAppName()
        {
            // Outside a request there is no HttpContext, and the app name is then "".
            return HttpContext.Current == null ? "" : Convert.ToString(HttpContext.Current.Application["AppName"]);
        }
    }

    public class BasicAuthenticationFilter : IAuthenticationFilter
    {
        public bool AllowMultiple => false;

        public Task AuthenticateAsync(HttpAuthenticationContext oContext, CancellationToken oCancel)
        {
            var oAuth = oContext.Request.Headers.Authorization;
            // Without a Basic header the request passes on with no principal and no error result;
            // ChallengeAsync adds nothing either.
            if (oAuth == null || oAuth.Scheme != "Basic" || oAuth.Parameter == null) return Task.FromResult(0);
            // The count of 2 splits only at the first colon, so "bob:a:b" gives user "bob" and
            // password "a:b".
            string[] asCredentials = Encoding.UTF8.GetString(Convert.FromBase64String(oAuth.Parameter)).Split(new[] { ':' }, 2);
            var oIdentity = new BasicAuthenticationIdentity(asCredentials[0], asCredentials.Length > 1 ? asCredentials[1] : "");
            var oClientInfo = LoginMethods.LoginToGlobalMf(WebApiConfig.gsAppName());
            // A null login result answers 401 without running the controller.
            if (oClientInfo == null)
                oContext.ErrorResult = new System.Web.Http.Results.UnauthorizedResult(new System.Net.Http.Headers.AuthenticationHeaderValue[0], oContext.Request);
            else
            {
                // The client ID set here is what mbRegistered later uses to find the caller's
                // session.
                oIdentity.sClientID = oClientInfo.sClientID;
                oContext.Principal = new GenericPrincipal(oIdentity, null);
            }
            return Task.FromResult(0);
        }

        public Task ChallengeAsync(HttpAuthenticationChallengeContext oContext, CancellationToken oCancel)
        {
            return Task.FromResult(0);
        }
    }

    /// <summary>
    /// One entity set as OData JSON: its rows (value), and the link to the next page or the count.
    /// </summary>
    public class EntitySetController : ApiController
    {
        public HttpResponseMessage Get(string entityset)
        {
            // An empty name means the entity set has no registered data access class.
            string sClass = DataAccessMethods.gsGetControllerClassName(entityset);
            // The SmartReport sources are entity sets under the controller names that the handlers
            // of WebApiConfig/GetRegisteredClasses (SmartReportSourcesEvent) register.
            if (sClass.Length == 0 && entityset.StartsWith("SmartReportDataClass_") && mbRegistered(entityset)) sClass = entityset;
            if (sClass.Length == 0) return Request.CreateResponse(HttpStatusCode.NotFound);

            var oType = new EdmEntityType(typeof(IDataAccess).Namespace, entityset);
            Request.ODataProperties().Model = new EdmModel();
            Request.ODataProperties().Path = new ODataPath(new EdmCollectionType(new EdmEntityTypeReference(oType, false)));
            // The class is named by namespace and controller name, so sClass "X" gives
            // "<IDataAccess namespace>.X".
            EdmEntityObjectCollection colEntities = DataAccessMethods.oCreateEDMByDataAccess(typeof(IDataAccess).Namespace + "." + sClass,
                WebApiConfig.gsAppName(), Request, Configuration.Services);
            // A null collection means the data access refused the call, for example without a
            // session.
            if (colEntities == null) return Request.CreateResponse(HttpStatusCode.Unauthorized);

            var aoRows = new List<Dictionary<string, object>>();
            foreach (EdmEntityObject oEntity in colEntities)
            {
                var oRow = new Dictionary<string, object>();
                // Only properties that were set on the entity appear in its row.
                foreach (string sName in oEntity.GetChangedPropertyNames())
                {
                    oEntity.TryGetPropertyValue(sName, out object oValue);
                    oRow[sName] = oValue;
                }
                aoRows.Add(oRow);
            }
            var oBody = new Dictionary<string, object>();
            // The count and next link exist only when the data access set them, so either key may
            // be missing from the body.
            if (Request.ODataProperties().TotalCount != null) oBody["odata.count"] = Request.ODataProperties().TotalCount;
            oBody["value"] = aoRows;
            if (Request.ODataProperties().NextLink != null) oBody["odata.nextLink"] = Request.ODataProperties().NextLink;
            return Request.CreateResponse(HttpStatusCode.OK, oBody);
        }

        // Whether a handler of the API's registration event, raised in the caller's session, gives
        // a class under the controller name sControllerName; without a session the data access
        // refuses the call.
        private bool mbRegistered(string sControllerName)
        {
            var oIdentity = User?.Identity as BasicAuthenticationIdentity;
            // Returning true lets Get go on to the data access call, whose refusal then answers
            // 401.
            if (string.IsNullOrEmpty(oIdentity?.sClientID)) return true;
            var colClasses = new HashSet<IDataAccess>();
            var oDyn = new dorrador.Sys.Tools.DynamicObject();
            oDyn.set_Prop("EdmEntities", colClasses);
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(dorrador.Sys.Data.ClientLogin.goGetClientInfo(oIdentity.sClientID, WebApiConfig.gsAppName()),
                "WebApiConfig", "GetRegisteredClasses", "", oDyn);
            // The class counts as registered when any handler added an instance whose controller
            // name matches exactly.
            foreach (IDataAccess oClass in colClasses)
                if (oClass.sControllerName == sControllerName) return true;
            return false;
        }
    }
}
