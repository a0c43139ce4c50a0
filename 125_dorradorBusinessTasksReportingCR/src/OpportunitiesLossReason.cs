/*
 * Builds a two-column report with one row for each row of tdLossReasons, showing how many
 * tdSalesOpportunities rows carry that reason, with an optional limit on the opportunity date.
 * glGetRptPageCount has to run before the other methods. It reads the from and to dates out of the
 * XML parameters and stores them in fields, and it stores the page size. The caption, the WHERE
 * clause and the paged body query all read those stored fields afterwards. Rows come back sorted
 * by count from highest to lowest, then by description.
 */
using global::System;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class OpportunitiesLossReason : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// The date fields are set only when the matching parameter parses as a date. Otherwise
        /// they keep their default or a value from an earlier call, so every reader checks them
        /// with gbDate first.
        /// </summary>
        private System.DateTime mdtDateFrom;
        private System.DateTime mdtDateTo;
        /// <summary>
        /// This field is filled only by glGetRptPageCount. It stays 0 until then, and grsGetRptBody
        /// passes it on unchanged.
        /// </summary>
        private int mlPageSize;

        public int glGetRptPageCount(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          ref string sInfoText)
        {
            this.mGetUserInput(oClientInfo, sParams);
            this.mlPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The date filter does not matter for the count, because each loss reason gives
            // exactly one row. So the count is simply the number of rows in tdLossReasons, with an
            // empty clause.
            int lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, this.msGetTables(oClientInfo), "", "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
                return checked((lCount - 1) / this.mlPageSize + 1);
            return 0;
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptFooter(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          ref string sRepeatParam)
        {
            return null;
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter goGetRptGroupFooter(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          object vntGroupValue)
        {
            return null;
        }

        public dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader goGetRptHeader(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader clsRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
            // Each item is given a width, a German description and an alignment. The descriptions
            // are translated all together on the next lines.
            clsRptHeader.gAddItem("150", "Verlustgrund", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("100", "Anzahl der Verluste", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return clsRptHeader;
        }

        public dorrador.Sys.Data.Recordset grsGetRptBody(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          int lPage)
        {
            // This uses the page size that glGetRptPageCount stored and the query built from the
            // stored dates, so it depends on that method having run first.
            return dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, this.mlPageSize, this.msGetQuery(oClientInfo));
        }

        public string gsGetRptCaption(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sText = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, string.Format("Chancenverlust"));
            // The "from" part is added only when a start date was given.
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate(this.mdtDateFrom))
                sText = sText + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "von") + " " + this.mdtDateFrom.ToString();
            // If no end date was given, the caption shows today's date as the upper bound.
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate(this.mdtDateTo))
                sText = sText + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "bis") + " " + this.mdtDateTo.ToString();
            else
                sText = sText + " " + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "bis") + " " + DateTime.Now.Date.ToString();
            return sText;
        }

        public string gsGetRptInfoString(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // The same translated "no records found" message is returned for every value of
            // nInfoString.
            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Es wurden keine Datensätze für diese Selektion gefunden");
        }

        private void mGetUserInput(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sDateFrom))
                this.mdtDateFrom = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sDateFrom);
            string sDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            if (!dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sDateTo))
                return;
            this.mdtDateTo = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sDateTo);
        }

        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            // This condition ties the subquery to the outer tdLossReasons row by matching the
            // reason name.
            string sClause = "a.LossReason=tdLossReasons.LossReasonName";
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate(this.mdtDateFrom))
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "a.OpportunityDate>=" + dorrador.Sys.Data.DataTools.gsDate2Sql(this.mdtDateFrom));
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate(this.mdtDateTo))
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "a.OpportunityDate<" + dorrador.Sys.Data.DataTools.gsDate2Sql(this.mdtDateTo.AddDays(1.0)));
            return sClause;
        }

        /// <summary>
        /// A correlated subquery counts the matching opportunities for each reason, so reasons with
        /// no opportunities still appear, with a count of 0.
        /// </summary>
        private string msGetQuery(dorrador.Sys.Data.ClientInfo oClientInfo) => " SELECT LossReasonDesc, " + " (SELECT COUNT(*) FROM tdSalesOpportunities a" + " WHERE (" + this.msGetClause(oClientInfo) + ")" + ") AS LossCount" + " FROM tdLossReasons" + " ORDER BY LossCount DESC, LossReasonDesc ASC";

        private string msGetTables(dorrador.Sys.Data.ClientInfo oClientInfo) => "tdLossReasons";
    }
}
