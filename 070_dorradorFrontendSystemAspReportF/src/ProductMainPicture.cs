/*
 * Renders a report field as a div that shows a product's main picture. bDraw reads a product ID
 * from the current record, using the column named by the ProductID property. It looks up that
 * product's main image document in the database and gets a link to it. It then writes an img tag
 * inside a positioned div whose class comes from the report's format table.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.FrontendSystem.AspReports;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
  public class ProductMainPicture : dorrador.FrontendSystem.AspReports.ReportField
  {

    public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
    {
      string sProductID = this.oProps.get_sProp("ProductID");
      this.SetHeightInStyle = true;
      var sClass = string.Empty;
      // A Format key missing from the table leaves sClass empty, so no class attribute is written.
      if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out sClass))
        sClass = string.Empty;

      int iProductID = 0;
      try
      {
        // Any failure while reading or converting the value is swallowed and leaves iProductID at
        // 0, which skips the lookup.
        iProductID = DataTypeFunctions.glCInt(SmartReportTools.DataTools.gsGetRecordsetValue(rs, sProductID));
      }
      catch
      {
      }

      var sPicWidth = this.oProps.get_sProp("ImgWidth");
      var sPicHeight = this.oProps.get_sProp("ImgHeight");
      var strLink = string.Empty;
      
      // With neither size given, the image fills the field along its longer side. For example, a
      // field 200 high and 100 wide gets width 100%, and its height is left to scale.
      if (string.IsNullOrEmpty(sPicHeight) && String.IsNullOrEmpty(sPicWidth))
      {
        if (this.cHeight > this.cWidth)
          sPicWidth = "100%";
        else
          sPicHeight = "100%";
      }

      if (iProductID > 0)
      {
        var tables = "tdDocumentReferences DR INNER JOIN tdDocuments D ON D.DocumentID=DR.DocumentID INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID=D.DocumentType";
        // Finds the reference of an Image-type document flagged as main picture for this product,
        // or 0 when none matches.
        var iDocumentID = DataMethods.glGetDBValue(this.oClientInfo, "DR.DocumentID", tables, "DR.ReferenceID=" + iProductID + " AND DR.TypeID=2 AND DT.DocumentType='Image' AND DR.IsMainPicture = -1", 0);
        var strError = "";
        bool bSecure = false;
        // The link is secure when ForceDocumentsSSL reads "true" in any letter case, or when the
        // current request already uses SSL.
        if (StringFunctions.LCase(SysOptions.get_sOption("ForceDocumentsSSL", this.oClientInfo.sAppName)) == "true" || this.oClientInfo.bSSLRequest)
          bSecure = true;

        strLink = DocDocumentsT.gsGetDocumentLink(this.oClientInfo, bSecure, iDocumentID, false, "", ref strError);
      }

      osReport.bAppend("<div ");
      osReport.bAppend(" id=\"" + this.lFieldID + "\" ");
      osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
      osReport.bAppend(this.sMouseEventInfos);

      if (!string.IsNullOrEmpty(sClass))
        osReport.bAppend(" class=\"" + sClass + "\" ");

      osReport.bAppend(">");

      // Without a link the div stays empty, except in design mode with no ProductID configured,
      // where a placeholder text is shown.
      if (!string.IsNullOrEmpty(strLink))
      {
        var sImgStyle = string.Empty;
        if (!string.IsNullOrEmpty(sPicWidth))
          sImgStyle += " width: "+ sPicWidth + ";";
        if (!string.IsNullOrEmpty(sPicHeight))
          sImgStyle += " height: " + sPicHeight + ";";

        osReport.bAppend("<img ");
        osReport.bAppend(" src=\"" + strLink  + "\" ");
        osReport.bAppend(" style=\"" + sImgStyle + "\" ");
        osReport.bAppend(">");
        osReport.bAppend("</img>");

      }
      else if (string.IsNullOrEmpty(sProductID) && this.bDesignModues)
        osReport.bAppend("{Keine Artikel-ID}");

      osReport.bAppend("</div>");

      return true;
    }
  }
}
