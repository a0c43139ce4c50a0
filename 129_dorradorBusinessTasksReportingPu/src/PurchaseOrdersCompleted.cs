/*
 * Builds a report of purchase orders with either completion flag, OrderCompleted or
 * OrderCompleted1, set to -1. glGetRptPageCount stores the page size in mlPageSize, and
 * grsGetRptBody only reads it, so the count has to be requested on the same instance before a
 * page. Both methods filter with msGetClause. That method combines the selection from the sParams
 * XML and the entity permission clause, then returns whatever handlers of the ReportClause event
 * leave in the context object. The body aliases tdPurchaseOrders as po, and both the sort column
 * and the permission clause are rewritten to that alias.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.PurchaseOrders
{
    internal class PurchaseOrdersCompleted : IRptInterface
    {
        /// <summary>
        /// This field is set only in glGetRptPageCount. Until that call has run it is 0, and
        /// grsGetRptBody would pass 0 as the page size.
        /// </summary>
        int mlPageSize;

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {

            // Pro Seite aktuell handhabbare Menge an Datensätzen bestimmen.

            mlPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // Page Count.
            int lRecordCount = DataMethods.glGetDBCount(oClientInfo, "tdPurchaseOrders AS po", msGetClause(oClientInfo, sParams), "*");

            // This is ceiling division: 51 records at 25 per page give 50 / 25 + 1 = 3 pages, and
            // zero records give 0. The count runs on po alone, without the states join.
            if (lRecordCount > 0) return (lRecordCount - 1) / mlPageSize + 1; else return 0;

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

            // There are thirteen header entries against fifteen selected fields.
            // EntityPurchaseOrders and EntitySuppliers have no entry, and the remaining fields
            // line up in order with the numbered columns.
            clsRptHeader oRptHeader = new clsRptHeader();

            // Hier wird der Kopf gebaut

            // es ist nicht verpflichtend fuer alle Felder auf der Query/Ansicht auch einen Spaltenkopf
            // anzulegen.
            oRptHeader.gAddItem("60", "Belegdatum", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);    // 1
            oRptHeader.gAddItem("90", "Belegnummer", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left, "", 2);    // 2
            oRptHeader.gAddItem("100", "Belegart", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);  // 3
            oRptHeader.gAddItem("80", "Lieferantennummer", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);    // 4
            oRptHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);  // 5
            oRptHeader.gAddItem("100", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);  // 6
            oRptHeader.gAddItem("60", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left, "", 2);  // 7
            oRptHeader.gAddItem("60", "Zustand", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);   // 8
            oRptHeader.gAddItem("50", "Bruttobetrag", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Right, "", 4);    // 9
            oRptHeader.gAddItem("30", "WKZ", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left);  // 10
            oRptHeader.gAddItem("30", "Lieferung erfüllt", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Center);  // 11
            oRptHeader.gAddItem("30", "Vollständig erfüllt", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Center); // 12
            oRptHeader.gAddItem("250", "Memotext", wfIRptInterface.PublicEnums.wfEnumAligns.HEADER_ALIGN_Left, "", 512); // 13

            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");


            return oRptHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {

            Recordset rsBody = null;

            string sFields, sSQL, sOrderBy;

            // Die Felder, die auf dem Report dargestellt werden sollen.
            // Wenn die Felder aus einer anderen Tabelle stammen, hier die entsprechenden JOINs angeben

            string sFrom = "tdPurchaseOrders AS po LEFT JOIN tdPurchaseOrderstates AS pos ON po.ManualOrderState = pos.StateID";

            // The CASE maps OrderState 0 to 3 to translated texts and has no ELSE, so any other
            // state gives NULL. Column 11 shows x when OrderCompleted1 is -1, and column 12 when
            // OrderCompleted is -1. UserName is shown as stored, with no description lookup.
            sFields = "po.OrderDate,po.OrderID as EntityPurchaseOrders,po.OrderNumber,po.OrderTypeDesc,po.SupplierID as EntitySuppliers,po.SupplierNumber,po.Matchcode,"
                 + " CONVERT(NVARCHAR(50),UserName) AS UserName, "
                 + "pos.StateDesc, "
                 + "CASE OrderState WHEN 0 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "Neu"))
                 + " WHEN 1 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "Verarbeitet"))
                 + " WHEN 2 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "Geändert"))
                 + " WHEN 3 THEN " + DataTools.gsStr2Sql(Dictionary.gsTranslate(oClientInfo, "Gedruckt"))
                 + "END, po.OrderSumGross, po.CurrUnit, IIF(po.OrderCompleted1=-1,'x',''), IIF(po.OrderCompleted=-1,'x',''),po.MemoText";

            // entspricht vom Inhalt der WHERE-Klausel
            sSQL = msGetClause(oClientInfo, sParams);

            // Welche Sortierung soll gemacht werden?
            // entspricht einer ORDER BY Sortierung, enthält den Spaltennamen
            sOrderBy = msSafeOrderBy(XmlFunctions.gsGetXMLText(sParams, "cboOrder"));

            // The FROM aliases tdPurchaseOrders as po, so a sort given with the table name is
            // rewritten: "tdPurchaseOrders.OrderNumber" becomes "po.OrderNumber". Replace changes
            // every occurrence, not only the leading one.
            if (sOrderBy.StartsWith("tdPurchaseOrders")) sOrderBy = sOrderBy.Replace("tdPurchaseOrders", "po");

            // set the reverse order descending flag 
            if (DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkOrderDesc", "")))
            {
                // The flag is appended after the alias is replaced, and only to a sort column.
                if (sOrderBy.Trim().Length > 0) sOrderBy = sOrderBy + " desc";
            }

            // Abfrage an DB senden.
            rsBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, mlPageSize, sFields, sFrom, sSQL, "", sOrderBy, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return rsBody;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Manuell erledigte Belege");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // The same translated no-results text is returned for every nInfoString value.
            return Dictionary.gsTranslate(oClientInfo, "Es wurden keine Belege für diese Selektion gefunden.");
        }

        /// <summary>
        /// Only word characters, dots, square brackets, commas and spaces pass this check. Any
        /// other text, and null, become an empty sort, and then " desc" is not appended either.
        /// </summary>
        private static string msSafeOrderBy(string sOrderBy)
        {
            if (sOrderBy == null) return "";
            return System.Text.RegularExpressions.Regex.IsMatch(sOrderBy, @"^[\w\.\[\], ]*$") ? sOrderBy : "";
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {

            string sClause = string.Empty;
            string sFrom = string.Empty;
            string sTo = string.Empty;
            string sSQLDate = string.Empty;



            // The base condition accepts an order when either completion flag equals -1.
            sClause = "(po.OrderCompleted = -1 or po.OrderCompleted1 = -1)";


            sFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            sTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");

            // The third argument makes gsClauseAnd add a bound only when IsDate accepts the text,
            // so a missing or malformed date leaves that side of the range open.
            sClause = DataTools.gsClauseAnd(sClause, "po.BookingDate>=" + DataTools.gsDate2Sql(sFrom), DataTypeFunctions.IsDate(sFrom));
            sClause = DataTools.gsClauseAnd(sClause, "po.BookingDate<=" + DataTools.gsDate2Sql(sTo), DataTypeFunctions.IsDate(sTo));

            // eigene Mandanten
            string lDivNumAll = XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions");

            // Only the exact text "-1" selects all divisions. An empty value or any other value
            // restricts the report to the caller's DivisionNr.
            bool bDiv = lDivNumAll == "-1";

            if (!bDiv)
            {
                // Die Mandantenummer des Mandanten, welcher die Aufgabe gestartet hatte
                sClause = DataTools.gsClauseAnd(sClause, "po.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            }

            string sVal2;

            // Belegtyp
            sVal2 = XmlFunctions.gsGetXMLText(sParams, "cboOrderType");
            // cboOrderType goes through glCInt first, so only a number enters the SQL. There is no
            // financial-orders fallback in this report.
            if (sVal2.bIsNotNullOrEmpty())
            {
                // Numerische Variablen erst bereinigen bevor diese als Clause-Bestandteil verwendet werden
                sClause = DataTools.gsClauseAnd(sClause, "po.OrderType=" + DataTypeFunctions.glCInt(sVal2).ToString());
            }

            sVal2 = XmlFunctions.gsGetXMLText(sParams, "cboUserName");
            // UserName carries no alias here and is matched as a quoted literal.
            if (sVal2.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "UserName=" + DataTools.gsStr2Sql(sVal2));

            // Die folgende Methode legt fest, welche Nummernkreise auswählbar werden sollen. Es können damit frei gewählte
            // Nummernkreise in frei gewählte Clauses überführt werden
            sSQLDate = "txtSupplierFromExt:SupplierNumber>='$1';" +
                        "txtSupplierToExt:SupplierNumber<='$1';" +
                        "txtMatchcodeFrom:Matchcode>='$1';" +
                        "txtMatchcodeTo:Matchcode<='$1';" +
                        "txtOrderNumberFromExt:OrderNumber>='$1';" +
                        "txtOrderNumberToExt:OrderNumber<='$1'";

            // This adds supplier-number, matchcode and order-number ranges. Each entry pairs a
            // parameter name with a condition whose $1 takes the entered value.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sSQLDate, sParams));

            string sEntityPermissionClause;

            sEntityPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PurchaseOrders");

            // The permission clause names tdPurchaseOrders, which the aliased FROM no longer
            // offers under that name. Its prefix is therefore changed to po. before it is joined
            // in.
            if (sEntityPermissionClause.bIsNotNullOrEmpty())
            {
                // Berechtigung anders formulieren, so dass sie in den Report-Sql-Code passt.
                sEntityPermissionClause = StringFunctions.Replace(sEntityPermissionClause, "tdPurchaseOrders.", "po.", false);
                sClause = DataTools.gsClauseAnd(sClause, sEntityPermissionClause);
            }

            // Params and Clause go into a context object so that handlers of the ReportClause
            // event, raised under the Report parameter's name, can read the selection and change
            // the clause.
            DynamicObject oContext = new DynamicObject();
            oContext.set_Prop("Params", sParams);
            oContext.set_Prop("Clause", sClause);

            // Event auslösen --------------------------------------------------------------
            string sReportName = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", sReportName, "", oContext);

            // Whatever Clause holds after the event is returned, so a handler's change reaches
            // both the page count and the body.
            sClause = oContext.get_sProp("Clause");

            return sClause;
        }
    }
}
