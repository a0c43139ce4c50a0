/*
 * Helpers for eBay authentication. One fetches a user's auth token through the FetchToken call and
 * returns it joined with its hard expiration time. The other reads the stored RuName for the
 * environment configured in the eBay properties.
 */
using System;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class Security
    { 
        public static string gsGetAuthenticationToken(ClientInfo oClientInfo, string sSecretId, string sUserName)
        {
            // The request is built before the try block, so an exception while reading the error
            // language is not caught here.
            FetchTokenRequestType oApiRequest = new FetchTokenRequestType();
            oApiRequest.SecretID = sSecretId;            
            oApiRequest.Version = Service.sVersionId;
            oApiRequest.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);

            try
            {
                var oService = Service.moGetService(oClientInfo, "FetchToken", false, sUserName);
                FetchTokenResponseType oApiResponse = oService.FetchToken(oApiRequest);

                // When the API reports errors, they are logged and an empty string is returned
                // instead of a token.
                if (oApiResponse.Errors != null && oApiResponse.Errors.Length != 0)
                {
                    ToolFunctions.mLogErrors(oClientInfo, oApiResponse.Errors);
                    return string.Empty;
                }

                // The result has the form token;expiration, with the two parts separated by a
                // single semicolon.
                return oApiResponse.eBayAuthToken + ";" + oApiResponse.HardExpirationTime.ToString();
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent( ex.Message);
                oClientInfo.oErrors.bAdd(ex.Message);
                return string.Empty;
            }
        }

        public static string gsCreateRuName(ClientInfo oClientInfo)
        {
            var oProperties = ToolFunctions.goGetebayProperties(oClientInfo);
            var sType = string.Empty;

            // Only the exact value "Sandbox" selects the development key. Any other value,
            // including a missing property (which defaults to ""), selects the production key.
            if (oProperties.get_sProp("ebayType", "") == "Sandbox")
                sType = "ebayRuName_Dev";
            else
                sType = "ebayRuName_Prd";

            var sRuName = DataMethods.gsGetDBValue(oClientInfo, "PropertyMemo", "tdGeneralPropertiesMemo", "PropertyName=" + DataTools.gsStr2Sql(sType), "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            // When no value is stored, the fixed literal is returned instead, so the method never
            // returns an empty string.
            if (string.IsNullOrEmpty(sRuName)) sRuName = "YOUR_EBAY_RUNAME";
            return sRuName;
        }
    }
}
