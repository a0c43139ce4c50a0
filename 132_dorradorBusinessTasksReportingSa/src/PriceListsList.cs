/*
 * Builds the price list report as an IRptInterface implementation. The caption, header and page
 * count come from their own methods, and the body returns one page of tdPriceLists rows. The body
 * and the page count both take their filter from msGetClause, so the pages they count are the
 * pages the body returns. After the query, the body loop turns numeric codes into translated text
 * and looks up the action list name for each row, then rewinds the recordset.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using static dorrador.Sys.Permissions.EntityPermissions;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Xml.XmlFunctions;
using static dorrador.Sys.Main.Dictionary;
using static dorrador.Sys.Main.Settings;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesBasics
{
    [ProgId("PriceListsList_NET.PriceListsList")]
    public class PriceListsList : IRptInterface
    {

        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return gsTranslate(oClientInfo, "Preislistenliste");
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams,
           wfEnumRptInfoStrings nInfoString)
        {
            // No info string is supplied, whatever nInfoString asks for.
            return "";
        }

        // kein String in sParams
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            // The eight captions follow the order of the SELECT columns PriceListDesc through
            // PriceDecimals, so adding or moving a body column needs a matching entry here.
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("*", "Bezeichnung");
            oHeader.gAddItem("70", "Typ");
            oHeader.gAddItem("120", "Aktionsliste");
            oHeader.gAddItem("90", "Gültig Von");
            oHeader.gAddItem("90", "Gültig Bis");
            oHeader.gAddItem("70", "Preisk.");
            oHeader.gAddItem("30", "WKz");
            oHeader.gAddItem("50", "Dezimalstellen", wfEnumAligns.wfRptAlignRight);
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsBodyRecordset;
            string myStrSQLStatement;
            string sPageSize;
            string myStrWhere;
            string myStrOrderBy;
            string sInactiv = gsTranslate(oClientInfo, "Inaktiv");
            sPageSize = Convert.ToString(glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting));
            // The sort expression comes straight from the form parameters.
            myStrOrderBy = gsGetXMLText(sParams, "cboOrder");
            // Form sort values refer to the table as "$1."; that prefix is rewritten to the "pl"
            // alias used in the FROM clause.
            myStrOrderBy = Replace(myStrOrderBy, "$1.", "pl."); // Alias!!!
            // Any sort text with characters other than word characters, whitespace, dots, commas
            // or square brackets is replaced by sorting on pl.PriceListID; an empty or missing
            // value also falls back to it.
            if (!System.Text.RegularExpressions.Regex.IsMatch(myStrOrderBy ?? "", @"^[\w\s.,\[\]]+$"))
                myStrOrderBy = "pl.PriceListID";
            myStrWhere = msGetClause(oClientInfo, sParams);
            // msGetClause returns an empty string when no filter applies, so the WHERE keyword is
            // only added when there is something to follow it.
            if(dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(myStrWhere)) myStrWhere = " WHERE " + myStrWhere;

            // PriceListType and PriceDecimals are cast to varchar, and ActionPriceList and
            // PriceType start as empty varchar(50) columns, so the loop below can write translated
            // text into them. The HIDDEN columns carry the raw values the loop reads.
            myStrSQLStatement = "SELECT pl.PriceListID as EntityPriceLists" +
                 ", pl.PriceListDesc" +
                ", convert(varchar(20),pl.PriceListType) as PriceListType" +
                ", CONVERT(VARCHAR(50), '') as ActionPriceList" +
                ", pl.ValidFrom, pl.ValidTo" +
                ", CONVERT(VARCHAR(50), '') as PriceType" +
                ", pl.CurrUnit" +
                ", convert(varchar(20),pl.PriceDecimals) as PriceDecimals" +
                ", pl.ActionPriceList as HIDDENActionPriceList" +
                ", pl.PriceType as HIDDENPriceType" +
                ", pl.Inactive as HIDDENInActive" +
                " FROM tdPriceLists as pl" +
                myStrWhere +
                " ORDER BY " + myStrOrderBy;

            rsBodyRecordset = grsGetDBRecordsetPageDirect(oClientInfo, lPage,
               Convert.ToInt32(sPageSize), myStrSQLStatement);

            // This is recorded before the loop, because the loop always ends at EOF and MoveFirst
            // is only called when there is a row to go back to.
            bool bHasRows = !rsBodyRecordset.EOF;
            // Convert number values to strings
            while (!rsBodyRecordset.EOF)
            {
                // Type 0 becomes "Standard" and 1 becomes "Aktion"; any other code stays as its
                // number text.
                switch (rsBodyRecordset.get_Fields("PriceListType").lValue)
                {
                    case 0:
                        rsBodyRecordset.get_Fields("PriceListType").Value = gsTranslate(oClientInfo, "Standard");
                        break;
                    case 1:
                        rsBodyRecordset.get_Fields("PriceListType").Value = gsTranslate(oClientInfo, "Aktion");
                        break;
                }

                // Action pricelist description
                if (!IsDBNull(rsBodyRecordset.get_Fields("HIDDENActionPriceList").Value))
                    rsBodyRecordset.get_Fields("ActionPriceList").Value = gsGetDBValue(oClientInfo, "PriceListDesc",
                       "tdPriceLists", "PriceListID=" + rsBodyRecordset.get_Fields("HIDDENActionPriceList").lValue);


                // A price type of -1 shows as gross and 0 as net; other values leave the column
                // empty.
                switch (rsBodyRecordset.get_Fields("HIDDENPriceType").lValue)
                {
                    case -1:
                        rsBodyRecordset.get_Fields("PriceType").Value = gsTranslate(oClientInfo, "Brutto");
                        break;
                    case 0:
                        rsBodyRecordset.get_Fields("PriceType").Value = gsTranslate(oClientInfo, "Netto");
                        break;
                }

                // A decimals value of -1 is shown as the translated "Wie Währung" text instead of
                // the number.
                if (rsBodyRecordset.get_Fields("PriceDecimals").nValue == -1)
                    rsBodyRecordset.get_Fields("PriceDecimals").Value = gsTranslate(oClientInfo, "Wie Währung");

                // This runs after the type switch, so for inactive lists the "Inaktiv" text
                // overwrites the translated type.
                if (rsBodyRecordset.get_Item("HIDDENInActive").bValue) rsBodyRecordset.get_Item("PriceListType").Value = sInactiv;

                rsBodyRecordset.MoveNext();
            }

            if (bHasRows) rsBodyRecordset.MoveFirst();
            return rsBodyRecordset;

        }


        /// <summary>
        /// The report has no page footer.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }


        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lPageCount = 0;
            int lRecordCount;
            string myStrWhere;
            string myStrFrom;

            // Get Pagesize
            lPageSize = glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // The same filter as the body is used, so the count matches the rows the body pages
            // through.
            myStrWhere = msGetClause(oClientInfo, sParams);

            myStrFrom = " tdPriceLists as pl";


            lRecordCount = glGetDBCount(oClientInfo, myStrFrom, myStrWhere);
            if (lRecordCount > 0)
            {
                // The division rounds up. For example, 45 records with a page size of 20 give (45
                // - 1) / 20 + 1 = 3 pages, and 40 records give 39 / 20 + 1 = 2. With no records
                // the count stays 0.
                lPageCount = (lRecordCount - 1) / lPageSize + 1;
            }

            return lPageCount;
        }


        /// <summary>
        /// The report has no group footer either.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        ///  <summary>
        /// Erstellt den Where-Teil für die Datenbankabfrage.
        /// </summary>
        /// <param name="sParams"> enthält die Sachen vom Formular-XML mit dem Wert </param>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            // Each filter is joined to the clause with gsClauseAnd. If no filter applies, the
            // clause stays empty.
            string sClause = "";

            // WHERE-Clause für Preislistentyp einfügen
            string sPriceListType;
            sPriceListType = gsGetXMLText(sParams, "cboPriceListType");
            // The type is converted with glCInt before it is written into the clause, so only a
            // number reaches the SQL text.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPriceListType))
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "pl.PriceListType = " + glCInt(sPriceListType));

            string sCurrency;
            sCurrency = gsGetXMLText(sParams, "cboCurrency");
            // The currency is a text value, so gs2Sql turns it into an SQL literal.
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sCurrency))
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "pl.CurrUnit = " + sCurrency.gs2Sql());

            // A missing checkbox value defaults to "0", which leaves the validity filter off.
            var bValidOnly = gbCBool(gsGetXMLText(sParams, "chkValidPrices", "0"));
            if (bValidOnly)
            {
                // A null ValidFrom or ValidTo counts as an open end. For example, a list with no
                // ValidFrom and a ValidTo of yesterday fails all four branches and is excluded,
                // while one with both dates null always passes.
                string sValidClause = "((ValidFrom is null  and ValidTo is null)" +
                   "or (ValidFrom is null   and ValidTo >= $1)" +
                   "or (ValidFrom <= $1 and ValidTo is null)" +
                   "or (ValidFrom <= $1 and ValidTo >= $1))";
                sValidClause = Replace(sValidClause, "$1", DateTime.Today.gsDate2Sql());
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sValidClause);

                // Asking for valid prices only also drops inactive lists.
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, "Inactive=0");
            }

            string myStrPermissionClause;
            myStrPermissionClause = gsGetEntityPermissionClause(oClientInfo, "PriceLists");
            if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(myStrPermissionClause))
            {
                // The permission clause refers to the full table name, but the query aliases the
                // table as "pl", so the prefix is rewritten to match.
                myStrPermissionClause = Replace(myStrPermissionClause, "tdPriceLists.", "pl.");
                sClause = dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, myStrPermissionClause);
            }

            return sClause;
        }


    }
}
