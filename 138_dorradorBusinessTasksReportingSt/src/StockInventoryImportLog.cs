/*
 * Shows the lines of a stock inventory import log as a four-column report. The log is one text
 * value stored under the client value key StockInventoryImportLog; each line is split on
 * semicolons into fields. The body and the page count both re-read and re-split that value, so
 * they agree only while it is unchanged between calls. There are no footers.
 */
using System;
using System.Data;
using wfIRpt = dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfDTF = dorrador.Sys.Tools.DataTypeFunctions;
using wfData = dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.StockInventory
{
    /// <summary>
    /// Report implementation whose rows come from a stored text value, not from a database query.
    /// </summary>
    public class StockInventoryImportLog : wfIRpt.IRptInterface
    {
        public string gsGetRptCaption(wfData.ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Importfehler");
        }
        // ===========================================================================================
        public string gsGetRptInfoString(wfData.ClientInfo oClientInfo, string sParams, wfIRpt.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Every info string request gets an empty string, so no group titles or extra texts
            // are produced.
            return "";
        }
        // ===========================================================================================
        public wfIRpt.clsRptHeader goGetRptHeader(wfData.ClientInfo oClientInfo, string sParams)
        {
            wfIRpt.clsRptHeader oHeader;

            oHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();

            // The four header columns match the four body fields by position: Item 0 to Item 3 in
            // grsGetRptBody.
            oHeader.gAddItem("80", "Lager", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("80", "Artikel", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("80", "Menge", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("*", "Meldung", wfIRpt.PublicEnums.wfEnumAligns.wfAlignLeft);

            // Descriptions are added untranslated and translated in one pass here, after all
            // columns exist.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }
        // ===========================================================================================
        public wfData.Recordset grsGetRptBody(wfData.ClientInfo oClientInfo, string sParams, int lPage)
        {
            wfData.Recordset rsBody;

            // BEGIN Exclude Line
            int i = 0;
            int iFrom = 0, iTo = 0;
            // END Exclude Line

            string sImportLog = dorrador.Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "StockInventoryImportLog", "");
            // Each CRLF-separated line is one report row.
            string[] aLines = dorrador.Sys.Tools.StringFunctions.Split(sImportLog, dorrador.Sys.Tools.StringFunctions.vbCrLf());

            // A page number below 1 selects every line: from -1 up to 9,999,999 covers every index
            // the loop can reach.
            if (lPage < 1)
            {
                iFrom = -1;
                iTo = 9_999_999;
            }
            else
            {
                int iPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                iFrom = (lPage - 1) * iPageSize;
                iTo = iFrom + iPageSize;
            }

            rsBody = new dorrador.Sys.Data.Recordset();

            // Four text fields of width 200 receive the split line values below.
            rsBody.AddField(new dorrador.Sys.Data.Field(rsBody, 0, "Field1", 200, dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText));
            rsBody.AddField(new dorrador.Sys.Data.Field(rsBody, 1, "Field2", 200, dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText));
            rsBody.AddField(new dorrador.Sys.Data.Field(rsBody, 2, "Field3", 200, dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText));
            rsBody.AddField(new dorrador.Sys.Data.Field(rsBody, 3, "Field4", 200, dorrador.Sys.Tools.DataTypeFunctions.wfEnumDataTypes.wfText));

            // UBound gives the last index, so the loop runs over every line, including the last.
            int iUpper = dorrador.Sys.Tools.BasicFunctions.UBound(aLines);

            for (i = 0; i <= iUpper; i++)
            {
                // Lines outside the half-open range [iFrom, iTo) are skipped.
                if (i >= iFrom && i < iTo)
                {
                    string[] aFields = dorrador.Sys.Tools.StringFunctions.Split(aLines[i], ";");

                    rsBody.AddNew();
                    rsBody.get_Item(0).Value = aFields[1];
                    rsBody.get_Item(1).Value = aFields[2];
                    rsBody.get_Item(2).Value = aFields[3];
                    // Field 0 of the line goes to the last column, while fields 1 to 3 fill the
                    // first three columns.
                    rsBody.get_Item(3).Value = aFields[0];
                }
            }

            return rsBody;
        }
        // ===========================================================================================
        public wfIRpt.clsRptFooter goGetRptFooter(wfData.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // No report footer; goGetRptGroupFooter likewise returns none.
            return null;
        }
        // ===========================================================================================
        public wfIRpt.clsRptFooter goGetRptGroupFooter(wfData.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        // ===========================================================================================
        public int glGetRptPageCount(wfData.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int iRecords;
            int iPageSize;

            // BEGIN Exclude Line
            int iRetValue = 0;
            // END Exclude Line

            string sImportLog = dorrador.Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "StockInventoryImportLog", "");
            string[] aLines = dorrador.Sys.Tools.StringFunctions.Split(sImportLog, dorrador.Sys.Tools.StringFunctions.vbCrLf());
            iRecords = aLines.Length;
            if (iRecords > 0)
            {
                iPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up with integer division: 120 lines at page size 50 gives (119 / 50) + 1
                // = 3 pages, and 100 lines gives 2.
                iRetValue = (iRecords - 1) / iPageSize + 1;
            }

            return iRetValue;
        }
        // ===========================================================================================
    }
}
