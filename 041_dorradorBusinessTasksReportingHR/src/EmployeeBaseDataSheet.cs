/*
 * Implements a report that lists employees with their address, agency number, employee number and
 * entry date. The rows can be filtered, sorted and grouped by agency. The parameters arrive as an
 * XML string and are read by key: txtDateFrom, txtDateTo, txtPSAID, txtNameFrom, txtNameTo,
 * cboGroup and cboOrder. grsGetRptBody builds and runs the SQL for one page of rows.
 * glGetRptPageCount counts over the same joins and filters and turns that total into pages using
 * the same reporting page size. gsGetRptInfoString and goGetRptHeader supply the group title and
 * the column headings shown around those rows.
 */
using System;
using System.Collections.Generic;

using System.Runtime.CompilerServices;

//Hinzugefügte Using-Direktiven
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.HRM
{
    public class EmployeeBaseDataSheet : IRptInterface
    {
        /// <summary>
        /// Returns the fixed report title, passed through the dictionary translation for this
        /// client; sParams is not used.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Personalmanagement - Mitarbeiter-Stammdatenblatt");
        }

        /// <summary>
        /// Only the group-title request produces text; every other info-string kind yields an empty
        /// string.
        /// </summary>
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue is read as an agency ID; glCInt turns it into an integer, and that
                // numeric result is what goes into both lookup conditions.
                var sPSAID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
                // Name and number come from two separate lookups of the same agency row.
                var sPSAName = DataMethods.gsGetDBValue(oClientInfo, "PSAName", "tdHRMPersonalServiceAgencies", "PSAID=" + DataTypeFunctions.glCInt(sPSAID), "");
                var sPSANumber = DataMethods.gsGetDBValue(oClientInfo, "PSANumber", "tdHRMPersonalServiceAgencies", "PSAID=" + DataTypeFunctions.glCInt(sPSAID), "");
                // Builds a borderless one-row HTML table with two 200px bold cells, each holding a
                // translated label, a non-breaking space and the looked-up value.
                return "<table style='border:none'><tr><td width=200px style='border:none'><b>" + Dictionary.gsTranslate(oClientInfo, "PSA-Name") + ":&nbsp;" + sPSAName + "</b></td><td width=200px style='border:none'><b>" + Dictionary.gsTranslate(oClientInfo, "PSA-Nummer") + ":&nbsp;" + sPSANumber + "</b></td></TR></table>";
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Headings are added left to right with widths given as strings; the surname column uses
        /// "*" instead of a pixel count, and the German heading texts are translated afterwards by
        /// gbTranslateDescriptions.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            var oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("*", "Nachname", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("120", "Vorname", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("150", "Strasse", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("30", "PLZ", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("120", "Ort", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("90", "PSA-Nummer", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("90", "MA-Nummer", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gAddItem("60", "Eintritt", PublicEnums.wfEnumAligns.wfAlignLeft, "");
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        /// <summary>
        /// Builds and runs the SQL for page lPage of the report rows, with the page size taken from
        /// the reporting page-size setting.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRecordset;
            string sOrder = "";
            var lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
            short nGroupMode, nSortOrder;
            var sEntryDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            var sEntryDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            string sPSAFrom;
            // sPSATo holds txtNameFrom and sPSAName holds txtNameTo; further down they serve as
            // the lower and upper limit on tdAddresses.Name2.
            var sPSATo = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom");
            var sPSAName = XmlFunctions.gsGetXMLText(sParams, "txtNameTo");

            // A to-date without a colon is treated as date only and extended to 23:59:59, so
            // employees who entered on that last day still pass the <= comparison.
            if (sEntryDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sEntryDateTo, ":", true) == 0)
                sEntryDateTo = sEntryDateTo + " 23:59:59";

            sPSAFrom = XmlFunctions.gsGetXMLText(sParams, "txtPSAID");

            // cboGroup and cboOrder must hold numeric text, because Convert.ToInt16 throws
            // FormatException on text that is not a number.
            nGroupMode = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboGroup", ""));
            nSortOrder = System.Convert.ToInt16(XmlFunctions.gsGetXMLText(sParams, "cboOrder", ""));

            // A filter whose parameter is empty adds nothing, and each filled one is appended with
            // AND. Dates pass through gsDateTime2Sql, names through gsStr2Sql, and the agency ID
            // through glCInt. Any group mode above 0 also selects tdEmployees.PSAID as
            // RptGroupPlanning.
            var sSql = "SELECT " + BasicFunctions.IIf(nGroupMode > 0, " tdEmployees.PSAID as RptGroupPlanning, ", "") +
                " tdHRMPersonalServiceAgencies.PSAName as HiddenPSAName, " +
                " tdHRMPersonalServiceAgencies.PSANumber as HiddenPSANumber, " +
                " tdAddresses.Name2," +
                "tdAddresses.Name1, " +
                " tdAddresses.Street, " +
                " tdAddresses.PostalCode, " +
                " tdAddresses.City, " +
                " tdHRMPersonalServiceAgencies.PSAID AS ENTITYPersonalServiceAgencies, " +
                " tdHRMPersonalServiceAgencies.PSANumber, " +
                " tdEmployees.EmployeeID AS ENTITYHRMEmployees, " +
                " tdEmployees.EmployeeNumber, " +
                " tdEmployees.EntryDate " +
                " FROM tdEmployees,tdAddresses,tdHRMPersonalServiceAgencies " +
                " WHERE " +
                " tdEmployees.AddressID=tdAddresses.AddressID " +
                " AND tdHRMPersonalServiceAgencies.PSAID=tdEmployees.PSAID " +
                BasicFunctions.IIf(sEntryDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + DataTools.gsDateTime2Sql(sEntryDateFrom), "") +
                BasicFunctions.IIf(sEntryDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + DataTools.gsDateTime2Sql(sEntryDateTo), "") +
                BasicFunctions.IIf(sPSAFrom.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + DataTypeFunctions.glCInt(sPSAFrom), "") +
                BasicFunctions.IIf(sPSATo.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(sPSATo), "") +
                BasicFunctions.IIf(sPSAName.bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(sPSAName), "");

            // Only mode 1 appends a GROUP BY; mode 0 and any other value append nothing here.
            switch (nGroupMode)
            {
                case 0:
                    {
                        break;
                    }
                case 1:
                    {
                        sSql += " Group BY " +
                            " tdEmployees.PSAID, " +
                            " tdHRMPersonalServiceAgencies.PSAID, " +
                            " tdHRMPersonalServiceAgencies.PSAName, tdHRMPersonalServiceAgencies.PSANumber, " +
                            " tdAddresses.Name2," +
                            "tdAddresses.Name1, " +
                            " tdAddresses.PostalCode, " +
                            " tdAddresses.City, " +
                            " tdAddresses.Street, " +
                            " tdAddresses.Street2, " +
                            " tdEmployees.EmployeeNumber, " +
                            " tdEmployees.EmployeeID, " +
                            " tdEmployees.EntryDate ";
                        break;
                    }
            }
            // Sort mode 1 orders by agency name and mode 2 by agency number, each followed by
            // Name2 and Name1. Mode 3 and any other value, 0 included, order by Name2 then Name1,
            // so the ORDER BY is never empty.
            switch (nSortOrder)
            {
                case 1:
                    {
                        sOrder = "tdHRMPersonalServiceAgencies.PSAName,tdAddresses.Name2,tdAddresses.Name1";
                        break;
                    }
                case 2:
                    {
                        sOrder = "tdHRMPersonalServiceAgencies.PSANumber,tdAddresses.Name2,tdAddresses.Name1";
                        break;
                    }
                case 3:
                default:
                    {
                        sOrder = "tdAddresses.Name2,tdAddresses.Name1";
                        break;
                    }
            }
            sSql += " ORDER BY " + sOrder;
            // Fetches only the requested page of the full query, lPageSize rows at most.
            oRecordset = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSql);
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
        /// Counts the rows the body query would list and converts the total into a number of pages.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize, lRecCount;
            var sEntryDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            // Applies the same to-date extension as grsGetRptBody, so the count and the body share
            // the same upper bound.
            if (sEntryDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sEntryDateTo, ":", true) == 0)
                sEntryDateTo = sEntryDateTo + " 23:59:59";
            // The joins and filters here repeat those of grsGetRptBody one by one, reading the
            // parameters straight from sParams. A filter changed in only one place makes the page
            // count stop matching the listed rows.
            var sSql = "SELECT COUNT(*) FROM tdEmployees,tdAddresses,tdHRMPersonalServiceAgencies " +
                " WHERE " +
                " tdEmployees.AddressID=tdAddresses.AddressID " +
                " AND tdHRMPersonalServiceAgencies.PSAID=tdEmployees.PSAID " + BasicFunctions.IIf(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom").bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + DataTools.gsDateTime2Sql(XmlFunctions.gsGetXMLText(sParams, "txtDateFrom")), "") +
                            BasicFunctions.IIf(sEntryDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + DataTools.gsDateTime2Sql(sEntryDateTo), "") +
                            BasicFunctions.IIf(XmlFunctions.gsGetXMLText(sParams, "txtPSAID").bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtPSAID")), "") +
                            BasicFunctions.IIf(XmlFunctions.gsGetXMLText(sParams, "txtNameFrom").bIsNotNullOrEmpty(), " AND tdAddresses.Name2 >=" + DataTools.gsStr2Sql(XmlFunctions.gsGetXMLText(sParams, "txtNameFrom")), "") +
                            BasicFunctions.IIf(XmlFunctions.gsGetXMLText(sParams, "txtNameTo").bIsNotNullOrEmpty(), " AND tdAddresses.Name2 <=" + DataTools.gsStr2Sql(XmlFunctions.gsGetXMLText(sParams, "txtNameTo")), "");
            var oRecordset = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            // The single COUNT(*) result is read as an integer from the first column of the first
            // row.
            lRecCount = oRecordset[0].lValue;
            if (lRecCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
                // This is ceiling division: 45 rows at 20 per page give (45 - 1) / 20 + 1 = 3
                // pages, and 40 rows give 39 / 20 + 1 = 2. When there are no rows the method
                // returns 0.
                return (lRecCount - 1) / lPageSize + 1;
            }
            else
            {
                return 0;
            }
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            return "";
        }
    }
}
