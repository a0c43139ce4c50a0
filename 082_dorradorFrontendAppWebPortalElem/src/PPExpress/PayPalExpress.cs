using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Email;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.Print;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.FrontendApp.WebPortal.Elements;
using Newtonsoft.Json.Linq;
using System.Text.RegularExpressions;
using System.IO;
using System.Net;
using dorrador.FrontendApp.WebPortal.Elements.PPPlus;
using MailTools = dorrador.BusinessTasks.Base.MailTools.MailTools;

namespace dorrador.FrontendApp.WebPortal.Elements.PPExpress
{
    /// <summary>
    /// Portal element with two entry points: bDraw when the page holding the element is rendered,
    /// and bExecuteCmd when the buyer comes back from PayPal. Both begin with bReadProps, and both
    /// use the SuccessPageID and ErrorPageID settings, so these two settings must be present for
    /// the payment flow to work at all.
    /// </summary>
    public class PayPalExpress : WPElement
    {
        /// <summary>
        /// User-facing message that bDraw and mbGetTempSalesOrder hand to mHandleError when the
        /// temporary order cannot be handled; mHandleError translates it into the portal language
        /// before it is added to the client errors.
        /// </summary>
        private const string sERR_MSG_DEFAULT = "Die PayPal Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.";

        #region "internal Classes"

        /// <summary>
        /// Holds everything gProcessExecute needs as properties, so that it can run on a separate
        /// thread after bExecuteCmd has returned. bExecuteCmd sets all five properties before it
        /// starts processing; the methods below read them and never set them.
        /// </summary>
        class PayPalExpressProcessor
        {
            /// <summary>
            /// True means gProcessExecute runs within the request. Only then are user messages and
            /// the error-page redirect set, and mbSendErrorMail then sends nothing. False means it
            /// runs on a background thread: lErrorPageID is forced to 0 and the error mail template
            /// is mailed instead.
            /// </summary>
            internal bool bAwait { get; set; }
            /// <summary>
            /// PayPal order ID taken from the OrderID query parameter that the onApprove script
            /// appends; it becomes the last path segment of every PayPal API URL used below.
            /// </summary>
            internal string sPayPalOrderID { get; set; }
            /// <summary>
            /// ID of the cart being paid. It is compared with PayPal's reference_id, used to select
            /// the purchase unit in the PATCH path, and passed to mHandleError so that failures
            /// reset the cart type.
            /// </summary>
            internal int lShoppingCartID { get; set; }
            /// <summary>
            /// Element settings shared with the PayPalExpress instance, read for credentials, page
            /// IDs, task assignees, mail templates and PDF options.
            /// </summary>
            internal DynamicObject oProps { get; set; }
            internal PortalInfo oPortalInfo { get; set; }

            #region "internal methods"

            /// <summary>
            /// Reports a failure in up to four ways, each optional. A positive cart ID resets the
            /// cart to CartType 1, which undoes the CartType 4 lock set by bExecuteCmd; callers
            /// that leave out the cart ID leave the cart type as it is. A non-blank user message is
            /// translated and added to the client errors. A non-blank log message is written to the
            /// system log. A positive page ID sets the redirect link. Static, so bDraw and
            /// mbGetTempSalesOrder use it without a processor instance.
            /// </summary>
            internal static void mHandleError(PortalInfo oPortalInfo, int lErrorPageID, string sUserErrMsg, string sSysLogErrMsg, Exception oEx = null, int lShoppingCartID = 0)
            {
                // Versuch auf Cart-Status zurück zu setzen, wenn eine Cart-ID übergeben wurde (ggf. war der Aufruf ja vom Check-Order-Prozess und da führt ein Fehler nicht zum Abbruch der Bestellung, sondern zur "weiter-Verarbeitung" - es gibt nun noch die Fehlermeldungsoperationen
                if (lShoppingCartID > 0) DataMethods2.glDBUpdate(oPortalInfo.oClientInfo, "tdWPShoppingCarts", "CartType=1", "ShoppingCartID=" + lShoppingCartID.ToString());

                // Callers running on the background thread pass an empty message here, because no
                // page is left to show it to the user.
                if (!string.IsNullOrWhiteSpace(sUserErrMsg))
                {
                    // Translated before it is added, so the client error text read a few lines
                    // below already holds the translated wording.
                    sUserErrMsg = Dictionary.gsTranslateUserLanguage(oPortalInfo.oClientInfo, sUserErrMsg, oPortalInfo.sLanguage);
                    // The client error collection belongs to the shared ClientInfo, so whatever
                    // page is rendered for this request can show this message.
                    oPortalInfo.oClientInfo.oErrors.bAdd(sUserErrMsg);
                }
                // A blank log message skips logging completely, even when an exception is passed
                // in.
                if (!string.IsNullOrWhiteSpace(sSysLogErrMsg))
                {
                    // The prefix and two line breaks make these entries easy to spot among the
                    // other system log events.
                    sSysLogErrMsg = "PayPal Express Error! " + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + sSysLogErrMsg;
                    // sErrText covers every error gathered so far on this ClientInfo, so the log
                    // entry also holds earlier errors and the user message added just above.
                    string sClientErrors = oPortalInfo.oClientInfo.oErrors.sErrText();
                    if (!string.IsNullOrWhiteSpace(sClientErrors))
                        sSysLogErrMsg = sSysLogErrMsg + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() + "ClientError: " + sClientErrors;
                    // Passing the exception keeps its details in the log entry next to the
                    // composed text.
                    if (oEx != null)
                        oPortalInfo.oClientInfo.LogSysEvent(oEx, sSysLogErrMsg);
                    else
                        oPortalInfo.oClientInfo.LogSysEvent(sSysLogErrMsg);
                }

                // Zero means no redirect. gProcessExecute passes 0 when it is not awaited, and
                // passes it explicitly for problems found after a successful capture, so that the
                // buyer is not sent to the error page for money that has been taken.
                if (lErrorPageID > 0)
                {
                    // The link is built from the portal's page ID, so the redirect takes effect
                    // only if the caller then leaves sRedirectLink unchanged.
                    string sErrorPageLink = Links.gsGetPageLink(oPortalInfo, lErrorPageID);
                    // sRedirectLink belongs to the shared PortalInfo; a later assignment by the
                    // caller replaces this value.
                    oPortalInfo.sRedirectLink = sErrorPageLink;
                }
            }

            /// <summary>
            /// Die Eigentliche Verarbeitung, natürlich kann diese Funktion in einem aufgerufenen Thread laufen
            /// </summary>
            internal void gProcessExecute()
            {
                // Sandbox, ClientID and Secret must match the values the button in bDraw was
                // rendered with, or the order fetched below belongs to another PayPal account and
                // the GET fails.
                bool bSandboxMode = oProps.get_bProp("Sandbox", false);
                string sClientID = oProps.get_sProp("ClientID", "");
                string sSecret = oProps.get_sProp("Secret", "");

                // These string settings are passed as the subject-side argument of every
                // PPPlusTools.gbCreateTask call below; the success one is used for pending and
                // successful payments, the error one for failures.
                string sTaskSubjectSuccess = oProps.get_sProp("TaskUserSuccess", "");
                string sTaskSubjectError = oProps.get_sProp("TaskUserError", "");

                // The integer settings go with the string settings above into gbCreateTask, one
                // pair for success tasks and one for error tasks.
                int lTaskUserSuccess = oProps.get_lProp("TaskTeamSuccess", 0);
                int lTaskUserError = oProps.get_lProp("TaskTeamError", 0);
                int lSuccessPageID = oProps.get_lProp("SuccessPageID", 0);
                // The error page is used only when awaited; in thread mode the request has already
                // been answered and a redirect set here would have no effect.
                int lErrorPageID = this.bAwait ? oProps.get_lProp("ErrorPageID", 0) : 0;
                // Stays 0 unless the capture reports PENDING and an OrderStatePending setting is
                // configured; a non-zero value is later written as ManualOrderState.
                int lOrderStatePending = 0;
                // Stays empty in thread mode, so mHandleError adds no user-facing error there.
                string sErrUserMessage = string.Empty;

                // Fetched once and used unchanged as the Authorization header of the GET, PATCH
                // and capture requests, all three against the same PayPal account.
                string accessToken = PPPlusTools.gsGetAccessToken(this.oPortalInfo, false, sClientID, sSecret, bSandboxMode);
                WebResponse response;
                Stream stream;
                StreamReader streamReader;
                String responseFromServer;

                // Sandbox host by default; the live host replaces it when the Sandbox setting is
                // off.
                string sBaseURL = "https://api.sandbox.paypal.com";
                if (!bSandboxMode) sBaseURL = "https://api.paypal.com";
                // A configured URL (user preference BasePayPal_URL) stands for PayPal's host, as for the PLUS elements.
                string sConfiguredURL = User.gsGetUserPreference(this.oPortalInfo.oClientInfo, "BasePayPal_URL", false, false, "");
                // Trailing slashes are trimmed because "/v2/..." is appended directly; a
                // configured value ending in "/" would otherwise give a double slash before "v2".
                if (!string.IsNullOrEmpty(sConfiguredURL)) sBaseURL = sConfiguredURL.TrimEnd('/');
                // EscapeDataString keeps the order ID a single path segment; a null ID becomes
                // empty, so the URL then ends at "orders/".
                string sOrderURL = sBaseURL + "/v2/checkout/orders/" + Uri.EscapeDataString(this.sPayPalOrderID ?? string.Empty);

                // The real sales order is created from the cart before PayPal is asked anything.
                // From the GET onward, each failure path deletes it again so that no unpaid order
                // remains.
                int lSalesOrderID = SalesOrders.glCreateSalesOrder(this.oPortalInfo, true, (int)ECartType.Order);
                SalesOrder oOrder = new SalesOrder();
                // Loading is needed because the order number and OrderSumGross are read from the
                // loaded object below.
                if (!oOrder.gbLoad(this.oPortalInfo.oClientInfo, lSalesOrderID, false))
                {
                    // Only set when awaited, because only then is a page shown on which the
                    // message can appear.
                    if (this.bAwait) sErrUserMessage = "Aufgrund eines Fehlers kann die Zahlung leider nicht abgeschlossen werden. Es ist kein Geld abgebucht worden."; ;
                    mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "Execute Method - cannot load SalesOrderObject", null, lShoppingCartID);
                    mbSendErrorMail();
                    return;
                }

