/*
 * Builds a paged list of work centers showing number, combined name and group, for a reporting
 * framework that calls these methods through one shared interface. The header, body and page count
 * all work from the same parameter XML string. The body query and the page count both use
 * msGetClause, so the number of pages stays consistent with the filtered rows. The body also takes
 * an optional sort column and direction.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using System.Text.RegularExpressions;

namespace dorrador.BusinessTasks.Reporting.ManufacturingBaseLists
{
    public class WorkCenters 
        : wfIRptInterface.IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo,
                                      string sParams)
        {
            // The caption is the translated form of a fixed dictionary key.
            return Dictionary.gsTranslate(oClientInfo, "Arbeitsplätze");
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
            // The three columns are added in the same order as the three columns selected in
            // grsGetRptBody.
            wfIRptInterface.clsRptHeader oHeader = new wfIRptInterface.clsRptHeader();
            oHeader.gAddItem("90", "Arbeitsplatznummer", 
                wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("*", "Bezeichnung", 
                wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oHeader.gAddItem("60", "Arbeitsplatzgruppe", 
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
            // ISNULL on each name part keeps a missing Name2 from turning the whole Bezeichnung
            // into NULL.
            sSQL = "SELECT WorkCenterNumber, ISNULL(Name1, '') + ' ' + ISNULL(Name2, '') AS Bezeichnung, WorkCenterGroupName FROM tdWorkcenters";

            // This uses the same filter as glGetRptPageCount, so body pages and the page count
            // describe the same rows.
            sClause = this.msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty()) sSQL += " WHERE " + sClause;

            sOrder = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // An order text with any character other than letters, digits, underscore, dot,
            // brackets, comma or space is discarded, so no ORDER BY is added.
            if (!Regex.IsMatch(sOrder, @"^[A-Za-z0-9_\.\[\], ]*$")) sOrder = "";
            if (sOrder.bIsNotNullOrEmpty())
            {
                sSQL += " ORDER BY " + sOrder;

                string arg = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrderView", "");
                // The direction is kept only if it is blank, ASC or DESC, in any case. Otherwise
                // only a trailing space is appended.
                if (!Regex.IsMatch(arg, @"^\s*(ASC|DESC)?\s*$", RegexOptions.IgnoreCase)) arg = "";
                sSQL = sSQL + " " + arg;
            }

            // The page number and the configured page size are passed together, so the framework
            // returns only one slice of the result.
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

            // The count uses the same table and filter as the body query, with no ORDER BY.
            lCount = DataMethods.glGetDBCount(oClientInfo,
                                              "tdWorkcenters",
                                              this.msGetClause(oClientInfo, sParams),
                                              "*",
                                              Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lCount > 0)
            {
                lPageSize = Sys.Main.Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division: for example, 45 rows with a page size of 20 gives (44 / 20) +
                // 1 = 3 pages. A count of 0 or less skips this and returns 0 pages.
                return ((lCount - 1) / lPageSize) + 1;
            }
            return 0;
        }

        private string msGetClause(ClientInfo oClientInfo,
                                   string sParams)
        {
            string sClause;
            string sFilter, sNameAssembled;

            // This matches the Bezeichnung expression in the SELECT, so name range filters compare
            // against the text the report displays.
            sNameAssembled = "ISNULL(Name1, '') + ' ' + ISNULL(Name2,'')";

            sFilter = Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");

            // Each semicolon-separated entry pairs a parameter name with a comparison, where $1
            // takes that parameter's value. From and To give inclusive range bounds on number,
            // name and group.
            sClause = "txtWorkcenterFromExt:WorkCenterNumber>='$1';"
                    + "txtWorkcenterToExt:WorkCenterNumber<='$1';"
                    + "txtNameFrom:" + sNameAssembled + ">='$1';"
                    + "txtNameTo:" + sNameAssembled + "<='$1';"
                    + "txtWorkCenterGroupNameFromExt:WorkCenterGroupName>='$1';"
                    + "txtWorkCenterGroupNameToExt:WorkCenterGroupName<='$1'";

            // The free-form FilterClause from the parameters is ANDed with the range conditions
            // built from this template.
            sFilter = DataTools.gsClauseAnd(sFilter, Sys.Xml.XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
            return sFilter;
        }
    }
}
