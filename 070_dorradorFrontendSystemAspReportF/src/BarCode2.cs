/*
 * Generates a barcode image with Spire.Barcode and embeds it as a base64 data URI in a positioned
 * div. The encoded text is the fixed value if one is set. Otherwise it comes from a data field,
 * which a GetDataValue event handler may answer before the recordset is read. With no data field,
 * it comes from the field's data code evaluated against the section's data source. Size, text,
 * border, colors, flip and rotation come from the field properties and are applied either to the
 * generator settings or to the finished image.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.IO;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

using Spire.Barcode;

using dorrador;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspReports;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    /// <summary>
    /// Barcode
    /// </summary>
    public class BarCode2 : ReportField
    {
        #region overriden classes
                                /// <summary>
        /// Aktuelles Feld zeichnen.
        /// </summary>
        /// <param name="osReport">Global String.</param>
        /// <param name="rs">Actual Data</param>
        public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
        {

            // get infos
            decimal cXDimension = oProps.get_cProp("XDimension", 0);
            decimal cBarHeight = oProps.get_cProp("BarHeight", 0);
            int lBarcodeType = oProps.get_lProp("BarcodeType");
            int lBorderType = oProps.get_lProp("BorderType");
            bool bFitHeight = oProps.get_bProp("FitHeight");
            bool bFitWidth = oProps.get_bProp("FitWidth");
            bool bNoMargin = oProps.get_bProp("NoMargin");
            bool bHideIfEmpty = oProps.get_bProp("HideIfEmpty");
            decimal cRotate = oProps.get_cProp("Rotate");
            decimal cBorderWidth = oProps.get_cProp("BorderWidth");
            int lFlip = oProps.get_lProp("Flip");
            int lTextPos = oProps.get_lProp("TextLocation");
            string sBarCodeField = oProps.get_sProp("BarCodeField");
            string sFixValue = oProps.get_sProp("FixValue");


            // A blank FixValue triggers the data lookup. A non-blank FixValue is encoded as it
            // stands, and no data source is consulted.
            if (string.IsNullOrWhiteSpace(sFixValue))
            {

                // get datasource
                string sDataSource = "";
                int lDataSourceType = 0;
                // spalten / oder tabellensektion
                ReportSection oDataSection = null;
                // Fields in position head, position and position foot sections read their parent
                // section's data source. All other fields use the section marked as main data
                // source. If no section is found, the source stays empty with type 0.
                if (oSection.SectionType == wfReportSectionTypes.PositionHead || oSection.SectionType == wfReportSectionTypes.Position || oSection.SectionType == wfReportSectionTypes.PositionFoot)
                {
                    oDataSection = oReport.ReportSections.Find(x => x.lSectionID == oSection.lParentSectionID);
                    if (oDataSection != null)
                    {
                        sDataSource = oDataSection.sDataSource;
                        lDataSourceType = (int)oDataSection.DatasourceType;
                    }
                }
                else // mastarsection
                {
                    oDataSection = oReport.ReportSections.Find(x => x.bIsMainDataSource);
                    if (oDataSection != null)
                    {
                        sDataSource = oDataSection.sDataSource;
                        lDataSourceType = (int)oDataSection.DatasourceType;
                    }
                }

                // wert ermitteln
                // über realisation 
                if (!string.IsNullOrEmpty(sBarCodeField))
                {

                    // The event gets the report, section, data source and its type, aggregation,
                    // this field, the field name and the recordset in one dynamic object. It can
                    // answer through the Value and UseValue properties.
                    DynamicObject dyn = new DynamicObject();
                    dyn.set_Prop("SmartReport", oReport);
                    dyn.set_Prop("Section", oSection);
                    dyn.set_Prop("DataSource", sDataSource);
                    dyn.set_Prop("DataSourceType", lDataSourceType);
                    dyn.set_Prop("DynAggregation", oDynAggregation);
                    dyn.set_Prop("ReportField", this);
                    dyn.set_Prop("DataField", sBarCodeField);
                    dyn.set_Prop("Recordset", rs);

                    SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SmartReportField", "GetDataValue", "", dyn);


                    // The handler's answer wins when Value is non-empty, or when UseValue is set,
                    // which lets it force an empty value. Only otherwise is the column read. A
                    // failing read keeps the blank value.
                    if (dyn.get_sProp("Value", "").bIsNotNullOrEmpty() || dyn.get_bProp("UseValue", false))
                    {

                        sFixValue = dyn.get_sProp("Value", "");
                    }
                    else
                    {
                        try
                        {
                            sFixValue = SmartReportTools.DataTools.gsGetRecordsetValue(rs, sBarCodeField);
                        }
                        catch
                        {
                        }

                    }
                }
                // datacode
                else
                {
                    // Without a data field, the data code stored for this field in the report's
                    // print language is evaluated. An empty code leaves the value blank.
                    string sDataCode = FieldTools.gsGetDataCode(oClientInfo, lFieldID, oReport.sPrintLanguage);

                    if (!string.IsNullOrEmpty(sDataCode))
                    {
                        bool bError = false;
                        sFixValue =  SmartReportTools.DataTools.gsGetDataCodeValue(oClientInfo, sDataCode, ref bError, oDataSection.sDataSourceInfo, oDataSection, rs);

                    }



                }


            }


            // hide if empty
            if (bHideIfEmpty && string.IsNullOrWhiteSpace(sFixValue)) 
            {
                // With HideIfEmpty, a blank value still emits the div with its id, position and
                // mouse handlers, but no barcode is generated.
                osReport.bAppend("<div ");
                osReport.bAppend(" id=\"" + lFieldID + "\" ");
                osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
                osReport.bAppend(sMouseEventInfos);
                osReport.bAppend("></div>");

                return true;
            }

            // The "&dollar;" entity is turned back into a literal dollar sign before encoding.
            sFixValue = sFixValue.Replace("&dollar;", "$");

            // spirebarcode
            BarcodeSettings oSet = new BarcodeSettings();
            // Millimeter units mean BarHeight and X below are taken as millimeters.
            oSet.Unit = System.Drawing.GraphicsUnit.Millimeter;
            // The stored BarcodeType number is cast directly to Spire's BarCodeType enum, so it
            // must match that enum's values.
            oSet.Type = (BarCodeType)lBarcodeType;
            // Both the linear and the 2D data get the same text, so it is encoded whichever
            // symbology the type selects.
            oSet.Data = sFixValue;
            oSet.Data2D = sFixValue;

            
            if (bNoMargin)
            {
                oSet.BottomMargin = 0;
                oSet.TopMargin = 0;
                oSet.LeftMargin = 0;
                oSet.RightMargin = 0;
            }

            // TextLocation 0 hides the readable text and 2 puts it under the bars. A value of 1,
            // or any other value, keeps the library's default placement.
            switch (lTextPos)
            {
                case 0:// none
                    oSet.ShowText = false;
                    break;
                case 1: // up
                    break;
                case 2: // bottom
                    oSet.ShowTextOnBottom = true;
                    break;
            }

            // A border is drawn only for BorderType above 0. Types other than 1 to 3 still get a
            // border, using the library's default dash style.
            if (lBorderType > 0)
            {
                oSet.HasBorder = true;
                oSet.BorderWidth = Convert.ToSingle(cBorderWidth);
                switch (lBorderType)
                {
                    case 1: // solid
                        oSet.BorderDashStyle = System.Drawing.Drawing2D.DashStyle.Solid;
                        break;
                    case 2: // dotted
                        oSet.BorderDashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
                        break;
                    case 3: // dashes
                        oSet.BorderDashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
                        break;
                }
            }
            // Zero or negative values leave Spire's default bar height and module width in place.
            if (cBarHeight > 0) oSet.BarHeight = Convert.ToSingle(cBarHeight);
            if (cXDimension > 0) oSet.X = Convert.ToSingle(cXDimension);

            string sBackground = oProps.get_sProp("BackgroundColor");
            // Colors are HTML notations such as "#1A1A1A" or color names. Blank properties keep
            // the library colors. ColorTranslator.FromHtml throws on text it cannot parse, and
            // these calls run before the try block below.
            if (!string.IsNullOrWhiteSpace(sBackground)) oSet.BackColor = ColorTranslator.FromHtml(sBackground);
            string sForeground = oProps.get_sProp("ForeColor");
            if (!string.IsNullOrWhiteSpace(sForeground)) oSet.ForeColor = ColorTranslator.FromHtml(sForeground);
            string sTextColor = oProps.get_sProp("TextColor");
            if (!string.IsNullOrWhiteSpace(sTextColor)) oSet.TextColor = ColorTranslator.FromHtml(sTextColor);
            string sTopTextColor = oProps.get_sProp("TopTextColor");
            if (!string.IsNullOrWhiteSpace(sTopTextColor)) oSet.TopTextColor = ColorTranslator.FromHtml(sTopTextColor);
            string sBordercolor = oProps.get_sProp("BorderColor");
            if (!string.IsNullOrWhiteSpace(sBordercolor)) oSet.BorderColor = ColorTranslator.FromHtml(sBordercolor);

            BarCodeGenerator generator = new BarCodeGenerator(oSet);
            System.Drawing.Image img = null;

            // The div is opened before generation, so a generation error text lands inside it and
            // the div is still closed.
            osReport.bAppend("<div ");
            osReport.bAppend(" id=\"" + lFieldID + "\" ");
            osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
            osReport.bAppend(sMouseEventInfos);

            osReport.bAppend(">");
            try
            {
                img = generator.GenerateImage();
            }
            catch (Exception ex)
            {
                // A failed generation writes a translated error text, plus the exception message
                // in design mode only. It then closes the div and returns true, so the report
                // continues.
                osReport.bAppend(Dictionary.gsTranslateUserLanguage(oClientInfo,"Barcode fehlerhaft", oReport.sPrintLanguage));
                if(oReport.bDesignMode)
                {
                    osReport.bAppend("<br>");
                    osReport.bAppend(ex.Message);
                }
                osReport.bAppend("</div>");
                return true;
            }



            // Flip runs before rotation. Flip 1 (Rotate180FlipX) mirrors top to bottom, and 2
            // mirrors left to right. Other values leave the image as generated.
            switch (lFlip)
            {
                case 1:
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipX);
                    break;
                case 2:
                    img.RotateFlip(System.Drawing.RotateFlipType.RotateNoneFlipX);
                    break;
            }
            // Rotate is matched exactly against 90, 180 and 270, turning clockwise. Any other
            // angle, such as 45, leaves the image unrotated.
            switch (cRotate) // drehen
            {
                case 90:
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone);
                    break;
                case 180:
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone);
                    break;
                case 270:
                    img.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone);
                    break;
            }

            MemoryStream ms = new MemoryStream();

            // The image is encoded as JPEG in memory and converted to base64 so it can be inlined
            // in the HTML.
            img.Save(ms, ImageFormat.Jpeg);
            byte[] array = ms.ToArray();
            string sData = System.Convert.ToBase64String(array);
            ms.Dispose();

            img.Dispose();

            string sStyle = string.Empty;
            // FitHeight and FitWidth stretch the image to the div with CSS. With neither set, the
            // image keeps its generated pixel size.
            if (bFitHeight) sStyle += " height: 100%; ";
            if (bFitWidth) sStyle += " width: 100%; ";

            osReport.bAppend("<img ");
            osReport.bAppend(" src=\"data:image/bmp;base64," + sData + "\" ");
            osReport.bAppend(" style=\"" + sStyle + "\" ");
            osReport.bAppend(">");
            osReport.bAppend("</img>");


            osReport.bAppend("</div>");

            return true;



        }


        #endregion



    }


}
