/*
 * Lists support cases for a project as a paged report with a fixed caption and five columns.
 * grsGetRptBody fetches one page filtered by msGetClause and sorted by cboOrderBy, then swaps each
 * change-user code for that user's description. glGetRptPageCount counts tdSupportCases rows under
 * the same clause and rounds up to whole pages. The info string is empty and both footers are
 * null.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{
    public class SupportProjectsList : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {

            return Dictionary.gsTranslate(oClientInfo, "Supportfälle für Projekt");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            //Gibt die Spaltenbeschriftungen und -breiten zurück
            oRptHeader.gAddItem("100", "FallNr", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("100", "Kategorie", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("100", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("70", "Letzte Änderung", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gAddItem("70", "Bearbeiter", wfIRptInterface.PublicEnums.wfEnumAligns.alLeft);
            oRptHeader.gbTranslateDescriptions(oClientInfo);

            return oRptHeader;
        }

        public dorrador.Sys.Data.Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            String sFields, sFrom, sClause, sOrderBy;
            Recordset rsData;

            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            // Felder, die abgefragt werden sollen

            sFields = "CaseID AS EntitySupportCases, sc.CaseNumber, sd.CategoryDESC, sc.CaseDesc, sc.ChangeDate, " +
                        " sc.ChangeUser AS UserName ";

            // The join uses Category1 only, so each row shows at most the first category's
            // description.
            sFrom = "tdSupportCases sc " + //alias definieren, weil in order by feld "tdsupportcases.caseid" aufgeführt ist (Fehler)
                    " LEFT JOIN tdSupportCategories sd ON sd.CategoryID = sc.Category1 ";

             // Where-Bedingungen
            sClause = msGetClause(oClientInfo, sParams);

            //..sortierung mit Select-Befehl mitgeben
            sOrderBy = XmlFunctions.gsGetXMLText(sParams, "cboOrderBy");
            // Only word characters, dots, whitespace, commas and square brackets are accepted in
            // the order text; any other character drops the sort entirely.
            if (!System.Text.RegularExpressions.Regex.IsMatch(sOrderBy ?? "", @"^[\w\.\s,\[\]]*$")) sOrderBy = "";
            
            rsData = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, Convert.ToInt32(sPageSize), sFields, sFrom, sClause, "", sOrderBy);

            // User-Beschreibung holen
            while (rsData.EOF == false)
            {
                // UserName starts out as the ChangeUser code and is overwritten with the
                // description, one lookup per row. MoveFirst afterwards rewinds the recordset so
                // the caller reads from the first row.
                rsData["UserName"].Value = User.gsGetUserDesc(oClientInfo, rsData["UserName"].sValue);
                rsData.MoveNext();
            }
            rsData.MoveFirst();

            return rsData;

            
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount;
            
            String sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sClause = " WHERE " + sClause;

            // Unlike the body, this count uses the bare table name with no alias or join, and the
            // clause names its columns without a prefix. Pages round up: 51 rows at page size 50
            // give 50/50+1 = 2.
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdSupportCases " + sClause);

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
        /// Adds ChangeUser, ProjectID and CasePriority conditions, each only when its parameter is
        /// non-empty. All three values are quoted with gsStr2Sql. A priority of "-1" is skipped,
        /// which leaves priority unfiltered.
        /// </summary>
        private String msGetClause(ClientInfo oClientInfo, String sParams, String sTable="")
        {
            String sSql = "",sValue;

            // Erstell-User
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtEditor");
            sSql = sSql.gsClauseAnd("ChangeUser=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            // ProjektID
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtProjectID");
            sSql = sSql.gsClauseAnd("ProjectID=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            //priorität
            sValue = XmlFunctions.gsGetXMLText(sParams, "txtCasePriority");
            if(sValue != "-1")
                sSql = sSql.gsClauseAnd("CasePriority=" + sValue.gsStr2Sql(), sValue.bIsNotNullOrEmpty());

            return sSql;

        }
    }
}
