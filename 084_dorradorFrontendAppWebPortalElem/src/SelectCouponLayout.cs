/*
 * Shows preview images of the print layouts stored in tdCouponPrintLayouts for the coupon given by
 * the CouponID portal parameter. One large image shows the default layout. A thumbnail container
 * lists every layout when there is more than one, or when AlwaysDrawSubLayouts is set. Clicking a
 * thumbnail calls the client function mOnCouponLayoutImgClick with the image, the name of the form
 * element configured in CouponSaleFormElement, and this element's name.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
    /// <summary>
    /// Element, das den Coupon Layout Preview der zu einem Coupon anzeigt
    /// </summary>
    public class SelectCouponLayout : WPElement
    {
        /// <summary>
        /// Zeichnet das Element
        /// </summary>
        /// <param name="osHTML"></param>
        /// <returns></returns>
        public override bool bDraw(FastString osHTML)
        {
            if (!bReadProps())
                return false;

            //holen der benötigten Properties
            string lsMainContainer = Toolfunctions.gsGetClassName(this.oProps, "MainContainer");
            string lsSubContainer = Toolfunctions.gsGetClassName(this.oProps, "SubContainer");
            string lsMainImg = Toolfunctions.gsGetClassName(this.oProps, "MainImage");
            string lsSubImg = Toolfunctions.gsGetClassName(this.oProps, "SubImage");
            bool lbAlwaysDrawSubLayouts = this.oProps.get_bProp("AlwaysDrawSubLayouts");
            long llLayoutFormElement = this.oProps.get_lProp("CouponSaleFormElement");
            // The CouponSaleFormElement property holds an element ID. Its ElementName is looked up
            // in tdWPElements and passed to the thumbnail click handler.
            string lsSelectForm = Sys.Data.DataMethods.gsGetDBValue(this.moPortalInfo.oClientInfo, "ElementName", "tdWPElements", "ElementID=" + llLayoutFormElement.ToString());

            //dynamische Variablen
            string lsSelectedImg = string.Empty;

            //holen von benötigte Variablen
            int llCouponID = 0;
            llCouponID = Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "CouponID");

            // Without a coupon ID, or when the coupon has no layouts, nothing is drawn and the
            // method still returns true.
            if (llCouponID != 0)
            {
                //holen der Avaiable Layouts
                List<Sys.Tools.DynamicObject> loAvailableDocument = Sys.Data.DataMethods.grsGetDBRecordset(this.moPortalInfo.oClientInfo, "*", "tdCouponPrintLayouts", "CouponID=" + llCouponID).goDynObjectList();

                if (loAvailableDocument.Count > 0)
                {
                    //zeichnen des Main Divs
                    osHTML.bAppend("<div ");
                    osHTML.bAppend(" id=\"" + this.sElementName + "_MainContainer\" ");
                    if (!string.IsNullOrWhiteSpace(lsMainContainer))
                        osHTML.bAppend(" class=\"" + lsMainContainer + "\" ");
                    osHTML.bAppend(">");

                    //holen des initialen Main Layouts
                    Sys.Tools.DynamicObject loDefaultLayout = loAvailableDocument.Find(x => x.get_bProp("IsDefault"));
                    int llPreviewID = loDefaultLayout != null ? loDefaultLayout.get_lProp("PreviewDocumentID") : 0;
                    if (llPreviewID == 0)
                        llPreviewID = loAvailableDocument.First().get_lProp("PreviewDocumentID");

                    //zeichnen des Main Image
                    string lsPath1 = string.Empty;
                    // gsGetDocumentPortalPath turns the preview document ID into an image URL,
                    // using the portal's SSL flag.
                    lsSelectedImg = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, this.moPortalInfo.bSSL, llPreviewID, false, string.Empty, ref lsPath1);
                    osHTML.bAppend("<img src=\"" + lsSelectedImg + "\" ");
                    osHTML.bAppend(" id=\"" + this.sElementName + "_MainImg\" ");
                    if (!string.IsNullOrWhiteSpace(lsMainImg))
                        osHTML.bAppend(" class=\"" + lsMainImg + "\" ");
                    osHTML.bAppend(" />");

                    //zeichnen des Avaiable Layouts
                    if (loAvailableDocument.Count > 1 | lbAlwaysDrawSubLayouts)
                    {
                        osHTML.bAppend("<div ");
                        osHTML.bAppend(" id=\"" + this.sElementName + "_SubContainer\" ");
                        if (!string.IsNullOrWhiteSpace(lsSubContainer))
                            osHTML.bAppend(" class=\"" + lsSubContainer + "\" ");
                        osHTML.bAppend(">");

                        foreach (Sys.Tools.DynamicObject loLayout in loAvailableDocument)
                        {
                            // Every layout gets a thumbnail, including the default already shown
                            // large. Each thumbnail id ends with its PreviewDocumentID, and its
                            // LayoutID is kept in a custom layoutID attribute.
                            lsSelectedImg = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, this.moPortalInfo.bSSL, loLayout.get_lProp("PreviewDocumentID"), false, string.Empty, ref lsPath1);

                            osHTML.bAppend("<img src=\"" + lsSelectedImg + "\" ");
                            osHTML.bAppend(" onclick=\"mOnCouponLayoutImgClick(this,'"+ lsSelectForm +"','" + this.sElementName + "') ;\" ");
                            osHTML.bAppend(" layoutID=\"" + loLayout.get_lProp("LayoutID") + "\" ");
                            osHTML.bAppend(" id=\"" + this.sElementName + "_SubImg_" + loLayout.get_lProp("PreviewDocumentID") + "\" ");
                            if (!string.IsNullOrWhiteSpace(lsSubImg))
                                osHTML.bAppend(" class=\"" + lsSubImg + "\" ");
                            osHTML.bAppend(" />");
                        }

                        osHTML.bAppend("</div>");
                    }

                    osHTML.bAppend("</div>");
                }
            }

            return true;
        }
    }
}
