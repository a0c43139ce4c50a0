/*
 * Builds a paged sales contract list report (caption, column header, rows, page count and group
 * titles) from SQL assembled out of an XML parameter string. goGetRptHeader defines the columns
 * and also fills sAttrFields and sAttrTables with attribute column SQL, which grsGetRptBody then
 * appends to its SELECT and FROM. So the header must be built on the same instance before the body
 * for attribute columns to line up. msTables and msGetClause supply the shared FROM and WHERE
 * text, so the body query and the page count query select the same rows. The body then
 * post-processes each page, blanking repeated contract data and translating interval units.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesContracts
{
    public class Lists: IRptInterface
    {
        private bool bRevenue = false;
        /// <summary>
        /// SELECT fragment for attribute columns, filled by reference in goGetRptHeader and
        /// appended after the fixed column list in grsGetRptBody; stays empty until the header has
        /// been built.
        /// </summary>
        private string sAttrFields = "";
        /// <summary>
        /// FROM fragment with the joins those attribute columns need, filled and used alongside
        /// sAttrFields; glGetRptPageCount does not add it.
        /// </summary>
        private string sAttrTables = "";

        /// <summary>
        /// The caption follows the same test msGetClause uses for the Active filter: an empty
        /// chkShowActive selects inactive contracts and the inactive caption, any other value
        /// selects active ones.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowActive").bIsNullOrEmpty())
                return Dictionary.gsTranslate(oClientInfo, "Vertragsliste (inaktive)");
            else
                return Dictionary.gsTranslate(oClientInfo, "Vertragsliste (aktiv)");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // Only the group title is answered, used when the body is grouped by contract type;
            // every other info string request gets an empty string.
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                string sSql;
                Recordset oRecordset;

                // RptGroupValue holds the ContractTypeName that grsGetRptBody returned as
                // rptGroupName, quoted through gs2Sql before it goes into the lookup.
                sSql = "SELECT ContractTypeName, ContractTypeDesc FROM tdSalesOrderContractTypes WHERE ContractTypeName=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").gs2Sql();
                oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

                // Reads the first returned row and joins name and description with "; ", for
                // example "Service; Yearly maintenance".
                return oRecordset.get_Fields("ContractTypeName").sValue + "; " + oRecordset.get_Fields("ContractTypeDesc").sValue;
            }
            else
                return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader;
            // Defaults to the ordinary HTML style and is switched below only when the revenue
            // permission check fails.
            wfEnumStyles nPriceLooks = wfEnumStyles.wfStyleHTML;

            oHeader = new clsRptHeader();

            // Berechtigung Umsatzzahlen prüfen
            if (!Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "SalesRevenue"))
            {
                nPriceLooks = wfEnumStyles.wfStylePasswordProtect;
            }

            // Column order and count here must match the visible columns selected in
            // grsGetRptBody, because header items and recordset fields are paired by position.
            oHeader.gAddItem("50", "Vertragsnr.");
            oHeader.gAddItem("120", "Beschreibung");
            oHeader.gAddItem("50", "Belegnr.");
            oHeader.gAddItem("50", "Kundennr.");
            oHeader.gAddItem("*", "Kurzbezeichnung");
            oHeader.gAddItem("50", "Kündigungsfrist");
            // The contract type column appears only without grouping; with grouping on, the type
            // is delivered as rptGroupName instead, and grsGetRptBody leaves ContractTypeName out
            // of its SELECT by the same test.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowGroups").bIsNullOrEmpty())
                oHeader.gAddItem("50", "Vertragskreis");
            oHeader.gAddItem("50", "Beginn");
            oHeader.gAddItem("50", "Ende");
            oHeader.gAddItem("30", "Beleg");
            oHeader.gAddItem("20", "pro");
            oHeader.gAddItem("50", "Zeit");
            oHeader.gAddItem("120", "Memotext", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            // Net value is computed in SQL as OrderSumGross minus TaxSum.
            oHeader.gAddItem("100", "Beleg(netto)", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("100", "Beleg(brutto)", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHTML);
            // Margin columns get the password-protect style for users without the SalesRevenue
            // permission, which hides them.
            oHeader.gAddItem("100", "Roherlös", wfEnumAligns.wfAlignRight, "", (int) nPriceLooks);
            oHeader.gAddItem("80", "Roherlös %", wfEnumAligns.wfAlignRight, "", (int)nPriceLooks);
            oHeader.gAddItem("40", "Wkz", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("100", "Name", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("100", "Name(Zusatz)", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("100", "Straße", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("100", "Straße(Zusatz)", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "Land", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "PLZ", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("100", "Ort", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "Komm.1", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "Komm.2", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "Komm.3", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "Komm.4", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("50", "Auftragseingang", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("120", "Telefonnummer", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("80", "E-Mail", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);
            oHeader.gAddItem("80", "Kündigungsdatum", wfEnumAligns.wfAlignLeft, "", (int)wfEnumStyles.wfStyleHTML);

            // Attribspalten
            ReportingTools.gAddAttributeColumns(oClientInfo, Sys.Main.Entities.glGetEntityID(oClientInfo, "Contracts"), oHeader, true, "tdSalesOrderContracts.ContractID", ref sAttrFields, ref sAttrTables);
            // Translation runs after all columns, attribute columns included, have been added.
            oHeader.gbTranslateDescriptions(oClientInfo, "");
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRecordset;
            string sSql;
            int lPageSize;
            Recordset oTmpRecordset;
            string sSort = "";
            string sCurrency;
            int lOldID;
            bool bShowGroups = false;

            sCurrency = XmlFunctions.gsGetXMLText(sParams, "cboCurrency");
            // The page size comes from the reporting page size setting, the same value
            // glGetPageSize gives in glGetRptPageCount, so page numbers agree between both
            // methods.
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            if (XmlFunctions.gsGetXMLText(sParams, "chkShowGroups").bIsNullOrEmpty())
            {
                sSql = "SELECT ";
            }
            else
            {
                // With grouping on, the first column is aliased rptGroupName so the report engine
                // can split rows by contract type.
                sSql = "SELECT tdSalesOrderContracts.ContractTypeName as rptGroupName, ";
                bShowGroups = true;
            }

            sSql += "tdSalesOrderContracts.ContractID AS EntityContracts, tdSalesOrderContracts.ContractNumber, tdSalesOrderContracts.ContractDesc, tdSalesOrderContracts.OrderID AS EntitySalesOrders, tdSalesOrders.OrderNumber, tdSalesOrderContracts.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, tdSalesOrderContractCancel.CancelDesc, ";

            if (XmlFunctions.gsGetXMLText(sParams, "chkShowGroups").bIsNullOrEmpty())
                sSql += "tdSalesOrderContracts.ContractTypeName, ";

            // The two hidden columns are read by the loop below: hiddenIntervallType selects the
            // translated interval unit and hiddenID detects repeated rows of one contract.
            // RevenuePercent divides the summed revenue by the net value and multiplies by 100,
            // with NULLIF turning a zero net value into NULL instead of a division error; for
            // example revenue 25, gross 119 and tax 19 give net 100 and 25 percent.
            sSql += "tdSalesOrderContracts.StartDate, tdSalesOrderContracts.EndDate, tdSalesOrderTypes.TypeInitials, tdSalesOrderContractTerms.IntervallValue, tdSalesOrderContractTerms.TermDesc, tdSalesOrderContractTerms.IntervallType AS hiddenIntervallType, tdSalesOrderContracts.ContractID AS hiddenID " +
                ", tdSalesOrderContracts.MemoText, tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum, tdSalesOrders.OrderSumGross,tdSalesOrderPos.Revenue,(tdSalesOrderPos.Revenue/NULLIF(tdSalesOrders.OrderSumGross-tdSalesOrders.TaxSum,0)) * 100 as RevenuePercent, tdSalesOrders.CurrUnit " +
                ", tdAddresses.Name1, tdAddresses.Name2, tdAddresses.Street, tdAddresses.Street2 " +
                ", tdAddresses.Country, tdAddresses.PostalCode, tdAddresses.City " +
                ", tdAddresses.Communication1, tdAddresses.Communication2, tdAddresses.Communication3, tdAddresses.Communication4 " +
                ", tdSalesOrderContracts.OrderDate, tdAddresses.PhoneNr, tdAddresses.EMail, tdSalesOrderContracts.CancelDate" + sAttrFields;

            // Sortierung (incl. Gruppierung)
            switch (XmlFunctions.gsGetXMLText(sParams, "cboSort"))
            {
                case "0":
                    sSort = "tdSalesOrderContracts.ContractNumber ";
                    break;
                case "1":
                    sSort = "tdSalesOrders.OrderNumber ";
                    break;
                case "2":
                    sSort = "tdCustomers.CustomerNumber ";
                    break;
                case "3":
                    sSort = "tdAddresses.Matchcode ";
                    break;
                case "4":
                    sSort = "tdSalesOrderContracts.StartDate ";
                    break;
                case "5":
                    sSort = "tdSalesOrderContracts.EndDate ";
                    break;
            }
            // When grouping, contract type is put first in the ORDER BY so each group's rows sit
            // together before the chosen sort applies inside it.
            if (bShowGroups)
                sSort = "tdSalesOrderContracts.ContractTypeName, " + sSort;

            // sAttrTables is appended after the fixed joins, so it only contains joins if
            // goGetRptHeader has already run on this instance.
            sSql = sSql + " FROM " + msTables(oClientInfo) + sAttrTables;
            sSql += " WHERE " + msGetClause(oClientInfo, sParams) + " ORDER BY " + sSort;

            // Fetches only the requested page, lPage, with lPageSize rows.
            oRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);

            // Recordset-Kopie, da er später verändert wird
            oTmpRecordset = DataTools.grsCopyRecordset(oRecordset);
            // From here on only the copy is read and changed.
            oRecordset = null;

            // lOldID starts at 0 for each page, so the first row of every page keeps its full
            // contract data even if the previous page ended with the same contract.
            lOldID = 0;
            while (!(oTmpRecordset.EOF))
            {

                // A contract with several linked contract orders produces one joined row per
                // order; when a row repeats the contract ID of the row directly above it, the
                // contract-level fields are cleared so they show only once. Repeats that are not
                // adjacent under the chosen sort are not cleared.
                if (lOldID == oTmpRecordset.get_Fields("hiddenID").lValue)
                {
                    oTmpRecordset.get_Fields("EntityContracts").Value = 0;
                    oTmpRecordset.get_Fields("ContractNumber").Value = "";
                    oTmpRecordset.get_Fields("ContractDesc").Value = "";
                    oTmpRecordset.get_Fields("EntitySalesOrders").Value = 0;
                    oTmpRecordset.get_Fields("OrderNumber").Value = "";
                    oTmpRecordset.get_Fields("EntityCustomers").Value = 0;
                    oTmpRecordset.get_Fields("CustomerNumber").Value = "";
                    oTmpRecordset.get_Fields("Matchcode").Value = "";
                    oTmpRecordset.get_Fields("CancelDesc").Value = "";
                    // ContractTypeName exists in the recordset only without grouping, so it is
                    // cleared under the same test that added it to the SELECT.
                    if (XmlFunctions.gsGetXMLText(sParams, "chkShowGroups").bIsNullOrEmpty())
                        oTmpRecordset.get_Fields("ContractTypeName").Value = "";
                    oTmpRecordset.get_Fields("StartDate").Value = 0;
                    oTmpRecordset.get_Fields("EndDate").Value = 0;

                }
                // Updated after the check so the next row is compared against this one.
                lOldID = oTmpRecordset.get_Fields("hiddenID").lValue;

                // Interval types 0 to 5 replace TermDesc with a translated unit name, from day to
                // year; any other value keeps the TermDesc read from the term table.
                switch (oTmpRecordset.get_Fields("hiddenIntervallType").lValue)
                {
                    case 0:
                        oTmpRecordset.get_Fields("TermDesc").Value = Dictionary.gsTranslate(oClientInfo, "Tag");
                        break;
                    case 1:
                        oTmpRecordset.get_Fields("TermDesc").Value = Dictionary.gsTranslate(oClientInfo, "Woche");
                        break;
                    case 2:
                        oTmpRecordset.get_Fields("TermDesc").Value = Dictionary.gsTranslate(oClientInfo, "Monat");
                        break;
                    case 3:
                        oTmpRecordset.get_Fields("TermDesc").Value = Dictionary.gsTranslate(oClientInfo, "Quartal");
                        break;
                    case 4:
                        oTmpRecordset.get_Fields("TermDesc").Value = Dictionary.gsTranslate(oClientInfo, "Halbjahr");
                        break;
                    case 5:
                        oTmpRecordset.get_Fields("TermDesc").Value = Dictionary.gsTranslate(oClientInfo, "Jahr");
                        break;
                }

                oTmpRecordset.MoveNext();

            }
            // The copy is returned positioned after its last row.
            return oTmpRecordset;
        }


        /// <summary>
        /// The report has no footer; sRepeatParam is left unchanged.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// No group footer is produced for any contract type group.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lCount;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            Recordset oRecordset;
            string sSql;

            // Counts rows using the same joins and WHERE clause as the body, so the count covers
            // one row per joined contract order, the same rows the body pages through.
            sSql = "SELECT tdSalesOrderContracts.ContractID ";
            sSql = sSql + "FROM " + msTables(oClientInfo);
            sSql = sSql + " WHERE " + msGetClause(oClientInfo, sParams);

            oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            lCount = oRecordset.RecordCount;
            oRecordset.Close();
            oRecordset = null;

            // Rounds up to whole pages: for 45 rows at a page size of 20, (45 - 1) / 20 + 1 = 3
            // pages; no rows gives 0 pages.
            if (lCount > 0)
                return ((lCount - 1) / lPageSize) + 1;
            else
                return 0;

        }

        /// <summary>
        /// Builds the WHERE text shared by the body and the page count, joining each active filter
        /// with gsClauseAnd. The Active filter is always added, so the result is never empty.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sWhere = "";
            string sClause;

            // Each entry pairs a parameter name with a condition whose $1 takes that parameter's
            // value, giving an optional customer number range; the contract number range below
            // works the same way.
            sClause = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerToExt:tdCustomers.CustomerNumber<='$1'";
            sWhere = sWhere.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

            sClause = "txtContractFromExt:tdSalesOrderContracts.ContractNumber>='$1';txtContractToExt:tdSalesOrderContracts.ContractNumber<='$1'";
            sWhere = sWhere.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

            string sFrom = XmlFunctions.gsGetXMLText(sParams, "txtStartDateFrom");
            string sTo = XmlFunctions.gsGetXMLText(sParams, "txtStartDateTo");
            // Date bounds are added only when the text parses as a date; otherwise that bound is
            // ignored and gives no error.
            if (DataTypeFunctions.IsDate(sFrom)) sWhere = sWhere .gsClauseAnd("tdSalesOrderContracts.StartDate >=" + DataTools.gsDate2Sql(sFrom));
            if (DataTypeFunctions.IsDate(sTo)) sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.StartDate <=" + DataTools.gsDate2Sql(sTo));

            sFrom = XmlFunctions.gsGetXMLText(sParams, "txtEndDateFrom");
            sTo = XmlFunctions.gsGetXMLText(sParams, "txtEndDateTo");
            if (DataTypeFunctions.IsDate(sFrom)) sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.EndDate >=" + DataTools.gsDate2Sql(sFrom));
            if (DataTypeFunctions.IsDate(sTo)) sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.EndDate <=" + DataTools.gsDate2Sql(sTo));

            string sContractTypeName = XmlFunctions.gsGetXMLText(sParams, "cboContractTypeName");
            if (sContractTypeName.bIsNotNullOrEmpty())
                sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.ContractTypeName = " + sContractTypeName.gs2Sql());

            string sCancelID = XmlFunctions.gsGetXMLText(sParams, "cboCancelID");
            if (sCancelID.bIsNotNullOrEmpty())
                sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.CancelID = " + DataTypeFunctions.glCInt(sCancelID));


            // An empty chkShowActive lists inactive contracts; any value lists active ones, so
            // active and inactive contracts never appear together.
            if (XmlFunctions.gsGetXMLText(sParams, "chkShowActive").bIsNullOrEmpty())
                sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.Active = 0");
            else
                sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.Active <> 0");

            // cboIsCanceled "1" keeps only cancelled contracts, "2" only uncancelled ones, and any
            // other value applies no cancel filter.
            if (XmlFunctions.gsGetXMLText(sParams, "cboIsCanceled") == "1")
                sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.IsCanceled <> 0");
            else if (XmlFunctions.gsGetXMLText(sParams, "cboIsCanceled") == "2")
                sWhere = sWhere.gsClauseAnd("tdSalesOrderContracts.IsCanceled = 0");

            return sWhere;
        }

        private string msTables(ClientInfo oClientInfo)
        {
            // Customers and addresses are inner joined, so contracts lacking either are left out,
            // while orders, cancel reasons, contract orders, terms and order types are optional.
            // The subquery sums InternalRevenue per order over positions of type 1 or 2 and is
            // aliased tdSalesOrderPos, so tdSalesOrderPos.Revenue in the SELECT refers to that
            // sum.
            return "tdSalesOrderContracts INNER JOIN tdCustomers ON tdSalesOrderContracts.CustomerID = tdCustomers.CustomerID LEFT JOIN tdSalesOrders ON tdSalesOrderContracts.OrderID = tdSalesOrders.OrderID LEFT JOIN tdSalesOrderContractCancel ON tdSalesOrderContracts.CancelID = tdSalesOrderContractCancel.CancelID INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID LEFT JOIN tdSalesOrderContractOrders ON tdSalesOrderContracts.ContractID = tdSalesOrderContractOrders.ContractID LEFT JOIN tdSalesOrderContractTerms ON tdSalesOrderContractOrders.ContractTermID = tdSalesOrderContractTerms.TermID LEFT JOIN tdSalesOrderTypes ON tdSalesOrderContractOrders.OrderType = tdSalesOrderTypes.OrderType  LEFT JOIN (SELECT OrderID, SUM(InternalRevenue) as Revenue FROM tdSalesOrderPos WHERE tdSalesOrderPos.PosType IN(1,2) GROUP BY OrderID ) as tdSalesOrderPos ON tdSalesOrderPos.OrderID=tdSalesOrders.OrderID ";
        }
    }
}
