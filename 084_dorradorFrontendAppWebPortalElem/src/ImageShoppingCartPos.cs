/*
 * Renders the image for the shopping cart position named by the ShoppingCartPosID portal param.
 * The position's product and variant are loaded first. If VariantImage is set, an image referenced
 * to the variant is tried; otherwise, or when none is found, the product's master webshop image is
 * used. The image URL, title and alt text come from the first document row found. A configured
 * fallback image is used when no document URL results, and no tag is written when there is still
 * no URL.
 */
using dorrador.FrontendApp.WebPortal.Base;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.WebPortal.Elements.ShopAdd
{
  public class ImageShoppingCartPos : WPElement
  {
    public override bool bDraw(FastString osHTML)
    {

      if (!bReadProps())
        return false;

      string sWPFormatImageExt
        , sWidth
        , sHeight
        , sImageUrl = string.Empty
        , sAltText = string.Empty
        , sFallbackImage;
      bool bForceAltText
        , bVariantImage;
      int lPosID
        , lProductID
        , lVariantID
        , lDocumentID = 0;
      bool bLinkSsl = false;
      string sDocumentTitle = string.Empty;
      bool bCheckHost = true;
      FastRecordset rsQuery
        , rsDocument;
      string sTables = string.Empty
        , sWhere = string.Empty
        , sColumns = "D.DocumentID, D.DocumentDesc"
        , sOrderby = string.Empty;

      var prop = oProps;
      sWPFormatImageExt = prop.get_sProp("WPFormatImageExt", "");
      if (string.IsNullOrEmpty(sWPFormatImageExt))
        sWPFormatImageExt = prop.get_sProp("ClassImage", "");
      bForceAltText = prop.get_bProp("ForceAltText", false);
      bVariantImage = prop.get_bProp("VariantImage", false);
      sWidth = prop.get_sProp("Width", "");
      sHeight = prop.get_sProp("Height", "");
      sFallbackImage = prop.get_sProp("FallbackImage", "");

      lPosID = Toolfunctions.glGetWebPortalParam(moPortalInfo, "ShoppingCartPosID");
      // Position 0 means no cart position is in context, so nothing is drawn and drawing still
      // succeeds.
      if (lPosID == 0)
        return true;
      rsQuery = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo,
        "ProductID, VariantID",
        "tdWPShoppingCartPos",
        "PosID=" + lPosID.ToString(),
        "",
        "",
        PublicEnums.wfEnumDataSources.wfDataSourceData);

      // A position ID with no matching row is treated as an error.
      if (rsQuery.EOF)
        return false;

      lProductID = rsQuery[0].lValue;
      lVariantID = rsQuery[1].lValue;

      rsDocument = null;

      //Variant Image
      if (bVariantImage)
      {

        // Variant images are only searched for a real variant. Reference type 38 is tied to the
        // variant ID, and rows are ordered by IsMainPicture; only the first row is used.
        if (lVariantID > 0)
        {

          sTables = "tdDocumentReferences DR INNER JOIN tdDocuments D ON D.DocumentID=DR.DocumentID "
                  + " INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID=D.DocumentType ";

          sWhere = "DT.DocumentType='Image'";
          sWhere = sWhere.gsClauseAnd("DR.TypeID=38");
          sWhere = sWhere.gsClauseAnd("DR.ReferenceID=" + lVariantID.ToString());
          sOrderby = "IsMainPicture";
          rsDocument = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, sColumns, sTables, sWhere, "",
                                                                   sOrderby, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
      }



      //Standard Image
      if (rsDocument == null || rsDocument.EOF)
      {
        sTables = "tdWebshopProductDocuments WSPD INNER JOIN tdDocuments D ON D.DocumentID=WSPD.DocumentID "
             + " INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID=D.DocumentType ";
        sWhere = "DT.DocumentType='Image'";
        sWhere = sWhere.gsClauseAnd("WSPD.ProductID=" + lProductID.ToString());
        // Only documents flagged Master = -1 qualify, taken in PosID order.
        sWhere = sWhere.gsClauseAnd("WSPD.Master=-1");
        sOrderby = "WSPD.PosID";
        rsDocument = DataMethods.gfrsGetFastRecordset(moPortalInfo.oClientInfo, sColumns, sTables, sWhere, "",
                                                                 sOrderby, PublicEnums.wfEnumDataSources.wfDataSourceData);
      }

      if (rsDocument != null && !rsDocument.EOF)
      {
        // With absolute links the URL uses the portal's SSL setting and skips the host check.
        // Otherwise it is built as non-SSL with the host check.
        if (moPortalInfo.bUseAbsoluteLinks)
        {
          bLinkSsl = moPortalInfo.bSSL;
          bCheckHost = false;
        }


        lDocumentID = rsDocument[0].lValue;
        sDocumentTitle = rsDocument[1].sValue;
        string sExtension = "";
        sImageUrl = Toolfunctions.gsGetDocumentPortalPath(moPortalInfo, bLinkSsl, lDocumentID, false, "", ref sExtension, "", bCheckHost);
      }

      if (lDocumentID > 0
         && !string.IsNullOrEmpty(sImageUrl))
      {
        // The alt text is looked up per document and portal language. When ForceAltText is set and
        // none is found, the product's Name1 is used instead.
        sAltText = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "AltText", "tdWPDocumentAltTexts",
                 "DocumentID=" + lDocumentID.ToString() + " AND LanguageID=" + moPortalInfo.sLanguage.gs2Sql(), "",
                 PublicEnums.wfEnumDataSources.wfDataSourceData);
        if (string.IsNullOrEmpty(sAltText) & bForceAltText)
          sAltText = DataMethods.gsGetDBValue(moPortalInfo.oClientInfo, "Name1", "tdProducts",
                                                                 "ProductID=" + lProductID.ToString(), "",
                                                                 PublicEnums.wfEnumDataSources.wfDataSourceData);
      }

      // The fallback image lives under the portal image path. It has no alt text or title, because
      // no document was found.
      if (string.IsNullOrEmpty(sImageUrl) &&  !string.IsNullOrEmpty(sFallbackImage))
        sImageUrl = Toolfunctions.gsGetImagePath(moPortalInfo, true, false) + "/" + sFallbackImage;

      if (!string.IsNullOrEmpty(sImageUrl))
      {
        osHTML.bAppend("<img id=\"" + sElementName + "\" ");

        if (!string.IsNullOrEmpty(sWPFormatImageExt))
          osHTML.bAppend(" class=\"" + sWPFormatImageExt + "\" ");

        if (!string.IsNullOrEmpty(sAltText))
          osHTML.bAppend(" alt=\"" + sAltText + "\" ");

        if (!string.IsNullOrEmpty(sDocumentTitle))
          osHTML.bAppend(" title=\"" + sDocumentTitle + "\" ");

        if (!string.IsNullOrEmpty(sWidth))
          osHTML.bAppend(" width=\"" + sWidth + "\" ");


        if (!string.IsNullOrEmpty(sHeight))
          osHTML.bAppend(" height=\"" + sHeight + "\" ");

        osHTML.bAppend("src=\"" + sImageUrl + "\" ");

        osHTML.bAppend(" /> ");
      }

      return true;
    }



  }

}
