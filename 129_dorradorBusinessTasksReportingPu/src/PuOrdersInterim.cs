/*
 * Builds a purchase-order report with a translated caption, a ten-column header, a page count and
 * one page of rows. The page count and the body both use msGetClause for their WHERE text, so they
 * filter on the same selection read from the sParams XML. That selection takes orders in
 * OrderState 0 or 2, plus, for financial order types, orders whose manual state does not transfer
 * to accounting. The body pages the rows through DataMethods.grsGetDBRecordsetPage. It then
 * replaces each stored user name with its description. A sort column from the parameters reaches
 * the query only after msSafeOrderBy accepts it.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    public class PuOrdersInterim : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Einkaufsbelege in Bearbeitung");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // No info strings are supplied for this report; every nInfoString value gives an empty
            // string.
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // There are ten header entries against eleven selected fields. Read in order, they
            // line up with the fields once EntityPurchaseOrders is skipped, as the note below
            // allows.
            clsRptHeader oRptHeader = new clsRptHeader();

            // Hier wird der Kopf gebaut


            // es ist nicht verpflichtend fuer alle Felder auf der Query/Ansicht auch einen Spaltenkopf
            // anzulegen.
            oRptHeader.gAddItem("60", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("90", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("100", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("80", "Lieferantennummer", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("100", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("60", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left, "", 2);
            oRptHeader.gAddItem("60", "Zustand", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);
            oRptHeader.gAddItem("60", "Bruttobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Right);
            oRptHeader.gAddItem("30", "Wkz", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);

            // The descriptions are added in German, and the translation pass runs once all ten
            // items are in place.
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");


            return oRptHeader;
        }
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBody, rsPage;
            // Page size comes from the reporting setting. glGetRptPageCount reads the same
            // setting, so the pages fetched here match the count reported there.
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Die Felder, die auf dem Report dargestellt werden sollen.
            // Wenn die Felder aus einer anderen Tabelle stammen, die entsprechenden JOINs angeben
            string sFields = " BookingDate, " + "OrderID AS EntityPurchaseOrders, OrderNumber, TypeDesc, SupplierNumber, Matchcode, " +
                             " CONVERT(NVARCHAR(50),UserName) AS UserName, " +
                             " tdPurchaseOrderStates.StateDesc, " +       //nur Name mehr aus State
                             " CASE OrderState " +
                             " WHEN 0 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "neu")) + //Anstatt kryptische Zahl
                             " WHEN 2 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "geändert")) + //Anstatt kryptische Zahl
                             " ELSE ''" +
                             " END, " +
                             " OrderSumGross, CurrUnit " +
                             "";

            // Tabelle aus der das dargestellt werden soll
            string sFrom = " tdPurchaseOrders " +
                                " INNER JOIN tdPurchaseOrderTypes " +
                                " ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType" +
                                " LEFT JOIN tdPurchaseOrderStates " + //Verbindung zum Status
                                " ON tdPurchaseOrders.ManualOrderState=tdPurchaseOrderStates.StateID";

            // entspricht vom Inhalt der WHERE-Klausel
            string sSQL = msGetClause(oClientInfo, sParams);

            // The CASE in sFields turns OrderState 0 and 2 into translated texts and any other
            // state into an empty string. The translated texts go through gsStr2Sql so they enter
            // the SQL as literals. Order types are joined with an inner join, so an order without
            // a matching type row is left out. States are joined with a left join, so an order
            // without a matching ManualOrderState still appears, with a null StateDesc. A cboOrder
            // value rejected by msSafeOrderBy arrives here as an empty sort.
            rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo,
                                                       lPage,
                                                       lPageSize,
                                                       sFields,
                                                       sFrom,
                                                       sSQL,
                                                       "",
                                                       msSafeOrderBy(XmlFunctions.gsGetXMLText(sParams, "cboOrder")),
                                                       Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A page number of -1 asks for the whole result. rsBody is then replaced by a copy
            // from grsCopyRecordset, and the loop below works on that copy.
            if (lPage == -1)
            {
                // Komplettauswertung, alle Ergebnisse ausgeben
                rsPage = DataTools.grsCopyRecordset(rsBody);
                rsBody = null;
                rsBody = rsPage;
            }

            //Damit die Usernames ausgegeben werden können statt der UserID
            while (!rsBody.EOF)
            {
                // UserName was converted to NVARCHAR(50) in the SELECT. Here each row's value is
                // overwritten with the text User.gsGetUserDesc returns for it, so the report shows
                // that description and not the stored name.
                rsBody.get_Fields("UserName").Value = User.gsGetUserDesc(oClientInfo, rsBody.get_Fields("UserName").sValue);
                rsBody.MoveNext();
            }
            // The loop has left the cursor at EOF; rewinding lets the caller start reading at the
            // first row.
            rsBody.MoveFirst();

            return rsBody;
        }
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            // This report has no footer; null is returned on every call.
            return null;
        }
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Page Count.
            int lRecordCount;
            // Only the inner join to order types is repeated for the count; the left join to
            // states used by the body is not part of it.
            string sFrom = " tdPurchaseOrders INNER JOIN tdPurchaseOrderTypes ON tdPurchaseOrders.OrderType=tdPurchaseOrderTypes.OrderType";

            lRecordCount = DataMethods.glGetDBCount(oClientInfo, sFrom, msGetClause(oClientInfo, sParams), "*");

            // This is ceiling division. 101 records at a page size of 50 give 100 / 50 + 1 = 3
            // pages, and 100 records give 99 / 50 + 1 = 2. Zero records give 0 pages.
            if (lRecordCount > 0) return (lRecordCount - 1) / lPageSize + 1; else return 0;
        }
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// The sort text is accepted only when every character is a word character, dot, square
        /// bracket, comma or space, as in "BookingDate, OrderNumber". Text with a quote,
        /// parenthesis or semicolon becomes an empty string, and the query then runs without a
        /// caller-chosen sort. Null also becomes empty.
        /// </summary>
        private static string msSafeOrderBy(string sOrderBy)
        {
            if (sOrderBy == null) return "";
            return System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, @"^[\w\.\[\], ]*$") ? sOrderBy : "";
        }

        /// <summary>
        /// Builds the WHERE text from a fixed status condition, the optional filters found in
        /// sParams and the PurchaseOrders entity permission clause. Each part is joined with
        /// DataTools.gsClauseAnd.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause, sFrom, sTo, sVal;
            Recordset rsState;
            string sStates = "";

            // Die Selektion wird erst aufgebaut

            rsState = DataMethods.grsGetDBRecordset(oClientInfo,
                                                    "StateID",
                                                    "tdPurchaseOrderStates",
                                                    "TransferAccounting=0",
                                                    "",
                                                    "",
                                                    Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);


            // The IDs of states with TransferAccounting=0 are collected into a comma list. IDs 3
            // and 5 give "3,5"; no rows leave sStates empty.
            while (!rsState.EOF)
            {
                if (sStates.bIsNotNullOrEmpty()) sStates += ",";
                sStates += rsState.get_Fields("StateID").sValue;
                rsState.MoveNext();
            }
            rsState.Close();

            // Bearbeitungsstati
            // Ändern Status (Standardbearbeitung, manuell geändert)
            sClause = "(OrderState=0 OR OrderState=2 ";

            // Status, welche an der Buchhaltung teilnehmen und von der Statistik
            // ausgefiltert werden müssen
            if (sStates.bIsNotNullOrEmpty()) sClause += " OR (Fincancials<>0 AND ManualOrderState IN (" + sStates + ")) ";

            // With states 3 and 5 the base condition reads "(OrderState=0 OR OrderState=2 OR
            // (Fincancials<>0 AND ManualOrderState IN (3,5)))". With no states the IN branch is
            // dropped, so no empty IN list is written. The closing parenthesis keeps the OR group
            // together ahead of the AND terms added after it.
            sClause += ")";

            sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            sTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            // Each date bound is added only when gbDate accepts the text, so an empty or malformed
            // date leaves that side of the range open. Below, any non-empty chkAllDivisions lifts
            // the restriction to the caller's DivisionNr.
            if (DataTypeFunctions.gbDate(sFrom)) sClause = DataTools.gsClauseAnd(sClause, "BookingDate>=" + DataTools.gsDate2Sql(sFrom));
            if (DataTypeFunctions.gbDate(sTo)) sClause = DataTools.gsClauseAnd(sClause, "BookingDate<=" + DataTools.gsDate2Sql(sTo));

            // eigene Mandanten
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                // Die Mandantenummer des Mandanten, welcher die Aufgabe gestartet hatte
                sClause = DataTools.gsClauseAnd(sClause, "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            // Belegtyp
            sVal = XmlFunctions.gsGetXMLText(sParams, "cboOrderType");
            // A type from cboOrderType goes through glCInt before it is placed in the SQL. Only
            // when no type is chosen does chkOnlyFinancialOrders add Fincancials<>0, so a chosen
            // type takes precedence over that checkbox.
            if (sVal.bIsNotNullOrEmpty())
                // Numerische Variablen erst bereinigen bevor diese als Clause-Bestandteil
                // verwendet werden
                sClause = DataTools.gsClauseAnd(sClause, "tdPurchaseOrders.OrderType=" + DataTypeFunctions.glCInt(sVal).ToString());
            else if (XmlFunctions.gsGetXMLText(sParams, "chkOnlyFinancialOrders").bIsNotNullOrEmpty())
                // Sonderkonstellation, alle ordertypen mit Haken für Buchhaltung anzeigen in der Selektion
                sClause = DataTools.gsClauseAnd(sClause, "Fincancials<>0");

            // The user filter is compared with UserName as a quoted literal made by gsStr2Sql.
            sVal = XmlFunctions.gsGetXMLText(sParams, "cboUserName");
            if (sVal.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "UserName=" + DataTools.gsStr2Sql(sVal));

            // Die folgende Methode legt fest, welche Nummernkreise auswählbar werden sollen. Es können damit
            // frei gewählte Nummernkreise in frei gewählte Clauses überführt werden
            string sSQLDate = "txtSupplierFromExt:SupplierNumber>='$1';" +
                                "txtSupplierToExt:SupplierNumber<='$1';" +
                                "txtMatchcodeFrom:Matchcode>='$1';" +
                                "txtMatchcodeTo:Matchcode<='$1'";
            // Each mapping entry pairs a parameter name with a condition in which $1 takes the
            // entered value. Together they give supplier-number and matchcode ranges, and the
            // result is joined with AND.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSQLDate, sParams));

            // The permission clause is added last, so it applies on top of every selection made
            // above; an empty permission clause adds nothing.
            string sEntityPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders");
            if (sEntityPermissionClause.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sEntityPermissionClause);

            return sClause;
        }
    }
}