                // This number is written into the PayPal order as invoice_id by the PATCH below.
                string sOrderNr = oOrder.oMember.get_sProp("OrderNumber", "");

                // GET ORDER details vom PayPal Server abholen und gegen den gerade angelegten SalesOrder checken (außerdem knn danach ggf. noch die Order-Number als Invo-ID mitgegegen werden und unser COrder-Cart-Status muss auch noch auf bezahlt gesetzt werden
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(sOrderURL);
                // GET on the order returns its purchase units, from which the amount and
                // reference_id are read.
                request.Method = "GET";
                request.Accept = "application/json";
                request.Headers.Add("Authorization", accessToken);
                request.ContentType = "application/json";

                string sPayPalPaymentAmount = "";
                string sPayPalReferenceID = "";
                try
                {
                    // GetResponse throws on non-success HTTP status codes as well as on network
                    // failures, so a missing order, an expired token or a parse error all end in
                    // the catch below.
                    response = (HttpWebResponse)request.GetResponse();
                    stream = response.GetResponseStream();
                    streamReader = new StreamReader(stream);
                    responseFromServer = streamReader.ReadToEnd();
                    var data = JObject.Parse(responseFromServer);

                    // SelectToken returns null for a missing path and the string cast keeps that
                    // null, so the reference and amount checks that follow reject an order that
                    // lacks these fields.
                    sPayPalPaymentAmount = (string)data.SelectToken("purchase_units[0].amount.value");
                    sPayPalReferenceID = (string)data.SelectToken("purchase_units[0].reference_id");
                }
                catch (Exception ex)
                {
                    if (this.bAwait) sErrUserMessage = "Aufgrund eines Fehlers kann die Zahlung leider nicht abgeschlossen werden. Es ist kein Geld abgebucht worden."; ;
                    mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "Execute Method - Error on get the order. ", ex, lShoppingCartID);
                    mbSendErrorMail();
                    // When deleting fails, a second mHandleError with an empty user message only
                    // logs the order ID, so the order can be found and removed by hand.
                    if (!SalesOrderMethodsT.gbDeleteSalesOrder(this.oPortalInfo.oClientInfo, lSalesOrderID))
                        mHandleError(this.oPortalInfo, lErrorPageID, String.Empty, "bExecute() -> Get-Order failed and i cannot delete the SalesOrder -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    return;
                }

