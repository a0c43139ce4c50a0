using System;
using System.Linq;

namespace dorrador.FrontendSystem.AspReports
{
    using wfSysHTMLTools;
    using System.Text.RegularExpressions;

    /// <summary>
    /// Jede Instanz dieses Objekts verwaltet genau einen Content einer Section.
    /// Im Laufe der Zeit zwischen Berechnung werden dem Objekt Werte für die zeichenstart- und Länge zugewießen.
    /// </summary>
    class FieldContent
    {
        public ReportField oField { get; set; }
        public string sHTMLContent { get; set; }

        public decimal cContentHeight { get; set; }

        public decimal cFieldTotalHeight
        {
            get
            {
                return cContentHeight + (oField.cCalculatedTop != 0 ? oField.cCalculatedTop : oField.cTop );
            }
        }

        public ReportSection oSection { get; set; }

        public FieldContent(ReportField oField, string sHTMLContent, ReportSection oSection)
        {
            this.oField = oField;
            this.sHTMLContent = sHTMLContent;
            //die Feld-Markierung wird aus dem Html-Code entfernt, um extra Höhe auszuschließen
            this.sHTMLContent = this.sHTMLContent.Replace(oField.sPositionStyle, " ");
            this.oSection = oSection;
        }
        /// <summary>
        /// diese Funktion stellt die MesseTools zur Verfügung und ermittelt die Höhe für ein Feld, das mittels Wrappingtechnick eingefügt wird
        /// </summary>
        public void gMeasureHeightInMM()
        {
            if (!string.IsNullOrEmpty(sHTMLContent))
            {
                string sHTML = oSection.oReport.msGetHTMLStart(sHTMLContent, true);
                sHTML += sHTMLContent;
                // The closing tags match the wrapper opened by msGetHTMLStart.
                sHTML += "</div></body></html>";

                try
                {
                    cContentHeight = wfSysHTMLTools.MeasureTools.gcGetHeighInMM(sHTML, this.oField.cWidth);
                }
                catch (Exception)
                {
                    // If measuring throws, the designed height is used, so layout goes on, and the
                    // broken HTML is logged.
                    cContentHeight = oField.cHeight;
                    oField.oReport.oClientInfo.LogSysEvent("SmartReport: Fehler in der Höhenberechnung. Kaputtes HTML: " + Environment.NewLine + Environment.NewLine + sHTMLContent);
                }

                // If the first measurement returns no height for serial-number templates with
                // colspan, colspan is renamed so the attribute is ignored, and the height is
                // measured again.
                if (cContentHeight <= 0 && sHTML.ToLower().Contains("colspan") && sHTML.ToLower().Contains("wfserialnumbertdwithcolspan"))
                {
                    //wenn es sich um ein Serien-Template mit Colspan handelt wird versucht über den Ersatz
                    //von Colspan-Angaben eine Messung durch zutühren
                    cContentHeight = wfSysHTMLTools.MeasureTools.gcGetHeighInMM(Regex.Replace(sHTML, "colspan", "xxxxxxx", RegexOptions.IgnoreCase), this.oField.cWidth);
                }
            }

            else
                cContentHeight = 0;

            //die errechnete Content-Höhe passt sich nur an, wenn HeightType auf MinHeight gesetzt ist
            //dann wird die Höhe verwendet die am größten ist
            if (oField.HeightType == wfFieldHeightType.MinHeight && 
                oField.cHeight > cContentHeight)
                    cContentHeight = oField.cHeight;

            //hier speichern wir die berechnete Höhe (nicht aber die epxandierte Höhe ab)
            oField.cCalculatedHeight = cContentHeight;

        }

    }
}
