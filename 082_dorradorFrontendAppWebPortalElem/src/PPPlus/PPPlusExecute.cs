/*
 * Drives the final step of a PayPal Plus checkout as a web portal element: showing a confirm
 * button and then turning the approved PayPal payment into a saved sales order. bDraw looks up the
 * stored PayPal payment for the current cart. It stops with a message when the payment failed or
 * its sale is already completed; otherwise it writes a button that navigates to the current page
 * link carrying this element's ID. bExecuteCmd creates and loads a sales order and checks the
 * PayPal total against the order's gross sum. It then saves the order, patches the payment with
 * the order number and shipping address, and executes it at PayPal. Afterwards it records the
 * payment reference and optional order state, raises an event, builds an optional PDF and sends
 * two mails through mbSendInfoMail and mbSendMail. Settings are re-read from PPPlusTools on every
 * call, and most failures before the payment is executed delete the new order again.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using System;
using System.Data.SqlTypes;
using dorrador.BusinessTasks.Sales.Orders;
using System.Collections.Generic;
using dorrador.FrontendApp.WebPortal;
using dorrador.FrontendApp.WebPortal.Elements.PPPlus;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.Print;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base;
using dorrador.BusinessTasks.Base.MailTools;


namespace dorrador.FrontendApp.WebPortal.Elements.PPPlus
{
    /// <summary>
    /// Portal element with two entry points: bDraw renders the confirm button, bExecuteCmd runs the
    /// order and payment sequence. Both read the element properties first and share the PayPal
    /// settings through PPPlusTools.
    /// </summary>
    public class PPPlusExecute : WPElement
    {
        /// <summary>
        /// Returns false only when the element properties cannot be read. Every other path returns
        /// true, including the error paths, which report through mHandleError or the client error
        /// list and append no HTML.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            if (!bReadProps())
                return false;

            // Sets TLS 1.2 on the process-wide ServicePointManager before any PayPal call in this
            // request. The setting is global, so it also applies to every other outgoing
            // connection made afterwards.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;

            string sButtonClass;
            string sButtonText;

            // WPFormatButtonExt takes precedence over ClassButton. When both are empty, no class
            // attribute is written at all.
            sButtonClass = oProps.get_sProp("WPFormatButtonExt", "");
            if (string.IsNullOrEmpty(sButtonClass))
                sButtonClass = oProps.get_sProp("ClassButton", "");
            // The element-specific text in the current language wins; otherwise the default
            // caption is translated into the user's language.
            sButtonText = EditTools.gsGetElementText(moPortalInfo.oClientInfo, lElementID, "ButtonText", moPortalInfo.sLanguage);
            if (string.IsNullOrEmpty(sButtonText)) sButtonText = Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Zahlungspflichtig bestellen", moPortalInfo.sLanguage);

            PPPlusTools.PPPSettings PPPSettings = PPPlusTools.goGetPPPSettings(moPortalInfo);
            // Without settings no payment can be looked up, so the user sees a generic
            // unavailability message and the error is logged. Returning true lets the rest of the
            // page render without the button.
            if (PPPSettings is null)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "Draw Execute Button", "ERROR LOADING SETTINGS! SETTINGS IS NOTHING |PPPlusTools.goGetPPPSettings(moPortalInfo)|");
                return true;
            }

            // Null when the request has no PayerID query parameter. It is passed along with the
            // current settings so that bExecuteCmd can prefer sPPP_PayerID over the payer ID
            // inside the looked-up payment.
            string sPayerID = moPortalInfo.oRequest.QueryString["PayerID"];
            PPPlusTools.gSavePPPlusSettings(moPortalInfo, PPPSettings.sPPP_ClientID, PPPSettings.sPPP_Secret, PPPSettings.bPPP_Logging, PPPSettings.bPPP_Sandbox, PPPSettings.sPPP_PaymentID, PPPSettings.lShoppingCartID, sPayerID);


            if (PPPSettings.bPPP_Logging)
                PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "Draw Execute Button", "Start Drawing Button");

            // A null result means the stored payment ID could not be resolved at PayPal. Unlike
            // the settings failure above, this path shows the message without writing a system
            // event.
            var oPayment = PPPlusTools.goLookupPayment(moPortalInfo, PPPSettings);
            if (oPayment is null)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die PayPal-Plus Schnittstelle steht derzeit aus technischen Gründen leider nicht zur Verfügung.");
                return true;
            }

            if (PPPSettings.bPPP_Logging)
                PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "Draw Execute Button", "Lookup Payment and draw Execute Button", oPayment);

            bool allowExecute = true;
            string errorMsg = string.Empty;
            // The state is compared in lower case, so "APPROVED" and "approved" are treated alike.
            // Only "approved" with a completed sale and "failed" block the button; "created" and
            // any unknown state fall through with allowExecute still true.
            switch (oPayment.state.ToLower())
            {
                case "approved":
                    try
                    {
                        // Reads the first sale of the first transaction. If the payment has no
                        // transactions or related resources yet, the indexer throws, the empty
                        // catch swallows it and the button is still drawn. The "completed"
                        // comparison is case-sensitive.
                        if (oPayment.transactions[0].related_resources[0].sale.state == "completed")
                        {
                            allowExecute = false;
                            errorMsg = "Dieser Warenkorb wurde bereits bezahlt";
                        }
                    }
                    catch
                    {
                    }
                    break;
                case "failed":
                    // The failure message is reported here directly; errorMsg stays at its initial
                    // value for the shared block below.
                    PPPlusTools.mHandleError(moPortalInfo, "Die Autorisierung des Bezahlvorgangs bei PayPal ist fehlgeschlagen. Bitte wiederholen Sie den Vorgang oder wählen Sie eine andrere Art der Bezahlung aus.");
                    allowExecute = false;
                    break;
                case "created":
                    break; // ready for Execute
                default:
                    // New unkown Status
                    break;
            }

            if (!allowExecute)
            {
                // Adds the translated errorMsg to the client's error list and returns without
                // writing any button HTML.
                moPortalInfo.oClientInfo.oErrors.bAdd(Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, errorMsg, moPortalInfo.sLanguage));
                return true;
            }
            // Link back to the current page that carries this element's ID. The button only
            // navigates to it through onclick and posts no form data.
            var result = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, false, string.Empty, lElementID);
            // The element name becomes the button id. The class and the caption are concatenated
            // into the markup as they are.
            osHTML.bAppend("<button id=\"" + sElementName + "\" ");
            if (!string.IsNullOrEmpty(sButtonClass))
                osHTML.bAppend(" class=\"" + sButtonClass + "\" ");
            osHTML.bAppend(" onclick=\"location.href='" + result + "'\" ");
            osHTML.bAppend(">");
            osHTML.bAppend(sButtonText);
            osHTML.bAppend("</button>");

            return true;
        }

        /// <summary>
        /// Returns false only when the element properties cannot be read; all other outcomes return
        /// true. Only a run that reaches the end sets sRedirectLink; the failure paths and an event
        /// cancel leave it unset.
        /// </summary>
        public override bool bExecuteCmd()
        {
            if (!bReadProps())
                return false;

            // Task recipients are split into success and error pairs of user name and team ID. A
            // TargetSuccessPage of 0 means staying on the current page, and PrintFormID or
            // SmartReportID choose the PDF source when AttachPDF is set.
            string sTaskUserSuccess = oProps.get_sProp("TaskUserSuccess", "");
            int lTaskTeamSuccess = oProps.get_lProp("TaskTeamSuccess", 0);
            string sTaskUserError = oProps.get_sProp("TaskUserError", "");
            int lTaskTeamError = oProps.get_lProp("TaskTeamError", 0);
            int lTargetSuccessPageID = oProps.get_lProp("TargetSuccessPage", 0);
            int lPrintFormID = oProps.get_lProp("PrintFormID", 0);
            int lSmartReportID = oProps.get_lProp("SmartReportID", 0);
            bool bAttachPDF = oProps.get_bProp("AttachPDF", false);

            // Settings are loaded again instead of being kept from bDraw, so a payer ID saved
            // during drawing is visible here through sPPP_PayerID.
            PPPlusTools.PPPSettings PPPSettings = PPPlusTools.goGetPPPSettings(moPortalInfo);
            if (PPPSettings is null)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "ERROR LOADING SETTINGS! SETTINGS IS NOTHING |PPPlusTools.goGetPPPSettings(moPortalInfo)|");
                return true;
            }

            if (PPPSettings.bPPP_Logging)
                PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "ExecuteCmd Execute Button", "Begin of Execute Method");

            // This API context is used for both PayPal calls further down: the PATCH update and
            // the final Execute.
            PayPal.Api.APIContext PPAPIContex = PPPlusTools.goGetAPIContext(moPortalInfo, PPPSettings);
            PayPal.Api.Payment PPPayment = PPPlusTools.goLookupPayment(moPortalInfo, PPPSettings); //Lookup to see if the payment still exists

            // This check runs before any order exists, so there is nothing to delete on this path.
            if (PPPayment is null)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.");
                return true;
            }


            //Create Webshop Order

            int lNewOrderID = SalesOrders.glCreateSalesOrder(moPortalInfo, false, 1, true);

            // A zero ID means no order was created. The error is reported and logged, and no
            // delete is needed.
            if (lNewOrderID == 0)
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "ERROR Creating SalesOrder Object |SalesOrders.glCreateSalesOrder(moPortalInfo, False, 1)|");
                return true;
            }

            // The new order is loaded into a SalesOrder object so its gross sum and order number
            // can be read. If loading fails, the order row created above is deleted before
            // returning.
            BusinessTasks.Sales.Orders.SalesOrder oSalesOrder = new BusinessTasks.Sales.Orders.SalesOrder();

            // ... and try to load it
            if (!oSalesOrder.gbLoad(moPortalInfo.oClientInfo, lNewOrderID))
            {
                PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "ERROR Loading SalesOrder Object |SalesOrders.glCreateSalesOrder(moPortalInfo, False, 1)|");
                SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lNewOrderID);
                return true;
            }

            //Check if the Value of the Transaction equals the total of the webshop order. If not, do not start the execute, as this would cause a mismatch between the PayPal amount and the webshop order amount
            if (Convert.ToDecimal(PPPayment.transactions[0].amount.total, System.Globalization.CultureInfo.InvariantCulture) != oSalesOrder.oMember.get_cProp("OrderSumGross"))
            {
                // Example: a PayPal total of "19.90" is parsed with the invariant culture to
                // 19.90m and compared as a decimal with OrderSumGross. A gross of 19.9 matches
                // because decimal equality ignores trailing zeros, while 20.00 leads here and the
                // order is deleted.
                PPPlusTools.mHandleError(moPortalInfo, "Der Warenkorb hat sich geändert, bitte gehen Sie zurück auf die Auswahl der Zahlungsart.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "oPayment.transactions(0).amount.total) <> oSalesOrder.oMember.get_cProp(\"OrderSumGross\")");
                SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lNewOrderID);
                return true;
            }

            // Save the Webshop Order
            var lNewDocumentID = SalesOrderMethodsT.glSaveSalesOrder(moPortalInfo.oClientInfo, oSalesOrder, true);
            // A zero document ID means the save did not succeed. In that case an error task with
            // the order and cart IDs goes to the error user or team, and the method still
            // continues with the PayPal update and execute below. A non-zero ID only produces the
            // success task.
            if (lNewDocumentID == 0)
            {

                // The Webshop Order could not be saved. Because it was already "Paid at Paypal" we generate a Task that the Customer has paid for the order, but the system could not create the webshop order
                PPPlusTools.gbCreateTask(moPortalInfo, "Fehler im Webshop / Beleg wurde unverarbeitet abgespeichert", sTaskUserError, lTaskTeamError, lNewOrderID, "Eine Warenkorb wurde via PayPal-Plus korrekt bezahlt aber das System konnte die Webshopbestellung (Verkaufsbeleg) nicht verarbeiten (OrderID: " + lNewOrderID + " CartID: " + PPPSettings.lShoppingCartID + ")");

                if (PPPSettings.bPPP_Logging)
                    PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "Der Beleg konnte nicht verarbeitet werden (OrderID: " + lNewOrderID + ", CartID: " + PPPSettings.lShoppingCartID + ")");
            }
            else
            {
                PPPlusTools.gbCreateTask(moPortalInfo, "Erfolgreiche Webshopbestllung (via PayPal Plus bezahlt)", sTaskUserSuccess, lTaskTeamSuccess, lNewOrderID, "");
            }

            // ---------------- Hot-ProcessZone ----------------
            // Now we start the two time-sensitive actions for Paypal.
            // The two actions must not fail, as the customer has already done the payment and we must prevent that the execute is also retried in the future

            // First, we update the PayPal payment with the invoice number and the shipping address

            PayPal.Api.PatchRequest patchUpdate = new PayPal.Api.PatchRequest();

            // The first patch operation always exists and adds the order number as invoice_number
            // of the first transaction.
            patchUpdate.Add(new PayPal.Api.Patch());
            patchUpdate[0].op = "add";
            patchUpdate[0].path = "/transactions/0/invoice_number";
            patchUpdate[0].value = oSalesOrder.oMember.get_sProp("OrderNumber");

            // When no shipping address is available, the request holds just the invoice number
            // operation.
            PayPal.Api.ShippingAddress sa = PPPlusTools.goGetShippingAddress(moPortalInfo, PPPSettings);
            if (sa != null)
            {
                // Index 1 is valid here because exactly one operation was added before it.
                patchUpdate.Add(new PayPal.Api.Patch());
                patchUpdate[1].op = "replace";
                patchUpdate[1].path = "/transactions/0/item_list/shipping_address";
                patchUpdate[1].value = sa;
            }

            // The whole patch request is logged as JSON only when PayPal logging is on.
            if (PPPSettings.bPPP_Logging)
                PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "ExecuteCmd Execute Button", "Update INVOICE_NUMBER and SHIPPING_ADDRESS with Patch-Object: " + patchUpdate.ConvertToJson());

            // Execute has not been called yet at this point, so a failing update aborts the
            // sequence. The new order is deleted and the user gets the generic failure message.
            try
            {
                PayPal.Api.Payment.Update(PPAPIContex, PPPSettings.sPPP_PaymentID, patchUpdate);
            }
            catch (Exception ex)
            {
                //Some Error during Patch, Stop the further actions!
                PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.");
                PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "Cannot Update (PATCH) Payment to send new shipping_addess ans invoice_number for request Object: " + patchUpdate.ConvertToJson(), null, ex);

                // ALSO the internal webshop order is deleted
                SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lNewOrderID);
                return true;
            }

            // ----- final Payment Call to PayPal. Payment is done at this point!!!
            PayPal.Api.Payment oPayment = null;
            // The payer ID from the settings takes precedence. Otherwise it is read from the
            // looked-up payment, and a missing payer or payer_info throws there, which leads into
            // the catch below.
            PayPal.Api.PaymentExecution ppExecPayment = new PayPal.Api.PaymentExecution();
            if (!string.IsNullOrEmpty(PPPSettings.sPPP_PayerID))
                ppExecPayment.payer_id = PPPSettings.sPPP_PayerID;
            else
            {
                try
                {
                    ppExecPayment.payer_id = PPPayment.payer.payer_info.payer_id;
                }
                catch (Exception ex)
                {
                    PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.");
                    // Without a payer ID the payment cannot be executed, so the order is deleted
                    // just like after a failed patch.
                    PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "No Payer-ID ! Cannot Execute the payment", PPPayment, ex);

                    // ALSO the internal webshop order is deleted
                    SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lNewOrderID);
                    return true;
                }
            }
            try
            {
                // On success oPayment holds PayPal's response. On a timeout it stays null, and the
                // following steps then rely on their catch blocks and fallbacks.
                oPayment = PayPal.Api.Payment.Execute(PPAPIContex, PPPSettings.sPPP_PaymentID, ppExecPayment);
            }
            catch (Exception ex)
            {
                // Generic message used unless the PayPal error name identifies a not-approved
                // payment.
                string sErrorMessage = "Die Zahlung konnte leider aus technischen Gründen nicht abgeschlossen werden.";
                // ALSO Handle Time-Out Error of Paypal
                bool bTimeElapsed = false;

                // First Option for non-authentification errors
                try
                {
                    // The cast throws when the exception is not a PaymentsException, and Details
                    // can be null. Both cases are swallowed by the empty catch and keep the
                    // generic message. The name is matched in upper case.
                    string sErrorName = ((PayPal.PaymentsException)ex).Details.name;
                    if (sErrorName.ToUpper().Contains("PAYMENT_NOT_APPROVED_FOR_EXECUTION"))
                        sErrorMessage = "Die ausgewählte Zahlungsmethode ist nicht durch PayPal autorisiert. Es wurde kein Geld von Ihrem Konto abgebucht und keine Rechnung verschickt. Bitte gehen Sie zurück zur Kasse und vervollständigen Sie Ihre Zahlungsinformationen bei PayPal.";
                }
                catch
                {
                }

                // If option for Time-Out error of the webservice
                bTimeElapsed = false;
                try
                {
                    // Timeout detection comes first from the web exception status of a
                    // PaymentsException. Any other exception type makes the cast fail, which is
                    // ignored here.
                    bTimeElapsed = ((PayPal.PaymentsException)ex).WebExceptionStatus == System.Net.WebExceptionStatus.Timeout;
                }
                catch
                {
                }

                // Fallback check: a message containing "timeout" in any letter case also counts as
                // a timeout.
                if (!bTimeElapsed)
                {
                    if (ex.Message.ToLower().Contains("timeout"))
                        bTimeElapsed = true;
                }

                // On a timeout the order is kept and the method falls through into the success
                // path with oPayment still null. The sale-state and invoice checks then fail
                // silently, lNewOrderState stays 0 and the payment reference falls back to the
                // PayPal payment ID.
                if (bTimeElapsed)
                {
                    // Paypal did not come back with the final confirmation, so it can be that the customer has paid before the timeout and it can also be that the customer has not payed yet.
                    // As the execution of payment failed, we do not know. The Webshop Order is saved and we create a task that the status and the money transfer must be checked manually.
                    PPPlusTools.gbCreateTask(moPortalInfo, "Fehler im Webshop (PayPay Plus antwortet nicht mehr)", sTaskUserError, lTaskTeamError, lNewOrderID, "Ein Warenkorb wurde via PayPal-Plus bezahlt aber PayPal Plus hat keine finale Bestätigung der Zahlung übermittelt. Der Warenkorb ist trotzdem abgeschlossen und ein Beleg wurde erzeugt. Bitte prüfen Sie den Geldeingang bei PayPal manuell. (OrderID: " + lNewOrderID + " CartID: " + PPPSettings.lShoppingCartID + ")");
                }
                else
                {
                    // Every non-timeout failure reports the chosen message, logs the execution
                    // request and deletes the order before returning.
                    PPPlusTools.mHandleError(moPortalInfo, sErrorMessage);
                    PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "Error on final Execute for ExecutePamyment-Object:" + ppExecPayment.ConvertToJson(), oPayment != null ? oPayment : null, ex);

                    // Also delete the Webshop Order, it was not finally confirmed by PayPal
                    // It would also be possible to keep the order and close it to be manually handled by the Helpdesk.
                    SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lNewOrderID);
                    return true;
                }
            }

            // This success event is written whether or not PayPal logging is enabled. On the
            // timeout path it is written too, with a null payment.
            PPPlusTools.gLogSysEvent(moPortalInfo, "SUCCESS", "ExecuteCmd Execute Button", "Success on final Execute for ExecutePamyment-Object:" + ppExecPayment.ConvertToJson(), oPayment);

            // Now handle all the positive non breaking errors of the process
            int lNewOrderState = 0;
            // Check if the other Order Status should be set for the processing f the order
            try
            {
                // Reads the first sale's state from the executed payment. A missing payment or
                // missing resource throws, and the catch below leaves lNewOrderState at 0.
                string OrderStatus = oPayment.transactions[0].related_resources[0].sale.state;
                switch (OrderStatus)
                {
                    // A pending sale uses the configured OrderStatePending value. If that property
                    // is 0 or missing, the order state is left unchanged further down.
                    case "pending":
                        // Set the Order State for "Pending"
                        lNewOrderState = oProps.get_lProp("OrderStatePending", 0);
                        break;
                    // A denied sale means no money arrives, so the order is deleted and the method
                    // returns without the redirect, mails or reference update.
                    case "denied":
                        // Delete Order, no Money was received from Customer. Handle Error and send Log
                        PPPlusTools.mHandleError(moPortalInfo, "Die Zahlung wurde seitens PayPal leider verweigert.");
                        PPPlusTools.gLogSysEvent(moPortalInfo, "ERROR", "ExecuteCmd Execute Button", "Sale denied by PayPal! ExecutePamyment-Object:" + ppExecPayment.ConvertToJson(), oPayment != null ? oPayment : null);
                        SalesOrderMethodsT.gbDeleteSalesOrder(moPortalInfo.oClientInfo, lNewOrderID);
                        return true;
                }
            }
            catch (Exception ex)
            {
            }

            // Check if the customer selected "Payment on Invoice"
            try
            {
                // Checked after the sale state, so a pay-upon-invoice payment replaces any pending
                // state with OrderStateInvoice. A null payment_instruction throws and is
                // swallowed, leaving the state as it was.
                if (oPayment.payment_instruction.instruction_type == "PAY_UPON_INVOICE")
                {
                    lNewOrderState = oProps.get_lProp("OrderStateInvoice", 0);

                    // Create Task with template to send mail to customer about payment instructions!! With additional task for company stuff 
                    string sTaskUserInvoice = oProps.get_sProp("TaskUserInvoice", "");
                    int lTaskTeamInvoice = oProps.get_lProp("TaskTeamInvoice", 0);
                    // The invoice task is only created when a user name is given or the team ID is
                    // positive.
                    if (!string.IsNullOrWhiteSpace(sTaskUserInvoice) || lTaskTeamInvoice > 0)
                    {
                        PPPlusTools.gbCreateTask(moPortalInfo, "Webshop: Kauf auf Rechnung via PayPal-Plus", sTaskUserInvoice, lTaskTeamInvoice, lNewOrderID, "Im Webshop wurde eine Zahlung via PayPal-Plus und Kauf-auf-Rechnung abgeschlossen.");
                    }
                }
            }
            catch (Exception ex)
            {
            }

            // Now write the some relevant information to the Reference Fields (SOFORTTransaction) of the webshop order to identify later the payment and the relevant invoice/order
            string sPaymentRef = string.Empty;
            try
            {
                // The sale ID is preferred as the payment reference. If the executed payment or
                // its sale is missing, for example after a timeout, the PayPal payment ID is
                // stored instead.
                sPaymentRef = oPayment.transactions[0].related_resources[0].sale.id;
            }
            catch
            {
                sPaymentRef = PPPSettings.sPPP_PaymentID;
            }
            if (lNewOrderID > 0)
            {
                // The reference is passed through gs2Sql before it is put into the update
                // fragment. Example: with state 0 only PaymentRefInfo is written; with a
                // configured state of 5 the fragment becomes PaymentRefInfo plus
                // ManualOrderState=5.
                string sSqlFields = "PaymentRefInfo=" + sPaymentRef.gs2Sql();
                // Also update the order status
                if (lNewOrderState > 0)
                    sSqlFields += ", ManualOrderState=" + lNewOrderState.ToString();
                DataMethods2.glDBUpdate(moPortalInfo.oClientInfo, "tdSalesOrders", sSqlFields, "OrderID=" + lNewOrderID);
            }

            // Runs once the reference and state have been written, using the cart ID taken from
            // the PayPal settings.
            SalesOrders.gAfterOrderFinalSave(moPortalInfo, oSalesOrder, lNewOrderID, PPPSettings.lShoppingCartID, 4);
            // ---------------- End of Hot-ProcessZone  ----------------

            // Create Mails and additional stuff with no time prior actions

            if (lNewOrderID > 0)
            {
                // The event receives the order ID and portal info. A handler that sets Cancel to
                // true skips the PDF, both mails, the archive and the redirect, while the method
                // still returns true.
                DynamicObject OrderObj = new DynamicObject();
                OrderObj.set_Prop("OrderID", lNewOrderID);
                OrderObj.set_Prop("PortalInfo", moPortalInfo);

                SysEvents.gbRaiseAfterEventObject(moPortalInfo.oClientInfo, "WebPortalElement", "PPPlusExecute", "", OrderObj);
                if (OrderObj.get_bProp("Cancel"))
                    return true;

                string sDocumentID = "";

                // The configured print form is used both for the PDF and for archiving below.
                int lPrintFormNew = lPrintFormID;


                if (lNewOrderID != 0)
                {

                    if (bAttachPDF)
                    {
                        int lReturnID;

                        // A positive SmartReportID takes precedence over the print form. A
                        // non-zero returned ID becomes sDocumentID, which is passed to both mails
                        // as their attachment list.
                        if (lSmartReportID > 0)  // Smart Report
                            lReturnID = ToolFunctions.glCreateOrderDocument(moPortalInfo.oClientInfo, lNewOrderID, 0, ToolFunctions.wfEnumOrderType.Sales, true, string.Empty, string.Empty, string.Empty, true, string.Empty, lSmartReportID);
                        else
                            lReturnID = ToolFunctions.glCreateOrderDocument(moPortalInfo.oClientInfo, lNewOrderID, lPrintFormNew, ToolFunctions.wfEnumOrderType.Sales, true, "", "", "", true);

                        if (lReturnID != 0)
                        {
                            sDocumentID = lReturnID.ToString();
                        }
                    }
                }

                // The internal info mail is created before the customer mail. Neither result is
                // checked, so a mail failure does not stop the archive or the redirect.
                mbSendInfoMail(moPortalInfo, lNewOrderID, sDocumentID, oProps, PPPSettings.lShoppingCartID);
                mbSendMail(moPortalInfo, lNewOrderID, sDocumentID, oProps, PPPSettings.lShoppingCartID);

                // The shop ID is only needed for archiving the order document to the customer
                // account.
                int lShopID = ShopFunctions.glGetCurrentShopID(moPortalInfo);

                //Archive to Customer-Account
                SalesOrders.gbCreateSalesOrderArchiveDocumentAsync(moPortalInfo.oClientInfo, lShopID, lNewOrderID, lPrintFormNew, lSmartReportID);
            }

            int lNextPageID = lTargetSuccessPageID;

            // A TargetSuccessPage of 0 keeps the user on the current page.
            if (lNextPageID == 0)
                lNextPageID = moPage.lCurrentPageID;
            int lPageID = lNextPageID;
            string sPage = Links.gsGetPageLink(moPortalInfo, lPageID);
            // Setting sRedirectLink is how this element sends the user on after a successful run.
            moPortalInfo.sRedirectLink = sPage;

            if (PPPSettings.bPPP_Logging)
                PPPlusTools.gLogSysEvent(moPortalInfo, "SUCCESS", "ExecuteCmd Execute Button", "ALL SUCCESSFULL! LOGGING ENDS HERE!");

            return true;
        }

        /// <summary>
        /// Builds and stores the customer confirmation mail for the order. The body is the page set
        /// by MailPageID, rendered in "4t" doctype, followed by the filled template text when
        /// MailTemplate is set; either part may be empty. Returns the result of gbSaveMail.
        /// </summary>
        private bool mbSendMail(PortalInfo oPortalInfo, int lOrderID, string sDocumentID, DynamicObject oProps, int lCartID)
        {
            FastString sbOut = new FastString();
            string sMailSubject = "";
            string sMailFrom = "";
            dorrador.Sys.Email.EMailAddress oEMail = new dorrador.Sys.Email.EMailAddress();
            dorrador.Sys.Data.ClientInfo oClientInfo = oPortalInfo.oClientInfo;
            int lMailTemplateID;
            Recordset oRs;
            // Despite the variable name, this value comes from the MailPageID property and selects
            // a portal page to render into the mail, not a print form.
            int lPrintFormID = oProps.get_lProp("MailPageID", 0);

            // Address, contact and customer IDs are read from the order row one query at a time. A
            // missing order yields 0 for each of them.
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesOrders", "OrderID=" + lOrderID);
            int lContactID = DataMethods.glGetDBValue(oClientInfo, "ContactID", "tdSalesOrders", "OrderID=" + lOrderID);
            int lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdSalesOrders", "OrderID=" + lOrderID);
            string strTO = "";
            string strCC = "";
            string strBCC = "";
            // Falls back to the logged-in user's contact when the order has no contact.
            if (lContactID == 0)
                lContactID = oPortalInfo.oLogInInfo.lContactID;
            oEMail.lAddressID = lAddressID;
            oEMail.lContactID = lContactID;

            // oEMail carries the order's address and contact IDs into these two calls. Its
            // sAddress is read later as the primary recipient.
            oEMail.SetEMail(oClientInfo);
            oEMail.SetEMailAlias(oClientInfo);

            lMailTemplateID = oProps.get_lProp("MailTemplate", 0);
            FastString sbHTML2 = new FastString();
            if (lPrintFormID != 0)
            {
                string sCurrentDoctype = oPortalInfo.sDocType;
                // The portal doctype is switched only for rendering the mail page and restored
                // right after, so the rest of the request keeps its original doctype.
                oPortalInfo.sDocType = "4t";

                WPPage oPage = new WPPage();
                oPage.bInit(oPortalInfo, lPrintFormID);
                oPage.bExternalMode = true;
                oPage.bDrawPage(sbOut);
                oPortalInfo.sDocType = sCurrentDoctype;
            }
            // Semicolons in the resolved address are turned into commas for the TO list.
            strTO = StringFunctions.Replace(oEMail.sAddress, ";", ",", true);
            if (lMailTemplateID != 0)
            {
                // Loads the template body and subject. sDocumentID is passed by ref, so the
                // template call can change the attachment list that is used further down.
                string sBody = MailTools.gsGetTemplateText(oClientInfo, lMailTemplateID, oEMail, ref sMailSubject, ref sDocumentID);
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "OrderNumber,Matchcode,CustomerID,AddressID,OrderSumGross,TaxSum,CurrUnit,PaymentRefInfo", "tdSalesOrders", "OrderID=" + lOrderID, "", "");
                if (!oRs.EOF)
                {
                    // Text values go into the HTML body XML-encoded, while the subject gets the
                    // raw Matchcode. Example for the net sum: gross 119.00 minus tax 19.00 gives
                    // 100.00, formatted with two decimals. When the order row is missing, these
                    // placeholders stay as they are.
                    sBody = StringFunctions.Replace(sBody, "$OrderNumber$", oRs["OrderNumber"].sValue, true);
                    sBody = StringFunctions.Replace(sBody, "$Matchcode$", XmlFunctions.gsXMLEncode(oRs["Matchcode"].sValue), true);
                    sBody = StringFunctions.Replace(sBody, "$SOFORTTransaction$", oRs["PaymentRefInfo"].sValue, true);
                    sBody = StringFunctions.Replace(sBody, "$CurrUnit$", oRs["CurrUnit"].sValue, true);
                    sBody = StringFunctions.Replace(sBody, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue, 2), true);
                    sBody = StringFunctions.Replace(sBody, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue - oRs["TaxSum"].cValue, 2), true);
                    sMailSubject = StringFunctions.Replace(sMailSubject, "$OrderNumber$", oRs["OrderNumber"].sValue, true);
                    sMailSubject = StringFunctions.Replace(sMailSubject, "$Matchcode$", oRs["Matchcode"].sValue, true);
                    sMailSubject = StringFunctions.Replace(sMailSubject, "$CurrUnit$", oRs["CurrUnit"].sValue, true);
                    sMailSubject = StringFunctions.Replace(sMailSubject, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue, 2), true);
                    sMailSubject = StringFunctions.Replace(sMailSubject, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(oRs["OrderSumGross"].cValue - oRs["TaxSum"].cValue, 2), true);
                }

                // The LEFT JOINs keep the cart row even when its shipment or payment condition
                // does not match, in which case the description is null. When the cart row itself
                // is missing, both placeholders are cleared.
                FastRecordset frsAdd = DataMethods.gfrsGetFastRecordset(oClientInfo, "S.ShipmentCondDesc,P.ConditionDesc", "tdWPShoppingCarts SC LEFT JOIN tdShipmentConditions S ON S.ShipmentCondName = SC.ShipmentCondition LEFT JOIN tdPaymentConditions P ON P.ConditionID = SC.PaymentCondition", "SC.ShoppingCartID=" + lCartID);
                if (!frsAdd.EOF)
                {
                    sBody = sBody.Replace("$ShipmentConditionDesc$", frsAdd[0].sValue);
                    sBody = sBody.Replace("$PaymentConditionDesc$", frsAdd[1].sValue);
                }
                else
                {
                    sBody = sBody.Replace("$ShipmentConditionDesc$", string.Empty);
                    sBody = sBody.Replace("$PaymentConditionDesc$", string.Empty);
                }

                // Placeholders are cleared when the address row does not exist, so no raw $...$
                // tokens reach the customer. Otherwise every value is XML-encoded.
                frsAdd = DataMethods.gfrsGetFastRecordset(oClientInfo, "Matchcode, Name1, Name2, PhoneNr, MobilePhone, EMail", "tdAddresses", "AddressID=" + lAddressID);
                if (frsAdd.EOF)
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
                    sBody = sBody.Replace("$AddressMatchcode$", XmlFunctions.gsXMLEncode(frsAdd[0].sValue));
                    sBody = sBody.Replace("$AddressName1$", XmlFunctions.gsXMLEncode(frsAdd[1].sValue));
                    sBody = sBody.Replace("$AddressName2$", XmlFunctions.gsXMLEncode(frsAdd[2].sValue));
                    sBody = sBody.Replace("$AddressPhoneNr$", XmlFunctions.gsXMLEncode(frsAdd[3].sValue));
                    sBody = sBody.Replace("$AddressMobilePhone$", XmlFunctions.gsXMLEncode(frsAdd[4].sValue));
                    sBody = sBody.Replace("$AddressEMail$", XmlFunctions.gsXMLEncode(frsAdd[5].sValue));
                }
                // Same clearing and encoding for the contact, looked up with the possibly
                // substituted contact ID.
                frsAdd = DataMethods.gfrsGetFastRecordset(oClientInfo, "matchcode, firstname, lastname, phonenr, mobilephone, email", "tdcontacts", "contactID=" + lContactID);
                if (frsAdd.EOF)
                {
                    sBody = sBody.Replace("$ContactMatchcode$", string.Empty);
                    sBody = sBody.Replace("$ContactFirstName$", string.Empty);
                    sBody = sBody.Replace("$ContactLastName$", string.Empty);
                    sBody = sBody.Replace("$ContactPhoneNr$", string.Empty);
                    sBody = sBody.Replace("$ContactEMail$", string.Empty);
                }
                else
                {
                    sBody = sBody.Replace("$ContactMatchcode$", XmlFunctions.gsXMLEncode(frsAdd[0].sValue));
                    sBody = sBody.Replace("$ContactFirstName$", XmlFunctions.gsXMLEncode(frsAdd[1].sValue));
                    sBody = sBody.Replace("$ContactLastName$", XmlFunctions.gsXMLEncode(frsAdd[2].sValue));
                    sBody = sBody.Replace("$ContactPhoneNr$", XmlFunctions.gsXMLEncode(frsAdd[3].sValue));
                    sBody = sBody.Replace("$ContactMobilePhoner$", XmlFunctions.gsXMLEncode(frsAdd[4].sValue));
                    sBody = sBody.Replace("$ContactEMail$", XmlFunctions.gsXMLEncode(frsAdd[5].sValue));
                }

                // The customer number is inserted unencoded into both the body and the subject.
                string sCustomerNumber = DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID);
                sBody = sBody.Replace("$CustomerNumber$", sCustomerNumber);
                sMailSubject = sMailSubject.Replace("$CustomerNumber$", sCustomerNumber);

                // In this mail the $NoOrderValues$ marker is only removed; the body layout does
                // not change.
                if (StringFunctions.InStr(-1, sBody, "$NoOrderValues$", false) != 0)
                    sBody = StringFunctions.Replace(sBody, "$NoOrderValues$", "", false);

                // The positions table is built only when the template asks for it, with rows in
                // PosIndex order. The last column is PriceS plus DiscountS, for example 90.00 plus
                // 10.00 shows 100.00.
                if (StringFunctions.InStr(-1, sBody, "$OrderPositions$", false) != 0)
                {
                    FastString sbTable = new FastString();
                    sbTable.bAppend("<table>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<tr>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Pos")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Artikelnr.")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Bezeichnung")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Menge")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "ME")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "E-Preis")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "G-Preis")) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("</tr>" + StringFunctions.vbCrLf());
                    oRs = DataMethods.grsGetDBRecordset(oClientInfo, "PosNumber,ProductNumber,Name1,Quantity,Unit,Price,PriceS,DiscountS", "tdSalesOrderPos", "OrderID=" + lOrderID, "", "PosIndex");
                    while (!oRs.EOF)
                    {
                        sbTable.bAppend("<tr>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs["PosNumber"].sValue) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs["ProductNumber"].sValue) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs["Name1"].sValue) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs["Quantity"].sValue) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRs["Unit"].sValue) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRs["Price"].cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRs["PriceS"].cValue + oRs["DiscountS"].cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                        sbTable.bAppend("</tr>" + StringFunctions.vbCrLf());
                        oRs.MoveNext();
                    }
                    sbTable.bAppend("</table>");
                    sBody = StringFunctions.Replace(sBody, "$OrderPositions$", sbTable.sString, false);
                }

                // DescText of the shopping cart fills $AdditionalText$, XML-encoded.
                if (StringFunctions.InStr(-1, sBody, "$AdditionalText$", false) != 0)
                {
                    // Set AdditionalText according native mail object
                    string sAdditionalText = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "DescText", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
                    sBody = StringFunctions.Replace(sBody, "$AdditionalText$", XmlFunctions.gsXMLEncode(sAdditionalText), false);
                }

                // Before-event handlers receive the finished body, subject and recipient lists and
                // may change them. Subject, TO, CC, BCC and body are read back from the object
                // after the event.
                DynamicObject oToMailObj = new DynamicObject();
                oToMailObj.set_Prop("AddressID", oEMail.lAddressID);
                oToMailObj.set_Prop("ContactID", oEMail.lContactID);
                oToMailObj.set_Prop("MailTemplateID", lMailTemplateID);
                oToMailObj.set_Prop("MailBody", sBody);
                oToMailObj.set_Prop("MailSubject", sMailSubject);
                oToMailObj.set_Prop("PortalInfo", moPortalInfo);
                oToMailObj.set_Prop("TO", strTO);
                oToMailObj.set_Prop("CC", strCC);
                oToMailObj.set_Prop("BCC", strBCC);
                oToMailObj.set_Prop("OrderID", lOrderID);

                dorrador.Sys.Main.SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WebPortal", "CreateOrderMail", "", oToMailObj);
                sMailSubject = oToMailObj.get_sProp("MailSubject"); // Should Mail-Subject be changed in Event
                strTO = oToMailObj.get_sProp("TO");
                strCC = oToMailObj.get_sProp("CC");
                strBCC = oToMailObj.get_sProp("BCC");

                // The event's body is appended after any rendered mail page.
                sbOut.bAppend(oToMailObj.get_sProp("MailBody"));
            }

            // Add cc, bcc adresses from mail addresses
            Collection colTO = new Collection();
            Collection colCC = new Collection();
            Collection colBCC = new Collection();

            // Template recipients are appended to the lists from the event, each new address
            // preceded by ";" when the list is not empty. The template lookup is repeated before
            // each list.
            if (lMailTemplateID != 0)
            {
                bool bDUMMY = MailTools.gbGetTemplateAdresses(oClientInfo, lMailTemplateID, ref colTO, ref colCC, ref colBCC);
                foreach (dorrador.Sys.Email.EMailAddress oAddress in colTO)
                {
                    if (strTO.bIsNotNullOrEmpty())
                        strTO += ";";
                    strTO += oAddress.sAddress;
                }

                bool DUMMY = MailTools.gbGetTemplateAdresses(oClientInfo, lMailTemplateID, ref colTO, ref colCC, ref colBCC);
                foreach (dorrador.Sys.Email.EMailAddress oAddress in colCC)
                {
                    if (strCC.bIsNotNullOrEmpty())
                        strCC += ";";
                    strCC += oAddress.sAddress;
                }

                bool DUMMY02 = MailTools.gbGetTemplateAdresses(oClientInfo, lMailTemplateID, ref colTO, ref colCC, ref colBCC);
                foreach (dorrador.Sys.Email.EMailAddress oAddress in colBCC)
                {
                    if (strBCC.bIsNotNullOrEmpty())
                        strBCC += ";";
                    strBCC += oAddress.sAddress;
                }
                sMailFrom = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + lMailTemplateID);
            }

            // Without a template sender a fixed default sender address is used.
            if (sMailFrom.bIsNullOrEmpty())
                sMailFrom = "info@shop.example";

            if (lMailTemplateID != 0)
            {
                string strDocumentList = oPortalInfo.sLanguage;
                string strDocumentIDCollection = "";

                // Adds documents referenced by the template whose ShowLanguage equals the portal
                // language or is empty. Example: PDF ID "123" and template documents 7 and 9 give
                // "123,7,9"; with no PDF the list starts with a comma, ",7,9".
                oRs = DataMethods.grsGetDBRecordset(oClientInfo, "tdDocumentReferences.DocumentID,ShowLanguage", "tdDocumentReferences inner join tdDocuments on tdDocumentReferences.DocumentID = tdDocuments.DocumentID", "TypeID=24 and ReferenceID=" + lMailTemplateID);
                while (!oRs.EOF)
                {
                    if (strDocumentList == oRs["ShowLanguage"].sValue || oRs["ShowLanguage"].sValue.bIsNullOrEmpty())
                    {
                        if (strDocumentIDCollection.bIsNotNullOrEmpty()) strDocumentIDCollection += ",";
                        strDocumentIDCollection += oRs["DocumentID"].sValue;
                    }
                    oRs.MoveNext();
                }
                if (strDocumentIDCollection.bIsNotNullOrEmpty())
                    sDocumentID += "," + strDocumentIDCollection;
            }

            // Vars for new system activity
            string strContactDesc = "";
            string strContactType = "";
            string strContact = "";
            string strContactTopic = "";

            // Activity fields for the stored mail are filled only when the template has
            // CreateContact set. Otherwise, including a template ID of 0, they stay empty.
            oRs = DataMethods.grsGetDBRecordset(oClientInfo, "CreateContact,ContactDesc,ContactResult,ContactTopic,ContactType", "tdMailTemplates", "MailTemplateID=" + lMailTemplateID);
            if (!oRs.EOF)
            {
                if (oRs["CreateContact"].bValue)
                {
                    strContactDesc = oRs["ContactDesc"].sValue;
                    strContactType = oRs["ContactType"].sValue;
                    strContact = oRs["ContactResult"].sValue;
                    strContactTopic = oRs["ContactTopic"].sValue;
                }
            }

            int lMailAddressID = 0;
            int lMailID = 0;

            // Stores the mail with the combined body, recipients, activity data and attachment
            // list. The address and mail IDs come back by ref but are not used here.
            bool bSuccess = MailTools.gbSaveMail(oClientInfo, ref lMailAddressID, ref lMailID, sMailFrom, strTO, strCC, strBCC, sMailSubject, sbOut.sString, 0, true, strContactDesc, strContactType, strContactTopic, strContact, sDocumentID);

            return bSuccess;
        }

        /// <summary>
        /// Builds and stores the internal info mail from the MailTemplateInfo template. It fills
        /// order, address, contact, customer and sales-address placeholders, and appends a summary
        /// block of order number, customer and totals unless the body contains $NoOrderValues$.
        /// Recipients are MailTemplateInfoTo plus the template addresses; the sender falls back
        /// from the template to the order address's email and then to a fixed default.
        /// </summary>
        private bool mbSendInfoMail(PortalInfo oPortalInfo, int lOrderID, string sDocumentID, DynamicObject oProps, int lCartID)
        {
            FastString sbOut = new FastString();
            string sMailSubject = "";
            string sMailFrom = "";
            string sBody = "";
            dorrador.Sys.Data.ClientInfo oClientInfo = oPortalInfo.oClientInfo;

            string sOrderNo = "";
            string sMatchcode = "";
            int lCustomerID = 0;
            int lAddressID = 0;
            int lContactID = 0;
            string strMemo = "";
            string strMobileTAN = "";
            string strCurrUnit = "";
            decimal curGrossTotal = 0;
            decimal curNetTotal = 0;

            Recordset oRsUserMail;
            // When the order row is missing, all values keep their defaults of empty strings and
            // zeros, so the placeholders are replaced with empty text or 0.
            oRsUserMail = DataMethods.grsGetDBRecordset(oClientInfo, "OrderNumber,Matchcode,CustomerID,AddressID,ContactID,OrderSumGross,TaxSum,CurrUnit,MemoText,PaymentRefInfo", "tdSalesOrders", "OrderID=" + lOrderID);
            if (!oRsUserMail.EOF)
            {
                sOrderNo = oRsUserMail["OrderNumber"].sValue;
                sMatchcode = oRsUserMail["Matchcode"].sValue;
                lCustomerID = oRsUserMail["CustomerID"].lValue;
                lAddressID = oRsUserMail["AddressID"].lValue;
                lContactID = oRsUserMail["ContactID"].lValue;
                strMemo = oRsUserMail["MemoText"].sValue;
                // PaymentRefInfo was written by bExecuteCmd before this mail, so
                // $SOFORTTransaction$ receives the PayPal sale ID or, as a fallback, the payment
                // ID.
                strMobileTAN = oRsUserMail["PaymentRefInfo"].sValue;
                strCurrUnit = oRsUserMail["CurrUnit"].sValue;
                curGrossTotal = oRsUserMail["OrderSumGross"].cValue;
                // Net is derived as gross minus tax, for example 59.50 minus 9.50 gives 50.00.
                curNetTotal = curGrossTotal - oRsUserMail["TaxSum"].cValue;
            }

            // A missing MailTemplateInfo property passes template ID 0. No address object is
            // given, and sDocumentID can be changed by ref as in mbSendMail.
            sBody = MailTools.gsGetTemplateText(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), null, ref sMailSubject, ref sDocumentID);

            // Same positions table as in the customer mail, built only when the placeholder is
            // present.
            if (StringFunctions.InStr(-1, sBody, "$OrderPositions$", false) != 0)
            {
                FastString sbTable = new FastString();
                sbTable.bAppend("<table>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<tr>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Pos")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Artikelnr.")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Bezeichnung")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "Menge")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "ME")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "E-Preis")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(Dictionary.gsTranslate(oClientInfo, "G-Preis")) + "</td>" + StringFunctions.vbCrLf());
                sbTable.bAppend("</tr>" + StringFunctions.vbCrLf());
                oRsUserMail = DataMethods.grsGetDBRecordset(oClientInfo, "PosNumber,ProductNumber,Name1,Quantity,Unit,Price,PriceS,DiscountS", "tdSalesOrderPos", "OrderID=" + lOrderID, "", "PosIndex");
                while (!oRsUserMail.EOF)
                {
                    sbTable.bAppend("<tr>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsUserMail["PosNumber"].sValue) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsUserMail["ProductNumber"].sValue) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsUserMail["Name1"].sValue) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsUserMail["Quantity"].sValue) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(oRsUserMail["Unit"].sValue) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRsUserMail["Price"].cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("<td>" + XmlFunctions.gsXMLEncode(DataTypeFunctions.gsFormatNumber(oRsUserMail["PriceS"].cValue + oRsUserMail["DiscountS"].cValue, 2)) + "</td>" + StringFunctions.vbCrLf());
                    sbTable.bAppend("</tr>" + StringFunctions.vbCrLf());
                    oRsUserMail.MoveNext();
                }
                sbTable.bAppend("</table>");
                sBody = StringFunctions.Replace(sBody, "$OrderPositions$", sbTable.sString, false);
            }

            // The Matchcode and memo text are XML-encoded for the HTML body, while the order
            // number and payment reference are inserted as they are.
            sBody = StringFunctions.Replace(sBody, "$OrderNumber$", sOrderNo, true);
            sBody = StringFunctions.Replace(sBody, "$Matchcode$", XmlFunctions.gsXMLEncode(sMatchcode), true);
            sBody = StringFunctions.Replace(sBody, "$MemoText$", XmlFunctions.gsXMLEncode(strMemo), true);
            sBody = StringFunctions.Replace(sBody, "$SOFORTTransaction$", strMobileTAN, true);
            sBody = StringFunctions.Replace(sBody, "$CurrUnit$", strCurrUnit, true);
            sBody = StringFunctions.Replace(sBody, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(curGrossTotal, 2), true);
            sBody = StringFunctions.Replace(sBody, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(curNetTotal, 2), true);

            FastRecordset frsAdd;

            // Uses the AddressID from the order row; 0 when the row is missing, which normally
            // finds no address and clears the placeholders.
            frsAdd = DataMethods.gfrsGetFastRecordset(oClientInfo, "Matchcode, Name1, Name2, PhoneNr, MobilePhone, EMail", "tdAddresses", "AddressID=" + lAddressID);
            if (frsAdd.EOF)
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
                sBody = sBody.Replace("$AddressMatchcode$", XmlFunctions.gsXMLEncode(frsAdd[0].sValue));
                sBody = sBody.Replace("$AddressName1$", XmlFunctions.gsXMLEncode(frsAdd[1].sValue));
                sBody = sBody.Replace("$AddressName2$", XmlFunctions.gsXMLEncode(frsAdd[2].sValue));
                sBody = sBody.Replace("$AddressPhoneNr$", XmlFunctions.gsXMLEncode(frsAdd[3].sValue));
                sBody = sBody.Replace("$AddressMobilePhone$", XmlFunctions.gsXMLEncode(frsAdd[4].sValue));
                sBody = sBody.Replace("$AddressEMail$", XmlFunctions.gsXMLEncode(frsAdd[5].sValue));
            }

            // Contact placeholders use only the order's own ContactID; there is no fallback to the
            // logged-in contact here.
            frsAdd = DataMethods.gfrsGetFastRecordset(oClientInfo, "matchcode, firstname, lastname, phonenr, mobilephone, email", "tdcontacts", "contactid=" + lContactID);
            if (frsAdd.EOF)
            {
                sBody = sBody.Replace("$ContactMatchcode$", string.Empty);
                sBody = sBody.Replace("$ContactFirstName$", string.Empty);
                sBody = sBody.Replace("$ContactLastName$", string.Empty);
                sBody = sBody.Replace("$ContactPhoneNr$", string.Empty);
                sBody = sBody.Replace("$ContactEMail$", string.Empty);
            }
            else
            {
                sBody = sBody.Replace("$ContactMatchcode$", XmlFunctions.gsXMLEncode(frsAdd[0].sValue));
                sBody = sBody.Replace("$ContactFirstName$", XmlFunctions.gsXMLEncode(frsAdd[1].sValue));
                sBody = sBody.Replace("$ContactLastName$", XmlFunctions.gsXMLEncode(frsAdd[2].sValue));
                sBody = sBody.Replace("$ContactPhoneNr$", XmlFunctions.gsXMLEncode(frsAdd[3].sValue));
                sBody = sBody.Replace("$ContactMobilePhoner$", XmlFunctions.gsXMLEncode(frsAdd[4].sValue));
                sBody = sBody.Replace("$ContactEMail$", XmlFunctions.gsXMLEncode(frsAdd[5].sValue));
            }

            sBody = sBody.Replace("$CustomerNumber$", DataMethods.gsGetDBValue(oClientInfo, "CustomerNumber", "tdCustomers", "CustomerID=" + lCustomerID));

            // Subject placeholders receive raw, unencoded values.
            sMailSubject = StringFunctions.Replace(sMailSubject, "$OrderNumber$", sOrderNo, true);
            sMailSubject = StringFunctions.Replace(sMailSubject, "$Matchcode$", sMatchcode, true);
            sMailSubject = StringFunctions.Replace(sMailSubject, "$CurrUnit$", strCurrUnit, true);
            sMailSubject = StringFunctions.Replace(sMailSubject, "$OrderSumGross$", DataTypeFunctions.gsFormatNumber(curGrossTotal, 2), true);
            sMailSubject = StringFunctions.Replace(sMailSubject, "$OrderSumNet$", DataTypeFunctions.gsFormatNumber(curNetTotal, 2), true);

            // The cart description is looked up only when the body uses $AdditionalText$.
            if (StringFunctions.InStr(-1, sBody, "$AdditionalText$", false) != 0)
            {
                string sAdditionalText = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "DescText", "tdWPShoppingCarts", "ShoppingCartID=" + lCartID);
                sBody = StringFunctions.Replace(sBody, "$AdditionalText$", XmlFunctions.gsXMLEncode(sAdditionalText), false);
            }

            //Adresse: Straße, PLZ, Ort, Land
            DynamicObject otdSalesAddress = new DynamicObject();
            // Sales-order address columns that can be used as $Name$ placeholders in the body and
            // subject.
            string[] saFields = { "SAName1", "SAName2", "SAStreet", "SAStreet2", "SACity", "SACountry", "SAPostalCode" };
            oRsUserMail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderAddresses", "OrderID=" + lOrderID);
            // If the order has no address row, the dynamic object stays empty and every field
            // below is replaced with an empty string.
            if (!oRsUserMail.EOF)
                DynamicObjectTools.gbInit(otdSalesAddress, oRsUserMail);
            // UBound gives the last index, so the loop covers all seven fields, 0 through 6. Body
            // values are encoded; subject values are not.
            for (int i = 0; i <= BasicFunctions.UBound(saFields); i++)
            {
                sBody = StringFunctions.Replace(sBody, "$" + saFields[i] + "$", XmlFunctions.gsXMLEncode(otdSalesAddress.get_sProp(saFields[i], "")), true);
                sMailSubject = StringFunctions.Replace(sMailSubject, "$" + saFields[i] + "$", otdSalesAddress.get_sProp(saFields[i], ""), true);
            }

            // With the marker present only the template body is sent. Without it, a translated
            // summary with order number, customer, net and gross amount is appended, for example
            // "100.00 EUR" when the currency unit is EUR.
            if (StringFunctions.InStr(-1, sBody, "$NoOrderValues$", false) != 0)
            {
                sBody = StringFunctions.Replace(sBody, "$NoOrderValues$", "", false);
                sbOut.bAppend(sBody);
            }
            else
            {
                sbOut.bAppend(sBody);
                sbOut.bAppend("<br><br>");
                sbOut.bAppend(Dictionary.gsTranslate(oClientInfo, "Belegnummer") + ": " + sOrderNo + "<br>");
                sbOut.bAppend(Dictionary.gsTranslate(oClientInfo, "Kunde") + ": " + XmlFunctions.gsXMLEncode(sMatchcode) + "<br>");
                sbOut.bAppend(Dictionary.gsTranslate(oClientInfo, "Betrag (netto)") + ": " + DataTypeFunctions.gsFormatNumber(curNetTotal, 2) + " " + strCurrUnit + "<br>");
                sbOut.bAppend(Dictionary.gsTranslate(oClientInfo, "Betrag (brutto)") + ": " + DataTypeFunctions.gsFormatNumber(curGrossTotal, 2) + " " + strCurrUnit + "<br>");
                sbOut.bAppend("<br><br>");
            }

            Collection colTO = new Collection();
            Collection colCC = new Collection();
            Collection colBCC = new Collection();

            string strTO = "";
            string strCC = "";
            string strBCC = "";

            // The configured recipient comes first, and template TO addresses are appended with
            // ";" separators.
            strTO = oProps.get_sProp("MailTemplateInfoTo", "");

            bool DUMMY = MailTools.gbGetTemplateAdresses(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), ref colTO, ref colCC, ref colBCC);
            foreach (dorrador.Sys.Email.EMailAddress oAddress in colTO)
            {
                if (strTO.bIsNotNullOrEmpty())
                    strTO += ";";
                strTO += oAddress.sAddress;
            }

            bool DUMMY02 = MailTools.gbGetTemplateAdresses(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), ref colTO, ref colCC, ref colBCC);
            foreach (dorrador.Sys.Email.EMailAddress oAddress in colCC)
            {
                if (strCC.bIsNotNullOrEmpty())
                    strCC += ";";
                strCC += oAddress.sAddress;
            }

            bool DUMMY03 = MailTools.gbGetTemplateAdresses(oClientInfo, oProps.get_lProp("MailTemplateInfo", 0), ref colTO, ref colCC, ref colBCC);
            foreach (dorrador.Sys.Email.EMailAddress oAddress in colBCC)
            {
                if (strBCC.bIsNotNullOrEmpty())
                    strBCC += ";";
                strBCC += oAddress.sAddress;
            }
            // Sender fallback chain: the template sender, then the order address's email, then a
            // fixed default.
            sMailFrom = DataMethods.gsGetDBValue(oClientInfo, "MailTemplateFrom", "tdMailTemplates", "MailTemplateID=" + oProps.get_lProp("MailTemplateInfo", 0));
            if (sMailFrom.bIsNullOrEmpty())
                sMailFrom = DataMethods.gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID=" + lAddressID);
            if (sMailFrom.bIsNullOrEmpty())
                sMailFrom = "info@shop.example";

            int lMailAddressID = 0;
            int lMailID = 0;

            // Result of storing the mail, with no activity data and the attachment list built
            // above.
            return MailTools.gbSaveMail(oClientInfo, ref lMailAddressID, ref lMailID, sMailFrom, strTO, strCC, strBCC, sMailSubject, sbOut.sString, 0, true, "", "", "", "", sDocumentID);
        }
    }
}
