/*
 * Renders a PayPal Plus checkout button for a portal element after bringing the stored PayPal
 * payment in line with the current shopping cart. It also turns a confirmation error from the
 * previous request into a user message. bDraw reads properties and settings, fetches the payment
 * by its stored ID, builds the cart's item list and checks its line totals against the order
 * gross. It then patches the payment's amount and, where possible, its item list, before writing
 * the button and a per-element script function. That script redirects to the current page with a
 * CCErr_ parameter when a configured confirmation checkbox is unchecked, and bExecuteCmd reads
 * that parameter and adds the matching message to the client's error list.
 */
using System;
using System.Linq;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.FrontendApp;
using dorrador.FrontendApp.WebPortal;
using dorrador.FrontendApp.WebPortal.Elements.PPPlus;
using PayPal.Api;
using Newtonsoft;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using System.Collections.Generic;
using System.Net;

namespace dorrador.FrontendApp.WebPortal.Elements.PPPlus
{
    /// <summary>
    /// Portal element whose draw step talks to the PayPal REST API and whose command step only
    /// reports checkbox confirmation errors.
    /// </summary>
    public class PPPlusCheckout : WPElement
    {


        //Member Functions
        #region "Member Functions"

        #region "Drawing"

        public override bool bDraw(FastString osHTML)
        {
            bool bRet;
            //Load Properties
            if (!bReadProps())
            {
                // Only a failure to read properties returns false; every later failure reports a
                // message and returns true, so the page still renders, just without the button.
                bRet = false;
                return bRet;
            }

            // Sets the process-wide default protocol for outgoing connections, so it takes effect
            // before the PayPal calls below.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            string sSessionLookupItem = string.Empty;
            string sSessionLookupPayment = string.Empty;

            string sLinkText;
            string sClass;
            string sTitle;

            int lConfirmCheckbox1;
            int lConfirmCheckbox2;

            // WPFormatButtonExt takes precedence; ClassButton is used only when it is empty.
            sClass = oProps.get_sProp("WPFormatButtonExt", "");
            if (string.IsNullOrEmpty(sClass))
                sClass = oProps.get_sProp("ClassButton", "");

            // Element IDs of the two confirmation checkboxes; 0 means no check is wanted.
            lConfirmCheckbox1 = oProps.get_lProp("ConfirmCheckbox1", 0);
            lConfirmCheckbox2 = oProps.get_lProp("ConfirmCheckbox2", 0);

            sLinkText = dorrador.FrontendApp.WebPortal.BaseUpdates.EditTools.gsGetElementText(moPortalInfo.oClientInfo, lElementID, "ButtonText", moPortalInfo.sLanguage, false);
            sTitle = dorrador.FrontendApp.WebPortal.BaseUpdates.EditTools.gsGetElementText(moPortalInfo.oClientInfo, lElementID, "ButtonTitle", moPortalInfo.sLanguage, false);

            // The checkbox element's ElementName is used as the DOM id in the generated script, so
            // an empty lookup result silently disables that check.
            if (lConfirmCheckbox1 > 0)
                sSessionLookupItem = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + lConfirmCheckbox1.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lConfirmCheckbox2 > 0)
                sSessionLookupPayment = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + lConfirmCheckbox2.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (string.IsNullOrEmpty(sLinkText))
                sLinkText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Zahlungsinformationen vervollständigen", moPortalInfo.sLanguage);

            //GET SETTINGS
            PPPlusTools.PPPSettings objSettings;
            objSettings = PPPlusTools.goGetPPPSettings(moPortalInfo);

            // Without settings there is no payment ID or API context, so the method stops before
            // any PayPal call.
            if (objSettings == null)
            {
                bRet = true;
                PPPlusTools.mHandleError(moPortalInfo, "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "Draw Checkout Button", "ERROR LOADING SETTINGS! SETTINGS IS NOTHING |PPPlusTools.goGetPPPSettings(moPortalInfo)|", null, null);
                return bRet;
            }

            if(objSettings.bPPP_Logging == true)
                PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "Draw Checkout Button", "Start Drawing Button", null, null);



            //Get paypement and compare items
            APIContext objAPIContext = PPPlusTools.goGetAPIContext(moPortalInfo, objSettings);

