/*
 * Implements a report that lists employees who have a batch number, with agency, employment
 * sub-office, entry and exit dates and a translated status. The rows can optionally be grouped by
 * batch number. msGetTables builds the joined tables, and msGetClause builds the filter from the
 * XML parameters and the entity permissions. grsGetRptBody passes both to a paged query, and
 * glGetRptPageCount passes the same two to a count, so the body and the page count cover the same
 * rows. In group mode each row carries the batch number ID under RptGroupValue, the key from which
 * gsGetRptInfoString reads the ID for its group title.
 */
using System;
using System.Collections.Generic;

using System.Runtime.CompilerServices;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.HRM
{
    public class EmployeeBatchNumbers : IRptInterface
    {
        /// <summary>
        /// Returns the fixed report title, translated for this client; sParams is not used.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Personalmanagement - Mitarbeiter in Verträgen");
        }

        /// <summary>
        /// For the group title, the batch number and its description are looked up by the integer
        /// ID in RptGroupValue and joined as "number, description". Any other info-string kind
        /// returns an empty string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                var sBatchNumberID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
                var sBatchNumberDesc = DataMethods.gsGetDBValue(oClientInfo, "BatchNumberDesc", "tdHRMBatchNumbers", "BatchNumberID=" + DataTypeFunctions.glCInt(sBatchNumberID), "");
                var sBatchNumber = DataMethods.gsGetDBValue(oClientInfo, "BatchNumber", "tdHRMBatchNumbers", "BatchNumberID=" + DataTypeFunctions.glCInt(sBatchNumberID), "");
                return sBatchNumber + ", " + sBatchNumberDesc;
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Nine left-aligned headings are added in display order; the surname column uses "*" as
        /// its width, and all texts are translated afterwards.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            var oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("90", "Vertrag", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("90", "MA-Nummer", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("*", "Nachname", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("120", "Vorname", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("90", "PSA-Nummer", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("120", "Arbeitsamt", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("60", "Eintritt", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("60", "Austritt", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("80", "Status", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        /// <summary>
        /// Builds the column list, grouping column and order, then fetches page lPage through the
        /// paged query helper.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRecordset;
            var sOrder = "";
            var lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
            short nGroupMode, nSortOrder;
            // sSql holds only the select list; tables, where-clause, group-by and order reach
            // grsGetDBRecordsetPage as separate arguments. The CASE column always labels
            // EmployeeState 0, 1 and 2. States 3, 4 and 5 get their label only while ExitDate is
            // on or after the client's booking date. Any other case, including those states with
            // an earlier exit date, yields an empty string. Each label is translated first and
            // then quoted as an SQL literal by gs2Sql.
            var sSql = " tdHRMBatchNumbers.BatchNumberID AS ENTITYHRMBatchNumbers, " +
                " tdHRMBatchNumbers.BatchNumber, " +
                " tdEmployees.EmployeeID AS ENTITYHRMEmployees, " +
                " tdEmployees.EmployeeNumber, " +
                " tdHRMPersonalServiceAgencies.PSAName as HiddenPSAName, " +
                " tdHRMPersonalServiceAgencies.PSANumber as HiddenPSANumber, " +
                " tdAddresses.Name2," +
                "tdAddresses.Name1, " +
                " tdHRMPersonalServiceAgencies.PSAID AS ENTITYPersonalServiceAgencies, " +
                " tdHRMPersonalServiceAgencies.PSANumber, " +
                " tdEmployees.EmploymentSubOfficeID AS ENTITYEmploymentSubOffices, " +
                " tdEmploymentSubOffices.EmploymentSubOfficeDesc, " +
                " tdEmployees.EntryDate, " +
                " tdEmployees.ExitDate, " +
                " CASE " +
                "    WHEN tdEmployees.EmployeeState=0 " +
                " THEN " + Dictionary.gsTranslate(oClientInfo, "nicht vergeben").gs2Sql() + 
                "    WHEN tdEmployees.EmployeeState=1 THEN " + Dictionary.gsTranslate(oClientInfo, "aktiv").gs2Sql() +
                "    WHEN tdEmployees.EmployeeState=2 THEN " + Dictionary.gsTranslate(oClientInfo, "Bewerber").gs2Sql() +
                "    WHEN tdEmployees.EmployeeState=3 AND ExitDate>=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) + " THEN " + Dictionary.gsTranslate(oClientInfo, "Vermittelt").gs2Sql() +
                "    WHEN tdEmployees.EmployeeState=4 AND ExitDate>=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) + " THEN " + Dictionary.gsTranslate(oClientInfo, "ausgeschieden").gs2Sql() +
                "    WHEN tdEmployees.EmployeeState=5 AND ExitDate>=" + DataTools.gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) + " THEN " + Dictionary.gsTranslate(oClientInfo, "gekündigt").gs2Sql() +
                "    ELSE '' END ";

            // Both combo values must be numeric text, since Convert.ToInt16 throws FormatException
            // otherwise.
            nGroupMode = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup", ""));
            nSortOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));
            // No GROUP BY is built, so sGroupBy is passed on empty.
            var sGroupBy = "";

            switch (nGroupMode)
            {
                case 0:
                    {
                        break;
                    }
                case 1:
                    {
                        // Mode 1 appends the batch number ID as RptGroupValue; mode 0 and any
                        // other value add no grouping column.
                        sSql += ",tdEmployees.BatchNumberID as RptGroupValue";
                        break;
                    }
            }
            // Sort mode 1 orders by batch number, then Name2 and Name1, and mode 2 by Name2 and
            // Name1 alone. Any other value leaves sOrder empty, and it is passed on that way.
            switch (nSortOrder)
            {
                case 1:
                    {
                        sOrder = "tdHRMBatchNumbers.BatchNumber,tdAddresses.Name2,tdAddresses.Name1";
                        break;
                    }
                case 2:
                    {
                        sOrder = "tdAddresses.Name2,tdAddresses.Name1";
                        break;
                    }
            }
            // msGetTables and msGetClause are called here and again in glGetRptPageCount, so both
            // calls use the same joins and filter.
            oRecordset = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage,
                lPageSize, sSql, msGetTables(oClientInfo,sParams), msGetClause(oClientInfo,sParams), sGroupBy, 
                sOrder);
            return oRecordset;
        }

        /// <summary>
        /// No report footer is built; null is returned for any input.
        /// </summary>
        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// No group footer either; null is returned for every group value.
        /// </summary>
        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts rows over the same tables and clause as the body, then divides by the page size
        /// with rounding up. For example, 21 rows at 20 per page give (21 - 1) / 20 + 1 = 2 pages,
        /// and zero rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize, lRecCount;

            lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
            lRecCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo,sParams));
            if (lRecCount > 0)
            {
                return (lRecCount - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Starts from BatchNumberID&gt;0, so only employees with a batch number are listed. Each
        /// filled parameter then adds one condition through gsClauseAnd. IDs and the state pass
        /// through glCInt, dates through gsDate2Sql, and names through gsStr2Sql.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            var sRetVal = "tdEmployees.BatchNumberID>0";
            var sParam = XmlFunctions.gsGetXMLText(sParams, "txtPSAID");
            if (sParam.bIsNotNullOrEmpty())
                sRetVal = DataTools.gsClauseAnd(sRetVal, "tdEmployees.PSAID=" + DataTypeFunctions.glCInt(sParam));
            sParam = XmlFunctions.gsGetXMLText(sParams, "txtBatchNumberID");
            if (sParam.bIsNotNullOrEmpty())
                sRetVal = DataTools.gsClauseAnd(sRetVal, "tdEmployees.BatchNumberID=" + DataTypeFunctions.glCInt(sParam));
            sParam = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            if (sParam.bIsNotNullOrEmpty())
                sRetVal = DataTools.gsClauseAnd(sRetVal, "tdEmployees.EntryDate>=" + DataTools.gsDate2Sql(sParam));
            sParam = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            if (sParam.bIsNotNullOrEmpty())
                sRetVal = DataTools.gsClauseAnd(sRetVal, "tdEmployees.EntryDate<=" + DataTools.gsDate2Sql(sParam));
            // Name2 is bounded from below and from above, both limits inclusive.
            sParam = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom");
            if (sParam.bIsNotNullOrEmpty()) 
                sRetVal = DataTools.gsClauseAnd(sRetVal, "tdAddresses.Name2>=" + DataTools.gsStr2Sql(sParam));
            sParam = XmlFunctions.gsGetXMLText(sParams, "txtNameTo");
            if (sParam.bIsNotNullOrEmpty())
                sRetVal = DataTools.gsClauseAnd(sRetVal, "tdAddresses.Name2<=" + DataTools.gsStr2Sql(sParam));
            sParam = XmlFunctions.gsGetXMLText(sParams, "cboEmployeeState");
            if (sParam.bIsNotNullOrEmpty()) 
            {
                // A state of "-1" applies no state filter; any other value restricts the list to
                // that EmployeeState.
                if (sParam != "-1")
                    sRetVal = DataTools.gsClauseAnd(sRetVal, "tdEmployees.EmployeeState=" + DataTypeFunctions.glCInt(sParam));
            }
            // The permission clause for the Employees entity is added with AND unless it is empty
            // or "-1".
            sParam = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Employees");
            if (sParam.bIsNotNullOrEmpty())
            {
                if (sParam != "-1")
                    sRetVal = DataTools.gsClauseAnd(sRetVal, sParam);
            }
            return sRetVal;
        }

        /// <summary>
        /// Every join is a LEFT JOIN from tdEmployees, so the join keeps an employee row even when
        /// its agency, batch number, address or sub-office has no match, and those columns come
        /// back null. Neither parameter changes the result.
        /// </summary>
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            var sRetVal = "tdEmployees LEFT JOIN tdHRMPersonalServiceAgencies ON tdEmployees.PSAID=tdHRMPersonalServiceAgencies.PSAID LEFT JOIN tdHRMBatchNumbers ON tdEmployees.BatchNumberID=tdHRMBatchNumbers.BatchNumberID " 
                + "LEFT JOIN tdAddresses ON tdEmployees.AddressID=tdAddresses.AddressID "
                + "LEFT JOIN tdEmploymentSubOffices ON tdEmployees.EmploymentSubOfficeID=tdEmploymentSubOffices.EmploymentSubOfficeID ";
            return sRetVal;
        }
    }
}
