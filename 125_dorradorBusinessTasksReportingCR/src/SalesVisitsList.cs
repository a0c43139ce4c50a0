/*
 * Lists the sales contacts whose contact type is flagged as a visit. Each row shows date,
 * description, topic, text, type, representative, result, the contact's address, the contact
 * person and any configured address attribute columns. goGetRptHeader fills the two attribute
 * fields with extra select fields and joins, and grsGetRptBody and glGetRptPageCount append them
 * to their SQL. If those methods run before the header, the attribute fields are still null and
 * are simply left out of the SQL. msGetClause combines the parameter filters, the
 * planned/unplanned visit choice and the per-entity permission clauses. The body and the page
 * count both call it, so both see the same rows.
 */
using global::System;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Reporting.CRMSalesLists
{
    public class SalesVisitsList : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// These fields are set by reference in goGetRptHeader. Adding null to a string in C# adds
        /// nothing, so they have no effect until the header has been built.
        /// </summary>
        private string sAttrFields;
        private string sAttrTables;

        string dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(
          dorrador.Sys.Data.ClientInfo oClientInfo,
          string sParams)
        {
            return dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Besuchsliste");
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
            dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader oRptHeader = new dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptHeader();
            oRptHeader.gAddItem("70", "Datum", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Beschreibung", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Thema", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("200", "Text", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Kontaktart", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Vertreter", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Ergebnis", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft);
            oRptHeader.gAddItem("100", "Adresse", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "", 512);
            oRptHeader.gAddItem("100", "Ansprechpartner", dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumAligns.wfAlLeft, "", 512);
            // Adds attribute columns to the header, keyed on adr.AddressID, which is the alias of
            // the contact's address in the body query. The matching select-field and join
            // fragments are written back into the two attribute fields.
            dorrador.BusinessTasks.Reporting.wfIRptInterface.ReportingTools.gAddAttributeColumns(oClientInfo, 1000, oRptHeader, true, "adr.AddressID", ref this.sAttrFields, ref this.sAttrTables);
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        dorrador.Sys.Data.Recordset dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, int lPage)
        {
            // The page size is turned into a string and back into a number on the data call, so it
            // arrives unchanged.
            string sPageSize = Convert.ToString(dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            // A is the address of the representative, so its matchcode fills the Vertreter column.
            // adr is the address of the sales contact itself, and c is the contact person.
            string sFields = "SC.ContactID AS EntityVisits, " +
                "SC.ContactDate AS Datum," +
                " SC.ContactDesc AS Beschreibung, " +
                " SCTO.TopicDesc AS Thema," +
                " SC.ContactDescText AS Text," +
                " SCTY.TypeDesc AS Kontaktart," +
                " A.Matchcode AS Vertreter," +
                " SCR.ResultDesc AS Ergebnis" +
                ",adr.AddressID AS EntityAddresses, adr.Matchcode, c.ContactID AS EntityContacts, c.Matchcode ";
            string sSelectFields = sFields + this.sAttrFields;
            // The representative joins are nested: tdAddresses A is right-joined to
            // tdRepresentatives R, and that result is left-joined to SC. So a contact without a
            // representative keeps its row, with A left null. Attribute joins are added at the
            // end.
            string sTables = " tdSalesContacts AS SC LEFT JOIN tdSalesContactResults AS SCR ON SCR.ResultID = SC.ContactResult  INNER Join tdVisits V ON SC.ContactID = V.SalesContactID" + " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID" + " LEFT OUTER JOIN tdAddresses A" + " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID" + " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID" + " LEFT JOIN tdAddresses adr ON adr.AddressID=sc.AddressID" + " LEFT JOIN tdContacts c ON c.ContactID=sc.ContactPartner " + this.sAttrTables;
            // An empty prefix leaves the date columns exactly as written in msGetClause.
            string sClause = this.msGetClause(oClientInfo, sParams, "");
            string sOrder = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            // The sort text is spliced into ORDER BY, so it is allowed only if it contains word
            // characters, dots, whitespace, commas and brackets. Anything else becomes empty and
            // no ordering is requested.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";
            return dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSelectFields, sTables, sClause, "", sOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        dorrador.BusinessTasks.Reporting.wfIRptInterface.clsRptFooter dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        int dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            string sClause = this.msGetClause(oClientInfo, sParams, "");
            // These are the same joins as the body, except tdContacts c. That join is a left join
            // and no condition from msGetClause names c, so leaving it out does not change which
            // rows are counted.
            string sTables = " tdSalesContacts AS SC LEFT JOIN tdSalesContactResults SCR ON SCR.ResultID = SC.ContactResult  INNER Join tdVisits V ON SC.ContactID = V.SalesContactID" + " LEFT OUTER JOIN tdSalesContactTopics SCTO ON SC.ContactTopic = SCTO.TopicID" + " LEFT OUTER JOIN tdAddresses A" + " RIGHT OUTER JOIN tdRepresentatives R ON A.AddressID = R.AddressID ON SC.RepresentativeID = R.RepresentativeID" + " LEFT OUTER JOIN tdSalesContactTypes SCTY ON SC.ContactType = SCTY.TypeID" + " LEFT JOIN tdAddresses adr ON adr.AddressID=sc.AddressID " + this.sAttrTables;
            int lCount = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Returning early when there are no rows means the page size is never read or used for
            // division in that case.
            if (lCount <= 0)
                return 0;
            int pageSize = dorrador.Sys.Main.Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // This is a ceiling division. For example, 41 rows with a page size of 20 gives 40 /
            // 20 + 1 = 3 pages.
            return checked((lCount - 1) / pageSize + 1);
        }

        /// <summary>
        /// sTable is placed only in front of the two ContactDate conditions. Both callers pass an
        /// empty string.
        /// </summary>
        private string msGetClause(dorrador.Sys.Data.ClientInfo oClientInfo, string sParams, string sTable = "")
        {
            string sClause1 = "";
            string sDateFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateFrom");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sDateFrom))
            {
                DateTime dtDateFrom = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sDateFrom);
                sClause1 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause1, sTable + "SC.ContactDate>=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtDateFrom));
            }
            string sDateTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtDateTo");
            if (dorrador.Sys.Tools.DataTypeFunctions.gbDate((object)sDateTo))
            {
                DateTime dtDateTo = dorrador.Sys.Tools.DataTypeFunctions.gdtCDate(sDateTo);
                sClause1 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause1, sTable + "SC.ContactDate<=" + dorrador.Sys.Data.DataTools.gsDate2Sql(dtDateTo));
            }
            string sMatchcodeFrom = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeFrom", "");
            // Each optional filter is added only when its text value is non-empty, using the flag
            // passed to gsClauseAnd. The value itself goes through gsStr2Sql before being
            // inserted. The matchcode range is inclusive at both ends and applies to A, the
            // representative's address.
            string sClause2 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause1, "A.Matchcode>=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sMatchcodeFrom), sMatchcodeFrom.bIsNotNullOrEmpty());
            string sMatchcodeTo = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeTo", "");
            string sClause3 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause2, "A.Matchcode<=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sMatchcodeTo), sMatchcodeTo.bIsNotNullOrEmpty());
            string sVisitGroupID = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtVisitGroupID", "");
            // The visit group is compared against adr, the contact's own address, not the
            // representative's address.
            string sClause4 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause3, "adr.VisitGroupID=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sVisitGroupID), sVisitGroupID.bIsNotNullOrEmpty());
            string sContactTopic = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContactTopic", "");
            string sClause5 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause4, "SC.ContactTopic=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sContactTopic), sContactTopic.bIsNotNullOrEmpty());
            string sContactType = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContactType", "");
            string sClause6 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause5, "SC.ContactType=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sContactType), sContactType.bIsNotNullOrEmpty());
            string sContactResult = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "cboContactResult", "");
            string sClause7 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause6, "SC.ContactResult=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sContactResult), sContactResult.bIsNotNullOrEmpty());
            int lRepresentativeID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtRepresentativeID"));
            // A representative ID of 0 leaves the clause unchanged, so there is no filter on the
            // representative.
            string sClause8 = lRepresentativeID == 0 ? sClause7 : dorrador.Sys.Data.DataTools.gsClauseAnd(sClause7, "SC.RepresentativeID=" + lRepresentativeID.ToString());
            int lProductID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtProductID"));
            // EXISTS keeps each contact as a single row even if it has several products. It only
            // checks that at least one linked product matches.
            if (lProductID != 0)
                sClause8 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause8, "EXISTS ( SELECT ProductID FROM tdSalesContactProducts scp WHERE scp.SalesContactID=sc.ContactID AND scp.ProductID= " + lProductID.ToString() + ")");
            string sIsPlanned = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "chkIsPlanned");
            // The two cases are exclusive. A non-empty chkIsPlanned shows only planned visits,
            // with IsPlanned = -1. An empty value shows only visits where IsPlanned is 0 or NULL,
            // so the unchecked box does not mean "show all".
            string sClause9 = sIsPlanned.bIsNotNullOrEmpty() ? dorrador.Sys.Data.DataTools.gsClauseAnd(sClause8, "V.IsPlanned=-1") : dorrador.Sys.Data.DataTools.gsClauseAnd(sClause8, " (V.IsPlanned Is NULL OR V.IsPlanned=0) ");
            // The visit-type condition is always added. "AND" is used only when earlier conditions
            // exist.
            if (sClause9.bIsNotNullOrEmpty())
                sClause9 += " AND SCTY.IsVisit=-1 ";
            else
                sClause9 += " SCTY.IsVisit=-1 ";
            // The attribute clause refers to tdAddresses, so the table name is rewritten to adr,
            // the alias that the report queries use for the contact's address.
            string sAttributeClause = dorrador.Sys.Tools.StringFunctions.Replace(
            dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "AttributeClause", ""),
                "tdAddresses.",
                "adr.",
                true);

            string sClause10 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause9, sAttributeClause);
            // Each entity permission clause is added only when it is non-empty. Its table prefix
            // is rewritten to the alias used here: Addresses to adr, Representatives to R, and
            // both SalesContacts and the vwVisits-based Visits clause to sc.
            string sAddressPermission = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");
            if (sAddressPermission.bIsNotNullOrEmpty())
            {
                string sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sAddressPermission, "tdAddresses.", "adr.", true);
                sClause10 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause10, sPermissionClause);
            }
            string sRepresentativePermission = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Representatives");
            if (sRepresentativePermission.bIsNotNullOrEmpty())
            {
                string sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sRepresentativePermission, "tdRepresentatives.", "R.", true);
                sClause10 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause10, sPermissionClause);
            }
            string sSalesContactPermission = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesContacts");
            if (sSalesContactPermission.bIsNotNullOrEmpty())
            {
                string sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sSalesContactPermission, "tdSalesContacts.", "sc.", true);
                sClause10 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause10, sPermissionClause);
            }
            string sVisitPermission = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Visits");
            if (sVisitPermission.bIsNotNullOrEmpty())
            {
                string sPermissionClause = dorrador.Sys.Tools.StringFunctions.Replace(sVisitPermission, "vwVisits.", "sc.", true);
                sClause10 = dorrador.Sys.Data.DataTools.gsClauseAnd(sClause10, sPermissionClause);
            }
            // The body and the page count share this clause, so the permission rules limit both
            // the rows shown and the number of pages.
            return sClause10;
        }
    }
}
