/*
 * Builds the paged customer list report: column headers, the SQL for each page of rows, and a page
 * count, all behind IRptInterface. The header method also asks ReportingTools for attribute
 * columns and stores the returned SQL pieces in the sAttrFields and sAttrTables fields, which the
 * body query then appends. So on one instance goGetRptHeader has to run before grsGetRptBody, or
 * the attribute columns are missing from the rows. Filtering is built once in msGetClause and
 * shared by the body and the page count, so both apply the same conditions and permissions.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using System;
using System.Text;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using System.Collections.Generic;
using dorrador.Sys.Permissions;
using Main = dorrador.Sys.Main;
using Data = dorrador.Sys.Data;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{

    public class CustomersList : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRetVal;

            sRetVal = Dictionary.gsTranslate(oClientInfo, "Kundenliste");

            return sRetVal;
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string sRetVal = "";

            return sRetVal;
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader;

            oRptHeader = new clsRptHeader();

            // Columns are listed in the same order as the fields selected in grsGetRptBody, so
            // adding, removing or moving a column here needs the matching change in the SELECT
            // list there.
            oRptHeader.gAddItem("50", "KundenNr.");
            oRptHeader.gAddItem("*", "Kurzbezeichnung");
            oRptHeader.gAddItem("50", "Zusatz");
            oRptHeader.gAddItem("100", "Name", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("100", "Name(Zusatz)", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("100", "Straße", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("100", "Straße(Zusatz)", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("40", "Land", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("40", "PLZ", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("100", "Ort", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("50", "KundenGr.");
            oRptHeader.gAddItem("30", "WKZ");
            oRptHeader.gAddItem("50", "Vertreter");
            oRptHeader.gAddItem("50", "Vertriebsbetreuer", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("50", "Zahlungskondition");
            oRptHeader.gAddItem("50", "Preisliste");
            oRptHeader.gAddItem("50", "Rabattliste");
            oRptHeader.gAddItem("50", "Preiskennzeichen");
            oRptHeader.gAddItem("100", "Preis-/Rabattgruppe", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("100", "Rabatt(%)", PublicEnums.wfEnumAligns.wfAlignLeft, "Discount", 0);
            oRptHeader.gAddItem("100", "Zahlungsmoral", PublicEnums.wfEnumAligns.wfAlignLeft, "PaymentBehavior", 0);
            oRptHeader.gAddItem("150", "IBAN", PublicEnums.wfEnumAligns.wfAlignLeft, "BankIBAN", 0);
            oRptHeader.gAddItem("100", "BIC", PublicEnums.wfEnumAligns.wfAlignLeft, "BankBIC", 0);
            oRptHeader.gAddItem("100", "SEPA-Mandat", PublicEnums.wfEnumAligns.wfAlignLeft, "SEPAMandat", 0);
            oRptHeader.gAddItem("100", "SEPA-Mandat ab", PublicEnums.wfEnumAligns.wfAlignLeft, "SEPADate", 0);
            oRptHeader.gAddItem("80", "ABC-Klasse", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("140", "Rechnungskreis", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            oRptHeader.gAddItem("120", "Anlagedatum", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);

            // Besides adding the attribute columns to the header, this fills the sAttrFields and
            // sAttrTables fields by reference; grsGetRptBody reads them later to add the matching
            // fields and joins.
            ReportingTools.gAddAttributeColumns(oClientInfo, 1000, oRptHeader, true, "tdAddresses.AddressID", ref sAttrFields, ref sAttrTables);

            // Translation runs after the attribute columns are added, so those columns'
            // descriptions are translated as well.
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            string sNetto = Dictionary.gsTranslate(oClientInfo, "Netto");
            string sBrutto = Dictionary.gsTranslate(oClientInfo, "Brutto");

            string sSql;
            StringBuilder sbSql = new StringBuilder();

            // Bank data is read only when at least one of the four bank columns is set to be
            // shown; this flag controls both the selected bank fields and the tdBankData join
            // below.
            bool bAddBankData = mbAddBankData(oClientInfo);

            sbSql.Append("SELECT tdCustomers.CustomerID AS EntityCustomers, CustomerNumber, tdAddresses.Matchcode, tdCustomers.MatchcodeAdd,");
            sbSql.Append("tdAddresses.Name1,tdAddresses.Name2,tdAddresses.Street,tdAddresses.Street2,tdAddresses.Country,tdAddresses.PostalCode,tdAddresses.City,");
            sbSql.Append("CustomerGroup, CurrencyUnit, tdRepresentatives.RepresentativeID as EntityRepresentatives, tdRepresentatives.RepresentativeNumber, VAddress.Matchcode, ConditionDesc,");
            sbSql.Append("PriceListDesc, DiscountListDesc,");
            // Turns PriceType into the translated label: 0 becomes "Netto" and any other value
            // becomes "Brutto". Single quotes are doubled because the text is placed inside an SQL
            // string literal.
            sbSql.Append("case tdCustomers.PriceType when 0 then '");
            sbSql.Append((sNetto ?? "").Replace("'", "''"));
            sbSql.Append("' else '");
            sbSql.Append((sBrutto ?? "").Replace("'", "''"));
            sbSql.Append("' end, COALESCE (pgc.PriceGroupDesc, pgc.PriceGroupName) AS PriceGroupName, Discount, PaymentBehavior");
            // When no bank column is shown, four empty literals take the bank fields' place, so
            // the number and order of result columns stay the same either way.
            if (bAddBankData) sbSql.Append(",bd.BankIBAN,bd.BankBIC,bd.SEPAMandat,bd.SEPADate"); else sbSql.Append(",'','','',''");
            sbSql.Append(",tdCustomers.ABCCategory");
            // A scalar subquery supplies the collective invoice type description; a customer
            // without a matching type gets NULL in that column.
            sbSql.Append(",(SELECT tdCollectiveInvoiceTypes.InvoiceDesc FROM tdCollectiveInvoiceTypes WHERE tdCustomers.CollectiveInvoiceType = tdCollectiveInvoiceTypes.InvoiceName)");
            sbSql.Append(", tdCustomers.CreationDate");
            // Holds whatever goGetRptHeader stored; it stays empty if the header was not built on
            // this instance first.
            sbSql.Append(sAttrFields);
            
            sbSql.Append(" FROM ((((tdCustomers INNER JOIN tdAddresses ON (tdAddresses.AddressID=tdCustomers.AddressID))");
            sbSql.Append(" LEFT JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdCustomers.Representative)");
            sbSql.Append(" LEFT JOIN tdRepresentatives AS Rep2 ON (Rep2.RepresentativeID=tdAddresses.AddrRepresentativeID)");
            sbSql.Append(" LEFT JOIN tdAddresses AS VAddress ON (Rep2.AddressID=VAddress.AddressID))");
            sbSql.Append(" LEFT JOIN tdPriceLists ON (tdPriceLists.PriceListID=tdCustomers.PriceListID))");
            sbSql.Append(" LEFT JOIN tdDiscountLists ON (tdDiscountLists.DiscountListID=tdCustomers.DiscountListID))");
            sbSql.Append(" LEFT JOIN tdPaymentConditions ON (tdPaymentConditions.ConditionID=tdCustomers.PaymentConditions) ");
            // Attribute joins are added after the payment conditions join and before the price
            // group and bank data joins.
            sbSql.Append(sAttrTables);
            sbSql.Append(" LEFT JOIN tdPriceGroupsCustomers pgc ON (pgc.PriceGroupName=tdCustomers.PriceGroup) ");
            if (bAddBankData) sbSql.Append(" LEFT JOIN tdBankData bd ON (bd.CustomerID=tdCustomers.CustomerID) ");
            
            string sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty()) sbSql.Append(" WHERE " + sClause);

            // The sort column comes from the request. Only letters, digits, underscores, dots,
            // whitespace and commas are accepted, so a value like "City DESC" is kept while one
            // containing a quote or semicolon falls back to CustomerNumber.
            string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            if (String.IsNullOrEmpty(sOrder)) sOrder = "CustomerNumber";
            if (!Regex.IsMatch(sOrder, @"^[\w\.\s,]+$")) sOrder = "CustomerNumber";
            sbSql.Append(" ORDER BY " + sOrder);
            // CustomerNumber is added as a second sort key, so rows that share the chosen sort
            // value keep a stable order across pages.
            if (sOrder != "CustomerNumber") sbSql.Append(", CustomerNumber");
            sSql = sbSql.ToString();

            return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sSql);
        }

        /// <summary>
        /// Attribute fields and tables for the SQL, written by goGetRptHeader and read by
        /// grsGetRptBody, so they carry state between the two calls.
        /// </summary>
        private string sAttrFields = "";
        private string sAttrTables = "";

        /// <summary>
        /// Returns true as soon as any one of the IBAN, BIC, SEPA-Mandat or SEPA-Mandat ab columns
        /// is enabled for this report.
        /// </summary>
        private bool mbAddBankData(ClientInfo oClientInfo)
        {
            if (ReportingTools.gbSettingShowCol(oClientInfo, "CustomersList", "IBAN")) return true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, "CustomersList", "BIC")) return true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, "CustomersList", "SEPA-Mandat")) return true;
            else if (ReportingTools.gbSettingShowCol(oClientInfo, "CustomersList", "SEPA-Mandat ab")) return true;
            else return false;
        }

        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount, lPageSize;
            string rsclTable;

            // The count joins tdRepresentatives because the representative number filters in
            // msGetClause refer to it. tdBankData is joined under the same condition as in the
            // body query.
            rsclTable = "(tdCustomers INNER JOIN tdAddresses ON (tdAddresses.AddressID=tdCustomers.AddressID)) LEFT JOIN tdRepresentatives ON (tdRepresentatives.RepresentativeID=tdCustomers.Representative)";
            if (mbAddBankData(oClientInfo)) rsclTable += " LEFT JOIN tdBankData bd ON (bd.CustomerID=tdCustomers.CustomerID)";
            lCount = DataMethods.glGetDBCount(oClientInfo,
                rsclTable,
                msGetClause(oClientInfo, sParams));

            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds the row count up to whole pages. For example, 101 rows with a page size
                // of 50 give 100 / 50 + 1 = 3 pages, and exactly 100 rows give 2.
                return (lCount - 1) / lPageSize + 1;
            }
            else return 0;
        }

        /// <summary>
        /// Combines free filter and attribute clauses, range and ID filters, customer group,
        /// inactive state, collective invoice type, and entity permissions into a single AND-joined
        /// WHERE clause without the WHERE keyword. It returns an empty string when nothing applies.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause, sTreeClause;
            string sValue;

            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause", "");
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""));

            // Each semicolon-separated entry pairs a request parameter name with a condition
            // template in which $1 stands for the parameter's value. Only the number and list
            // filters put $1 inside quotes.
            string sCustomerFilter = "txtCustomerFromExt:CustomerNumber>='$1';" +
              "txtCustomerToExt:CustomerNumber<='$1' ;" +
              "txtRepresentativeFromExt:tdRepresentatives.RepresentativeNumber>='$1';" +
              "txtRepresentativeToExt:tdRepresentatives.RepresentativeNumber<='$1' ;" +
              "txtPriceList:tdCustomers.PriceListID='$1';" +
              "txtDiscountList:tdCustomers.DiscountListID='$1' ;" +
              "txtReminderCondition:tdCustomers.ReminderCondition=$1;" +
              "txtPaymentConditions:tdCustomers.PaymentConditions=$1";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sCustomerFilter, sParams));
            
            sValue = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
            if (sValue.bIsNotNullOrEmpty())
            {
                // subgroups are not included
                if (XmlFunctions.gsGetXMLText(sParams, "chkCustomerSubGroups").bIsNullOrEmpty())
                {
                    sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sValue.gs2Sql());
                }
                else    // subgroups are included
                {
                    // CustomerGroupTree acts as a path prefix: if the selected group's tree is
                    // "001", every group whose tree starts with "001" is included. When the group
                    // has no tree value, the filter falls back to an exact match on the group.
                    sTreeClause = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" +
                        sValue.gs2Sql(), "", Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sTreeClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause,
                        "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sTreeClause + "%").gs2Sql() + ")");
                    else sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sValue.gs2Sql());
                }
            }

            // A value of 0 limits the list to active customers (InActive=0) and 1 to inactive ones
            // (InActive=-1). Any other value adds no filter, so both kinds are listed.
            int nMode = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboInActive"));
            if (nMode == 0) sClause = sClause.gsClauseAnd("tdCustomers.InActive=0");
            else if (nMode == 1) sClause = sClause.gsClauseAnd("tdCustomers.InActive=-1");

            sValue = XmlFunctions.gsGetXMLText(sParams, "cboCollectiveInvoiceType");
            if (sValue.bIsNotNullOrEmpty()) sClause = sClause.gsClauseAnd("tdCustomers.CollectiveInvoiceType=" + sValue.gs2Sql());

            // Permission clauses for customers and addresses are ANDed in last, on top of every
            // user-selected filter.
            string sTempClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            if (sTempClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sTempClause);
            sTempClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");
            if (sTempClause.bIsNotNullOrEmpty()) sClause = DataTools.gsClauseAnd(sClause, sTempClause);
            return sClause;
        }
    }
}