            Payment objPayment = null;
            try
            {
                // Loads the payment created earlier, whose ID is held in the settings; if the
                // lookup throws, no button is drawn.
                objPayment = Payment.Get(objAPIContext, objSettings.sPPP_PaymentID);
            }
            catch (Exception ex)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "Draw Checkout Button", "Cannot GET (Loogkup) Payment", null, ex);
                bRet = true;
                return bRet;
            }

            // Records whether the payment already carries items, because the item_list patch must
            // be a replace when a value exists and an add when it does not.
            bool erstePatchieren = false;

            // Reads transactions[0] directly, so the fetched payment is expected to have at least
            // one transaction.
            if (objPayment.transactions[0].item_list != null && objPayment.transactions[0].item_list.items != null && objPayment.transactions[0].item_list.items.Count > 0)
                erstePatchieren = true;

            decimal dOrderSumGross = 0;
            string sCurrency = string.Empty;

            var patchRequest = new PatchRequest();
            var amount = new Amount();

            ItemList objItemList;
            // Besides the items, this fills sCurrency and dOrderSumGross through the ref
            // parameters; both feed the amount patch.
            objItemList = PPPlusTools.goGetItemList(moPortalInfo, objSettings.lShoppingCartID, objSettings.bPPP_Logging, ref sCurrency, ref dOrderSumGross);

            if (objItemList == null)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.");
                bRet = true;
                return bRet;
            }
            else if (objItemList.items.Count == 0)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Der Warenkorb ist leer");
                bRet = true;
                return bRet;
            }


            //CROSSCHECK
            decimal itemSum = objItemList.items.Sum(x => DataTypeFunctions.gcCCur(x.price.Replace(".", ",")) * DataTypeFunctions.gcCCur(x.quantity));
            if (itemSum != dOrderSumGross)
            {
                if (objSettings.bPPP_Logging == true)
                    PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "goGetItemList", "SUM of ItemList != OrderSumGross-Crosscheck value (" + itemSum.ToString() + " != " + dOrderSumGross.ToString() + ") " + StringFunctions.vbCrLf() + "ITEMS:" + StringFunctions.vbCrLf() + objItemList.ConvertToJson(), null, null);

                PPPlusTools.mHandleError(moPortalInfo, "Beim Berechnen der an PayPal zu übermittelnden Summen gab es einen unerwarteten Fehler. Die Zahlung mit PayPal-Plus ist somit leider nicht möglich.");
                bRet = true;
                return bRet;
            }

            //PPP-Update: Does ItemList contain quantity as decimals?
            bool bItemListWithQuantityDecimals = (objItemList.items.Find(x => (Convert.ToDecimal(x.quantity) % 1 != 0)) != null);

            //Default Shipping Address
            ShippingAddress objShippingAddress = PPPlusTools.goGetShippingAddress(moPortalInfo, objSettings);
            // The address travels inside the item list, so when the item list is not patched the
            // address is not sent either.
            if (objShippingAddress != null)
                objItemList.shipping_address = objShippingAddress;  //write item back to ItemList


            // The first patch always replaces the transaction amount with the cart's currency and
            // gross total as formatted by gsGetCurrency.
            patchRequest.Add(new Patch());
            patchRequest[0].op = "replace";
            patchRequest[0].path = "/transactions/0/amount";

            amount.currency = sCurrency;
            amount.total = PPPlusTools.gsGetCurrency(dOrderSumGross);

            patchRequest[0].value = amount;
            
            // With fractional quantities only the amount patch is sent and the payment's existing
            // item list stays untouched.
            if (bItemListWithQuantityDecimals)
            {
                if(objSettings.bPPP_Logging)
                    PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "Draw Checkout Button", "ItemList with quantity-decimals! cannot add ItemList to PatchObject! cannot add shipping address", null, null);
            }
            else
            {
                // Second patch, present only when all quantities are whole numbers.
                patchRequest.Add(new Patch());
                if (erstePatchieren == true)
                    patchRequest[1].op = "replace";
                else
                    patchRequest[1].op = "add";
                patchRequest[1].path = "/transactions/0/item_list";
                patchRequest[1].value = objItemList;
            }

            try
            {
                if (objSettings.bPPP_Logging)
                    PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "Draw Checkout Button: PATCH Payment", "Patch Object(s): " + patchRequest.ConvertToJson(), null, null);

                // Sends all patches in one request; on an exception the patch JSON is logged when
                // logging is on, and no button is drawn.
                Payment.Update(objAPIContext, objSettings.sPPP_PaymentID, patchRequest);
            }
            catch (Exception ex)
            {
                if (objSettings.bPPP_Logging)
                    PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "Draw Checkout Button", "PatchRequest Object is: " + patchRequest.ConvertToJson(), null, ex);

                PPPlusTools.mHandleError(moPortalInfo, "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.");

                bRet = true;
                return bRet;
            }



            //Draw Button
            osHTML.bAppend("<script src='https://www.paypalobjects.com/webstatic/ppplus/ppplus.min.js' type='text/javascript'></script>");

            // The element name doubles as the button id.
            osHTML.bAppend("<button id=\"" + sElementName + "\" ");
            osHTML.bAppend(" title=\"" + sTitle + "\" ");
            if (!string.IsNullOrEmpty(sClass))
                osHTML.bAppend(" class=\"" + sClass + "\" ");
            // The click handler name includes the element ID so several checkout elements on one
            // page get distinct functions.
            osHTML.bAppend(" type=\"button\" onclick=\"wfOnPPPCC" + lElementID.ToString() + "();\"> ");
            osHTML.bAppend(sLinkText);
            osHTML.bAppend("</button>");

            osHTML.bAppend("<script>");
            osHTML.bAppend("function wfOnPPPCC" + lElementID.ToString() + "() {");

            // The checkbox checks are emitted only for checkboxes whose element name was found.
            if (!string.IsNullOrEmpty(sSessionLookupItem) || !string.IsNullOrEmpty(sSessionLookupPayment))
            {
                string scLink = string.Empty;

                if (!string.IsNullOrEmpty(sSessionLookupItem))
                {
                    // Link back to the current page with CCErr_<id>=1; bExecuteCmd maps value 1 to
                    // the terms confirmation message.
                    scLink = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, false, "CCErr_" + lElementID.ToString() + "=1", lElementID);

                    osHTML.bAppend(" var oECC1 = document.getElementById('" + sSessionLookupItem + "'); ");
                    // If the checkbox is not on the page the check is skipped and checkout
                    // proceeds.
                    osHTML.bAppend(" if (oECC1) { ");
                    osHTML.bAppend(" if(oECC1.checked == false) { window.location.href = '" + scLink + "'; return; } ");
                    osHTML.bAppend(" } ");
                }

                if (!string.IsNullOrEmpty(sSessionLookupPayment))
                {
                    // Same redirect with value 2, which bExecuteCmd maps to the withdrawal
                    // confirmation message.
                    scLink = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, false, "CCErr_" + lElementID.ToString() + "=2", lElementID);

                    osHTML.bAppend(" var oECC2 = document.getElementById('" + sSessionLookupPayment + "'); ");
                    osHTML.bAppend(" if (oECC2) { ");
                    osHTML.bAppend(" if(oECC2.checked == false) { window.location.href = '" + scLink + "'; return; } ");
                    osHTML.bAppend(" } ");
                }

            }
            // Reached only when no check redirected and returned first.
            osHTML.bAppend(" PAYPAL.apps.PPP.doCheckout(); ");
            osHTML.bAppend("}");
            osHTML.bAppend("</script>");

            bRet = true;
            return bRet;
        }

        #endregion

        #region "Commands"

        public override bool bExecuteCmd()
        {
            // Reads the CCErr_<id> value set by the redirect links; values other than 1 or 2 leave
            // the text empty and add nothing.
            int lConfirmErr = Toolfunctions.glGetWebPortalParam(moPortalInfo, "CCErr_" + lElementID.ToString());
            string sLinkText = string.Empty;
                   
            switch (lConfirmErr)
            {
                case 1:
                    // The element's own ConfirmErr1 text wins; the translated default is used only
                    // when it is empty.
                    sLinkText = dorrador.FrontendApp.WebPortal.BaseUpdates.EditTools.gsGetElementText(moPortalInfo.oClientInfo, lElementID, "ConfirmErr1", moPortalInfo.sLanguage, false);
                    if (string.IsNullOrEmpty(sLinkText))
                        sLinkText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Bitte bestätigen Sie, dass Sie die AGB's gelesen haben.", moPortalInfo.sLanguage);
                    break;

                case 2:
                    sLinkText = dorrador.FrontendApp.WebPortal.BaseUpdates.EditTools.gsGetElementText(moPortalInfo.oClientInfo, lElementID, "ConfirmErr2", moPortalInfo.sLanguage, false);
                    if (string.IsNullOrEmpty(sLinkText))
                        sLinkText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Bitte bestätigen Sie, dass Sie die Wiederrufserklärung gelesen haben.", moPortalInfo.sLanguage);
                    break;
            }

            if (!string.IsNullOrEmpty(sLinkText))
                moPortalInfo.oClientInfo.oErrors.bAdd(sLinkText);

            return true;
        }

        #endregion

        #endregion
    }
}
