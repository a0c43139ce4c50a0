/*
 * Lists the visit contacts for each address together with the next planned visit date and the
 * number of days that visit is overdue. The list can be filtered by the date of the last visit, by
 * the next visit date and by representative. The body query and the page count use the same base
 * joins, the same WHERE clause from msGetClause and nearly the same GROUP BY. The body also joins
 * the representative's address to show its matchcode. The class keeps no state: each method reads
 * what it needs directly from the sParams XML. The page count loads the whole grouped result and
 * uses its RecordCount, so it only matches the body if the grouping stays the same in both.
 */
using global::System;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class SalesOverdueList : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams)
        {
            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Fälligkeitsliste");
        }

        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams)
        {
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader clsRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
            clsRptHeader.gAddItem("50", "Adressnummer", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("150", "Adresse", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("100", "Strasse", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("50", "PLZ", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("100", "Ort", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("150", "Beschreibung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("100", "Vertreter", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("100", "Tour", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("70", "Besuchsintervall", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("70", "letzter Besuch", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("85", "Nächster Besuch", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gAddItem("85", "Überfällige Tage", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            clsRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return clsRptHeader;
        }

        dorrador.Sys.Data.Recordset dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          int lPage)
        {
            // The CASE gives the empty branch when NextVisitDate is still in the future, because
            // the difference is negative. Otherwise it returns the number of days since
            // NextVisitDate. For example, a next visit three days ago gives 3, and a visit due
            // tomorrow gives -1, which takes the empty branch.
            string sFields = " SC.ContactID AS EntityVisits, A.AddressNumber, A.Matchcode, A.Street, "
                + " A.PostalCode, A.City, SC.ContactDesc,"
                + " ra.Matchcode, "
                + " T.TourDesc, VI.IntervalDesc, SC.ContactDate,"
                + " V.NextVisitDate,"
                + " CASE "
                + " WHEN DATEDIFF(DAY, V.NextVisitDate,GETDATE()) < 0 THEN '' "
                + "  ELSE DATEDIFF(DAY, V.NextVisitDate,GETDATE()) END ";
            // These are nested joins. Each trailing ON closes the innermost join that is still
            // open. First SC, A and SCT are inner-joined to each other, and then that group is
            // joined to V. The visit interval and visit group are inner-joined to each other and
            // then left-joined to the address. The tour is reached only through tdSalesOrders, so
            // an address with several orders produces several joined rows.
            string sTables = " tdVisits V "
                + " INNER Join tdSalesContacts SC  "
                + " INNER Join tdAddresses A ON SC.AddressID = A.AddressID  "
                + " INNER Join tdSalesContactTypes SCT ON SC.ContactType = SCT.TypeID ON V.SalesContactID = SC.ContactID "
                + " LEFT OUTER JOIN tdVisitsInterval VI "
                + " INNER Join tdVisitGroups VG ON VI.VisitIntervalID = VG.VisitIntervalID ON A.VisitGroupID = VG.VisitGroupID  "
                + " LEFT OUTER JOIN tdTours T  "
                + " INNER Join tdSalesOrders SO ON T.TourID = SO.TourID ON A.AddressID = SO.AddressID "
                + " LEFT JOIN tdRepresentatives r ON sc.RepresentativeID = r.RepresentativeID "
                + "LEFT JOIN tdAddresses ra ON r.AddressID=ra.AddressID ";
            // GROUP BY lists every selected column that is not aggregated. It merges the duplicate
            // rows that come from the sales-order join. Addresses whose orders point to different
            // tours still produce one row per tour.
            string sGroups = " SC.ContactID, A.AddressNumber,A.Matchcode, A.Street, "
                + "A.PostalCode, A.City,ra.Matchcode, "
                + "SC.ContactDesc, T.TourDesc, VI.IntervalDesc, SC.ContactDate, V.NextVisitDate";
            string sClause = this.msGetClause(oClientInfo, sParams);
            string gsGetXmlText = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // The sort text from the parameters is used only if it contains nothing but word
            // characters, dots, whitespace, commas and square brackets. Anything else is replaced
            // with an empty string, so no ordering is requested.
            if (!System.Text.RegularExpressions.Regex.IsMatch(gsGetXmlText ?? "", @"^[\w\.\s,\[\]]*$")) gsGetXmlText = "";
            // The page size is read from the settings on every call, because this class stores
            // nothing between calls.
            return dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting), sFields, sTables, sClause, sGroups, gsGetXmlText, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          ref string sRepeatParam)
        {
            return null;
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// The page count must be computed with the same WHERE clause and nearly the same grouping
        /// as the body. Otherwise the number of pages would not match the rows that grsGetRptBody
        /// returns.
        /// </summary>
        int dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams,
          ref string sInfoText)
        {
            int pageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // Only the contact ID is selected, because only the number of grouped rows is needed
            // here.
            string sFields = "SC.ContactID";
            // These are the same nested joins as in the body, but without the representative and
            // representative-address joins, which are left joins used only to show ra.Matchcode.
            string sTables = " tdVisits V "
                + " INNER Join tdSalesContacts SC  "
                + " INNER Join tdAddresses A ON SC.AddressID = A.AddressID  "
                + " INNER Join tdSalesContactTypes SCT ON SC.ContactType = SCT.TypeID ON V.SalesContactID = SC.ContactID "
                + " LEFT OUTER JOIN tdVisitsInterval VI "
                + " INNER Join tdVisitGroups VG ON VI.VisitIntervalID = VG.VisitIntervalID ON A.VisitGroupID = VG.VisitGroupID  "
                + " LEFT OUTER JOIN tdTours T  "
                + " INNER Join tdSalesOrders SO ON T.TourID = SO.TourID ON A.AddressID = SO.AddressID";
            string sClause = this.msGetClause(oClientInfo, sParams);
            string sGroup = " SC.ContactID, A.AddressNumber, A.Matchcode, A.Street, A.PostalCode, A.City, "
                + "SC.ContactDesc, T.TourDesc, VI.IntervalDesc, SC.ContactDate, V.NextVisitDate ";
            // The full grouped recordset is fetched and its RecordCount is used as the row count.
            // A plain count query would count the rows before grouping, which is a different
            // number.
            int lCount = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, sGroup, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData).RecordCount;
            if (lCount > 0)
                return checked((lCount - 1) / pageSize + 1);
            return 0;
        }

        /// <summary>
        /// Builds the WHERE clause from four optional date bounds and an optional representative,
        /// then adds the fixed visit conditions. Both date ranges are inclusive at each end.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sLastDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtLastDateFrom");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sLastDateFrom))
            {
                DateTime dtCDate = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sLastDateFrom);
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "SC.ContactDate>=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtCDate));
            }
            string sLastDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtLastDateTo");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sLastDateTo))
            {
                DateTime dtCDate = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sLastDateTo);
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "SC.ContactDate<=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtCDate));
            }
            string sNextDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtNextDateFrom");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sNextDateFrom))
            {
                DateTime dtCDate = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sNextDateFrom);
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "V.NextVisitDate>=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtCDate));
            }
            string sNextDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtNextDateTo");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sNextDateTo))
            {
                DateTime dtCDate = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sNextDateTo);
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "V.NextVisitDate<=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtCDate));
            }
            // A representative ID of 0 means no filter on the representative.
            int lRepresentativeID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID"));
            if (lRepresentativeID != 0)
                sClause = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause, "SC.RepresentativeID = " + lRepresentativeID.ToString());

            // These conditions are always added. Only contact types with IsVisit = -1 are kept,
            // along with addresses whose visit group has a nonzero interval. That condition also
            // removes addresses left without a group by the outer join, because NULL <> 0 is not
            // true. "AND" is added only when the clause already has content.
            if (sClause.bIsNotNullOrEmpty())
                sClause += " AND SCT.IsVisit=-1 AND (VG.VisitIntervalID <> 0) ";
            else
                sClause += " SCT.IsVisit=-1 AND (VG.VisitIntervalID <> 0) ";

            // Keeps only the latest visit contact for each address. A row is dropped if the same
            // address has a visit contact with a later ContactDate. For example, with visits on
            // day 1 and day 5, only the day-5 row is kept. Two contacts on the same latest date
            // both stay.
            sClause = sClause.gsClauseAnd(" NOT EXISTS( " +
                " SELECT V2.SalesContactID FROM " +
                " tdVisits V2 " +
                " INNER JOIN tdSalesContacts sc2 ON V2.SalesContactID=sc2.ContactID " +
                " WHERE sc2.AddressID=sc.AddressID AND sc2.ContactDate>sc.ContactDate)");
            return sClause;
        }
    }
}
