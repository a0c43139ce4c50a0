/*
 * Renders three kinds of portal container elements, each of which wraps its child elements in a
 * div named after the element. AJAXContainer tags its div with a fresh GUID and emits an inline
 * call to gInitAJAXContainer. AJAXUpdateContainer writes filter attributes and either renders its
 * children inline or defers them to a DOMContentLoaded call of gDrawAJAXUpdateContainer.
 * CacheContainer builds a semicolon-delimited key from configured properties and customer values
 * and looks it up in tsTempWPCache. A fresh entry is replayed together with its script includes;
 * otherwise the children are rendered, the includes they add are detected, and a new row is
 * written. Each bDraw returns false only when bReadProps fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.UI;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Elements.Sys
{
    public class AJAXContainer : WPElement
    {
        /// <summary>
        /// Returns false before writing any markup or registering scripts when bReadProps fails;
        /// otherwise it emits the div, the children, then the script, and returns true.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            if (!bReadProps()) return false;
            moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalTools.js");
            moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalLoadingFunctions.js");
            // A new GUID is made on every render, and the same value goes both into the div
            // attribute and into the gInitAJAXContainer call, tying that call to this particular
            // div.
            String instanceId = System.Guid.NewGuid().ToString();
            osHTML.bAppend("<div id=\"" + this.sElementName + "\" ");
            osHTML.bAppend("data-mf-ajax-container-guid=\"" + instanceId + "\" ");
            osHTML.bAppend(">");
            // Children are written inside the div before the inline script, so their markup is
            // already parsed when the browser runs the script.
            bDrawChildElements(osHTML);
            // The module URL is built by plain concatenation: for example, web root "/app", portal
            // "Shop" and client ID "7" give
            // "/app/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=Shop/&ClientID=7".
            String module = this.moPortalInfo.oClientInfo.sWebPageRoot + "/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=" + moPortalInfo.sPortalName + "/";
            module += "&ClientID=" + this.moPortalInfo.oClientInfo.sClientID;
            osHTML.bAppend("<script type=\"text/javascript\">");
            // Arguments are passed in the order module URL, element name, instance GUID, current
            // page ID; the first three are quoted JavaScript strings and the page ID is a bare
            // number.
            osHTML.bAppend("gInitAJAXContainer('" + module + "','" + this.sElementName + "','" + instanceId + "'," + this.moPage.lCurrentPageID.ToString() + ");");           
            osHTML.bAppend("</script>");
            osHTML.bAppend("</div>");
            return true;
        }        
    }

    public class AJAXUpdateContainer : WPElement
    {
        /// <summary>
        /// Opens the div with optional filter attributes, then chooses between deferred loading and
        /// inline child rendering; it returns true whenever bReadProps succeeds.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            if (!bReadProps()) return false;
            osHTML.bAppend("<div id=\"" + this.sElementName + "\"" + " ");
            var oProps = this.oProps;
            // Each filter attribute is written only when its property is non-empty, and the value
            // is wrapped in semicolons, so "12;15" becomes ";12;15;" and every entry, including
            // the first and last, sits between semicolons.
            if (this.oProps.get_sProp("ElementIDMultiFilter", "").Length > 0)
            {
                osHTML.bAppend("data-mf-ajax-update-elementids=\";" + oProps.get_sProp("ElementIDMultiFilter", "") + ";\"" + " ");
            }
            if (this.oProps.get_sProp("ElementTypeIDMultiFilter", "").Length > 0)
            {
                osHTML.bAppend("data-mf-ajax-update-elementtypes=\";" + oProps.get_sProp("ElementTypeIDMultiFilter", "") + ";\"" + " ");
            }
            // The element ID attribute is written in both modes, independent of the filter
            // properties.
            osHTML.bAppend("data-mf-ajax-update-container-elementid=\"" + this.lElementID.ToString() + "\"" + " ");
            osHTML.bAppend(">");
            // Deferred loading needs LoadAfterDocumentReady set and lRobotKey equal to 0; any
            // nonzero lRobotKey falls through to inline rendering.
            if (this.oProps.get_bProp("LoadAfterDocumentReady", false) && this.moPortalInfo.lRobotKey == 0)
            {
                moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalTools.js");
                moPortalInfo.gbAddHeaderScriptInclude("/web/wfWebPortalLoadingFunctions.js");
                // The element configured here is drawn right away inside the div, but only if its
                // ID is positive and gbElementIsAllowed approves it; the default of 0 draws
                // nothing.
                var lLoadAfterDocReadyElementID = this.oProps.get_lProp("LoadAfterDocumentReadyElementID", 0);
                if (lLoadAfterDocReadyElementID > 0 && WPElement.gbElementIsAllowed(this.moPortalInfo, lLoadAfterDocReadyElementID))
                    this.bDrawElement(osHTML, lLoadAfterDocReadyElementID);
                String sModule = this.moPortalInfo.oClientInfo.sWebPageRoot + "/ie50/webportal/elementtypes/AJAXTools/AJAXTools.aspx?Key=" + moPortalInfo.sPortalName + "/";
                sModule += "&ClientID=" + this.moPortalInfo.oClientInfo.sClientID;
                osHTML.bAppend("<script type=\"text/javascript\">");
                // The call is wrapped in a DOMContentLoaded listener so it runs after the document
                // has been parsed. It passes the module URL, element ID, page ID and quoted
                // element name.
                osHTML.bAppend("document.addEventListener(\"DOMContentLoaded\", function(event) { ");
                osHTML.bAppend("gDrawAJAXUpdateContainer('" + sModule + "'," + this.lElementID.ToString() + "," + this.moPage.lCurrentPageID.ToString() + ",'" + this.sElementName + "');");
                osHTML.bAppend("});");
                osHTML.bAppend("</script>");
            }
            else
            {
                // Children are drawn only in this branch, so in deferred mode they are not part of
                // the initial HTML.
                this.bDrawChildElements(osHTML);
            }
            osHTML.bAppend("</div>");
            return true;
        }

    }

    public class CacheContainer : WPElement
    {
        /// <summary>
        /// Built lazily on the first msGetCustomerValue call: seven plain column names of
        /// tdCustomers, followed by any enabled subquery expressions. Its order defines the column
        /// indexes of the customer recordset.
        /// </summary>
        List<String> moCustomerFields;
        /// <summary>
        /// Maps each optional field name to its position in moCustomerFields, because those list
        /// entries hold SQL expressions rather than the names, so IndexOf by name cannot find them.
        /// </summary>
        Dictionary<String, int> moOptionalFieldIndexes;

        public override bool bDraw(FastString osHTML)
        {
            if (!bReadProps()) return false;
            Int32 _lCacheTime = oProps.get_lProp("CacheTime", 0);
            // A cache time of 0, disabled cookies or editorial mode bypasses the cache entirely
            // and renders the children directly with no database access.
            if (_lCacheTime == 0 || !moPortalInfo.bUseCookies || moPortalInfo.bEditorialMode)
            {
                bDrawChildElements(osHTML);
                return true;
            }
            // Stays 0 unless KeyCustomer is set. msGetCustomerValue receives it by value and
            // resolves its own copy when it is 0, so that resolution never flows back here.
            Int32 _lCustomerID = 0;
            // Each enabled part appends its value plus ";" in a fixed order; for example, KeyLang
            // with "de" and KeyLoggedIn with true give ";de;True;".
            String _sKey = ";";
            if (oProps.get_bProp("KeyLang", false))
                _sKey += moPortalInfo.sLanguage + ";";
            if (oProps.get_bProp("KeyLoggedIn", false))
                _sKey += moPortalInfo.oLogInInfo.bLoggedIn + ";";
            if (oProps.get_bProp("KeyAddress", false))
                _sKey += moPortalInfo.oLogInInfo.lAddressID + ";";
            if (oProps.get_bProp("KeyCustomer", false))
            {
                if (_lCustomerID == 0) _lCustomerID = dorrador.FrontendApp.WebPortal.Shop.ProductFunctions.glGetTemplateCustomer(moPortalInfo);
                _sKey += _lCustomerID + ";";
            }
            if (oProps.get_bProp("KeyPermissionGroups", false))
                _sKey += moPortalInfo.oLogInInfo.sPermissionGroups + ";";
            if (oProps.get_bProp("KeyProduct", false))
                _sKey += Toolfunctions.gsGetWebPortalParam(this.moPortalInfo, "ProductID") + ";";
            if (oProps.get_bProp("KeyProductCatalog", false))
                _sKey += Toolfunctions.gsGetWebPortalParam(this.moPortalInfo, "CurrentCatalogID") + ";";
            if (oProps.get_bProp("KeyText", false))
                _sKey += Toolfunctions.gsGetWebPortalParam(this.moPortalInfo, "TextID") + ";";

            // Kundenwerte holen
            FastRecordset _frsCustomer = null;
            if (oProps.get_bProp("CustomerPriceList", false))
                _sKey += msGetCustomerValue("PriceListID", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerPriceType", false))
                _sKey += msGetCustomerValue("PriceType", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerCurrUnit", false))
                _sKey += msGetCustomerValue("CurrencyUnit", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerDiscountList", false))
                _sKey += msGetCustomerValue("DiscountListID", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerPriceGroup", false))
                _sKey += msGetCustomerValue("PriceGroup", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerTaxation", false))
                _sKey += msGetCustomerValue("Taxation", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerProducts", false))
                _sKey += msGetCustomerValue("CustomerProducts", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerProductsProduct", false))
                _sKey += msGetCustomerValue("CustomerProductsProduct", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerProductGroups", false))
                _sKey += msGetCustomerValue("CustomerProductGroups", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerProductGroupsProduct", false))
                _sKey += msGetCustomerValue("CustomerProductGroupsProduct", _lCustomerID, ref _frsCustomer) + ";";
            if (oProps.get_bProp("CustomerGroup", false))
                _sKey += msGetCustomerValue("CustomerGroup", _lCustomerID, ref _frsCustomer) + ";";


            // AddKeys is a semicolon-separated list; the two placeholder tokens map to customer
            // fields, and every other token is read as a web portal parameter.
            if (oProps.get_sProp("AddKeys", "").bIsNotNullOrEmpty())
            {
                String[] _saKeys = oProps.get_sProp("AddKeys", "").Split(';');
                foreach (String _sAddKey in _saKeys)
                {
                    if (_sAddKey == "$CustomerPriceList$")
                        _sKey += msGetCustomerValue("PriceListID", _lCustomerID, ref _frsCustomer) + ";";
                    else if (_sAddKey == "$CustomerCurrUnit$")
                        _sKey += msGetCustomerValue("CurrencyUnit", _lCustomerID, ref _frsCustomer) + ";";
                    else
                        _sKey += Toolfunctions.gsGetWebPortalParam(this.moPortalInfo, _sAddKey) + ";";
                }
            }
            // Null when no customer value was requested; otherwise closed once, after all key
            // parts have been read.
            if (_frsCustomer != null)
                _frsCustomer.Close();
            // Betrachtung der Key, wenn >100, dann nicht mehr in die Datenbank schreiben
            if (_sKey.Len() > 100)
            {
                // Nothing is read from or written to tsTempWPCache in this case, so such variants
                // are rendered anew on every request.
                bDrawChildElements(osHTML);
                return true;
            }
            // The same filter and parameters are reused for the entry-date lookup, the cached HTML
            // read and the final memo update.
            String _sFilter = "ElementID = @ElementID AND CacheKey = @CacheKey";
            QueryParams _oParams = new QueryParams();
            _oParams.AddParam("ElementID", this.lElementID);
            _oParams.AddParam("CacheKey", _sKey);

            ClientInfo _oClientInfo = moPortalInfo.oClientInfo;
            // Entries written before this moment are stale; with a cache time of 30 at 12:00 the
            // limit is 11:30, so an entry from 11:20 is expired.
            DateTime _dtExpire = DateTime.Now.AddMinutes(-_lCacheTime);
            // DateTime.MinValue is the default passed for a missing row, and gbDate decides
            // whether a usable entry date came back.
            DateTime _dtEntryDate = DataMethods.gdtGetDBValuePQ(_oClientInfo, "EntryDate", "tsTempWPCache", _sFilter, _oParams, DateTime.MinValue);
            if (DataTypeFunctions.gbDate(_dtEntryDate))
            {
                // Vorhandenen Eintrag gefunden
                // gegebenenfalls alte DB-Eintraege loeschen
                if (_dtEntryDate < _dtExpire)
                {
                    // Deletes every stale row of this element, not just the one with this key.
                    // Control then falls through to rendering a new entry.
                    DataMethods2.glDBDelete(_oClientInfo, "tsTempWPCache", "ElementID=" + this.lElementID.ToString() + " AND EntryDate<" + _dtExpire.gs2Sql(true));
                    _dtEntryDate = DataTypeFunctions.dtNull;
                }
                // noch nicht abgelaufen, Inhalt aus der Datenbank ausgeben
                else
                {
                    // Columns are read by position in select order: 0 is the HTML, 1 the header
                    // scripts and 2 the body-end scripts.
                    FastRecordset _frsCacheHTML = DataMethods.gfrsGetFastRecordsetPQ(_oClientInfo, "CacheHTML,HeaderScripts,BodyEndScripts", "tsTempWPCache", _sFilter, _oParams, "", "");
                    if (!_frsCacheHTML.EOF)
                    {
                        // If this query returns no row, nothing is written and the method still
                        // returns true.
                        osHTML.bAppend(_frsCacheHTML[0].sValue);

                        if (!String.IsNullOrWhiteSpace(_frsCacheHTML[1].sValue))
                        {
                            // The stored includes are registered again, so a replayed page gets
                            // the scripts the children registered when they were first rendered.
                            foreach (var _sHead in _frsCacheHTML[1].sValue.Split(';'))
                            {
                                this.moPortalInfo.gbAddHeaderScriptInclude(_sHead);
                            }
                        }
                        if (!String.IsNullOrWhiteSpace(_frsCacheHTML[2].sValue))
                        {
                            foreach (var _sBodyEnd in _frsCacheHTML[2].sValue.Split(';'))
                            {
                                this.moPortalInfo.gbAddBodyEndScriptInclude(_sBodyEnd);
                            }
                        }
                    }
                    _frsCacheHTML.Close();
                    return true;
                }
            }

            // Children render into a separate buffer, so the HTML can be stored before it is
            // copied to the real output.
            FastString _osHTML = new FastString();

            // These snapshots hold the includes from before rendering; afterwards, entries missing
            // from them are the ones the children added. For example, {a.js} before and {a.js,
            // b.js} after give "b.js;".
            List<String> _oHeaderIncludes = new List<String>();
            List<String> _oBodyEndIncludes = new List<String>();

            // HeadInclude-Liste bevor die Elemente in den Cache gerendert werden
            if (moPortalInfo.CollectionHeaderScriptIncldues != null)
            {
                foreach (String _sEntry in moPortalInfo.CollectionHeaderScriptIncldues)
                {
                    _oHeaderIncludes.Add(_sEntry);
                }
            }
            if (moPortalInfo.CollectionBodyEndScriptIncldues != null)
            {
                foreach (String _sEntry in moPortalInfo.CollectionBodyEndScriptIncldues)
                {
                    _oBodyEndIncludes.Add(_sEntry);
                }
            }

            // In den Cache rendern
            this.bDrawChildElements(_osHTML);
            String _sHTML = _osHTML.sString;

            String _sHeaders = String.Empty;
            String _sBodyEnds = String.Empty;
            // HeadIncludes in den Cache schreiben
            if (moPortalInfo.CollectionHeaderScriptIncldues != null && moPortalInfo.CollectionHeaderScriptIncldues.Count() != _oHeaderIncludes.Count())
            {
                foreach (String _sEntry in moPortalInfo.CollectionHeaderScriptIncldues)
                {
                    if (!_oHeaderIncludes.Contains(_sEntry))
                    {
                        _sHeaders += _sEntry + ";";
                    }
                }
            }
            if (moPortalInfo.CollectionBodyEndScriptIncldues != null && moPortalInfo.CollectionBodyEndScriptIncldues.Count() != _oBodyEndIncludes.Count())
            {
                foreach (String _sEntry in moPortalInfo.CollectionBodyEndScriptIncldues)
                {
                    if (!_oBodyEndIncludes.Contains(_sEntry))
                    {
                        _sBodyEnds += _sEntry + ";";
                    }
                }
            }

            // Cache aktualisieren/erstellen
            String _sSQL = "INSERT INTO tsTempWPCache(ElementID, CacheKey, EntryDate, BodyEndScripts, HeaderScripts) " +
            " VALUES(" + this.lElementID.ToString() + "," + _sKey.gs2Sql() + ", " + DateTime.Now.gs2Sql(true) + "," + _sBodyEnds.gs2Sql() + "," + _sHeaders.gs2Sql() + ")";
            // The insert creates the row with key, date and script lists but no HTML. Any failure
            // is ignored, and the memo update below still runs against whatever row matches the
            // filter.
            try
            {
                DataMethods2.glDBExecute(_oClientInfo, _sSQL);
            }
            catch
            {
            }
            // The HTML is stored in a separate, parameterized memo update and then appended to the
            // page output.
            DataMethods2.gbUpdateMemoPQ(_oClientInfo, "tsTempWPCache", "CacheHTML", _sHTML, _sFilter, _oParams);
            osHTML.bAppend(_sHTML);
            return true;
        }


        /// <summary>
        /// Returns requested value from Customer
        /// </summary>
        /// <param name="sField">Requested field</param>
        /// <param name="lCustomerID">CustomerID</param>
        /// <param name="frsCustomer">(optional) Fast Recordset from tdCustomers with defined fields</param>
        /// <returns>Requested value from Customer</returns>
        private String msGetCustomerValue(String sField, int lCustomerID, ref FastRecordset frsCustomer)
        {
            // Returns the empty string when no customer row exists or any exception occurs;
            // exceptions are logged as errors.
            String _sRet = String.Empty;
            try
            {
                int lIndex;
                // Falls back to the template customer when no ID was passed; the change stays
                // local to this call.
                if (lCustomerID == 0) lCustomerID = dorrador.FrontendApp.WebPortal.Shop.ProductFunctions.glGetTemplateCustomer(moPortalInfo);
                int lProductID = Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "ProductID");
                // The field list is built only once per instance, from the properties at that
                // time, and the product-specific subqueries embed the ProductID read on that first
                // call.
                if (this.moCustomerFields == null)
                {
                    this.moCustomerFields = new List<string>();
                    this.moCustomerFields.Add("PriceListID");
                    this.moCustomerFields.Add("DiscountListID");
                    this.moCustomerFields.Add("PriceType");
                    this.moCustomerFields.Add("CurrencyUnit");
                    this.moCustomerFields.Add("PriceGroup");
                    this.moCustomerFields.Add("Taxation");
                    this.moCustomerFields.Add("CustomerGroup");
                    if (oProps.get_bProp("CustomerProducts", false))
                        mAddOptionalCustomerField("CustomerProducts", "(SELECT TOP 1 CustomerID FROM tdProductCustomers WHERE tdProductCustomers.CustomerID=tdCustomers.CustomerID)");
                    if (oProps.get_bProp("CustomerProductsProduct", false))
                        mAddOptionalCustomerField("CustomerProductsProduct", "(SELECT TOP 1 CustomerID FROM tdProductCustomers WHERE tdProductCustomers.CustomerID=tdCustomers.CustomerID AND tdProductCustomers.ProductID=" + lProductID.ToString() + ")");
                    if (oProps.get_bProp("CustomerProductGroups", false))
                        mAddOptionalCustomerField("CustomerProductGroups", "(SELECT TOP 1 CustomerID FROM tdProductGroupCustomers WHERE tdProductGroupCustomers.CustomerID=tdCustomers.CustomerID)");
                    if (oProps.get_bProp("CustomerProductGroupsProduct", false))
                        mAddOptionalCustomerField("CustomerProductGroupsProduct", "(SELECT TOP 1 CustomerID FROM tdProductGroupCustomers WHERE tdProductGroupCustomers.CustomerID=tdCustomers.CustomerID AND tdProductGroupCustomers.ProductGroup=(SELECT ProductGroup FROM tdProducts WHERE ProductID=" + lProductID.ToString() + "))");
                }
                if (frsCustomer == null)
                {
                    QueryParams _oParams = new QueryParams("CustomerID", lCustomerID);
                    // Joins all entries with ", ", for example "PriceListID, DiscountListID, ..."
                    // followed by any subqueries; the list always holds seven entries, so
                    // Aggregate has input.
                    String _sFields = moCustomerFields.Aggregate(((String x, String y) => x + ", " + y));
                    frsCustomer = DataMethods.gfrsGetFastRecordsetCachePQ(this.moPortalInfo.oClientInfo, _sFields, "tdCustomers", "CustomerID=@CustomerID", _oParams, "", "");
                    // The recordset is still handed back through the ref parameter, so later calls
                    // skip the query even when the customer was not found.
                    if (frsCustomer.EOF) return String.Empty;
                }
                // Fixed fields are found by name. Optional names are not in the list, so IndexOf
                // gives -1 for them and the dictionary lookups below replace it.
                lIndex = moCustomerFields.IndexOf(sField);
                if (sField == "CustomerProducts") lIndex = mlGetOptionalCustomerFieldIndex("CustomerProducts");
                if (sField == "CustomerProductsProduct") lIndex = mlGetOptionalCustomerFieldIndex("CustomerProductsProduct");
                if (sField == "CustomerProductGroups") lIndex = mlGetOptionalCustomerFieldIndex("CustomerProductGroups");
                if (sField == "CustomerProductGroupsProduct") lIndex = mlGetOptionalCustomerFieldIndex("CustomerProductGroupsProduct");

                // An index of -1 or an unregistered optional name throws, which is caught and
                // logged, and the empty string is returned.
                return frsCustomer[lIndex].sValue;
            }
            catch(Exception _oException)
            {
                this.moPortalInfo.oClientInfo.LogSysEvent("Fehler bei Ermittlung des Kundenfelds bei Cache-Container (" + sField + "): " + _oException.Message, dorrador.Sys.Tools.wfEnumEventLogEntryTypes.Error);
            }
            return _sRet;
        }

        /// <summary>
        /// The index is recorded before the expression is appended, so it equals that expression's
        /// position; with the seven fixed fields, the first optional one gets 7. Dictionary.Add
        /// throws on a duplicate name, but this method runs only inside the one-time list setup.
        /// </summary>
        private void mAddOptionalCustomerField(String sFieldName, String sFieldSQL)
        {
            if (this.moOptionalFieldIndexes == null)
                this.moOptionalFieldIndexes = new Dictionary<String, int>();
            this.moOptionalFieldIndexes.Add(sFieldName, this.moCustomerFields.Count());
            this.moCustomerFields.Add(sFieldSQL);
        }

        /// <summary>
        /// Throws KeyNotFoundException for a name that was never registered, for example when its
        /// property is off; msGetCustomerValue catches it.
        /// </summary>
        private int mlGetOptionalCustomerFieldIndex(String sFieldName)
        {
            return this.moOptionalFieldIndexes[sFieldName];
        }
    }
}
