/*
 * Builds the CSS inline style text for a report page from its font, size, background and text
 * colour settings. The border values are held alongside but take no part in that text.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.FrontendSystem.AspReports
{
    public class PageSettings
    {
        #region Properties, Getter + Setter

        public string sFontFamily { get; set; }
        public string sFontSize { get; set; }
        public string sBackgroundColor { get; set; }
        public string sColor { get; set; }

        public decimal cBorderLeft { get; set; }
        public decimal cBorderRight { get; set; }
        public decimal cBorderTop { get; set; }
        public decimal cBorderBottom { get; set; }

        #endregion

        #region Custom methods

        /// <summary>
        /// This changes the object itself: in design mode an empty background is stored as "white",
        /// so that value remains in sBackgroundColor after the call.
        /// </summary>
        public string gsGetPageInlineStyle(SmartReport oReport)
        {

            // For a better see on the surface: If no background color given, use white!
            if (oReport.bDesignMode && string.IsNullOrEmpty(this.sBackgroundColor)) this.sBackgroundColor = "white";

            // Only non-empty settings are written, each followed by "; ". For example, font
            // "Arial", size "10pt" and colour "red" give "font-family: Arial; font-size: 10pt;
            // color: red; ".
            FastString oSB = new FastString();
            if (!string.IsNullOrEmpty(this.sFontFamily)) oSB.bAppend("font-family: " + sFontFamily + "; ");
            if (!string.IsNullOrEmpty(this.sFontSize)) oSB.bAppend("font-size: " + sFontSize + "; ");
            if (!string.IsNullOrEmpty(this.sBackgroundColor)) oSB.bAppend("background-color: " + sBackgroundColor + "; ");
            if (!string.IsNullOrEmpty(this.sColor)) oSB.bAppend("color: " + sColor + "; ");

            return oSB.sString;
        }

        #endregion
    }
}