                // Pruefen, ob die PayPal-Order zu diesem Warenkorb gehört (reference_id wird beim Erzeugen der Order auf die Warenkorb-ID gesetzt)
                if (!string.Equals(sPayPalReferenceID, this.lShoppingCartID.ToString(), StringComparison.Ordinal))
                {
                    // The reference_id set by the bDraw script is the cart ID, and the comparison
                    // is ordinal on its decimal text, e.g. cart 1234 must match "1234" exactly. A
                    // mismatch means the PayPal order was made for another cart, so the new sales
                    // order is deleted and nothing is captured.
                    if (this.bAwait) sErrUserMessage = "Aufgrund eines Fehlers kann die Zahlung leider nicht abgeschlossen werden. Es ist kein Geld abgebucht worden.";
                    mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "bExecute() -> order.get reference_id != ShoppingCartID ! (" + sPayPalReferenceID + " != " + this.lShoppingCartID.ToString() + ") -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    if (!SalesOrderMethodsT.gbDeleteSalesOrder(this.oPortalInfo.oClientInfo, lSalesOrderID))
                        mHandleError(this.oPortalInfo, lErrorPageID, String.Empty, "bExecute() -> Get-Order failed and i cannot delete the SalesOrder -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    mbSendErrorMail();
                    return;
                }

                // Pruefen, ob die übergebene Summe der von Paypal bzw. unsere aktuell ermittelte OrderSumGross übereinstimmt
                if (String.IsNullOrWhiteSpace(sPayPalPaymentAmount) || Convert.ToDecimal(sPayPalPaymentAmount.Replace(".", ",")) != oOrder.oMember.get_cProp("OrderSumGross", 0))
                {
                    // The amount check sits above this line. An empty amount fails it. Otherwise
                    // "." is replaced by "," before Convert.ToDecimal, which parses with the
                    // current culture, so "49.90" becomes "49,90" and reads as 49.90 when the
                    // culture uses a decimal comma. Any difference from the new order's
                    // OrderSumGross means the cart changed since the button was drawn, and the
                    // buyer is asked to pay again.
                    if (this.bAwait) sErrUserMessage = "Die Artikel im Warenkorb haben sich zwischenzeitlich geändert. Es ist kein Geld abgebucht worden. Bitte durchlaufen Sie den Bezahlprozess erneut.";
                    mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "bExecute() -> order.get amount != OrderSumGross ! (" + sPayPalPaymentAmount + " != " + oOrder.oMember.get_sProp("OrderSumGross", "") + ") -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    if (!SalesOrderMethodsT.gbDeleteSalesOrder(this.oPortalInfo.oClientInfo, lSalesOrderID))
                        mHandleError(this.oPortalInfo, lErrorPageID, String.Empty, "bExecute() -> Patching-Order failed and i cannot delete the SalesOrder -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    mbSendErrorMail();
                    return;
                }

                // PATCH ORDER details vom PayPal Server abholen und gegen die OrderNumber als "Invoice-ID" patchen
                request = (HttpWebRequest)WebRequest.Create(sOrderURL);
                // PATCH on the same order URL; it must succeed before the capture, which follows
                // only when no exception is thrown here.
                request.Method = "PATCH";
                request.Accept = "application/json";
                request.Headers.Add("Authorization", accessToken);
                request.ContentType = "application/json";

                // JSON Patch with one add operation that targets the purchase unit whose
                // reference_id is this cart. For cart 1234 and order number A-1001 the path is
                // /purchase_units/@reference_id=='1234'/invoice_id and the value is A-1001.
                string sPatchJSON = "[ { \"op\": \"add\", \"path\": \"/purchase_units/@reference_id=='" + this.lShoppingCartID.ToString() + "'/invoice_id\", \"value\": \"" + sOrderNr + "\" } ]";

                // ContentLength has to be set before the request stream is opened and written.
                byte[] byteArray = Encoding.UTF8.GetBytes(sPatchJSON);
                request.ContentLength = byteArray.Length;

                stream = request.GetRequestStream();
                stream.Write(byteArray, 0, byteArray.Length);
                stream.Close();

                try
                {
                    // Only success matters here; the PATCH response body is not read.
                    response = request.GetResponse();
                }
                catch (Exception exPatch)
                {
                    // Nothing has been captured yet at this point, so the message can state that
                    // no money was taken.
                    if (this.bAwait) sErrUserMessage = "Auf Grund eines Fehlers kann die Zahlung leider nicht abgeschlossen werden. Es wurde kein Geld abgebucht.";
                    mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "Execute Method - Error on patching the order. ", exPatch, lShoppingCartID);
                    mbSendErrorMail();
                    if (!SalesOrderMethodsT.gbDeleteSalesOrder(this.oPortalInfo.oClientInfo, lSalesOrderID))
                        mHandleError(this.oPortalInfo, lErrorPageID, String.Empty, "bExecute() -> Patching-Order failed and i cannot delete the SalesOrder -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    return;
                }

                // CAPTURE ORDER! 	API: https://developer.paypal.com/docs/api/orders/v2/#orders_capture
                request = (HttpWebRequest)WebRequest.Create(sOrderURL + "/capture");
                // POST to /capture takes the approved payment; this is the first step that moves
                // money.
                request.Method = "POST";
                request.Accept = "application/json";
                request.Headers.Add("Authorization", accessToken);
                request.ContentType = "application/json";
                // The capture has no body; its length is sent (Mono's client leaves it out, and a
                // server may refuse a POST without it).
                request.ContentLength = 0;
                // Capture failed, so the order is deleted. When even that fails, a task is created
                // in addition to the log entry so that staff remove the order by hand.
                try
                {
                    response = request.GetResponse();
                }
                catch (Exception exCapture)
                {
                    if (this.bAwait) sErrUserMessage = "Auf Grund eines Fehlers kann die Zahlung leider nicht abgeschlossen werden. Es wurde kein Geld abgebucht.";
                    mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "Execute Method - Error on capture the order. ", exCapture, lShoppingCartID);
                    mbSendErrorMail();
                    if (!SalesOrderMethodsT.gbDeleteSalesOrder(this.oPortalInfo.oClientInfo, lSalesOrderID))
                    {
                        PPPlusTools.gbCreateTask(this.oPortalInfo, "Webshop: PayPal Express Fehler", sTaskSubjectError, lTaskUserError, lSalesOrderID, "PayPal Express: Eine Zahlung via PayPal-Express-Schnittstelle ist fehlgeschlagen, aber der bereits erzeugte Verkaufsbeleg konnte nicht wieder gelöscht werden!");
                        mHandleError(this.oPortalInfo, lErrorPageID, String.Empty, "bExecute() -> Capture-Order failed and i cannot delete the SalesOrder -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                    }
                    return;
                }

                // The capture response body holds the order status and the capture records read
                // below.
                stream = response.GetResponseStream();
                streamReader = new StreamReader(stream);

                responseFromServer = streamReader.ReadToEnd();
                streamReader.Close();
                stream.Close();
                response.Close();

                // Parsed outside the following try, so only the token reads below are guarded by
                // it.
                JObject oJSONResponse = JObject.Parse(responseFromServer);
                string sOrderStatus = String.Empty;
                string sCaptureID = String.Empty;
                string sCaptStatus = String.Empty;
                string sCaptAmmount = String.Empty;
                // Becomes true only when all four reads succeed; it controls the captured-amount
                // check further down.
                bool bJSONOk = false;
                try
                {
                    sOrderStatus = (string)oJSONResponse.SelectToken("status");
                    // The first capture of the first purchase unit is used, which matches the
                    // single purchase unit the button script creates.
                    sCaptureID = (string)oJSONResponse.SelectToken("purchase_units[0].payments.captures[0].id");
                    sCaptStatus = (string)oJSONResponse.SelectToken("purchase_units[0].payments.captures[0].status");
                    sCaptAmmount = (string)oJSONResponse.SelectToken("purchase_units[0].payments.captures[0].amount.value");
                    bJSONOk = true;
                }
                catch (Exception exCaptureVar)
                {
                    // Page ID 0 and no user message: the capture call itself succeeded, so
                    // processing goes on to the success steps and only a task asks for a manual
                    // check.
                    mHandleError(this.oPortalInfo, 0, String.Empty, "bExecute() -> handle parameters of Capture-Order failed --> lSalesOrderID= " + lSalesOrderID.ToString(), exCaptureVar, lShoppingCartID);
                    PPPlusTools.gbCreateTask(this.oPortalInfo, "Webshop: PayPal Zahlung ungeprüft", sTaskSubjectError, lTaskUserError, lSalesOrderID, "PayPal Express: Eine Zahlung via PayPal-Express-Schnittstelle wurde erfolgreich abgewickelt, aber die status-Parameter von PayPal konnte nicht überprüft werden. Manuelle Prüfung erforderlich!");
                }

                // DECLINED deletes the order and stops. PENDING may set a manual order state or
                // create a task. REFUNDED and any other status, such as COMPLETED or a partial
                // refund, continue with the success steps.
                switch (sCaptStatus.ToUpper())
                {
                    case "DECLINED":
                        // Abgelehnte Zahlung
                        if (this.bAwait) sErrUserMessage = "Leider wurde die Zahlung seitens PayPal verweigert. Es wurde kein Geld abgebucht!";
                        // The error mail follows this call; the order is deleted next because no
                        // money was taken.
                        mHandleError(this.oPortalInfo, lErrorPageID, sErrUserMessage, "Execute Method - purchase_units[0].payments.captures[0].status is DECLINED! ", null);
                        mbSendErrorMail();
                        if (!SalesOrderMethodsT.gbDeleteSalesOrder(this.oPortalInfo.oClientInfo, lSalesOrderID))
                        {
                            PPPlusTools.gbCreateTask(this.oPortalInfo, "Webshop: PayPal Express Fehler", sTaskSubjectError, lTaskUserError, lSalesOrderID, "PayPal Express: Eine Zahlung via PayPal-Express-Schnittstelle wurde seitens PayPal abgelehnt, aber der bereits erzeugte Verkaufsbeleg konnte nicht wieder gelöscht werden!");
                            mHandleError(this.oPortalInfo, lErrorPageID, String.Empty, "bExecute() -> payment was declined and i cannot delete the SalesOrder -> lSalesOrderID= " + lSalesOrderID.ToString(), null, lShoppingCartID);
                        }
                        return;
                    case "PENDING":
                        // verzögerter Zahlungseingang
                        lOrderStatePending = oProps.get_lProp("OrderStatePending", 0);
                        if (lOrderStatePending == 0)
                            PPPlusTools.gbCreateTask(this.oPortalInfo, "Webshop: PayPal Zahlung verzögert sich", sTaskSubjectSuccess, lTaskUserSuccess, lSalesOrderID, "PayPal Express: Eine Zahlung via PayPal-Express-Schnittstelle verzögert sich (pending). Es wurde kein manueller Belegstatus für diesen Fall angegeben. Bitte prüfen Sie den Zahlungseingang seitens PayPal manuell. PayPal-Transactions-ID: " + sCaptureID);
                        break;
                    case "REFUNDED":
                        break;
                    default:
                        // nur teilweise erstattet oder erfolgreicher Abschluss -> dann weiter

                        break;
                }

                // The captured amount is converted the same way as the GET amount, e.g. "49.90" to
                // 49.90. A mismatch does not stop processing, because money has already been
                // taken; it only raises a task and a log entry for a manual check.
                if (bJSONOk && Convert.ToDecimal(sCaptAmmount.Replace(".", ",")) != oOrder.oMember.get_cProp("OrderSumGross", 0))
                {
                    PPPlusTools.gbCreateTask(this.oPortalInfo, "Webshop: PayPal Express Fehler", sTaskSubjectError, lTaskUserError, lSalesOrderID, "PayPal Express: Die via PayPal Express Bezahlte Summe (" + DataTypeFunctions.gsFormatNumber(sCaptAmmount, 2) + ") stimmt nicht mit dem Brutto-Gesamtbetrag (" + oOrder.oMember.get_cProp("OrderSumGross", 0).gsFormatNumber(2) + " des Verkaufsbelegs überein! Manuelle Prüfung ist notwendig! PayPal-Transactions-ID: " + sCaptureID);
                    // Page ID 0 keeps the success redirect, and no user message is added.
                    mHandleError(this.oPortalInfo, 0, String.Empty, "bExecute() -> captured amount != OrderSumGross ! (" + sCaptAmmount + " != " + oOrder.oMember.get_sProp("OrderSumGross", "") + ") -> lSalesOrderID= " + lSalesOrderID.ToString(), null);
                }

                //alles in Ordnung - geld ist auf dem Konto!
                string sUpdateString = "PaymentRefInfo=" + sCaptureID.gs2Sql();
                // With capture ID X and pending state 7 the update reads PaymentRefInfo=<quoted
                // X>, ManualOrderState=7; without a pending state only PaymentRefInfo is set.
                if (lOrderStatePending > 0) sUpdateString += ", ManualOrderState=" + lOrderStatePending.ToString();
                // Must run before mSendMails, because both mails read PaymentRefInfo back from
                // tdSalesOrders for the $SOFORTTransaction$ placeholder.
                DataMethods2.glDBUpdate(this.oPortalInfo.oClientInfo, "tdSalesOrders", sUpdateString, "OrderID=" + lSalesOrderID.ToString());
                // The cart is done (as after a PLUS order): it keeps its order, the buyer's next product goes into a new cart.
                SalesOrders.gAfterOrderFinalSave(this.oPortalInfo, oOrder, lSalesOrderID, this.lShoppingCartID, (int)ECartType.Order);

                // Created after the order has been finished, so the task points to a completed
                // order.
                PPPlusTools.gbCreateTask(this.oPortalInfo, "Webshop: PayPal Zahlung erfolgreich", sTaskSubjectSuccess, lTaskUserSuccess, lSalesOrderID, "PayPal Express: Eine Zahlung via PayPal-Express-Schnittstelle wurde erfoglreich abgewickelt. PayPal-Transactions-ID: " + sCaptureID);

                // The shop ID is needed only for the archive document that mSendMails starts.
                int lShopID = ShopFunctions.glGetCurrentShopID(this.oPortalInfo);
                // Mails are sent last, after the order, the cart and the tasks are all complete,
                // so templates see the final order data.
                mSendMails(lShopID, lSalesOrderID);
            }

            /// <summary>
            /// Hier kommen wir mit einem SalesOrder an, für den aber sowohl Zahlungseingang als auch Bemerkung von PayPal bestätigt worden sind...
            /// </summary>
            /// <param name="lShopID"></param>
            /// <param name="lSalesOrderID"></param>
            private void mSendMails(int lShopID, int lSalesOrderID)
            {
                //PrintFormID für die Temporalate aus den Bestell-Mail-Documents bestimmen, sofern in der Shop.XML der Form ein PDF angefragt wird
                int lDocumentID = 0;
                // Comma-separated list of document IDs to attach. It starts empty and may receive
                // the order PDF and coupon documents; the same list is passed to the info mail and
                // to the buyer mail.
                string sDocumentID = "";
                int lPrintFormID = oProps.get_lProp("PrintFormID", 0);
                int lSmartReportID = oProps.get_lProp("SmartReportID", 0);
                // A PDF is made only when AttachPDF is on and an order exists.
                if (lSalesOrderID != 0 && oProps.get_bProp("AttachPDF", false))
                {
                    try
                    {
                        // A configured SmartReportID takes precedence over PrintFormID.
                        if (lSmartReportID > 0)
                        {
                            lDocumentID = ToolFunctions.glCreateOrderDocument(this.oPortalInfo.oClientInfo, lSalesOrderID, 0, ToolFunctions.wfEnumOrderType.Sales, true, string.Empty, string.Empty, string.Empty, true, string.Empty, lSmartReportID);
                        }
                        else
                        {
                            lDocumentID = ToolFunctions.glCreateOrderDocument(this.oPortalInfo.oClientInfo, lSalesOrderID, lPrintFormID, ToolFunctions.wfEnumOrderType.Sales, true, "", "", "", true);
                        }
                    }
                    catch (Exception)
                    {
                        //nothing -> just set default Value
                        lDocumentID = 0;
                    }

                    // A zero document ID, from failure or the catch above, leaves the attachment
                    // list empty.
                    if (lDocumentID != 0) sDocumentID = lDocumentID.ToString();
                }

                //Gutscheine finden und PDFs mit anhängen -> ist einfach wenn noch im Warenkorb, schwierig, falls da keine Bestellungen vorkommen, aber Gutscheine
                ShopFunctions.gAddSaleCouponDocuments(this.oPortalInfo, lShoppingCartID, ref sDocumentID);

                //Mail an infotext schicken, darf aber erst nachdem der Beleg und alles abgeschlossen ist im Erfolgsfall! 
                mbSendInfoMail(this.oPortalInfo, lSalesOrderID, sDocumentID);

                //und finally: die endgültige Mail mit dem generierten Beleg an den Käufer schicken!
                mbSendMail(false, lSalesOrderID, sDocumentID);

                //pdf archivieren 
                SalesOrders.gbCreateSalesOrderArchiveDocumentAsync(this.oPortalInfo.oClientInfo, lShopID, lSalesOrderID, lPrintFormID, lSmartReportID);

            }

            /// <summary>
            /// When awaited, the buyer sees the error page and message, so no mail is sent and true
            /// is returned. On the background thread the error mail template and page are mailed
            /// instead, with no order ID and no attachments.
            /// </summary>
            private bool mbSendErrorMail()
            {
                if (this.bAwait)
                    return true;
                else
                    return mbSendMail(true, 0, string.Empty);
            }

            //Mail an den User schicken - Mailtexte sollten fest in SysLanguage (oder temporärer Sprach-Var.) drin stehen, ggf. gibt es noch Platzhalter.....
            private bool mbSendMail(bool bError, int lSalesOrderID, string sDocumentID)
            {
                // Builds the buyer mail in two parts: the HTML of an optional portal page,
                // followed by the text of an optional mail template with its placeholders
                // replaced. It then adds the template's recipients, sender and documents and
                // stores the mail through MailTools.gbSaveMail. With bError the error template and
                // page settings are used in place of the success ones.
                FastString oHTML = new FastString();
                string sSubject = "";
                string sFrom = "";
                EMailAddress oEMailAddress = new EMailAddress();
                ClientInfo oClientInfo = oPortalInfo.oClientInfo;
                int lCustomerID = 0;

                // For a real order, recipient and customer come from the order row; the last
                // argument of glGetDBValue is the default value, so ContactID falls back to the
                // logged-in contact.
                if (lSalesOrderID > 0)
                {
                    oEMailAddress.lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" + lSalesOrderID.ToString(), 0);
                    oEMailAddress.lContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdSalesOrders", "OrderID=" + lSalesOrderID.ToString(), this.oPortalInfo.oLogInInfo.lContactID);
                    lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lSalesOrderID.ToString(), 0);
                }
                else
                {
                    // The error mail has no order, so the logged-in user's address, contact and
                    // customer are used.
                    oEMailAddress.lAddressID = oPortalInfo.oLogInInfo.lAddressID;
                    oEMailAddress.lContactID = oPortalInfo.oLogInInfo.lContactID;
                    lCustomerID = oPortalInfo.oLogInInfo.lCustomerID;
                }

                string sTo = "";
                string sCC = "";
                string sBCC = "";
                // sAddress, read when sTo is built below, is available only after these calls.
                oEMailAddress.SetEMail(oClientInfo);
                oEMailAddress.SetEMailAlias(oClientInfo);

                int lMailTemplateID = 0;
                int lPageID = 0;
                // Picks the template and page settings according to the kind of mail; either of
                // them may be 0, in which case that part is skipped.
                if (!bError)
                {
                    lMailTemplateID = oProps.get_lProp("MailTemplate", 0);
                    lPageID = oProps.get_lProp("MailPageID", 0);
                }
                else
                {
                    lMailTemplateID = oProps.get_lProp("ErrorMailTemplate", 0);
                    lPageID = oProps.get_lProp("ErrorMailPageID", 0);
                }

                // Seiteninhalt für die Mail erzeugen
                if (lPageID != 0)
                {
                    // The page is rendered in external mode with a temporary document type, which
                    // is restored afterwards so that the rest of the request keeps its own type.
                    WPPage oPage;
                    string sDocType = this.oPortalInfo.sDocType;

                    // Changed on the shared PortalInfo, so it must be reset after bDrawPage, as
                    // happens just below.
                    this.oPortalInfo.sDocType = "4t";
                    oPage = new WPPage();
                    oPage.bInit(oPortalInfo, lPageID);
                    oPage.bExternalMode = true;

                    oPage.bDrawPage(oHTML);

                    this.oPortalInfo.sDocType = sDocType;
                }

                // The primary recipient comes first; template recipients are appended later,
                // separated by ";".
                sTo = oEMailAddress.sAddress.Replace(";", ",");
                if (lMailTemplateID != 0)
                {
                    // Returns the body and fills sSubject through ref; sDocumentID is passed by
                    // ref as well, so the template call can change the attachment list.
                    string sBody = MailTools.gsGetTemplateText(oClientInfo, lMailTemplateID, oEMailAddress, ref sSubject, ref sDocumentID);

                    // Order placeholders in body and subject. $SOFORTTransaction$ gets
                    // PaymentRefInfo, which now holds the PayPal capture ID. Net is gross minus
                    // tax, e.g. 119.00 - 19.00 gives 100.00.
                    Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderNumber,Matchcode,CustomerID,AddressID,OrderSumGross,TaxSum,CurrUnit,PaymentRefInfo", "tdSalesOrders", "OrderID=" + lSalesOrderID.ToString());
                    if (!oRs.EOF)
                    {
                        sBody = StringFunctions.Replace(sBody, "$OrderNumber$", oRs["OrderNumber"].sValue, true);
                        sBody = StringFunctions.Replace(sBody, "$Matchcode$", oRs["Matchcode"].sValue, true);
                        sBody = StringFunctions.Replace(sBody, "$SOFORTTransaction$", oRs["PaymentRefInfo"].sValue, true);
                        sBody = StringFunctions.Replace(sBody, "$CurrUnit$", oRs["CurrUnit"].sValue, true);
                        sBody = StringFunctions.Replace(sBody, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue, 2), true);
                        sBody = StringFunctions.Replace(sBody, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue - oRs["TaxSum"].cValue, 2), true);

                        sSubject = StringFunctions.Replace(sSubject, "$OrderNumber$", oRs["OrderNumber"].sValue, true);
                        sSubject = StringFunctions.Replace(sSubject, "$Matchcode$", oRs["Matchcode"].sValue, true);
                        sSubject = StringFunctions.Replace(sSubject, "$CurrUnit$", oRs["CurrUnit"].sValue, true);
                        sSubject = StringFunctions.Replace(sSubject, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue, 2), true);
                        sSubject = StringFunctions.Replace(sSubject, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue - oRs["TaxSum"].cValue, 2), true);
                    }

