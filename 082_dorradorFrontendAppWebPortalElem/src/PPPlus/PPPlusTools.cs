/*
 * Connects a web shop's PayPal Plus checkout to the PayPal REST SDK. It gets an OAuth access
 * token, builds an APIContext with mode, language and an optional endpoint override, creates a
 * sale payment whose total comes from the shopping cart rows, and later fetches the payment or a
 * sale again. Between requests the client ID, secret, payment ID, payer ID, flags and cart ID are
 * kept as an XML string in the web portal parameter "PPPlusSettings". gSavePPPlusSettings writes
 * it and goGetPPPSettings reads it back for goLookupPayment and goGetShippingAddress. Each SDK
 * call needs a token first, then a context, then mSetEndpoint, in that order.
 */
using PayPal.Api;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace dorrador.FrontendApp.WebPortal.Elements.PPPlus
{
    /// <summary>
    /// Stateless helper class: every member is static and takes the portal context as its first
    /// argument where it needs the database, errors or the log.
    /// </summary>
    public class PPPlusTools
    {

        #region "Constants"
         
        /// <summary>
        /// German user messages. mHandleError passes its message text through the user-language
        /// dictionary before showing it.
        /// </summary>
        internal const string sERR_MSG_DEFAULT = "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.";
        internal const string sERR_MSG_BAD_CALC = "Beim Berechnen der an PayPal zu übermittelnden Summen gab es einen unerwarteten Fehler. Die Zahlung mit PayPal-Plus ist somit leider nicht möglich.";
        internal const string sERR_MSG_BAD_EXEC = "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.";
        internal const string sERR_MSG_SALE_DENIED = "Die Zahlung wurde seitens PayPal leider verweigert.";

        #endregion

        #region "Methods"

        /// <summary>
        /// Translates the message into oPortalInfo.sLanguage and adds it to the client's error
        /// collection. Nothing is logged and no exception is raised.
        /// </summary>
        internal static void mHandleError(PortalInfo oPortalInfo, string sUserMessage)
        {
            oPortalInfo.oClientInfo.oErrors.bAdd(Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, sUserMessage, oPortalInfo.sLanguage));
        }

        /// <summary>
        /// Returns null when no token could be obtained, so callers must check for null before
        /// using the context; gsGetAccessToken has already recorded the error by then.
        /// </summary>
        internal static APIContext goGetAPIContext(PortalInfo oPortalInfo, PPPSettings oSettings)
        {
            string sAccessToken = gsGetAccessToken(oPortalInfo, oSettings.bPPP_Logging, oSettings.sPPP_ClientID, oSettings.sPPP_Secret, oSettings.bPPP_Sandbox);
            if (string.IsNullOrEmpty(sAccessToken))
                return null;

            APIContext oAPIContext = goGetAPIContext(sAccessToken, oSettings.bPPP_Sandbox);
            // Must run after the context is built, because goGetAPIContext replaces Config with
            // freshly loaded properties, which would drop an earlier override.
            mSetEndpoint(oPortalInfo, oAPIContext.Config);
            return oAPIContext;
        }

        /// <summary>
        /// A configured URL (user preference BasePayPal_URL) overrides the host of the mode in the
        /// SDK's config, as for the PayPal reader of 109.
        /// </summary>
        internal static void mSetEndpoint(PortalInfo oPortalInfo, Dictionary<string, string> oConfig)
        {
            // Empty default: when the preference is missing or empty the config is left unchanged.
            // A value such as "…/" is stored without its trailing slash.
            string sURL = User.gsGetUserPreference(oPortalInfo.oClientInfo, "BasePayPal_URL", false, false, "");
            if (!string.IsNullOrEmpty(sURL))
                oConfig["endpoint"] = sURL.TrimEnd('/');
        }

        /// <summary>
        /// Builds a context from an existing token. The two Add calls throw if the loaded SDK
        /// properties already contain "mode" or "Accept-Language", since Dictionary.Add, unlike the
        /// indexer, refuses an existing key.
        /// </summary>
        internal static APIContext goGetAPIContext(string sPPAccessToken, bool bSandbox = false)
        {
            APIContext APIContext = new APIContext(sPPAccessToken);

            APIContext.Config = ConfigManager.Instance.GetProperties();
            // Guarantees a non-null header dictionary so later code can add headers without
            // checking.
            if (APIContext.HTTPHeaders == null)
                APIContext.HTTPHeaders = new Dictionary<string, string>();

            if (bSandbox)
                APIContext.Config.Add("mode", "sandbox");
            else
                APIContext.Config.Add("mode", "live");

            // The SDK locale is fixed to German here, independent of the portal language that
            // gsGetCulturInfo evaluates.
            APIContext.Config.Add("Accept-Language", "de_DE");

            return APIContext;
        }

        /// <summary>
        /// Never lets an SDK exception escape. On failure it returns an empty string and adds the
        /// exception message to the client errors. The log shows the client ID in clear text but
        /// only "***" for the secret and the token.
        /// </summary>
        internal static string gsGetAccessToken(PortalInfo oPortalInfo, bool bLogging, string sPPClientID, string sSecret, bool bSandbox)
        {

            string sAccessToken = string.Empty;

            bool bErr = false;

            if (bLogging)
                gLogSysEvent(oPortalInfo, "INFO", "gsGetAccessToken",
                    "ClientID: " + sPPClientID + StringFunctions.vbCrLf() +
                    " Secret: " + (string.IsNullOrEmpty(sSecret) ? string.Empty : "***") + StringFunctions.vbCrLf() +
                    " Mode: " + (bSandbox ? "Sandbox" : "Live"));


            // A separate, minimal config (mode, language, optional endpoint) is built for the
            // token request, so the token is fetched from the same host that mSetEndpoint later
            // gives to the API calls.
            Dictionary<string, string> oSDKConfig = new Dictionary<string, string>();
            if (bSandbox)
                oSDKConfig.Add("mode", "sandbox");
            else
                oSDKConfig.Add("mode", "live");

            oSDKConfig.Add("Accept-Language", "de_DE");
            mSetEndpoint(oPortalInfo, oSDKConfig);

            try
            {
                // Both construction and GetAccessToken sit inside the try, so credential, network
                // and configuration errors all end in the catch below.
                OAuthTokenCredential oAuth = new OAuthTokenCredential(sPPClientID, sSecret, oSDKConfig);

                sAccessToken = oAuth.GetAccessToken();
            }
            catch (Exception e)
            {
                // Set so that the SUCCESS entry below is skipped after a failure.
                bErr = true;
                oPortalInfo.oClientInfo.oErrors.bAdd(e.Message);

                if (bLogging)
                    gLogSysEvent(oPortalInfo, "ERROR", "gsGetAccessToken", string.Empty, null, e);
            }

            // Written whenever no exception occurred, even if the token came back empty; the log
            // then shows an empty value instead of "***".
            if (!bErr && bLogging)
                gLogSysEvent(oPortalInfo, "SUCCESS", "gsGetAccessToken", "OAuth 2.0 Access-Token: " + (string.IsNullOrEmpty(sAccessToken) ? string.Empty : "***"));

            return sAccessToken;
        }

        /// <summary>
        /// Produces the decimal-point, two-decimal strings PayPal expects. ToString("0.00") follows
        /// the current culture, so under German settings 12.345m becomes "12,35" and then "12.35".
        /// Zero is returned directly as "0.00"; negatives keep their sign, e.g. -3.5m gives
        /// "-3.50".
        /// </summary>
        internal static string gsGetCurrency(decimal cValue)
        {
            string sRetVal;

            if (cValue == 0)
                sRetVal = "0.00";
            else
                sRetVal = cValue.ToString("0.00").Replace(",", ".");

            return sRetVal;
        }

        /// <summary>
        /// Creates a temporary sales order from the current portal cart, copies its positions into
        /// PayPal items and then deletes the order. Currency and gross order sum come back through
        /// the ref parameters, which are only written after the order loaded. The method returns
        /// null if the order cannot be created or loaded.
        /// </summary>
        internal static ItemList goGetItemList(PortalInfo oPortalInfo, int lCartID, bool bLogging, ref string sCurrUnit, ref decimal cSalesOrderSumGross)
        {
            ItemList oRetVal = new ItemList();
            oRetVal.items = new List<Item>();

            int lTempOrderID = SalesOrders.glCreateSalesOrder(oPortalInfo, false, 1);

            if (lTempOrderID == 0)
            {
                if (bLogging)
                    gLogSysEvent(oPortalInfo, "ERROR", "goGetItemList",
                        "cannot create temp sales order. TempOrderID = 0");
                return null;
            }

            SalesOrder oOrder = new SalesOrder();
            if (!oOrder.gbLoad(oPortalInfo.oClientInfo, lTempOrderID))
            {
                if (bLogging)
                    gLogSysEvent(oPortalInfo, "ERROR", "goGetItemList",
                        "cannot load temp sales order");
                return null;
            }

            // PriceType 0 is what this code treats as tax-free pricing, and in that case the tax
            // is sent as a separate item further below.
            bool bTaxFree = oOrder.oMember.get_lProp("PriceType", 0) == 0;

            sCurrUnit = oOrder.oMember.get_sProp("CurrUnit", "");
            cSalesOrderSumGross  = oOrder.oMember.get_cProp("OrderSumGross", 0m);
            
            string sName = string.Empty;
            string sDesc = string.Empty;
            decimal cPriceGross = 0;
            decimal cDiscount = 0;
            string sDescText = string.Empty;
            decimal cPosQuantity = 0;
            string sSKU = string.Empty;
            string sProductNumber = string.Empty;
            int lProductID = 0;

            foreach (SalesOrderPos poSalesPos in oOrder.Positions)
            {
                // Positions with PosType 4 are left out of the item list entirely.
                if (poSalesPos.oMember.get_lProp("PosType",0) == 4)
                    continue;

                sName = poSalesPos.oMember.get_sProp("Name1", "");
                sDesc = poSalesPos.oMember.get_sProp("Name1", "");
                sDescText = poSalesPos.oMember.get_sProp("Unit", "");
                cPriceGross = poSalesPos.oMember.get_cProp("PriceS", 0);
                cDiscount = poSalesPos.oMember.get_cProp("DiscountS",0);
                cPosQuantity = poSalesPos.oMember.get_cProp("Quantity",0);
                lProductID = poSalesPos.oMember.get_lProp("ProductID",0);
                sProductNumber = poSalesPos.oMember.get_sProp("ProductNumber","");

                // When the position has no name, the product's Name1 is looked up in tdProducts by
                // ProductID.
                if (string.IsNullOrEmpty(sName))
                    sName = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "Name1", "tdProducts", "ProductID=" + lProductID.ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (string.IsNullOrEmpty(sDesc))
                    sDesc = sName;

                Item oPPItem = new Item();
                oPPItem.name = sName;
                oPPItem.currency = sCurrUnit;
                // Adds the discount back onto the price and sends each position as quantity "1";
                // the real quantity appears only in the description. Example: PriceS 18.00,
                // DiscountS 2.00, Quantity 3 gives price "20.00", quantity "1" and a description
                // starting with 3 formatted with two decimals, then " x " and the name.
                cPriceGross = cPriceGross + cDiscount;
                oPPItem.price = gsGetCurrency(cPriceGross);
                oPPItem.quantity = "1";
                oPPItem.description = DataTypeFunctions.gsFormatNumber(cPosQuantity, 2) + " x " + sDesc;
                oPPItem.sku = sProductNumber;

                oRetVal.items.Add(oPPItem);

            }

            // For tax-free pricing, one extra item carries the order's TaxSum under the translated
            // label "Steuer", so the items add up to the gross amount.
            if (bTaxFree)
            {
                //MTAX BETRAG
                Item oMtaxPosition = new Item();
                oMtaxPosition.name = Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, "Steuer");
                oMtaxPosition.description = oMtaxPosition.name;
                oMtaxPosition.quantity = "1";
                oMtaxPosition.price = gsGetCurrency(oOrder.oMember.get_cProp("TaxSum", 0));
                oMtaxPosition.currency = sCurrUnit;

                oRetVal.items.Add(oMtaxPosition);
            }


            //TEMP_ORDER loeschen...
            SalesOrderMethodsT.gbDeleteSalesOrder(oPortalInfo.oClientInfo, lTempOrderID);

            return oRetVal;

        }

        /// <summary>
        /// Returns true without doing anything when neither a user nor a team is given. The task is
        /// linked to "SalesOrders" only when lOrderID is positive, is dated now and is created by
        /// the current user. A zero result from glCreateEntityTask is logged and reported as false.
        /// </summary>
        internal static bool gbCreateTask(PortalInfo oPortalInfo, string sTaskDesc, string sTaskUser, int lTaskTeamID, int lOrderID = 0, string sTaskText = "")
        {

            if (string.IsNullOrEmpty(sTaskUser) && lTaskTeamID == 0)
                return true;

            if (Tasks.glCreateEntityTask(oPortalInfo.oClientInfo, sTaskDesc, sTaskUser,
                lOrderID > 0 ? "SalesOrders" : string.Empty, lOrderID, sTaskText,
                System.DateTime.Now, oPortalInfo.oClientInfo.oClientProperties.sCurrentUser,
                lTaskTeamID) == 0)
            {
                oPortalInfo.oClientInfo.LogSysEvent("Fehler beim Erzeugen einer Aufgabe in wfAspWPElementsShop.PayPalForm");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds and sends a PayPal "sale" payment for the given cart and returns the SDK's
        /// answer, or null on failure. The amount total is the sum of the cart rows without
        /// coupons. Redirect URLs point back to the confirmation and cancel pages through
        /// lExecuteElementID. Failures are added to the client errors and, with logging on, written
        /// to the system log.
        /// </summary>
        internal static Payment goCreatePayment(PortalInfo oPortalInfo, string sAccessToken, int lCartID, int lConfirmationPageID, int lCancelPageID, int lExecuteElementID, bool bUseBillingAddress, bool bLogging, bool bSandbox = false, string sDescription = "")
        {

            string sUnit = ShoppingCartFunctions.gsGetCurrUnit(oPortalInfo);
            decimal cOrderSum = 0;
            Payment oPayment = null;

            // Two variables differ only in case: oPayMent is the request being built, while
            // oPayment stays null until Create returns the created payment.
            Payment oPayMent = new Payment();
            oPayMent.transactions = new List<Transaction>();

            ItemList oItemList = new ItemList();
            oItemList.items = new List<Item>();

            Transaction oTransaction = new Transaction();
            Amount oAmount = new Amount();
            RedirectUrls oRedirectUrls = new RedirectUrls();
            APIContext oApiContext;

            Payer oPayer = new Payer();
            oPayer.payment_method = "paypal";

            // Column indices used below: 0 Name1, 1 Quantity, 2 PriceS, 3 Unit, 4 TaxAmount, 5
            // TaxRate. Rows with a CouponNumberID are excluded by the filter.
            FastRecordset rsPos = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo,
                "Name1,Quantity,PriceS,Unit,TaxAmount,TaxRate", "tdWPShoppingCartPos",
                                   "CouponNumberID IS NULL AND ShoppingCartID=" + lCartID.ToString(), "", "");


            while (!rsPos.EOF)
            {

                // Cart positions with a negative total are not sent as items, but they are still
                // added to the order sum.
                if (rsPos[2].cValue < 0)
                {
                    cOrderSum = cOrderSum + rsPos[2].cValue;
                    rsPos.MoveNext();
                    continue;
                }

                Item oItem = new Item();
                oItem.currency = sUnit;
                oItem.description = rsPos[0].sValue;
                oItem.name = rsPos[0].sValue;
                // PriceS is treated as the row total and divided by the quantity to give a unit
                // price. Example: PriceS 30.00, Quantity 4 gives "7.50". With 10.00 and 3 the item
                // shows "3.33", while cOrderSum still adds the unrounded 10.00. The Unit column
                // goes into sku.
                oItem.price = gsGetCurrency(rsPos[2].cValue / rsPos[1].cValue);
                oItem.quantity = rsPos[1].lValue.ToString();
                oItem.sku = rsPos[3].sValue;

                oItemList.items.Add(oItem);

                // The total includes every row. Example: rows 30.00 and -5.00 give an amount total
                // of "25.00".
                cOrderSum = cOrderSum + rsPos[2].cValue;

                rsPos.MoveNext();
            }

            //feedback-return...

            string sTmpUrl = string.Empty;
            // The three callback links share lExecuteElementID and carry different URLTYPE values
            // (RETURN, CANCEL, NOTIFY). The notify link also passes true as the fourth argument,
            // unlike the other two.
            sTmpUrl = Base.Links.gsGetPageLink(oPortalInfo, lConfirmationPageID, 0, false, "URLTYPE=RETURN", lExecuteElementID, 0, 0, string.Empty, true, true);
            oRedirectUrls.return_url = sTmpUrl;

            sTmpUrl = Base.Links.gsGetPageLink(oPortalInfo, lCancelPageID, 0, false, "URLTYPE=CANCEL", lExecuteElementID, 0, 0, string.Empty, true, true);
            oRedirectUrls.cancel_url = sTmpUrl;

            sTmpUrl = Base.Links.gsGetPageLink(oPortalInfo, lConfirmationPageID, 0, true, "URLTYPE=NOTIFY", lExecuteElementID, 0, 0, string.Empty, true, true);
            oTransaction.notify_url = sTmpUrl;

            oAmount.total = gsGetCurrency(cOrderSum);
            oAmount.currency = sUnit;


            // Payer info is attached only when the billing address is requested and the cart's
            // delivery and payment address IDs differ; ISNULL makes a missing ID compare as 0.
            if (bUseBillingAddress && DataMethods.gbDBExists(oPortalInfo.oClientInfo, "1", "tdWPShoppingCArts", "ShoppingCartID = " + lCartID.ToString() + " AND ISNULL(DeliveryAddressID,0) <> ISNULL(PaymentAddressID,0)"))
            {
                PayerInfo oPayerInfo = goGetPayerInfo(oPortalInfo, lCartID);
                if (oPayerInfo != null)
                    oPayer.payer_info = oPayerInfo;
            }

            oTransaction.amount = oAmount;
            // Without a caller description, the current date is used in the server's short date
            // format.
            oTransaction.description = !string.IsNullOrEmpty(sDescription) ? sDescription : "Webshopbestellung vom: " + System.DateTime.Now.ToShortDateString();

            oPayMent.payer = oPayer;
            // "sale" asks PayPal for an immediate payment rather than an authorization to capture
            // later.
            oPayMent.intent = "sale";
            oPayMent.redirect_urls = oRedirectUrls;
            oPayMent.transactions.Add(oTransaction);

            // A fresh context is built from the passed token, and the endpoint override is applied
            // after it for the reason given in goGetAPIContext.
            oApiContext = goGetAPIContext(sAccessToken, bSandbox);
            mSetEndpoint(oPortalInfo, oApiContext.Config);

            // The request is logged before the call. The response is logged on success, and the
            // request together with the exception on failure.
            if (bLogging)
                gLogSysEvent(oPortalInfo, "INFO", "goCreatePayment", "TRY CREATE PAYMENT", oPayMent);
            try
            {

                oPayment = oPayMent.Create(oApiContext);

                if (bLogging)
                    gLogSysEvent(oPortalInfo, "SUCCESS", "goCreatePayment", string.Empty, oPayment);

            }
            catch (Exception ex)
            {

                if (bLogging)
                    gLogSysEvent(oPortalInfo, "ERROR", "goCreatePayment", string.Empty, oPayMent, ex);

                // Unlike mHandleError, this message is not translated, only prefixed. The return
                // below is null here because Create did not complete.
                oPortalInfo.oClientInfo.oErrors.bAdd("Fehler bei PayPal Plus: " + ex.Message);

                return oPayment;
            }

            return oPayment;

        }

        /// <summary>
        /// Takes PaymentAddressID when it is positive, otherwise the cart's AddressID, and returns
        /// null when both are 0. Columns read from tdAddresses: 0 Name1, 1 Street, 2 Country, 3
        /// PostalCode, 4 City, 5 EMail, 6 Name2, 7 PhoneNr, 8 MobilePhone. The country code is
        /// upper-cased for both the address and the payer.
        /// </summary>
        internal static PayerInfo goGetPayerInfo(PortalInfo oPortalInfo, int lShoppingCartID)
        {


            PayerInfo oRetVal = null;
            Address oAddress = null;

            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo, "PaymentAddressID, AddressID, ContactID", "tdWPShoppingCArts", "ShoppingCartID=" + lShoppingCartID.ToString());

            int lAddressID = (frs[0].lValue > 0) ? frs[0].lValue : frs[1].lValue;

            if (lAddressID > 0)
            {

                oRetVal = new PayerInfo();
                oAddress = new Address();

                FastRecordset rsAdr = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo, "Name1, Street, Country, PostalCode, City,EMail, Name2,  PhoneNr, MobilePhone", "tdAddresses", "AddressID=" + lAddressID.ToString());

                oAddress.city = rsAdr[4].sValue;
                oAddress.country_code = rsAdr[2].sValue.ToUpper();
                oAddress.line1 = rsAdr[1].sValue;
                oAddress.postal_code = rsAdr[3].sValue;

                // The mobile number is preferred over the landline.
                string sPhone = (!string.IsNullOrEmpty(rsAdr[8].sValue)) ? rsAdr[8].sValue : rsAdr[7].sValue;
                if (!string.IsNullOrEmpty(sPhone))
                {
                    // Every character except digits and '+' becomes a space, then the result is
                    // cut to 50 characters and trimmed. Example: "(01) 23-4" gives "01  23 4",
                    // with the inner spaces kept. A number without digits becomes empty and leaves
                    // phone unset.
                    sPhone = StringFunctions.Left(Regex.Replace(sPhone, "[^0-9+]", " "), 50).Trim();
                    if (!string.IsNullOrEmpty(sPhone))
                        oAddress.phone = sPhone;
                }

                oRetVal.country_code = rsAdr[2].sValue.ToUpper();
                oRetVal.email = rsAdr[5].sValue;

                oRetVal.billing_address = oAddress;
            }

            return oRetVal;
        }

        /// <summary>
        /// No try block here, so SDK exceptions reach the caller.
        /// </summary>
        internal static Sale goGetSale(APIContext oAPIContext, string sSaleID)
        {

            Sale oRetVal = Sale.Get(oAPIContext, sSaleID);

            return oRetVal;
        }

        /// <summary>
        /// Fetches the payment whose ID is stored in the settings. It returns null if no token is
        /// obtained or if the SDK call throws. That error is logged regardless of the bPPP_Logging
        /// flag.
        /// </summary>
        internal static Payment goLookupPayment(PortalInfo oPortalInfo, PPPSettings oPPPSettings)
        {

            Payment oRetVal = null;

            //accesstoken holen...
            string sAccessToken = gsGetAccessToken(oPortalInfo, oPPPSettings.bPPP_Logging, oPPPSettings.sPPP_ClientID, oPPPSettings.sPPP_Secret, oPPPSettings.bPPP_Sandbox);
            if (string.IsNullOrEmpty(sAccessToken))
                return null;

            APIContext oApiContext = goGetAPIContext(sAccessToken, oPPPSettings.bPPP_Sandbox);
            mSetEndpoint(oPortalInfo, oApiContext.Config);

            try
            {

                oRetVal = Payment.Get(oApiContext, oPPPSettings.sPPP_PaymentID);

            }
            catch (Exception ex)
            {

                gLogSysEvent(oPortalInfo, "ERROR", "goLookupPayment", string.Empty, null, ex);
                return null;

            }

            return oRetVal;
        }

        /// <summary>
        /// Starts from the cart's DeliveryAddressID. Only when that is 0 does it fall back to the
        /// logged-in user's address and contact. It returns null when no address ID or no address
        /// row is found. Columns: 0 Name1, 1 Street, 2 Country, 3 PostalCode, 4 City, 5 PhoneNr, 6
        /// MobilePhone, 7 Name2, 8 IsPrivateAddress.
        /// </summary>
        internal static ShippingAddress goGetShippingAddress(PortalInfo oPortalInfo, PPPSettings oSettings)
        {

            int lContactID = 0;
            int lAddressID = DataMethods.glGetDBValue(oPortalInfo.oClientInfo, "DeliveryAddressID", "tdWPShoppingCarts",
                                        "ShoppingCartID=" + oSettings.lShoppingCartID.ToString(), 0);

            if (lAddressID == 0)
            {
                lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                lContactID = oPortalInfo.oLogInInfo.lContactID;
            }

            if (lAddressID == 0)
                return null;

            FastRecordset rs = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo, "Name1, Street, Country, PostalCode, City, PhoneNr, MobilePhone, Name2,IsPrivateAddress",
                                          "tdAddresses", "AddressID=" + lAddressID.ToString());
            if (rs == null || rs.EOF)
                return null;

            ShippingAddress oRetVal = new ShippingAddress();

            oRetVal.city = rs[4].sValue;
            // Recipient names are capped at 127 characters. Example: Name1 "A", Name2 "B" gives "A
            // B", and for a private address "B A". With an empty Name2 the trailing space stays.
            oRetVal.recipient_name = StringFunctions.Left(rs[0].sValue + " " + rs[7].sValue, 127);

            if (rs[8].bValue)
                oRetVal.recipient_name = StringFunctions.Left(rs[7].sValue + " " + rs[0].sValue, 127);

            // Unlike goGetPayerInfo, the country code is taken here as stored, without
            // upper-casing.
            oRetVal.country_code = rs[2].sValue;
            oRetVal.line1 = rs[1].sValue;

            string sPhone = (!string.IsNullOrEmpty(rs[6].sValue)) ? rs[6].sValue : rs[5].sValue;
            if (!string.IsNullOrEmpty(sPhone))
            {
                sPhone = StringFunctions.Left(Regex.Replace(sPhone, "[^0-9+]", " "), 50).Trim();
                if (!string.IsNullOrEmpty(sPhone))
                    oRetVal.phone = sPhone;

            }

            oRetVal.postal_code = rs[3].sValue;

            // The contact overlay only applies in the login fallback, because lContactID stays 0
            // when the cart had a delivery address. Non-empty contact fields replace the address
            // fields, and the name is replaced only when LastName is set.
            if (lContactID > 0)
            {

                rs = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo, "FirstName,LastName,PhoneNr,Street,Country,PostalCode,City",
                                        "tdContacts", "ContactID=" + lContactID.ToString());
                if (rs != null && !rs.EOF)
                {
                    if (!string.IsNullOrEmpty(rs[1].sValue))
                        oRetVal.recipient_name = StringFunctions.Left(rs[0].sValue + " " + rs[1].sValue, 127);

                    string sC_Phone = rs[2].sValue;
                    if (!string.IsNullOrEmpty(sC_Phone))
                    {
                        sC_Phone = StringFunctions.Left(Regex.Replace(sC_Phone, "[^0-9+]", " "), 50).Trim();
                        if (!string.IsNullOrEmpty(sC_Phone))
                            oRetVal.phone = sC_Phone;
                    }

                    if (!string.IsNullOrEmpty(rs[3].sValue))
                        oRetVal.line1 = rs[3].sValue;

                    if (!string.IsNullOrEmpty(rs[4].sValue))
                        oRetVal.country_code = rs[4].sValue;

                    if (!string.IsNullOrEmpty(rs[5].sValue))
                        oRetVal.postal_code = rs[5].sValue;

                    if (!string.IsNullOrEmpty(rs[6].sValue))
                        oRetVal.city = rs[6].sValue;
                }
            }

            return oRetVal;

        }

        /// <summary>
        /// Resolves a country code in this order: delivery address; the payment address if billing
        /// is requested and it differs; the cart's AddressID; then the logged-in user's address or
        /// the template customer's address. The result is that address's Country, or "DE" when
        /// nothing is found or the field is empty.
        /// </summary>
        internal static string gsGetCountry(PortalInfo oPortalInfo, int lCartID, bool bUseBillingAddress)
        {
            string sRetVal = "DE";      //DEFAULT

            FastRecordset rs = DataMethods.gfrsGetFastRecordset(oPortalInfo.oClientInfo,
                                            "PaymentAddressID, DeliveryAddressID, AddressID", "tdWPShoppingCArts",
                                            "ShoppingCartID=" + lCartID.ToString());

            int lAddressID = rs[1].lValue;
            // Without the billing flag the payment address is never considered. Example: delivery
            // 0, payment 7 with billing gives 7; without billing it falls through to the cart's
            // AddressID.
            if (bUseBillingAddress)
                if (rs[0].lValue != rs[1].lValue)
                    lAddressID = rs[0].lValue;

            if (lAddressID == 0)
                lAddressID = rs[2].lValue;

            if (lAddressID == 0)
            {
                // Guests have no address of their own, so the template customer's address from
                // tdCustomers is used instead.
                if (oPortalInfo.oLogInInfo.bLoggedIn)
                {
                    lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                }
                else
                {
                    //anmeldung, per shopping-user...
                    int lCustomerID = ProductFunctions.glGetTemplateCustomer(oPortalInfo);
                    lAddressID = DataMethods.glGetDBValue(oPortalInfo.oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID.ToString(), 0);
                }
            }


            if (lAddressID > 0)
                sRetVal = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "Country",
                                                    "tdAddresses", "AddressID=" + lAddressID.ToString());

            // Also catches an empty Country from an existing address row.
            if (String.IsNullOrEmpty(sRetVal))
                sRetVal = "DE";

            return sRetVal;
        }

        /// <summary>
        /// Only "d" or "de", in any letter case, gives "de_DE"; every other language code gives
        /// "en_US".
        /// </summary>
        internal static string gsGetCulturInfo(PortalInfo oPortalInfo)
        {
            string sRetVal = "en_US";

            if (oPortalInfo.sLanguage.ToLower() == "d" || oPortalInfo.sLanguage.ToLower() == "de")
                sRetVal = "de_DE";

            return sRetVal;
        }

        /// <summary>
        /// Always writes exactly one system-log entry; callers decide whether to call it based on
        /// their logging flag. The entry holds method, status and extra text, then the exception
        /// details when given, then the payment as reformatted JSON.
        /// </summary>
        internal static void gLogSysEvent(PortalInfo oPortalInfo, string sInfo, string sMethod, string sAddText, Payment oPayment = null, Exception oEx = null)
        {
            FastString sLog = new FastString();
            sLog.bAppend("PayPal Plus Log");
            sLog.bAppend(StringFunctions.vbCrLf());
            sLog.bAppend(StringFunctions.vbCrLf());

            sLog.bAppend("Method: " + sMethod);
            sLog.bAppend(StringFunctions.vbCrLf());
            sLog.bAppend("Info: " + sInfo);
            sLog.bAppend(StringFunctions.vbCrLf());
            sLog.bAppend("Add Text: " + sAddText);
            sLog.bAppend(StringFunctions.vbCrLf());
            sLog.bAppend(StringFunctions.vbCrLf());

            if (oEx != null)
            {
                sLog.bAppend("Native Ex (" + oEx.GetType() + "):");
                sLog.bAppend(StringFunctions.vbCrLf());

                sLog.bAppend("Msg: " + oEx.Message);
                sLog.bAppend(StringFunctions.vbCrLf());

                try
                {
                    // The direct cast throws for any exception that is not a
                    // PayPal.PaymentsException. The catch turns that into a fixed note so that
                    // logging itself does not fail.
                    sLog.bAppend("PPP Response: " + ((PayPal.PaymentsException)oEx).Response);
                    sLog.bAppend(StringFunctions.vbCrLf());
                }
                catch
                {
                    sLog.bAppend("PPP Response: ERROR ON DIRECTCAST! CANNOT GET RESPONSE-LOG (MAY NOT A PAYMENTEXCEPTION OBJECT");
                }

                sLog.bAppend(StringFunctions.vbCrLf());

            }

            if (oPayment != null)
            {

                sLog.bAppend("Payment Object: ");
                sLog.bAppend(StringFunctions.vbCrLf());


                string x = oPayment.ConvertToJson();

                // Purely textual reformatting for readability: a line break follows every comma,
                // and braces and brackets get their own lines. Commas and brackets inside string
                // values are split the same way.
                x = x.Replace(",", "," + StringFunctions.vbCrLf());
                x = x.Replace("{", StringFunctions.vbCrLf() + "{" + StringFunctions.vbCrLf());
                x = x.Replace("}", StringFunctions.vbCrLf() + "}" + StringFunctions.vbCrLf());
                x = x.Replace("[", StringFunctions.vbCrLf() + "[" + StringFunctions.vbCrLf());
                x = x.Replace("]", StringFunctions.vbCrLf() + "]" + StringFunctions.vbCrLf());
                sLog.bAppend(x);
            }


            oPortalInfo.oClientInfo.LogSysEvent(sLog.sString);

        }

        /// <summary>
        /// Serializes the checkout state as XML into the web portal parameter "PPPlusSettings",
        /// replacing the previous value. The element names must match those goGetPPPSettings reads.
        /// </summary>
        internal static void gSavePPPlusSettings(PortalInfo oPortalInfo, string sPPP_ClientID, string sPPP_Secret, bool bLogging, bool bSandbox, string sPPP_PaymentID, int lShoppingCartID, string sPPP_PayerID)
        {
            FastString sSettings = new FastString();

            sSettings.bAppend("<PPPSettings>");

            sSettings.bAppend("<PPPClientID>");
            sSettings.bAppend(XmlFunctions.gsXMLEncode(sPPP_ClientID));
            sSettings.bAppend("</PPPClientID>");

            sSettings.bAppend("<PPPSecret>");
            sSettings.bAppend(XmlFunctions.gsXMLEncode(sPPP_Secret));
            sSettings.bAppend("</PPPSecret>");

            sSettings.bAppend("<PPPPaymentID>");
            sSettings.bAppend(XmlFunctions.gsXMLEncode(sPPP_PaymentID));
            sSettings.bAppend("</PPPPaymentID>");

            sSettings.bAppend("<PPPPayerID>");
            sSettings.bAppend(XmlFunctions.gsXMLEncode(sPPP_PayerID));
            sSettings.bAppend("</PPPPayerID>");

            sSettings.bAppend("<PPPSandbox>");
            // Booleans are written as "-1" for true and "0" for false and read back through
            // gbCBool.
            sSettings.bAppend(bSandbox ? "-1" : "0");
            sSettings.bAppend("</PPPSandbox>");

            sSettings.bAppend("<PPPLogging>");
            sSettings.bAppend(bLogging ? "-1" : "0");
            sSettings.bAppend("</PPPLogging>");

            sSettings.bAppend("<ShoppingCartID>");
            sSettings.bAppend(lShoppingCartID);
            sSettings.bAppend("</ShoppingCartID>");

            sSettings.bAppend("</PPPSettings>");

            Toolfunctions.gbSetWebPortalParam(oPortalInfo, "PPPlusSettings", sSettings.sString);
        }

        /// <summary>
        /// Returns null when the parameter is missing or empty. Otherwise it expects each of the
        /// seven elements written by gSavePPPlusSettings, and it decodes the text values that were
        /// XML-encoded on writing.
        /// </summary>
        internal static PPPSettings goGetPPPSettings(PortalInfo oPortalInfo)
        {

            string sSettings = Toolfunctions.gsGetWebPortalParam(oPortalInfo, "PPPlusSettings");
            if (string.IsNullOrEmpty(sSettings))
                return null;

            PPPSettings oRetVal = new PPPSettings();

            XmlDocument oXml = new XmlDocument();
            oXml.loadXML(sSettings);

            XmlNode oNode = oXml.documentElement.selectSingleNode("//PPPSettings");

            oRetVal.bPPP_Logging = DataTypeFunctions.gbCBool(oNode.selectSingleNode("PPPLogging").text);
            oRetVal.bPPP_Sandbox = DataTypeFunctions.gbCBool(oNode.selectSingleNode("PPPSandbox").text);
            oRetVal.lShoppingCartID = DataTypeFunctions.glCInt(oNode.selectSingleNode("ShoppingCartID").text);
            oRetVal.sPPP_ClientID = XmlFunctions.gsXMLDecode(oNode.selectSingleNode("PPPClientID").text);
            oRetVal.sPPP_Secret = XmlFunctions.gsXMLDecode(oNode.selectSingleNode("PPPSecret").text);
            oRetVal.sPPP_PaymentID = XmlFunctions.gsXMLDecode(oNode.selectSingleNode("PPPPaymentID").text);
            oRetVal.sPPP_PayerID = XmlFunctions.gsXMLDecode(oNode.selectSingleNode("PPPPayerID").text);

            return oRetVal;
        }

        #endregion

        #region "Structures"

        /// <summary>
        /// Plain data holder for the values kept between requests, filled by goGetPPPSettings and
        /// passed to the lookup and address helpers.
        /// </summary>
        internal class PPPSettings
        {
            internal string sPPP_PaymentID;
            internal string sPPP_PayerID;
            internal string sPPP_ClientID;
            internal string sPPP_Secret;
            internal bool bPPP_Logging;
            internal bool bPPP_Sandbox;
            internal int lShoppingCartID;

            /// <summary>
            /// A new instance holds empty strings, not null, and false/0 for the flags and the cart
            /// ID.
            /// </summary>
            internal PPPSettings()
            {
                sPPP_ClientID = string.Empty;
                sPPP_Secret = string.Empty;
                sPPP_PaymentID = string.Empty;
                sPPP_PayerID = string.Empty;
                bPPP_Logging = false;
                bPPP_Sandbox = false;
                lShoppingCartID = 0;
            }
        }

        #endregion
    }
}
