/*
 * Renders one aggregated value (a count, a sum or an average) from the aggregation object passed
 * in, as text in a positioned div. Without an aggregation object, only a design-mode notice is
 * produced.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspReports;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    /// <summary>
    /// Aggregationsfeld Label
    /// </summary>
    public class AggregationDataLabel : ReportField
    {

        #region overriden classes

        /// <summary>
        /// Aktuelles Feld zeichnen.
        /// </summary>
        /// <param name="osReport">Global String.</param>
        /// <param name="rs">Actual Data</param>
        public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
        {

            // check if null
            if (oDynAggregation == null)
            {
                // With a null aggregation object, nothing is written outside design mode, not even
                // the div. The method still returns true.
                if (bDesignModues)
                {

                    osReport.bAppend("<div ");
                    osReport.bAppend(" id=\"" + lFieldID + "\" ");
                    osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
                    osReport.bAppend(sMouseEventInfos);
                    osReport.bAppend(">");

                    osReport.bAppend("{ Aggregationsfeld kann in diese Sektionstyp nicht eingesetzt werden }");

                    osReport.bAppend("</div>");
                }
                return true;
            }




            // get infos
            string sAggregationField = oProps.get_sProp("AggregationField");
            string sDataFormat = oProps.get_sProp("DataFormat");
            long lAggregationType = oProps.get_lProp("AggregationType");

            // lchcek falcs CssClass
            String sCss;
            if (!oReport.ReportFormats.TryGetValue(oProps.get_lProp("Format"), out sCss)) sCss = string.Empty;


            // aggreg rs wert

            string sErrorstring = "err";
            int lGroupCount;
            decimal cValue = 0;
            // The group counter is read under a fixed key. The field's own value, treated as the
            // running sum, is read under the configured field name.
            lGroupCount = oDynAggregation.get_lProp("SmartReportSectionFooterUnquieCounterNameTODO");
            // gruppenzaehler
            cValue = oDynAggregation.get_cProp(sAggregationField);
            // Type 0 replaces the value with the counter and type 1 keeps the sum. Type 2 divides
            // the sum by the counter, so a sum of 300 over 4 rows gives 75. Any other type leaves
            // the sum unchanged.
            switch (lAggregationType)
            {
                case 0:// anzahl
                    cValue = lGroupCount;
                    break;
                case 1: // summe
                    break;
                case 2: // durchschnitt
                    cValue = oDynAggregation.get_cProp(sAggregationField) / lGroupCount;
                    break;
            }

            // Div
            osReport.bAppend("<div ");
            osReport.bAppend(" id=\"" + lFieldID + "\" ");
            osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
            osReport.bAppend(sMouseEventInfos);
            if (!string.IsNullOrEmpty(sCss)) osReport.bAppend(" class=\"" + sCss + "\" ");
            osReport.bAppend(">");

            // Sum and average need a field name and show an error text without one. Count works
            // without a field name.
            if (lAggregationType > 0 && string.IsNullOrEmpty(sAggregationField)) sErrorstring = "{Ungültige Datenauswahl}";
            else if (!string.IsNullOrEmpty(sDataFormat))
            {
                // If formatting throws, sErrorstring keeps its initial "err", and that text is
                // written.
                try
                {
                    sErrorstring = StringFunctions.Format(cValue, sDataFormat);
                }
                catch
                {
                }
            }
            else sErrorstring = cValue.ToString();

            osReport.bAppend(sErrorstring);
            osReport.bAppend("</div>");
            return true;

        }

        #endregion
    }
}
