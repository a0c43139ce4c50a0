/*
 * Renders a product image gallery: one zoomable main image plus a clickable thumbnail list, driven
 * by the jQuery EasyZoom plugin. bDraw reads the element's properties and takes the product (and,
 * if enabled, the variant) from the portal parameters. It queries the product's and/or variant's
 * image documents together with their size-specific image documents and merges the rows into one
 * list. For each base document, mlGetImageSizeDocumentID picks the sized image. mDrawMainImage and
 * mDrawThumpImage write the markup, and an inline script makes thumbnail clicks swap the main
 * image. bDraw must fill msLoadingImg and msImgFailed before mDrawMainImage reads them.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Elements.JQuery
{
    public class ProductEasyZoom : dorrador.FrontendApp.WebPortal.Base.WPElement
    {
        /// <summary>
        /// Translated notice texts that mDrawMainImage writes into the data-loading-notice and
        /// data-error-notice attributes; they are set only at the top of bDraw, so the drawing
        /// helpers depend on bDraw having run first.
        /// </summary>
        private string msLoadingImg, msImgFailed;
        public override bool bDraw(dorrador.Sys.Tools.FastString osHTML)
        {
            // When the properties cannot be read, nothing is appended to osHTML and the element
            // reports failure.
            if (!bReadProps())
                return false;
            msLoadingImg = dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(this.moPortalInfo.oClientInfo, "Bild wird geladen", this.moPortalInfo.sLanguage);
            msImgFailed = dorrador.Sys.Main.Dictionary.gsTranslateUserLanguage(this.moPortalInfo.oClientInfo, "Bild konnte nicht geladen werden", this.moPortalInfo.sLanguage);
            int lProductID, lViewID, lWithVariantImages;
            lProductID = FrontendApp.WebPortal.Base.Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "ProductID");
            lViewID = 0;
            string sSelect;
            string sImgSizeName_Std, sImgSizeName_Zoom, sImgSizeName_Thump;
            string sWPFormatContainerExt, sWPFormatMainImageExt, sWPFormatThumpImageExt, sWPFormatThumpContainerExt, sWPFormatThumpItemExt;
            int lDocID;
            var sPortalPath_Std = string.Empty;
            var sPortalPath_Zoom = string.Empty;
            var sPortalPath_Thump = string.Empty;
            string sAltText = string.Empty;


            // Defaults are passed to every gsGetDocumentPortalPath call; with absolute links
            // enabled, the SSL flag follows the portal and bAbsoluteDocs is switched off.
            bool bAbsoluteSSL = false;
            bool bAbsoluteDocs = true;
            bool bLinkDocs = false;
            if (this.moPortalInfo.bUseAbsoluteLinks == true)
            {
                bAbsoluteSSL = this.moPortalInfo.bSSL;
                bAbsoluteDocs = false;
            }
            sImgSizeName_Std = this.oProps.get_sProp("ImgSizeStd", "");
            sImgSizeName_Thump = this.oProps.get_sProp("ImgSizeThump", "");
            sImgSizeName_Zoom = this.oProps.get_sProp("ImgSizeZoom", "");
            bLinkDocs = this.oProps.get_bProp("UseLinkDocs", false);

            // Each CSS class setting prefers the WPFormat...Ext property and falls back to the
            // older Class... property only when the first is empty.
            sWPFormatContainerExt = this.oProps.get_sProp("WPFormatContainerExt", "");
            if (string.IsNullOrEmpty(sWPFormatContainerExt)) sWPFormatContainerExt = this.oProps.get_sProp("ClassContainer", "");

            sWPFormatMainImageExt = this.oProps.get_sProp("WPFormatMainImageExt", "");
            if (string.IsNullOrEmpty(sWPFormatMainImageExt)) sWPFormatMainImageExt = this.oProps.get_sProp("ClassMainImage", "");

            sWPFormatThumpImageExt = this.oProps.get_sProp("WPFormatThumpImageExt", "");
            if (string.IsNullOrEmpty(sWPFormatThumpImageExt)) sWPFormatThumpImageExt = this.oProps.get_sProp("ClassThumpImage", "");

            sWPFormatThumpContainerExt = this.oProps.get_sProp("WPFormatThumpContainerExt", "");
            if (string.IsNullOrEmpty(sWPFormatThumpContainerExt)) sWPFormatThumpContainerExt = this.oProps.get_sProp("ClassThumpContainer", "");

            sWPFormatThumpItemExt = this.oProps.get_sProp("WPFormatThumpItemExt", "");
            if (string.IsNullOrEmpty(sWPFormatThumpItemExt)) sWPFormatThumpItemExt = this.oProps.get_sProp("ClassThumpItem", "");

            // Mode per the condition further down: 0 uses product images only; 1 uses variant
            // images and falls back to product images when the variant has none; 2 loads both,
            // product rows first.
            lWithVariantImages = this.oProps.get_lProp("WithVariantImages", 0);
            if (lWithVariantImages > 0)
            {
                // The VariantID parameter is kept only if a tdProductVariants row pairs it with
                // this product; otherwise it becomes 0 and the variant query is skipped.
                lViewID = FrontendApp.WebPortal.Base.Toolfunctions.glGetWebPortalParam(this.moPortalInfo, "VariantID");
                if (lViewID > 0)
                {
                    if (!dorrador.Sys.Data.DataMethods.gbDBExists(this.moPortalInfo.oClientInfo, "1", "tdProductVariants", "VariantID=" + lViewID + " AND ProductID=" + lProductID, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                        lViewID = 0;

                }

            }

            // Builds a comma list of the configured size names, each passed through gs2Sql, in the
            // order thumbnail, standard, zoom; for sizes a and b it grows to ",a,b" and the trim
            // leaves "a,b". It stays empty when no size is configured.
            string sImgSizesNames = string.Empty;
            if (!string.IsNullOrEmpty(sImgSizeName_Thump)) sImgSizesNames += "," + sImgSizeName_Thump.gs2Sql();
            if (!string.IsNullOrEmpty(sImgSizeName_Std)) sImgSizesNames += "," + sImgSizeName_Std.gs2Sql();
            if (!string.IsNullOrEmpty(sImgSizeName_Zoom)) sImgSizesNames += "," + sImgSizeName_Zoom.gs2Sql();
            if (!string.IsNullOrEmpty(sImgSizesNames)) sImgSizesNames = sImgSizesNames.TrimStart(new char[] { ',' });




            Sys.Data.Recordset rsData;
            string sTable, sClause, sOrder;
            rsData = null;
            Sys.Data.Recordset rs2;
            rs2 = null;
            // Each result row pairs a base DocumentID with one sized ImageDocumentID and its
            // ImageSizeName, so one document can yield several rows, one per size.
            sSelect = "D.DocumentID, ImageDocumentID, ImageSizeName";
            // With UseLinkDocs, documents of type IDs 24 and 25 count as images too, not only the
            // type named Image.
            string sClause2Images = bLinkDocs ? " (DT.DocumentType = 'Image' OR DT.DocumentTypeID IN (24,25) ) " : " DT.DocumentType = 'Image' ";
            rs2 = null;
            rsData = null;
            if (lWithVariantImages > 0 && lViewID > 0)
            {

                // The size filter is appended to the LEFT JOIN's ON condition rather than the
                // WHERE clause, so a document without a matching size still returns one row with
                // empty image columns instead of being dropped.
                sTable = "tdDocumentReferences R LEFT JOIN tdWebShopProductImages ON tdWebShopProductImages.MainDocumentID = DocumentID ";
                if (!string.IsNullOrEmpty(sImgSizesNames))
                    sTable += " AND ImageSizeName IN (" + sImgSizesNames + ") ";
                sTable += " INNER JOIN tdDocuments D ON D.DocumentID = R.DocumentID ";
                sTable += " INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID = D.DocumentType ";
                // Private documents (PrivateDocID above 0) are excluded; rows are ordered by the
                // IsMainPicture column.
                sClause = "R.TypeID =38 AND R.ReferenceID = " + lViewID + " AND (ISNULL(D.PrivateDocID, 0) <= 0) AND " + sClause2Images;
                sOrder = "R.IsMainPicture";
                rsData = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(this.moPortalInfo.oClientInfo, sSelect, sTable, sClause, string.Empty, sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }

            // True for mode 0, for mode 2 regardless of variant results, and for mode 1 only when
            // the variant query was skipped or returned no rows.
            if (lWithVariantImages == 0 || (lWithVariantImages == 2 || (lWithVariantImages == 1 && (rsData == null || rsData.EOF))))
            {
                sTable = "tdWebshopProductDocuments WSPD  LEFT JOIN tdWebshopProductImages PI ON PI.MainDocumentID = WSPD.DocumentID ";

                if (!string.IsNullOrEmpty(sImgSizesNames))
                    sTable += " AND ImageSizeName IN (" + sImgSizesNames + ") ";
                sTable += " LEFT JOIN tdWPImageSizes ImgS ON ImgS.SizeName=PI.ImageSizeName AND ImgS.InActive <> -1 ";

                sTable += " INNER JOIN tdDocuments D ON D.DocumentID = WSPD.DocumentID ";
                sTable += " INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID = D.DocumentType ";
                // Only product-document rows flagged Detail = -1 are used, ordered by PosID, with
                // the same private-document and image-type filters as the variant query.
                sClause = "WSPD.Detail=-1 AND WSPD.ProductID=" + lProductID;
                sClause = sClause.gsClauseAnd("ISNULL(D.PrivateDocID, 0) <= 0 ");
                sClause = sClause.gsClauseAnd(sClause2Images);
                sOrder = "WSPD.PosID";
                rs2 = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(this.moPortalInfo.oClientInfo, sSelect, sTable, sClause, "", sOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            // Product rows are added before variant rows, so in mode 2 the first product image
            // becomes the main image.
            List<Sys.Tools.DynamicObject> olistAllDocuments = new List<Sys.Tools.DynamicObject>();
            if (rs2 != null && rs2.EOF == false)
            {
                rs2.goDynObjectList();
                olistAllDocuments.AddRange(rs2.goDynObjectList());
            }
            if (rsData != null && rsData.EOF == false)
            {
                rsData.goDynObjectList();
                olistAllDocuments.AddRange(rsData.goDynObjectList());
            }



            osHTML.bAppend("<div id=\"" + sElementName + "\" ");
            
            if (!string.IsNullOrEmpty(sWPFormatContainerExt))
                osHTML.bAppend(" class=\"" + sWPFormatContainerExt + "\" ");
            osHTML.bAppend(">");
            // Collapses the per-size rows into distinct base document IDs in first-seen order;
            // e.g. rows for document 10 in sizes S and L plus document 12 give [10, 12].
            List<int> olisImgDocuments = olistAllDocuments.Select(oDoc => oDoc.get_lProp("DocumentID", 0)).Distinct().ToList();
            // With no images, only the optional ReplacementImagePath, prefixed with the portal
            // image path, is written; no EasyZoom scripts are registered and no thumbnail list is
            // produced.
            if (olisImgDocuments.Count() == 0)
            {
                string sImgSrc = this.oProps.get_sProp("ReplacementImagePath", "");
                if (!string.IsNullOrEmpty(sImgSrc))
                {
                    sImgSrc = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sImgSrc;
                    osHTML.bAppend("<img src=\"" + sImgSrc + "\" ");
                    if (!string.IsNullOrEmpty(sWPFormatMainImageExt))
                        osHTML.bAppend(" class=\"" + sWPFormatMainImageExt + "\" ");
                    osHTML.bAppend(" /> ");
                }



            }
            else
            {
                // The plugin's script and stylesheet are registered only when at least one image
                // will be rendered.
                this.moPortalInfo.gbAddBodyEndScriptInclude("/web/easyzoom/easyzoom.js");
                this.moPortalInfo.gbAddHeaderScriptInclude("/web/easyzoom/easyzoom.css");
                int lMainImgDocID;
                // The first distinct document is the main image; it also appears again in the
                // thumbnail list below.
                lMainImgDocID = olisImgDocuments[0];
                lDocID = 0;
                // sURLAppendix is passed by ref and reset before each path lookup so a value from
                // one call is not carried into the next.
                string sURLAppendix = "";
                lDocID = mlGetImageSizeDocumentID(lMainImgDocID, sImgSizeName_Std, olistAllDocuments);
                sPortalPath_Std = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bAbsoluteSSL, lDocID, false, "", ref sURLAppendix, "", bAbsoluteDocs);
                sURLAppendix = "";
                lDocID = mlGetImageSizeDocumentID(lMainImgDocID, sImgSizeName_Zoom, olistAllDocuments);
                sPortalPath_Zoom = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bAbsoluteSSL, lDocID, false, "", ref sURLAppendix, "", bAbsoluteDocs);
                sAltText = Toolfunctions.gsGetDocumentAltText(this.moPortalInfo, lMainImgDocID);


                mDrawMainImage(osHTML, sPortalPath_Zoom, sPortalPath_Std, sWPFormatMainImageExt, sAltText);
                osHTML.bAppend("<ul id=\"" + sElementName + "_ThumpList\" ");
                if (!string.IsNullOrEmpty(sWPFormatThumpContainerExt))
                    osHTML.bAppend(" class=\"" + sWPFormatThumpContainerExt + "\" ");
                osHTML.bAppend(">");
                // For each document, the thumbnail, zoom and standard paths are resolved
                // separately; any size without its own image falls back to the base document.
                foreach (var lDoc in olisImgDocuments)
                {
                    sURLAppendix = "";
                    lDocID = mlGetImageSizeDocumentID(lDoc, sImgSizeName_Thump, olistAllDocuments);
                    sPortalPath_Thump = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bAbsoluteSSL, lDocID, false, "", ref sURLAppendix, "", bAbsoluteDocs);
                    sURLAppendix = "";
                    lDocID = mlGetImageSizeDocumentID(lDoc, sImgSizeName_Zoom, olistAllDocuments);
                    sPortalPath_Zoom = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bAbsoluteSSL, lDocID, false, "", ref sURLAppendix, "", bAbsoluteDocs);
                    sURLAppendix = "";
                    lDocID = mlGetImageSizeDocumentID(lDoc, sImgSizeName_Std, olistAllDocuments);
                    sPortalPath_Std = Toolfunctions.gsGetDocumentPortalPath(this.moPortalInfo, bAbsoluteSSL, lDocID, false, "", ref sURLAppendix, "", bAbsoluteDocs);
                    sAltText = Toolfunctions.gsGetDocumentAltText(this.moPortalInfo, lDoc);


                    
                    osHTML.bAppend("<li ");
                    if (!string.IsNullOrEmpty(sWPFormatThumpItemExt))
                        osHTML.bAppend(" class=\"" + sWPFormatThumpItemExt + "\" ");
                    osHTML.bAppend(">");
                    mDrawThumpImage(osHTML, sPortalPath_Zoom, sPortalPath_Thump, sPortalPath_Std,  sWPFormatThumpImageExt, sAltText);
                    osHTML.bAppend("</li>");
                }
                osHTML.bAppend("</ul>");
                // In edit mode a line break follows each statement; otherwise the script is
                // emitted on one line. On document ready it initialises EasyZoom on every
                // .easyzoom element and selects this element's instance through the
                // easyzoom--with-thumbnails-lElementID class set in mDrawMainImage. Clicks on
                // thumbnail anchors are delegated so they call swap with the anchor's
                // data-standard and href values.
                osHTML.bAppend("<script>");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("$(document).ready(function() { ");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("var $easyzoom = $('.easyzoom').easyZoom();");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("var api1 = $easyzoom.filter('.easyzoom--with-thumbnails-" + lElementID + "').data('easyZoom');");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("$('#" + sElementName + "_ThumpList').on('click', 'a', function(e) {");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("var $this = $(this);");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("e.preventDefault();");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("api1.swap($this.data('standard'), $this.attr('href'));");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("});");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("});");
                if (this.moPortalInfo.bInEditMode)
                    osHTML.bAppend(Sys.Tools.StringFunctions.vbCrLf());
                osHTML.bAppend("</script>");
                // Repeats the same wiring inside a global function gInitEasyZoom, which this
                // markup defines but does not call.
                osHTML.bAppend("<script>");
                osHTML.bAppend("function gInitEasyZoom() { ");
                osHTML.bAppend("var $easyzoom = $('.easyzoom').easyZoom();");
                osHTML.bAppend("var api1 = $easyzoom.filter('.easyzoom--with-thumbnails-" + lElementID + "').data('easyZoom');");
                osHTML.bAppend("$('#" + sElementName + "_ThumpList').on('click', 'a', function(e) {");
                osHTML.bAppend("var $this = $(this);");
                osHTML.bAppend("e.preventDefault();");
                osHTML.bAppend("api1.swap($this.data('standard'), $this.attr('href'));");
                osHTML.bAppend("});");
                osHTML.bAppend("}");
                osHTML.bAppend("</script>");


            }
            // Closes the outer container in both branches, so the element always emits a balanced
            // div and reports success.
            osHTML.bAppend("</div>");




            return true;

            }


        /// <summary>
        /// Returns the ImageDocumentID of the first row whose DocumentID and ImageSizeName both
        /// match, or the base ID when there is no such row or its ImageDocumentID is 0. With a row
        /// {DocumentID 10, ImageDocumentID 55, ImageSizeName Zoom}, (10, Zoom) gives 55, while (10,
        /// Thumb) without a matching row gives 10.
        /// </summary>
        private int mlGetImageSizeDocumentID(int lMainDocumentID, string sImageSizeName, List<Sys.Tools.DynamicObject> oListAllDocuments)
        {
            var oDoc = oListAllDocuments.Find(doc => doc.get_sProp("ImageSizeName", "") == sImageSizeName && doc.get_lProp("DocumentID", 0) == lMainDocumentID);
            if (oDoc == null || oDoc.get_lProp("ImageDocumentID", 0) == 0)
                return lMainDocumentID;

            return oDoc.get_lProp("ImageDocumentID", 0); 
        }


        /// <summary>
        /// Writes the zoom container: the anchor's href is the zoom image that EasyZoom loads, and
        /// the img shows the standard image. The per-element class is what the inline script
        /// filters on, so it must match lElementID there. Attribute values are concatenated
        /// unchanged.
        /// </summary>
        private void mDrawMainImage(Sys.Tools.FastString osHTML, string sImgPathZoom, string sImgPathStd, string sClass, string sAltText)
        {


            osHTML.bAppend("<div data-loading-notice='"+msLoadingImg + "'  data-error-notice='"+msImgFailed + "'  class='easyzoom easyzoom--overlay easyzoom--with-thumbnails-" + lElementID +"'  id=\"" + sElementName + "_MainImgContainer\">");
            osHTML.bAppend("<a href=\"" + sImgPathZoom + "\">");

            osHTML.bAppend("<img id=\"" + sElementName + "_MainImg\" ");
            osHTML.bAppend(" src=\"" + sImgPathStd + "\" ");
            if (!string.IsNullOrEmpty(sAltText))
                osHTML.bAppend(" alt=\"" + sAltText + "\" ");
            if (!string.IsNullOrEmpty(sClass))
                osHTML.bAppend(" class=\"" + sClass + "\" ");
            osHTML.bAppend(" /> ");
            osHTML.bAppend("</a>");
            osHTML.bAppend("</div>");

        }

        /// <summary>
        /// Writes one thumbnail: the img shows the thumbnail path, while the anchor's href (zoom
        /// path) and data-standard (standard path) are the two values the click handler hands to
        /// swap.
        /// </summary>
        private void mDrawThumpImage(Sys.Tools.FastString osHTML, string sImgPathZoom, string sImgPathThump, string sImgPathStd, string sClass, string sAltText)
        {
            osHTML.bAppend("<a href=\"" + sImgPathZoom + "\"  data-standard=\"" + sImgPathStd + "\" >");
            osHTML.bAppend("<img ");
            osHTML.bAppend(" src=\"" + sImgPathThump + "\" ");
            if (!string.IsNullOrEmpty(sAltText))
                osHTML.bAppend(" alt=\"" + sAltText + "\" ");
            if (!string.IsNullOrEmpty(sClass))
                osHTML.bAppend(" class=\"" + sClass + "\" ");
            osHTML.bAppend(" /> ");
            osHTML.bAppend("</a>");
        }


    }


    

}
