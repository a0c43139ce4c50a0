/*
 * Builds a paged report of shop connector log entries. Filter fields in the XML parameter string
 * become one SQL WHERE clause, which both the page count and the body query use. glGetRptPageCount
 * has to run before grsGetRptBody, because only it sets mlPageSize, which the body query uses to
 * size its pages. The header has four translated columns, the caption is empty and both footers
 * return null.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;

using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.ShopConnector
{
    public class ShopConnectorLog : IRptInterface
    {
        #region Module Level Variables
        /// <summary>
        /// Page size read from the reporting settings in glGetRptPageCount; it stays 0 until that
        /// method has run.
        /// </summary>
        private int mlPageSize;
        #endregion Module Level Variables

        #region Public Methods
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            mlPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The count query uses the alias "a" because msGetClause can add a filter on a.ShopID.
            int lCount = DataMethods.glGetDBCount(oClientInfo, "tdSCLogging a", msGetClause(oClientInfo, sParams));
            // Rounds the page count up: 250 rows with a page size of 100 give (249)/100+1 = 3
            // pages. No rows give 0 pages.
            if (lCount > 0)
                return (lCount - 1) / mlPageSize + 1;
            else
                return 0;
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("150", "Shop", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("120", "Zeit", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft, "", 32);
            oHeader.gAddItem("40", "Typ", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("*", "Nachricht", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlignLeft);
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRstData = null;
            string sFields = "";
            string sTables = "tdSCLogging a LEFT JOIN tdSCShops b ON a.ShopID=b.ShopID";
            string sClause = "";

            // The CASE turns log type codes 1, 2 and 4 into 'E', 'W' and 'I'; any other code gives
            // NULL.
            sFields = " b.ShopDesc, a.LogTime, " +
                " CASE a.LogType WHEN 1 THEN 'E' WHEN 2 THEN 'W' WHEN 4 THEN 'I' END AS LogType," +
                " a.SalesOrderRef AS EntitySalesOrders, a.LogMessage ";
            sClause = msGetClause(oClientInfo, sParams);

            // Rows are sorted newest first, and lPage is paged by the size set in
            // glGetRptPageCount.
            oRstData = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, mlPageSize, sFields, sTables, sClause, "", "a.LogTime DESC");
            return oRstData;
        }
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return string.Empty;
        }
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Returns the same translated "no records found" text whatever nInfoString asks for.
            return Dictionary.gsTranslate(oClientInfo, "Es wurden keine Datensätze für diese Auswahl gefunden.");
        }
        #endregion Public Methods

        #region Private Methods
        /// <summary>
        /// Each filter that is present is joined to the clause with gsClauseAnd; if no filter is
        /// set, the result is an empty string.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = string.Empty;
            string sParam = string.Empty;
            DateTime dte;
            string sDateTime = string.Empty;

            sParam = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            if (DataTypeFunctions.gbDate(sParam))
            {
                sDateTime = sParam;
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtTimeFrom", "");
                // The time is added only if it is valid; otherwise the lower bound is the start of
                // the From date.
                if (DataTypeFunctions.gbTime(sParam))
                    sDateTime += " " + sParam;
                dte = DateTime.Parse(sDateTime);
                sClause = DataTools.gsClauseAnd(sClause, "LogTime>=" +
                    DataTools.gsDateTime2Sql(dte));
            }
            sParam = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (DataTypeFunctions.gbDate(sParam))
            {
                sDateTime = sParam;
                sParam = XmlFunctions.gsGetXMLText(sParams, "txtTimeTo", "");
                if (DataTypeFunctions.gbTime(sParam))
                {
                    sDateTime += " " + sParam;
                    dte = DateTime.Parse(sDateTime);
                }
                else
                    dte = DateTime.Parse(sDateTime).AddDays(1);
                sClause = DataTools.gsClauseAnd(sClause, "LogTime<" +
                    DataTools.gsDateTime2Sql(dte));
            }
            string sShopID = XmlFunctions.gsGetXMLText(sParams, "txtShopID", "");
            // The shop ID is passed through gsStr2Sql before it goes into the clause.
            if (sShopID != string.Empty)
                sClause = DataTools.gsClauseAnd(sClause, "a.ShopID=" + DataTools.gsStr2Sql(sShopID));
            // A missing log type reads as 0, and 0 means no log type filter.
            int nLogType = XmlFunctions.glGetXMLTextValue(sParams, "cboLogType", 0);
            if (nLogType != 0)
                sClause = DataTools.gsClauseAnd(sClause, "LogType=" + nLogType.ToString());
            return sClause;
        }
        #endregion Private Methods
    }
}
