/*
 * Lists the sales order positions recorded in a contract update report through the IRptInterface
 * members. msGetClause turns txtReportID into the only filter and shares it between grsGetRptBody
 * and glGetRptPageCount. The group title reads the report description, and the report has no
 * footers.
 */
using System;
using System.Collections.Generic;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;


namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
    public class Reorg : IRptInterface
    {
        #region IRptInterface Members

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Aktualisierungsprotokoll");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // Info String der Berichtsfussleiste
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                Recordset rs;
                // A missing RptGroupValue falls back to "0". The value passes through glCInt
                // before it goes into the SQL, and the title is ReportDesc from the first returned
                // row.
                string sSQL = "SELECT ReportDesc FROM tdSalesOrderContractsAdminReport WHERE ReportID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", Convert.ToString(0)).glCInt().ToString();
                rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
                string sRet = rs.get_Fields("ReportDesc").sValue;
                return (sRet);
            }
            else
            {
                return "";
            }


        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            clsRptHeader oHeader;
            oHeader = new clsRptHeader();
            // The seven header items follow, in order, the seven body columns that are not Entity
            // IDs: order number, booking date, customer number, matchcode, position number,
            // product number and Name1.
            oHeader.gAddItem("80", "Belegnummer");
            oHeader.gAddItem("80", "Belegdatum");
            oHeader.gAddItem("80", "KundenNr");
            oHeader.gAddItem("*", "Kurzbezeichnung");
            oHeader.gAddItem("80", "Position");
            oHeader.gAddItem("80", "Artikelnummer");
            oHeader.gAddItem("120", "Kurzbezeichnung");
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;

            string strSQL;
            int lPageSize;
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // The inner joins list only those report positions whose order and order position both
            // exist.
            strSQL = " SELECT o.OrderID as EntitySalesOrders, o.OrderNumber, o.BookingDate, " +
                " o.CustomerID as EntityCustomers, o.CustomerNumber, o.Matchcode, " +
                " p.PosNumber, p.ProductID as EntityProducts, p.ProductNumber, p.Name1 " +
                " FROM tdSalesOrderContractsAdminReportPos rp " +
                "   INNER JOIN tdSalesOrders o ON rp.OrderID=o.OrderID " +
                "   INNER JOIN tdSalesOrderPos p ON rp.OrderPosID=p.OrderPosID ";

            // Without txtReportID, msGetClause returns an empty string and no WHERE is added, so
            // the positions of all reports are listed.
            string sSearch = msGetClause(oClientInfo, sParams);
            if (sSearch.bIsNotNullOrEmpty())
                strSQL = strSQL + " WHERE " + sSearch;

            // Ordering by ReportID first keeps the rows of one report together, in their
            // ReportPosID order.
            strSQL = strSQL + " ORDER BY ReportID,ReportPosID";

            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, strSQL);
            return rs;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // Gesamt-Summenfussleiste
            clsRptFooter oFooter = null;

            // This report produces no totals footer.
            return oFooter;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            // wird hier nicht benötigt !! formell trotzdem reinmachen
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            lPageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Counts the position rows with the same filter. Pages are rounded up, so 120 rows at
            // page size 50 give (119 / 50) + 1 = 3 pages.
            int lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdSalesOrderContractsAdminReportPos",
                    msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lCount > 0)
                return (lCount - 1) / lPageSize + 1;
            else
                return 0;

        }

        #endregion
        #region local  Functions
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string strSQL;
            strSQL = XmlFunctions.gsGetXMLText(sParams, "txtReportID", "");
            // Unlike the generation log, this returns an empty string when no report is chosen,
            // and the body leaves out WHERE to match.
            if (strSQL.bIsNotNullOrEmpty())
                strSQL = "ReportID=" + strSQL.glCInt().ToString();
            return strSQL;
        }

        #endregion
    }
}
