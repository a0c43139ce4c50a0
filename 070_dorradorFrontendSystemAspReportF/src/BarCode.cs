/*
 * Renders a report field as a barcode image inside a positioned div. The value comes from the
 * BarCodeField recordset column or, when that is not set, from the field's data code. The pixel
 * size is derived from the field box and a DPI setting. The bitmap is Base64-encoded and inlined
 * as a data URI. In design mode, a value that cannot be obtained shows placeholder text instead.
 */
using System;
using System.IO;
using System.Drawing;
using System.Drawing.Imaging;
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.FrontendSystem.AspTools;
using Spire.Barcode;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;


namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    public class BarCode : AspReports.ReportField
    {
        public override bool bDraw(FastString osReport, Sys.Data.Recordset rs, Sys.Tools.DynamicObject oDynAggregation)
        {
            string fmtClass;
            if (!this.oReport.ReportFormats.TryGetValue(this.oProps.get_lProp("Format", 0), out fmtClass)) fmtClass = string.Empty;
            // A missing or zero QualityDPI falls back to 300, and the same DPI is used for both
            // width and height.
            decimal fieldQuality = this.oProps.get_cProp("QualityDPI", 0);
            if (fieldQuality == 0) fieldQuality = 300;

            decimal barCodeDPI = fieldQuality;

            // For example, cWidth 50 at 300 DPI gives 50/10/2.54*300 ≈ 590.6 before glCInt turns
            // it into an int.
            int barCodeWidth = (this.cWidth / 10 / 2.54M * fieldQuality).glCInt();
            int barCodeHeight = (this.cHeight / 10 / 2.54M * barCodeDPI).glCInt();

            string sValue = string.Empty;

            // This flag starts as true, so a barcode is drawn only when one of the branches below
            // actually obtained a value.
            bool ErrOccured = true;

            if (!string.IsNullOrWhiteSpace(this.oProps.get_sProp("BarCodeField", "")))
            {
                try
                {
                    sValue = AspReports.SmartReportTools.DataTools.gsGetRecordsetValue(rs, this.oProps.get_sProp("BarCodeField", ""));
                    ErrOccured = false;
                }
                catch
                {
                }
            }
            else
            {
                // Verweisauflösung über Dataref-Information im Feld
                string sCode = AspReports.SmartReportTools.FieldTools.gsGetDataCode(this.oClientInfo, this.lFieldID, this.oReport.sPrintLanguage);
                if (!string.IsNullOrWhiteSpace(sCode))
                {
                    ErrOccured = false;
                    // ErrOccured is reset just before the call and passed by ref, so the lookup
                    // alone decides validity. An empty data code leaves the flag true.
                    sValue = AspReports.SmartReportTools.DataTools.gsGetDataCodeValue(oClientInfo, sCode, ref ErrOccured, rs);
                }
            }

            wfEnumBarCodeTypes enBarcodeType = wfEnumBarCodeTypes.wfEnumBarCode39;

            if(this.oProps.get_lProp("BarcodeType", 0) > 0)
                enBarcodeType = (wfEnumBarCodeTypes)this.oProps.get_lProp("BarcodeType", 0);


            Bitmap imgStrip = null;
            if (!ErrOccured)
            {
                try
                {
                    // If generation throws, imgStrip stays null: the img tag is skipped but the
                    // empty frame is still written.
                    imgStrip = AspTools.BarCode.goDisplayBarcode(sValue, false, barCodeWidth, barCodeHeight, enBarcodeType);
                }
                catch
                {
					imgStrip = null;
                }
            }

            // Rahmen setzen
            osReport.bAppend("<div ");
            osReport.bAppend(" id=\"" + this.lFieldID.ToString() + "\" ");
            osReport.bAppend(" style=\"" + this.sPositionStyle + "\" ");
			osReport.bAppend(this.sMouseEventInfos);
            if (!string.IsNullOrEmpty(fmtClass)) osReport.bAppend(" class=\"" + fmtClass + "\" ");
            osReport.bAppend(">");


            if (imgStrip != null)
            {
                string sImgLink = string.Empty;

                try
                {
                    MemoryStream ms = new MemoryStream();
                    imgStrip.Save(ms, ImageFormat.Jpeg);
                    byte[] byteImage = ms.ToArray();
                    sImgLink = Convert.ToBase64String(byteImage);

                    ms.Dispose();
                    imgStrip.Dispose();
                }
                catch
                {
                }

                // The image stretches to the frame, while calcedWith and calcedHei record the
                // pixel size it was rendered at.
                string sImgStyle = " width: 100%; height: 100%; ";

                osReport.bAppend("<img ");
                osReport.bAppend(" src=\"" + "data:image/bmp;base64," + sImgLink + "\" ");
                osReport.bAppend(" style=\"" + sImgStyle + "\" ");
				osReport.bAppend(" calcedWith=\"" + barCodeWidth + "\" ");
				osReport.bAppend(" calcedHei=\"" + barCodeHeight + "\" ");
				osReport.bAppend(">");
                osReport.bAppend("</img>");
            }
            else if (ErrOccured && this.bDesignModues)
            {
                // This text appears only in the designer and only when no value was obtained. A
                // generation failure at runtime yields an empty frame.
                osReport.bAppend("{Ungültiges Barcode Feld}");
            }

            // Rahmen Ende
            osReport.bAppend("</div>");

            return true;
        }
    }
}
