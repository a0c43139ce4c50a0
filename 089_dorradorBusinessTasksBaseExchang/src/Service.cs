/*
 * Builds Exchange Web Services connections from the user data: it creates a service for the
 * configured version, sets network credentials, and then either uses a stored endpoint URL or
 * finds one through Autodiscover. Autodiscover may only follow redirections to HTTPS addresses. A
 * URL found by Autodiscover is written back into the user data, so later connections with the same
 * object skip discovery.
 */
using System;
using Microsoft.Exchange.WebServices.Data;
using dorrador.Sys.Data;
using System.Net;
using Microsoft.Exchange.WebServices.Autodiscover;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    public sealed class Service
    {
        private Service()
        { }

        static Service()
        {
            // Runs once, before any static member is first used, so the certificate callback setup
            // is in place before any connection is made.
            CertificateCallback.Initialize();
        }

        /// <summary>
        /// Autodiscover calls this for each redirection it meets. For example, a redirection URL
        /// with the "http" scheme returns false and is not followed.
        /// </summary>
        private static bool bRedirectionUrlValidationCallback(string sRedirectionUrl)
        {
            // The default for the validation callback is to reject the URL.
            bool lReturn = false;

            Uri oRedirectionUri = new Uri(sRedirectionUrl);

            // Validate the contents of the redirection URL. In this simple validation
            // callback, the redirection URL is considered valid if it is using HTTPS
            // to encrypt the authentication credentials. 
            if (oRedirectionUri.Scheme == "https")
            {
                // The redirection URL is valid and Autodiscover can proceed with redirection.
                lReturn = true;
            }

            return lReturn;
        }

        public static ExchangeService oConnectToService(ExchangeUserData oUserData)
        {
           return oConnectToService(oUserData, null);
        }

        public static ExchangeService oConnectToService(ExchangeUserData oUserData, ITraceListener oListener)
        {
            ExchangeService oService = new ExchangeService(oUserData.oEWSVersion);

            // Tracing is switched on with every flag only when a listener is passed; the overload
            // without a listener passes null.
            if (oListener != null)
            {
                oService.TraceListener = oListener;
                oService.TraceFlags = Microsoft.Exchange.WebServices.Data.TraceFlags.All; 
                oService.TraceEnabled = true;
            }

            oService.Credentials = new NetworkCredential(oUserData.sLoginname, oUserData.oPassword);

            // With no stored URL, Autodiscover resolves one from the email address. Storing it in
            // oUserData means a second call with the same object goes straight to the else branch.
            if (oUserData.oExchangeURL == null)
            {
                oService.AutodiscoverUrl(oUserData.sEmailAddress, new AutodiscoverRedirectionUrlValidationCallback(bRedirectionUrlValidationCallback));
                oUserData.oExchangeURL = oService.Url;
            }
            else
                oService.Url = oUserData.oExchangeURL;
            
            return oService;
        }

        public static string gsGetAutodiscoverUrl(ExchangeUserData oUserData)
        { 
            try 
            {
                ExchangeService oService = new ExchangeService(oUserData.oEWSVersion);
                oService.Credentials = new NetworkCredential(oUserData.sLoginname, oUserData.sPassword);
                oService.AutodiscoverUrl(oUserData.sEmailAddress, new AutodiscoverRedirectionUrlValidationCallback(bRedirectionUrlValidationCallback));

                return oService.Url.OriginalString;
            }
            catch { return string.Empty; }
        }
    }
}
