/*
 * Produces a paged support-case report through IRptInterface. gsGetRptCaption builds the title and
 * goGetRptHeader the column layout. grsGetRptBody runs the query for one page and fills display
 * columns from hidden helper columns. glGetRptPageCount counts the matching rows to get the number
 * of pages. Both the body and the count take their WHERE text from msGetClause, which reads filter
 * values from the XML in sParams, and both use the reporting page-size setting, so page numbers
 * agree. The info string is empty and both footers are null.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{
    public class SupportCases : IRptInterface
    {
        /// <summary>
        /// The caption is translated while it still contains the $1 placeholder, so the dictionary
        /// entry stays fixed and only the state description varies. For example, txtCaseState "3"
        /// looks up CaseStateDesc where CaseStateID=3 and puts that text in place of $1. With no
        /// state given, the plain caption is used.
        /// </summary>
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            String toReturn ;
            string sState = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            if(sState.bIsNotNullOrEmpty() == true)
            {
                // glCInt turns the parameter text into an integer before it is joined into the
                // condition, so only a number reaches the SQL text.
                sState = DataMethods.gsGetDBValue(oClientInfo,"CaseStateDesc","tdSupportCaseStates","CaseStateID="+DataTypeFunctions.glCInt(sState).ToString());
                toReturn = Dictionary.gsTranslate(oClientInfo, "Supportfälle (Status $1)");
                toReturn = StringFunctions.Replace(toReturn, "$1", sState);

            }
            else
                toReturn = Dictionary.gsTranslate(oClientInfo, "Supportfälle");

            return toReturn;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        /// <summary>
        /// Defines 19 columns, whose descriptions are translated in one pass at the end. The width
        /// "*" on Text gives that column the remaining space; the extra trailing arguments on some
        /// items are passed to gAddItem as written.
        /// </summary>
        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();

            oRptHeader.gAddItem("50", "Fall-Nr.", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("50", "Adressnr.", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("150", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("50", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft,"",512);
            oRptHeader.gAddItem("50", "Anlage", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("50", "Änderung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("50", "Priorität", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("60", "Kategorie", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("120", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("60", "Aufwand", wfIRptInterface.PublicEnums.wfEnumAligns.alRight, "", 2);
            oRptHeader.gAddItem("100", "Beschreibung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("*", "Text", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("300", "Frage", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("300", "Antwort", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("120", "Gerätenummer", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("100", "Status", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("80", "Bewertung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("50", "Fällig", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 512);
            oRptHeader.gAddItem("150", "Geschlossen am", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft, "", 2560);

            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        /// <summary>
        /// Builds one SELECT string from fields, joins, the clause from msGetClause and the order
        /// from cboOrder, then fetches page lPage. The page is copied into rsData2, and each row is
        /// rewritten because the report itself cannot combine or aggregate values.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            String sFields, sOrderBy,sClause;
            Recordset rsData;
            

            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));
            

            // Priority, Category and CaseText are placeholder columns holding a single space,
            // typed wide enough for the values written into them later. The hidden* columns carry
            // the raw priority ID and category descriptions that the loop uses to fill them.
            sFields = "SELECT CaseID as EntitySupportCases, CaseNumber,  a.AddressID as EntityAddresses, a.AddressNumber, a.Matchcode,  p.ProductID as EntityProducts, p.ProductNumber,  sc.CreationDate, sc.ChangeDate, convert(nvarchar(20),' ') AS Priority,  CasePriority as hiddenCasePriority,  convert(nvarchar(255),' ') AS Category,  (SELECT CategoryDesc FROM tdSupportCategories sc1 WHERE CategoryType=1 AND sc1.CategoryID=Category1) AS hiddenCategory1,  (SELECT CategoryDesc FROM tdSupportCategories sc2 WHERE CategoryType=2 AND sc2.CategoryID=Category2) AS hiddenCategory2,  (SELECT CategoryDesc FROM tdSupportCategories sc3 WHERE CategoryType=3 AND sc3.CategoryID=Category3) AS hiddenCategory3,  (SELECT u.UserDesc FROM vwSupportDatabaseUsers u WHERE u.UserInitials = sc.HandlingUser),  ExpectedCost,CaseDesc,  convert(ntext,' ') AS CaseText, SupportQuestion,  SupportReply ,d.DeviceID AS EntityDevices, d.DeviceNumber , CaseStateDesc";
            // When the Bewertung column is shown (default true), Rating is the sum of Rating-3
            // over matching tdRatings rows. For example, ratings 5 and 2 give 2 + (-1) = 1.
            // Otherwise a constant 0 keeps the column list the same shape.
            if (ReportingTools.gbSettingShowCol(oClientInfo, "CRMSupportCases", "Bewertung", true) == true)
                sFields = sFields + ", (SELECT SUM(Rating-3) FROM tdRatings WHERE EntityID=7600 AND RecordID=sc.CaseID) AS Rating ";
            else
                sFields = sFields + ", 0 AS Rating ";
            // DueDate and CompletedDate come after Rating in both branches, so their position does
            // not depend on the rating setting.
            sFields += " ,sc.DueDate, sc.CompletedDate";

            sFields += " FROM tdSupportCases sc" 
                      +" LEFT JOIN tdAddresses a ON sc.AddressID=a.AddressID"
                      +" LEFT JOIN tdProducts p ON sc.ProductID=p.ProductID"
                      +" LEFT JOIN tdSupportCaseStates ON CaseStateID=SC.CaseState"
                      +" LEFT JOIN tdDevices AS d ON d.DeviceID = sc.DeviceID"
                      ;

            sClause = msGetClause(oClientInfo, sParams);

            sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            // The order text is kept only if it consists of word characters, dots, whitespace,
            // commas and square brackets. Any other character drops the whole ORDER BY.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderBy ?? "", @"^[\w\.\s,\[\]]*$")) sOrderBy = "";

            // WHERE and ORDER BY are appended only when their text is non-empty, so an empty
            // filter returns every case.
            sFields += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(),  " WHERE "+sClause, "");
            sFields += BasicFunctions.IIf(sOrderBy.bIsNotNullOrEmpty(), " ORDER BY "+sOrderBy, "");
            
            
            // The page size was read as a number and turned into a string above; here it is
            // converted back to an int for the paged fetch.
            rsData = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sFields);

            // Helper-Felder ausfüllen, da im Bericht Aggregatfunktionen nicht verwendet werden können.
            Recordset rsData2 = DataTools.grsCopyRecordset(rsData);
            // Once copied, the original recordset is closed; every later write goes to rsData2.
            rsData.Close();
            rsData = null;

            // For each row, the priority description is fetched with its own database query, keyed
            // by hiddenCasePriority, and then translated before it is stored in Priority.
            while (rsData2.EOF == false)
            {
                // Priorität in dt. übersetzen
                rsData2["Priority"].Value = Dictionary.gsTranslate(oClientInfo, DataMethods.gsGetDBValue(
                                            oClientInfo, "PriorityDesc", "tdSupportCasePriorities", "PriorityID=" + rsData2.get_Fields("hiddenCasePriority").lValue.ToString()));
                // Kategorien zusammenfügen
                String sCategory="";

                // The non-null categories are joined with <BR>, and a separator is added only if
                // text already precedes it. For example, category 1 null, 2 "A" and 3 "B" gives
                // "A<BR>B". If all three are null, Category keeps its single space.
                if (rsData2.get_Fields("hiddenCategory1").Value.IsDBNull() == false)
                    sCategory += rsData2.get_Fields("hiddenCategory1").sValue;

                if (rsData2.get_Fields("hiddenCategory2").Value.IsDBNull() == false)
                {
                    if (sCategory.bIsNotNullOrEmpty() == true)
                        sCategory += "<BR>";

                    sCategory += rsData2.get_Fields("hiddenCategory2").sValue;
                }
                if (rsData2.get_Fields("hiddenCategory3").Value.IsDBNull() == false)
                {
                    if (sCategory.bIsNotNullOrEmpty() == true)
                        sCategory += "<BR>";

                    sCategory += rsData2.get_Fields("hiddenCategory3").sValue;
                }
                if (sCategory.bIsNotNullOrEmpty() == true)
                    rsData2.get_Fields("Category").Value = sCategory;

                // Frage und Antwort zusammenfügen
                sCategory = "";
                // sCategory is reused here for question and reply, joined the same way. The joined
                // text, including any <BR>, goes through gsEncodeStringHTML before it is stored in
                // CaseText. If both are null, CaseText keeps its space.
                if (rsData2.get_Fields("SupportQuestion").Value.IsDBNull() == false)
                    sCategory += rsData2.get_Fields("SupportQuestion").sValue;

                if (rsData2.get_Fields("SupportReply").Value.IsDBNull() == false)
                {
                    if (sCategory.bIsNotNullOrEmpty() == true)
                        sCategory += "<BR>";

                    sCategory += rsData2.get_Fields("SupportReply").sValue;
                }
                if(sCategory.bIsNotNullOrEmpty() == true)
                {
                    sCategory = StringFunctions.gsEncodeStringHTML(sCategory);
                    rsData2.get_Fields("CaseText").Value = sCategory;
                }

                
                rsData2.MoveNext();

            }
            return rsData2;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// The count uses the same joins as the body except tdDevices, because the clause can
        /// reference a. and p. columns. Pages are rounded up: 101 rows at page size 50 give
        /// (100)/50+1 = 3, 100 rows give 99/50+1 = 2, and 0 rows give 0.
        /// </summary>
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdSupportCases AS sc LEFT JOIN tdAddresses AS a ON sc.AddressID=a.AddressID LEFT JOIN tdProducts AS p ON sc.ProductID=p.ProductID LEFT JOIN tdSupportCaseStates ON CaseStateID=sc.CaseState", msGetClause(oClientInfo,sParams));
            
            //..Seiten berechnen
            if (lCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                return (lCount - 1) / lPageSize + 1;
            }
            else
                return 0;

        }

        /// <summary>
        /// Each filter is read from sParams and ANDed in only when its value is non-empty. Text is
        /// quoted with gsStr2Sql, dates with gsDate2Sql, and IDs are passed through glCInt. From/To
        /// pairs use &gt;= and &lt;=, so both ends are inclusive. An empty result means no
        /// filtering.
        /// </summary>
        private String msGetClause(ClientInfo oClientInfo, String sParams)
        {
            String sSql="",sValue;

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtCaseNumberFromExt");
            sSql = sSql.gsClauseAnd("CaseNumber>=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtCaseNumberToExt");
            sSql = sSql.gsClauseAnd("CaseNumber<=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            // Adressnummer von
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtAddressFromExt");
            sSql = sSql.gsClauseAnd("a.AddressNumber>=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            // Adressnummer bis
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtAddressToExt");
            sSql = sSql.gsClauseAnd("a.AddressNumber<=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());
            
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtChangeDateFrom");
            sSql = sSql.gsClauseAnd("sc.ChangeDate>=" + sValue.gsDate2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtChangeDateTo");
            sSql = sSql.gsClauseAnd("sc.ChangeDate<=" + sValue.gsDate2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtDueDateFrom");
            sSql = sSql.gsClauseAnd("sc.DueDate>=" + sValue.gsDate2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtDueDateTo");
            sSql = sSql.gsClauseAnd("sc.DueDate<=" + sValue.gsDate2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtCasePriority");
            sSql = sSql.gsClauseAnd("CasePriority=" + sValue.glCInt().ToString(),sValue.bIsNotNullOrEmpty());
            
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtHandlingUser");
            sSql = sSql.gsClauseAnd("HandlingUser=" + sValue.gsStr2Sql(),sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            sSql = sSql.gsClauseAnd("CaseState=" + sValue.glCInt().ToString(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtProductNumberFromExt");
            sSql = sSql.gsClauseAnd("p.ProductNumber>=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtProductNumberToExt");
            sSql = sSql.gsClauseAnd("p.ProductNumber<=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "txtSupportSource");
            sSql = sSql.gsClauseAnd("SupportSource=" + sValue.glCInt().ToString(), sValue.bIsNotNullOrEmpty());

            sValue = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            // The body and count queries alias tdSupportCases as sc, so any full table prefix in
            // the supplied clause is rewritten to the alias. AttributeClause below gets the same
            // rewrite. Both clauses are then ANDed in as given.
            sValue = StringFunctions.Replace(sValue, "tdSupportCases.", "sc.");
            sSql = sSql.gsClauseAnd(sValue);


            sValue = XmlFunctions.gsGetXMLText(sParams, "AttributeClause");
            sValue = StringFunctions.Replace(sValue, "tdSupportCases.", "sc.");
            sSql = sSql.gsClauseAnd(sValue);
            
            return sSql;
        }
    }
}
