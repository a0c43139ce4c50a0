/*
 * Renders a PayPal Plus payment wall for the current shopping cart as a page element. It reads the
 * element's properties and stops early, quietly, if credentials or a cart are missing. Otherwise
 * it gets an access token, creates a payment through PPPlusTools and saves the resulting settings.
 * Finally it emits a placeholder div and a script that starts the PayPal Plus widget with the
 * payment's approval URL.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using PayPal.Api;
using System.Collections.Generic;
using System.Net;

namespace dorrador.FrontendApp.WebPortal.Elements.PPPlus
{
  public class PPPlusWall:WPElement
  {

    /// <summary>
    /// Returns false only when the element properties cannot be read. Every other early exit
    /// returns true, so the rest of the page still renders.
    /// </summary>
    public override bool bDraw(FastString osHTML)
    {
      if (!bReadProps())
        return false;

      // ServicePointManager is process-wide, so this TLS 1.2 setting applies to all later outbound
      // connections, not only PayPal calls.
      ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

      // Variablen deklarieren
      string sPayPalClientID = string.Empty;
      string sPayPalClientSecret = string.Empty;
      string sAccessToken = string.Empty;
      string sCountryCode = string.Empty;
      string sCultureInfo = string.Empty;
      string sApprovalUrl = string.Empty;
      string sToken = string.Empty;
      string sStockRoom = string.Empty;
      int lShoppingCartID;
      int lConfirmationPageID;
      int lContinueElementID;
      string sContinueElementName = string.Empty;
      int lContinueElementPageID = 0;
      bool bSandbox;
      bool bLogging;
      bool bUseBillingAddress;
      string sContinueButtonHidden = string.Empty;
      string sTransactionDescription= string.Empty;
      Payment oPayment = null;

      lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(moPortalInfo);

      DynamicObject oProps = base.oProps;
      sPayPalClientID = oProps.get_sProp("PPPClientID", "");
      sPayPalClientSecret = oProps.get_sProp("PPPSecret", "");
      bSandbox = oProps.get_bProp("Sandbox", false);
      bLogging = oProps.get_bProp("Logging", false);
      lContinueElementID = oProps.get_lProp("ContinueElementID", 0);
      sTransactionDescription = oProps.get_sProp("TransactionDescription","");
      lConfirmationPageID = oProps.get_lProp("ConfirmationPageID", 0);
      bUseBillingAddress = oProps.get_bProp("UseBillingAddress", false);

      // A missing client ID shows a hint only in edit mode. Visitors get no output from this
      // element.
      if (string.IsNullOrEmpty(sPayPalClientID))
      {
        if (moPortalInfo.bInEditMode)
          osHTML.bAppend("{ Bitte geben Sie bei dem Element " + base.sElementName + " eine PayPal Client ID ein }");

        return true;
      }

      if (string.IsNullOrEmpty(sPayPalClientSecret))
      {
        if (moPortalInfo.bInEditMode)
          osHTML.bAppend("{ Bitte geben Sie bei dem Element " + base.sElementName + " ein PayPal Secret ein }");

        return true;
      }

      // A cart ID of 0 means there is no cart. A translated error is queued instead of creating a
      // payment.
      if (lShoppingCartID == 0)
      {
        moPortalInfo.oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslateUserLanguage(moPortalInfo.oClientInfo, "Aktuell existiert kein Warenkorb. Bitte legen Sie einen Artikel in den Warenkorb", moPortalInfo.sLanguage));
        return true;
      }   

      if (lContinueElementID > 0)
      {
        // The name is only looked up for an allowed element. It becomes the DOM id of the continue
        // button in the widget options.
        if (WPElement.gbElementIsAllowed(moPortalInfo, lContinueElementID))
          sContinueElementName = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + lContinueElementID.ToString());
      }

      // Länder-Kürzel aus der Addresse des Warenkorbs holen
      sCountryCode = PPPlusTools.gsGetCountry(moPortalInfo, lShoppingCartID, bUseBillingAddress);

      sCultureInfo = PPPlusTools.gsGetCulturInfo(moPortalInfo);

      if (bLogging)
        PPPlusTools.gLogSysEvent(moPortalInfo, "INFO", "PPPlusWall.bDraw", "LOGGING START");

      // Access-Token holen
      sAccessToken = PPPlusTools.gsGetAccessToken(moPortalInfo, bLogging, sPayPalClientID, sPayPalClientSecret, bSandbox);
      // An empty token ends rendering without output, so no payment is created.
      if (string.IsNullOrEmpty(sAccessToken))
        return true;

      // Since this starts at 0, the current page ID is passed on to the payment creation.
      if(lContinueElementPageID == 0)
        lContinueElementPageID = moPage.lCurrentPageID;

      // neue Payment erstellen
      oPayment = PPPlusTools.goCreatePayment(moPortalInfo, sAccessToken, lShoppingCartID, lConfirmationPageID, lContinueElementPageID, lElementID, bUseBillingAddress, bLogging, bSandbox, sTransactionDescription);

      // A failed payment creation leaves the element empty.
      if (oPayment == null)
        return true;

      // The approval URL feeds the widget, and the payment id is stored as the token.
      sApprovalUrl = oPayment.GetApprovalUrl();
      sToken = oPayment.id;

      // The settings are saved before any markup is written, so they exist whenever the widget is
      // shown.
      PPPlusTools.gSavePPPlusSettings(moPortalInfo, sPayPalClientID,
                                                    sPayPalClientSecret,
                                                    bLogging,
                                                    bSandbox,
                                                    sToken,
                                                    lShoppingCartID,
                                                    sStockRoom);

      osHTML.bAppend("<script src=\"https://www.paypalobjects.com/webstatic/ppplus/ppplus.min.js\" type=\"text/javascript\"></script>");
      // The div id and the "placeholder" option both use the element name, so the widget can find
      // its container.
      osHTML.bAppend("<div id=\"" + base.sElementName + "\"></div>");

      osHTML.bAppend("<script type=\"application/javascript\">");
      osHTML.bAppend("var ppp = PAYPAL.apps.PPP({");
      osHTML.bAppend("\"approvalUrl\": \"" + sApprovalUrl + "\",");
      osHTML.bAppend("\"placeholder\": \"" + base.sElementName + "\",");
      osHTML.bAppend("\"mode\": \"" + (bSandbox ? "sandbox" : "live") + "\",");

      // Places the continue button outside the widget, where the page supplies it.
      osHTML.bAppend("\"buttonLocation\":\"outside\",");

      // Den clientseitigen Button kann über die ID festgelegt werden
      if (!string.IsNullOrEmpty(sContinueElementName))
      {
        // The same element id is used to both disable and enable continuing.
        osHTML.bAppend("\"disableContinue\":\"" + sContinueElementName + "\",");
        osHTML.bAppend("\"enableContinue\":\"" + sContinueElementName + "\",");
      }

      osHTML.bAppend("\"language\":\"" + sCultureInfo + "\",");
      // This is the last entry, so it has no trailing comma, which keeps the object literal valid.
      osHTML.bAppend("\"country\": \"" + sCountryCode + "\"");
      osHTML.bAppend("});");
      osHTML.bAppend("</script>");

      return true;
    }

  }

}
