/*
 * Builds a paged list of work processes with number, combined name, process group and assigned
 * work center number, for a reporting framework driven through one shared interface. Each process
 * row is joined to its work center with a left outer join. A process without a work center still
 * appears, with an empty work center number. The body and the page count share msGetClause and the
 * same join, so the filter can also refer to work center columns. Sorting comes from parameters
 * and is applied only when it passes a pattern check.
 */
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.ManufacturingBaseLists
{
    public class WorkProcesses 
        : wfIRptInterface.IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo,
                                      string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Arbeitsgänge");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo,
                                         string sParams,
                                         wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo,
                                                               string sParams)
        {
            wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
            // The four header columns are added in the same order as the four columns in the
            // SELECT.
            oHeader.gAddItem("90", "Arbeitsgangnummer", 
                wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("*", "Bezeichnung", 
                wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("90", "Arbeitsganggruppe", 
                wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("60", "Arbeitsplatz", 
                wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");

            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo,
                                       string sParams,
                                       int lPage)
        {
            Recordset rsBody;
            string sSQL, sClause, sOrder;
            int lPageSize;

            lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Columns are qualified with table names because both tables are joined.
            // WorkCenterNumber comes from the joined tdWorkcenters row.
            sSQL = "SELECT tdWorkProcesses.WorkProcessNumber, ISNULL(tdWorkProcesses.Name1, '') + ' ' + ISNULL(tdWorkProcesses.Name2, '') AS Bezeichnung, tdWorkProcesses.WorkProcessGroup, tdWorkcenters.WorkCenterNumber "
                + "FROM tdWorkProcesses LEFT OUTER JOIN tdWorkcenters ON tdWorkProcesses.WorkcenterID = tdWorkcenters.WorkCenterID";

            sClause = this.msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty()) sSQL += " WHERE " + sClause;

            // The order text must be a comma-separated list of names made of word characters, dots
            // or brackets, each with an optional ASC or DESC. For example, "WorkProcessNumber
            // DESC, Bezeichnung" passes, while text with parentheses or quotes adds no ORDER BY at
            // all.
            sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (sOrder.bIsNotNullOrEmpty()
                && Regex.IsMatch(sOrder, @"^\s*[\w.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w.\[\]]+(\s+(ASC|DESC))?)*\s*$", RegexOptions.IgnoreCase))
            {
                sSQL += " ORDER BY " + sOrder;

                // The extra direction from cboOrderView is appended only when it is blank, ASC or
                // DESC, in any case. Otherwise it is left out completely.
                string arg = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrderView", "");
                if (Regex.IsMatch(arg, @"^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase))
                    sSQL = sSQL + " " + arg;
            }

            // Only the requested page is fetched, using the reporting page size from the settings.
            rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo,
                                                             lPage,
                                                             lPageSize,
                                                             sSQL);

            return rsBody;
        }

        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo,
                                                            string sParams,
                                                            ref string sRepeatParam)
        {
            return null;
        }

        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo,
                                                                 string sParams,
                                                                 object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo,
                                     string sParams,
                                     ref string sInfoText)
        {
            int lCount;
            int lPageSize;

            // The count passes the same join as the body's FROM clause, because the shared filter
            // may test WorkCenterNumber, which exists only in tdWorkcenters.
            lCount = DataMethods.glGetDBCount(oClientInfo,
                                              "tdWorkProcesses LEFT OUTER JOIN tdWorkcenters ON tdWorkProcesses.WorkcenterID = tdWorkcenters.WorkCenterID",
                                              this.msGetClause(oClientInfo, sParams),
                                              "*",
                                              Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lCount > 0)
            {
                lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // The page count is rounded up. For example, 20 rows with a page size of 20 gives
                // (19 / 20) + 1 = 1 page, and 21 rows gives 2 pages. A count of zero returns 0.
                return ((lCount - 1) / lPageSize) + 1;
            }
            return 0;
        }

        private string msGetClause(ClientInfo oClientInfo,
                                   string sParams)
        {
            string sClause;
            string sFilter, sNameAssembled;

            // The name expression is qualified with tdWorkProcesses, so it refers to this table's
            // Name1 and Name2 within the join. It repeats the Bezeichnung expression from the body
            // query.
            sNameAssembled = "ISNULL(tdWorkProcesses.Name1, '') + ' ' + ISNULL(tdWorkProcesses.Name2,'')";

            sFilter = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            // The work center range compares the joined WorkCenterNumber. When either bound is
            // set, processes without a work center have a NULL there and fail the comparison.
            sClause = "txtWorkProcessNumberFromExt:WorkProcessNumber>='$1';"
                    + "txtWorkProcessNumberToExt:WorkProcessNumber<='$1';"
                    + "txtNameFrom:" + sNameAssembled + ">='$1';"
                    + "txtNameTo:" + sNameAssembled + "<='$1';"
                    + "txtWorkProcessGroupFromExt:WorkProcessGroup>='$1';"
                    + "txtWorkProcessGroupToExt:WorkProcessGroup<='$1';"
                    + "txtWorkcenterFromExt:WorkCenterNumber>='$1';"
                    + "txtWorkcenterToExt:WorkCenterNumber<='$1'";

            // The combined condition is returned without the WHERE keyword. grsGetRptBody adds
            // WHERE only when this result is non-empty.
            sFilter = DataTools.gsClauseAnd(sFilter, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
            return sFilter;
        }
    }
}
