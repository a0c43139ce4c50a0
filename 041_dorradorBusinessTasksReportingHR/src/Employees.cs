/*
 * Produces a paged employee list with address, entry and exit dates and remaining vacation days,
 * optionally grouped by employee group. msGetClause builds one WHERE clause from the XML
 * parameters and the entity permission clause. grsGetRptBody and glGetRptPageCount both use that
 * clause with the same FROM list, so the page count and the pages cover the same rows.
 * grsGetRptBody fetches one page and then fills three vacation columns per row from
 * tdEmployeeVacations. When grouping is on, gsGetRptInfoString turns the group value into the
 * group's description.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.HRM
{
    public class Employees : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Personalmanagement - Mitarbeiter");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            if (nInfoString == dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // The group value is an employee group name. It goes through gsStr2Sql, and the
                // matching EmployeeGroupDesc is shown, even when the group value is empty.
                string sGroup = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue");
                string sEmployeeGroupName = DataMethods.gsGetDBValue(oClientInfo, "EmployeeGroupDesc", "tdEmployeeGroups", "EmployeeGroupName=" + sGroup.gsStr2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                return "<table style='border:none'><tr><td width=200px style='border:none'>" +
                                "<b>" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "MA-Gruppe") + ":&nbsp;" + sEmployeeGroupName + "</b></td></TR></table>";
            }
            return "";
        }

        /// <summary>
        /// The eleven headings follow the selected columns from EmployeeNumber through the three
        /// vacation columns. Nachname and Vorname sit over Name1 and Name2, Strasse has width "*"
        /// instead of a number, and the vacation headings are right-aligned.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("90", "MA-Nummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("200", "Nachname", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("200", "Vorname", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("*", "Strasse", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("60", "PLZ", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("200", "Ort", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("100", "Eintritt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("100", "Austritt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.LEFT);
            oRptHeader.gAddItem("100", "Resturlaubvorjahre", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRptHeader.gAddItem("100", "Resturlaub lfd. Jahr", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRptHeader.gAddItem("100", "Resturlaub gesamt", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.RIGHT);
            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        /// <summary>
        /// Selects one page of employees. For each row it then reads the remaining vacation days of
        /// the previous and the current calendar year and writes them as formatted text into the
        /// three NULL placeholder columns.
        /// </summary>
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRs;
            string sSql;
            string sOrder = "";
            int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            int lGroup;
            int lOrder;
            // The years come from the server clock, not from the client's booking date, so the
            // report refers to the calendar year at run time.
            int currentYear = DateTime.Now.Year;
            int previousYear = currentYear - 1;

            lGroup = XmlFunctions.gsGetXMLText(sParams, "cboGroup").glCInt();
            lOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder").glCInt();

            // Everything after WHERE comes from msGetClause, which always starts with the
            // employee-to-address condition. That condition also performs the join of tdAddresses
            // listed with a comma in FROM.
            sSql = "SELECT " + BasicFunctions.IIf(lGroup > 0, " tdEmployees.EmployeeGroup as RptGroupPlanning, ", "") +
                   " tdHRMPersonalServiceAgencies.PSAName as HiddenPSAName, " +
                   " tdHRMPersonalServiceAgencies.PSANumber as HiddenPSANumber, " +
                   " tdEmployees.EmployeeID AS ENTITYHRMEmployees, tdEmployees.EmployeeNumber, " +
                   " tdAddresses.Name1,tdAddresses.Name2, tdAddresses.Street, tdAddresses.PostalCode, " +
                   " tdAddresses.City, tdEmployees.EntryDate, tdEmployees.ExitDate " +
                    // Zielfelder für Urlaubsdaten
                   ",NULL AS RemainingVacationDaysPrev, NULL AS RemainingVacationDaysCurrent, NULL AS RemainingVacationDaysTotal " +
                   " FROM tdAddresses,tdEmployees left join tdHRMPersonalServiceAgencies ON tdEmployees.PSAID=tdHRMPersonalServiceAgencies.PSAID  " +
                   " WHERE " + msGetClause(oClientInfo, sParams);


            // Only lGroup 1 adds a GROUP BY; other values above 0 select RptGroupPlanning without
            // grouping.
            switch (lGroup)
            {
                case 1:
                    sSql += " Group BY tdEmployees.EmployeeGroup, " +
                     " tdHRMPersonalServiceAgencies.PSAID, tdHRMPersonalServiceAgencies.PSAName, tdHRMPersonalServiceAgencies.PSANumber, tdAddresses.Name2,tdAddresses.Name1, " +
                     " tdAddresses.PostalCode, tdAddresses.City, tdAddresses.Street, tdAddresses.Street2, " +
                     " tdEmployees.EmployeeNumber, tdEmployees.EmployeeID, tdEmployees.EntryDate, " +
                     " tdEmployees.ExitDate ";
                    break;
                default:
                    break;
            }

            // Any lOrder other than 2 sorts by Name1 then Name2, so an ORDER BY is always
            // appended.
            switch (lOrder)
            {
                case 1:
                    sOrder = "tdAddresses.Name1,tdAddresses.Name2";
                    break;
                case 2:
                    sOrder = "tdemployees.EmployeeNumber";
                    break;
                default:
                    sOrder = "tdAddresses.Name1,tdAddresses.Name2";
                    break;
            }
            sSql += " ORDER BY " + sOrder;
            oRs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize.glCInt(), sSql);
            
            // Für jeden Datensatz die Urlaubsdaten für current + previous Year füllen
            while (!oRs.EOF)
            {
                // The id is read by column name, so the extra RptGroupPlanning column in grouped
                // mode does not shift it.
                int employeeId = oRs["ENTITYHRMEmployees"].lValue;

                // One parameter object serves both lookups: CalendarYear is set to the previous
                // year first, then to the current year.
                QueryParams qParams = new QueryParams("EmployeeID", employeeId);
                qParams.AddParamInt("CalendarYear", previousYear);
                decimal prevVacation = DataMethods.gcGetDBValuePQ(oClientInfo, "RemainingVacationDays", "tdEmployeeVacations", "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qParams);
                qParams.AddParamInt("CalendarYear", currentYear);
                decimal currentVacation = DataMethods.gcGetDBValuePQ(oClientInfo, "RemainingVacationDays", "tdEmployeeVacations", "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qParams);

                // das Feld füllen
                oRs["RemainingVacationDaysPrev"].Value = DataTypeFunctions.gsFormatNumber(prevVacation, 1);
                // The current-year column is the difference of the two values. With 3.5 days left
                // from last year and 28 in the current year, the three columns get 3.5, 24.5 and
                // 28 before formatting.
                oRs["RemainingVacationDaysCurrent"].Value = DataTypeFunctions.gsFormatNumber(currentVacation - prevVacation, 1);
                oRs["RemainingVacationDaysTotal"].Value = DataTypeFunctions.gsFormatNumber(currentVacation, 1);
                oRs.MoveNext();
            }

            return oRs;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            //Zwingend vorhandene Methode, die hier nix tun muss
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Counts the same FROM list and clause as the body. The count becomes pages with the
        /// reporting page size, rounded up as (count - 1) / size + 1, and no rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            int lPageSize;
            string sSql = "SELECT COUNT(*) FROM tdAddresses,tdEmployees left join tdHRMPersonalServiceAgencies ON tdEmployees.PSAID=tdHRMPersonalServiceAgencies.PSAID  " +
                "WHERE " + msGetClause(oClientInfo, sParams);
            Recordset oRs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            lCount = oRs.get_Fields(0).lValue;

            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return ((lCount - 1) / lPageSize) + 1;
            }
            else
                return 0;
        }
        //----------------------------------------------------------------------------------------
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sAgency;
            string sDateFrom;
            string sDateTo;

            // When the permission clause for the Employees entity is non-empty, it is added below
            // unchanged after an AND.
            string sAgencyFilter = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Employees");

            sDateFrom = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            sDateTo = XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            string sNameFrom = XmlFunctions.gsGetXMLText(sParams, "txtNameFrom");
            string sNameTo = XmlFunctions.gsGetXMLText(sParams, "txtNameTo");
            string sEmployeeGroup = XmlFunctions.gsGetXMLText(sParams, "txtEmployeeGroup").gsCStr();
            // cboExitDate 2 keeps only employees without an ExitDate and 1 only those with one;
            // any other value applies no exit-date filter.
            short lExitDateOption = (short)XmlFunctions.gsGetXMLText(sParams, "cboExitDate").glCInt();
            string sPostalCodeFrom = XmlFunctions.gsGetXMLText(sParams, "txtPostalCodeFrom").gsCStr();
            string sPostalCodeTo = XmlFunctions.gsGetXMLText(sParams, "txtPostalCodeTo").gsCStr();
            string sCityFrom = XmlFunctions.gsGetXMLText(sParams, "txtCityFrom").gsCStr();
            string sCityTo = XmlFunctions.gsGetXMLText(sParams, "txtCityTo").gsCStr();

            // A "to" date without a time becomes 23:59:59 of that day, so entries made during that
            // day still pass.
            if (sDateTo.bIsNotNullOrEmpty() && StringFunctions.InStr(1, sDateTo, ":") == 0)
                sDateTo += " 23:59:59";

            sAgency = XmlFunctions.gsGetXMLText(sParams, "txtPSAID");

            // The base condition links each employee to its address. Each optional filter below is
            // appended with " AND " only when its input is non-empty, so missing inputs just drop
            // out. The from and to bounds are inclusive, and the date range applies to EntryDate.
            sClause = "tdEmployees.AddressID=tdAddresses.AddressID";
            sClause += BasicFunctions.IIf(sDateFrom.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate >=" + sDateFrom.gsDateTime2Sql(), "") +
                      BasicFunctions.IIf(sDateTo.bIsNotNullOrEmpty(), " AND tdEmployees.EntryDate <=" + sDateTo.gsDateTime2Sql(), "") +
                      BasicFunctions.IIf(sAgency.bIsNotNullOrEmpty(), " AND tdEmployees.PSAID =" + sAgency.glCInt().ToString(), "") +
                      BasicFunctions.IIf(sNameFrom.bIsNotNullOrEmpty(), " AND tdAddresses.Name1 >=" + sNameFrom.gsStr2Sql(), "") +
                      BasicFunctions.IIf(sNameTo.bIsNotNullOrEmpty(), " AND tdAddresses.Name1 <=" + sNameTo.gsStr2Sql(), "") +
                      BasicFunctions.IIf(sPostalCodeFrom.bIsNotNullOrEmpty(), " AND tdAddresses.PostalCode >=" + sPostalCodeFrom.gsStr2Sql(), "") +
                      BasicFunctions.IIf(sPostalCodeTo.bIsNotNullOrEmpty(), " AND tdAddresses.PostalCode <=" + sPostalCodeTo.gsStr2Sql(), "") +
                      BasicFunctions.IIf(sCityFrom.bIsNotNullOrEmpty(), " AND tdAddresses.City >=" + sCityFrom.gsStr2Sql(), "") +
                      BasicFunctions.IIf(sCityTo.bIsNotNullOrEmpty(), " AND tdAddresses.City <=" + sCityTo.gsStr2Sql(), "") +
                      BasicFunctions.IIf(sAgencyFilter.bIsNotNullOrEmpty(), " AND " + sAgencyFilter, "") +
                      BasicFunctions.IIf(sEmployeeGroup.bIsNotNullOrEmpty(), " AND tdEmployees.EmployeeGroup=" + sEmployeeGroup.gsStr2Sql(), "") +
                      BasicFunctions.IIf(lExitDateOption == 2, " AND ExitDate IS NULL ", "") +
                      BasicFunctions.IIf(lExitDateOption == 1, " AND ExitDate IS NOT NULL ", "");

            // Unless chkInActive is set, disabled employees and inactive addresses are left out;
            // ISNULL makes a NULL IsDisabled count as not disabled.
            bool bInActive = XmlFunctions.gsGetXMLText(sParams, "chkInActive").gbCBool();
            if (bInActive == false)
            {
                sClause += " AND ISNULL(tdEmployees.IsDisabled,0)=0 AND tdAddresses.InActive=0";
            }

            return sClause;
        }
    }
}
