/*
 * Answers the tablet's "GetModuleInfo" event by filling up to two summary lines, Info1 and Info2,
 * on a DynamicObject for the module key given in sParams. OnBefore is the only handler with a
 * body. It checks the publisher and event name, then switches on the module key and calls one
 * static helper. Each helper runs counts or sums through DataMethods for the current user,
 * division or period and writes translated text with set_Prop. OnBefore catches any exception from
 * a helper and logs only its message, and it ignores the bool the helpers return.
 */
using System;
using System.Collections.Generic;
using System.Web;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;


using Dict = dorrador.Sys.Main.Dictionary;
using DTF = dorrador.Sys.Tools.DataTypeFunctions;
using SF = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.FrontendApp.AspTabletTools
{
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    /// <summary>
    /// Implements ISysEvents2. Of the three handlers, only OnBefore has a body; OnAfter and OnInfo
    /// are empty.
    /// </summary>
    public class ModuleInfoEvent : ISysEvents2
    {
        /// <summary>
        /// Every other publisher or event name leaves oParam untouched, and bCancel and sMsg are
        /// never set here. sParams carries the module key, and oParam is the object whose Info1 and
        /// Info2 properties are filled.
        /// </summary>
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            if (sPublisher == "Tablet" && sEventName == "GetModuleInfo")
            {
                // The cast runs before the try block. When oParam is null, a local object is
                // created so the helpers always have a target to write to.
                DynamicObject oDyn = (DynamicObject)oParam;
                if (oDyn == null)
                    oDyn = new DynamicObject();

                // A helper may set Info1 and then throw before it sets Info2, so a partly filled
                // object can remain after the exception is logged.
                try
                {
                    switch (sParams)
                    {
                        // These five keys and any key not listed match no helper call, so oDyn is
                        // left as it was received.
                        case "ProjectHirings":
                            break;
                        case "CustomerHirings":
                            break;
                        case "AppointmentGroup":
                            break;

                        case "Addresses":
                            break;
                        case "Products":
                            break;



                        case "Service_Cases_noParent":
                            mbGetSupportCaseInfos(oClientInfo, ref oDyn);
                            break;

                        case "Projects":
                            mbGetProjectInfos(oClientInfo, ref oDyn);
                            break;

                        case "Service":
                            mbGetServiceInfos(oClientInfo, ref oDyn);
                            break;

                        case "Opps":
                            mbGetOppsInfos(oClientInfo, ref oDyn);
                            break;

                        // Reuses the turnover summary with bRepresentative true, which narrows the
                        // sums to the representative linked to the current user's employee
                        // address.
                        case "Representatives":
                            mbGetTurnoverInfos(oClientInfo, oDyn, true);
                            break;

                        case "Internet":
                            mbGetInternetLinksInfos(oClientInfo, ref oDyn);
                            break;

                        case "SalesOrders":
                            mbGetSalesOrderInfos(oClientInfo, ref oDyn);
                            break;

                        case "Turnover":
                            mbGetTurnoverInfos(oClientInfo, oDyn);
                            break;

                        case "Finance":
                            mbGetFinanceInfos(oClientInfo, oDyn);
                            break;

                        case "Documents":
                            mbGetDocumentInfos(oClientInfo, oDyn);
                            break;

                        case "Appointments":
                            mbGetAppointmentInfos(oClientInfo, oDyn);
                            break;

                        case "Tasks":
                            mbGetTasksInfos(oClientInfo, oDyn);
                            break;

                        case "InfoMessages":
                            mbGetInfoViewInfos(oClientInfo, oDyn);
                            break;

                        case "Mail":
                            mbGetMailInfos(oClientInfo, ref oDyn);
                            break;

                    }
                }
                catch (Exception ex)
                {
                    // Only the message text is logged, not the stack trace, and the exception does
                    // not reach the event publisher.
                    oClientInfo.LogSysEvent(ex.Message);
                }



            }
        }

        /// <summary>
        /// Required by the interface; post-event processing is a no-op.
        /// </summary>
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
        }
        /// <summary>
        /// Required by the interface; info notifications are ignored.
        /// </summary>
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        private static bool mbGetProjectInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            string sTable = "tdProjects";
            string sClause = "InActive=0";
            string sFields = "ProjectNumber, StartDate";
            // Info1 becomes the translated label plus the count of tdProjects rows with
            // InActive=0, read from the wfDataSourceData source. A count of 12, for example, gives
            // "label (12)".
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "aktive Projekte") + " (" + DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*", PublicEnums.wfEnumDataSources.wfDataSourceData) + ")");
            sClause = sClause.gsClauseAnd("StartDate >= " + DateTime.Now.gs2Sql(false));

            FastRecordset rstTemp = DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return true;
        }

        /// <summary>
        /// Counts the support cases whose HandlingUser is the current user. When at least one
        /// exists, Info2 shows the newest one by ChangeDate.
        /// </summary>
        private static bool mbGetSupportCaseInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            string sTable = "tdSupportCases";

            string sFields = "CaseNumber, ChangeDate";

            // The user name is converted to an SQL literal by gsStr2Sql before concatenation. The
            // same clause drives both the count and the recordset.
            string sClause = "HandlingUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "Meine Fälle") + " (" + DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*") + ")");

            FastRecordset rstTemp = DataMethods.gfrsGetFastRecordset(oClientInfo, sFields, sTable, sClause, "", "ChangeDate desc");
            if (!rstTemp.EOF)
            {
                // Sorting by "ChangeDate desc" makes row 0 the latest case. Column 0 is CaseNumber
                // and column 1 is ChangeDate, which "dd. MMM" renders as a two-digit day, a dot
                // and the current culture's abbreviated month name.
                oDyn.set_Prop("Info2", Dict.gsTranslate(oClientInfo, "zuletzt") + ": " + rstTemp[0].sValue + " " + rstTemp[1].dtValue.ToString("dd. MMM"));
            }

            return true;
        }

        /// <summary>
        /// Counts tdSupportCasePos rows that are not completed and have BySupportMail equal to -1.
        /// Info2 narrows the same clause by PosDate. sClause itself is not reassigned, so the first
        /// count is unaffected.
        /// </summary>
        private static bool mbGetServiceInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            string sTables = " tdSupportCasePos SCP";
            string sClause = " SCP.Completed=0 AND SCP.BySupportMail=-1 ";
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "E-Mails unerledigt") + " (" + DataMethods.glGetDBCount(oClientInfo, sTables, sClause,"*") + ")");
            oDyn.set_Prop("Info2", Dict.gsTranslate(oClientInfo, "davon heute") + " (" + DataMethods.glGetDBCount(oClientInfo, sTables, sClause.gsClauseAnd("SCP.PosDate >= " + DateTime.Now.gs2Sql(false)), "*") + ")");
            return true;
        }

        /// <summary>
        /// Open opportunities, limited by the entity permission clause, give two lines. Info1 sums
        /// OrderSumInternal for the current calendar year, with no decimals and the internal
        /// currency sign. Info2 shows the earliest opportunity dated on or after now.
        /// </summary>
        private static bool mbGetOppsInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            string sClause = "tdSalesOpportunities.Completed=0";

            string sTable = "tdSalesOpportunities";
            string sField = "SUM(OrderSumInternal)";
            string sSort = "OpportunityDate";
            string sCurrUnit = Currencies.gsGetCurrSign(oClientInfo, Currencies.gsCurrUnitInternal(oClientInfo));

            // The permission clause is ANDed into sClause before either query, so both the yearly
            // sum and the next-opportunity lookup respect the user's rights on SalesOpportunities.
            string sRightsClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "SalesOpportunities", "");
            sClause = sClause.gsClauseAnd(sRightsClause);

            // The YEAR filter is passed inline and not stored in sClause, so the Info2 query is
            // not restricted to the current year.
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "Offen") + " " + DateTime.Now.Year + ": " + DataMethods.gcGetDBValue(oClientInfo, sField, sTable, sClause.gsClauseAnd("YEAR(tdSalesOpportunities.OpportunityDate) = " + DateTime.Now.Year)).gsFormatNumber(0) + " "+ sCurrUnit);

            sField = "TOP 1 OrderSumInternal, OpportunityDate, tdSalesOpportunityRatings.RatingValue, CurrUnit";
            // The inner join drops opportunities whose OpportunityRating has no matching RatingID,
            // so such rows can never be shown as the next one.
            sTable += " INNER JOIN tdSalesOpportunityRatings ON tdSalesOpportunityRatings.RatingID=tdSalesOpportunities.OpportunityRating ";
            sClause = sClause.gsClauseAnd("OpportunityDate >= " + DateTime.Now.gs2Sql(false));
            // sSort is ascending OpportunityDate and the fields start with TOP 1, so at most the
            // single earliest qualifying row is read. Column 2 is the rating value shown as a
            // percentage.
            FastRecordset rstTemp = DataMethods.gfrsGetFastRecordset(oClientInfo, sField, sTable, sClause, "", sSort);
            if (!rstTemp.EOF)
            {
                // This amount uses the internal sum and the internal currency sign.
                oDyn.set_Prop("Info2", Dict.gsTranslate(oClientInfo, "Nächste") + ": " + rstTemp[0].cValue.gsFormatNumber(0) + " " + sCurrUnit + " (" + rstTemp[2].lValue + "%)");

            }

            return true;
        }

        /// <summary>
        /// Info1 counts shared links (IsPublic=-1) and Info2 counts links whose UserName is the
        /// current user. The second clause replaces the first rather than extending it, so the
        /// user's own public links are counted in both lines.
        /// </summary>
        private static bool mbGetInternetLinksInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            string sTable = "tdInternetLinks";

            string sClause = string.Empty;
            sClause = "IsPublic=-1";
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "Gemeinsame Links") + " (" + DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*") + ")");
            sClause = "UserName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
            oDyn.set_Prop("Info2", Dict.gsTranslate(oClientInfo, " Eigene") + " (" + DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*") + ")");
            return true;
        }

        private static bool mbGetSalesOrderInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            // The current order ID comes from a client value, defaulting to 0. When no order is
            // selected, the method returns without setting either line.
            int lID = ClientValues.glGetClientValue(oClientInfo, "Tab_SalesOrders_CurrentOrderID", 0);
            if (lID == 0)
                return true;
            // Both joins are inner, so an order without a customer or an address yields EOF and
            // nothing is set.
            FastRecordset rstTemp = DataMethods.gfrsGetFastRecordset(oClientInfo, "A.Matchcode, O.OrderSumGross, O.CurrUnit",
                "tdSalesOrders O INNER JOIN tdCustomers C ON C.CustomerID=O.CustomerID INNER JOIN tdAddresses A ON A.AddressID=C.AddressID",
                "OrderID=" + lID);
            if (!rstTemp.EOF){

              oDyn.set_Prop("Info1",rstTemp[0].sValue);
              // Unlike the other amounts, the gross sum uses two decimals and the currency sign of
              // the order's own CurrUnit, not the internal currency.
              oDyn.set_Prop("Info2", Dict.gsTranslate(oClientInfo, "Summe") + ": " + rstTemp[1].cValue.gsFormatNumber(2) + " " + Currencies.gsGetCurrSign(oClientInfo, rstTemp[2].sValue));
          }
                return true;
        }

        /// <summary>
        /// Turnover from tdStatSalesDetail for the current division, limited to rows with
        /// CombinationsMark below 2. Info1 holds the current calendar month and Info2 holds the
        /// year that starts at the current period. Both amounts use the internal currency sign.
        /// </summary>
        private static bool mbGetTurnoverInfos(ClientInfo oClientInfo, DynamicObject oDyn, bool bRepresentative = false)
        {
            string sClause;

            string sSignUserArea = Currencies.gsCurrUnitInternal(oClientInfo);

            sSignUserArea = Currencies.gsGetCurrSign(oClientInfo, sSignUserArea);

            sClause = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
            sClause = DataTools.gsClauseAnd(sClause, "CombinationsMark<2");

            if (bRepresentative)
            {
                // Maps the current user account to an employee AddressID, then to a
                // RepresentativeID.
                int lAdrID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdEmployees", "UserAccount=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql()); 
                int lRepID = DataMethods.glGetDBValue(oClientInfo, "RepresentativeID", "tdRepresentatives", "AddressID=" + lAdrID);
                // Without a representative record the lookup gives 0. Using -1 instead keeps rows
                // with RepresentativeID 0 from being summed for this user.
                if (lRepID == 0) lRepID = -1;
                sClause = sClause.gsClauseAnd("RepresentativeID=" + lRepID);
            }

            int lMonth = DTF.Month(DateTime.Today);
            DateTime dtStartDate = DTF.DateSerial(DTF.Year(DateTime.Today), lMonth, 1);
            DateTime dtEndDate;
            // The month range is half-open, from day 1 of this month up to but not including day 1
            // of the next. Month 5 ends at day 1 of month 6, and month 12 rolls over to month 1 of
            // the following year.
            if (lMonth == 12)
                dtEndDate = DTF.DateSerial(DTF.Year(DateTime.Today) + 1, 1, 1);
            else
                dtEndDate = DTF.DateSerial(DTF.Year(DateTime.Today), lMonth + 1, 1);

            decimal cTurnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(Turnover)",
                "tdStatSalesDetail",
                 DataTools.gsClauseAnd(sClause, "SalesDate>=" + DataTools.gsDate2Sql(dtStartDate) + " AND SalesDate<" + DataTools.gsDate2Sql(dtEndDate)));

            // The translated template keeps $1 and $2 as placeholders. They are replaced after
            // translation by the amount with two decimals and by the currency sign.
            string sText = Dict.gsTranslate(oClientInfo, "Monat: $1 $2");
            sText = SF.Replace(sText, "$1", DTF.gsFormatNumber(cTurnover, 2), true);
            sText = SF.Replace(sText, "$2", sSignUserArea, true);

            oDyn.set_Prop("Info1", sText);


            // Integer division drops the last three digits of the current period, and appending
            // "001" rebuilds a period number. For example, 123456 / 1000 = 123, and "123" + "001"
            // gives 123001, whose date starts the range.
            int lPeriod = oClientInfo.oClientProperties.lCurrentPeriod / 1000;

            dtStartDate = Period.gdtPeriod2Date(oClientInfo, DTF.glCInt(System.Convert.ToString(lPeriod) + "001"), true);
            // The yearly range runs from that start date up to, but not including, the same date
            // one year later.
            dtEndDate = dtStartDate.AddYears(1);

            cTurnover = DataMethods.gcGetDBValue(oClientInfo, "SUM(Turnover)",
             "tdStatSalesDetail",
              DataTools.gsClauseAnd(sClause, "SalesDate>=" + DataTools.gsDate2Sql(dtStartDate) + " AND SalesDate<" + DataTools.gsDate2Sql(dtEndDate)));

            sText = Dict.gsTranslate(oClientInfo, "Jahr: $1 $2");
            sText = SF.Replace(sText, "$1", DTF.gsFormatNumber(cTurnover, 2), true);
            sText = SF.Replace(sText, "$2", sSignUserArea, true);

            oDyn.set_Prop("Info2", sText);

            return true;
         
        }

        /// <summary>
        /// Open debtor and creditor balances for the current division, summing invoiced minus paid
        /// internal amounts over items that are not completed and not waiting. Each line is set
        /// only when its sum is non-zero. The prefixes are fixed text and are not passed through
        /// translation.
        /// </summary>
        private static bool mbGetFinanceInfos(ClientInfo oClientInfo, DynamicObject oDyn)
        {
            string sClause;

            string sSignUserArea = Currencies.gsCurrUnitInternal(oClientInfo);

            sSignUserArea = Currencies.gsGetCurrSign(oClientInfo, sSignUserArea);

            
            sClause = "Completed=0 AND WaitState=0 AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
            decimal cValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(SumInvoicedInternal-SumPayedInternal)",
                "tdOpenItemsDebtMain",
                 sClause);
            if (cValue != 0)
                oDyn.set_Prop("Info1", "Deb: +" + DTF.gsFormatNumber(cValue, 2) + " " + sSignUserArea);

            // The same filter is rebuilt because the creditor table uses the same column names as
            // the debtor table.
            sClause = "Completed=0 AND WaitState=0 AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr;
          cValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(SumInvoicedInternal-SumPayedInternal)",
                 "tdOpenItemsCredMain",
                  sClause);

          if (cValue != 0)
              oDyn.set_Prop("Info2", "Kred: -" + DTF.gsFormatNumber(cValue, 2) + " " + sSignUserArea);
           
        
            return true;

        }

        /// <summary>
        /// Only Info1 is set: the number of non-system documents the permission clause allows the
        /// user to see.
        /// </summary>
        private static bool mbGetDocumentInfos(ClientInfo oClientInfo, DynamicObject oDyn)
        {


            string sClause = "SystemDoc=0";
            sClause = sClause.gsClauseAnd(EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Documents", ""));

            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "Dokumente") + " (" + DataMethods.glGetDBCount(oClientInfo, "tdDocuments", sClause, "*") + ")");
            return true;
        }

        private static bool mbGetAppointmentInfos(ClientInfo oClientInfo, DynamicObject oDyn)
        {

            // The window starts five minutes before now and spans one day, so an appointment that
            // has just begun still counts as open.
            DateTime minDate = DateTime.Now.AddMinutes(-5);
            DateTime maxDate = minDate.AddDays(1);

            int lResourceID = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "UserInitials=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser));
            // Finds the resource whose UserInitials equals the current user name. If there is
            // none, the method returns false and no line is set.
            if (lResourceID == 0) return false;
            string sSort = "MIN(TaskDate) desc, MIN(TaskTimeFrom) desc";
            // Every column except TaskID is aggregated, so a task joined to several allocation
            // rows yields one row, and RecordCount counts tasks rather than allocations.
            string sFields = "TaskID AS RowID, MIN(TaskDate), MAX(TaskDueDate) , MIN(TaskDesc), MIN(TaskLocation)";
            string sTables = "tsTasks  INNER JOIN tdResourceAllocation ON tdResourceAllocation.AllocationPlanID=tsTasks.ResourcePlanningID";
            string sClause = "ResourceID=" + lResourceID;
            // A task is included when it overlaps the window: its due date is not before the
            // window start, and its start date is not after the window end.
            sClause = DataTools.gsClauseAnd(sClause, "TaskDueDate>=" + DataTools.gsDate2Sql(minDate));
            sClause = DataTools.gsClauseAnd(sClause, "TaskDate<=" + DataTools.gsDate2Sql(maxDate));

            // Fetches page 1 with up to 999 rows, so the count shown cannot exceed that page size.
            Recordset rstTemp = DataMethods.grsGetDBRecordsetPage(oClientInfo,  1, 999, sFields, sTables, sClause, "TaskID",sSort);
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "offene Termine heute") + " (" + rstTemp.RecordCount + ")");
            if (!rstTemp.EOF)
            {
               
                // Because of the descending sort, the first row is the task with the latest start.
                // Column 1 is MIN(TaskDate) shown as HH:mm, and column 3 is MIN(TaskDesc).
                oDyn.set_Prop("Info2", rstTemp[1].dtTimeValue.ToString("HH:mm") + " " + rstTemp[3].sValue);
            }
            rstTemp.Close();
            return true;
        }

        private static bool mbGetTasksInfos(ClientInfo oClientInfo, DynamicObject oDyn)
        {
            int lClosed; int lOpenTasks; int lReadenTasks;

            string sTable = "tsTasks ";

            string sClause;
            DateTime dtFrom = DateTime.Today;
            string sText;

            // A WorkplaceTaskCountMode preference of 0 selects the unread-and-due display. Any
            // other value selects the due-and-open display.
            bool bTaskCountModeNotDone = User.glGetUserPreference(oClientInfo, "WorkplaceTaskCountMode", false, false, 0) == 0;
            string sUser = oClientInfo.oClientProperties.sCurrentUser;

            string sTeamUser = "";

            string sTaskTeams = dorrador.BusinessTasks.Base.General.TaskTools.gsGetUserTaskTeams(oClientInfo, sUser);

            // sTaskTeams is inserted as-is inside IN (...), so it must already be an SQL value
            // list. Team tasks are those with UserName '*'.
            if (sTaskTeams.bIsNotNullOrEmpty())
                sTeamUser = " OR (tsTasks.UserName='*' AND tsTasks.TaskTeam IN (" + sTaskTeams + ")) ";

            // Tasks with a ResourcePlanningID belong to appointments and are excluded, and only
            // tasks not yet done are counted.
            sClause = "(UserName=" + DataTools.gsStr2Sql(sUser) + sTeamUser + ") AND ResourcePlanningID IS NULL ";
            sClause = DataTools.gsClauseAnd(sClause, "TaskDone=0");

            // DISTINCT TaskID is counted so that each task is counted only once.
            lOpenTasks = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "DISTINCT TaskID");

            // then the filter for tommorrow
            sClause = DataTools.gsClauseAnd(sClause, "TaskDueDate<" + DataTools.gsDate2Sql(dtFrom.AddDays(1)));

            // The due-date filter is now part of sClause, so lClosed counts open tasks due before
            // tomorrow, and every later count builds on that narrower clause.
            lClosed = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "DISTINCT TaskID");

            if (bTaskCountModeNotDone)
            {
                // Keeps tasks with no tsTaskReads row of non-zero ReadState for this user. Because
                // this is ANDed onto the due clause, lReadenTasks counts unread tasks among the
                // due ones only.
                sClause = sClause.gsClauseAnd(" NOT EXISTS(SELECT ReadID FROM tsTaskReads WHERE tsTaskReads.TaskID=tsTasks.TaskID AND tsTaskReads.ReadState<>0 AND tsTaskReads.UserName=" + sUser.gs2Sql() + " )");
                lReadenTasks = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "DISTINCT TaskID");

                // Each line is set only when its count is positive, so an empty category leaves
                // the property unset rather than showing zero.
                if (lReadenTasks > 0)
                {
                     sText = Dict.gsTranslate(oClientInfo, "Ungelesen ($1)");
                    sText = SF.Replace(sText, "$1", lReadenTasks, true);
                    oDyn.set_Prop("Info1", sText);
                }

                if (lClosed > 0)
                {
                     sText = Dict.gsTranslate(oClientInfo, "Fällig ($1)");
                    sText = SF.Replace(sText, "$1", lClosed, true);
                    oDyn.set_Prop("Info2", sText);
                }
            }
            else
            {
                if (lClosed > 0)
                {
                     sText = Dict.gsTranslate(oClientInfo, "fällige Aufgaben ($1)");
                    sText = SF.Replace(sText, "$1", lClosed, true);
                    oDyn.set_Prop("Info1", sText);
                }
                if (lOpenTasks > 0)
                {

                    sText = Dict.gsTranslate(oClientInfo, "offene Aufgaben ($1)");
                    sText = SF.Replace(sText, "$1", lOpenTasks, true);
                    oDyn.set_Prop("Info2", sText);
                }
            }



            return true;
        }

        private static bool mbGetInfoViewInfos(ClientInfo oClientInfo, DynamicObject oDyn)
        {
            string sTable;
            int lMessageCount, lNewMessageCount;
            string sClause;

            string sUser = oClientInfo.oClientProperties.sCurrentUser;
            

            // Active info messages not hidden by the user. The per-user read row is left-joined,
            // so a missing row (NULL) counts as not hidden and, below, as not read.
            sClause = "m.InActive=0";
            sClause = sClause.gsClauseAnd("(mr.HideMessage=0 OR mr.HideMessage IS NULL)");

            string sGroups;
            sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, "", false, true);

            // A message qualifies if it names the user directly or, when the user has groups, one
            // of those groups. sGroups is inserted as-is into IN (...).
            if (sGroups.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("(EXISTS(SELECT * FROM tdInfoMessageUsers mu WHERE mu.MessageID=m.MessageID AND mu.UserName=" + DataTools.gsStr2Sql(sUser) + ") OR EXISTS(SELECT * FROM tdInfoMessageUserGroups mg WHERE mg.MessageID=m.MessageID AND mg.UserGroupName IN (" + sGroups + ")))" );
            else
                sClause = sClause.gsClauseAnd("EXISTS(SELECT * FROM tdInfoMessageUsers mu WHERE mu.MessageID=m.MessageID AND mu.UserName=" + DataTools.gsStr2Sql(sUser) + ")");
            

            // The read-row join is restricted to the current user in its ON condition, so other
            // users' read rows never match.
            sTable = "tdInfoMessages m LEFT JOIN tdInfoMessageReads mr ON m.MessageID=mr.MessageID AND mr.UserName=" + DataTools.gsStr2Sql(sUser);
            lMessageCount = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*");

            // The unread count reuses the full clause plus the read filter, so it is always a
            // subset of the total count.
            sClause = sClause.gsClauseAnd("(mr.MessageRead=0 OR mr.MessageRead IS NULL)");
            lNewMessageCount = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "*");

            // Info1 shows unread messages and Info2 shows the total, each only when positive.
            if (lNewMessageCount>0) {
                string sText = Dict.gsTranslate(oClientInfo, "ungelesene News ($1)");
                sText = SF.Replace(sText, "$1", lNewMessageCount, true);
                oDyn.set_Prop("Info1", sText);
            }

            if(lMessageCount>0){
                string sText = Dict.gsTranslate(oClientInfo, "News gesamt ($1)");
                sText = SF.Replace(sText, "$1", lMessageCount, true);
                oDyn.set_Prop("Info2", sText );
            }
          

            return true;

        }

        private static bool mbGetMailInfos(ClientInfo oClientInfo, ref DynamicObject oDyn)
        {
            int lFolderID;
            string sClause;


            // This fragment is appended to the LEFT JOIN's ON condition, not the WHERE clause.
            // Only the current user's read rows join, and mails without such a row are still
            // listed.
            sClause = " AND UserInitials = " + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();


            // The folder comes from the WorkplaceMailCountFolder preference. If it is 0, the
            // user's first POP3 or IMAP folder from glGetDBValue is used. If no such folder
            // exists, the method returns false and nothing is set.
            lFolderID = User.glGetUserPreference(oClientInfo, "WorkplaceMailCountFolder", false, false, 0);
            if (lFolderID == 0)
            {

                lFolderID = DataMethods.glGetDBValue(oClientInfo, "MailFolderID", "tdMailFolders","MailFolderType IN ('mfPOP3','mfIMAP') AND Owner="+ oClientInfo.oClientProperties.sCurrentUser.gs2Sql());
                if (lFolderID == 0) return false;
            }

            string sClause2 = "FolderID = " + lFolderID;

            string sTable = "tdMailInfos "
            + " LEFT JOIN tdMailReads ON tdMailInfos.MailID = tdMailReads.MailID" + sClause;

            // Info1 counts the mails in the folder with PriorityID above 0.
            int lCount = DataMethods.glGetDBCount(oClientInfo, sTable, sClause2 + " AND PriorityID > 0 ", "*");
       
            oDyn.set_Prop("Info1", Dict.gsTranslate(oClientInfo, "Nachverfolgung") + " (" + lCount + ")");

            // Adding ReadDate IS NOT NULL to the ON condition means only dated read rows join.
            // Subtracting the joined read IDs from all mail IDs then gives the unread count: for
            // example, 10 mails of which 7 have a dated read row gives 10 - 7 = 3.
            lCount = DataMethods.glGetDBValue(oClientInfo, "COUNT(tdMailInfos.MailID) - COUNT(tdMailReads.MailID)", sTable + " AND ReadDate IS NOT NULL", sClause2);
            oDyn.set_Prop("Info2", Dict.gsTranslate(oClientInfo, "Ungelesen") + " (" + lCount + ")");

            return true;
        }
    }
}