                    // Shipment and payment descriptions are joined in from the cart's conditions;
                    // with no cart row both placeholders are cleared.
                    FastRecordset rsCondition = DataMethods.gfrsGetFastRecordset(oClientInfo, "S.ShipmentCondDesc,P.ConditionDesc", "tdWPShoppingCarts SC LEFT JOIN tdShipmentConditions S ON S.ShipmentCondName = SC.ShipmentCondition LEFT JOIN tdPaymentConditions P ON P.ConditionID = SC.PaymentCondition", "SC.ShoppingCartID=" + lShoppingCartID);
                    if (!rsCondition.EOF)
                    {
                        sBody = sBody.Replace("$ShipmentConditionDesc$", rsCondition[0].sValue);
                        sBody = sBody.Replace("$PaymentConditionDesc$", rsCondition[1].sValue);
                    }
                    else
                    {
                        sBody = sBody.Replace("$ShipmentConditionDesc$", string.Empty);
                        sBody = sBody.Replace("$PaymentConditionDesc$", string.Empty);
                    }

                    // Address placeholders are filled from the recipient address, or removed when
                    // no address row exists, so no raw placeholder text reaches the buyer.
                    FastRecordset rows = DataMethods.gfrsGetFastRecordset(oClientInfo, "Matchcode, Name1, Name2, PhoneNr, MobilePhone, EMail", "tdAddresses", "AddressID=" + oEMailAddress.lAddressID);
                    if (rows.EOF)
                    {
                        sBody = sBody.Replace("$AddressMatchcode$", string.Empty);
                        sBody = sBody.Replace("$AddressName1$", string.Empty);
                        sBody = sBody.Replace("$AddressName2$", string.Empty);
                        sBody = sBody.Replace("$AddressMobilePhone$", string.Empty);
                        sBody = sBody.Replace("$AddressPhoneNr$", string.Empty);
                        sBody = sBody.Replace("$AddressEMail$", string.Empty);
                    }
                    else
                    {
                        sBody = sBody.Replace("$AddressMatchcode$", rows[0].sValue);
                        sBody = sBody.Replace("$AddressName1$", rows[1].sValue);
                        sBody = sBody.Replace("$AddressName2$", rows[2].sValue);
                        sBody = sBody.Replace("$AddressPhoneNr$", rows[3].sValue);
                        sBody = sBody.Replace("$AddressMobilePhone$", rows[4].sValue);
                        sBody = sBody.Replace("$AddressEMail$", rows[5].sValue);
                    }


