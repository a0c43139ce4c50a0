/*
 * Measures the rendered height of HTML at a fixed width using the WPF HtmlRenderer, with a
 * millimetre wrapper that converts through pixels at 96 PPI.
 */
using System;

namespace wfSysHTMLTools {
    public static class MeasureTools {
        private const int PPI = 96;                     // Pixels per inch
        private const decimal MMM_IN_INCH = 25.4m;      // 1 Inch = 25.4 mm

        public static int glGetHeightInPix(string sHTML, int lWidthInPix) {
            // The measured height is a double, and it is rounded to the nearest whole pixel.
            return Convert.ToInt32(TheArtOfDev.HtmlRenderer.WPF.HtmlRender.Measure(sHTML, lWidthInPix).Height);
        }

        public static decimal gcGetHeighInMM(string sHTML, decimal lWidthInMM) {
            // The width is floored, so 50 mm gives 188.97 and becomes 188 px.
            int lWidthInPix = (int)Math.Floor((lWidthInMM / MMM_IN_INCH) * PPI);
            int lHeightInPix = glGetHeightInPix(sHTML, lWidthInPix);
            return (decimal)lHeightInPix / PPI * MMM_IN_INCH;
        }
    }
}
