/*
 * Static helper methods for employee leave requests, built on single-value queries and recordsets
 * through DataMethods and DataMethods2. They cover reading absence-type flags, counting working
 * absence days per calendar year, keeping the vacation balance rows in tdEmployeeVacations
 * consistent, and creating tasks and appointments for approvals and decisions. The day counting
 * goes glGetEmployeeTimeModel, then one EmployeeAbsenceDay per date, then
 * gDicSplitAbsenceDaysByYear. Balance changes go glCreditAbsenceDays, then
 * glUpdateEmployeeVacationBaseData, then mCorrectVacations, which carries remaining days forward
 * into every later year. Nothing is cached between calls: each method reads what it needs from the
 * database through the passed ClientInfo.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.BusinessTasks.HRMEmployeeAbsences
{

    /// <summary>
    /// Holds no instance state; every member is static, and the database connection and current
    /// user name both come from the ClientInfo argument.
    /// </summary>
    public class EmployeeAbsencesTools
    {
        #region Berechnungsmethoden

        /// <summary>
        /// berechnet verbleibende Abwesenheitstage
        /// </summary>
        /// <param name="lOldVal"></param>
        /// <param name="lAbsenceDayCount"></param>
        /// <returns></returns>
        internal static decimal gcCalcRemainingAbsenceDays(decimal lOldVal, decimal lAbsenceDayCount)
        {
            decimal cResult;            
            // Plain subtraction with no floor, so the result can go negative; for example 30 minus
            // 2.5 gives 27.5, and 2 minus 3 gives -1.
            cResult = lOldVal - lAbsenceDayCount;
            return cResult;
        }

        /// <summary>
        /// berechnet genommene Urlaubstage
        /// </summary>
        /// <param name="lOldVal"></param>
        /// <param name="lAbsenceDayCount"></param>
        /// <returns></returns>
        internal static decimal gcCalcVacationDaysTaken(decimal lOldVal, decimal lAbsenceDayCount)
        {
            decimal cResult;
            // Plain addition of the absence days to the days already taken; for example 10 plus
            // 2.5 gives 12.5.
            cResult = lOldVal + lAbsenceDayCount;            
            return cResult;
        }
        #endregion

        #region Datenbank
        /// <summary>
        /// Bestimmt ob die Abwesenheit aufgerechnet werden soll
        /// 
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lAbsenteeismTypeID"></param>
        /// <returns></returns>
        internal static bool gbSubstractFromTotal(ClientInfo oClientInfo, int lAbsenteeismTypeID)
        {
            bool bSubst;
            // Type ID 0 returns false without querying, so a request with no absence type is never
            // treated as counting against the total.
            if (lAbsenteeismTypeID == 0) return false;
            // Reads the SubstractFromTotal flag of that type and falls back to false when no type
            // row matches.
            bSubst = DataMethods.gbGetDBValuePQ(oClientInfo, "SubstractFromTotal", "tdAbsenteeismTypes",
                                                "AbsenteeismTypeID=@AbsenteeismTypeID", new QueryParams("AbsenteeismTypeID", lAbsenteeismTypeID),
                                                false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return bSubst;
        }

        /// <summary>
        /// Gives the raw integer form of the same SubstractFromTotal flag; the queries in this
        /// class compare it with -1 (as in glSetApprovedVacationDays and
        /// gcGetApprovedSpecialLeaveDays), so callers can pass the value on into such filters.
        /// </summary>
        public static int glSubstractFromTotal(ClientInfo oClientInfo, int lAbsenteeismTypeID)
        {
            int lSubst;
            // Type ID 0 short-cuts to 0, which is also the value returned when no type row
            // matches.
            if (lAbsenteeismTypeID == 0) return 0;
            lSubst = DataMethods.glGetDBValuePQ(oClientInfo, "SubstractFromTotal", "tdAbsenteeismTypes",
                                                "AbsenteeismTypeID=@AbsenteeismTypeID", new QueryParams("AbsenteeismTypeID", lAbsenteeismTypeID),
                                                0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lSubst;
        }

       /// <summary>
       /// bestimmt ob es eine spezielle Abwesenheit ist und nicht abgerechnet werden kann
       /// </summary>
       /// <param name="oClientInfo"></param>
       /// <param name="lAbsenteeismTypeID"></param>
       /// <returns></returns>
        internal static bool gbIsSpecialLeave(ClientInfo oClientInfo, int lAbsenteeismTypeID)
        {
            bool bRes;
            if (lAbsenteeismTypeID == 0) return false;
            // Type ID 0 returns false before this lookup; a missing type row also yields false
            // through the default argument.
            bRes = DataMethods.gbGetDBValuePQ(oClientInfo, "IsSpecialLeave", "tdAbsenteeismTypes",
                                             "AbsenteeismTypeID=@AbsenteeismTypeID", new QueryParams("AbsenteeismTypeID", lAbsenteeismTypeID),
                                             false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return bRes;
        }

        /// <summary>
        /// Reads the IsAbsenceReplacementRequired flag of the absence type; it follows the same
        /// pattern as gbIsSpecialLeave, with false for type 0 or for no matching row.
        /// </summary>
        internal static bool gbIsAbsenceReplacementRequired(ClientInfo oClientInfo, int lAbsenteeismTypeID)
        {
            bool bIsAbsRep;
            if (lAbsenteeismTypeID == 0) return false;
            bIsAbsRep = DataMethods.gbGetDBValuePQ(oClientInfo, "IsAbsenceReplacementRequired", "tdAbsenteeismTypes",
                                             "AbsenteeismTypeID=@AbsenteeismTypeID", new QueryParams("AbsenteeismTypeID", lAbsenteeismTypeID),
                                             false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return bIsAbsRep;
        }
        
        #endregion

        #region Versenden von Nachrichten
        /// <summary>
        /// Creates a task for the employee who must act on a leave request. lEmployeeID is the
        /// recipient, and the requester is read from the request row itself.
        /// </summary>
        internal static int glCreateAbsenceApprovalTask(ClientInfo oClientInfo,
                                                        int lEmployeeID,
                                                        int lEmployeeLeaveRequestsID)
        {
            // An employee ID of 0 returns -1 before any query runs or any task is created.
            if (lEmployeeID == 0) return -1;
            int lRequestingEmpID;
            // Finds who filed the request; 0 comes back when the request ID does not exist, and
            // the name lookup below then finds nothing and yields an empty string.
            lRequestingEmpID = DataMethods.glGetDBValuePQ(oClientInfo, "EmployeeID", "tdEmployeeLeaveRequests",
                "EmployeeLeaveRequestsID=@EmployeeLeaveRequestID",
                new QueryParams("EmployeeLeaveRequestID", lEmployeeLeaveRequestsID), 0,
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sUserAccount;
            string sUserName;

            // The display name prefers the address Matchcode and uses Name1 only when Matchcode is
            // NULL, because of COALESCE. An empty Matchcode is not NULL, so it still wins over
            // Name1.
            sUserName = DataMethods.gsGetDBValuePQ(oClientInfo, "COALESCE(tdAddresses.Matchcode,tdAddresses.Name1)", "tdEmployees Join tdAddresses On tdAddresses.AddressID = tdEmployees.AddressID",
                "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lRequestingEmpID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The task is addressed by user account, not by employee ID, so an employee without a
            // UserAccount receives a task with an empty UserName.
            sUserAccount = DataMethods.gsGetDBValuePQ(oClientInfo, "UserAccount", "tdEmployees",
                "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lEmployeeID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The task is created new, filled through oMember properties, then saved; gbNew must
            // run before the set_Prop calls.
            var oTask = new BusinessTasks.Base.General.Task();
            oTask.gbNew(oClientInfo);
            oTask.oMember.set_Prop("UserName", sUserAccount);
            oTask.oMember.set_Prop("TaskDesc", string.Format("{0}: {1}.", Dictionary.gsTranslate(oClientInfo,
                "Eine neuer Abwesenheitsantrag liegt vor"), sUserName));            
            oTask.oMember.set_Prop("TaskDate", DateTime.Today);
            oTask.oMember.set_Prop("TaskDueDate", DateTime.Today);
            // Task type 2 is also used for decision notifications in
            // glAbsenceDecissionNotificationTask, while appointments use type 5.
            oTask.oMember.set_Prop("TaskType", 2);
            // The command string links the task back to the leave request, for example
            // "EmployeeLeaveRequests;42" for request 42.
            oTask.oMember.set_Prop("TaskCommand", "EmployeeLeaveRequests;" + lEmployeeLeaveRequestsID.ToString());
             oTask.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);            
            // The return value is whatever glSave reports for the new task.
            return oTask.glSave(oClientInfo, false);
        }

        /// <summary>
        /// Shared by both appointment creators below: builds an appointment of type 5 for one user
        /// and attaches exactly one resource.
        /// </summary>
        internal static int glCreateAppointment(ClientInfo oClientInfo,
                                                        string sUser,
                                                        string sTaskDesc,
                                                        DateTime dtTaskDate,
                                                        DateTime dtTaskDueDate, int lResourceID)
        {
            var oAppointment = new BusinessTasks.Base.General.Appointment();
            oAppointment.gbNew(oClientInfo);
            oAppointment.oMember.set_Prop("UserName", sUser);
            oAppointment.oMember.set_Prop("TaskDesc", sTaskDesc);
            oAppointment.oMember.set_Prop("TaskDate", dtTaskDate);
            oAppointment.oMember.set_Prop("TaskDueDate", dtTaskDueDate);
            oAppointment.oMember.set_Prop("TaskType", 5);
            var oTaskRes = new BusinessTasks.Base.General.AppointmentResource();
            oTaskRes.lResourceID = lResourceID;
            // The resource must be added before glSave so it is stored together with the
            // appointment.
            oAppointment.AppointmentResources.bAdd(oTaskRes, -1);
            return oAppointment.glSave(oClientInfo, false, false);
        }
        /// <summary>
        /// Places the absence in the calendar of a resource. lEmployeeID only matters when no
        /// resource is given, and the text names the requester of the leave request together with
        /// the short status text for lRequestStatus.
        /// </summary>
        public static int glCreateAppointmentForApprovedAbsence(ClientInfo oClientInfo,
                                                        int lEmployeeLeaveRequestsID,
                                                        int lEmployeeID, 
                                                        DateTime dtTaskDate, 
                                                        DateTime dtTaskDueDate,
                                                        int lResourceID,
                                                        int lRequestStatus)
        {
            string sUser;
            int lRequestingEmpID;
            // Looks up the requester from the request; the display name then uses the same
            // Matchcode/Name1 rule as the approval task.
            lRequestingEmpID = DataMethods.glGetDBValuePQ(oClientInfo, "EmployeeID", "tdEmployeeLeaveRequests",
                "EmployeeLeaveRequestsID=@EmployeeLeaveRequestID",
                new QueryParams("EmployeeLeaveRequestID", lEmployeeLeaveRequestsID), 0,
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            string sUserName;
            sUserName = DataMethods.gsGetDBValuePQ(oClientInfo, "COALESCE(tdAddresses.Matchcode,tdAddresses.Name1)", "tdEmployees Join tdAddresses On tdAddresses.AddressID = tdEmployees.AddressID",
                "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lRequestingEmpID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // With no resource given, the resource is found through the employee's user account
            // matched against tdResources.UserInitials. With a resource given, the appointment
            // user becomes that resource's UserInitials, so user and resource always belong
            // together.
            if (lResourceID == 0)
            {
                sUser = DataMethods.gsGetDBValuePQ(oClientInfo, "UserAccount", "tdEmployees",
                "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lEmployeeID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

                lResourceID = DataMethods.glGetDBValuePQ(oClientInfo, "ResourceID", "tdResources", "UserInitials=@UserInitials", new QueryParams("UserInitials", sUser), 0,
                    PublicEnums.wfEnumDataSources.wfDataSourceData);
            }
            else
                sUser = DataMethods.gsGetDBValuePQ(oClientInfo, "UserInitials", "tdResources", "ResourceID=@ResourceID", new QueryParams("ResourceID", lResourceID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Builds text such as "<name> Absence (approved).", where both fixed words pass
            // through the translation dictionary.
            string sTaskDesc = string.Format("{0} {1} ({2}).", sUserName, Dictionary.gsTranslate(oClientInfo, "Abwesenheit"), msGetLeaveRequestStatusDescShort(oClientInfo, lRequestStatus));
            return glCreateAppointment(oClientInfo, sUser, sTaskDesc, dtTaskDate, dtTaskDueDate, lResourceID);            
        }

        /// <summary>
        /// Unlike glCreateAppointmentForApprovedAbsence, lEmployeeID here is the absent employee
        /// whose name appears in the text. A resource ID of 0 falls back to the resource of the
        /// logged-in user.
        /// </summary>
        internal static int glCreateAppointmentForAbsence(ClientInfo oClientInfo,
                                                          int lEmployeeID,
                                                          DateTime dtTaskDate,
                                                          DateTime dtTaskDueDate,
                                                          int lResourceID = 0)
        {
            string sUser;

            string sUserName;
            
            sUserName = DataMethods.gsGetDBValuePQ(oClientInfo, "COALESCE(tdAddresses.Matchcode,tdAddresses.Name1)", "tdEmployees Join tdAddresses On tdAddresses.AddressID = tdEmployees.AddressID",
                "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lEmployeeID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The default resource is the one whose UserInitials equal the current user name; if
            // none exists, lResourceID stays 0 and the appointment is saved with resource 0.
            if (lResourceID == 0)
            {
                lResourceID = DataMethods.glGetDBValuePQ(oClientInfo, "ResourceID", "tdResources", "UserInitials=@UserInitials", new QueryParams("UserInitials", oClientInfo.oClientProperties.sCurrentUser), 0,
                    PublicEnums.wfEnumDataSources.wfDataSourceData);
                sUser = oClientInfo.oClientProperties.sCurrentUser;
            }
            else
                sUser = DataMethods.gsGetDBValuePQ(oClientInfo, "UserInitials", "tdResources", "ResourceID=@ResourceID", new QueryParams("ResourceID", lResourceID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The status text always uses Status.Requested, so these appointments are labelled
            // with whatever short text msGetLeaveRequestStatusDescShort gives for that value.
            string sTaskDesc = string.Format("{0} {1} ({2}).", sUserName, Dictionary.gsTranslate(oClientInfo, "Abwesenheit"), msGetLeaveRequestStatusDescShort(oClientInfo, (int)Status.Requested));
            return glCreateAppointment(oClientInfo, sUser, sTaskDesc, dtTaskDate, dtTaskDueDate, lResourceID);
        }
        #endregion
        #region Prüfung
        /// <summary>
        /// berechnet den aktuellen EmployeeID des angemeldeten nachrichtenkontext-users
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <returns></returns>
        internal static int mlGetCurrentUserEmployeeID(ClientInfo oClientInfo)
        {
            // Maps the logged-in user name to an employee through tdEmployees.UserAccount; 0 is
            // returned when no employee carries that account.
            int lRes = DataMethods.glGetDBValuePQ(oClientInfo, "EmployeeID", "tdEmployees",
                "UserAccount=@UserAccount", new QueryParams("UserAccount", oClientInfo.oClientProperties.sCurrentUser), 0,
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lRes;
        }
        /// <summary>
        /// Finds the resource of an employee in two steps; IDs of 0 or below return 0 without a
        /// query.
        /// </summary>
        public static int glGetResourceID(ClientInfo oClientInfo, int lEmployeeID)
        {
            if (lEmployeeID > 0)
            {
                // The first attempt uses the resource that is linked to the employee by EntityID
                // with EntityName 'Employees'.
                var lRet = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources r inner join tdEmployees e on r.EntityID=e.EmployeeID and r.EntityName='Employees'", "e.EmployeeID=" + lEmployeeID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Only if that finds nothing is a resource of type 99 tried, whose UserInitials
                // equal the employee's UserAccount; 0 means neither lookup matched.
                if (lRet == 0)
                    lRet = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources r inner join tdEmployees e on r.resourcetypeid=99 and r.UserInitials=e.UserAccount", "e.EmployeeID=" + lEmployeeID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                return lRet;
            }
            else
                return 0;
            
        }
        /// <summary>
        /// Tells whether the logged-in user may decide on leave requests. With ID 0 it checks
        /// whether the user is the approver of any request; with an ID it checks only that request.
        /// </summary>
        public static bool gbLeaveRequestApprovalUser(ClientInfo oClientInfo, int lEmployeeLeaveRequestsID = 0)
        {
            /*
             * result=true, wenn aktueller Nachrichtenuser in tdEmployees.EmployeeID = tdEmployeeLeaveRequests.ApprovalEmployeeID
             */
            int lEmpID = mlGetCurrentUserEmployeeID(oClientInfo);
            
            string whereStr;
            var qp = new QueryParams("CurrentUserEmployeeID", lEmpID);
            // With no request ID, any request naming the user as approver is enough, regardless of
            // its status.
            if (lEmployeeLeaveRequestsID == 0)
                whereStr = "ApprovalEmployeeID=@CurrentUserEmployeeID";
            else
            {
                qp.AddParamInt("EmployeeLeaveRequestID", lEmployeeLeaveRequestsID);
                // For a specific request the user qualifies as its approver, or as its absence
                // replacement while the request is in status 4.
                whereStr = "EmployeeLeaveRequestsID=@EmployeeLeaveRequestID AND (ApprovalEmployeeID=@CurrentUserEmployeeID OR ";
                whereStr += "(AbsenceReplacementEmployeeID=@CurrentUserEmployeeID AND EmployeeLeaveRequestStatusID=4))";

            }

            // Selecting ApprovalEmployeeID means the answer also depends on that column: a
            // matching row whose approver is 0 still gives false through the check below.
            int lResult = DataMethods.glGetDBValuePQ(oClientInfo, "ApprovalEmployeeID", "tdEmployeeLeaveRequests",
                                                   whereStr, qp, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lResult > 0;
        }
        /// <summary>
        /// Reads the remaining days from the vacation row for that employee and year, or 0 when no
        /// such row exists.
        /// </summary>
        internal static decimal gcGetRemainingVacationDays(ClientInfo oClientInfo, int lEmployeeID, int lYear)
        {
            var qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lYear);
            return DataMethods.gcGetDBValuePQ(oClientInfo, "RemainingVacationDays", "tdEmployeeVacations", "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qp, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Same lookup pattern as gcGetRemainingVacationDays, for the yearly entitlement; 0 if the
        /// year row is missing.
        /// </summary>
        public static decimal gcGetAnnualVacationEntitlement(ClientInfo oClientInfo, int lEmployeeID, int lYear)
        {
            var qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lYear);
            return DataMethods.gcGetDBValuePQ(oClientInfo, "AnnualVacationEntitlement", "tdEmployeeVacations", "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qp, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        /// <summary>
        /// Same lookup pattern, for the days carried over into that year; 0 if the year row is
        /// missing.
        /// </summary>
        public static decimal gcGetCarryoverVacationDays(ClientInfo oClientInfo, int lEmployeeID, int lYear)
        {
            var qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lYear);
            return DataMethods.gcGetDBValuePQ(oClientInfo, "CarryoverVacationDays", "tdEmployeeVacations", "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qp, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

      

        #endregion

        /// <summary>
        /// generiert Antrag-Bestaetigt/Abgelehnt an Person im Antrag
        /// markiert vorher die Task als erledigt, wenn sie schon vorhanden ist.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lEmployeeLeaveRequestsID"></param>
        /// <returns></returns>
        internal static int glAbsenceDecissionNotificationTask(ClientInfo oClientInfo,
            int lEmployeeID,
            int lEmployeeLeaveRequestsID,
            string sStartDate,
            string sEndDate,
            int lEmployeeLeaveRequestStatus)
        {
            int lTaskID;


            string sUserAccount;
            string sAbsDecMessage;

            //Die Task vor der NeuErstellung per Freigabe/Ablehnung als erledigt markieren
            lTaskID = DataMethods.glGetDBValuePQ(oClientInfo, "AbsenceRequestTaskID", "tdEmployeeLeaveRequests",
                "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID), 0,
                PublicEnums.wfEnumDataSources.wfDataSourceData);
            // The previous request task is marked done (TaskDone=-1) before the decision task is
            // created, so the approver's open task does not stay open next to the notification.
            if (lTaskID > 0)
                DataMethods2.glDBUpdatePQ(oClientInfo, "tsTasks", "TaskDone=-1", "TaskID=@TaskID", new QueryParams("TaskID", lTaskID));

            //bereite Task vor 
            sUserAccount = DataMethods.gsGetDBValuePQ(oClientInfo, "UserAccount", "tdEmployees",
                "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lEmployeeID), "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            // The long status text heads the notification, for example "Absence approved: <start>
            // - <end>". The dates are used exactly as the caller formatted them.
            sAbsDecMessage = msGetLeaveRequestStatusDesc(oClientInfo, lEmployeeLeaveRequestStatus);
            //generiere Nachricht
            var oTask = new BusinessTasks.Base.General.Task();
            // lEmployeeID is the recipient of the notification; the same task type and command as
            // the approval task are used, so opening it leads back to the same request.
            oTask.gbNew(oClientInfo);
            oTask.oMember.set_Prop("UserName", sUserAccount);
            oTask.oMember.set_Prop("TaskDesc", string.Format("{0}: {1} - {2}", sAbsDecMessage, sStartDate, sEndDate));
            oTask.oMember.set_Prop("TaskDate", DateTime.Today);
            oTask.oMember.set_Prop("TaskDueDate", DateTime.Today);
            oTask.oMember.set_Prop("TaskType", 2);
            // The command ties the notification to the request, in the form
            // "EmployeeLeaveRequests;<ID>".
            oTask.oMember.set_Prop("TaskCommand", "EmployeeLeaveRequests;" + lEmployeeLeaveRequestsID.ToString());
            oTask.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);
            return oTask.glSave(oClientInfo,false);
        }
        //Translate von Methods

        internal static string msGetLeaveRequestStatusDesc(ClientInfo oClientInfo, int lLeaveRequestStatus)
        {
            // Statuses 2, 3, 5 and 6 have their own texts: approved, denied, approved by the
            // replacement, and denied by the replacement.
            switch (lLeaveRequestStatus)
            {
                case 2:
                    return Dictionary.gsTranslate(oClientInfo, "Abwesenheit genehmigt");
                case 3:
                    return Dictionary.gsTranslate(oClientInfo, "Abwesenheit abgelehnt");
                case 5:
                    return Dictionary.gsTranslate(oClientInfo, "Abwesenheit genehmigt durch den Vertreter");
                case 6:
                    return Dictionary.gsTranslate(oClientInfo, "Abwesenheit abgelehnt durch den Vertreter");
            }
            // Any other status value, including 4, falls back to the "planned" text.
            return Dictionary.gsTranslate(oClientInfo, "Abwesenheit geplant");
        }


        internal static string msGetLeaveRequestStatusDescShort(ClientInfo oClientInfo, int lLeaveRequestStatus)
        {
            switch (lLeaveRequestStatus)
            {
                case 2:
                    return Dictionary.gsTranslate(oClientInfo, "genehmigt");
                case 3:
                    return Dictionary.gsTranslate(oClientInfo, "abgelehnt");
                case 5:
                    return Dictionary.gsTranslate(oClientInfo, "genehmigt durch den Vertreter");
                case 6:
                    return Dictionary.gsTranslate(oClientInfo, "abgelehnt durch den Vertreter");
            }
            // Short form with the same mapping as msGetLeaveRequestStatusDesc; every other value
            // gives "geplant" after translation.
            return Dictionary.gsTranslate(oClientInfo, "geplant");
        }

        /// <summary>
        /// Deletes an appointment by ID. ID 0, or an appointment that cannot be loaded, still
        /// counts as success and returns true.
        /// </summary>
        internal static bool gbDeleteTmpAppointment(ClientInfo oClientInfo, int lAppID)
        {
            if (lAppID != 0)
            {
                var oApp = new BusinessTasks.Base.General.Appointment();
                // Only an appointment that loads successfully is deleted, and the method then
                // returns the result of gbDel.
                if(oApp.gbLoad(oClientInfo, lAppID))
                    return oApp.gbDel();
            }
            return true;
        }

        /// <summary>
        /// Counts absence days for the logged-in employee. When the user has no employee record, ID
        /// 0 is passed on and its time-model lookup finds nothing.
        /// </summary>
        public static Dictionary<int, decimal> glCalcActualAbsenceDays(ClientInfo oClientInfo, DateTime dtStart, DateTime dtEnd)
        {
            return glCalcActualAbsenceDays(oClientInfo, mlGetCurrentUserEmployeeID(oClientInfo),
                dtStart, dtEnd);
        }

        /// <summary>
        /// Resolves the time model of an employee in three steps, each tried only when the one
        /// before gave 0.
        /// </summary>
        public static int glGetEmployeeTimeModel(ClientInfo oClientInfo, int lEmployeeID)
        {
            // The employee's own EmployeeTimeModelID comes first.
            int lTModelID = DataMethods.glGetDBValue(oClientInfo, "EmployeeTimeModelID", "tdEmployees", "EmployeeID=" + lEmployeeID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Next comes the time model of the resource linked to the employee by EntityID and
            // EntityName 'Employees'.
            if(lTModelID==0)
                lTModelID = DataMethods.glGetDBValue(oClientInfo, "TimeModelID", "tdResources r inner join tdEmployees e on r.EntityID=e.EmployeeID and r.EntityName='Employees'", "e.EmployeeID=" + lEmployeeID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Last comes the resource of type 99 matched through UserInitials = UserAccount; if
            // all three give 0, the method returns 0.
            if (lTModelID == 0)
                lTModelID = DataMethods.glGetDBValue(oClientInfo, "TimeModelID", "tdResources r inner join tdEmployees e on r.resourcetypeid=99 and r.UserInitials=e.UserAccount", "e.EmployeeID=" + lEmployeeID.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
            return lTModelID;
        }

        /// <summary>
        /// Counts working absence days between two dates and returns them per calendar year, with
        /// half days counted as 0.5. Each date becomes an EmployeeAbsenceDay, which decides from
        /// the time model whether the date is a working day and whether it is a half day.
        /// </summary>
        public static Dictionary<int, decimal> glCalcActualAbsenceDays(ClientInfo oClientInfo, int lEmployeeID, DateTime dtStart, DateTime dtEnd)
        {
            var o = new DynamicObject();
            o.set_Prop("EmployeeID", lEmployeeID);
            o.set_Prop("Start", dtStart);
            o.set_Prop("End", dtEnd);
            // A before-event lets other code replace the calculation. A handler sets DoReturn on
            // the object and puts the finished dictionary in Return, which is returned as is.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "EmployeeAbsencesTools", "CalcActualAbsenceDays", "", o);
            if (o.get_bProp("DoReturn", false))
                return (Dictionary<int, decimal>)o.get_oProp("Return");

            // A missing start or end date, or an end before the start, gives an empty dictionary,
            // without even the year key that the no-working-day case below adds.
            if ((dtStart == DateTime.MinValue || dtEnd == DateTime.MinValue) || dtEnd < dtStart)
                return new Dictionary<int, decimal>();
            //Differenz im Datum
            TimeSpan ts = new TimeSpan(dtEnd.Ticks - dtStart.Ticks);
            if (ts.TotalDays < 0)
                return new Dictionary<int, decimal>();
            DateTime dtTmp = dtStart;
            List<EmployeeAbsenceDay> ls = new List<EmployeeAbsenceDay>();
            EmployeeAbsenceDay a;
            // The time model is resolved once and reused for every day in the loop.
            int lTModelID = glGetEmployeeTimeModel(oClientInfo, lEmployeeID);
            // For a single date the day is first built from dtStart. If that gives a full working
            // day, it is rebuilt from dtEnd, so the end time decides; a half day found from the
            // start time is kept.
            if (dtStart.Date == dtEnd.Date)
            {
                a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtStart);
                if (a.IsWorkingDay)
                {
                    if (!a.isHalfDayAM && !a.isHalfDayPM)
                        a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtEnd);
                    ls.Add(a);
                }
            }
            else
            {
                // Over several dates the first day is built from dtStart and the last from dtEnd,
                // so their times can make them half days; the middle days are passed false, false.
                while (dtTmp.Date <= dtEnd.Date)
                {
                    if (dtTmp.Date == dtEnd.Date)
                        a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtEnd);
                    else if (dtTmp.Date == dtStart.Date)
                        a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtStart);
                    else
                        a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtTmp, false, false);
                    // Non-working days are dropped. A Friday-to-Monday range with a free weekend,
                    // for example, keeps only two days.
                    if (a.IsWorkingDay)
                        ls.Add(a);
                    dtTmp = dtTmp.AddDays(1);
                }
            }
            // With no working day left, the result is {startYear: 0}, so callers still see the
            // year with a count of zero.
            if (ls.Count == 0)
                return new Dictionary<int, decimal> { { dtStart.Year, 0 } };
            return gDicSplitAbsenceDaysByYear(ls);
        }

        /// <summary>
        /// Variant that takes explicit half-day flags. bIsHalfDayPM applies to the start date only,
        /// and bIsHalfDayAM applies to the end date only.
        /// </summary>
        public static Dictionary<int, decimal> glCalcActualAbsenceDays(ClientInfo oClientInfo,
            DateTime dtAbsenceStartDate,
            DateTime dtAbsenceEndDate,
            int lEmployeeID,
            bool bIsHalfDayPM = false,
            bool bIsHalfDayAM = false)
        {
            var o = new DynamicObject();
            o.set_Prop("EmployeeID", lEmployeeID);
            o.set_Prop("Start", dtAbsenceStartDate);
            o.set_Prop("End", dtAbsenceEndDate);
            o.set_Prop("IsHalfDayPM", bIsHalfDayPM);
            o.set_Prop("IsHalfDayAM", bIsHalfDayAM);
            // This uses its own event name, CalcActualAbsenceDays2, and passes both flags, so a
            // handler can tell the overloads apart and take over in the same way through DoReturn
            // and Return.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "EmployeeAbsencesTools", "CalcActualAbsenceDays2", "", o);
            if (o.get_bProp("DoReturn", false))
                return (Dictionary<int, decimal>)o.get_oProp("Return");
            TimeSpan ts = new TimeSpan(dtAbsenceEndDate.Ticks - dtAbsenceStartDate.Ticks);
            List<EmployeeAbsenceDay> ls = new List<EmployeeAbsenceDay>();
            // A negative span returns {0: 0}, keyed by year 0 rather than by the start year.
            if (ts.TotalDays < 0)
                return new Dictionary<int, decimal> { { 0, 0 } };
            DateTime dtTmp = dtAbsenceStartDate;
            EmployeeAbsenceDay a;
            int lTModelID = glGetEmployeeTimeModel(oClientInfo, lEmployeeID);

            // The loop compares full DateTime values, so the end date itself is visited only when
            // the start's time of day is not later than the end's.
            while (dtTmp <= dtAbsenceEndDate)
            {
                // When start and end fall on the same date and both flags are set, the end-date AM
                // branch is checked first, so it wins.
                if (dtTmp.Date == dtAbsenceEndDate.Date & bIsHalfDayAM)
                    a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtAbsenceEndDate, false, true);
                else if (dtTmp.Date == dtAbsenceStartDate.Date & bIsHalfDayPM)
                    a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtAbsenceStartDate, true, false);
                else
                    a = new EmployeeAbsenceDay(oClientInfo, lTModelID, dtTmp);
                if (a.IsWorkingDay)
                    ls.Add(a);
                dtTmp = dtTmp.AddDays(1);
            }
            // As in the other overload, no working day gives {startYear: 0}.
            if (ls.Count == 0)
                return new Dictionary<int, decimal> { { dtAbsenceStartDate.Year, 0 } };
            return gDicSplitAbsenceDaysByYear(ls);
        }

        /// <summary>
        /// Groups absence days by calendar year. A day counts 1 unless it is flagged half AM, half
        /// PM or half special, in which case it counts 0.5.
        /// </summary>
        internal static Dictionary<int, decimal> gDicSplitAbsenceDaysByYear(List<EmployeeAbsenceDay> lstEmployeeAbsenceDays)
        {
            Dictionary<int, decimal> dicAbsenceDayCountByYear = new Dictionary<int, decimal>();

            // Keys are added in the order their year first appears in the list; for example Dec 30
            // full, Dec 31 full, then Jan 2 as half gives {2023: 2, 2024: 0.5}.
            var lYears = lstEmployeeAbsenceDays.AsEnumerable()
                        .Select(absenceDay => absenceDay.day.Year)
                        .Distinct()
                        .ToList();
            // Every key is seeded with 0 first, so the indexer below never meets a missing key.
            foreach (var lYear in lYears)
                dicAbsenceDayCountByYear.Add(lYear, 0);
            int lCount = lYears.Count();

            // For each year the whole list is scanned again, and each day adds to the year it
            // belongs to.
            for (int i = 0; i < lCount; i++)
            {
                foreach (var lstItem in lstEmployeeAbsenceDays)
                {
                    if (lstItem.day.Year == lYears[i])
                        dicAbsenceDayCountByYear[lYears[i]] = Convert.ToDecimal((!lstItem.isHalfDayAM && !lstItem.isHalfDayPM && !lstItem.isHalfSpecialDay) ?
                                                              (dicAbsenceDayCountByYear[lYears[i]] + 1) : dicAbsenceDayCountByYear[lYears[i]] + (Decimal).5);
                }
            }
            return dicAbsenceDayCountByYear;
        }

        #region Urlaub
        /// <summary>
        /// Writes rounded taken and remaining days into the vacation row for the year, then
        /// realigns the later years. It returns -1 on success and 0 when no row for that employee
        /// and year exists; no row is created.
        /// </summary>
        internal static int glUpdateEmployeeVacationBaseData(
                                            ClientInfo oClientInfo,
                                            decimal cVacationDaysTaken, decimal cRemainingVacationDays,
                                            int lEmployeeID, int lYear)
        {
            // Both values are rounded to the nearest half day first; for example 3.3 becomes 3.5
            // and 3.2 becomes 3.
            cVacationDaysTaken = gcRoundToNearestX(cVacationDaysTaken, 2);
            cRemainingVacationDays = gcRoundToNearestX(cRemainingVacationDays, 2);
            QueryParams qp = new QueryParams("VacationDaysTaken", cVacationDaysTaken);
            qp.AddParamCurr("RemainingVacationDays", cRemainingVacationDays);
            qp.AddParamInt("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lYear);

            // Only rows that match both EmployeeID and CalendarYear change.
            if (DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeVacations", "VacationDaysTaken=@VacationDaysTaken, RemainingVacationDays=@RemainingVacationDays",
                "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qp) > 0)
            {
                // The correction starts at the updated year, so earlier years keep their values.
                mCorrectVacations(oClientInfo, lEmployeeID, lYear);
                return -1;
            }
            else
                return 0;
        }

        /// <summary>
        /// korrigiert tdEmployeeVacations ab einem gegebenen Jahr (lCalendarYear) oder für alle (lCalendarYear==0)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lEmployeeID"></param>
        /// <param name="lCalendarYear"></param>
        private static void mCorrectVacations(
                                ClientInfo oClientInfo, 
                                int lEmployeeID, int lCalendarYear)
        {
            // Years are processed in ascending order, and each row's remaining days become the
            // carryover of the next row.
            string sTable = "tdEmployeeVacations";
            string sWhereStr = "EmployeeID=" + lEmployeeID.ToString();
            // A year of 0 or below drops the year filter, and every vacation row of the employee
            // is corrected.
            if (lCalendarYear > 0)
                sWhereStr += " AND CalendarYear>=" + lCalendarYear.ToString();
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "EmployeeVacationsID,RemainingVacationDays,CarryoverVacationDays,AnnualVacationEntitlement,VacationDaysTaken", sTable,
                sWhereStr, "", "CalendarYear", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (!rs.EOF)
            {
                // The first row's stored carryover is kept as the starting point; only its
                // remaining days are recomputed.
                decimal cRemainingVacationDays = rs["RemainingVacationDays"].cValue;
                // Despite the variable name, this is the first year's remaining days: entitlement
                // minus taken plus carryover, for example 30 - 25 + 2 = 7.
                decimal cCarryOverVacationDays = rs["AnnualVacationEntitlement"].cValue - rs["VacationDaysTaken"].cValue + rs["CarryoverVacationDays"].cValue;
                // The first row is written only when the stored remaining value differs from the
                // computed one.
                if (cCarryOverVacationDays != cRemainingVacationDays)
                    DataMethods2.glDBUpdatePQ(oClientInfo, sTable, "RemainingVacationDays=@RemainingVacationDays",
                        "EmployeeVacationsID=" + rs["EmployeeVacationsID"].lValue.ToString(), new QueryParams("RemainingVacationDays", cCarryOverVacationDays));
                
                // Each later row receives the previous row's remaining days as its carryover.
                rs.MoveNext();
                if (!rs.EOF)
                {
                    // The SQL recomputes RemainingVacationDays from the row's own entitlement and
                    // taken columns, with the new carryover as the only parameter.
                    string sUpd = "CarryoverVacationDays=@CarryoverVacationDays," +
                                    "RemainingVacationDays=AnnualVacationEntitlement-VacationDaysTaken+@CarryoverVacationDays";
                    while (!rs.EOF)
                    {
                        // Mirrors the SQL expression in C# so the chain can continue even where no
                        // update is needed; with carryover 7, entitlement 30 and taken 10 this
                        // gives 27.
                        decimal cNewEntitlement = rs["AnnualVacationEntitlement"].cValue - rs["VacationDaysTaken"].cValue + cCarryOverVacationDays;
                        // A row is updated only when its carryover or its remaining days differ
                        // from the chained values.
                        bool bCorrect = rs["CarryoverVacationDays"].cValue != cCarryOverVacationDays ||
                                        rs["RemainingVacationDays"].cValue != cNewEntitlement;
                        if (bCorrect)
                            DataMethods2.glDBUpdatePQ(oClientInfo, sTable, sUpd, "EmployeeVacationsID=" + rs["EmployeeVacationsID"].lValue.ToString(),
                                new QueryParams("CarryoverVacationDays", cCarryOverVacationDays));
                        // The computed remaining value, not the stored one, is carried into the
                        // next year.
                        cCarryOverVacationDays = cNewEntitlement;
                        rs.MoveNext();

                    }
                }
            }
        }



        /// <summary>
        /// addiert AbsenceDayCount auf EmployeeVacationDay. bei abgelehnten Anträgen entsprechend runter.
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lEmployeeLeaveRequestID"></param>
        /// <param name="lEmployeeID"></param>
        /// <param name="lYear"></param>
        /// <param name="lPreStatus"></param>
        /// <returns></returns>
        internal static int glCreditAbsenceDays(ClientInfo oClientInfo, int lEmployeeLeaveRequestID, int lEmployeeID, int lYear, int lPreStatus)
        {
            decimal cVacationDaysTaken;
            decimal cRemainingVacationDays;
            // Multiplying by the negated flag turns a flag of -1 into +AbsenceDayCount and a flag
            // of 0 into 0. A request of 3 days therefore moves the balance by 3 or by 0 days.
            decimal cAbsenceDayCount = DataMethods.gcGetDBValuePQ(oClientInfo, "-AbsenceDayCount*t.SubstractFromTotal", "tdEmployeeLeaveRequests r inner join tdAbsenteeismTypes t on r.AbsenteeismTypeID=t.AbsenteeismTypeID",
                                                                "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestID), 0,
                                                                PublicEnums.wfEnumDataSources.wfDataSourceData);

            QueryParams qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lYear);
            // The single vacation row of the employee for the given year provides the current
            // taken and remaining values.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "VacationDaysTaken, RemainingVacationDays", "tdEmployeeVacations",
                                                            string.Format("EmployeeID={0} AND CalendarYear={1}", lEmployeeID, lYear), qp, "", "",
                                                            PublicEnums.wfEnumDataSources.wfDataSourceData);


            //im Falle des Status ABGELEHNT Genehmigter  sollte wieder rückgängig gemacht werden
            if (lPreStatus == (int)Status.Denied ||
                lPreStatus == (int)Status.DeniedByReplacement)
            {
                // When the previous status was a denial, the days are booked: taken grows and
                // remaining shrinks, for example taken 10 and remaining 20 become 13 and 17.
                cVacationDaysTaken = rs["VacationDaysTaken"].cValue + cAbsenceDayCount;
                cRemainingVacationDays = rs["RemainingVacationDays"].cValue - cAbsenceDayCount;
            }
            else
            {
                // For any other previous status, the days are handed back: taken shrinks and
                // remaining grows by the same amount.
                cVacationDaysTaken = rs["VacationDaysTaken"].cValue - cAbsenceDayCount;
                cRemainingVacationDays = rs["RemainingVacationDays"].cValue + cAbsenceDayCount;
            }

            // The new values go through rounding and the year-forward correction in
            // glUpdateEmployeeVacationBaseData.
            return glUpdateEmployeeVacationBaseData(oClientInfo, cVacationDaysTaken, cRemainingVacationDays, lEmployeeID, lYear);
        }


        /// <summary>
        /// holt die EmployeeVacationsID für den Mitarbeiter im Start- oder Endjahr (bei jahrübergreifendem Antrag)
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lStartYear"></param>
        /// <param name="lEndYear"></param>
        /// <param name="lEmployeeID"></param>
        /// <returns></returns>
        internal static int glCheckEmployeeVacationByYear(ClientInfo oClientInfo, int lStartYear, int lEndYear, int lEmployeeID)
        {
            QueryParams qp = new QueryParams("StartYear", lStartYear);
            qp.AddParamInt("EndYear", lEndYear);
            qp.AddParamInt("EmployeeID", lEmployeeID);
            // Matches a vacation row in either the start year or the end year and returns 0 when
            // neither exists. Passing the same year twice checks that single year.
            int lEmployeeVacationsID = DataMethods.glGetDBValuePQ(oClientInfo, "EmployeeVacationsID", "tdEmployeeVacations",
                                                                  "CalendarYear in (@StartYear, @EndYear) AND EmployeeID=@EmployeeID", qp, 0,
                                                                    PublicEnums.wfEnumDataSources.wfDataSourceData);

            return lEmployeeVacationsID;
        }

        /// <summary>
        /// berechnet Summe der ApprovedVacationDays (nur Urlaubstage) und stellt sie in ApprovedVacationDaysNotTaken ein
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lEmployeeID"></param>
        /// <param name="lCalendarYear"></param>
        /// <param name="dtMinDate"></param>
        /// <returns></returns>
        internal static int glSetApprovedVacationDays(ClientInfo oClientInfo, int lEmployeeID, int lCalendarYear, DateTime dtMinDate)
        {
            // Loads every request in status 2 for the employee; the query applies no year filter,
            // and only the loop below filters.
            var rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "r.AbsenceDayCount, r.AbsenceStartDate, t.SubstractFromTotal", "tdEmployeeLeaveRequests r INNER JOIN tdAbsenteeismTypes t ON r.AbsenteeismTypeID=t.AbsenteeismTypeID",
                    "r.EmployeeID=@EmployeeID AND r.EmployeeLeaveRequestStatusID=2",
                    new QueryParams("EmployeeID", lEmployeeID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // With no status-2 request at all, nothing is written and the stored value stays as it
            // was.
            if (rs.RecordCount > 0)
            {
                decimal cVacationDays = 0;
                while (!rs.EOF)
                {
                    // Only requests that start strictly after dtMinDate and whose type has
                    // SubstractFromTotal -1 are summed.
                    if (rs["AbsenceStartDate"].dtValue > dtMinDate && rs["SubstractFromTotal"].lValue == -1)
                        cVacationDays += rs["AbsenceDayCount"].cValue;
                    rs.MoveNext();
                }
                // The sum is written into the vacation row of lCalendarYear, and the number of
                // updated rows is returned.
                return DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeVacations", "ApprovedVacationDaysNotTaken=@ApprovedVacationDaysNotTaken",
                                string.Format("EmployeeID={0} AND CalendarYear={1}", lEmployeeID, lCalendarYear),
                                new QueryParams("ApprovedVacationDaysNotTaken", cVacationDays));
            }
            else
                return 0;

        }

        /// <summary>
        /// liefert die Summe an Urlaubstagen (s. SubstractFromTotal), die im Kalenderjahr schon genehmigt wurden
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lEmployeeID">der betrachtete MA</param>
        /// <param name="lCalendarYear">das betrachtete Jahr</param>
        /// <param name="lSubstractFromTotal"></param>
        /// <returns></returns>
        public static decimal gcGetApprovedVacationDays(ClientInfo oClientInfo, int lEmployeeID, int lCalendarYear, int lSubstractFromTotal)
        {
            // A year or employee of 0 gives 0 without a query.
            if (lCalendarYear == 0 || lEmployeeID == 0)
                return 0;
            QueryParams qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lCalendarYear);
            qp.AddParamInt("SubstractFromTotal", lSubstractFromTotal);
            // A request counts as approved in status 2 when its type has ApprovalChain 0, or in
            // status 5 when ApprovalChain is -1; the year is taken from the start date only.
            return DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(AbsenceDayCount)", "tdEmployeeLeaveRequests r INNER JOIN tdAbsenteeismTypes t ON r.AbsenteeismTypeID=t.AbsenteeismTypeID",
                                    "r.EmployeeID=@EmployeeID AND DATEPART(yyyy,r.AbsenceStartDate)=@CalendarYear AND ((r.EmployeeLeaveRequestStatusID=2 AND t.ApprovalChain=0) " +
                                    "OR (r.EmployeeLeaveRequestStatusID=5 AND t.ApprovalChain=-1)) AND t.SubstractFromTotal=@SubstractFromTotal", qp, 0,
                                    PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        public static decimal gcGetApprovedVacationDays (ClientInfo oClientInfo, int lEmployeeID, int lCalendarYear)
        {
            // Flag -1 selects the types counted as vacation here.
            return gcGetApprovedVacationDays(oClientInfo, lEmployeeID, lCalendarYear, -1);
        }

        public static decimal gcGetApprovedSpecialLeaveDays(ClientInfo oClientInfo, int lEmployeeID, int lCalendarYear)
        {
            // A year or employee of 0 gives 0 without a query.
            if (lCalendarYear == 0 || lEmployeeID == 0)
                return 0;
            QueryParams qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lCalendarYear);
            // Uses the same approval rule as gcGetApprovedVacationDays but keeps the types whose
            // SubstractFromTotal is anything other than -1.
            return DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(AbsenceDayCount)", "tdEmployeeLeaveRequests r INNER JOIN tdAbsenteeismTypes t ON r.AbsenteeismTypeID=t.AbsenteeismTypeID",
                                    "r.EmployeeID=@EmployeeID AND DATEPART(yyyy,r.AbsenceStartDate)=@CalendarYear AND ((r.EmployeeLeaveRequestStatusID=2 AND t.ApprovalChain=0) " +
                                    "OR (r.EmployeeLeaveRequestStatusID=5 AND t.ApprovalChain=-1)) AND t.SubstractFromTotal<>-1", qp, 0,
                                    PublicEnums.wfEnumDataSources.wfDataSourceData);
        }
        #endregion
        #region Utilities
        public static decimal gcRoundToNearestX(decimal dValue, int lFirstPlaceDigit)
        {   
            // Rounds to the nearest half by doubling, rounding and halving; 2.25 gives 4.5, which
            // rounds away from zero to 5, and so the result is 2.5.
            return Math.Round(dValue * 2, MidpointRounding.AwayFromZero) / 2;
        }
        #endregion

        /// <summary>
        /// Writes the public properties of a leave request into tdEmployeeLeaveRequestLogs through
        /// reflection. An ID of 0 inserts a new log row, and any other ID updates the log rows of
        /// that request.
        /// </summary>
        internal static int glLogLeaveRequest(ClientInfo oClientInfo, EmployeeLeaveRequest oEmployeeLeaveRquest, int lEmployeeLeaveRequestsID = 0)
        {
            // The column names come straight from the property names, so every logged property
            // needs a column of the same name in the log table.
            var props = oEmployeeLeaveRquest.GetType().GetProperties();
            var oParams = new QueryParams();
             var sbFieldNames = new System.Text.StringBuilder();
            var sbSets = new System.Text.StringBuilder();
            int lcount = props.Count() - 1;
            for (int i = 0; i <= lcount; i++)
            {
                string sPropName = props[i].Name;
                // These four properties are never logged.
                if (sPropName == "DeviationReason" || sPropName == "SubstractFromTotal" || sPropName == "LeaveRequestStatus" || 
                   sPropName == "sAbsenceReplacementEmployeeIDs")
                    continue;
                // Only int, decimal, string and DateTime properties become parameters; properties
                // of any other type are skipped.
                if (props[i].PropertyType == typeof(int))
                    oParams.AddParamInt(sPropName, Convert.ToInt32(props[i].GetValue(oEmployeeLeaveRquest, null)));
                else if (props[i].PropertyType == typeof(decimal))
                    oParams.AddParamCurr(sPropName, Convert.ToDecimal(props[i].GetValue(oEmployeeLeaveRquest, null)));
                else if (props[i].PropertyType == typeof(string))
                    oParams.AddParamString(sPropName, Convert.ToString(props[i].GetValue(oEmployeeLeaveRquest, null)));
                else if (props[i].PropertyType == typeof(DateTime))
                    oParams.AddParamDateTime(sPropName, (DateTime)props[i].GetValue(oEmployeeLeaveRquest, null));
                else
                    continue;
                // The same loop builds both the column list and either a value list (@Name) or an
                // assignment list (Name=@Name).
                sbFieldNames.Append(sPropName);
                if (lEmployeeLeaveRequestsID == 0)
                    sbSets.Append("@" + sPropName);
                else
                    sbSets.Append(string.Format("{0}=@{0}", sPropName));
                // The comma depends on the property's position in the full property list, not on
                // how many properties were actually used.
                if (i < (props.Count() - 1))
                {
                    sbFieldNames.Append(",");
                    sbSets.Append(",");
                }
            }
            if (lEmployeeLeaveRequestsID == 0)
            {
                // The new log ID is taken from RecordID before the insert and returned only if
                // exactly one row was inserted.
                int lLogID = RecordID.glGetNextRecordID(oClientInfo, "tdEmployeeLeaveRequestLogs");
                oParams.AddParamInt("EmployeeLeaveRequestLogID", lLogID);
                var sbSQL = new System.Text.StringBuilder();
                sbSQL.Append("INSERT tdEmployeeLeaveRequestLogs (EmployeeLeaveRequestLogID,");
                sbSQL.Append(sbFieldNames.ToString());
                sbSQL.Append(") VALUES (@EmployeeLeaveRequestLogID,");
                sbSQL.Append(sbSets.ToString());
                sbSQL.Append(")");
                // Any other affected-row count than 1 returns 0.
                if (DataMethods2.glDBExecutePQ(oClientInfo, sbSQL.ToString(), oParams) == 1)
                    return lLogID;
                else
                    return 0;
            }
            else
            {
                // The request ID filter is added as an extra parameter after the property
                // parameters.
                oParams.AddParamInt("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID);
                // After a successful update, the log ID is read back by request ID; when the
                // update touches no row, the result is 0.
                if (DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequestLogs", sbSets.ToString(), "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", oParams) > 0)
                    return DataMethods.glGetDBValuePQ(oClientInfo, "EmployeeLeaveRequestLogID", "tdEmployeeLeaveRequestLogs", "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID",
                        new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                else
                    return 0;
            }
        }

        #region CORE
        /// <summary>
        /// holt tdEmployeeVacations-Datensatz für eine gegebenen Jahr und MA. 
        /// </summary>
        /// <param name="lEmployeeID"></param>
        /// <param name="lYear"></param>
        /// <returns></returns>
        internal static Recordset grsGetEmployeeVacationBaseData(ClientInfo oClientInfo, int lEmployeeID, int lYear)
        {
            QueryParams qp = new QueryParams("EmployeeID", lEmployeeID);
            qp.AddParamInt("CalendarYear", lYear);
            // Returns every column of the vacation row for that employee and year; the caller owns
            // the recordset and must check EOF itself.
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdEmployeeVacations",
                                                            "EmployeeID=@EmployeeID AND CalendarYear=@CalendarYear", qp, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rs;
        }

        #endregion
    }
}
