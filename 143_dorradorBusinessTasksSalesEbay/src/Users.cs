/*
 * Looks up an eBay user's registration address through the GetUser API call and returns it as the
 * program's Address type. Failures are written to the client's logs and error list and reach
 * callers as null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.BusinessTasks.Sales.Ebay.com.ebay.developer;

namespace dorrador.BusinessTasks.Sales.Ebay
{
    public class Users
    {
        #region Methods

        /// <summary>
        /// A null result means eBay reported errors or the call threw. An Address is still returned
        /// when the response has no User, left uninitialized in that case, so a failed call can be
        /// told apart from an empty answer.
        /// </summary>
        public static Address goGetUserRegistrationAddress(ClientInfo oClientInfo, String sItemID, string sUserID)
        {
            GetUserRequestType oAPIRequest = new GetUserRequestType();
            oAPIRequest.Version = Service.sVersionId;
            oAPIRequest.ErrorLanguage = ToolFunctions.msGetErrorLanguage(oClientInfo);
            oAPIRequest.ItemID = sItemID;
            oAPIRequest.UserID = sUserID;

            try
            {
                eBayAPIInterfaceService apiService = Service.moGetService(oClientInfo, "GetUser");

                GetUserResponseType oAPIRespond = apiService.GetUser(oAPIRequest);
                if (oAPIRespond.Errors != null && oAPIRespond.Errors.Length > 0)
                {
                    // Errors in the response body are logged without throwing, so the caller only
                    // sees the null.
                    ToolFunctions.mLogErrors(oClientInfo, oAPIRespond.Errors);
                    return null;
                }

                Address oAddress = new Address();
                if (oAPIRespond.User != null) oAddress.gbInitializeAddressType(oAPIRespond.User.RegistrationAddress);
                return oAddress;
            }
            catch (System.Exception ex)
            {
                oClientInfo.LogSysEvent(ex.Message);
                oClientInfo.oErrors.bAdd(ex.Message);
                return null;
            }
        }

        #endregion  // of Methods
    }
}
