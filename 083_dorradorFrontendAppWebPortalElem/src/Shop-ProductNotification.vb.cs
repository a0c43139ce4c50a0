/*
 * Renders a form that registers an e-mail address to be notified about a product, or about one of
 * its variants, and stores what that form posts. bDraw writes a form that posts back to the
 * current page. The form holds an e-mail input, a submit button and hidden ProductID, VariantID
 * and txtWebPortalCmd fields, and the last one carries this element's ID. bExecuteCmd checks the
 * posted product and address. It then updates a matching open registration in
 * tdWPProductNotifications or inserts a new one, and after a successful save it sets the info
 * text, sends two mails and creates a task. bOnInsertNewElement fills in default texts and
 * properties when the element is first created.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.FrontendApp.WebPortal.Base;
using static dorrador.FrontendApp.WebPortal.Base.Toolfunctions;
using dorrador.FrontendApp.WebPortal.Shop;
using static dorrador.Sys.Data.DataMethods;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.FrontendApp.WebPortal.Elements.Shop
{
    public class ProductNotification : WPElement
    {
        /// <summary>
        /// Returns false only when the properties cannot be read. With no product in the portal
        /// parameters it returns true without writing any HTML, so the page still renders.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            ClientInfo oClientInfo = this.moPortalInfo.oClientInfo;

            if (!this.bReadProps())
                return false;

            int lProductID = glGetWebPortalParam(this.moPortalInfo, "ProductID");
            int lVariantID = 0;

            if (lProductID == 0)
                return true;

            // The variant is read only when the WithVariants property is set; otherwise it stays
            // 0. bExecuteCmd tests the same property, so the hidden VariantID field and the code
            // that reads it stay in step.
            if (this.oProps.get_bProp("WithVariants", false))
                lVariantID = glGetWebPortalParam(this.moPortalInfo, "VariantID");

            // A variant that does not belong to the product falls back to 0. For example,
            // ProductID 12 with VariantID 5 and no matching tdProductVariants row is treated as
            // the product itself.
            if (lVariantID > 0 && !gbDBExists(this.moPortalInfo.oClientInfo, "ProductID", "tdProductVariants", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString()))
                lVariantID = 0;

            // For each CSS class, the WPFormat* property wins, and the older Class* property is
            // read only when it is empty. When both are empty, no class attribute is written.
            string sClassContainer = this.oProps.get_sProp("WPFormatContainer", "");
            if (sClassContainer.bIsNullOrEmpty())
                sClassContainer = this.oProps.get_sProp("ClassContainer", "");
            string sClassInputContainer = this.oProps.get_sProp("WPFormatInputContainer", "");
            if (sClassInputContainer.bIsNullOrEmpty())
                sClassInputContainer = this.oProps.get_sProp("ClassInputContainer", "");
            string sClassLabel = this.oProps.get_sProp("WPFormatLabel", "");
            if (sClassLabel.bIsNullOrEmpty())
                sClassLabel = this.oProps.get_sProp("ClassLabel", "");
            string sClassInput = this.oProps.get_sProp("WPFormatInput", "");
            if (sClassInput.bIsNullOrEmpty())
                sClassInput = this.oProps.get_sProp("ClassInput", "");
            string sClassButtonContainer = this.oProps.get_sProp("WPFormatButtonContainer", "");
            if (sClassButtonContainer.bIsNullOrEmpty())
                sClassButtonContainer = this.oProps.get_sProp("ClassButtonContainer", "");
            string sClassButton = this.oProps.get_sProp("WPFormatButton", "");
            if (sClassButton.bIsNullOrEmpty())
                sClassButton = this.oProps.get_sProp("ClassButton", "");

            // The form posts to the link of the page currently being rendered, so the submission
            // comes back to the same page.
            string sFormAction = Links.gsGetPageLink(this.moPortalInfo, this.moPage.lCurrentPageID);


            // Every id is built from sElementName plus a fixed suffix (_container, -form,
            // _input_container, _label, _input, _button_container, _button).
            osHTML.bAppend("<div");
            osHTML.bAppend(" id=\"" + this.sElementName + "_container\"");
            if (sClassContainer.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sClassContainer + "\"");
            osHTML.bAppend(">");

            osHTML.bAppend("<form method=\"post\" action=\"" + sFormAction + "\" ");
            osHTML.bAppend(" id=\"" + this.sElementName + "-form\" ");
            osHTML.bAppend(">");

            // Eingabefeld
            osHTML.bAppend("<div");
            osHTML.bAppend(" id=\"" + this.sElementName + "_input_container\"");
            if (sClassInputContainer.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sClassInputContainer + "\"");
            osHTML.bAppend(">");

            string sInputLabelText = this.gsGetShortText("InputLabelText");
            // The label is written only when the InputLabelText text is not empty, and its for
            // attribute points at the input's id.
            if (sInputLabelText.bIsNotNullOrEmpty())
            {
                osHTML.bAppend("<label for=\"" + this.sElementName + "_input\"");
                osHTML.bAppend(" id=\"" + this.sElementName + "_label\"");
                if (sClassLabel.bIsNotNullOrEmpty())
                    osHTML.bAppend(" class=\"" + sClassLabel + "\"");
                osHTML.bAppend(">");
                osHTML.bAppend(this.gsGetShortText("InputLabelText"));
                osHTML.bAppend("</label>");
            }

            string sInputPlaceholder = this.gsGetShortText("InputPlaceholder");

            string sEMailValue = "";
            // Prefilling needs both the property and a logged-in user. When the login has a
            // contact (ContactID > 0), the contact's e-mail is used; otherwise the e-mail of the
            // login's address is used.
            if(this.oProps.get_bProp("PrefillEMailFromLoggedInUser", false) && this.moPortalInfo.oLogInInfo.bLoggedIn)
            {
                if (this.moPortalInfo.oLogInInfo.lContactID > 0)
                    sEMailValue = gsGetDBValue(oClientInfo, "EMail", "tdContacts", "ContactID=" + this.moPortalInfo.oLogInInfo.lContactID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                    sEMailValue = gsGetDBValue(oClientInfo, "EMail", "tdAddresses", "AddressID=" + this.moPortalInfo.oLogInInfo.lAddressID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // The field name EMailAddress is the request parameter that bExecuteCmd reads.
            osHTML.bAppend("<input type=\"email\" name=\"EMailAddress\" autocomplete=\"off\"");
            osHTML.bAppend(" id=\"" + this.sElementName + "_input\""); //id="">
            if (sClassInput.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sClassInput + "\"");  //class="">

            if (sEMailValue.bIsNotNullOrEmpty())
                osHTML.bAppend(" value=\"" + sEMailValue + "\"");

            if (sInputPlaceholder.bIsNotNullOrEmpty())
                osHTML.bAppend(" placeholder=\"" + sInputPlaceholder + "\"");

            // The browser-side required attribute is optional. bExecuteCmd rejects an empty or
            // badly formed address either way.
            if (this.oProps.get_bProp("SetRequiredAttribute", false))
                osHTML.bAppend(" required");

            osHTML.bAppend(">");

            osHTML.bAppend("</div>");

            //Button
            osHTML.bAppend("<div");
            osHTML.bAppend(" id=\"" + this.sElementName + "_button_container\"");
            if (sClassButtonContainer.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sClassButtonContainer + "\"");
            osHTML.bAppend(">");

            string sTextButton = gsGetElementText(this.moPortalInfo, this.mlElementID, "TextButton", false);

            osHTML.bAppend("<button type=\"submit\"");
            osHTML.bAppend(" id=\"" + this.sElementName + "_button\"");
            if (sClassButton.bIsNotNullOrEmpty())
                osHTML.bAppend(" class=\"" + sClassButton + "\"");
            osHTML.bAppend(">");
            osHTML.bAppend(sTextButton);
            osHTML.bAppend("</button>");

            osHTML.bAppend("</div>");

            osHTML.bAppend("<input type=\"hidden\" name=\"ProductID\" value=\"" + lProductID.ToString() + "\">");

            if (this.oProps.get_bProp("WithVariants", false))
                osHTML.bAppend("<input type=\"hidden\" name=\"VariantID\" value=\"" + lVariantID.ToString() + "\">");

            // The hidden txtWebPortalCmd field sends this element's ID along with the post.
            osHTML.bAppend("<input type=\"hidden\" name=\"txtWebPortalCmd\" value=\"" + this.mlElementID.ToString() + "\">");
            osHTML.bAppend("</form>");
            osHTML.bAppend("</div>");


            return true;
        }


        /// <summary>
        /// Returns false after adding an error for an unreadable configuration, an unknown or
        /// inactive product, or an invalid address. Once those checks pass it returns true, even
        /// when the save fails and only an error message is added.
        /// </summary>
        public override bool bExecuteCmd()
        {

            ClientInfo oClientInfo = this.moPortalInfo.oClientInfo;

            if (!this.bReadProps())
                return false;

            int lProductID = DataTypeFunctions.glCInt(this.moPortalInfo.oRequest.Params.Get("ProductID"));
            // The posted address is cut to at most 80 characters before it is checked and stored.
            string sEmailAddress = StringFunctions.Left(this.moPortalInfo.oRequest.Params.Get("EMailAddress"), 80);

            // The product must exist, must not be inactive (InActive=0) and must have a
            // tdWebshopProducts row. A missing or non-numeric ProductID is converted to 0 and is
            // rejected here.
            if (lProductID == 0 || !gbDBExists(oClientInfo, "p.ProductID", "tdProducts p INNER JOIN tdWebshopProducts wsp ON wsp.ProductID=p.ProductID", "p.ProductID=" + lProductID.ToString() + " AND p.InActive=0"))
            {
                oClientInfo.oErrors.bAdd(this.gsGetShortText("ProductError"));
                return false;
            }

            // The error text may contain $EMailAddress$, which is replaced with the address that
            // was entered.
            if (!BasicFunctions.gbCheckEmailAdress(sEmailAddress) || sEmailAddress.bIsNullOrEmpty())
            {
                oClientInfo.oErrors.bAdd(this.gsGetShortText("EMailFormatError").Replace("$EMailAddress$", sEmailAddress));
                return false;
            }

            int lVariantID = 0;
            // The posted variant is checked again in the same way as in bDraw: it is read only
            // with WithVariants and reset to 0 when it does not belong to the product.
            if (this.oProps.get_bProp("WithVariants", false))
                lVariantID = DataTypeFunctions.glCInt(this.moPortalInfo.oRequest.Params.Get("VariantID"));

            if (lVariantID > 0 && !gbDBExists(this.moPortalInfo.oClientInfo, "ProductID", "tdProductVariants", "ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString()))
                lVariantID = 0;

            // One parameter set serves the existence check, the update and the insert. LoggedIn is
            // stored as an integer converted from the login flag.
            QueryParams oParams = new QueryParams();
            oParams.AddParam("ProductID", lProductID);
            oParams.AddParam("VariantID", lVariantID);
            oParams.AddParam("EMail", sEmailAddress);
            oParams.AddParam("ElementID", this.lElementID);
            oParams.AddParam("LanguageID", this.moPortalInfo.sLanguage);
            oParams.AddParam("AddressID", this.moPortalInfo.oLogInInfo.lAddressID);
            oParams.AddParam("ContactID", this.moPortalInfo.oLogInInfo.lContactID);
            oParams.AddParam("CustomerID", ProductFunctions.glGetTemplateCustomer(this.moPortalInfo));
            oParams.AddParam("LoggedIn", DataTypeFunctions.glCInt(this.moPortalInfo.oLogInInfo.bLoggedIn));

            bool bSuccess = false;

            // Only an open registration (IsCompleted=0) with the same product, variant, address
            // and element counts as a match. Submitting the same address again updates that row
            // instead of adding a second one.
            string sWhere = "ProductID=@ProductID AND VariantID=@VariantID AND EMail=@EMail AND ElementID=@ElementID AND IsCompleted=0";

            if(gbDBExistsPQ(oClientInfo, "ProductID", "tdWPProductNotifications", sWhere, oParams))
            {
                // record exists, do update
                string sSetStatement = "LanguageID=@LanguageID";
                // The address, contact, customer and LoggedIn columns are overwritten only when
                // the user is logged in now. An anonymous resubmission changes only the language
                // and keeps the values stored earlier.
                if(this.moPortalInfo.oLogInInfo.bLoggedIn)
                {
                    sSetStatement += ", AddressID=@AddressID, ContactID=@ContactID, CustomerID=@CustomerID, LoggedIn=@LoggedIn";
                }
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdWPProductNotifications", sSetStatement, sWhere, oParams);
                bSuccess = true;
            }
            else
            {
                // record does not exist, do insert
                oParams.AddParam("NotificationID", RecordID.glGetNextRecordID(oClientInfo, "tdWPProductNotifications"));

                // A new registration counts as saved only when the insert reports at least one
                // affected row. RegistrationDate is taken from the database server's GETDATE().
                if(DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdWPProductNotifications (NotificationID, ProductID, VariantID, EMail, RegistrationDate, ElementID, LanguageID, AddressID, ContactID, CustomerID, LoggedIn) " +
                    "VALUES (@NotificationID, @ProductID, @VariantID, @EMail, GETDATE(), @ElementID, @LanguageID, @AddressID, @ContactID, @CustomerID, @LoggedIn)", oParams) > 0)
                {
                    bSuccess = true;
                }
            }

            if(bSuccess)
            {
                // important: info text has to be written always after glDBExecutePQ, otherwise InfoText will not be set!
                string sSuccessText = this.gsGetShortText("SuccessText");
                if (sSuccessText.bIsNotNullOrEmpty())
                    Toolfunctions.gbSetInfoText(this.moPortalInfo, sSuccessText);

                // Mails versenden
                BaseUpdates.ProductNotificationTools.gbSendProductNotificationMail(this.moPortalInfo, this.oProps, this.lElementID, lProductID, lVariantID, 
                    this.oProps.get_lProp("RegistrationMailTemplateID", 0), sEmailAddress, sEmailAddress, this.moPortalInfo.sLanguage);

                // The second mail uses RegistrationInfoMailTemplateID and goes to the InfoEMailTo
                // property, with the registrant's address passed as the following argument. The
                // mail before it passed the registrant's address in both of these places.
                BaseUpdates.ProductNotificationTools.gbSendProductNotificationMail(this.moPortalInfo, this.oProps, this.lElementID, lProductID, lVariantID, 
                    this.oProps.get_lProp("RegistrationInfoMailTemplateID", 0), this.oProps.get_sProp("InfoEMailTo", ""), sEmailAddress, this.moPortalInfo.sLanguage);

                // A task is created for the registration, with the TaskDescRegistration property
                // as its description.
                BaseUpdates.ProductNotificationTools.gbCreateProductNotificationTask(this.moPortalInfo, this.oProps, this.lElementID, lProductID, lVariantID, sEmailAddress,
                    this.oProps.get_sProp("TaskDescRegistration", ""));

                // The TargetPageID property becomes the portal's target page only when it is
                // greater than 0.
                if (this.oProps.get_lProp("TargetPageID", 0) > 0)
                    this.moPortalInfo.lTargetPage = this.oProps.get_lProp("TargetPageID", 0);
            }
            else
            {
                // This message is added only when the insert affected no rows.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslateUserLanguage(oClientInfo, "Es ist ein Fehler aufgetreten", this.moPortalInfo.sLanguage));
            }

            return true;

        }

        /// <summary>
        /// Stores default texts for the label, the button, both error messages and the success
        /// message, and sets the SSL property to "-1".
        /// </summary>
        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            // hier wird zum Element ein Textelement angelegt    
            BaseUpdates.EditTools.gbSetElementTextTrans(oClientInfo, this.mlElementID, "InputLabelText", "E-Mail-Adresse", false);
            BaseUpdates.EditTools.gbSetElementTextTrans(oClientInfo, this.mlElementID, "TextButton", "Speichern", false);
            BaseUpdates.EditTools.gbSetElementTextTrans(oClientInfo, this.mlElementID, "ProductError", "Der Artikel existiert nicht.", false);
            BaseUpdates.EditTools.gbSetElementTextTrans(oClientInfo, this.mlElementID, "EMailFormatError", "Die E-Mail-Adresse hat nicht das richtige Format.", false);
            BaseUpdates.EditTools.gbSetElementTextTrans(oClientInfo, this.mlElementID, "SuccessText", "Die Benachrichtigung für den Artikel wurde erfolgreich gespeichert.", false);

            BaseUpdates.EditTools.gbSetElementPropertyValue(oClientInfo, this.mlElementID, "SSL", "-1");

            // ProductContent holds an HTML table with placeholders such as $ProductDetailPageURL$,
            // $ProductMainPictureURL$, $ProductDesc$, $ProductPrice$, $CurrUnit$ and
            // $ProductNumber$. This call passes true as its last argument, while the other text
            // calls pass false.
            BaseUpdates.EditTools.gbSetElementTextTrans(oClientInfo, this.mlElementID, "ProductContent", 
                "<hr />" + System.Environment.NewLine +
                "<table border=\"0\" cellpadding=\"0\" cellspacing=\"0\" width=\"100%\" align=\"center\" role=\"presentation\">" + System.Environment.NewLine +
                "    <tr>" + System.Environment.NewLine +
                "        <td width=\"150\" align=\"left\" valign=\"top\" style=\"padding-left:10px;\">" + System.Environment.NewLine +
                "            <a href=\"$ProductDetailPageURL$\" target=\"_blank\" style=\"text-decoration:none;\">" + System.Environment.NewLine +
                "                <img src=\"$ProductMainPictureURL$\" style=\"display:block;width:100%;max-width:150px;\" width=\"150\" border=\"0\" alt=\"$ProductDesc$\" />" + System.Environment.NewLine +
                "            </a>" + System.Environment.NewLine +
                "       </td>" + System.Environment.NewLine +
                "        <td align=\"left\" valign=\"top\" style=\"padding-right:10px;\" >" + System.Environment.NewLine +
                "            <table border=\"0\" cellpadding=\"0\" cellspacing=\"0\" width=\"100%\" align=\"left\" role=\"presentation\">" + System.Environment.NewLine +
                "                <tr>" + System.Environment.NewLine +
                "	                <td align=\"left\" style=\"padding-left:15px;\"><a href=\"$ProductDetailPageURL$\" target=\"_blank\" style=\"text-decoration:none;color:#000;\">$ProductDesc$</a></td>" + System.Environment.NewLine +
                "                </tr>" + System.Environment.NewLine +
                "                <tr>" + System.Environment.NewLine +
                "	                <td align=\"left\" style=\"font-weight:bold;padding-left:15px;padding-top:8px;padding-bottom:8px\">$ProductPrice$ $CurrUnit$</td>" + System.Environment.NewLine +
                "                </tr>" + System.Environment.NewLine +
                "                <tr>" + System.Environment.NewLine +
                "	                <td align=\"left\" style=\"padding-left:15px;font-size:12px;\">Artikel-Nr. $ProductNumber$</td>" + System.Environment.NewLine +
                "                </tr>" + System.Environment.NewLine +
                "            </table>" + Environment.NewLine +
                "        </td>" + System.Environment.NewLine +
                "    </tr>" + System.Environment.NewLine +
                "</table>" + Environment.NewLine +
                "<hr />", true
                );

            return true;
        }
    }
}
