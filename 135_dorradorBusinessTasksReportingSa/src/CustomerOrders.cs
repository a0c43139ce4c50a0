/*
 * Lists the sales documents of one customer from the sales order history, one page at a time, with
 * totals, delivery address and optional attribute columns. goGetRptHeader fills sAttrFields and
 * sAttrTables, which grsGetRptBody splices into its SELECT and FROM, so attribute columns appear
 * only if the header was built on the same instance before the body. The body and the page count
 * share msGetClause, which matches nothing until a customer ID is given. Before being returned,
 * the clause is passed to a ReportClause event whose handlers may replace it.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesHistory
{
    public class CustomerOrders : IRptInterface
    {
        #region IRptInterface implementation

        /// <summary>
        /// Extra SELECT fields for attribute columns; empty until goGetRptHeader fills it.
        /// </summary>
        private string sAttrFields = "";
        /// <summary>
        /// Extra join text for those attribute fields, filled together with sAttrFields.
        /// </summary>
        private string sAttrTables = "";

        /// <summary>
        /// Appends the translated phrase and the customer number from txtCustomerExt; without a
        /// number, only the translated base caption is returned.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, String sParams)
        {
            var sCaption = "";
            var sCustomerNumber = XmlFunctions.gsGetXMLText(sParams, "txtCustomerExt", "");
            sCaption = Dictionary.gsTranslate(oClientInfo, "Belegkartei");
            if (sCustomerNumber.bIsNotNullOrEmpty())
                sCaption = sCaption + " " + Dictionary.gsTranslate(oClientInfo, "für Kunden") + " " + sCustomerNumber;
            return sCaption;
        }

        /// <summary>
        /// Whatever nInfoString is, a prompt to pick a customer is returned while txtCustomerExt is
        /// empty, and an empty string once it is set; msGetClause filters on txtCustomer instead.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, String sParams, wfEnumRptInfoStrings nInfoString)
        {
            var sCustomerNumber = XmlFunctions.gsGetXMLText(sParams, "txtCustomerExt", "");
            if (sCustomerNumber.bIsNullOrEmpty())
                return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Kunden aus.");

            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, String sParams)
        {
            var oHeader = new clsRptHeader();
            oHeader.gAddItem("100", "Datum", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("80", "Belegart", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("100", "Belegnummer", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("100", "Betreff", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("100", "Referenz", wfEnumAligns.wfAflgLeft, "", 512);
            // The project column is added only for users with the WWS edition; grsGetRptBody makes
            // the same check for its SELECT, so the columns stay aligned.
            if (Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                oHeader.gAddItem("100", "Projektnummer", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("100", "Bruttobetrag", wfEnumAligns.wfAflgRight);
            oHeader.gAddItem("100", "Steuer", wfEnumAligns.wfAflgRight);
            oHeader.gAddItem("80", "Wkz", wfEnumAligns.wfAflgLeft);
            oHeader.gAddItem("100",
                "VK (" + Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod) +
                ")", wfEnumAligns.wfAflgRight);
            oHeader.gAddItem("100", "Beleg-Kurzbez.", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("100", "Beleggruppe", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("100", "Lieferadresse", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Lieferadr. Straße", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Lieferadr. PLZ", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("150", "Lieferadr. Ort", wfEnumAligns.wfAflgLeft, "", 512);
            oHeader.gAddItem("100", "Gewicht(kg)", wfEnumAligns.wfAflgRight, "", 512);
            oHeader.gAddItem("100", "Ihr Beleg", wfEnumAligns.wfAflgRight, "", 512);

            // Appends attribute columns keyed on h.OrderID and writes the matching SELECT and JOIN
            // fragments into the two fields by ref.
            ReportingTools.gAddAttributeColumns(oClientInfo, 3000, oHeader, true, "h.OrderID",
                ref sAttrFields, ref sAttrTables);
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, String sParams, int lPage)
        {
            Recordset rsBody;
            var pagesize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // Same ORDER BY guard as in the charges report: only word characters, dots, commas and
            // whitespace are accepted, otherwise h.SalesDate is used.
            var sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "h.SalesDate");
            if (sOrderBy == null || !Regex.IsMatch(sOrderBy, @"^[\w.,\s]+$"))
                sOrderBy = "h.SalesDate";
            var sql = "SELECT h.SalesDate, t.TypeDesc, h.OrderID AS EntitySalesOrders, h.OrderNumber, o.ReferenceText, o.MainReferenceNumber,  ";
                      if (Editions.gbCheckUserEditions(oClientInfo, "WWS"))
                          sql = sql + "   h.ProjectID AS EntityProjects, h.ProjectNumber, ";
                      // When PriceType is -1, OrderSum is shown as stored; otherwise tax is added,
                      // so 100 with tax 19 shows 119. InternalSum is negated when the type's
                      // StateOutput or RevenueStat is negative, so 50 becomes -50.
                      sql = sql + " CASE h.PriceType WHEN -1 THEN h.OrderSum ELSE h.OrderSum + h.TaxSum END AS OrderSum,    h.TaxSum, h.CurrencyUnit,    CASE  WHEN SIGN(t.StateOutput)<0 OR SIGN(t.RevenueStat)<0  THEN h.InternalSum * -1 ELSE h.InternalSum END AS InternalSum   , o.Matchcode  , sg.SalesOrderGroupDesc ," +
                      " oa.SAName1, oa.SAStreet, oa.SAPostalCode, oa.SACity , o.WeightSum, o.ReferenceOrderNumber"
                      +
                      sAttrFields +
                      " FROM tdStatSalesOrderHistory AS h " +
                      " INNER JOIN tdSalesOrderTypes AS t ON h.OrderType = t.OrderType " +
                      " LEFT JOIN tdSalesOrders AS o ON h.OrderID = o.OrderID" +
                      " LEFT JOIN tdSalesOrderAddresses AS oa ON o.OrderID = oa.OrderID" + sAttrTables +
                      "   LEFT JOIN tdSalesOrderGroups sg ON sg.SalesOrderGroupName = o.SalesOrderGroup "
                      +
                      " WHERE " + msGetClause(oClientInfo, sParams) + " ORDER BY " +
                      sOrderBy;

            // The full statement, ORDER BY included, is handed over, and only the page chosen by
            // lPage comes back.
            rsBody = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, pagesize, sql);

            // Type descriptions are translated in place, row by row, after loading; the loop ends
            // with the cursor at EOF.
            while (!rsBody.EOF)
            {
                rsBody.get_Item("TypeDesc").Value =
                    Dictionary.gsTranslate(oClientInfo, rsBody.get_Item("TypeDesc").sValue);
                rsBody.MoveNext();
            }
            return rsBody;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, String sParams, ref String sRepeatParam)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, String sParams, ref string sInfoText)
        {
            var pagesize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // The count uses its own FROM, without the delivery address and attribute joins; the
            // conditions msGetClause builds itself refer to h, t, o and sg, all of which are
            // joined here.
            var count = DataMethods.glGetDBCount(oClientInfo,
                " tdStatSalesOrderHistory AS h" +
                " INNER JOIN tdSalesOrderTypes AS t" +
                "    ON h.OrderType = t.OrderType" +
                " LEFT JOIN tdSalesOrders AS o" +
                " ON h.OrderID = o.OrderID" +
                " LEFT JOIN tdSalesOrderGroups sg ON sg.SalesOrderGroupName = o.SalesOrderGroup",
                msGetClause(oClientInfo, sParams), "*");

            // Ceiling division: zero rows gives 0 pages, and 51 rows at page size 50 gives (50 /
            // 50) + 1 = 2.
            if (count > 0)
                return (count - 1) / pagesize + 1;
            return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, String sParams, object vntGroupValue)
        {
            return null;
        }

        #endregion

        #region Private Functions

        private string msGetClause(ClientInfo oClientInfo, String sParams)
        {
            var sqlStatement = "";

            // Inclusive from/to range on the sales period, with $1 standing for each parameter's
            // value.
            string strMapping =
                "cboPeriodFrom:h.SalesPeriod>='$1';" +
                "cboPeriodTo:h.SalesPeriod<='$1'";
            sqlStatement = sqlStatement.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(strMapping, sParams));

            long lID = XmlFunctions.gsGetXMLText(sParams, "txtCustomer", "0").glCInt();
            // The customer condition is added only when the ID is non-zero; a missing or zero
            // txtCustomer leads to 1=2 below instead.
            sqlStatement = sqlStatement.gsClauseAnd("h.CustomerID = " + lID, (lID != 0));

            // Returning 1=2 leaves the report empty and the page count at 0 until a customer is
            // chosen; this early return also skips the ReportClause event.
            if (lID == 0)
                return ("1=2");

            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                sqlStatement = sqlStatement.gsClauseAnd("h.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);

            // Filters on the sales order group through the sg join.
            if (XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderGroup").bIsNotNullOrEmpty())
                sqlStatement = sqlStatement.gsClauseAnd("sg.SalesOrderGroupName=" +
                                                    XmlFunctions.gsGetXMLText(sParams, "cboSalesOrderGroup").gs2Sql());

            //----------OrderType-----------
            //Auftragsart: 0 = Alle; 1 = Angebote; 2 = Aufträge; 3 = Lieferscheine; 4 = Rechnungen; 5 = Gutschriften

            long lOrderType = XmlFunctions.gsGetXMLText(sParams, "cboOrderType", "0").glCInt();

            // Same StateOutput bit tests as in the charges report; the invoice case also admits
            // any type with a non-zero Fincancials value, and case 5 is tied to one fixed order
            // type.
            switch (lOrderType)
            {
                case 0: // Alle
                    break;
                case 1: // Angebote 
                    sqlStatement = sqlStatement.gsClauseAnd("t.IsOffer = -1 AND t.StateOutput = 0");
                    break;
                case 2: // Aufträge
                    sqlStatement = sqlStatement.gsClauseAnd("ABS(t.StateOutput/1)%2 = 1");
                    break;
                case 3: // Lieferscheine
                    sqlStatement = sqlStatement.gsClauseAnd("ABS(t.StateOutput/2)%2 = 1");
                    break;
                case 4: // Rechnungen
                    sqlStatement = sqlStatement.gsClauseAnd("(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
                    break;
                case 5: // Gutschriften
                    sqlStatement = sqlStatement.gsClauseAnd("t.OrderType = 7");
                    break;
            }

            // The attribute filter is written against tdSalesOrders, so that prefix is rewritten
            // to the o alias.
            string attributefilter = XmlFunctions.gsGetXMLText(sParams, "AttributeClause");
            if (attributefilter.bIsNotNullOrEmpty())
            {
                // Atributfilter auf die DS-Datentabelle hier  anpassen
                attributefilter = attributefilter.Replace("tdSalesOrders.", "o.");
                sqlStatement = sqlStatement.gsClauseAnd(attributefilter);
            }

            //----------Null-Replace-----------
            if (sqlStatement.bIsNullOrEmpty())
                sqlStatement = " 1=1 ";

            // Clause durch Daten von simple Events anpassen
            var oEventObject = new DynamicObject();
            // Params and clause are wrapped in a DynamicObject and raised as ReportClause for the
            // report named in the Report parameter, and whatever Clause the handlers leave is
            // returned. Because this runs after the 1=1 substitution, handlers always receive a
            // non-empty clause.
            oEventObject.set_Prop("Params", sParams);
            oEventObject.set_Prop("Clause", sqlStatement);
            var strReport = XmlFunctions.gsGetXMLText(sParams, "Report");
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ReportClause", strReport, "", oEventObject);
            sqlStatement = oEventObject.get_sProp("Clause");

            return (sqlStatement);
        }

        #endregion
    }
}
