/*
 * Renders a product's image documents as anchors that open in the fancybox jQuery lightbox, and
 * emits the script that binds them. bDraw reads the element properties and resolves the product,
 * and optionally the variant, from portal parameters. A before-event handler may then rewrite both
 * IDs. bDraw builds the lightbox option string with msAddParam for the old plugin or
 * msBuildParamString for the new one. It then loops over the documents returned by
 * mrsGetDocumentRecordset, and mlGetImageSizeDocumentID swaps each main document for a sized image
 * taken from a list loaded once per draw. bOnInsertNewElement seeds the property defaults that
 * bDraw later reads.
 */
using System;
using System.Collections.Generic;
using System.Text;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.FrontendApp.WebPortal.BaseUpdates;
using dorrador.Sys.Main;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    /// <summary>
    /// Portal element that draws the product image lightbox; all settings come from oProps, which
    /// bReadProps fills at the start of bDraw.
    /// </summary>
    public class ProductFancybox : WPElement
    {
        #region Methods

        /// <summary>
        /// Appends the gallery markup and script to osHTML and returns true even when nothing is
        /// drawn; it returns false only when the properties cannot be read.
        /// </summary>
        public override bool bDraw(FastString osHTML)
        {
            string sCss;
            string sClassImg;
            string sClassImgSub;
            string sClassGallery;
            string sClassGalleryEntry;
            string sImgHeight;
            string sImgWidth;
            string sWidth;
            string sHeight;
            string sOverlayColor;
            string sPadding;
            bool bOpacity;
            bool bCyclic;
            string sCyclicSpeed;
            string sOverlayOpacity;
            string sTransitionIn;
            string sTransitionOut;
            string sTransitionChange;
            string sSpeedIn;
            string sSpeedOut;
            string sChangeSpeed;
            string sChangeFade;
            bool bShowCloseButton;
            bool bShowNavArrows;
            bool bEnableEscapeButton;
            string sDocumentGroup;
            string sDocumentGroupPreview;
            string sImageURL;
            string sThumbnailURL;
            string sSubImageURL;
            int lGalleryImages = 0;
            int lProductID = 0;
            int lVariantID = 0;
            string sAlt = string.Empty;
            int lAppendProductImagesWhenVariant;
            bool bProductVariantImages;
            string sClass;
            string sFancyBoxVersion;
            string sCustomParameter;
            bool bRespectImageDetailSetting;
            bool bForceAltText;
            string sImageSizePreview;
            string sImageSizeGalery;
            string sImageSizeFancy;
            string sReplacementImagePath;
            string sTitleType;
            string sDescTemplate;
            string sDesc;

            // oProps is only valid after bReadProps succeeds, so every property read below depends
            // on this check.
            if (!bReadProps()) return false;
            sImageSizePreview = oProps.get_sProp("ImgSizePreview");
            sImageSizeGalery = oProps.get_sProp("ImgSizeGalery");
            sImageSizeFancy = oProps.get_sProp("ImgSizeFancy");

            // Each CSS class setting prefers the "...Ext" format property and falls back to the
            // plain class property when that is empty.
            sCss = oProps.get_sProp("WPFormatExt");
            if (sCss.bIsNullOrEmpty()) sCss = oProps.get_sProp("Class");

            sClassImg = oProps.get_sProp("WPFormatImgExt");
            if (sClassImg.bIsNullOrEmpty()) sClassImg = oProps.get_sProp("ClassImg");

            sClassGalleryEntry = oProps.get_sProp("WPFormatGalleryEntryExt");
            if (sClassGalleryEntry.bIsNullOrEmpty()) sClassGalleryEntry = oProps.get_sProp("ClassGalleryEntry");

            sClassImgSub = oProps.get_sProp("WPFormatSubImgExt");
            if (sClassImgSub.bIsNullOrEmpty()) sClassImgSub = oProps.get_sProp("ClassGalleryImg");

            sClassGallery = oProps.get_sProp("WPFormatGalleryExt");
            if (sClassGallery.bIsNullOrEmpty()) sClassGallery = oProps.get_sProp("ClassGallery");

            sImgHeight = oProps.get_sProp("ImageHeight");
            sImgWidth = oProps.get_sProp("ImageWidth");

            sDocumentGroup = oProps.get_sProp("DocumentGroup");
            sDocumentGroupPreview = oProps.get_sProp("DocumentGroupPreview");
            // GalleryImages acts as a mode: 0 draws only the first image, while later documents
            // still get empty anchors in the group. 1 adds a line break after the main image and
            // draws thumbnails. 2 floats the main anchor left and draws thumbnails.
            lGalleryImages = oProps.get_lProp("GalleryImages");
            lAppendProductImagesWhenVariant = oProps.get_lProp("AppendProductImagesWhenVariant");
            bProductVariantImages = oProps.get_bProp("ProductVariantImages");

            // With no version set (empty, or "0" as seeded by bOnInsertNewElement), the version is
            // chosen from the description of the portal's jQuery include, read from the database.
            sFancyBoxVersion = oProps.get_sProp("FancyBoxVersion");
            if (sFancyBoxVersion == "0" || string.IsNullOrEmpty(sFancyBoxVersion))
            {
                string IncludeDesc = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "WPJ.IncludeDesc", "tdwpportals WP INNER JOIN tdWPPortalJQueryIncludes WPJ ON WPJ.IncludeID = WP.JQueryInclude",
                                    "PortalID=" + moPortalInfo.lPortalID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // This is a substring test: IncludeDesc is searched for inside the literal list,
                // so "2.0.3" matches and picks the newer plugin.
                if ("1.10.2;2.0.3".Contains(IncludeDesc))
                    // load the fancybox version "2.1.5.0" which matches these jQuery versions.
                    sFancyBoxVersion = "2.1.5.0";
                else
                    // load the fancybox version "0.1.3.4" which matches the older jQuery versions.
                    sFancyBoxVersion = "0.1.3.4";
            }

            // A non-empty CustomParameter later replaces every individual lightbox option below.
            sCustomParameter = oProps.get_sProp("CustomParameter");

            sWidth = oProps.get_sProp("Width");
            sHeight = oProps.get_sProp("Height");
            sOverlayColor = oProps.get_sProp("OverlayColor");
            sPadding = oProps.get_sProp("Padding");
            bOpacity = oProps.get_bProp("Opacity");
            bCyclic = oProps.get_bProp("Cyclic");
            sOverlayOpacity = oProps.get_sProp("OverlayOpacity");
            sTransitionIn = oProps.get_sProp("TransitionIn");
            sTransitionOut = oProps.get_sProp("TransitionOut");
            sTransitionChange = oProps.get_sProp("TransitionChange");
            sSpeedIn = oProps.get_sProp("SpeedIn");
            sSpeedOut = oProps.get_sProp("SpeedOut");
            sCyclicSpeed = oProps.get_sProp("CyclicSpeed");
            sChangeSpeed = oProps.get_sProp("ChangeSpeed");
            sChangeFade = oProps.get_sProp("ChangeFade");
            bShowCloseButton = oProps.get_bProp("ShowCloseButton");
            bShowNavArrows = oProps.get_bProp("ShowNavArrows");
            bEnableEscapeButton = oProps.get_bProp("EnableEscapeButton");
            bRespectImageDetailSetting = oProps.get_bProp("RespectImageDetailSetting");
            bForceAltText = oProps.get_bProp("ForceAltText");
            sReplacementImagePath = oProps.get_sProp("ReplacementImagePath");
            sTitleType = oProps.get_sProp("TitleType");

            // Height and width become ready-made attribute fragments with surrounding spaces, so
            // they can be concatenated straight into img tags; empty settings stay empty and add
            // nothing.
            if (sImgHeight.bIsNotNullOrEmpty())
                sImgHeight = " height=\"" + sImgHeight + "\" ";
            if (sImgWidth.bIsNotNullOrEmpty())
                sImgWidth = " width=\"" + sImgWidth + "\" ";

            // The script selects anchors by this class, so a fallback per element is needed;
            // element 42 gets "group42".
            if (string.IsNullOrEmpty(sCss))
                sCss = "group" + lElementID.ToString();

            // glGetWebPortalParam returns 0 when there is no product, and then nothing is drawn
            // and no script is included.
            lProductID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "ProductID");

            if (lProductID == 0) return true;
            // When variant images are enabled, a VariantID that has no row for this product
            // becomes -1. mrsGetDocumentRecordset handles -1 like 0, because only positive IDs
            // select its variant branch.
            if (bProductVariantImages)
            {
                lVariantID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "VariantID");
                if (!DataMethods.gbDBExists(moPortalInfo.oClientInfo, "VariantID", "tdProductVariants", "VariantID=" + lVariantID + " AND ProductID=" + lProductID, PublicEnums.wfEnumDataSources.wfDataSourceData))
                    lVariantID = -1;
            }
            // Both IDs are passed to the before-event in a DynamicObject and read back afterwards,
            // so a handler can redirect the gallery to another product or variant.
            DynamicObject oEventProps = new DynamicObject();
            oEventProps.set_Prop("ProductID", lProductID);
            oEventProps.set_Prop("VariantID", lVariantID);
            SysEvents.gbRaiseBeforeEventObject(moPortalInfo.oClientInfo, "Webportal", "GetProductFancyboxProductID", lProductID.ToString(), oEventProps);
            lProductID = oEventProps.get_lProp("ProductID");
            lVariantID = oEventProps.get_lProp("VariantID");
            sClass = sCustomParameter;
            if (sClass.bIsNullOrEmpty())
            {
                // Old plugin branch: msAddParam adds only the options that are set. For example,
                // Width 560 and Height 240 with nothing else set give
                // "'width':'560','height':'240'". Every other version uses msBuildParamString,
                // which always writes its effect and speed keys.
                if (sFancyBoxVersion == "0.1.3.4")
                {
                    // Width and height are written only as a pair; either one alone is ignored.
                    if (sWidth.bIsNotNullOrEmpty() && sHeight.bIsNotNullOrEmpty())
                    {
                        sClass = msAddParam(sClass, "width", sWidth);
                        sClass = msAddParam(sClass, "height", sHeight);
                    }

                    if (sPadding.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "padding", sPadding);

                    if (bOpacity)
                        sClass = msAddParam(sClass, "opacity", "true");

                    if (bCyclic)
                        sClass = msAddParam(sClass, "cyclic", "true");

                    if (sTransitionIn.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "transitionIn", sTransitionIn);

                    if (sTransitionOut.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "transitionOut", sTransitionOut);

                    if (sSpeedIn.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "speedIn", sSpeedIn);

                    if (sSpeedOut.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "speedOut", sSpeedOut);

                    if (sChangeSpeed.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "changeSpeed", sChangeSpeed);

                    if (sChangeFade.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "changeFade", sChangeFade);

                    // These three flags are written only when switched off; when they are on, the
                    // key is left out.
                    if (!bShowCloseButton)
                        sClass = msAddParam(sClass, "showCloseButton", "false");

                    if (!bShowNavArrows)
                        sClass = msAddParam(sClass, "showNavArrows", "false");

                    if (!bEnableEscapeButton)
                        sClass = msAddParam(sClass, "enableEscapeButton", "false");

                    if (sOverlayColor.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "overlayColor", sOverlayColor);

                    // A decimal comma is turned into a point, so "0,3" becomes "0.3"; msAddParam
                    // still writes it as a quoted string.
                    if (sOverlayOpacity.bIsNotNullOrEmpty())
                        sClass = msAddParam(sClass, "overlayOpacity", sOverlayOpacity.Replace(",", "."));

                    // Any TitleType switches titles on and is passed through as the title
                    // position.
                    if (sTitleType.bIsNotNullOrEmpty())
                    {
                        sClass = msAddParam(sClass, "titleShow", "true");
                        sClass = msAddParam(sClass, "titlePosition", sTitleType);
                    }
                }
                else
                    sClass = msBuildParamString(sPadding, bCyclic, sTransitionIn, sTransitionOut, sTransitionChange, sSpeedIn, sSpeedOut, sCyclicSpeed, sChangeSpeed, bShowCloseButton, bShowNavArrows, bEnableEscapeButton, sOverlayColor, sOverlayOpacity, sTitleType);
            }

            // With absolute links, URLs follow the portal's SSL flag and main-page access is
            // turned off; otherwise the defaults of non-secure and main-page access apply.
            sThumbnailURL = "";
            bool bIsSecure = false;
            bool bAllowMainPageAccess = true;
            if (moPortalInfo.bUseAbsoluteLinks)
            {
                bIsSecure = moPortalInfo.bSSL;
                bAllowMainPageAccess = false;
            }
            // ImageSizeDict stays null unless size handling is on and at least one size name is
            // set, and then mlGetImageSizeDocumentID returns every main ID unchanged.
            List<DynamicObject> ImageSizeDict = null;

            // get the image size documents
            if (bRespectImageDetailSetting && !string.IsNullOrEmpty(sImageSizePreview + sImageSizeGalery + sImageSizeFancy))
            {
                // One query loads every sized image row for the product's Detail=-1 documents.
                // Each size lookup below then searches this list in memory instead of querying per
                // image.
                string sProductImageFilter = "MainDocumentID IN (SELECT tdWebShopProductDocuments.DocumentID FROM tdWebShopProductDocuments WHERE tdWebShopProductDocuments.PRoductID=" + lProductID + " AND Detail=-1)";
                Recordset rsWSPI = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo, "MainDocumentID, ImageDocumentID, ImageSizeName", "tdWebShopProductImages", sProductImageFilter, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                ImageSizeDict = rsWSPI.goDynObjectList();
            }
            // A preview document group supplies the thumbnail from its first document; otherwise
            // sThumbnailURL stays empty and is taken from the first gallery document in the loop.
            if (sDocumentGroupPreview.bIsNotNullOrEmpty())
            {
                Recordset rs = mrsGetDocumentRecordset(moPortalInfo, lVariantID, lProductID, sDocumentGroupPreview, lAppendProductImagesWhenVariant, bRespectImageDetailSetting);
                if (!rs.EOF)
                {
                    int imgDocPos = rs["DocumentID"].lValue;
                    imgDocPos = mlGetImageSizeDocumentID(imgDocPos, sImageSizePreview, ImageSizeDict);
                    string sExtension = "";
                    sThumbnailURL = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bIsSecure, imgDocPos, allowMainPageAccess: bAllowMainPageAccess, fileExtension: ref sExtension);
                }
            }
            // The optional DescTemplate element text builds the titles; $1 is the 1-based index,
            // $2 the total and $3 the document description.
            sDescTemplate = Toolfunctions.gsGetElementText(moPortalInfo, this.mlElementID, "DescTemplate");
            int count = 0;
            Recordset rsDoc = mrsGetDocumentRecordset(moPortalInfo, lVariantID, lProductID, sDocumentGroup, lAppendProductImagesWhenVariant, bRespectImageDetailSetting);
            // RecordCount is read before the loop so that every title's $2 shows the same total.
            var fileCount = rsDoc.RecordCount;
            // Gallery wrapper state: 1 means the wrapper div is not opened yet, 2 means it is open
            // and must be closed after the loop.
            int nCurrentDocumentGalleryOpen = 1;
            while (!rsDoc.EOF)
            {
                // count gives the 1-based number for titles, while the markup decisions below
                // treat AbsolutePosition 0 as the first, main document.
                count++;
                var bigDocPos = rsDoc["DocumentID"].lValue;
                // Each document resolves to a lightbox size for the link target and a gallery size
                // for the thumbnail. When both resolve to the same ID, the link URL is reused
                // instead of looked up again.
                int imgBigDocPos = mlGetImageSizeDocumentID(bigDocPos, sImageSizeFancy, ImageSizeDict);
                int imgSmallDocPos = mlGetImageSizeDocumentID(bigDocPos, sImageSizeGalery, ImageSizeDict);

                string sExtension = "";
                sImageURL = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bIsSecure, imgBigDocPos, allowMainPageAccess: bAllowMainPageAccess, fileExtension: ref sExtension);

                sExtension = "";
                sSubImageURL = imgSmallDocPos == imgBigDocPos ? sImageURL : Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bIsSecure, imgSmallDocPos, allowMainPageAccess: bAllowMainPageAccess, fileExtension: ref sExtension);

                // With ForceAltText, the product's Name1 is fetched and passed to
                // gsGetDocumentAltText as the replacement text.
                if (bForceAltText)
                    sAlt = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "Name1", "tdProducts", "ProductID=" + lProductID, "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                sAlt = Toolfunctions.gsGetDocumentAltText(moPortalInfo, bigDocPos, moPortalInfo.sLanguage, forceAltText: bForceAltText, altReplacment: sAlt);

                // The wrapper opens lazily at the first non-main document and only in gallery
                // mode, so a single image never gets a wrapper and the main anchor stays outside
                // it.
                if (rsDoc.AbsolutePosition != 0)
                {
                    if (lGalleryImages > 0)
                    {
                        if (nCurrentDocumentGalleryOpen == 1)
                        {
                            osHTML.bAppend("<div id=\"" + sElementName + "_galleryDiv\" ");
                            if (!string.IsNullOrEmpty(sClassGallery))
                                osHTML.bAppend(" class=\"" + sClassGallery + "\" ");
                            osHTML.bAppend(">");

                            nCurrentDocumentGalleryOpen = 2;
                        }
                    }
                }

                // When an entry class is set, each non-main document in gallery mode gets its own
                // div, opened here and closed before the anchor's end tag.
                if (lGalleryImages > 0 && !string.IsNullOrWhiteSpace(sClassGalleryEntry) && rsDoc.AbsolutePosition > 0)
                {
                    osHTML.bAppend("<div ");
                    osHTML.bAppend(" class=\"" + sClassGalleryEntry + "\" ");
                    osHTML.bAppend(" >");
                }

                // Every document gets an anchor carrying the shared class and rel, even when no
                // img is drawn inside it, so the lightbox can step through all images. The id is
                // the element name plus "_img" plus the position.
                osHTML.bAppend("<a ");
                osHTML.bAppend(" id=\"" + sElementName + "_img" + rsDoc.AbsolutePosition + "\"");
                if (!string.IsNullOrEmpty(sCss))
                    osHTML.bAppend(" class=\"" + sCss + "\" ");

                // rel groups the images by element and product; for product 17 it is the element
                // name plus "_17".
                osHTML.bAppend(" rel=\"" + sElementName + "_" + lProductID + "\"");      //gallerie				

                osHTML.bAppend(" href=\"" + sImageURL + "\"");

                // Only in mode 2 is the main anchor floated left.
                if (lGalleryImages == 2)
                {
                    if (rsDoc.AbsolutePosition == 0)
                        osHTML.bAppend(" style=\"float: left;\" ");
                }


                // Titles are written only when TitleType is set. With the template "Image $1 of
                // $2", the third of five documents gives "Image 3 of 5". Double quotes are
                // stripped so they cannot end the attribute early.
                if (sTitleType.bIsNotNullOrEmpty())
                {
                    if (sDescTemplate.bIsNullOrEmpty())
                    {
                        sDesc = rsDoc["DocumentDesc"].sValue;
                    }
                    else
                    {
                        sDesc = sDescTemplate;
                        sDesc = sDesc.Replace("$1", count.ToString());
                        sDesc = sDesc.Replace("$2", fileCount.ToString());
                        sDesc = sDesc.Replace("$3", rsDoc["DocumentDesc"].sValue);
                    }
                    sDesc = sDesc.Replace("\"", "");
                    osHTML.bAppend(" title=\"" + sDesc + "\" ");
                }

                osHTML.bAppend(">" + StringFunctions.vbCrLf());

                // The main document shows the thumbnail. If no preview group gave one, it uses its
                // preview size and reuses the lightbox URL when both IDs match.
                if (rsDoc.AbsolutePosition == 0)
                {
                    if (string.IsNullOrEmpty(sThumbnailURL))
                    {
                        int imgTumbPos = mlGetImageSizeDocumentID(bigDocPos, sImageSizePreview, ImageSizeDict);
                        sExtension = "";

                        sThumbnailURL = imgTumbPos == imgBigDocPos ? sImageURL : Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bIsSecure, imgTumbPos, allowMainPageAccess: bAllowMainPageAccess, fileExtension: ref sExtension);
                    }
                    // The img tag is left open so the optional class can be added before the
                    // closing "/>".
                    osHTML.bAppend("<img src=\"" + sThumbnailURL + "\" alt=\"" + sAlt + "\" " + sImgWidth + sImgHeight + " " + StringFunctions.vbCrLf());
                    if (!string.IsNullOrEmpty(sClassImg))
                        osHTML.bAppend(" class=\"" + sClassImg + "\" ");
                    osHTML.bAppend(" />" + StringFunctions.vbCrLf());
                    if (lGalleryImages == 1)
                        osHTML.bAppend("<br>");
                }
                else if (lGalleryImages > 0)
                {
                    // Gallery thumbnails use the gallery size URL resolved at the top of the loop.
                    osHTML.bAppend(" <img src=\"" + sSubImageURL + "\" ");
                    if (!string.IsNullOrEmpty(sClassImgSub))
                        osHTML.bAppend(" class=\"" + sClassImgSub + "\" ");
                    osHTML.bAppend(" alt=\"" + sAlt + "\" ");
                    osHTML.bAppend(" /> ");
                }

                if (lGalleryImages > 0 && !string.IsNullOrWhiteSpace(sClassGalleryEntry) && rsDoc.AbsolutePosition > 0)
                { osHTML.bAppend("</div>"); }
                osHTML.bAppend("</a>" + StringFunctions.vbCrLf());
                rsDoc.MoveNext();
            }

            // Closes the wrapper opened inside the loop; when it was never opened, nothing is
            // appended.
            if (nCurrentDocumentGalleryOpen == 2)
                osHTML.bAppend("</div>");

            // With no documents, a configured replacement image is drawn from the portal image
            // path with an empty alt. No header includes or script are added in this case.
            if (rsDoc.RecordCount < 1 && sReplacementImagePath.bIsNotNullOrEmpty())
            {
                sReplacementImagePath = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sReplacementImagePath;
                osHTML.bAppend("<img src=\"" + sReplacementImagePath + "\" alt=\"\" " + sImgWidth + sImgHeight + " " + StringFunctions.vbCrLf());
                if (!string.IsNullOrEmpty(sClassImg))
                    osHTML.bAppend(" class=\"" + sClassImg + "\" ");
                osHTML.bAppend(" />" + StringFunctions.vbCrLf());
            }


            if (rsDoc.RecordCount > 0)
            {
                // FancyBox version to load.
                if (sFancyBoxVersion == "2.1.5.0")
                {
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.pack.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox.2.1.5.0/jquery.fancybox.css");
                }
                else
                {
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.fancybox-1.3.4.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.easing-1.3.pack.js");
                    moPortalInfo.gbAddHeaderScriptInclude("/web/fancybox/jquery.fancybox-1.3.4.css");
                }

                osHTML.bAppend("<script type=\"text/javascript\">" + StringFunctions.vbCrLf());
                osHTML.bAppend("$(document).ready(function() { ");
                // Space-separated class names are joined with dots so the selector needs all of
                // them; "group42 big" becomes "a.group42.big".
                osHTML.bAppend("$(\"a." + string.Join(".", sCss.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) + "\").fancybox(");
                // With no options, the call is just fancybox() with no argument object.
                if (!string.IsNullOrEmpty(sClass))
                    osHTML.bAppend("{" + sClass + " }");

                osHTML.bAppend("); });");

                // The same binding is also declared as a global function named mInitFancy plus the
                // element ID, for example mInitFancy42.
                osHTML.bAppend(" function mInitFancy" + lElementID.ToString() + "() { ");
                osHTML.bAppend("$(\"a." + string.Join(".", sCss.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) + "\").fancybox(");

                if (!string.IsNullOrEmpty(sClass))
                    osHTML.bAppend("{" + sClass + " }");

                osHTML.bAppend(");");
                osHTML.bAppend("}");
                osHTML.bAppend("</script>" + StringFunctions.vbCrLf());
            }

            return true;
        }

        /// <summary>
        /// returns a Recordset containing the image documents of the product or variant.
        /// </summary>
        /// <param name="oPortalInfo"></param>
        /// <param name="lVariantID">If the variant ID is >0 the image where the variant-ID is hard linked are</param>
        /// <param name="lProductID">If the lVariantID is not set or set -1, the image wich are link from the Product-ID are shown.</param>
        /// <returns></returns>
        private Recordset mrsGetDocumentRecordset(PortalInfo oPortalInfo, int lVariantID, int lProductID, string sDocumentGroup, int lVariantWithProductImages = 0, bool bRespectImageDetailSetting = false)
        {
            // Builds a SELECT over documents, their references, reference types and document
            // types. Its filter and sort depend on the variant ID, the append mode and the image
            // detail setting.
            Recordset rs = null;
            StringBuilder sFilter;
            StringBuilder sSort = new StringBuilder();
            StringBuilder sJoins = new StringBuilder();

            // Documents are ordered by date by default; the variant and detail branches prepend to
            // this sort or replace it.
            sSort.Append(" d.DocumentDate ");

            sJoins.Append("tdDocuments d ");
            sJoins.Append("INNER JOIN tdDocumentReferences dr ON d.DocumentID=dr.DocumentID ");
            sJoins.Append("INNER JOIN tsDocumentReferenceTypes drt ON dr.TypeID=drt.TypeID ");
            sJoins.Append("INNER JOIN tsDocumentTypes dt ON d.DocumentType=dt.DocumentTypeID");

            // WithLinkDocuments also admits link and image-link types. Documents with a positive
            // PrivateDocID are excluded in both cases.
            if (oProps.get_bProp("WithLinkDocuments", false))
                sFilter = new StringBuilder(" (dt.DocumentType='image' OR dt.documenttype = 'link' OR dt.documenttype = 'image-link') " +
                                            " AND ISNULL(d.PrivateDocID,0)<=0 ");
            else
                sFilter = new StringBuilder("dt.DocumentType='image' " +
                                            " AND ISNULL(d.PrivateDocID,0)<=0 ");

            // Only a positive variant ID takes this branch; 0 and -1 fall through to the
            // product-only filter.
            if (lVariantID > 0)
            {
                // Sorting TypeID descending puts rows of reference type 38, matched against the
                // variant, before rows of type 2, matched against the product.
                sSort.Insert(0, "dr.TypeID desc, dr.IsMainPicture, ");

                // AppendProductImagesWhenVariant: 0 gives variant images only, 1 gives variant
                // plus product images, 2 gives variant images if any exist and product images
                // otherwise. Other values add no reference filter at all.
                switch (lVariantWithProductImages)
                {
                    case 0:
                        sFilter.Append(" AND dr.ReferenceID=" + lVariantID + " AND drt.TypeID= 38 ");
                        break;
                    case 1:
                        // A LEFT JOIN keeps variant documents that have no product-document row.
                        // Product documents must still be Detail=-1 rows of this product, and they
                        // sort by PosID after the variant images.
                        if (bRespectImageDetailSetting)
                        {
                            sJoins.Append(" LEFT JOIN tdWebShopProductDocuments WSPD ON WSPD.DocumentID=d.DocumentID  ");
                            sSort = new StringBuilder("dr.TypeID desc, dr.IsMainPicture, WSPD.PosID ");
                            sFilter.Append(" AND ((dr.ReferenceID=" + lVariantID + " AND drt.TypeID= 38)");
                            sFilter.Append(" OR  (dr.ReferenceID=" + lProductID + " AND drt.TypeID=2 AND " +
                                           " WSPD.Detail=-1 AND WSPD.ProductID=" + lProductID + " )) ");
                        }
                        else
                            sFilter.Append(" AND ((dr.ReferenceID=" + lVariantID + " AND drt.TypeID= 38) OR  (dr.ReferenceID=" + lProductID + " AND drt.TypeID=2)) ");
                        sFilter.Append(" AND ((dr.ReferenceID=" + lVariantID + " AND drt.TypeID= 38) OR  (dr.ReferenceID=" + lProductID + " AND drt.TypeID=2)) ");
                        break;
                    case 2:
                        // Mode 2 first runs an existence check with the variant condition added to
                        // the current filter, then commits to either the variant or the product
                        // condition.
                        if (DataMethods.gbDBExists(moPortalInfo.oClientInfo, "d.DocumentID", sJoins.ToString(),
                                                sFilter + " AND dr.ReferenceID=" + lVariantID + " AND drt.TypeID= 38 ",
                                                PublicEnums.wfEnumDataSources.wfDataSourceData))
                            sFilter.Append(" AND dr.ReferenceID=" + lVariantID + " AND drt.TypeID= 38 ");
                        else
                        {
                            sFilter.Append(" AND dr.ReferenceID=" + lProductID + " AND drt.TypeID=2 ");
                            if (bRespectImageDetailSetting)
                            {
                                // In the product fallback, the INNER JOIN drops any document
                                // without a Detail=-1 product-document row for this product, and
                                // PosID becomes the only sort key.
                                sFilter = new StringBuilder(sFilter.ToString().gsClauseAnd(" WSPD.Detail=-1 " +
                                                    " AND WSPD.ProductID=" + lProductID + " "));
                                sJoins.Append(" INNER JOIN tdWebShopProductDocuments WSPD ON WSPD.DocumentID=d.DocumentID  ");
                                sSort = new StringBuilder(" WSPD.PosID ");
                            }
                        }

                        break;
                }
            }
            else
            {
                // No usable variant: only documents referenced by the product with type 2 are
                // selected.
                sFilter.Append(" AND dr.ReferenceID=" + lProductID + " AND drt.TypeID=2 ");
                if (bRespectImageDetailSetting)
                {
                    // As in the mode 2 fallback, the detail setting restricts the result to the
                    // product's Detail=-1 documents, ordered by PosID alone.
                    sFilter = new StringBuilder(sFilter.ToString().gsClauseAnd(" WSPD.Detail=-1" +
                                        " AND WSPD.ProductID=" + lProductID + " "));
                    sJoins.Append(" INNER JOIN tdWebShopProductDocuments WSPD ON WSPD.DocumentID=d.DocumentID  ");
                    sSort = new StringBuilder(" WSPD.PosID ");
                }
            }

            // A document group narrows every branch to that group; the value is passed through
            // gsStr2Sql before it is appended.
            if (sDocumentGroup.bIsNotNullOrEmpty())
                sFilter.Append(" AND d.DocumentGroup=" + DataTools.gsStr2Sql(sDocumentGroup));

            // bDraw reads DocumentID and DocumentDesc from these rows; TypeID is selected
            // alongside them.
            rs = DataMethods.grsGetDBRecordset(moPortalInfo.oClientInfo, "d.DocumentID, d.DocumentDesc, drt.TypeID", sJoins.ToString(), sFilter.ToString(),
                                                "", sSort.ToString(), PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs;
        }

        /// <summary>
        /// Method for creating the parameter-String to put in the JS-Function of the fancybox WP-Element
        /// </summary>
        /// <param name="sPadding"></param>
        /// <param name="bAutoPlay"></param>
        /// <param name="sOpenEfect"></param>
        /// <param name="sCloseEffect"></param>
        /// <param name="sChangeEffect"></param>
        /// <param name="sOpenSeepd"></param>
        /// <param name="sCloseSpeed"></param>
        /// <param name="sCyclicSpeed"></param>
        /// <param name="sChangeSpeed"></param>
        /// <param name="bCloseBtn"></param>
        /// <param name="bArrows"></param>
        /// <param name="bEscapeBtn"></param>
        /// <param name="sOverlayColor"></param>
        /// <param name="sOverlayOpacity"></param>
        /// <param name="sTitlePosition"></param>
        /// <returns></returns>
        private string msBuildParamString(string sPadding, bool bAutoPlay, string sOpenEfect, string sCloseEffect, string sChangeEffect, string sOpenSeepd,
                                        string sCloseSpeed, string sCyclicSpeed, string sChangeSpeed, bool bCloseBtn, bool bArrows, bool bEscapeBtn,
                                        string sOverlayColor, string sOverlayOpacity, string sTitlePosition)
        {
            // Builds the option object body for the newer plugin. Numbers go through glCInt, so
            // padding "10" gives " padding : 10,".
            string sReturn = "";

            sReturn += " padding : " + Convert.ToString(DataTypeFunctions.glCInt(sPadding)) + ",";

            // Auto play is written only when cycling is on, using CyclicSpeed as the interval; the
            // default 3000 gives "playSpeed : 3000".
            if (DataTypeFunctions.gbCBool(bAutoPlay))
                sReturn += " autoPlay : true, playSpeed : " + DataTypeFunctions.glCInt(sCyclicSpeed) + ", ";


            // One change effect and one change speed are applied to both next and prev.
            sReturn += " openEffect : '" + sOpenEfect + "',";
            sReturn += " nextEffect : '" + sChangeEffect + "',";
            sReturn += " prevEffect : '" + sChangeEffect + "',";
            sReturn += " closeEffect : '" + sCloseEffect + "',";
            sReturn += " openSpeed : " + DataTypeFunctions.glCInt(sOpenSeepd) + ",";
            sReturn += " closeSpeed : " + DataTypeFunctions.glCInt(sCloseSpeed) + ",";
            sReturn += " nextSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed) + ",";
            sReturn += " prevSpeed : " + DataTypeFunctions.glCInt(sChangeSpeed) + ",";

            // As in the old branch, these flags are written only when off; a disabled escape
            // button is expressed by setting the close key to null.
            if (!DataTypeFunctions.gbCBool(bCloseBtn))
                sReturn += " closeBtn : false,";

            if (!DataTypeFunctions.gbCBool(bArrows))
                sReturn += " arrows : false,";

            if (!DataTypeFunctions.gbCBool(bEscapeBtn))
                sReturn += " close : null,";

            // The helpers block is always written, so an empty overlay color or title position is
            // emitted as an empty string.
            sReturn += " helpers : { ";
            sReturn += " overlay : { ";
            sReturn += " css : { 'background': '" + sOverlayColor + "' } ";
            sReturn += " }, ";
            sReturn += " title : { ";
            sReturn += " type : '" + sTitlePosition + "'";
            sReturn += " } ";
            sReturn += " } ";

            return sReturn;
        }

        /// <summary>
        /// Internal method that helps format parameters for the add-ins.
        /// </summary>
        /// <param name="sParamList"></param>
        /// <param name="sParamName"></param>
        /// <param name="sParamValue"></param>
        /// <returns></returns>
        private string msAddParam(string sParamList, string sParamName, string sParamValue)
        {
            // A comma is added only when the list already has an entry, so the first pair gets no
            // leading separator.
            if (!string.IsNullOrEmpty(sParamList))
                sParamList += ",";

            // The three speed keys are written as unquoted integers through glCInt; speedIn "300"
            // gives "'speedIn':300".
            if (sParamName == "speedIn" || sParamName == "speedOut" || sParamName == "changeSpeed")
                sParamList = sParamList + "'" + sParamName + "':" + DataTypeFunctions.glCInt(sParamValue);
            else
            {
                // The literals "true" and "false" stay unquoted booleans; every other value is
                // single-quoted, for example "'transitionIn':'fade'".
                if (sParamValue == "false" || sParamValue == "true")
                    sParamList = sParamList + "'" + sParamName + "':" + sParamValue;
                else
                    sParamList = sParamList + "'" + sParamName + "':'" + sParamValue + "'";
            }
            return sParamList;
        }

        public override bool bOnInsertNewElement(ClientInfo oClientInfo)
        {
            // Seeds a new element with defaults. Flags use "0" for off and "-1" for on, as read by
            // get_bProp in bDraw. A FancyBoxVersion of "0" makes bDraw choose the plugin from the
            // jQuery include.
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Opacity", "0");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Cyclic", "0");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ShowCloseButton", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ShowNavArrows", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "EnableEscapeButton", "-1");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionIn", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionOut", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "TransitionChange", "fade");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ChangeFade", "fast");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Width", "560");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Height", "240");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "OverlayColor", "#666");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "FancyBoxVersion", "0");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "OverlayOpacity", "0.3");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "SpeedIn", "300");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "SpeedOut", "300");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "CyclicSpeed", "3000");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "ChangeSpeed", "300");
            EditTools.gbSetElementPropertyValue(oClientInfo, mlElementID, "Padding", "10");

            return true;
        }



        /// <summary>
        /// returns the documentID of a different size of the image than the main document id.
        /// Usually the main document ID is a very big picture and is not suitable for faster download fpr the web portal.
        /// </summary>
        /// <param name="lMainDocumentID"></param>
        /// <param name="sImageSizeName"></param>
        /// <param name="oListAllDocuments"></param>
        /// <returns></returns>
        private int mlGetImageSizeDocumentID(int lMainDocumentID, string sImageSizeName, List<DynamicObject> oListAllDocuments)
        {
            // Returns the main ID unchanged when there is no size list, the ID is 0, or no size
            // name was given; callers can therefore always use the result as a document ID.
            if (oListAllDocuments == null || lMainDocumentID == 0 || string.IsNullOrEmpty(sImageSizeName)) return lMainDocumentID;
            // The first row matching both the size name and the main document is used. For main
            // 100 with a row for "small" pointing to 105, asking for "small" gives 105.
            DynamicObject oDoc = oListAllDocuments.Find(doc => doc.get_sProp("ImageSizeName") == sImageSizeName && doc.get_lProp("MainDocumentID") == lMainDocumentID);
            // A missing row or an image ID of 0 falls back to the main document, so a missing size
            // never produces an empty image.
            if (oDoc == null || oDoc.get_lProp("ImageDocumentID") == 0) return lMainDocumentID;
            return oDoc.get_lProp("ImageDocumentID");
        }


        #endregion
    }
}
