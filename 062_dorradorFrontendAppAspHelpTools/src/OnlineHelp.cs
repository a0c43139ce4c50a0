/*
 * Acts as a SOAP client for the online-help service, with one method per service operation. Each
 * method packs its arguments in declaration order into an object array, passes that array with the
 * operation name to the inherited SoapHttpClientProtocol.Invoke, and casts element 0 of the reply
 * to its return type. The WebServiceBinding and SoapDocumentMethod attributes supply the service
 * namespace and the SOAP action of each call. The request goes to the inherited Url property.
 * Every call sends a key, version, language ID and edition, plus a search text, a window name or a
 * topic ID where the operation takes one.
 */
using System.Web.Services;
using System.Web.Services.Protocols;

namespace dorrador.FrontendApp.AspHelpTools.WebServiceOnlineHelp
{
    /// <summary>
    /// Client of the online-help SOAP web service (the project's web reference, whose generated file
    /// is not in the repository): the calls HelpTools makes, each sent as a SOAP request to Url.
    /// </summary>
    [WebServiceBinding(Name = "OnlineHelpSoap", Namespace = "http://tempuri.org/")]
    public class OnlineHelp : SoapHttpClientProtocol
    {
        /// <summary>
        /// The action string sent with the request has to match the service's operation; each
        /// method below pairs its own action with the same operation name it passes to Invoke.
        /// </summary>
        [SoapDocumentMethod("http://tempuri.org/gsGetHelpTreeXML")]
        public string gsGetHelpTreeXML(string sKey, string sVersion, string sLanguageID, string sEdition)
        {
            // Argument order in the array must follow the operation's parameter order; Invoke
            // returns the reply parts with the return value at index 0.
            return (string)Invoke("gsGetHelpTreeXML", new object[] { sKey, sVersion, sLanguageID, sEdition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/gsGetSearchResults")]
        public string gsGetSearchResults(string sKey, string sVersion, string sLanguageID, string sSearchText, string sEdition)
        {
            // Same parameters as gsGetSearchResults; only the operation name and action differ.
            return (string)Invoke("gsGetSearchResults", new object[] { sKey, sVersion, sLanguageID, sSearchText, sEdition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/gsGetFullTextSearchResults")]
        public string gsGetFullTextSearchResults(string sKey, string sVersion, string sLanguageID, string sSearchText, string sEdition)
        {
            return (string)Invoke("gsGetFullTextSearchResults", new object[] { sKey, sVersion, sLanguageID, sSearchText, sEdition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/gsGetPartnerHelpContentByWindowName")]
        public string gsGetPartnerHelpContentByWindowName(string sKey, string sVersion, string sLanguageID, string sWindowName, string sEdition)
        {
            return (string)Invoke("gsGetPartnerHelpContentByWindowName", new object[] { sKey, sVersion, sLanguageID, sWindowName, sEdition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/gsGetHelpContentByWindowName")]
        public string gsGetHelpContentByWindowName(string sKey, string sVersion, string sLanguageID, string sWindowName, string sEdition)
        {
            return (string)Invoke("gsGetHelpContentByWindowName", new object[] { sKey, sVersion, sLanguageID, sWindowName, sEdition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/gsGetHelpContentByTopicID")]
        public string gsGetHelpContentByTopicID(string sKey, string sVersion, string sLanguageID, int lTopicID, string sEdition)
        {
            // lTopicID is sent as an int, unlike the string arguments of the other calls, so the
            // operation has to take an integer in that place.
            return (string)Invoke("gsGetHelpContentByTopicID", new object[] { sKey, sVersion, sLanguageID, lTopicID, sEdition })[0];
        }

        [SoapDocumentMethod("http://tempuri.org/gsGetHelpTopicDesc")]
        public string gsGetHelpTopicDesc(string sKey, string sVersion, string sLanguageID, int lTopicID, string sEdition)
        {
            // Takes the same arguments as gsGetHelpContentByTopicID and asks the service for the
            // topic's description instead of its content.
            return (string)Invoke("gsGetHelpTopicDesc", new object[] { sKey, sVersion, sLanguageID, lTopicID, sEdition })[0];
        }
    }
}