                    // Contact placeholders work the same way, based on the contact chosen for the
                    // recipient.
                    rows = DataMethods.gfrsGetFastRecordset(oClientInfo, "matchcode, firstname, lastname, phonenr, mobilephone, email", "tdcontacts", "contactID=" + oEMailAddress.lContactID);
                    if (rows.EOF)
                    {
                        sBody = sBody.Replace("$ContactMatchcode$", string.Empty);
                        sBody = sBody.Replace("$ContactFirstName$", string.Empty);
                        sBody = sBody.Replace("$ContactLastName$", string.Empty);
                        sBody = sBody.Replace("$ContactPhoneNr$", string.Empty);
                        sBody = sBody.Replace("$ContactEMail$", string.Empty);
                    }
                    else
                    {
                        sBody = sBody.Replace("$ContactMatchcode$", rows[0].sValue);
                        sBody = sBody.Replace("$ContactFirstName$", rows[1].sValue);
                        sBody = sBody.Replace("$ContactLastName$", rows[2].sValue);
                        sBody = sBody.Replace("$ContactPhoneNr$", rows[3].sValue);
                        sBody = sBody.Replace("$ContactMobilePhoner$", rows[4].sValue);
                        sBody = sBody.Replace("$ContactEMail$", rows[5].sValue);
                    }

                    // Looked up through the customer ID taken from the order or the login.
                    sBody = sBody.Replace("$CustomerNumber$", DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID.ToString()));

                    // Only removed here; in the info mail the same marker also suppresses the
                    // order summary block.
                    if (StringFunctions.InStr(-1, sBody, "$NoOrderValues$", false) != 0)
                        sBody = StringFunctions.Replace(sBody, "$NoOrderValues$", "", false);

                    // Built only when the template uses the placeholder. Headers are translated
                    // and every cell is XML-encoded, and rows follow PosIndex. The last column
                    // adds PriceS and DiscountS, e.g. 90.00 + 10.00 shows 100.00.
                    if (StringFunctions.InStr(-1, sBody, "$OrderPositions$", false) != 0)
                    {
                        FastString oPositionsHTML = new FastString();

                        oPositionsHTML.bAppend("<table>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<tr>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Pos")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Artikelnr.")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Bezeichnung")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Menge")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "ME")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "E-Preis")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "G-Preis")) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("</tr>" + StringFunctions.vbCrLf());

                        Recordset oRsPositions = DataMethods.grsGetDBRecordset(oClientInfo, "PosNumber,ProductNumber,Name1,Quantity,Unit,Price,PriceS,DiscountS", "tdSalesOrderPos", "OrderID=" + lSalesOrderID.ToString(), "", "PosIndex");

                        while (!oRsPositions.EOF)
                        {
                            oPositionsHTML.bAppend("<tr>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsPositions.get_Fields("PosNumber").sValue) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsPositions.get_Fields("ProductNumber").sValue) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsPositions.get_Fields("Name1").sValue) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsPositions.get_Fields("Quantity").sValue) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsPositions.get_Fields("Unit").sValue) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRsPositions.get_Fields("Price").cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRsPositions.get_Fields("PriceS").cValue + oRsPositions.get_Fields("DiscountS").cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                            oPositionsHTML.bAppend("</tr>" + StringFunctions.vbCrLf());
                            oRsPositions.MoveNext();
                        }

                        oPositionsHTML.bAppend("</table>");

                        sBody = StringFunctions.Replace(sBody, "$OrderPositions$", oPositionsHTML.sString, false);
                    }

