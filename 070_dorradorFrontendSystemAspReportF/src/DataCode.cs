/*
 * Evaluates the data code attached to this field against the current record and writes the result
 * as text in a positioned div. The value then passes through several optional steps in order:
 * translation, number format, date format, a numbered placeholder format, and HTML encoding. The
 * placeholder format is used only when neither format string is set. A failed evaluation shows an
 * error text in design mode and leaves the div empty otherwise.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.FrontendSystem.AspReports;
using static dorrador.FrontendSystem.AspReports.SmartReportTools;

namespace dorrador.FrontendSystem.AspReportFieldTypes
{
    /// <summary>
    /// Datencode Label
    /// </summary>
    public class DataCode : ReportField
    {
        #region overriden classes




        /// <summary>
        /// Aktuelles Feld zeichnen.
        /// </summary>
        /// <param name="osReport">Global String.</param>
        /// <param name="rs">Actual Data</param>
        public override bool bDraw(FastString osReport, Recordset rs, DynamicObject oDynAggregation)
        {

            string sValue = string.Empty;


            // get infos
            string sDataCode = FieldTools.gsGetDataCode(oClientInfo, lFieldID, oReport.sPrintLanguage);
            // The data source name is read, through a cache, from the parent section's row in the
            // sections table. This string is what the evaluation receives as its data source.
            string sDataSource = DataMethods.gsGetDBValueCache(oClientInfo, "DataSource", "tdSmartReportSections", $"SectionID= {oSection.lParentSectionID}");


            string sNumberFormat = oProps.get_sProp("NumberFormat");
            string sDateFormat = oProps.get_sProp("DateFormat");
            int lFormatNumber = oProps.get_lProp("FormatNumber");

            // checck falcs CssClass
            String sCss;
            if (!oReport.ReportFormats.TryGetValue(oProps.get_lProp("Format"), out sCss)) sCss = string.Empty;

            // get datacode 
            bool bError = false;
            sValue = sDataCode;

            //  Get Mastersection
            ReportSection oSec = oSection;

            // The section passed on is the parent section when one exists, otherwise the report's
            // main data source section.
            if (oSection.lParentSectionID > 0) oSec = oReport.ReportSections.Find(x => x.lSectionID == oSection.lParentSectionID);
            else oSec = oReport.ReportSections.Find(x => x.bIsMainDataSource);
           
            sValue = SmartReportTools.DataTools.gsGetDataCodeValue(oClientInfo, sDataCode, ref bError, sDataSource, oSec, oReport.sPrintLanguage, rs);

            // Translation into the print language runs only after a successful evaluation, and
            // before any formatting.
            if (oProps.get_bProp("Translate") && !bError) sValue = Dictionary.gsTranslateUserLanguage(oClientInfo, sValue, oReport.sPrintLanguage);




            // div sstarten
            osReport.bAppend("<div ");
            osReport.bAppend(" id=\"" + lFieldID + "\" ");
            osReport.bAppend(sMouseEventInfos);

            osReport.bAppend(" style=\"" + sPositionStyle + "\" ");
            if (!string.IsNullOrEmpty(sCss)) osReport.bAppend(" class=\"" + sCss + "\" ");
            osReport.bAppend(">");
            // error
            if (bError)
            {
                // On error, sValue holds whatever the evaluation returned, and it is shown in
                // design mode only.
                if (bDesignModues) osReport.bAppend("{ Fehlerhafter DataCode: " + sValue + "}");
            }
            else
            {              // formaat nummer
                if (!string.IsNullOrEmpty(sNumberFormat))
                {
                    try
                    {
                        // The text is converted to a decimal and formatted. A conversion or format
                        // failure keeps the previous text.
                        sValue = StringFunctions.Format(DataTypeFunctions.gcCCur(sValue), sNumberFormat);
                    }
                    catch 
                    {
                    }
                }

                // format datum
                if (!string.IsNullOrEmpty(sDateFormat))
                {
                    // Date formatting runs after number formatting and only on text that parses as
                    // a date. If both formats are set, it works on the already number-formatted
                    // text.
                    if (DataTypeFunctions.gbDate(sValue))
                    {
                        try
                        {
                            sValue = StringFunctions.Format(DataTypeFunctions.gdtCDate(sValue), sDateFormat);
                        }
                        catch 
                        {
                        }
                    }
                }

                // formatnumber
                if (string.IsNullOrWhiteSpace(sNumberFormat) && string.IsNullOrWhiteSpace(sDateFormat) && lFormatNumber>0)
                {

                    // A one-row recordset is built with a single string column, sized one
                    // character longer than the value, so the placeholder formatter can read the
                    // value as a field. The format spec is the column name plus the number, so
                    // FormatNumber 3 gives "wfDummyFieldNameDCFormatN,3".
                    Recordset oRecordset = new Recordset();
                    string sDefaultFieldname = "wfDummyFieldNameDCFormatN";
                    oRecordset.AddField(new Field(oRecordset, -1, sDefaultFieldname, (sValue.Length + 1), DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                    oRecordset.AddNew();
                    oRecordset[sDefaultFieldname].Value = sValue;
                    sValue = SmartReportTools.DataTools.gsFormatPlaceholderValue(oClientInfo, oRecordset, sDefaultFieldname + "," + lFormatNumber.ToString(), oSection);

                }

                int lEncodingtype = oProps.get_lProp("EncodingType");
                if (lEncodingtype > 0)
                {
                    bool bEncode = false;
                    // EncodingType 1 always HTML-encodes. Type 2 encodes unless FormatNumber is 17
                    // or the value looks like markup. It counts as markup if it starts with "<"
                    // after leading whitespace, contains "<BR" in upper case, or contains
                    // "&nbsp;". Other types encode nothing.
                    switch (lEncodingtype)
                    {
                        case 1: // all
                            bEncode = true;
                            break;
                        case 2: // depending
                            // do enc only if required
                            if (lFormatNumber == 17) break;
                            // no encoding if beginns with "<"
                            if (sValue.TrimStart().StartsWith("<")) break;
                            // no encoding if <BR n attribut is into value
                            if (sValue.Contains("<BR")) break;
                            // no encoding if &nbsp;
                            if (sValue.Contains("&nbsp;")) break;
                            bEncode = true;
                            break;
                    }
                    if (bEncode) sValue = StringFunctions.gsEncodeStringHTML(sValue);

                }


                // The value is written as is, so any markup it still contains is rendered by the
                // browser.
                osReport.bAppend(sValue);
            }

            osReport.bAppend("</div>");
            return true;



        }

        #endregion
    }
}
