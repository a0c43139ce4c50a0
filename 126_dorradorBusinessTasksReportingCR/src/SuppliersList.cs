/*
 * Builds a paged report that counts support cases per supplier, with one count column for each
 * case priority and a final total column. The header and the body both read the priority table
 * ordered by PriorityDesc, so the header column titles line up with the per-priority subqueries in
 * the body; changing the ordering in only one place would mislabel the columns. msGetClause turns
 * the XML parameters into a filter that goes into each priority subquery and into the outer
 * grouped query. The page count counts distinct suppliers under the same filter.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Runtime;
using static dorrador.Sys.Tools.DataTypeFunctions;
using XmlFctFunc = dorrador.Sys.Xml.XmlFunctions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


#pragma warning disable 1591
namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{
    public class SuppliersList : IRptInterface
    {


        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Fallübersicht nach Lieferanten");
        }


        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }


        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            oRptHeader.gAddItem("100", "Lieferant", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft);
            Sys.Data.FastRecordset oDataRecordset;
            // Reads priority descriptions in PriorityDesc order, the same order grsGetRptBody uses
            // to emit its pri columns.
            oDataRecordset = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityDesc", "tdSupportCasePriorities", string.Empty, string.Empty, "PriorityDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oDataRecordset.EOF)
            {
                // Each priority adds one right-aligned column, so with three priorities the header
                // has 2 + 3 + 1 = 6 columns.
                oRptHeader.gAddItem("70", oDataRecordset[0].sValue, PublicEnums.wfEnumAligns.wfAlignRight);
                oDataRecordset.MoveNext();
            }
            oDataRecordset.Close();
            // Title for the sumall column that closes the body's select list.
            oRptHeader.gAddItem("70", "Summe", PublicEnums.wfEnumAligns.wfAlignRight);
            oRptHeader.gbTranslateDescriptions(oClientInfo, string.Empty, "*");
            return oRptHeader;
        }


        Sys.Data.Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sRecordsetString;
            Sys.Data.Recordset oSuppliersList;
            string sTmp;
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            // The sc2 prefix aims the filter at the correlated subquery's alias; the outer query
            // is filtered with the sc prefix further down.
            sTmp = msGetClause(oClientInfo, sParams, "sc2.");
            if (sTmp.bIsNotNullOrEmpty()) sTmp = " AND " + sTmp;
            sRecordsetString = "SELECT sc.SupplierID AS EntitySuppliers, MIN(SupplierNumber), MIN(a.Matchcode), ";
            Sys.Data.FastRecordset oPriDataRecordset;
            // Reads PriorityID in the same PriorityDesc order as the header, so column N of counts
            // matches header title N.
            oPriDataRecordset = Sys.Data.DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityID", "tdSupportCasePriorities", string.Empty, string.Empty, "PriorityDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!oPriDataRecordset.EOF)
            {
                // Adds a correlated count of this supplier's cases with one priority, named pri
                // plus the cursor's AbsolutePosition; for example, priority ID 2 at position 1
                // yields "(SELECT COUNT(*) ... casepriority=2 ...) as pri1,".
                sRecordsetString = sRecordsetString + "(SELECT COUNT(*) FROM tdSupportCases sc2  WHERE sc2.supplierid=sc.supplierid AND sc2.casepriority=" + oPriDataRecordset[0].sValue + " " + sTmp + ") as pri" + oPriDataRecordset.AbsolutePosition.ToString() + ",";
                oPriDataRecordset.MoveNext();
            }
            oPriDataRecordset.Close();
            // Every pri fragment ends in a comma, and this final column absorbs the last one, so
            // the select list stays valid even with no priorities.
            sRecordsetString = sRecordsetString += ("COUNT(*) as sumall ");
            
            sRecordsetString = sRecordsetString + "FROM tdSupportCases sc INNER JOIN tdSuppliers s ON sc.SupplierID=s.SupplierID LEFT JOIN tdAddresses a ON s.AddressID=a.AddressID ";
            sTmp = msGetClause(oClientInfo, sParams, "sc.");
            if (sTmp.bIsNotNullOrEmpty()) sTmp = " AND " + sTmp;
            // Rows with SupplierID 0 are dropped; suppliers are sorted by total cases descending,
            // then by supplier number.
            sRecordsetString = sRecordsetString + "WHERE sc.SupplierID <> 0" + sTmp + "GROUP BY sc.SupplierID ORDER BY sumall DESC, MIN(SupplierNumber) ";


            // The complete SQL text is handed over with the page number and the reporting page
            // size.
            oSuppliersList = Sys.Data.DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sRecordsetString);
            return oSuppliersList;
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
            int lRecordCount, lPageSize;
            string sTmp;

            sTmp = msGetClause(oClientInfo, sParams, "sc.");
            // Counts distinct suppliers so the page count follows the number of grouped rows, not
            // the number of cases.
            Sys.Data.Recordset oSuppliersList = Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT sc.SupplierID",
                                                                                           "tdSupportCases sc INNER JOIN tdSuppliers s ON sc.SupplierID=s.SupplierID LEFT JOIN tdAddresses a ON s.AddressID=a.AddressID", sTmp);
            lRecordCount = oSuppliersList.RecordCount;
            oSuppliersList.Close();
            if (lRecordCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division: 45 suppliers with a page size of 20 give 44 / 20 + 1 = 3
                // pages, and 40 give 39 / 20 + 1 = 2.
                return (lRecordCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }
        /// <summary>
        /// Returns the conditions joined with AND, or an empty string when no parameter applies;
        /// sTable prefixes each column so one filter can target either alias.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
        {
            string sTmp;
            string sClause = "";
            DateTime dtDateTMP;

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtCreationDateFrom");
            // A From value that does not parse as a date is ignored.
            if (sTmp.gbDate())
            {
                dtDateTMP = sTmp.gdtCDate();
                sClause = DataTools.gsClauseAnd(sClause, sTable + "CreationDate>=" + DataTools.gsDate2Sql(dtDateTMP));
            }
            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtCreationDateTo");
            if (sTmp.gbDate())
            {
                // The upper bound is exclusive on the following day, so To day D becomes
                // CreationDate < D + 1 and times during D are still included.
                dtDateTMP = sTmp.gdtCDate().AddDays(1);
                sClause = DataTools.gsClauseAnd(sClause, sTable + "CreationDate<" + DataTools.gsDate2Sql(dtDateTMP));
            }

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtCategory1");
            // The flag passed to gsClauseAnd is whether txtCategory1 has text.
            sClause = DataTools.gsClauseAnd(sClause, sTable + "Category1=" + DataTools.gsStr2Sql(sTmp), sTmp.bIsNotNullOrEmpty());

            return sClause;
        }
    }

}
#pragma warning restore 1591
