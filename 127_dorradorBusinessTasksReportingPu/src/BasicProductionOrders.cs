/*
 * Lists basic production orders with product, variant, delivery date, quantities and memo. Filters
 * come from XML parameters: ranges on product number, order number, matchcode and delivery date,
 * plus optional limits to open orders and to the current division. grsGetRptBody and
 * glGetRptPageCount both join orders with products and variants and use the filter from
 * msGetClause, so the page count matches the rows that get paged. The caller supplies the sort
 * order through cboOrder, and it is used only if it matches a pattern of column names with
 * optional directions.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using DataMethods = dorrador.Sys.Data.DataMethods;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    /// <summary>
    /// Implements IRptInterface. Only the body and page count depend on sParams, and neither footer
    /// method returns a footer.
    /// </summary>
    public class BasicProductionOrders : IRptInterface
    {

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportnamens
        ///</summary>
        //===============================================================================
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Fertigungsauftragsliste");

        }

        //===============================================================================
        ///<summary>
        ///Rückgabe eines Kurztext zu dem Report z.B. wenn nur eine Charge gedruckt werden soll
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="nInfoString">Kennzeichnung welcher Info String zu dem Report zurück gegben werden soll</param>
        //===============================================================================
        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // The report has no info string, so every nInfoString value gives an empty string.
            return "";
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportheaders
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        //===============================================================================
        public wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oRptHeader;
            oRptHeader = new wfIRptInterface.clsRptHeader();

            // Twelve columns. Name1, Name2 and Memo use the longer gAddItem overload, and the rest
            // use the two-argument form.
            oRptHeader.gAddItem("70", "Nummer");
            oRptHeader.gAddItem("70", "Artikelnr");
            oRptHeader.gAddItem("100", "Kurzbezeichnung");
            oRptHeader.gAddItem("70", "Name1", default(wfIRptInterface.PublicEnums.wfEnumAligns), "", 0);
            oRptHeader.gAddItem("70", "Name2", default(wfIRptInterface.PublicEnums.wfEnumAligns), "", 0);
            oRptHeader.gAddItem("70", "Variante");
            oRptHeader.gAddItem("70", "Datum");
            oRptHeader.gAddItem("70", "Menge");
            oRptHeader.gAddItem("70", "ME");
            oRptHeader.gAddItem("100", "Erstellt");
            oRptHeader.gAddItem("70", "Disponiert");
            oRptHeader.gAddItem("100", "Memo", default(wfIRptInterface.PublicEnums.wfEnumAligns), "", 0);

            oRptHeader.gbTranslateDescriptions(oClientInfo);
            return oRptHeader;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Rptdatasets
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="lPage">aktuelle Seite die gedruck wird</param>
        //===============================================================================
        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsRptBody;
            string sClause, sFields, sTables;
            int PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // OrderID and ProductID are also returned under the Entity aliases.
            // ResultBaseQuantity, DivisionNr and IsCompleted are selected as well, although the
            // header has fewer columns than there are fields.
            sFields = " BPO.OrderID AS EntityBasicProductionOrder, BPO.BPOrderNumber,  P.ProductID AS EntityProducts, P.ProductNumber, P.Matchcode, " +
                " P.Name1,P.Name2, PV.VariantDesc, BPO.DeliveryDate,   " +
                " BPO.Quantity, BPO.Unit,   BPO.ResultBaseQuantity,  BPO.SubProposalDate, BPO.MemoText,  " +
                " BPO.DivisionNr, BPO.IsCompleted ";

            // Both joins are LEFT OUTER joins, so an order without a matching product or variant
            // is still listed with those columns empty.
            sTables = " tdBasicProductionOrders BPO   " +
                " LEFT OUTER JOIN tdProducts P ON BPO.ProductID = P.ProductID     " +
                " LEFT OUTER JOIN tdProductVariants PV ON BPO.VariantID = PV.VariantID ";

            sClause = msGetClause(oClientInfo, sParams);
            // Reads the sort from cboOrder and applies the same name-list pattern as the order
            // details report. A value such as "BPO.DeliveryDate DESC" is kept, and anything else
            // becomes an empty sort.
            string Order = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
            if (!Regex.IsMatch(Order, @"^\s*([\w\.\[\]]+(\s+(ASC|DESC))?(\s*,\s*[\w\.\[\]]+(\s+(ASC|DESC))?)*)?\s*$", RegexOptions.IgnoreCase))
                Order = "";
            rsRptBody = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, PageSize,
                sFields, sTables, sClause,"", Order);

            return rsRptBody;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Reportfooters
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="sRepeatParam">true, bei wiederholtem Aufruf dieses Reports</param>
        //===============================================================================
        public wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe des Rochfooters einer Gruppe
        /// für die Aufsteiger
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        ///<param name="vntGroupValue">Gruppenwert</param>
        //===============================================================================
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        //===============================================================================
        ///<summary>
        ///Rückgabe der Seitenzahl die der Report hat
        ///</summary>
        ///<param name="oClientInfo">Information über den ClientInfo</param>
        ///<param name="sParams">Parameter die für die Methodenaufrufe des Reports benötigt werden</param>
        //===============================================================================
        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            string sClause, sTables;

            sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sClause = " WHERE " + sClause;

            sTables = " tdBasicProductionOrders BPO   " +
                " LEFT OUTER JOIN tdProducts P ON BPO.ProductID = P.ProductID     " +
                " LEFT OUTER JOIN tdProductVariants PV ON BPO.VariantID = PV.VariantID ";

            // Counts over the same tables and filter as grsGetRptBody, so lPage values up to the
            // returned count are in range.
            lCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "*");

            if (lCount > 0)
            {
                int PageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds up to whole pages. With a page size of 25, 26 orders give 25/25+1 = 2
                // pages, and 0 orders give 0.
                return (lCount - 1) / PageSize + 1;
            }
            else
                return 0;
        }
        //===============================================================================
        /// <summary>
        ///Erstellung der WHERE-Bedingung
        /// </summary>
        /// <returns>SQL-Statement</returns>
        //===============================================================================
        private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
        {
            string clause = "";
            string sValue;

            //  Artikelnr von
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtProductFromExt", "");
            // Each range bound is added only when its tag has a value, and both bounds are
            // inclusive. Values are passed as SQL strings, so product numbers are compared as
            // text, not as numbers.
            clause = DataTools.gsClauseAnd(clause, "P.ProductNumber" + ">=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

            //  Artikelnr bis
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtProductToExt", "");
            clause = DataTools.gsClauseAnd(clause, "P.ProductNumber" + "<=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

            //  Auftragsnummer von
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtOrderNumberFrom", "");
            // The order number range works the same way, inclusive and text-based, and each side
            // is optional on its own.
            clause = DataTools.gsClauseAnd(clause, "BPO.BPOrderNumber " + ">=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

            //  Auftragsnummer bis
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtOrderNumberTo", "");
            clause = DataTools.gsClauseAnd(clause, "BPO.BPOrderNumber " + "<= " + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());
            
            //  Matchcode von
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeFrom", "");
            // The matchcode range is inclusive and text-based, so "A" to "C" keeps "B..." but not
            // "CA...".
            clause = DataTools.gsClauseAnd(clause, "P.Matchcode" + ">=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

            //  Matchcode bis
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtMatchcodeTo", "");
            clause = DataTools.gsClauseAnd(clause, "P.Matchcode" + "<=" + DataTools.gsStr2Sql(sValue), sValue.bIsNotNullOrEmpty());

            // Datum von
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtDateFrom", "");
            // A date bound is used only if the text passes gbDate. Input that is not a date is
            // ignored, not treated as an error.
            if (sValue.gbDate())
            {
                System.DateTime dFrom = sValue.gdtCDate();
                // sTable is prepended to the column name and is empty by default, so the condition
                // refers to BPO.DeliveryDate as written.
                clause = DataTools.gsClauseAnd(clause, sTable + "BPO.DeliveryDate" + ">=" + DataTools.gsDate2Sql(dFrom));
            }

            // Datum bis
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtDateTo", "");
            if (sValue.gbDate())
            {
                System.DateTime dTo = sValue.gdtCDate();
                clause = DataTools.gsClauseAnd(clause, sTable + "BPO.DeliveryDate" + "<=" + DataTools.gsDate2Sql(dTo));
            }

            //  nur offene Aufträge
            sValue = XmlFunctions.gsGetXMLText(sParams, "chkAlsoClosed", "");
            // Without the chkAlsoClosed tag, only uncompleted orders whose BaseQuantity is greater
            // than ResultBaseQuantity are listed, with nulls read as 0.
            if (sValue.bIsNullOrEmpty())
                clause = DataTools.gsClauseAnd(clause, "BPO.IsCompleted=0 AND ISNULL(BPO.BaseQuantity,0)>ISNULL(BPO.ResultBaseQuantity,0) ");

            //  alle Divisions
            sValue = XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "");
            // If the chkAllDivisions tag is empty, only orders of the client's current division
            // are listed.
            if (sValue.bIsNullOrEmpty())
                clause = DataTools.gsClauseAnd(clause, "BPO.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return clause;

        }

    }
}
