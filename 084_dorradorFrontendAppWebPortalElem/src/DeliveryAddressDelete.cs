/*
 * Renders a post-back form with a delete button for the delivery or payment address held in the
 * shopping cart, and removes that address when the form is submitted. bDraw writes the hidden
 * fields txtCmd=DELETE and txtWebPortalCmd (this element's ID). bExecuteCmd then checks the login,
 * the DELETE command and that tdDeliveryAddresses links the cart address to the logged-in address.
 * Customer default references to the address are cleared first, or deletion is refused if
 * DefaultAddresses is set. The address is then set inactive or deleted, depending on
 * AddressAction, and the cart slot is reset to 0.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Shop;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	/// <summary>
	/// dorrador.FrontendApp.WebPortal-Element zum Löschen einer Zuordnungsadresse
	/// </summary>
	public class DeliveryAddressDelete : WPElement
	{
		/// <summary>
		/// Builds the form markup; returns false without writing anything when the element
		/// properties cannot be read.
		/// </summary>
		public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
		{
			// Properties must be loaded before oProps is read below.
			if (!bReadProps()) return false;

			var oProps = this.oProps;
			string sClass, sClassButton;
			// An extended format class takes precedence; the plain Class property is only a
			// fallback when WPFormatExt is empty.
			sClass = oProps.get_sProp("WPFormatExt", "");
			if (sClass.bIsNullOrEmpty()) sClass = oProps.get_sProp("Class", "");
			sClassButton = oProps.get_sProp("WPFormatButtonExt", "");
			if (sClassButton.bIsNullOrEmpty()) sClassButton = oProps.get_sProp("ClassButton", "");

			osHTML.bAppend("<div");
			osHTML.bAppend(" id=\"" + sElementName + "\"");
			if (sClass.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClass + "\"");
			osHTML.bAppend(">" + StringFunctions.vbCrLf());

			// The form posts back to the current page, so the request returns to this element's
			// bExecuteCmd.
			string sLinkTarget = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0);
			osHTML.bAppend("<form id=\"frm" + this.sElementName + "\"  method=\"post\" action=\"" + sLinkTarget + "\">");

			// Child elements are drawn inside the form so that their inputs are submitted together
			// with the button.
			bDrawChildElements(osHTML);

			// Schaltfläche Löschen
			string sCaption = Toolfunctions.gsGetElementText(moPortalInfo, this.mlElementID, "CmdSend", false);
			// A caption configured for CmdSend wins; otherwise the translated default "Löschen" is
			// used.
			if (sCaption.bIsNullOrEmpty())
				sCaption = Dictionary.gsTranslate(moPortalInfo.oClientInfo, "Löschen", moPortalInfo.sLanguage);

			osHTML.bAppend("<input type=\"submit\" value=\"" + sCaption + "\"");
			if (sClassButton.bIsNotNullOrEmpty()) osHTML.bAppend(" class=\"" + sClassButton + "\"");

			osHTML.bAppend(">");
			// bExecuteCmd rejects any post whose txtCmd is not exactly DELETE.
			osHTML.bAppend("<input type=\"hidden\" name=\"txtCmd\" value=\"DELETE\" >");
			osHTML.bAppend("<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + this.mlElementID.ToString() + "\" >");
			osHTML.bAppend("</form>");
			osHTML.bAppend("</div>" + StringFunctions.vbCrLf());

			return true;
		}

		public override bool bExecuteCmd()
		{
			var oClientInfo = moPortalInfo.oClientInfo;

			// Properties must be loaded before moProps is used for AddressType and AddressAction.
			if (!bReadProps()) return false;

			// Addressbenutzung wurden in dieser Sitzung noch nicht gesetzt?
			if (moPortalInfo.oLogInInfo.lAddressID == 0)
			{
				// A login address ID of 0 means no login address is known, so there is no owner to
				// check the link against.
				string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Bitte melden Sie sich an, um diese Aktion auszuführen", moPortalInfo.sLanguage);
				oClientInfo.oErrors.bAdd(sErrMsg);
				return false;
			}

			// Befehlsübermittlung checken
			string sCmd = moPortalInfo.oRequest.Form["txtCmd"];
			if (sCmd != "DELETE")
			{
				string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Fehler beim Übermitteln des Befehls", moPortalInfo.sLanguage);
				oClientInfo.oErrors.bAdd(sErrMsg);
				return false;
			}

			int lAddressType = moProps.get_lProp("AddressType", 0);   // 0 = Anlieferanschrift, 1 = Rechnungsanschrift
			int lAddressAction = moProps.get_lProp("AddressAction", 0); // 0 = Addresse auf inaktiv setzen, 1 = Addresse löschen 

			int lAddressID = 0;
			// The address to delete comes from the cart's session slot, not from the request; any
			// AddressType other than 0 or 1 is rejected.
			if (lAddressType == 0) lAddressID = ShoppingCartFunctions.glGetDeliveryAddressID(moPortalInfo);
			else if (lAddressType == 1) lAddressID = ShoppingCartFunctions.glGetPaymentAddressID(moPortalInfo);
			else
			{
				string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Unbekannter Adresstyp", moPortalInfo.sLanguage);
				oClientInfo.oErrors.bAdd(sErrMsg);
				return false;
			}

			// Zuordnung vorhanden?
			string sWhere = "AddressID=" + moPortalInfo.oLogInInfo.lAddressID.ToString() + " AND DeliveryAddressID=" + lAddressID.ToString();

			// The login address must be linked to the cart address in tdDeliveryAddresses; without
			// that row nothing is changed.
			if (!DataMethods.gbDBExists(oClientInfo, "AddressID", "tdDeliveryAddresses", sWhere, wfEnumDataSources.wfDataSourceData))
			{
				string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Diese Adresse ist nicht zugeordnet", moPortalInfo.sLanguage);
				oClientInfo.oErrors.bAdd(sErrMsg);
				return false;
			}

			// With DefaultAddresses set, an address used as a customer default blocks deletion;
			// otherwise the default reference is set to NULL before deletion.
			bool bDefaultAddresses = moProps.get_bProp("DefaultAddresses", false);

			// Prüfen ob die Addresse zum loginUser als Standard gesetzt wurde.
			// Falls ja NULL in DefaultShipmentAddress oder DefaultPaymentAddress setzen, damit die Adresse gelöscht werden kann.
			if (DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "DefaultShipmentAddress=" + (lAddressID).ToString(), wfEnumDataSources.wfDataSourceData))
			{
				if (bDefaultAddresses)
				{
					string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Diese Adresse ist beim Kunden als Standardlieferanschrift zugeordnet und kann daher nicht gelöscht werden.",
										 moPortalInfo.sLanguage);
					oClientInfo.oErrors.bAdd(sErrMsg);
					return false;
				}
				// Clears the shipment default on every tdCustomers row that points to this
				// address.
				DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", "DefaultShipmentAddress=NULL", "DefaultShipmentAddress=" + (lAddressID).ToString());
			}

			if (DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomers", "DefaultPaymentAddress=" + (lAddressID).ToString(), wfEnumDataSources.wfDataSourceData))
			{
				if (bDefaultAddresses)
				{
					string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Diese Adresse ist beim Kunden als Standardrechnungsanschrift zugeordnet und kann daher nicht gelöscht werden.",
										 moPortalInfo.sLanguage);
					oClientInfo.oErrors.bAdd(sErrMsg);
					return false;
				}
				DataMethods2.glDBUpdate(oClientInfo, "tdCustomers", "DefaultPaymentAddress=NULL", "DefaultPaymentAddress=" + (lAddressID).ToString());
			}


			// Addresse löschen
			sWhere = "AddressID=" + (lAddressID).ToString();
			// Action 0 keeps the row and sets InActive=-1; action 1 removes it through the entity
			// layer.
			if (lAddressAction == 0)
				DataMethods2.glDBUpdate(oClientInfo, "tdAddresses", "InActive=-1", sWhere);
			else if (lAddressAction == 1)
			{
				string sErrorMsg = "";
				// On failure the entity layer's own error text is passed to the user.
				if (!EntitiesT.gbDeleteEntity(oClientInfo, "Addresses", lAddressID, ref sErrorMsg))
				{
					oClientInfo.oErrors.bAdd(sErrorMsg);
					return false;
				}
			}
			else
			{
				string sErrMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Unbekannter Aktionstyp", moPortalInfo.sLanguage);
				oClientInfo.oErrors.bAdd(sErrMsg);
				return false;
			}
			// Adresse in Sitzungsspeicher löschen
			if (lAddressType == 0) ShoppingCartFunctions.gbSetDeliveryAddressID(moPortalInfo, 0);
			else if (lAddressType == 1) ShoppingCartFunctions.gbSetPaymentAddressID(moPortalInfo, 0);

			// The success text is only set after the cart slot has been reset.
			string sMsg = Dictionary.gsTranslateUserLanguage(oClientInfo, "Die Adresse wurde gelöscht.", moPortalInfo.sLanguage);
			dorrador.FrontendApp.WebPortal.Base.Toolfunctions.gbSetInfoText(moPortalInfo, sMsg);

			return true;
		}
	}
}
