/*
 * Lists support cases that have a supplier, grouped by supplier, with case, address, product,
 * priority, category and text columns and a set of range filters from the XML parameters. The body
 * query returns the supplier ID as rptGroupValue and sorts by supplier number first, so rows of
 * one supplier stay together. gsGetRptInfoString then turns that group value into a group title.
 * After paging, each row's placeholder columns are filled from lookups and from the hidden
 * columns. msGetClause is shared by the body and the page count, so both use the same filter.
 */
using System;
using System.Data;
using System.Text.RegularExpressions;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{


    public class SupplierCases : Reporting.wfIRptInterface.IRptInterface
    {
        /// <summary>
        /// Whitelist for the cboOrder parameter; a requested sort field is used only if it matches
        /// one of these entries, ignoring case.
        /// </summary>
        private static readonly string[] masOrderFields = { "CaseID", "CaseNumber", "sc.AddressID", "a.AddressNumber", "a.Matchcode", "p.ProductID", "p.ProductNumber", "sc.CreationDate", "sc.ChangeDate", "CasePriority", "ExpectedCost", "CaseDesc" };

        /// <summary>
        /// Same scheme as the other caption: the state description is looked up by its ID and put
        /// into the translated "$1" template.
        /// </summary>
        string Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue = null;
            string sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            if (sTemp.bIsNotNullOrEmpty())
            {
                sTemp = DataMethods.gsGetDBValue(oClientInfo, "CaseStateDesc", "tdSupportCaseStates", "CaseStateID=" + DataTypeFunctions.glCInt(sTemp), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Supportfälle nach Lieferanten (Status $1)");
                functionReturnValue = StringFunctions.Replace(functionReturnValue, "$1", sTemp, true);
            }
            else
                functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Supportfälle nach Lieferanten");
            return functionReturnValue;
        }

        string Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // For a group title, RptGroupValue holds the supplier ID from the body's rptGroupValue
            // column. The supplier's entity description is followed by "$entitySuppliers$," and
            // the ID, e.g. description D and ID 12 give "D$entitySuppliers$,12". Other info
            // strings are empty.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                int lSupplierID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "RptGroupValue"));
                string sValue = Entities.gsGetEntityDesc(oClientInfo, "Suppliers", lSupplierID, 3);
                sValue = sValue + "$entitySuppliers$," + lSupplierID;
                return sValue;
            }
            else
                return "";

        }

        clsRptHeader Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // The eleven captions match, in order, the eleven body columns not named
            // rptGroupValue, Entity… or hidden…; a new visible body column needs a caption here in
            // the same position.
            clsRptHeader oRptHeader = new clsRptHeader();
        
            oRptHeader.gAddItem("50", "Fall-Nr.");
            oRptHeader.gAddItem("50", "Adressnr.");
            oRptHeader.gAddItem("150", "Kurzbezeichnung");
            oRptHeader.gAddItem("50", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.afAlignLeft, "", 512);
            oRptHeader.gAddItem("50", "Anlage");
            oRptHeader.gAddItem("50", "Änderung");
            oRptHeader.gAddItem("50", "Priorität");
            oRptHeader.gAddItem("60", "Kategorie");
            oRptHeader.gAddItem("60", "Aufwand", wfIRptInterface.PublicEnums.wfEnumAligns.afAlignRight, "", 2);
            oRptHeader.gAddItem("100", "Beschreibung");
            oRptHeader.gAddItem("*", "Text");
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        Recordset Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sSql, sClause, sOrder;
            Recordset rsResult;

            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            // Priority, Category and CaseText are blank placeholder columns that the row loop
            // fills in. The three subqueries fetch the category description for category types 1
            // to 3. LEFT JOINs keep cases that have no address or product.
            sSql = "SELECT s.SupplierID as rptGroupValue, CaseID as EntitySupportCases, CaseNumber,  " + "sc.AddressID as EntityAddresses, a.AddressNumber, a.Matchcode,  " + "p.ProductID as EntityProducts, p.ProductNumber,  " + "sc.CreationDate, sc.ChangeDate, " + "convert(nvarchar(20),' ') AS Priority,  " + "CasePriority as hiddenCasePriority,  " + "convert(nvarchar(255),' ') AS Category,  " + "(SELECT CategoryDesc" + " FROM tdSupportCategories sc1" + " WHERE CategoryType=1 AND sc1.CategoryID=Category1) AS hiddenCategory1,  " + "(SELECT CategoryDesc" + " FROM tdSupportCategories sc2" + " WHERE CategoryType=2 AND sc2.CategoryID=Category2) AS hiddenCategory2,  " + "(SELECT CategoryDesc" + " FROM tdSupportCategories sc3" + " WHERE CategoryType=3 AND sc3.CategoryID=Category3) AS hiddenCategory3,  " + "ExpectedCost,CaseDesc,  " + "convert(ntext,' ') AS CaseText," + "SupportQuestion AS hiddenSupportQuestion," + "SupportReply AS hiddenSupportReply " + "FROM tdSupportCases sc " + "LEFT JOIN tdAddresses a ON sc.AddressID=a.AddressID " + "LEFT JOIN tdSuppliers s ON sc.SupplierID=s.SupplierID " + "LEFT JOIN tdProducts p ON sc.ProductID=p.ProductID";
            sClause = msGetClause(oClientInfo, sParams);
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // only a column of the report sorts it
            if (sOrder.bIsNotNullOrEmpty() && !Array.Exists(masOrderFields, sField => sField.Equals(sOrder, StringComparison.OrdinalIgnoreCase)))
                sOrder = "";
            // Supplier number always leads the sort, so the grouping holds; a valid cboOrder field
            // only sorts within each supplier.
            if (sOrder.bIsNullOrEmpty())
                sOrder = "s.SupplierNumber";
            else
                sOrder = "s.SupplierNumber, " + sOrder;
            sSql = sSql + (sClause.bIsNotNullOrEmpty() ? " WHERE " + sClause : "");
            sSql = sSql + (sOrder.bIsNotNullOrEmpty() ? " ORDER BY " + sOrder : "");

            // Only the requested page is fetched, so the lookups below run once per row on that
            // page.
            rsResult = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSql);
            while (!rsResult.EOF)
            {
                // The priority description is looked up per row from hiddenCasePriority and
                // translated.
                rsResult.get_Item("Priority").Value = Dictionary.gsTranslate(oClientInfo, DataMethods.gsGetDBValue(oClientInfo, "PriorityDesc", "tdSupportCasePriorities", "PriorityID=" + rsResult.get_Fields("hiddenCasePriority").lValue, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));

                // Category descriptions that are not NULL are joined with "<BR>", e.g. "Hardware",
                // NULL, "Printer" give "Hardware<BR>Printer"; if all three are NULL the blank
                // placeholder stays.
                string sTemp = "";
                if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("hiddenCategory1").Value))
                    sTemp += rsResult.get_Fields("hiddenCategory1").sValue;
                if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("hiddenCategory2").Value))
                {
                    if (sTemp.bIsNotNullOrEmpty())
                        sTemp += "<BR>";
                    sTemp += rsResult.get_Fields("hiddenCategory2").sValue;
                }
                if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("hiddenCategory3").Value))
                {
                    if (sTemp.bIsNotNullOrEmpty())
                        sTemp += "<BR>";
                    sTemp += rsResult.get_Fields("hiddenCategory3").sValue;
                }
                if (sTemp.bIsNotNullOrEmpty())
                    rsResult.get_Fields("Category").Value = sTemp;

                // Question and reply are joined the same way into CaseText, and each hidden source
                // field is emptied once copied, so the text is held only in CaseText.
                sTemp = "";
                if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("hiddenSupportQuestion").Value))
                {
                    sTemp += rsResult.get_Fields("hiddenSupportQuestion").sValue;
                    rsResult.get_Item("hiddenSupportQuestion").Value = string.Empty;
                }
                if (!DataTypeFunctions.IsDBNull(rsResult.get_Fields("hiddenSupportReply").Value))
                {
                    if (sTemp.bIsNotNullOrEmpty())
                        sTemp += "<BR>";
                    sTemp += rsResult.get_Fields("hiddenSupportReply").sValue;
                    rsResult.get_Item("hiddenSupportReply").Value = string.Empty;
                }
                if (sTemp.bIsNotNullOrEmpty())
                {
                    // The joined text, separator included, goes through gsEncodeStringHTML before
                    // it is stored.
                    sTemp = StringFunctions.gsEncodeStringHTML(sTemp);
                    rsResult.get_Fields("CaseText").Value = sTemp;
                }

                rsResult.MoveNext();
            }

            return rsResult;
        }

        /// <summary>
        /// This report has no footer, and no group footer either.
        /// </summary>
        clsRptFooter Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        clsRptFooter Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        int Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount, lPageSize;
            string sClause, sTable;

            // Counts rows over the same joins as the body, apart from tdProducts, using the same
            // clause; the result is rounded up to whole pages as the body pages, e.g. 41 rows at
            // page size 20 give 3.
            sClause = msGetClause(oClientInfo, sParams);
            sTable = "tdSupportCases sc LEFT JOIN tdAddresses a ON sc.AddressID=a.AddressID LEFT JOIN tdSuppliers s ON sc.SupplierID=s.SupplierID";
            lCount = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lCount <= 0)
                return 0;
            else
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return (lCount - 1) / lPageSize + 1;
            }
        }

        #region Clauses

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue = null;

            // The filter starts by demanding a supplier, and every other condition is ANDed on
            // only when its parameter is present.
            string functionResult = "sc.SupplierID IS NOT NULL";
            string sTemp = "";

            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCaseNumberFromExt");
            // Number bounds are inclusive text comparisons quoted by gsStr2Sql; dates go through
            // gsDate2Sql.
            functionResult = DataTools.gsClauseAnd(functionResult, "CaseNumber>=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCaseNumberToExt");
            functionResult = DataTools.gsClauseAnd(functionResult, "CaseNumber<=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());

            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtSupplierFromExt");
            functionResult = DataTools.gsClauseAnd(functionResult, "s.SupplierNumber>=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtSupplierToExt");
            functionResult = DataTools.gsClauseAnd(functionResult, "s.SupplierNumber<=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtAddressFromExt");
            functionResult = DataTools.gsClauseAnd(functionResult, "a.AddressNumber>=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtAddressToExt");
            functionResult = DataTools.gsClauseAnd(functionResult, "a.AddressNumber<=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());

            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCreationDateFrom");
            functionResult = DataTools.gsClauseAnd(functionResult, "sc.CreationDate>=" + DataTools.gsDate2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCreationDateTo");
            functionResult = DataTools.gsClauseAnd(functionResult, "sc.CreationDate<=" + DataTools.gsDate2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtChangeDateFrom");
            functionResult = DataTools.gsClauseAnd(functionResult, "sc.ChangeDate>=" + DataTools.gsDate2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtChangeDateTo");
            functionResult = DataTools.gsClauseAnd(functionResult, "sc.ChangeDate<=" + DataTools.gsDate2Sql(sTemp), sTemp.bIsNotNullOrEmpty());

            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCasePriority");
            // Priority and state are converted to integers before they go into the clause; the
            // non-empty check is still made on the raw text.
            int lCasePriority = DataTypeFunctions.glCInt(sTemp);
            functionResult = DataTools.gsClauseAnd(functionResult, "CasePriority=" + lCasePriority, sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtHandlingUser");
            functionResult = DataTools.gsClauseAnd(functionResult, "HandlingUser=" + DataTools.gsStr2Sql(sTemp), sTemp.bIsNotNullOrEmpty());
            sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            int lCaseState = DataTypeFunctions.glCInt(sTemp);
            functionResult = DataTools.gsClauseAnd(functionResult, "CaseState=" + lCaseState, sTemp.bIsNotNullOrEmpty());

            string sFilterClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            // Filter text written against tdSupportCases is moved to the query's alias, e.g.
            // "tdSupportCases.CaseState=2" becomes "sc.CaseState=2".
            sFilterClause = StringFunctions.Replace(sFilterClause, "tdSupportCases.", "sc.");
            functionResult = DataTools.gsClauseAnd(functionResult, sFilterClause, sFilterClause.bIsNotNullOrEmpty());

            functionReturnValue = functionResult;
            return functionReturnValue;
        }
        #endregion
    }
}