                    // The cart's DescText is read by lShoppingCartID, which is still set because
                    // the cart keeps its ID after the order is created.
                    if (StringFunctions.InStr(-1, sBody, "$AdditionalText$", false) != 0)
                    {
                        string sDescText = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "DescText", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString());
                        sBody = StringFunctions.Replace(sBody, "$AdditionalText$", sDescText, false);
                    }

                    // Everything the mail is built from goes into a parameter object for the
                    // WebPortal "CreateOrderMail" before-event; subject, recipients and body are
                    // read back afterwards, so event handlers can change them.
                    DynamicObject oEmailParameters = new DynamicObject();
                    oEmailParameters.set_Prop("AddressID", oEMailAddress.lAddressID);
                    oEmailParameters.set_Prop("ContactID", oEMailAddress.lContactID);
                    oEmailParameters.set_Prop("MailTemplateID", lMailTemplateID);
                    oEmailParameters.set_Prop("MailBody", sBody);
                    oEmailParameters.set_Prop("MailSubject", sSubject);
                    oEmailParameters.set_Prop("PortalInfo", oPortalInfo);
                    oEmailParameters.set_Prop("TO", sTo);
                    oEmailParameters.set_Prop("CC", sCC);
                    oEmailParameters.set_Prop("BCC", sBCC);
                    oEmailParameters.set_Prop("OrderID", lSalesOrderID);

                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "CreateOrderMail", "", oEmailParameters);
                    sSubject = oEmailParameters.get_sProp("MailSubject", "");
                    sTo = oEmailParameters.get_sProp("TO", "");
                    sCC = oEmailParameters.get_sProp("CC", "");
                    sBCC = oEmailParameters.get_sProp("BCC", "");

                    // The template body comes after any rendered page HTML already in oHTML.
                    oHTML.bAppend(oEmailParameters.get_sProp("MailBody", ""));

                }

                // Template recipients are added to the ones set above, each list joined with ";",
                // e.g. X plus template entries Y and Z gives X;Y;Z.
                Collection oTo = new Collection();
                Collection oCC = new Collection();
                Collection oBCC = new Collection();


                if (lMailTemplateID != 0)
                {
                    MailTools.gbGetTemplateAdresses(oClientInfo, lMailTemplateID, ref oTo, ref oCC, ref oBCC);

                    foreach (EMailAddress oAddress in oTo)
                    {
                        if (!string.IsNullOrEmpty(sTo)) sTo += ";";
                        sTo += oAddress.sAddress;
                    }
                    MailTools.gbGetTemplateAdresses(oClientInfo, lMailTemplateID, ref oTo, ref oCC, ref oBCC);
                    foreach (EMailAddress oAddress in oCC)
                    {
                        if (!string.IsNullOrEmpty(sCC)) sCC += ";";
                        sCC += oAddress.sAddress;
                    }
                    MailTools.gbGetTemplateAdresses(oClientInfo, lMailTemplateID, ref oTo, ref oCC, ref oBCC);
                    foreach (EMailAddress oAddress in oBCC)
                    {
                        if (!string.IsNullOrEmpty(sBCC)) sBCC += ";";
                        sBCC += oAddress.sAddress;
                    }

                    // The template sender is used only when a template is set; otherwise sFrom
                    // stays empty.
                    sFrom = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + lMailTemplateID);
                }



                // A fixed sender is used when neither template nor caller supplied one.
                if (string.IsNullOrEmpty(sFrom)) sFrom = "info@webshop.example";

                //Dokumente der Mailvorlage in der passenden Sprache anhängen
                if (lMailTemplateID != 0)
                {
                    // Template documents referenced with TypeID 24 are attached when their
                    // ShowLanguage matches the portal language or is empty, so language-neutral
                    // documents always go along.
                    string sLanguage = oPortalInfo.sLanguage;
                    string sTemplateDocumentIDs = "";
                    Recordset oRsDocuments = DataMethods.grsGetDBRecordset(oClientInfo, "tdDocumentReferences.DocumentID,ShowLanguage", "tdDocumentReferences inner join tdDocuments on tdDocumentReferences.DocumentID = tdDocuments.DocumentID", "TypeID=24 and ReferenceID=" + lMailTemplateID.ToString());
                    while (!oRsDocuments.EOF)
                    {
                        if (sLanguage == oRsDocuments["ShowLanguage"].sValue || string.IsNullOrEmpty(oRsDocuments["ShowLanguage"].sValue))
                        {
                            if (!string.IsNullOrEmpty(sTemplateDocumentIDs)) sTemplateDocumentIDs += ",";
                            sTemplateDocumentIDs += oRsDocuments["DocumentID"].sValue;
                        }
                        oRsDocuments.MoveNext();
                    }
                    if (!string.IsNullOrEmpty(sTemplateDocumentIDs)) sDocumentID = sDocumentID + "," + sTemplateDocumentIDs;
                }

                int lMailID = 0;
                int lMailUserID = 0;
                string sContactDesc = "";
                string sContactType = "";
                string sContactResult = "";
                string sContactTopic = "";

                // Contact record fields are taken from the template only when its CreateContact
                // flag is set; otherwise empty strings go to gbSaveMail.
                Recordset oRs2 = DataMethods.grsGetDBRecordset(oClientInfo, "CreateContact,ContactDesc,ContactResult,ContactTopic,ContactType", "tdMailTemplates", "MailTemplateID=" + lMailTemplateID.ToString());
                if (!oRs2.EOF)
                {
                    if (oRs2.get_Fields("CreateContact").bValue)
                    {
                        sContactDesc = oRs2.get_Fields("ContactDesc").sValue;
                        sContactType = oRs2.get_Fields("ContactType").sValue;
                        sContactResult = oRs2.get_Fields("ContactResult").sValue;
                        sContactTopic = oRs2.get_Fields("ContactTopic").sValue;
                    }
                }


                // The return value of gbSaveMail becomes this method's result; the mail and user
                // IDs returned through ref are not used here.
                bool bReturn = MailTools.gbSaveMail(oClientInfo, ref lMailID, ref lMailUserID, sFrom, sTo, sCC, sBCC, sSubject, oHTML.sString, 0, true, sContactDesc, sContactType, sContactTopic, sContactResult, sDocumentID);

                return bReturn;
            }

            /// <summary>
            /// Builds the internal notification from the MailTemplateInfo template. The body gets
            /// order, address, contact, customer and shipping-address placeholders, plus a summary
            /// block unless the template contains $NoOrderValues$. Recipients come from
            /// MailTemplateInfoTo plus the template's lists.
            /// </summary>
            private bool mbSendInfoMail(PortalInfo oPortalInfo, int lOrderID, string sDocumentID)
            {
                FastString oHTML = new FastString();
                string sSubject = "";
                string sFrom = "";
                ClientInfo oClientInfo = oPortalInfo.oClientInfo;

                string sPaymentRefString = string.Empty;
                string sOrderNr = "";
                string sMatchcode = "";
                int lCustomerID = 0;
                int lAddressID = 0;
                int lContactID = 0;
                string sMemoText = "";
                string sCurrUnit = "";
                decimal cOrderSumGross = 0;
                decimal cOrderSumNet = 0;
                // Read once from tdSalesOrders; without a row all values keep their empty or zero
                // defaults and the placeholders are filled with those.
                Recordset oRs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderNumber,Matchcode,CustomerID,AddressID,ContactID,OrderSumGross,TaxSum,CurrUnit,MemoText,PaymentRefInfo", "tdSalesOrders", "OrderID=" + lOrderID.ToString());
                if (!oRs.EOF)
                {
                    sOrderNr = oRs.get_Fields("OrderNumber").sValue;
                    sMatchcode = oRs.get_Fields("Matchcode").sValue;
                    lCustomerID = oRs.get_Fields("CustomerID").lValue;
                    lAddressID = oRs.get_Fields("AddressID").lValue;
                    lContactID = oRs.get_Fields("ContactID").lValue;
                    sMemoText = oRs.get_Fields("MemoText").sValue;
                    sPaymentRefString = oRs.get_Fields("PaymentRefInfo").sValue;
                    sCurrUnit = oRs.get_Fields("CurrUnit").sValue;
                    cOrderSumGross = oRs.get_Fields("OrderSumGross").cValue;
                    // Net is derived as gross minus TaxSum, e.g. 119.00 - 19.00 = 100.00.
                    cOrderSumNet = cOrderSumGross - oRs.get_Fields("TaxSum").cValue;
                }

                // A null address is passed because this mail goes to staff, not to the buyer.
                string sBody = MailTools.gsGetTemplateText(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), null, ref sSubject, ref sDocumentID);

                // Same positions table as in the buyer mail, ordered by PosIndex, with the last
                // column PriceS + DiscountS.
                if (StringFunctions.InStr(-1, sBody, "$OrderPositions$", false) != 0)
                {
                    FastString oPositionsHTML = new FastString();

                    oPositionsHTML.bAppend("<table>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<tr>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Pos")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Artikelnr.")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Bezeichnung")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Menge")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "ME")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "E-Preis")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "G-Preis")) + "</td>" + StringFunctions.vbCrLf());
                    oPositionsHTML.bAppend("</tr>" + StringFunctions.vbCrLf());

                    oRs = DataMethods.grsGetDBRecordset(oClientInfo, "PosNumber,ProductNumber,Name1,Quantity,Unit,Price,PriceS,DiscountS", "tdSalesOrderPos", "OrderID=" + lOrderID.ToString(), "", "PosIndex");

                    while (!oRs.EOF)
                    {
                        oPositionsHTML.bAppend("<tr>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs.get_Fields("PosNumber").sValue) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs.get_Fields("ProductNumber").sValue) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs.get_Fields("Name1").sValue) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs.get_Fields("Quantity").sValue) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs.get_Fields("Unit").sValue) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRs.get_Fields("Price").cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRs.get_Fields("PriceS").cValue + oRs.get_Fields("DiscountS").cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                        oPositionsHTML.bAppend("</tr>" + StringFunctions.vbCrLf());
                        oRs.MoveNext();
                    }

                    oPositionsHTML.bAppend("</table>");

                    sBody = StringFunctions.Replace(sBody, "$OrderPositions$", oPositionsHTML.sString, false);
                }

                // $MemoText$ is filled only in this mail; $SOFORTTransaction$ again carries the
                // stored capture ID.
                sBody = StringFunctions.Replace(sBody, "$OrderNumber$", sOrderNr, true);
                sBody = StringFunctions.Replace(sBody, "$Matchcode$", sMatchcode, true);
                sBody = StringFunctions.Replace(sBody, "$MemoText$", sMemoText, true);
                sBody = StringFunctions.Replace(sBody, "$SOFORTTransaction$", sPaymentRefString, true);
                sBody = StringFunctions.Replace(sBody, "$CurrUnit$", sCurrUnit, true);
                sBody = StringFunctions.Replace(sBody, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(cOrderSumGross, 2), true);
                sBody = StringFunctions.Replace(sBody, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(cOrderSumNet, 2), true);


                // Address placeholders use the order's address; when no row is found they are
                // removed.
                FastRecordset rows = DataMethods.gfrsGetFastRecordset(oClientInfo, "Matchcode, Name1, Name2, PhoneNr, MobilePhone, EMail", "tdAddresses", "AddressID=" + lAddressID.ToString());
                if (rows.EOF)
                {
                    sBody = sBody.Replace("$AddressMatchcode$", string.Empty);
                    sBody = sBody.Replace("$AddressName1$", string.Empty);
                    sBody = sBody.Replace("$AddressName2$", string.Empty);
                    sBody = sBody.Replace("$AddressMobilePhone$", string.Empty);
                    sBody = sBody.Replace("$AddressPhoneNr$", string.Empty);
                    sBody = sBody.Replace("$AddressEMail$", string.Empty);
                }
                else
                {
                    sBody = sBody.Replace("$AddressMatchcode$", rows[0].sValue);
                    sBody = sBody.Replace("$AddressName1$", rows[1].sValue);
                    sBody = sBody.Replace("$AddressName2$", rows[2].sValue);
                    sBody = sBody.Replace("$AddressPhoneNr$", rows[3].sValue);
                    sBody = sBody.Replace("$AddressMobilePhone$", rows[4].sValue);
                    sBody = sBody.Replace("$AddressEMail$", rows[5].sValue);
                }


                // Contact placeholders use the order's contact in the same way.
                rows = DataMethods.gfrsGetFastRecordset(oClientInfo, "matchcode, firstname, lastname, phonenr, mobilephone, email", "tdcontacts", "contactid=" + lContactID.ToString());
                if (rows.EOF)
                {
                    sBody = sBody.Replace("$ContactMatchcode$", string.Empty);
                    sBody = sBody.Replace("$ContactFirstName$", string.Empty);
                    sBody = sBody.Replace("$ContactLastName$", string.Empty);
                    sBody = sBody.Replace("$ContactPhoneNr$", string.Empty);
                    sBody = sBody.Replace("$ContactEMail$", string.Empty);
                }
                else
                {
                    sBody = sBody.Replace("$ContactMatchcode$", rows[0].sValue);
                    sBody = sBody.Replace("$ContactFirstName$", rows[1].sValue);
                    sBody = sBody.Replace("$ContactLastName$", rows[2].sValue);
                    sBody = sBody.Replace("$ContactPhoneNr$", rows[3].sValue);
                    sBody = sBody.Replace("$ContactMobilePhoner$", rows[4].sValue);
                    sBody = sBody.Replace("$ContactEMail$", rows[5].sValue);
                }

                sBody = sBody.Replace("$CustomerNumber$", DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID.ToString()));

                // The subject gets the order values only; address and contact placeholders are
                // replaced in the body alone.
                sSubject = StringFunctions.Replace(sSubject, "$OrderNumber$", sOrderNr, true);
                sSubject = StringFunctions.Replace(sSubject, "$Matchcode$", sMatchcode, true);
                sSubject = StringFunctions.Replace(sSubject, "$CurrUnit$", sCurrUnit, true);
                sSubject = StringFunctions.Replace(sSubject, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(cOrderSumGross, 2), true);
                sSubject = StringFunctions.Replace(sSubject, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(cOrderSumNet, 2), true);

                if (StringFunctions.InStr(-1, sBody, "$AdditionalText$", false) != 0)
                {
                    string sDescText = DataMethods.gsGetDBValue(oPortalInfo.oClientInfo, "DescText", "tdWPShoppingCarts", "ShoppingCartID=" + lShoppingCartID.ToString());
                    sBody = StringFunctions.Replace(sBody, "$AdditionalText$", sDescText, false);
                }

                // Shipping-address fields are loaded from the first tdSalesOrderAddresses row of
                // the order; without a row the object stays empty and each placeholder becomes "".
                DynamicObject oAddressDesc = new DynamicObject();

                string[] sAddressDescFields = new string[] { "SAName1", "SAName2", "SAStreet", "SAStreet2", "SACity", "SACountry", "SAPostalCode" };
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderAddresses", "OrderID=" + lOrderID.ToString());
                if(!oRs.EOF)
                    DynamicObjectTools.gbInit(oAddressDesc, oRs);
                // UBound is the highest index, so the inclusive loop covers all seven field names,
                // replacing them in both body and subject.
                for (int iCount = 0; iCount <= BasicFunctions.UBound(sAddressDescFields); iCount++)
                {
                    sBody = StringFunctions.Replace(sBody, "$" + sAddressDescFields[iCount] + "$", oAddressDesc.get_sProp(sAddressDescFields[iCount], ""), true);
                    sSubject = StringFunctions.Replace(sSubject, "$" + sAddressDescFields[iCount] + "$", oAddressDesc.get_sProp(sAddressDescFields[iCount], ""), true);
                }

                // The marker is removed and the body sent as it is; without it, a translated
                // summary with order number, customer and net and gross amounts with currency is
                // appended.
                if (StringFunctions.InStr(-1, sBody, "$NoOrderValues$", false) != 0)
                {
                    sBody = StringFunctions.Replace(sBody, "$NoOrderValues$", "", false);
                    
                    oHTML.bAppend(sBody);                    
                }
                else
                {                    
                    oHTML.bAppend(sBody);
                    oHTML.bAppend("<br><br>");

                    oHTML.bAppend(Dictionary.gsTranslate(oClientInfo, "Belegnummer") + ": " + sOrderNr + "<br>");
                    oHTML.bAppend(Dictionary.gsTranslate(oClientInfo, "Kunde") + ": " + sMatchcode + "<br>");
                    oHTML.bAppend(Dictionary.gsTranslate(oClientInfo, "Betrag (netto)") + ": " + DataTypeFunctions.gsFormatNumber(cOrderSumNet, 2) + " " + sCurrUnit + "<br>");
                    oHTML.bAppend(Dictionary.gsTranslate(oClientInfo, "Betrag (brutto)") + ": " + DataTypeFunctions.gsFormatNumber(cOrderSumGross, 2) + " " + sCurrUnit + "<br>");
                    oHTML.bAppend("<br><br>");
                }


                // The configured MailTemplateInfoTo recipient comes first; template recipients
                // follow, separated by ";".
                string sTo = oProps.get_sProp("MailTemplateInfoTo", "");
                string sCC = "";
                string sBCC = "";

                Collection oTo = new Collection();
                Collection oCC = new Collection();
                Collection oBCC = new Collection();

                MailTools.gbGetTemplateAdresses(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), ref oTo, ref oCC, ref oBCC);

                foreach (EMailAddress oAddress in oTo)
                {
                    if (!string.IsNullOrEmpty(sTo)) sTo += ";";
                    sTo += oAddress.sAddress;
                }
                MailTools.gbGetTemplateAdresses(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), ref oTo, ref oCC, ref oBCC);
                foreach (EMailAddress oAddress in oCC)
                {
                    if (!string.IsNullOrEmpty(sCC)) sCC += ";";
                    sCC += oAddress.sAddress;
                }
                MailTools.gbGetTemplateAdresses(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), ref oTo, ref oCC, ref oBCC);
                foreach (EMailAddress oAddress in oBCC)
                {
                    if (!string.IsNullOrEmpty(sBCC)) sBCC += ";";
                    sBCC += oAddress.sAddress;
                }

                // The sender falls back in three steps: the template sender, then the e-mail of
                // the order's address, then a fixed address.
                sFrom = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + oProps.get_lProp("MailTemplateInfo", 0).ToString());
                if (string.IsNullOrEmpty(sFrom)) sFrom = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID=" + lAddressID.ToString());

                if (string.IsNullOrEmpty(sFrom)) sFrom = "info@webshop.example";

                int lMailID = 0;
                int lMailUserID = 0;
                // Unlike the buyer mail, no contact record fields are passed.
                bool bReturn = MailTools.gbSaveMail(oClientInfo, ref lMailID, ref lMailUserID, sFrom, sTo, sCC, sBCC, sSubject, oHTML.sString, 0, true, "", "", "", "", sDocumentID);

                return bReturn;
            }


            #endregion

        }

        #endregion "internal Classes"

        #region "Methods"

        /// <summary>
        /// Returns false only when the settings cannot be read. Every other early exit returns true
        /// with nothing or only an edit-mode hint written, so the page still renders. With a cart,
        /// complete settings and a temporary order that was created and deleted, it writes the
        /// container div, the SDK script and the button script.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            int lShoppingCartID = 0, lSuccessPageID = 0, lErrorPageID = 0, lSalesOrderID = 0;
            string sClientID = "", sSecret = "", sClass = "";
            SalesOrder oOrder = null;

            // Fills oProps; every setting read below depends on it.
            if (!bReadProps()) return false;

            sClientID = oProps.get_sProp("ClientID", "");
            sSecret = oProps.get_sProp("Secret", "");
            // The CSS class comes from WPFormatContainerExt, with ClassContainer as the fallback.
            sClass = oProps.get_sProp("WPFormatContainerExt", "");
            if (string.IsNullOrEmpty(sClass)) sClass = oProps.get_sProp("ClassContainer", "");
            lSuccessPageID = oProps.get_lProp("SuccessPageID", 0);
            lErrorPageID = oProps.get_lProp("ErrorPageID", 0);

            // Without a current cart there is nothing to pay, so nothing is written.
            lShoppingCartID = WebPortal.Shop.ShoppingCartFunctions.glGetCurrentShoppingCart(moPortalInfo, (int)ECartType.Cart);
            if (lShoppingCartID == 0) return true;

            //erst einmal checken ob die notwendigen Daten übergegebn wurden
            if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sClientID) || dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sSecret))
            {
                // The hint appears only in edit mode; visitors get no button and no message.
                if (moPortalInfo.bInEditMode) osHTML.bAppend("{ PayPal Express: Bitte tragen Sie eine Client-ID soweit ein Client-Secret in die Einstellungen des Elements ein");
                return true;
            }
            // Both pages are required: the onApprove link points to the success page, and awaited
            // failures redirect to the error page.
            if (lSuccessPageID == 0 || lErrorPageID == 0)
            {
                if (moPortalInfo.bInEditMode) osHTML.bAppend("{ PayPal Express: Bitte tragen Sie eine Erfolgs- und eine Fehlerseite in die Einstellungen des Elements ein");
                return true;
            }

            // The temporary order computes the gross sum and currency by the same order logic that
            // gProcessExecute later uses, so that the amount check there can match.
            bool bOk = mbGetTempSalesOrder(moPortalInfo, out oOrder, out lSalesOrderID);
            if (!bOk) return true;

            string sOrderCurrency = oOrder.oMember.get_sProp("CurrUnit", "");
            decimal cAmount = oOrder.oMember.get_cProp("OrderSumGross", 0);
            // This string becomes the button's amount value; gProcessExecute later compares
            // PayPal's copy of it with the real order's OrderSumGross.
            string sAmount = PPPlusTools.gsGetCurrency(cAmount);

            //So, jetzt sollte der Temporäre SalesOrder ja zur Bezahlung fertig sein! Wir löschen ihn doch wirder! da hier kein Zugriff möglich sein wird (einfach minimalsten table-Rechte ist nicht möglich bzw. ohne schemas etwas kompiziert....)
            if (!SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lSalesOrderID))
            {
                PayPalExpressProcessor.mHandleError(moPortalInfo, 0, sERR_MSG_DEFAULT, "bDraw() ->  Cannot delete temp SalesOrder! SalesOrderMethodsT.gbDeleteSalesOrder(oPortalInfo.oClientInfo, lTempOrderID)");
                return true;
            }

            // The element name is the div's id and the target that the button script renders into.
            osHTML.bAppend("<div id=\"" + this.sElementName + "\"" + (!string.IsNullOrEmpty(sClass) ? " class=\"" + sClass + "\"" : string.Empty) + "></div>");

            // The SDK is loaded with this element's client ID and the order currency, so the
            // PayPal order is created in that currency.
            string sScript = "<script src=\"https://www.paypal.com/sdk/js?client-id=" + sClientID + "&currency=" + sOrderCurrency + "\"></script>";
            osHTML.bAppend(sScript);

            // The success link carries the cart ID as PPE-ShoppintCartID; bExecuteCmd compares it
            // with the current cart before doing anything.
            string sReturnURI = Links.gsGetPageLink(moPortalInfo, lSuccessPageID, 0, false, "PPE-ShoppintCartID=" + lShoppingCartID.ToString(), this.lElementID);

            // Each set option adds "key: value,"; the trailing comma is trimmed and the result
            // wrapped, e.g. shape and color gold give "style: { shape: 'pill',color: 'gold'},".
            string sStyle = string.Empty;
            if (oProps.get_bProp("PPE_Shape", false)) sStyle += "shape: 'pill',";
            if (oProps.get_bProp("PPE_NoTagline", false)) sStyle += "tagline: false,";
            if (!string.IsNullOrEmpty(oProps.get_sProp("PPE_Color", ""))) sStyle += "color: '" + oProps.get_sProp("PPE_Color", "") + "',";
            if (!string.IsNullOrEmpty(oProps.get_sProp("PPE_Layout", ""))) sStyle += "layout: '" + oProps.get_sProp("PPE_Layout", "") + "',";
            if (!string.IsNullOrEmpty(sStyle))
            {
                sStyle = sStyle.TrimEnd(new char[] { ',' });
                sStyle = "style: { " + sStyle + "},";
            }

            osHTML.bAppend("<script>");
            osHTML.bAppend("paypal.Buttons({");
            if (!string.IsNullOrEmpty(sStyle)) osHTML.bAppend(sStyle);
            // createOrder runs in the browser and creates the PayPal order with one purchase unit:
            // the amount computed above and reference_id set to the cart ID, both of which
            // gProcessExecute checks.
            osHTML.bAppend("createOrder: function(data, actions) {");
            osHTML.bAppend("return actions.order.create({");
            osHTML.bAppend("purchase_units: [{");
            osHTML.bAppend("amount: {");
            osHTML.bAppend("value: '" + sAmount + "'");
            osHTML.bAppend("}");
            osHTML.bAppend(", reference_id: '" + lShoppingCartID + "'");
            osHTML.bAppend("}]");
            osHTML.bAppend("});");
            osHTML.bAppend("},");
            // onApprove only navigates; the capture happens on the server. The "&" works because
            // the success link already holds the PPE-ShoppintCartID parameter.
            osHTML.bAppend("onApprove: function(data, actions) {");
            osHTML.bAppend("window.location.href = '" + sReturnURI + "&OrderID=' + data.orderID; ");
            osHTML.bAppend("}");
            // The button is rendered into the div written above, matched by the element name.
            osHTML.bAppend("}).render('#" + this.sElementName + "');");
            osHTML.bAppend("</script>");
            return true;
        }

        /// <summary>
        /// Diese Funktion legt wenn der Warenkorb über minimal genügend Infos verfügt einen temporären Sales Order an und lädt ihn
        /// </summary>
        /// <param name="oPortalInfo"></param>
        /// <param name="oOrder"></param>
        /// <param name="lTempOrderID"></param>
        /// <returns></returns>
        private bool mbGetTempSalesOrder(PortalInfo oPortalInfo, out SalesOrder oOrder, out int lTempOrderID)
        {
            // The out values start as null and the result of creation, so callers always have them
            // set. The last argument marks this as a temporary order; the caller must delete it
            // after reading its totals.
            oOrder = null;
            lTempOrderID = SalesOrders.glCreateSalesOrder(oPortalInfo, false, (int)ECartType.Cart, true);
            

            // An ID of 0 means no order was created, so there is nothing to load or delete.
            if (lTempOrderID == 0)
            {
                PayPalExpressProcessor.mHandleError(oPortalInfo, 0, sERR_MSG_DEFAULT, "Es konnte für die CrateOrder-function im bDraw() kein temporärer Beleg erzeugt werden! lTempOrderID = 0");               
                return false;
            }

            oOrder = new SalesOrder();
            // A failed load returns false, and bDraw then draws no button.
            if(!oOrder.gbLoad(oPortalInfo.oClientInfo, lTempOrderID, false))
            {
                PayPalExpressProcessor.mHandleError(oPortalInfo, 0, sERR_MSG_DEFAULT, "Es konnte für die CrateOrder-function im bDraw() der temporäre Beleg nicht geladen werden! lTempOrderID = " + lTempOrderID.ToString());
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Wird die function vom Javascript-OnApprove aus aufgerufen läuft sie in einem Thread
        /// </summary>
        /// <returns></returns>
        public override bool bExecuteCmd()
        {
            // Runs when the success page is requested after the buyer approved the payment. It
            // checks the cart, locks it with CartType 4 so that it cannot change while being paid,
            // fills a processor and runs it inline or on a thread, then redirects to the success
            // page.
            int lShoppingCartID = 0, lShoppingCartIDCheck = 0, lSuccessPageID = 0, lErrorPageID = 0;

            if (!bReadProps()) return false;

            // Await on means the whole PayPal exchange happens inside this request, so the buyer
            // sees its result; off means the request returns at once while the payment is handled
            // in the background.
            bool bAwait = oProps.get_bProp("Await", false);

            lSuccessPageID = oProps.get_lProp("SuccessPageID", 0);
            lErrorPageID = oProps.get_lProp("ErrorPageID", 0);

            // Reads the current cart of type Cart; without one the command ends with no redirect.
            lShoppingCartID = WebPortal.Shop.ShoppingCartFunctions.glGetCurrentShoppingCart(moPortalInfo, (int)ECartType.Cart);
            if (lShoppingCartID == 0)
            {
                return true;
            }

            // The cart ID from the success link must equal the current cart, so that a link made
            // for another cart is not processed.
            lShoppingCartIDCheck = WebPortal.Base.Toolfunctions.glGetWebPortalParam(moPortalInfo, "PPE-ShoppintCartID");
            if (lShoppingCartID != lShoppingCartIDCheck)
            {
                // No cart ID is passed, so the cart keeps its type and nothing else is changed.
                PayPalExpressProcessor.mHandleError(moPortalInfo, lErrorPageID, "Beim Ermitteln des Warenkorbs ist ein Fehler aufgetreten. Es wurde kein Geld abgebucht.", "Warenkorb-Check-ID war nicht die erwartete Warenkorb-ID (lShoppingCartID != lShoppingCartIDCheck)");
                return true;
            }

            //Order-ID aus dem Query-Params holen
            string sPayPalOrderID = moPortalInfo.oRequest.QueryString["OrderID"];
            
            //Den Warenkob cheonn auf CartType 4 setzen, da dies dann der Indikator ist, dass PayPal-Express aufgerufen wurde und im warenkorb nichts mehr geändert werden können soll
            
            DataMethods2.glDBUpdate(moPortalInfo.oClientInfo, "tdWPShoppingCarts", "CartType=4", "ShoppingCartID=" + lShoppingCartID.ToString());
            
            //Processor mit den gesetzten Vars erzeugen - und entweder als thread starten oder direkt ausführen
            PayPalExpressProcessor oProcessor = new PayPalExpressProcessor();
            // All properties are set before processing starts, because the thread reads them only
            // after this method has moved on.
            oProcessor.sPayPalOrderID = sPayPalOrderID;
            oProcessor.oPortalInfo = moPortalInfo;
            oProcessor.lShoppingCartID = lShoppingCartID;
            oProcessor.bAwait = bAwait;
            oProcessor.oProps = this.oProps;
            if (bAwait)
                oProcessor.gProcessExecute();
            else
            {
                // A background thread does not keep the process alive; processing shares
                // moPortalInfo with this request, which continues at once.
                Thread myThread = new Thread(new ThreadStart(oProcessor.gProcessExecute));
                myThread.IsBackground = true;
                myThread.Start();
            }

            // Set after processing has been started or, when awaited, has returned, and it is the
            // last assignment to sRedirectLink in this method.
            moPortalInfo.sRedirectLink = Links.gsGetPageLink(moPortalInfo, lSuccessPageID);

            return true;
        }

        #endregion "Methods"
    }
}
