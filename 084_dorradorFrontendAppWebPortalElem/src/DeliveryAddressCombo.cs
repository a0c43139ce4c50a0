/*
 * Lets a logged-in customer pick one of the delivery addresses stored for their own address.
 * Depending on SetShoppingCartAddress, the choice is stored in the shopping cart as the delivery
 * address (1) or the payment address (2). bDraw renders a description span and a select listing
 * the active addresses; with a non-zero setting, changing the select reloads the page with the
 * choice in the SetAddress query parameter. bExecuteCmd reads that parameter, or else the posted
 * DeliveryAddressCombo_Value field, checks that the address belongs to the logged-in address and
 * writes it to the cart, creating a cart when needed.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;
using System.Web;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	/// <summary>
	/// Summary description for DeliveryAddressCombo.
	/// </summary>
	public class DeliveryAddressCombo: WPElement
	{
	
		/// <summary>
		/// Zeichnet die klasse
		/// </summary>
		/// <param name="osHTML"></param>
		/// <returns></returns>
		public override bool bDraw(FastString osHTML)
		{
			string sText;
			string sDescFormat = "";
			string sSelectFormat = "";
			bool bShowEmpty;
			string sOptionText;
			int lSetAddress;
			string sOnChange = "";
			string sUrl = "";
			int lSelectedID = 0;
			Recordset rsData;
			int lDelAddrID;

			// Propertys holen
			if (!bReadProps())
				return false;

			sDescFormat = oProps.get_sProp("WPFormatDescExt","");
			if (sDescFormat.bIsNullOrEmpty())
				sDescFormat = oProps.get_sProp("ClassDesc","");

			sSelectFormat = oProps.get_sProp("WPFormatSelectExt","");
			if (sSelectFormat.bIsNullOrEmpty())
				sSelectFormat = oProps.get_sProp("ClassSelect","");

			bShowEmpty = oProps.get_bProp("ShowEmptyValue", false);
			lSetAddress = oProps.get_lProp("SetShoppingCartAddress", 0);

			// Adresse direkt im Warenkorb setzen?
			if (lSetAddress != 0)
			{
				// The current entry is preselected from the cart: the delivery address for setting
				// 1 and the payment address for setting 2. Any other non-zero value adds the
				// reload but preselects nothing.
				sUrl = Links.gsGetPageLink(moPortalInfo, moPage.lCurrentPageID, 0, false, "", lElementID);
				// The chosen option's value is appended to the page link after "&SetAddress=",
				// which bExecuteCmd reads first.
				sOnChange = " onchange=\"window.location='" + sUrl + "&SetAddress=' + document.getElementById('" + sElementName + "').value;\" ";

				if (lSetAddress == 1)
					lSelectedID = ShoppingCartFunctions.glGetDeliveryAddressID(moPortalInfo);
				else if (lSetAddress == 2)
					lSelectedID = ShoppingCartFunctions.glGetPaymentAddressID(moPortalInfo);
			}

			// Ausgabe der Textzeile
			sText = Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "DescText", false );

			osHTML.bAppend( "<span " );
			if (sDescFormat.bIsNotNullOrEmpty())
				osHTML.bAppend( " class=\""+sDescFormat+"\"" );
			osHTML.bAppend( " >" + sText + " </span>" );

			// Drop-Down-Box
			osHTML.bAppend("<select");
			osHTML.bAppend(" id=\""+sElementName+"\"");
			osHTML.bAppend(" name=\"DeliveryAddressCombo_Value\"");
			if (sSelectFormat.bIsNotNullOrEmpty())
				osHTML.bAppend( " class=\""+sSelectFormat+"\"" );
			osHTML.bAppend(sOnChange);
			osHTML.bAppend(">");
			
			// leerer Eintrag
			if (bShowEmpty)
			{
				sOptionText = Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "EmptyText", false );
				// The empty entry has value 0, which bExecuteCmd accepts and writes to the cart
				// unchanged.
				osHTML.bAppend("    <option value=\"0\" >"+sOptionText+"</option>"+StringFunctions.vbCrLf());
			}
			
			// bin ich eingeloggt?
			if (!moPortalInfo.oLogInInfo.bLoggedIn)
			{
				// When no one is logged in, the select is closed with at most the empty entry in
				// it, and false is returned.
				osHTML.bAppend("</select>"+StringFunctions.vbCrLf());
				return false;
			}

			// Datensätze lesen
			rsData = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo,
				"da.DeliveryAddressID, a.Name1, a.City",
				"tdDeliveryAddresses da INNER JOIN tdAddresses a ON da.DeliveryAddressID=a.AddressID ",
				"da.AddressID=" + moPortalInfo.oLogInInfo.lAddressID + " AND a.Inactive=0",
				"", "a.Name1");

			// Liste aufbauen
			while (!rsData.EOF)
			{
				lDelAddrID = rsData["DeliveryAddressID"].lValue;
				
				osHTML.bAppend("   <option value=\""+lDelAddrID.ToString()+"\"");
				
				if (lDelAddrID == lSelectedID)
					osHTML.bAppend(" selected  ");
				
				// Textzeile
				sOptionText = rsData["Name1"].sValue + " - " + rsData["City"].sValue;
				// Name and city are joined as "Name1 - City", and angle brackets are replaced by
				// entities before the text goes into the option.
				sOptionText = StringFunctions.Replace(sOptionText, "<", "&lt;", true);
				sOptionText = StringFunctions.Replace(sOptionText, ">", "&gt;", true);

				osHTML.bAppend(" >"+sOptionText+"</option>"+StringFunctions.vbCrLf());
				rsData.MoveNext();
			}

			osHTML.bAppend("</select>"+StringFunctions.vbCrLf());

			return true;		

		}//bDraw

		/// <summary>
		/// klasse ausführen
		/// </summary>
		/// <returns></returns>
		public override bool bExecuteCmd()
		{
			int lAddressID = 0;
			bool bValid = false;

			// Propertys holen
			if (!bReadProps())
				return false;

			int lSetAddress = oProps.get_lProp("SetShoppingCartAddress", 0);

			// Adresse aus der URL oder dem Formular
			lAddressID = DataTypeFunctions.glCInt(moPortalInfo.oRequest.QueryString["SetAddress"]);
			// The query parameter wins; the form field is read only when SetAddress yields 0.
			if (lAddressID == 0)
				lAddressID = DataTypeFunctions.glCInt(moPortalInfo.oRequest.Form["DeliveryAddressCombo_Value"]);

			// gehört die Lieferadresse zur eingeloggten Adresse?
			if (lAddressID != 0 && moPortalInfo.oLogInInfo.bLoggedIn)
				bValid = DataMethods.gbDBExists(moPortalInfo.oClientInfo, "AddressID", "tdDeliveryAddresses",
					"AddressID=" + moPortalInfo.oLogInInfo.lAddressID + " AND DeliveryAddressID=" + lAddressID);
			else if (lAddressID == 0)
				bValid = true;

			// A non-zero ID is accepted only for a logged-in user who owns it in
			// tdDeliveryAddresses, while 0 is always accepted. A non-zero ID without a login
			// leaves bValid false, so nothing changes and true is still returned.
			if (bValid)
			{
				// Warenkorb
				int lShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(moPortalInfo);
				// A cart is created when none exists yet, so the address has somewhere to be
				// stored; with setting 0 this still happens, but no address is written.
				if (lShoppingCartID == 0)
					lShoppingCartID = ShoppingCartFunctions.glCreateShoppingCart(moPortalInfo);

				if (lSetAddress == 1)
					ShoppingCartFunctions.gbSetDeliveryAddressID(moPortalInfo, lAddressID);
				else if (lSetAddress == 2)
					ShoppingCartFunctions.gbSetPaymentAddressID(moPortalInfo, lAddressID);
			}
			
			return true;		
		
		}//bExecuteCmd
	}
}
