/*
 * Renders an address's main picture as an img inside a positioned report div. The address ID comes
 * from the current record and is used to look up the image document marked as main picture. A
 * document link built from that document becomes the img source. When no ID or no picture is
 * found, the div is still written, so the field keeps its box.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.FrontendSystem.AspReports;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    /// <summary>
    /// Hauptbild der Adresse
    /// </summary>
    public class AddressMainPicture: ReportField
    {


        #region overriden classes
                                /// <summary>
        /// Aktuelles Feld zeichnen.
        /// </summary>
        /// <param name="osReport">Global String.</param>
        /// <param name="rs">Actual Data</param>
        public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
        {

            // get Datafield
            string sDataField = oProps.get_sProp("AddressID");

            // switch props height so it gets designed properly
            SetHeightInStyle = true;

            // get Cssclass
            String sCss;
            // ReportFormats maps the Format property to a CSS class name. An unknown key leaves
            // sCss empty, and then no class attribute is written.
            if (!oReport.ReportFormats.TryGetValue(oProps.get_lProp("Format"), out sCss)) sCss = string.Empty;


            // read id
            int lAddressID = 0;

            // Any failure reading or converting the column keeps lAddressID at 0, which skips the
            // document lookup below.
            try
            {
                lAddressID = DataTypeFunctions.glCInt(SmartReportTools.DataTools.gsGetRecordsetValue(rs, sDataField));
            }
            catch
            {
            }

            string sImgWidth = oProps.get_sProp("ImgWidth");
            string sImgHeight = oProps.get_sProp("ImgHeight");
            // When neither ImgWidth nor ImgHeight is configured, exactly one is set to 100% so the
            // image keeps its aspect ratio. For example, a field with cHeight 50 and cWidth 30
            // gets width 100%; otherwise the field gets height 100%.
            string sSRC = string.Empty;

            // dummy set width or height b filed and set height in style obcour 
            if (string.IsNullOrEmpty(sImgHeight) && string.IsNullOrEmpty(sImgWidth))
            {
                // nur wenn querformat set width, sonst set height
                if (cHeight > cWidth) sImgWidth = "100%";
                else sImgHeight = "100%";
            }


            // get url from image.
            if (lAddressID > 0)
            {

                string sDBFromDocuments = "tdDocumentReferences DR INNER JOIN tdDocuments D ON D.DocumentID=DR.DocumentID INNER JOIN tsDocumentTypes DT ON DT.DocumentTypeID=D.DocumentType";
                // Looks for a TypeID 1 reference to this address whose document type is 'Image'
                // and whose IsMainPicture is -1. Without a match the default 0 is returned.
                int lDocumentID = dorrador.Sys.Data.DataMethods.glGetDBValue(oClientInfo, $"DR.DocumentID", sDBFromDocuments, $"DR.ReferenceID={lAddressID} AND DR.TypeID=1 AND DT.DocumentType='Image' AND DR.IsMainPicture = -1", 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                string sLinkFileName = "";
                bool bSSL = false;
                // SSL links are used when the ForceDocumentsSSL option reads "true" in any letter
                // case, or when the current request already uses SSL.
                if (StringFunctions.LCase(SysOptions.get_sOption("ForceDocumentsSSL", oClientInfo.sAppName)) == "true" || oClientInfo.bSSLRequest) bSSL = true;

                sSRC = DocDocumentsT.gsGetDocumentLink(oClientInfo, bSSL, lDocumentID, false, "", ref sLinkFileName);

            }


            /////////////////////////////////////////////////////////
            /// CONTENT ZEICHNEN
            /// 
            osReport.bAppend("<div ");
            osReport.bAppend(" id=\"" + lFieldID + "\" ");
            osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
            osReport.bAppend(sMouseEventInfos);
            if (!string.IsNullOrEmpty(sCss)) osReport.bAppend(" class=\"" + sCss + "\" ");

            osReport.bAppend(">");


            // img
            if (!string.IsNullOrEmpty(sSRC))
            {
                string sImgStyle = string.Empty;

                if (!string.IsNullOrEmpty(sImgWidth)) sImgStyle += " width: " + sImgWidth + ";";
                if (!string.IsNullOrEmpty(sImgHeight)) sImgStyle += " height: " + sImgHeight + ";";

                osReport.bAppend("<img ");
                osReport.bAppend(" src=\"" + sSRC + "\" ");
                osReport.bAppend(" style=\"" + sImgStyle + "\" ");
                osReport.bAppend(">");
                osReport.bAppend("</img>");
            }
            else if (string.IsNullOrEmpty(sDataField) && bDesignModues) osReport.bAppend("{Keine Adress-ID}");



            // The method returns true even without a picture, so a missing image shows as an empty
            // box. The "{Keine Adress-ID}" text appears only in design mode, and only when no
            // AddressID field is configured.
            osReport.bAppend("</div>");

            // ES NICHT KEINEN BILD MIT KEINEN ERROR MELDUNG GEBEN , HIER WIRD EHR DAS BILD FEHLEN VERMISST
            return true;


        }


        #endregion
    }
}
