/*
 * Draws a chart through AspChart at a chosen resolution and embeds the bitmap as base64 in a
 * positioned div. The pixel size is derived from the field's size and DPI. The chart gets two
 * fixed columns and seven fixed yearly rows that do not depend on rs or oDynAggregation. A dark
 * red label is drawn onto the bitmap before it is encoded.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;

using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Document;
using dorrador.FrontendSystem.AspReports;
using dorrador.FrontendSystem.AspChart;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    /// <summary>
    /// Diagramme
    /// </summary>
    public class ChartDiagram: ReportField
    {
        #region overriden classes

        /// <summary>
        /// Aktuelles Feld zeichnen.
        /// </summary>
        /// <param name="osReport">Global String.</param>
        /// <param name="rs">Actual Data</param>
        public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
        {

            AspChart.AspChart oChart = new AspChart.AspChart();
            AspChartCol oCol;
            AspChartRow oRow;


            // get infos
            int lChartType = oProps.get_lProp("ChartType");
            bool bShowLegend = oProps.get_bProp("ShowLegend");

            String sCss;
            if (!oReport.ReportFormats.TryGetValue(oProps.get_lProp("Format"), out sCss)) sCss = string.Empty;

            // Qulaity
            decimal cQualityDpi = oProps.get_cProp("QualityDPI", 0);
            // A QualityDPI of 0, or an unset property, falls back to 300 dpi.
            if (cQualityDpi == 0) cQualityDpi = decimal.Parse("300");

            decimal cXdpi = cQualityDpi;


            // Get clients screen resololution
            int lClientWidth = DataTypeFunctions.glCInt(cWidth / decimal.Parse("10") / 2.54m * cQualityDpi);
            int lClientHeight = DataTypeFunctions.glCInt(cHeight / decimal.Parse("10") / 2.54m * cXdpi);

            // Chart type 0, the unset value, becomes type 1 before the cast to wfChartType.
            if (lChartType == 0) lChartType = 1;

            // style probs
            oChart.oStyle.lChartType = (wfChartType)lChartType;
            oChart.oStyle.bShowLegend = bShowLegend ;

            // cols
            oCol = new AspChartCol();
            oCol.sDesc = "Umsatz";
            oChart.oCols.bAdd(oCol);

            oCol = new AspChartCol();
            oCol.sDesc = "Roherlös";
            oChart.oCols.bAdd(oCol);

            // rows
            oRow = new AspChartRow();
            oRow.sDesc = "2014";
            // The set_cValue index selects the column in the order the columns were added, so 0 is
            // the first column and 1 the second.
            oRow.set_cValue(0, 1124);
            oRow.set_cValue(1, 662);
            oChart.oRows.bAdd(oRow);

            oRow = new AspChartRow();
            oRow.sDesc = "2015";
            oRow.set_cValue(0, 1462);
            oRow.set_cValue(1, 862);
            oChart.oRows.bAdd(oRow);

            oRow = new AspChartRow();
            oRow.sDesc = "2016";
            oRow.set_cValue(0, 1000);
            oRow.set_cValue(1, 599);
            oChart.oRows.bAdd(oRow);

            oRow = new AspChartRow();
            oRow.sDesc = "2017";
            oRow.set_cValue(0, 1500);
            oRow.set_cValue(1, 399);
            oChart.oRows.bAdd(oRow);

            oRow = new AspChartRow();
            oRow.sDesc = "2018";
            oRow.set_cValue(0, 1821);
            oRow.set_cValue(1, 711);
            oChart.oRows.bAdd(oRow);

            oRow = new AspChartRow();
            oRow.sDesc = "2019";
            oRow.set_cValue(0, 2001);
            oRow.set_cValue(1, 1041);
            oChart.oRows.bAdd(oRow);

            oRow = new AspChartRow();
            oRow.sDesc = "2020";
            oRow.set_cValue(0, 1477);
            oRow.set_cValue(1, 900);
            oChart.oRows.bAdd(oRow);



            oChart.glSaveValues(oClientInfo);

            // The chart renders at the computed pixel size. A null bitmap leaves the div empty.
            Bitmap img = oChart.goDrawChart(oClientInfo, lClientWidth, lClientHeight);

            osReport.bAppend("<div ");
            osReport.bAppend(" id=\"" + lFieldID + "\" ");
            osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
            osReport.bAppend(sMouseEventInfos);
            if (!string.IsNullOrEmpty(sCss)) osReport.bAppend(" class=\"" + sCss + "\" ");
            osReport.bAppend(">");

            if (img != null)
            {
              
                // lable for testing
                float lTextSize;
                // The label font size follows the DPI: 10 at 90, 40 at 300, and 70 for any other
                // value, such as 600.
                if (cQualityDpi == decimal.Parse("90")) lTextSize = 10;
                else if (cQualityDpi == decimal.Parse("300")) lTextSize = 40;
                else lTextSize = 70;

                Font font = new Font("Arial", lTextSize);
                // The label is drawn at pixel (2,2) on the bitmap itself, so it becomes part of
                // the encoded image.
                System.Drawing.Graphics.FromImage(img).DrawString("Musterdaten !", font, Brushes.DarkRed, new PointF(2, 2));
                font.Dispose();


                string sData = string.Empty;

                // If encoding fails, sData stays empty, and the img is still written with an empty
                // base64 source.
                try
                {
                    MemoryStream ms = new MemoryStream();
                    img.Save(ms, ImageFormat.Jpeg);
                    byte[] array = ms.ToArray();
                    sData = System.Convert.ToBase64String(array);


                    ms.Dispose();

                    img.Dispose();
                }
                catch 
                {
                    // some exception slightly larger than 10000px width and height throw GDI+ general ERrors
                }


                // CSS scales the bitmap to fill the div, so its pixel count affects sharpness
                // only, not the layout size.
                string sStyle = " width: 100%; height: 100%; ";


                osReport.bAppend("<img ");
                osReport.bAppend(" src=\"data:image/bmp;base64," + sData + "\" ");
                osReport.bAppend(" style=\"" + sStyle + "\" ");
                // The computed pixel sizes are written onto the img as calcedWith and calcedHei
                // attributes.
                osReport.bAppend(" calcedWith=\"" + lClientWidth + "\" ");
                osReport.bAppend(" calcedHei=\"" + lClientHeight + "\" ");
                osReport.bAppend(">");
                osReport.bAppend("</img>");
            }

            osReport.bAppend("</div>");
            return true;


        }


        #endregion

    }
}
