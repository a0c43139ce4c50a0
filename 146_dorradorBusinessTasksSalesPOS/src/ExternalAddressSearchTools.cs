/*
 * Runs a phone-directory search against the tel.search.ch API, stores the hits for each user in
 * the temporary table tdPOSTempExternalAddressSearch, and returns that user's stored rows as JSON.
 * A search string of three or more characters clears the user's earlier rows, downloads up to 20
 * Atom entries, maps each one to an address row and inserts it. A shorter string skips all of that
 * and goes straight to reading the table, so the previous result set is returned again. A failure
 * in the key lookup, the HTTP call, XML parsing or an insert is returned in place of the rows,
 * mostly as a serialized Alert.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using System.Net;
using System.Text;
using System.Web;
using System.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.POS
{

    public class ExternalAddressSearchTools
    {
        /// <summary>
        /// Returns either a JSON array of rows ordered by ResultPos or an error string, so callers
        /// must tell the two apart.
        /// </summary>
        public static string gsGetAddressesFromExternalAddressSearch(ClientInfo oClientInfo, DynamicObject oDynParams)
        {
            //Tel.Search.CH API Doc: https://tel.search.ch/api/help

            string sSearchString = oDynParams.get_sProp("Search", "");
            // Fewer than three characters, including the empty default, skip both the deletion and
            // the download, so the last stored results are read again below.
            if (sSearchString.Length >= 3)
            {
                // The user's old rows are removed first so the read at the end shows only the new
                // hits; this runs before the key check, so a missing key leaves the user with an
                // empty result.
                DataMethods2.glDBDelete(oClientInfo, "tdPOSTempExternalAddressSearch", "UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));

                string sAPIKey = POSTools.gsGetSettingValue(oClientInfo, MainConfigSettings.TelSearchAPIKey);
                if (sAPIKey.bIsNullOrEmpty())
                    return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Kein API-Schlüssel in den Grundlagen der Kasse eingetragen"), "").gsToJSON();

                string sURL = "https://tel.search.ch/api/";
                // maxnum=20 limits each call to at most 20 entries.
                sURL += "?key=" + sAPIKey + "&maxnum=20";
                // Only the search text is URL-encoded; the key is appended exactly as stored.
                sURL += "&q=" + HttpUtility.UrlEncode(sSearchString);
                string sResultXML = string.Empty;
                try
                {
                    WebClient webclient = new WebClient();
                    webclient.Encoding = Encoding.UTF8;
                    sResultXML = webclient.DownloadString(sURL);
                    // A rate-limited call answers with this plain text instead of XML, so it is
                    // caught here before LoadXml would fail on it.
                    if (sResultXML == "Request limit exceeded.")
                        return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "API Adressabruflimit erreicht"), "").gsToJSON();

                    XmlDocument doc = new XmlDocument();
                    doc.LoadXml(sResultXML);

                    // Elements in a default namespace can't be matched by XPath without a prefix,
                    // so each namespace gets its own manager and prefix.
                    XmlNamespaceManager osdNsmgr = new XmlNamespaceManager(doc.NameTable);
                    osdNsmgr.AddNamespace("openSearch", "http://a9.com/-/spec/opensearchrss/1.0/");
                    XmlNamespaceManager tsNsmgr = new XmlNamespaceManager(doc.NameTable);
                    tsNsmgr.AddNamespace("tel", "http://tel.search.ch/api/spec/result/1.0/");
                    XmlNamespaceManager atomNsmgr = new XmlNamespaceManager(doc.NameTable);
                    // The atom prefix is bound to whatever namespace the root element declares,
                    // while tel uses a fixed URI.
                    atomNsmgr.AddNamespace("atom", doc.DocumentElement.NamespaceURI);

                    XmlNodeList entries = doc.SelectNodes("//atom:feed/atom:entry", atomNsmgr);
                    foreach (XmlNode entry in entries)
                    {
                        DynamicObject oItemDynPararms = new DynamicObject();
                        // Each hit gets a fresh ID from the record counter, and ResultPos keeps
                        // the API's ranking for the ORDER BY below.
                        oItemDynPararms.set_Prop("ResultID", RecordID.glGetNextRecordID(oClientInfo, "tdPOSTempExternalAddressSearch"));
                        oItemDynPararms.set_Prop("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
                        oItemDynPararms.set_Prop("ResultPos", DataTypeFunctions.glCInt(msGetNodeValue(entry.SelectSingleNode("tel:pos", tsNsmgr))));
                        // The whole entry XML is stored next to the mapped columns.
                        oItemDynPararms.set_Prop("EntryXML", entry.OuterXml);

                        // Every text value is cut with Left to a fixed maximum length before the
                        // insert, and a missing node becomes an empty string.
                        oItemDynPararms.set_Prop("Name1", StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("atom:title", atomNsmgr)), 100));
                        // Street and house number are joined with a space, so an entry with
                        // neither one stores a single space.
                        oItemDynPararms.set_Prop("Street", StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("tel:street", tsNsmgr)) + " " + msGetNodeValue(entry.SelectSingleNode("tel:streetno", tsNsmgr)), 50));
                        oItemDynPararms.set_Prop("PostalCode", StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("tel:zip",  tsNsmgr)), 20));
                        oItemDynPararms.set_Prop("City", StringFunctions.Left( msGetNodeValue(entry.SelectSingleNode("tel:city", tsNsmgr)), 50));
                        // Country is hard-coded to CH for every hit.
                        oItemDynPararms.set_Prop("Country", "CH");
                        // The number is cut to 30 characters first and then formatted, so only
                        // values of exactly 12 characters get spaces.
                        oItemDynPararms.set_Prop("PhoneNr", msFormatPhonenumber(oClientInfo, StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("tel:phone", tsNsmgr)), 30)));
                        oItemDynPararms.set_Prop("FaxNr", msFormatPhonenumber(oClientInfo, StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("tel:extra[@type='Fax']", tsNsmgr)), 30)));
                        oItemDynPararms.set_Prop("EMail", StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("tel:extra[@type='email']", tsNsmgr)), 80));
                        oItemDynPararms.set_Prop("Homepage", StringFunctions.Left(msGetNodeValue(entry.SelectSingleNode("tel:extra[@type='website']", tsNsmgr)), 255));

                        // The first failed insert stops the loop and returns the text from
                        // oErrors; rows inserted before it stay in the table.
                        if (!POSTools.bInsertDynamicObjectToTable(oClientInfo, oItemDynPararms, "tdPOSTempExternalAddressSearch", ""))
                            return oClientInfo.oErrors.sErrText();
                    }
                }
                catch (WebException wex)
                {
                    // Response is null when no HTTP answer arrived, for example after a connection
                    // or name-resolution failure, and then only the exception message is shown.
                    var httpResponse = (HttpWebResponse)wex.Response;
                    if (httpResponse == null)
                        return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, wex.Message), "").gsToJSON();

                    // Four known status codes are logged and mapped to fixed messages; any other
                    // code is logged and reported with its status description.
                    switch (httpResponse.StatusCode)
                    {
                        case HttpStatusCode.BadRequest:
                            oClientInfo.LogSysEvent("POS - ExternalAddressSearchTools: BadRequest " + wex.Message);
                            return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Fehlerhafter Aufruf zu tel.search.ch (400)"), "").gsToJSON();
                        case HttpStatusCode.Unauthorized:
                            oClientInfo.LogSysEvent("POS - ExternalAddressSearchTools: Unauthorized " + wex.Message);
                            return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Fehlerhafter Aufruf zu tel.search.ch (401)"), "").gsToJSON();
                        case HttpStatusCode.NotFound:
                            oClientInfo.LogSysEvent("POS - ExternalAddressSearchTools: NotFound " + wex.Message);
                            return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Kein API-Feed unter dieser URL"), "").gsToJSON();
                        case HttpStatusCode.Forbidden:
                            oClientInfo.LogSysEvent("POS - ExternalAddressSearchTools: Forbidden " + wex.Message);
                            return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Authorisation des API-Keys von tel.search.ch ist fehlgeschlagen"), "").gsToJSON();
                        default:
                            oClientInfo.LogSysEvent("POS - ExternalAddressSearchTools:" + wex.Message + " " + httpResponse.StatusDescription);
                            return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Fehler bei Datenabruf: " + httpResponse.StatusDescription), "").gsToJSON();
                    }
                }
                catch (XmlException xmlex)
                {
                    // The raw response is appended to the message so the unparsable content is
                    // visible.
                    return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, "Fehler beim Verarbeiten der Antwort " + xmlex.Message + sResultXML), "").gsToJSON();
                }
                catch (Exception ex)
                {
                    return new Alert(AlertType.danger, Dictionary.gsTranslate(oClientInfo, ex.Message), "").gsToJSON();
                }
            } //sSearchString.Length >= 3

            //Nun den Inhalt aus der temporären TableDaten 
            string sFilter = string.Empty;
            // Filtering on the current user keeps users of the shared temp table from seeing each
            // other's rows.
            sFilter = DataTools.gsClauseAnd(sFilter, "UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));

            string sOrderBy = "ResultPos ASC";

            Recordset oAddressesRS = DataMethods.grsGetDBRecordset(oClientInfo,
                "ResultID,Name1,Street,PostalCode,City,Country,PhoneNr,FaxNr,EMail,Homepage",
                "tdPOSTempExternalAddressSearch", sFilter, "", sOrderBy, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return JSONTools.gsRecordsetToJSON(oAddressesRS);
        }

        private static string msGetNodeValue(XmlNode oChildNode)
        {
            // InnerXml keeps entity escapes, so HtmlDecode turns e.g. &amp; back into &; a missing
            // node becomes an empty string.
            return (oChildNode != null ? HttpUtility.HtmlDecode(oChildNode.InnerXml) : "");
        }

        /// <summary>
        /// For +41762241234 (12 characters) the cuts are 0–3, 3–5, 5–8, 8–10 and 10–12, which gives
        /// +41 76 224 12 34; any other length, including empty, is returned unchanged.
        /// </summary>
        private static string msFormatPhonenumber(ClientInfo oClientInfo, string sPhoneNr)
        {
            //+4176224.. => +41 76 224 ..
            if(sPhoneNr.Length == 12)
                return sPhoneNr.Substring(0, 3) + " " + sPhoneNr.Substring(3, 2) + " " + sPhoneNr.Substring(5, 3) + " " + sPhoneNr.Substring(8, 2) + " " + sPhoneNr.Substring(10, 2);
            
            return sPhoneNr;
        }
    }
}
