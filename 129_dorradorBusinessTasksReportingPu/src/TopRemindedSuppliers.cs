/*
 * Lists suppliers ranked by how many purchase orders of type 12 they have in the chosen
 * booking-date range and division, together with the latest booking date among them. msGetClause
 * builds the filter shared by both queries. glGetRptPageCount counts distinct suppliers under that
 * filter. grsGetRptBody returns one aggregated row per supplier, with the most orders first.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Main;


namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class TopRemindedSuppliers : IRptInterface
    {
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lRecordCount;

            // Distinct SupplierID values are counted because the body returns one row per
            // supplier, not one per order.
            lRecordCount = DataMethods.glGetDBCount(oClientInfo, 
                                                    "tdPurchaseOrders PO", 
                                                    msGetClause(oClientInfo, sParams), 
                                                    "distinct PO.SupplierID",
                                                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Wieviele Datensätze sollen gleichzeitig aufbereitet werden?
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Wieviele Seiten würden bei dieser Seitengröße bzw. Selektion benötigt?
            if (lRecordCount <= 0) return 0;

            // This is ceiling division: 45 suppliers at 20 per page give 44 / 20 + 1 = 3 pages. A
            // count of zero or less returns 0 above.
            return (lRecordCount - 1) / lPageSize + 1;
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
            // There are four columns for five fields; EntitySuppliers has no header entry. No
            // translation pass is run on these descriptions.
            clsRptHeader oRptHeader = new clsRptHeader();

            // Hier wird der Kopf gebaut


            // es ist nicht verpflichtend fuer alle Felder auf der Query/Ansicht auch einen Spaltenkopf
            // anzulegen.
            oRptHeader.gAddItem("120", "Lieferant", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("100", "Letze Mahnung", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("120", "Anzahl Mahnungen", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);

            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rs;

            string sFrom;
            string sFields;
            string sSQL;

            // Die SQL-Clause aufbauen
            sSQL = msGetClause(oClientInfo, sParams);

            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Die Felder, die auf dem Report dargestellt werden sollen.
            // Wenn die Felder aus einer anderen Tabelle stammen, die entsprechenden JOINs angeben

            sFields =           " MIN(PO.SupplierID) AS EntitySuppliers, MIN(PO.SupplierNumber), MIN(A.Matchcode) AS Machcode," +
                                " MAX(PO.BookingDate) AS LastRemind, COUNT(PO.OrderID) as Count";

            // Tabelle aus der das dargestellt werden soll
            sFrom =
            "tdPurchaseOrders AS PO " +
            " INNER JOIN tdSuppliers S ON S.SupplierID = PO.SupplierID" +
            " INNER JOIN tdAddresses A ON A.AddressID = S.AddressID ";

            // S.SupplierID is passed as the grouping that the aggregate fields rely on. MIN on
            // SupplierID, SupplierNumber and Matchcode picks the value each supplier group
            // carries. MAX(BookingDate) gives the latest order date, and COUNT(OrderID) gives the
            // number of orders, which also drives the descending sort. The inner joins to
            // suppliers and addresses drop orders whose supplier or address row is missing.
            rs = DataMethods.grsGetDBRecordsetPage(oClientInfo,
                                                   lPage,
                                                   lPageSize,
                                                   sFields,
                                                   sFrom,
                                                   sSQL,
                                                   "S.SupplierID",
                                                   "COUNT(PO.OrderID) desc",            // ORDERBY
                                                   Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return rs;
        }
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Meistgemahnte Lieferanten");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";

            // $Date$ marks where the entered date goes in each of the two booking-date bounds.
            string sSQL = "txtDateFrom:PO.BookingDate>=$Date$;txtDateTo:PO.BookingDate<=$Date$;";
            sClause = XmlFunctions.gsBuildClauseFromXML(sSQL, sParams);

            // Unless chkAllDivisions is set, only orders of the caller's DivisionNr are included.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sClause = sClause.gsClauseAnd("PO.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // The order type is fixed and not read from sParams, so it applies whatever the
            // selection.
            sClause = sClause.gsClauseAnd("PO.OrderType=12");

            return sClause;

        }
    }
}
