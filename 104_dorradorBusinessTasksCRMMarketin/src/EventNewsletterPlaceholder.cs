/*
 * Fills two newsletter link placeholders after the event. For CRMNewsletterConfirmLink and
 * CRMNewsletterUnsubscribeLink it builds an encrypted parameter string from the address, contact,
 * division and current database. It then writes the full service URL into the NewText property of
 * the object passed in. Any other placeholder name leaves that object unchanged.
 */
namespace dorrador.BusinessTasks.CRM.Marketing
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Main;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using System;

    public class EventNewsletterPlaceholder : ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            // The cast throws InvalidCastException when oParam is not a DynamicObject.
            DynamicObject objRP = (DynamicObject) oParam;
            string sTmp = objRP.get_sProp("PlaceholderName", "");
            if (sTmp == "CRMNewsletterConfirmLink")
            {
                int lAddressID = objRP.get_lProp("AddressID", 0);
                int lContactID = objRP.get_lProp("ContactID", 0);
                int lType = 1;
                // Parameter layout is type;AddressID;ContactID;DivisionNr;database, e.g. 1;42;7;1;
                // followed by the database name for address 42, contact 7 and division 1.
                string sParam = lType.ToString() + ";" + lAddressID.ToString() + ";" + lContactID.ToString() + ";" + oClientInfo.oClientProperties.lDivisionNr.ToString() + ";" + oClientInfo.oClientProperties.get_sCurrentDatabase(false);
                sParam = XmlFunctions.gsXMLEncrypt(sParam, "SubscribeParamInfos");
                // The encrypted value comes wrapped in wfXML tags; both tags are removed so only
                // the payload goes into the query string.
                sParam = StringFunctions.Replace(sParam, "<wfXML>", "", true);
                sParam = StringFunctions.Replace(sParam, "</wfXML>", "", true);
                string sURL = SysOptions.get_sWebRootName(oClientInfo.bSSLRequest, oClientInfo.sAppName) + "/services/Subscribe.aspx?Params=" + sParam;
                objRP.set_Prop("NewText", sURL);
            }
            if (sTmp == "CRMNewsletterUnsubscribeLink")
            {
                int lAddressID = objRP.get_lProp("AddressID", 0);
                int lContactID = objRP.get_lProp("ContactID", 0);
                int lType = 1;
                string sParam = lType.ToString() + ";" + lAddressID.ToString() + ";" + lContactID.ToString() + ";" + oClientInfo.oClientProperties.lDivisionNr.ToString() + ";" + oClientInfo.oClientProperties.get_sCurrentDatabase(false);
                sParam = XmlFunctions.gsXMLEncrypt(sParam, "SubscribeParamInfos");
                sParam = StringFunctions.Replace(sParam, "<wfXML>", "", true);
                sParam = StringFunctions.Replace(sParam, "</wfXML>", "", true);
                // Uses the same parameters as the confirm link; only the target page differs.
                string sURL = SysOptions.get_sWebRootName(oClientInfo.bSSLRequest, oClientInfo.sAppName) + "/services/Unsubscribe.aspx?Params=" + sParam;
                objRP.set_Prop("NewText", sURL);
            }
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
    }
}
