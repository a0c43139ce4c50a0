/*
 * Lets a shopper redeem a coupon number. bDraw renders a post form back to the current page: its
 * text field, named after the element, carries the number, and its hidden txtWebPortalCmd field
 * holds this element's ID. bExecuteCmd reads that field and checks the number with
 * Coupons.glCheckCoupon and against the current cart. It then checks the minimum order value,
 * raises a before-event and finally adds the coupon to the cart. Every outcome is reported through
 * element texts looked up by key, and bOnInsertNewElement seeds the default German texts for those
 * keys.
 */
using dorrador.BusinessTasks.Sales.Coupons;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.Shop;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
	/// <summary>
	/// Summary description for AddCoupon.
	/// </summary>
	public class AddCoupon : WPElement
	{
		/// <summary>
		/// elementklasse zeichnen
		/// </summary>
		/// <param name="osHTML">HTML Ausgabe</param>
		/// <returns></returns>
		public override bool bDraw( FastString osHTML )
		{				

			// bReadProps fills oProps; when it fails, nothing is written to osHTML.
			if ( !bReadProps() )
				return false;

			// property
			string sButtonFormat = oProps.get_sProp( "WPFormatButtonExt", "" );
			// The ...Ext property takes precedence and the Class... property is used only when it
			// is empty; with both empty, no class attribute is emitted.
			if ( sButtonFormat.bIsNullOrEmpty() )
				sButtonFormat = oProps.get_sProp( "ClassButton", "" );

			string sInputFormat = oProps.get_sProp( "WPFormatInputExt", "" );
			if ( sInputFormat.bIsNullOrEmpty() )
				sInputFormat = oProps.get_sProp( "ClassInput", "" );

			// The form posts to the page being shown, so the submitted value comes back to this
			// element's bExecuteCmd on the same page.
			string sPostLink = Links.gsGetPageLink( moPortalInfo, moPage.lCurrentPageID );

			// Formular
			osHTML.bAppend( "<form method=\"post\" action=\"" + sPostLink + "\" " );
			osHTML.bAppend( " id=\"" + sElementName + "\" " );
			osHTML.bAppend( " >" + StringFunctions.vbCrLf() );

			// Feld für die Gutscheinnummer
			osHTML.bAppend( "<input type=\"text\" " );
			osHTML.bAppend( " id=\"" + sElementName + "_Input\"" );
			// The name sElementName + "_Value" must match the key that bExecuteCmd reads from
			// Request.Form.
			osHTML.bAppend( " name=\"" + sElementName + "_Value\"" );

			if ( sInputFormat.bIsNotNullOrEmpty() )
				osHTML.bAppend( " class=\"" + sInputFormat + "\"" );

			osHTML.bAppend( "/>" + StringFunctions.vbCrLf() );

			// Button
			string sButtonText = Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "ButtonText", false );
			osHTML.bAppend( "<input type=\"submit\" value=\"" + sButtonText + "\"" );
			osHTML.bAppend( " id=\"" + sElementName + "_Button\"" );				

			if ( sButtonFormat.bIsNotNullOrEmpty() )
				osHTML.bAppend( " class=\"" + sButtonFormat + "\"" );
			
			// The submit button's name carries lElementID, and its onclick calls
			// OnCouponSubmitClick, passing the button's own id.
			osHTML.bAppend( " name=\"" + "SubmitWebPortalCmd_" + lElementID.ToString() + "\" " );
			osHTML.bAppend( " onclick=\"" + "OnCouponSubmitClick('" + sElementName + "_Button')\" " );
			osHTML.bAppend( ">" + StringFunctions.vbCrLf() );

			// einige Felder müssen im Formular aufgenommen werden
			osHTML.bAppend( "<input type=\"hidden\" name=\"txtShoppingCartID\" value=\"" + Toolfunctions.glGetWebPortalParam( moPortalInfo, "ShoppingCartID" ) + "\" >" + StringFunctions.vbCrLf() );
			// Posted with the form, next to the cart ID read from the ShoppingCartID portal
			// parameter; its value is mlElementID.
			osHTML.bAppend( "<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + mlElementID.ToString() + "\" >" + StringFunctions.vbCrLf() );

			osHTML.bAppend( "</form>" + StringFunctions.vbCrLf() );

			// Script-Datei
			moPortalInfo.gbAddHeaderScriptInclude( "/web/wfWebPortalTools.js" );

			return true;

		} // bDraw		


		/// <summary>
		/// Elementklasse ausführen
		/// </summary>
		/// <returns></returns>
		public override bool bExecuteCmd()
		{

			// Propertys holen
			if ( !bReadProps() )
				return false;

			// gutscheinnummer holen
			string sCouponNumber = moPortalInfo.oRequest.Form[sElementName + "_Value"];

			// Gutscheinnnummer leer?
			if ( sCouponNumber.bIsNullOrEmpty() )
			{
				// An empty entry only records the ErrTextNone message; true is still returned, as
				// on every other rejection below.
				moPortalInfo.oClientInfo.oErrors.bAdd( Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "ErrTextNone", false ) );
				return true;
			}


            // gutscheinnummer prüfen
            CouponMethods.wfSalesCouponErrors lRetErr = Coupons.glCheckCoupon( moPortalInfo, sCouponNumber );

            // ist der Gutschein in dieser Bestellung schon vorhanden?
            // (beim Multinutzungsgutschein kann ein Coupon mehrfach gleichzeitig eingelöst werden)
            Recordset oFindCo = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo, "NumberID, MultiUse", "tdCouponNumbers INNER JOIN tdCoupons ON tdCoupons.CouponID=tdCouponNumbers.CouponID",
                                                    "CouponNumber=" + sCouponNumber.gs2Sql());
            // When the number exists, glCheckCoupon's result is replaced by wfErrUsed if the
            // coupon is already in the current cart. Only the first returned row's MultiUse and
            // NumberID are read.
            if( !oFindCo.EOF )
            {
                int ShoppingCartID = ShoppingCartFunctions.glGetCurrentShoppingCart(moPortalInfo);
                // MultiUse coupons are matched against cart positions by the coupon number string
                // through a join; single-use coupons are matched by the NumberID of the found row.
                if( oFindCo["MultiUse"].lValue == 1 )
                {
                    //Multiuse-Gutschein
                    if (DataMethods.gbDBExists(moPortalInfo.oClientInfo, "1", "tdWPShoppingCartPos SCP INNER JOIN tdCouponNumbers CN ON CN.NumberID = SCP.CouponNumberID",
                                               "SCP.ShoppingCartID = " + ShoppingCartID + " AND CN.CouponNumber = " + sCouponNumber.gs2Sql()))
                        lRetErr = CouponMethods.wfSalesCouponErrors.wfErrUsed;
                }
                else
                {
                    //Einmalgutschein
                    if (DataMethods.gbDBExists(moPortalInfo.oClientInfo, "1", "tdWPShoppingCartPos", "ShoppingCartID=" + ShoppingCartID + " AND CouponNumberID=" + oFindCo["NumberID"].lValue))
                        lRetErr = CouponMethods.wfSalesCouponErrors.wfErrUsed;
                }
            }


			// gutscheinnummer nicht gefunden
			if ( lRetErr != CouponMethods.wfSalesCouponErrors.wfNoError )	
			{
				// passende fehlermeldung
				string sText = "ErrTextFail";
				// Only wfErrExpired and wfErrUsed have their own texts; any other non-success
				// result keeps ErrTextFail. Example: glCheckCoupon reports expired, but the number
				// is already in the cart, so lRetErr became wfErrUsed and ErrTextUsed is shown.
				switch ( lRetErr )
				{
					case CouponMethods.wfSalesCouponErrors.wfErrExpired : sText = "ErrTextExpired"; break;
					case CouponMethods.wfSalesCouponErrors.wfErrUsed : sText = "ErrTextUsed"; break;
				}
				
				moPortalInfo.oClientInfo.oErrors.bAdd( Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, sText, false ) );
				return true;
			}

			// ist der minimale Bestellwert erreicht?
			if ( !Coupons.gbCheckCouponMinPosSum( moPortalInfo, sCouponNumber ) )
			{
				// Reached only after the number has passed both checks above.
				moPortalInfo.oClientInfo.oErrors.bAdd( Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "ErrTextMinPosSum", false ) );
				return true;
			}		

			// Events
            DynamicObject sEventParams = new DynamicObject();
			sEventParams.set_Prop( "WPElement", this );
			sEventParams.set_Prop( "PortalInfo", moPortalInfo );
            sEventParams.set_Prop( "CouponNumber", sCouponNumber );
			// Handlers receive this element, the portal info and the number. If one sets Return to
			// true, the coupon is not added here and the handler's Result (default false) is
			// returned.
			SysEvents.gbRaiseBeforeEventObject( moPortalInfo.oClientInfo, "WPElement_AddCoupon", "AddCoupon", "", sEventParams );			
			if ( sEventParams.get_bProp( "Return", false ) )
				return sEventParams.get_bProp( "Result", false );

			// gutschein einfügen
            bool bInserted = Coupons.gbAddCouponToCart( moPortalInfo, sCouponNumber );
			
			// aktion erfolgreich?			
			if ( !bInserted )			
			{
				// The generic ErrTextFail is added only while the error list is still empty, so it
				// is not added on top of a message already recorded during the add.
				if ( moPortalInfo.oClientInfo.oErrors.lCount() == 0 )
					moPortalInfo.oClientInfo.oErrors.bAdd( Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "ErrTextFail", false ) );
				
				return true;
			}

			// wenn eingefügt --> Infotext setzen
			string sInfoText = Toolfunctions.gsGetElementText( moPortalInfo, mlElementID, "InfoTextOK", false );
			// Success is reported as an info text rather than as an error entry.
			Toolfunctions.gbSetInfoText( moPortalInfo, sInfoText );

			return true;
		} // bExecuteCmd


		/// <summary>
		/// neues Element wurde eingefügt
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <returns></returns>
		public override bool bOnInsertNewElement( ClientInfo oClientInfo )
		{
			// Texte
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "ButtonText", "Einlösen", false );
			// Each key set here matches a key read by bDraw or bExecuteCmd, with the same false
			// last argument used in those reads.
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "InfoTextOK", "Der Gutschein wurde hinzugefügt.", false );
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "ErrTextNone", "Bitte geben Sie eine Gutscheinnummer an.", false );
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "ErrTextFail", "Die Gutscheinnummer wurde nicht erkannt, bitte prüfen Sie die Eingabe.", false );
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "ErrTextExpired", "Dieser Gutschein ist leider abgelaufen.", false );
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "ErrTextUsed", "Dieser Gutschein wurde bereits verwendet und kann nicht nochmals eingelöst werden.", false );
			EditTools.gbSetElementTextTrans( oClientInfo, mlElementID, "ErrTextMinPosSum", "Der Mindestbestellwert für den Gutschein wurde noch nicht erreicht.", false );

			return true;
		} // bOnInsertNewElement
	}
}
