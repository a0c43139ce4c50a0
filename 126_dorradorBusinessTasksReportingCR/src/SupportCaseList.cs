/*
 * Produces a paged list of support cases with address, due date, contact, state, description and
 * question text, filtered by values from the XML parameter string. grsGetRptBody and
 * glGetRptPageCount use the same joined tables and the same msGetClause filter, so the page count
 * agrees with the rows the body pages through. The body also accepts a sort expression from the
 * parameters, HTML-encodes the support question of each row, and returns the recordset rewound to
 * its first row. Caption and header texts are translated for the client; the info string and
 * footers return fixed empty or null values.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Text.RegularExpressions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using XmlFctFunc = dorrador.Sys.Xml.XmlFunctions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;


#pragma warning disable 1591
namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{

    public class SupportCaseList : IRptInterface
    {


        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Supportfalliste nach AP");
        }


        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }


        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            // These eight columns match, in order, the eight fields selected in grsGetRptBody;
            // adding or removing one on either side shifts every later column.
            oRptHeader.gAddItem("50", "Fall-Nr.", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("50", "Adressnr.", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("250", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("100", "Fälligkeitsdatum", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("150", "Ansprechpartner", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("100", "Status", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("150", "Beschreibung", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gAddItem("*", "Text", PublicEnums.wfEnumAligns.wfAlignLeft);
            oRptHeader.gbTranslateDescriptions(oClientInfo, string.Empty, "*");
            return oRptHeader;
        }


        Sys.Data.Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Sys.Data.Recordset oSupportCaseList;
            string sTables, sFields, sClause, sOrderBy;
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            sFields = " " +
                      "  SC.CaseNumber, A.AddressNumber, A.Matchcode, SC.DueDate, " +
                      "  CO.Matchcode AS Ansprechpartner, " +
                      "  SCS.CaseStateDesc, " +
                      "  SC.CaseDesc, SC.SupportQuestion ";
            // The inner joins drop cases that have no matching address or contact, while the left
            // join keeps cases without a matching state and leaves their state description empty.
            sTables = "tdSupportCases SC " +
                      "INNER JOIN tdAddresses A ON A.AddressID=SC.AddressID " +
                      "LEFT JOIN tdSupportCaseStates SCS ON SCS.CaseStateID=SC.CaseState " +
                      "INNER JOIN tdContacts CO ON CO.ContactID=SC.ContactID";

            sClause = msGetClause(oClientInfo, sParams);
            sOrderBy = XmlFctFunc.gsGetXMLText(sParams, "cboOrder");
            // Only letters, digits, underscores, dots, whitespace and commas are accepted, so
            // "SC.DueDate DESC, SC.CaseNumber" passes. Any other character clears the order
            // entirely rather than partly.
            if (!Regex.IsMatch(sOrderBy ?? string.Empty, @"^[\w\.\s,]*$")) sOrderBy = string.Empty;
            oSupportCaseList = Sys.Data.DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sFields, sTables, sClause, string.Empty, sOrderBy);

            // Rewrites SupportQuestion in place on the current page's rows so that the text is
            // HTML-encoded in the output.
            while (!oSupportCaseList.EOF)
            {
                oSupportCaseList.get_Fields("SupportQuestion").Value = StringFunctions.gsEncodeStringHTML(oSupportCaseList.get_Fields("SupportQuestion").sValue);
                oSupportCaseList.MoveNext();
            }
            // The encoding loop leaves the cursor at EOF, so it is moved back before the caller
            // reads the rows.
            oSupportCaseList.MoveFirst();
            return oSupportCaseList;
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
            string sTables, sClause;

            // kompletten Recordset
            sClause = msGetClause(oClientInfo, sParams);
            sTables = "tdSupportCases SC " +
                      "INNER JOIN tdAddresses A ON A.AddressID=SC.AddressID " +
                      "LEFT JOIN tdSupportCaseStates SCS ON SCS.CaseStateID=SC.CaseState " +
                      "INNER JOIN tdContacts CO ON CO.ContactID=SC.ContactID";

            // Counts case rows over the same joins and filter as the body, so rows lost by the
            // inner joins are left out here too.
            lRecordCount = Sys.Data.DataMethods.glGetDBCount(oClientInfo, sTables, sClause);
            if (lRecordCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division: 101 cases with a page size of 50 give 100 / 50 + 1 = 3 pages.
                return (lRecordCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }
        /// <summary>
        /// Each parameter adds one AND condition, guarded by whether its text is non-empty, so an
        /// empty parameter string yields an empty clause. The column aliases are written out
        /// directly because this method takes no prefix argument.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sTmp;
            string sClause = "";

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtCaseNumberFromExt");
            // The case number and address bounds are passed through gsStr2Sql and are inclusive at
            // both ends.
            sClause = DataTools.gsClauseAnd(sClause, "SC.CaseNumber>=" + DataTools.gsStr2Sql(sTmp), sTmp.bIsNotNullOrEmpty());
            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtCaseNumberToExt");
            sClause = DataTools.gsClauseAnd(sClause, "SC.CaseNumber<=" + DataTools.gsStr2Sql(sTmp), sTmp.bIsNotNullOrEmpty());

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtAddressFromExt");
            sClause = DataTools.gsClauseAnd(sClause, "a.AddressNumber>=" + DataTools.gsStr2Sql(sTmp), sTmp.bIsNotNullOrEmpty());
            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtAddressToExt");
            sClause = DataTools.gsClauseAnd(sClause, "a.AddressNumber<=" + DataTools.gsStr2Sql(sTmp), sTmp.bIsNotNullOrEmpty());

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtDueDateFrom");
            // Both due-date bounds use <= and >=, and unlike the creation-date filter in
            // SuppliersList, no day is added to the upper bound.
            sClause = DataTools.gsClauseAnd(sClause, "SC.DueDate>=" + DataTools.gsDate2Sql(sTmp), sTmp.bIsNotNullOrEmpty());
            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtDueDateTo");
            sClause = DataTools.gsClauseAnd(sClause, "SC.DueDate<=" + DataTools.gsDate2Sql(sTmp), sTmp.bIsNotNullOrEmpty());

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtContactID");
            sClause = DataTools.gsClauseAnd(sClause, "SC.ContactID=" + DataTools.gsStr2Sql(sTmp), sTmp.bIsNotNullOrEmpty());

            sTmp = XmlFctFunc.gsGetXMLText(sParams, "txtCaseState");
            // glCInt turns the state text into an integer before it is written into the clause, so
            // CaseState is compared as a number.
            sClause = DataTools.gsClauseAnd(sClause, "SC.CaseState=" + glCInt(sTmp).ToString(), sTmp.bIsNotNullOrEmpty());

            return sClause;
        }
    }

}
#pragma warning restore 1591
