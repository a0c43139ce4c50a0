/*
 * Holds a chart's style, its series (oCols) and categories (oRows), stores them as JSON in
 * tsAspChartValues under a chart ID, and draws them into a bitmap. gbInitValues fills this object
 * from the stored JSON and remembers the ID, so a later glSaveValues updates that row; a chart
 * whose lChartID is 0 gets a new ID and is inserted. goDrawChart works only on the values in
 * memory, where each row keeps one value per column in acValues. lChartID is left out of the JSON,
 * so the stored text holds only user data, style, columns and rows.
 */
using System.Collections.Generic;
using System.Drawing;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using Newtonsoft.Json;

namespace dorrador.FrontendSystem.AspChart
{
    /// <summary>
    /// goDrawChart only tests for Pie and Line; any other value, Bar included, draws bars.
    /// </summary>
    public enum wfChartType
    {
        wfChartTypeBar = 1,
        wfChartTypeLine = 2,
        wfChartTypePie = 3
    }

    public class AspChartStyle
    {
        public wfChartType lChartType = wfChartType.wfChartTypeBar;
        public bool bShowLegend;
        public string sTranslatedCaption;
    }

    /// <summary>A data series of the chart.</summary>
    public class AspChartCol
    {
        public string sDesc;
    }

    /// <summary>A category of the chart with one value per series (column).</summary>
    public class AspChartRow
    {
        public string sDesc;
        public List<decimal> acValues = new List<decimal>();

        /// <summary>
        /// A column past the stored values reads as 0: with acValues [5], column 2 gives 0.
        /// </summary>
        public decimal get_cValue(int lCol)
        {
            return lCol < acValues.Count ? acValues[lCol] : 0;
        }

        /// <summary>
        /// Pads with zeros up to lCol first: on an empty row, lCol 2 gives [0, 0, cValue].
        /// </summary>
        public void set_cValue(int lCol, decimal cValue)
        {
            while (acValues.Count <= lCol) acValues.Add(0);
            acValues[lCol] = cValue;
        }
    }

    public class AspChartCols : List<AspChartCol>
    {
        public bool bAdd(AspChartCol oCol) { Add(oCol); return true; }
    }

    public class AspChartRows : List<AspChartRow>
    {
        public bool bAdd(AspChartRow oRow) { Add(oRow); return true; }
    }

    /// <summary>
    /// A chart's values between the page that fills them (ChartDataPage) and the one that shows
    /// them: saved under a chart ID in tsAspChartValues, read back by that ID.
    /// </summary>
    public class AspChart
    {
        public string sUserData;
        public AspChartStyle oStyle = new AspChartStyle();
        public AspChartCols oCols = new AspChartCols();
        public AspChartRows oRows = new AspChartRows();

        /// <summary>
        /// Not serialized, so PopulateObject never overwrites it; gbInitValues sets it after
        /// populating.
        /// </summary>
        [JsonIgnore]
        public int lChartID;

