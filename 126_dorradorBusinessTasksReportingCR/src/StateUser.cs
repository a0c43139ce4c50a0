/*
 * Builds a report that counts support cases per handling user, with one count column for each case
 * priority and a total column, optionally filtered by the case state in the XML parameters. The
 * header, body and footer each read the priorities from tdSupportCasePriorities ordered by
 * PriorityDesc, so their columns line up. msGetClause supplies the state filter, with a table
 * prefix that fits each query it goes into. The page count uses the same filter and page-size
 * setting as the body, so it reports how many body pages exist.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;

namespace dorrador.BusinessTasks.Reporting.CRMSupportLists
{
    public class StateUser : Reporting.wfIRptInterface.IRptInterface
    {

        /// <summary>
        /// If txtCaseState is set, its description is looked up by ID and put into the caption;
        /// otherwise the caption has no state.
        /// </summary>
        string Reporting.wfIRptInterface.IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string functionReturnValue = null;
            string sTemp = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            if (sTemp.bIsNotNullOrEmpty())
            {
                int lCaseState = DataTypeFunctions.glCInt(sTemp);
                sTemp = DataMethods.gsGetDBValue(oClientInfo, "CaseStateDesc", "tdSupportCaseStates", "CaseStateID=" + lCaseState, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                // The template with the "$1" placeholder is translated first and the state
                // description is inserted afterwards, so the dictionary entry stays the same for
                // every state.
                functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Statusübersicht nach Bearbeiter für Status $1");
                functionReturnValue = StringFunctions.Replace(functionReturnValue, "$1", sTemp, true);
            }
            else
                functionReturnValue = Dictionary.gsTranslate(oClientInfo, "Statusübersicht nach Bearbeiter");
            return functionReturnValue;
        }

        /// <summary>
        /// Every info string is empty for this report.
        /// </summary>
        string Reporting.wfIRptInterface.IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        clsRptHeader Reporting.wfIRptInterface.IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRptHeader = new clsRptHeader();
            // The "*" column holds the user; then comes one 70-wide centered column per priority,
            // in PriorityDesc order, and finally the total column.
            oRptHeader.gAddItem("*", "Bearbeiter");

            FastRecordset rsTemp;
            rsTemp = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityDesc", "tdSupportCasePriorities", "", "", "PriorityDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsTemp.EOF)
            {
                oRptHeader.gAddItem("70", rsTemp[0].sValue, wfIRptInterface.PublicEnums.wfEnumAligns.araCenter);
                rsTemp.MoveNext();
            }
            rsTemp.Close();
            oRptHeader.gAddItem("70", "Summe", wfIRptInterface.PublicEnums.wfEnumAligns.araCenter);
            oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oRptHeader;
        }

        Recordset Reporting.wfIRptInterface.IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            string sSql, sTemp;
            Recordset rsResult;
            string sPageSize = Convert.ToString(Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting));

            // Each per-priority subquery gets the state filter for its own alias sc2, joined with
            // " AND " to its other conditions.
            sTemp = msGetClause(oClientInfo, sParams, "sc2.");
            if (sTemp.bIsNotNullOrEmpty())
                sTemp = " AND " + sTemp;
            sSql = "SELECT HandlingUser, ";
            FastRecordset rsPriority = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityID", "tdSupportCasePriorities", "", "", "PriorityDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsPriority.EOF)
            {
                // Each priority adds a correlated count of cases with that priority for the
                // current group's user, and the IS NULL branch lets the group of unassigned cases
                // count itself. With two priorities of ID 3 and 1, this yields the columns pri1
                // and pri2 (named by record position), then sumall.
                sSql += "(SELECT COUNT(*) FROM tdSupportCases sc2 " +
                " WHERE (sc2.HandlingUser=sc.HandlingUser OR (sc.HandlingUser IS NULL AND sc2.HandlingUser IS NULL))" +
                " AND sc2.casepriority=" + rsPriority[0].sValue + " " + sTemp + ") as pri" + Convert.ToString(rsPriority.AbsolutePosition) + ",";
                rsPriority.MoveNext();
            }
            rsPriority.Close();
            // sumall counts the whole group, so it equals the sum of the per-priority columns only
            // if every case has a priority that is listed.
            sSql = sSql + "COUNT(*) as sumall ";
            sSql = sSql + "FROM tdSupportCases sc ";
            sTemp = msGetClause(oClientInfo, sParams, "sc.");
            if (sTemp.bIsNotNullOrEmpty())
                sSql = sSql + "WHERE " + sTemp;
            // The busiest users come first; the unassigned group sorts among them by its total.
            sSql = sSql + "GROUP BY sc.HandlingUser ORDER BY sumall DESC ";

            // The page number and the reporting page size pick one page of users from the grouped
            // query.
            rsResult = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(sPageSize), sSql);
            // NULL-Werte in das Bearbeiter-Feld durch den Text "offen" ersetzen
            while (!rsResult.EOF)
            {
                // An empty HandlingUser shows the translated word "offen"; any other value is
                // replaced by that user's description.
                if (rsResult.get_Item(0).sValue.bIsNullOrEmpty())
                    rsResult.get_Item(0).Value = Dictionary.gsTranslate(oClientInfo, "offen");
                else
                    rsResult.get_Item(0).Value = User.gsGetUserDesc(oClientInfo, rsResult.get_Item(0).sValue);
                rsResult.MoveNext();
            }
            return rsResult;
        }

        /// <summary>
        /// Footer totals are counted over all cases matching the state filter, not over the current
        /// page. The first cell holds the label, then one count per priority in header order, then
        /// the overall count.
        /// </summary>
        clsRptFooter Reporting.wfIRptInterface.IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            clsRptFooter oRptFooter = new clsRptFooter();
            string sCaseState = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            string sTemp;
            oRptFooter.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfIRptInterface.PublicEnums.wfEnumAligns.afAlignLeft);

            FastRecordset rsTemp;
            rsTemp = DataMethods.gfrsGetFastRecordset(oClientInfo, "PriorityID", "tdSupportCasePriorities", "", "", "PriorityDesc", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsTemp.EOF)
            {
                sTemp = "";
                // sTemp is reset each pass, so the state condition and that pass's priority
                // condition are the only ones in the count.
                sTemp = DataTools.gsClauseAnd(sTemp, "CaseState=" + DataTypeFunctions.glCInt(sCaseState), sCaseState.bIsNotNullOrEmpty());
                sTemp = DataTools.gsClauseAnd(sTemp, "CasePriority=" + rsTemp[0].lValue);
                oRptFooter.gAddItem(Convert.ToString(DataMethods.glGetDBCount(oClientInfo, "tdSupportCases", sTemp, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)), wfIRptInterface.PublicEnums.wfEnumAligns.araCenter);
                rsTemp.MoveNext();
            }
            rsTemp.Close();
            sTemp = "";
            sTemp = DataTools.gsClauseAnd(sTemp, "CaseState=" + DataTypeFunctions.glCInt(sCaseState), sCaseState.bIsNotNullOrEmpty());
            oRptFooter.gAddItem(Convert.ToString(DataMethods.glGetDBCount(oClientInfo, "tdSupportCases", sTemp, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)), wfIRptInterface.PublicEnums.wfEnumAligns.araCenter);
            return oRptFooter;
        }

        clsRptFooter Reporting.wfIRptInterface.IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// The body has one row per distinct HandlingUser (NULL counts as one), so counting
        /// distinct users gives the row total; the filter has no prefix because this query uses no
        /// alias.
        /// </summary>
        int Reporting.wfIRptInterface.IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lCount, lPageSize;
            string sClause = msGetClause(oClientInfo, sParams, "");
            Recordset rsTemp = DataMethods.grsGetDBRecordset(oClientInfo, "DISTINCT HandlingUser", "tdSupportCases", sClause, "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            lCount = rsTemp.RecordCount;
            rsTemp.Close();
            if (lCount <= 0)
                return 0;
            else
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Page count is rounded up: 45 users with page size 20 give (44)/20+1 = 3 pages,
                // and 0 users return 0 earlier.
                return (lCount - 1) / lPageSize + 1;
            }
        }

        #region Clauses

        /// <summary>
        /// sTable is put in front of CaseState, so "sc2." with txtCaseState "3" yields
        /// "sc2.CaseState=3"; with no state the result is empty.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams, string sTable = "")
        {
            string functionReturnValue = null;

            string sCaseState = "";
            string functionResult = "";

            sCaseState = XmlFunctions.gsGetXMLText(sParams, "txtCaseState");
            int lCaseState = DataTypeFunctions.glCInt(sCaseState);
            functionResult = DataTools.gsClauseAnd(functionResult, sTable + "CaseState=" + lCaseState, sCaseState.bIsNotNullOrEmpty());

            functionReturnValue = functionResult;
            return functionReturnValue;
        }
        #endregion

    }
}