        public bool gbInitValues(ClientInfo oClientInfo, int lChartID)
        {
            var oParams = new QueryParams();
            oParams.AddParam("ChartID", lChartID);
            string sValues = DataMethods.gsGetDBValuePQ(oClientInfo, "ChartValues", "tsAspChartValues", "ChartID=@ChartID", oParams, "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // No row or an empty value returns false and leaves the object unchanged.
            if (sValues.bIsNullOrEmpty()) return false;
            // The lists are cleared because Json.NET's PopulateObject appends to existing lists;
            // without this a reread chart would hold every series and category twice.
            oCols.Clear();
            oRows.Clear();
            JsonConvert.PopulateObject(sValues, this);
            this.lChartID = lChartID;
            return true;
        }

        /// <summary>
        /// Saves the values under the chart's ID (read by gbInitValues), a new one for a chart not
        /// read before, and returns it.
        /// </summary>
        public int glSaveValues(ClientInfo oClientInfo)
        {
            var oParams = new QueryParams();
            oParams.AddParam("ChartValues", JsonConvert.SerializeObject(this));
            string sSQL = "UPDATE tsAspChartValues SET ChartValues=@ChartValues WHERE ChartID=@ChartID";
            // ID 0 means the chart was neither read nor saved: a new record ID is taken and the
            // statement becomes an INSERT; the object keeps the ID, so the next save updates the
            // same row.
            if (lChartID == 0)
            {
                lChartID = RecordID.glGetNextRecordID(oClientInfo, "tsAspChartValues", PublicEnums.wfEnumDataSources.wfDataSourceData);
                sSQL = "INSERT INTO tsAspChartValues(ChartID,ChartValues) VALUES(@ChartID,@ChartValues)";
            }
            // Bound only after the ID is settled, so the UPDATE and the INSERT both use the final
            // ID.
            oParams.AddParam("ChartID", lChartID);
            DataMethods2.glDBExecutePQ(oClientInfo, sSQL, oParams, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lChartID;
        }

        /// <summary>
        /// The chart as a picture of lWidth x lHeight pixels: bars or lines per column over the
        /// rows, or a pie of the first column; the legend (columns, for a pie the rows) on top.
        /// </summary>
        public Bitmap goDrawChart(ClientInfo oClientInfo, int lWidth, int lHeight)
        {
            if (lWidth <= 0 || lHeight <= 0) return null;
            // Colours repeat by index modulo 6: the seventh series or slice is SteelBlue again.
            Color[] aColors = { Color.SteelBlue, Color.Orange, Color.SeaGreen, Color.IndianRed, Color.MediumPurple, Color.Goldenrod };
            var img = new Bitmap(lWidth, lHeight);
            using (var g = Graphics.FromImage(img))
            using (var font = new Font("Arial", System.Math.Max(6, lHeight / 40f), GraphicsUnit.Pixel))
            {
                g.Clear(Color.White);
                bool bPie = oStyle.lChartType == wfChartType.wfChartTypePie;
                float fTop = 0;
                if (oStyle.bShowLegend)
                {
                    int lCount = bPie ? oRows.Count : oCols.Count;
                    for (int i = 0; i < lCount; i++)
                    {
                        // Legend entries share the width equally: width 600 with 3 entries puts
                        // them at x 0, 200 and 400, each a font-high square with its text 1.5 font
                        // heights to the right.
                        float x = i * lWidth / (float)lCount;
                        g.FillRectangle(new SolidBrush(aColors[i % aColors.Length]), x, 0, font.Height, font.Height);
                        g.DrawString(bPie ? oRows[i].sDesc : oCols[i].sDesc, font, Brushes.Black, x + font.Height * 1.5f, 0);
                    }
                    fTop = font.Height * 2;
                }
                // One font height is kept free below the plot for the row labels.
                var area = new RectangleF(0, fTop, lWidth, lHeight - fTop - font.Height);
                if (bPie)
                {
                    decimal cSum = 0;
                    // Slices use absolute first-column values: 1 and 3 give sweeps of 90 and 270
                    // degrees.
                    foreach (var oRow in oRows) cSum += System.Math.Abs(oRow.get_cValue(0));
                    float fStart = 0, fSize = System.Math.Min(area.Width, area.Height);
                    // A sum of 0 draws no slice, so the division below never meets a zero sum.
                    for (int i = 0; i < oRows.Count && cSum != 0; i++)
                    {
                        float fSweep = (float)(System.Math.Abs(oRows[i].get_cValue(0)) / cSum * 360);
                        g.FillPie(new SolidBrush(aColors[i % aColors.Length]), area.X, area.Y, fSize, fSize, fStart, fSweep);
                        fStart += fSweep;
                    }
                    return img;
                }
                decimal cMax = 0;
                // Only values above 0 raise cMax; if all are zero or negative, cMax stays 0 and
                // the empty plot is returned.
                foreach (var oRow in oRows) foreach (decimal c in oRow.acValues) cMax = System.Math.Max(cMax, c);
                if (cMax == 0 || oRows.Count == 0 || oCols.Count == 0) return img;
                float fRowWidth = area.Width / oRows.Count;
                for (int r = 0; r < oRows.Count; r++)
                {
                    g.DrawString(oRows[r].sDesc, font, Brushes.Black, r * fRowWidth, area.Bottom);
                    for (int c = 0; c < oCols.Count; c++)
                    {
                        // Scaled against the largest value: 50 with cMax 200 and an area 300 high
                        // gives 75 pixels.
                        float fValue = (float)(oRows[r].get_cValue(c) / cMax) * area.Height;
                        var oBrush = new SolidBrush(aColors[c % aColors.Length]);
                        if (oStyle.lChartType == wfChartType.wfChartTypeLine)
                        {
                            // Points sit at the centre of each row's slot; each segment runs from
                            // the previous row's point, so the first row draws none.
                            float x = (r + 0.5f) * fRowWidth;
                            if (r > 0) g.DrawLine(new Pen(oBrush, 2), x - fRowWidth, area.Bottom - (float)(oRows[r - 1].get_cValue(c) / cMax) * area.Height, x, area.Bottom - fValue);
                        }
                        else
                        {
                            // Bars share 80% of the slot, starting 10% in: a slot 100 wide with 4
                            // columns gives bars 20 wide at offsets 10, 30, 50 and 70.
                            float fBar = fRowWidth * 0.8f / oCols.Count;
                            g.FillRectangle(oBrush, r * fRowWidth + fRowWidth * 0.1f + c * fBar, area.Bottom - fValue, fBar, fValue);
                        }
                    }
                }
            }
            return img;
        }
    }
}
