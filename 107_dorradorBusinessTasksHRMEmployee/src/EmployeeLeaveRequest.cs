/*
 * Handles an employee leave request from submission to decision, storing it in
 * tdEmployeeLeaveRequests and keeping vacation balances, tasks, appointments, history logs and
 * resource absences in step. An instance is filled either from posted form XML by gbInit and then
 * saved through gbCreateNew, or from an existing row by the id-taking constructor. Both paths load
 * the absence type's flags and the employee's yearly vacation record into the same shared fields.
 * The static gbDecideLeaveRequest runs a decision inside a transaction, comparing submitted values
 * with the stored request before updating status, balances, tasks and appointments.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Linq;
using System.Collections.Generic;
using System.Text;
using dorrador.BusinessTasks.Base;
using dorrador.BusinessTasks.Base.General;
using dorrador.BusinessTasks.Base.Updates.General;
using EmployeeLeaveRequestStatusesEnum = dorrador.BusinessTasks.HRMEmployeeAbsences.Status;
using TaskTypes = dorrador.BusinessTasks.Base.General.enumTaskType;

namespace dorrador.BusinessTasks.HRMEmployeeAbsences
{
    /// <summary>
    /// Holds one request's values in settable properties. The query methods read EmployeeID,
    /// EmployeeLeaveRequestsID, AbsenceStartDate and AbsenceEndDate straight from the instance, so
    /// those must be set before mbInitVacationBaseData or any conflict check runs.
    /// SubstractFromTotal and ApprovalChain come from the absence type row and steer creation: -1
    /// turns on the overlap checks, and ApprovalChain sends the first approval task to the
    /// replacement.
    /// </summary>
    public class EmployeeLeaveRequest
    {
        /// <summary>
        /// Session context used for every query, translation and log call. Both constructors store
        /// it, and the short constructor dereferences it at once, so it must not be null.
        /// </summary>
        private ClientInfo oClientInfo;

        /// <summary>
        /// Copied from the absence type's AutoApprove column. When true, mbCreateNew stores the
        /// request as Decissioned with the current user's employee as approver. It also skips the
        /// replacement and approver checks and every task and appointment it would otherwise
        /// create.
        /// </summary>
        private bool mbAutoApprove = false;

        /// <summary>
        /// Memo text kept out of the insert statement. mbCreateNew writes it with a separate memo
        /// update only when it is non-empty, and a decision rewrites it only when the submitted
        /// text differs from the stored one.
        /// </summary>
        public string DeviationReason { get; set; }

        public bool LeaveRequestStatus { get; set; }

        /// <summary>
        /// Half-day flag for the first day: mbCreateNew sets the start time to 12:30 instead of
        /// 08:00.
        /// </summary>
        public bool IsHalfDayPM { get; set; }

        /// <summary>
        /// Half-day flag for the last day: mbCreateNew sets the end time to 12:00 instead of 17:00.
        /// It is cleared when both flags are set on a one-day request.
        /// </summary>
        public bool IsHalfDayAM { get; set; }

        #region Properties

        // Field: EmployeeLeaveRequestsID [int]
        private int _EmployeeLeaveRequestsID = 0;
        /// <summary>
        /// Zero until a row is loaded or mbCreateNew reserves a new id. While it is non-zero, the
        /// conflict queries exclude this request's own row.
        /// </summary>
        public int EmployeeLeaveRequestsID { get { return _EmployeeLeaveRequestsID; } set { _EmployeeLeaveRequestsID = value; } }

        // Field: EmployeeID [int]
        private int _EmployeeID = 0;
        /// <summary>
        /// Must be set before sAbsenceReplacementEmployeeIDs is assigned, because that setter drops
        /// the employee's own id from the list.
        /// </summary>
        public int EmployeeID { get { return _EmployeeID; } set { _EmployeeID = value; } }

        // Field: EmployeeMatchcode
        private string _EmployeeMatchcode;
        public string EmployeeMatchcode { get { return _EmployeeMatchcode; } set { _EmployeeMatchcode = value; } }

        // Field: AbsenteeismTypeID [int]
        private int _AbsenteeismTypeID = 0;
        /// <summary>
        /// Key into tdAbsenteeismTypes. gbInit rejects zero, and mbInitAbsenteeismProperties uses
        /// it to load the type flags.
        /// </summary>
        public int AbsenteeismTypeID { get { return _AbsenteeismTypeID; } set { _AbsenteeismTypeID = value; } }

        // Field: SubstractFromTotal [int]
        public int SubstractFromTotal { get; set; }

        // Field: IsSpecialLeave
        private bool _IsSpecialLeave = false;
        public bool IsSpecialLeave { get { return _IsSpecialLeave; } set { _IsSpecialLeave = value; } }

        // Field: ApprovalChain
        public bool ApprovalChain { get; set; }

        // Field: IsAbsenceReplacementRequired
        private bool _IsAbsenceReplacementRequired = false;
        /// <summary>
        /// Loaded from the absence type. Together with ApprovalChain it decides whether
        /// mbInitVacationBaseData searches for a free replacement. Without auto-approval,
        /// mbCreateNew then requires that search to have found someone.
        /// </summary>
        public bool IsAbsenceReplacementRequired { get { return _IsAbsenceReplacementRequired; } set { _IsAbsenceReplacementRequired = value; } }

        // Field: AbsenteeismTypeDesc
        private string _AbsenteeismTypeDesc;
        public string AbsenteeismTypeDesc { get { return _AbsenteeismTypeDesc; } set { _AbsenteeismTypeDesc = value; } }

        // Field: AbsenceStartDate [DateTime]
        private DateTime _AbsenceStartDate;
        /// <summary>
        /// Its year selects the tdEmployeeVacations record used for balances, the approver and the
        /// replacement list. mbCreateNew replaces its time of day before saving.
        /// </summary>
        public DateTime AbsenceStartDate { get { return _AbsenceStartDate; } set { _AbsenceStartDate = value; } }

        // Field: AbsenceEndDate [DateTime]
        private DateTime _AbsenceEndDate;
        public DateTime AbsenceEndDate { get { return _AbsenceEndDate; } set { _AbsenceEndDate = value; } }

        // Field: AbsenceDayCount [decimal]
        private decimal _AbsenceDayCount = 0;
        /// <summary>
        /// Decimal, so half days can be counted. On a decision the submitted value replaces the
        /// stored one unless the request is declined.
        /// </summary>
        public decimal AbsenceDayCount { get { return _AbsenceDayCount; } set { _AbsenceDayCount = value; } }

        // Field: EmployeeLeaveRequestStatusID [int]
        private int _EmployeeLeaveRequestStatusID = 0;
        /// <summary>
        /// Stored as the integer value of the Status enum. mbCreateNew chooses Decissioned,
        /// ChangeApprovalRequested or Requested.
        /// </summary>
        public int EmployeeLeaveRequestStatusID { get { return _EmployeeLeaveRequestStatusID; } set { _EmployeeLeaveRequestStatusID = value; } }

        // Field: StatusDesc
        private string _StatusDesc;
        public string StatusDesc { get { return _StatusDesc; } set { _StatusDesc = value; } }

        // Field: CreateAppointmentForAbsence
        private bool _CreateAppointmentForAbsence = false;
        public bool CreateAppointmentForAbsence { get { return _CreateAppointmentForAbsence; } set { _CreateAppointmentForAbsence = value; } }

        // Field: MemoText
        private string _MemoText;
        public string MemoText { get { return _MemoText; } set { _MemoText = value; } }

        // Field: ApprovalEmployeeID [int]
        private int _ApprovalEmployeeID = 0;
        /// <summary>
        /// gbInit reads it from XML, but mbInitVacationBaseData overwrites it with
        /// ApproveAbsenceByEmployeeID whenever a vacation record exists. The record's approver
        /// therefore wins both on creation and on loading.
        /// </summary>
        public int ApprovalEmployeeID { get { return _ApprovalEmployeeID; } set { _ApprovalEmployeeID = value; } }

        // Field: ApprovalEmployeeName
        private string _ApprovalEmployeeName;
        public string ApprovalEmployeeName { get { return _ApprovalEmployeeName; } set { _ApprovalEmployeeName = value; } }

        /// <summary>
        /// Replacement chosen by mbInitVacationBaseData, possibly changed by an after-event
        /// handler. Zero means no candidate passed the availability checks. The public property has
        /// no setter, so only that method changes it.
        /// </summary>
        private int mlAbsenceReplacementEmployeeID = 0;

        public int AbsenceReplacementEmployeeID { get { return mlAbsenceReplacementEmployeeID; } }


        /// <summary>
        /// Comma-separated candidate replacement ids in priority order; backs the string and array
        /// properties below.
        /// </summary>
        private string msAbsenceReplacementEmployeeIDs;
        public string sAbsenceReplacementEmployeeIDs
        {
            get
            {
                // A null value becomes an empty string on first read, so callers can use
                // IsNullOrEmpty or Split without a null check.
                if (msAbsenceReplacementEmployeeIDs == null) msAbsenceReplacementEmployeeIDs = string.Empty;
                return msAbsenceReplacementEmployeeIDs;
            }
            set
            {
                if (string.IsNullOrEmpty(value)) msAbsenceReplacementEmployeeIDs = string.Empty;
                else
                {
                    int lID;
                    // Keeps only entries that parse as integers and are neither zero nor the
                    // current EmployeeID. For example, with EmployeeID 7 the value "3,x,7,0,12" is
                    // stored as "3,12". Input in which nothing survives is stored as an empty
                    // string.
                    this.msAbsenceReplacementEmployeeIDs = string.Join(",", value.Split(',').Where(sID => int.TryParse(sID, out lID) && lID != EmployeeID && lID != 0));
                }
            }
        }


        public string[] AbsenceReplacementEmployeeIDs
        {
            get
            {
                // Splitting an empty list yields one empty entry, so consumers must skip entries
                // that do not parse to a positive id, as mlGetFirstFreeReplacementEmployee does.
                return sAbsenceReplacementEmployeeIDs.Split(',');
            }
        }

        // Field: AbsenceReplacementEmployeeName
        private string _AbsenceReplacementEmployeeName;
        /// <summary>
        /// Set from the address matchcode only when a non-zero replacement is chosen; otherwise it
        /// keeps its previous value.
        /// </summary>
        public string AbsenceReplacementEmployeeName { get { return _AbsenceReplacementEmployeeName; } set { _AbsenceReplacementEmployeeName = value; } }

        // Field: AnnualVacationEntitlement [decimal]
        private decimal _AnnualVacationEntitlement = 0;
        public decimal AnnualVacationEntitlement { get { return _AnnualVacationEntitlement; } set { _AnnualVacationEntitlement = value; } }

        // Field: VacationDaysTaken [decimal]
        private decimal _VacationDaysTaken = 0;
        public decimal VacationDaysTaken { get { return _VacationDaysTaken; } set { _VacationDaysTaken = value; } }

        // Field: RemainingVacationDays [decimal]
        private decimal _RemainingVacationDays = 0;
        /// <summary>
        /// On creation, taken and remaining days come from the submitted form and are written to
        /// the vacation record unchanged. The loading constructor reads them from that record
        /// instead.
        /// </summary>
        public decimal RemainingVacationDays { get { return _RemainingVacationDays; } set { _RemainingVacationDays = value; } }

        // Field: CreationDate [DateTime]
        private DateTime _CreationDate;
        public DateTime CreationDate { get { return _CreationDate; } set { _CreationDate = value; } }

        // Field: CreationUser
        private string _CreationUser;
        public string CreationUser { get { return _CreationUser; } set { _CreationUser = value; } }

        // Field: ChangeDate [DateTime]
        private DateTime _ChangeDate;
        public DateTime ChangeDate { get { return _ChangeDate; } set { _ChangeDate = value; } }

        // Field: ChangeUser
        private string _ChangeUser;
        public string ChangeUser { get { return _ChangeUser; } set { _ChangeUser = value; } }

        #endregion Properties

        /// <summary>
        /// Starts an unsaved request. Only the change stamp is set, with the current time and user;
        /// the id stays zero until mbCreateNew reserves one.
        /// </summary>
        public EmployeeLeaveRequest(ClientInfo oClientInfo)
        {
            this.oClientInfo = oClientInfo;

            this.ChangeDate = System.DateTime.Now;
            this.ChangeUser = oClientInfo.oClientProperties.sCurrentUser;
        }

        /// <summary>
        /// Loads an existing request when the id is non-zero; with zero it only records the given
        /// change stamp. Row columns are read first, then the absence type flags, then the vacation
        /// data. This order matters because the replacement search inside mbInitVacationBaseData
        /// depends on the type flags, EmployeeID and the start year.
        /// </summary>
        public EmployeeLeaveRequest(ClientInfo oClientInfo, DateTime dtChangeDate, string sChangeUser, int lEmployeeLeaveRequestsID = 0)
        {
            this.oClientInfo = oClientInfo;
            this.ChangeDate = dtChangeDate;
            this.ChangeUser = sChangeUser;
            if (lEmployeeLeaveRequestsID != 0)
            {
                EmployeeLeaveRequestsID = lEmployeeLeaveRequestsID;

                // Parameterised read of the whole request row; columns are then read by name.
                Recordset rs = oClientInfo.grsGetDBRecordsetPQ("*", "tdEmployeeLeaveRequests", "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID), "", "", wfEnumDataSources.wfDataSourceData);

                this.EmployeeID = rs["EmployeeID"].lValue;
                // The employee and approver names are both resolved through the address matchcode
                // of each id.
                this.EmployeeMatchcode = msGetEmployeeMatchcode(EmployeeID);

                this.AbsenteeismTypeID = rs["AbsenteeismTypeID"].lValue;

                this.AbsenceStartDate = rs["AbsenceStartDate"].dtValue;
                this.AbsenceEndDate = rs["AbsenceEndDate"].dtValue;
                this.AbsenceDayCount = rs["AbsenceDayCount"].cValue;

                this.EmployeeLeaveRequestStatusID = rs["EmployeeLeaveRequestStatusID"].lValue;
                // The status description comes from a separate lookup keyed by the numeric status
                // just read.
                this.StatusDesc = oClientInfo.gsGetDBValue("StatusDesc", "tdEmployeeLeaveRequestStatus", "EmployeeLeaveRequestStatusID=" + this.EmployeeLeaveRequestStatusID.ToString());

                this.CreateAppointmentForAbsence = rs["CreateAppointmentForAbsence"].bValue;
                this.MemoText = rs["MemoText"].sValue;
                this.DeviationReason = rs["DeviationReason"].sValue;
                this.ApprovalEmployeeID = rs["ApprovalEmployeeID"].lValue;
                this.ApprovalEmployeeName = msGetEmployeeMatchcode(ApprovalEmployeeID);

                this.CreationDate = rs["CreationDate"].dtValue;
                this.CreationUser = rs["CreationUser"].sValue;

                // The return value is ignored. If the type row is missing, the type flags keep
                // their defaults and no replacement search runs.
                mbInitAbsenteeismProperties();

                // True, so taken and remaining days are read from the employee's vacation record
                // for the start year.
                mbInitVacationBaseData(true);

            }
        }

        /// <summary>
        /// Reads the employee's vacation record for the year of AbsenceStartDate and copies the
        /// entitlement, the replacement list and the approver into this instance. Returns false and
        /// changes nothing when no record exists. With bInitVacationDays false, taken and remaining
        /// days keep whatever the caller set; mbCreateNew relies on this to save the submitted
        /// values.
        /// </summary>
        private bool mbInitVacationBaseData(bool bInitVacationDays)
        {
            Recordset rs = EmployeeAbsencesTools.grsGetEmployeeVacationBaseData(oClientInfo, EmployeeID, AbsenceStartDate.Year);
            if (rs.EOF) return false;

            AnnualVacationEntitlement = rs["AnnualVacationEntitlement"].cValue;
            if (bInitVacationDays)
            {
                VacationDaysTaken = rs["VacationDaysTaken"].cValue;
                RemainingVacationDays = rs["RemainingVacationDays"].cValue;
            }
            // Goes through the property setter, so zero, non-numeric and self ids are filtered out
            // here.
            sAbsenceReplacementEmployeeIDs = rs["AbsenceReplacementEmployeeID"].sValue;
            ApprovalEmployeeID = rs["ApproveAbsenceByEmployeeID"].lValue;

            // The replacement lookup runs only when the type needs a replacement or an approval
            // chain; otherwise mlAbsenceReplacementEmployeeID keeps its value.
            if (IsAbsenceReplacementRequired || ApprovalChain)
            {
                if (!string.IsNullOrEmpty(sAbsenceReplacementEmployeeIDs))
                {
                    // Picks the first listed candidate who is active and free over this request's
                    // date range.
                    mlAbsenceReplacementEmployeeID = mlGetFirstFreeReplacementEmployee();

                    //after event
                    DynamicObject oData = new DynamicObject();
                    oData.set_Prop("LeaveRequest", this);
                    oData.set_Prop("AbsenceReplacementEmployeeID", mlAbsenceReplacementEmployeeID);
                    // After-event hook. Handlers receive this request and the chosen id in oData
                    // and may replace the id before it is read back.
                    SysEvents.gbRaiseAfterEventObject(oClientInfo, "HRMEmployeeLeaveRequest", "GetReplacementEmployee", "", oData);

                    // If a handler removes the property, this reads 0, which later counts as no
                    // replacement found.
                    mlAbsenceReplacementEmployeeID = oData.get_lProp("AbsenceReplacementEmployeeID", 0);

                    if (mlAbsenceReplacementEmployeeID != 0) AbsenceReplacementEmployeeName = msGetEmployeeMatchcode(mlAbsenceReplacementEmployeeID);
                }
            }
            return true;
        }

        /// <summary>
        /// Loads the absence type row for AbsenteeismTypeID into the type-dependent fields,
        /// including the private auto-approve flag. Returns false without touching any field when
        /// the type does not exist.
        /// </summary>
        private bool mbInitAbsenteeismProperties()
        {
            Recordset rs = oClientInfo.grsGetDBRecordsetPQ("*", "tdAbsenteeismTypes", "AbsenteeismTypeID=@AbsenteeismTypeID", new QueryParams("AbsenteeismTypeID", AbsenteeismTypeID), "", "", wfEnumDataSources.wfDataSourceData);
            if (rs.EOF) return false;
            this.IsAbsenceReplacementRequired = rs["IsAbsenceReplacementRequired"].bValue;
            this.SubstractFromTotal = rs["SubstractFromTotal"].lValue;
            this.IsSpecialLeave = rs["IsSpecialLeave"].bValue;
            this.AbsenteeismTypeDesc = rs["AbsenteeismTypeDesc"].sValue;
            this.ApprovalChain = rs["ApprovalChain"].bValue;
            this.mbAutoApprove = rs["AutoApprove"].bValue;

            return true;
        }

        /// <summary>
        /// Public entry for deciding a request. It opens a transaction, commits only when
        /// mbDecideLeaveRequest returns true, and returns the commit result. A false result or any
        /// exception falls through to the rollback; the exception message goes into sError and the
        /// full exception is logged.
        /// </summary>
        public static bool gbDecideLeaveRequest(ClientInfo oClientInfo, XmlNode oXmlNode, int lId, int lRequestStatus, ref string sError)
        {
            try
            {
                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                if (mbDecideLeaveRequest(oClientInfo, oXmlNode, lId, lRequestStatus, ref sError))
                    return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            }
            catch (System.Exception e)
            {
                sError = e.Message;
                oClientInfo.LogSysEvent(e.ToString());
            }
            // Reached on both the false path and the exception path, so every partial write of the
            // decision is undone.
            oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
            return false;
        }

        /// <summary>
        /// Applies a decision with status lRequestStatus to the stored request. Two instances are
        /// involved: oParams holds the submitted form values such as day count and memo texts, and
        /// oReq holds the stored row with its type and vacation data. The steps run in order:
        /// update the row, adjust balances, handle tasks and appointments, write history, add the
        /// accounting task, sync resource absences, raise the after event. Any failing step returns
        /// false so the caller rolls back.
        /// </summary>
        private static bool mbDecideLeaveRequest(ClientInfo oClientInfo, XmlNode oXmlNode, int lEmployeeLeaveRequestsID, int lRequestStatus, ref string sError)
        {
            if (oXmlNode == null)
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Auswerten der Paramter.");
                return false;
            }

            EmployeeLeaveRequest oParams = new EmployeeLeaveRequest(oClientInfo);
            // The submitted form must pass the same validation as a new request, including an
            // existing absence type, before anything is written.
            if (!oParams.gbInit(oXmlNode, ref sError))
                return false;

            // Loading by id also recomputes the replacement through mbInitVacationBaseData, and
            // that replacement id is the one stored below.
            EmployeeLeaveRequest oReq = new EmployeeLeaveRequest(oClientInfo, System.DateTime.Now, oClientInfo.oClientProperties.sCurrentUser, lEmployeeLeaveRequestsID);

            if (oReq.EmployeeLeaveRequestsID == 0)
                Dictionary.gsTranslate(oClientInfo, "Fehler beim Auswerten der Parameter.");

            // Example: stored count 5, submitted count 3. An approval keeps 3, so the balances
            // shift by 2 below. A decline keeps 5, which makes the difference zero and skips the
            // balance step.
            decimal currAbsenceDayCount = oReq.AbsenceDayCount;

            decimal newAbsenceDayCount = oParams.AbsenceDayCount;
            if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Declined)
            {
                //wenn der Antrag abgelehnt wird, werden die Urlaubstage gutgeschrieben,
                newAbsenceDayCount = currAbsenceDayCount;
            }

            // When the stored status is ChangeApprovalRequested, the requested status is shifted
            // by three. The stored status and every later comparison in this method then use the
            // shifted value, not the one passed in.
            if (oReq.EmployeeLeaveRequestStatusID == (int)EmployeeLeaveRequestStatusesEnum.ChangeApprovalRequested)
                lRequestStatus += 3;

            // This parameter set serves the main update. After the update it is replaced by a set
            // holding only the id, which all later id-based statements use.
            QueryParams oParam = new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID);
            oParam.AddParamCurr("AbsenceDayCount", newAbsenceDayCount);
            oParam.AddParamLong("EmployeeLeaveRequestStatusID", lRequestStatus);
            // Written as text from the recomputed replacement, so a request with no free
            // replacement stores "0".
            oParam.AddParamString("AbsenceReplacementEmployeeID", oReq.AbsenceReplacementEmployeeID.ToString());

            string sSet = "AbsenceDayCount=@AbsenceDayCount,EmployeeLeaveRequestStatusID=@EmployeeLeaveRequestStatusID,AbsenceReplacementEmployeeID=@AbsenceReplacementEmployeeID";
            string sWhere = "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID";

            // The type's debit/credit setting is read before the update because both the balance
            // step and the resource-absence step depend on it.
            int lSubstractFromTotal = EmployeeAbsencesTools.glSubstractFromTotal(oClientInfo, oReq.AbsenteeismTypeID);

            // Everything below runs only when the row update touched at least one row. An unknown
            // id lands in the else branch with an error.
            if (DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", sSet, sWhere, oParam) > 0)
            {
                oParam = new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID);

                // Memo columns are written separately, and only when the submitted text differs
                // from the stored one.
                if (oParams.MemoText != oReq.MemoText)
                    DataMethods2.gbUpdateMemoPQ(oClientInfo, "tdEmployeeLeaveRequests", "MemoText", oParams.MemoText, sWhere, oParam);

                if (oParams.DeviationReason != oReq.DeviationReason)
                    DataMethods2.gbUpdateMemoPQ(oClientInfo, "tdEmployeeLeaveRequests", "DeviationReason", oParams.DeviationReason, sWhere, oParam);

                // Balances change only when the day count changed and the new status is
                // Decissioned or ChanceRequested.
                if(currAbsenceDayCount != newAbsenceDayCount)
                {
                    //Bei änderung der Urlaubtage:
                    //1. Update urlaubswerte
                    if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Decissioned ||
                       lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.ChanceRequested)
                    {
                        // Reads the vacation record for the employee and the start year. Column
                        // order matters because the values are read by index below.
                        Recordset rsVacation = oClientInfo.grsGetDBRecordsetPQ(
                            "VacationDaysTaken, RemainingVacationDays",
                            "tdEmployeeVacations",
                            $"EmployeeID={oReq.EmployeeID} AND CalendarYear={oReq.AbsenceStartDate.Year}",
                            oParam);
                        // Positive when days were added: stored 3 and new 5 give 2.
                        decimal newValue = newAbsenceDayCount - currAbsenceDayCount;

                        // A setting of zero leaves the balances untouched; a setting of 1 negates
                        // the difference first. Example with stored 5 and new 3: newValue is -2.
                        // With setting 1 it becomes 2, so taken grows by 2 and remaining shrinks
                        // by 2. With -1, taken shrinks by 2 and remaining grows by 2.
                        if (lSubstractFromTotal != 0)
                        {
                            //Gutschrift und Lastschrift
                            if (lSubstractFromTotal == 1)
                            {
                                //Lastschrift
                                newValue = -newValue;
                            }

                            decimal lNewVacationDaysTaken = rsVacation[0].cValue + newValue;
                            decimal lNewRemainingVacationDays = rsVacation[1].cValue - newValue;
                            // Writes both balance values back for the same employee and year in
                            // one call.
                            EmployeeAbsencesTools.glUpdateEmployeeVacationBaseData(oClientInfo, lNewVacationDaysTaken, lNewRemainingVacationDays, oReq.EmployeeID, oReq.AbsenceStartDate.Year);
                        }
                    }
                }

                // For ChanceRequested, the employee is notified, the status is reset, and a fresh
                // approval task is created for the approver from the vacation record; its id is
                // stored on the request.
                if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.ChanceRequested)
                {
                    //erstellung einer aufgabe für den mitarbeiter
                    int lTaskId = EmployeeAbsencesTools.glAbsenceDecissionNotificationTask(oClientInfo, oReq.EmployeeID, oReq.EmployeeLeaveRequestsID, oReq.AbsenceStartDate.ToString(), oReq.AbsenceEndDate.ToString(), lRequestStatus);
                    // A zero task id counts as failure and aborts the decision.
                    if (lTaskId == 0)
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Anlegen einer Aufgabe fehlgeschlagen");
                        return false;
                    }
                    //status auf pending setzen
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "EmployeeLeaveRequestStatusID=1", sWhere, oParam);
                    // This approver id comes from the vacation record, because the loading
                    // constructor overwrites the stored one.
                    int lApprovalTaskId = EmployeeAbsencesTools.glCreateAbsenceApprovalTask(oClientInfo, oReq.ApprovalEmployeeID, lEmployeeLeaveRequestsID);
                    // Only a positive task id is stored; zero or a negative value aborts.
                    if (lApprovalTaskId > 0)
                        DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "AbsenceRequestTaskID=" + lApprovalTaskId.ToString(), sWhere, oParam);
                    else
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Anlegen einer Aufgabe ist fehlgeschlagen");
                        return false;
                    }
                }

                else // genehmigung ablehnung oder mal wieder abgelehnt
                {
                    //Tempappointment löschen falls vorhanden
                    int lPlannedAbsenceTaskID = oClientInfo.glGetDBValuePQ("PlannedAbsenceTaskID", "tdEmployeeLeaveRequests", sWhere, oParam, 0, wfEnumDataSources.wfDataSourceData);

                    // Any earlier planned appointment for the request is removed before a new one
                    // may be created below.
                    if (lPlannedAbsenceTaskID != 0)
                        EmployeeAbsencesTools.gbDeleteTmpAppointment(oClientInfo, lPlannedAbsenceTaskID);

                    //Falls gesetzt, den Termin aus dem zusätzlichen Kalender löschen
                    int lResourceID = GeneralProperties.glGetGeneralProperty(oClientInfo, "AddResourceIDForAbsenceAppointment");
                    // The additional-calendar resource setting is read once here and reused when
                    // appointments are created further down.
                    if (lResourceID > 0)
                    {
                        int lAddApptTaskID = oClientInfo.glGetDBValuePQ("AddApptTaskID", "tdEmployeeLeaveRequests", sWhere, oParam, 0, wfEnumDataSources.wfDataSourceData);
                        if (lAddApptTaskID > 0)
                        {
                            // Unlike the planned appointment above, a failure to delete the
                            // additional-calendar appointment aborts the decision.
                            if (!EmployeeAbsencesTools.gbDeleteTmpAppointment(oClientInfo, lAddApptTaskID))
                            {
                                sError = Dictionary.gsTranslate(oClientInfo, "Löschen der Abwesenheit aus dem zusätzlichen Kalender fehlgeschalgen.");
                                return false;
                            }
                        }
                    }

                    //erstellung einer aufgabe für den mitarbeiter
                    int lTaskId = EmployeeAbsencesTools.glAbsenceDecissionNotificationTask(oClientInfo, oReq.EmployeeID, oReq.EmployeeLeaveRequestsID, oReq.AbsenceStartDate.ToString(), oReq.AbsenceEndDate.ToString(), lRequestStatus);
                    // The employee is notified of the new status, whatever it is, before
                    // appointments are rebuilt.
                    if (lTaskId == 0)
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Anlegen einer Aufgabe fehlgeschlagen");
                        return false;
                    }

                    // True for every status except Canceled and Declined, including Decissioned
                    // and any shifted value, so appointments are created for all of those.
                    bool pendingRequest = ((lRequestStatus != (int)EmployeeLeaveRequestStatusesEnum.Canceled) && (lRequestStatus != (int)EmployeeLeaveRequestStatusesEnum.Declined));

                    if (pendingRequest)
                    {
                        //Termin anlegen?
                        if (oReq.CreateAppointmentForAbsence)
                        {
                            // Resource id 0 targets the employee's own calendar. The new
                            // appointment id replaces the one deleted above.
                            int lAbsenceTaskID = EmployeeAbsencesTools.glCreateAppointmentForApprovedAbsence(oClientInfo, oReq.EmployeeLeaveRequestsID, oReq.EmployeeID, oReq.AbsenceStartDate, oReq.AbsenceEndDate, 0, lRequestStatus);
                            if (lAbsenceTaskID == 0)
                            {
                                sError = Dictionary.gsTranslate(oClientInfo, "Terminanlage fehlgeschlagen.");
                                return false;
                            }
                            DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "PlannedAbsenceTaskID=" + lAbsenceTaskID.ToString(), sWhere, oParam);
                        }
                        //globale einstellung zur terminanlage in einem speziellen kalender

                        if (lResourceID > 0)
                        {
                            // Creates the same appointment against the configured resource. Its id
                            // is stored in AddApptTaskID so a later decision can delete it.
                            int lAddTaskID = EmployeeAbsencesTools.glCreateAppointmentForApprovedAbsence(oClientInfo, oReq.EmployeeLeaveRequestsID, oReq.EmployeeID, oReq.AbsenceStartDate, oReq.AbsenceEndDate, lResourceID, lRequestStatus);
                            if (lAddTaskID == 0)
                            {
                                sError = Dictionary.gsTranslate(oClientInfo, "Terminanlage für zusätzlichen Kalender fehlgeschlagen.");
                                return false;
                            }
                            DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "AddApptTaskID=" + lAddTaskID.ToString(), sWhere, oParam);
                        }
                    }

                    // gutschrift der abwesenheitstage
                    //abwesenheitstage werden wieder gutgeschrieben, wenn der status abgelehnt oder abgesagt wird, wobei man beim absagen den status nochmal genauer prüfen muss
                    if (oReq.EmployeeLeaveRequestStatusID != (int)EmployeeLeaveRequestStatusesEnum.Canceled &&
                        oReq.EmployeeLeaveRequestStatusID != (int)EmployeeLeaveRequestStatusesEnum.Declined)
                    {
                        // Days are credited only when the status moves from something other than
                        // Canceled or Declined into Declined or Canceled, so repeated declines
                        // never credit a request twice. The old stored status is passed so the
                        // credit routine can tell what was deducted before.
                        if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Declined ||
                            lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Canceled)
                        {
                            int lReturn = EmployeeAbsencesTools.glCreditAbsenceDays(oClientInfo, lEmployeeLeaveRequestsID, oReq.EmployeeID, oReq.AbsenceStartDate.Year, oReq.EmployeeLeaveRequestStatusID);
                            if (lReturn == 0)
                            {
                                sError = Dictionary.gsTranslate(oClientInfo, "Speicherung der Stammdaten fehlgeschlagen");
                                return false;
                            }
                            //Benachrichtigungsaufgabe für die Vertretung als erledigt markieren
                            int lNotifactionTaskID = oClientInfo.glGetDBValuePQ("ReplacementNotificationTaskID", "tdEmployeeLeaveRequests", sWhere, oParam, 0, wfEnumDataSources.wfDataSourceData);

                            // Closes the replacement's notification task when one was recorded on
                            // the request.
                            if (lNotifactionTaskID > 0)
                                DataMethods2.glDBUpdatePQ(oClientInfo, "tsTasks", "TaskDone=-1", "TaskID=@TaskID", new QueryParams("TaskID", lNotifactionTaskID));
                        }
                    }
                    else if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Decissioned)
                    {
                        //gutschrift
                        int lReturn = EmployeeAbsencesTools.glCreditAbsenceDays(oClientInfo, oReq.EmployeeLeaveRequestsID, oReq.EmployeeID, oReq.AbsenceStartDate.Year, oReq.EmployeeLeaveRequestStatusID);
                        // Reached when a request that was Canceled or Declined is set to
                        // Decissioned. The credit routine gets the old status, and a zero result
                        // aborts.
                        if (lReturn == 0)
                        {
                            sError = Dictionary.gsTranslate(oClientInfo, "Speicherung der Stammdaten fehlgeschlagen");
                            return false;
                        }
                    }
                }

                // Snapshot of the request's existing log rows, taken before the new log entry is
                // written; it is the before side of the change-log comparison.
                Recordset rsBefore = oClientInfo.grsGetDBRecordsetPQ("*", "tdEmployeeLeaveRequestLogs", sWhere, oParam, "", "", wfEnumDataSources.wfDataSourceData);

                // Logs the loaded request object under this id; a zero log id aborts.
                int lLogId = EmployeeAbsencesTools.glLogLeaveRequest(oClientInfo, oReq, lEmployeeLeaveRequestsID);

                if (lLogId == 0)
                {
                    sError = Dictionary.gsTranslate(oClientInfo, "Eintrag in die Historie fehlgeschlagen");
                    return false;
                }

                // Change logging with values runs only when it is enabled for absence requests.
                // The new log row is compared with the earlier snapshot.
                if (ChangeLogMethods.gbChangeLogWithValues(oClientInfo, (int)pmChangeLog.AbsenceRequest))
                {
                    Recordset rsAfter = oClientInfo.grsGetDBRecordsetPQ("*", "tdEmployeeLeaveRequestLogs", "EmployeeLeaveRequestLogID=@EmployeeLeaveRequestLogID", new QueryParams("EmployeeLeaveRequestLogID", lLogId), "", "", wfEnumDataSources.wfDataSourceData);

                    if (!ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "EmployeeLeaveRequestLogs", lLogId.ToString(), "", rsBefore, rsAfter, oClientInfo.oClientProperties.sCurrentUser))
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Eintrag in die Historie fehlgeschlagen");
                        return false;
                    }
                }
            }
            else
            {
                // The id is interpolated before translation, so the translation lookup key
                // includes the number.
                sError = Dictionary.gsTranslate(oClientInfo, $"Fehler beim Speichern des Datensatzes mit der ID: {lEmployeeLeaveRequestsID}");
                return false;
            }


            //aufgabe an buchhaltung einstellen
            if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Decissioned)
            {
                // The accounting task is created only after approval, and only when the
                // AbsenteeismManagementUser setting names a user.
                string sAbsenceManagmentUser = GeneralProperties.gsGetGeneralProperty(oClientInfo, "AbsenteeismManagementUser");
                if (sAbsenceManagmentUser.bIsNotNullOrEmpty())
                {
                    // Builds "name, number" from the address matchcode, or Name1 when there is no
                    // matchcode. It falls back to the employee number alone when the combined text
                    // is null.
                    string sAdress = oClientInfo.gsGetDBValuePQ("COALESCE(ISNULL(a.Matchcode,a.Name1) + ', ' + e.EmployeeNumber ,e.EmployeeNumber)", "tdEmployees e Inner Join tdAddresses a On a.AddressID = e.AddressID", "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", oReq.EmployeeID));
                    string sTaskDesc = Dictionary.gsTranslate(oClientInfo, "Bestätigung der Abwesenheit für") + " " + sAdress;
                    Task oTask = new Task();
                    oTask.gbNew(oClientInfo);
                    oTask.oMember.set_Prop("UserName", sAbsenceManagmentUser);
                    oTask.oMember.set_Prop("TaskDesc", sTaskDesc);
                    // The task text shows the absence period as dates only, without times.
                    oTask.oMember.set_Prop("TaskText", $"{Dictionary.gsTranslate(oClientInfo, "Zeitraum der Abwesenheit")}: {DataTypeFunctions.gsDate2Str(oReq.AbsenceStartDate)} - {DataTypeFunctions.gsDate2Str(oReq.AbsenceEndDate)}");
                    oTask.oMember.set_Prop("TaskDate", System.DateTime.Today);
                    oTask.oMember.set_Prop("TaskDueDate", System.DateTime.Today);
                    oTask.oMember.set_Prop("TaskCommand", "");
                    oTask.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);

                    // The value returned by glSave is not used, so this step never makes the
                    // decision fail.
                    oTask.glSave(oClientInfo, false, false);
                }
            }
            // Resource absences are synced only for types whose setting is -1, not for
            // ChanceRequested, and only when the employee has a resource.
            if (lSubstractFromTotal == -1 && lRequestStatus != (int)EmployeeLeaveRequestStatusesEnum.ChanceRequested)
            {
                //Abwesenheit als ressourcenabwesenheit eintragen.
                int lResourceID = EmployeeAbsencesTools.glGetResourceID(oClientInfo, oReq.EmployeeID);

                if (lResourceID != 0)
                {
                    oParam = new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID);
                    if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Decissioned)
                    {
                        //Update oder insert ResourceAbsence
                        oParam.AddParamDateTime("AllocFrom", oReq.AbsenceStartDate);
                        oParam.AddParamDateTime("AllocTo", oReq.AbsenceEndDate);

                        // Approval updates the dates of an existing resource absence linked to the
                        // request. Otherwise it inserts a new one with a freshly reserved
                        // AbsenceID, the type description and the employee-absence type, with
                        // CalendarID set to 0.
                        if (DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdResourceAbsences", "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", oParam))
                        {
                            DataMethods2.glDBUpdatePQ(oClientInfo, "tdResourceAbsences", "AllocFrom=@AllocFrom, AllocTo=@AllocTo", "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", oParam);
                        }
                        else
                        {
                            int lAbsenceID = RecordID.glGetNextRecordID(oClientInfo, "tdResourceAbsences");
                            oParam.AddParamInt("AbsenceID", lAbsenceID);
                            oParam.AddParamInt("ResourceID", lResourceID);
                            // The description is the absence type's text, looked up again by type
                            // id.
                            oParam.AddParamString("AbsenceDesc", oClientInfo.gsGetDBValue("AbsenteeismTypeDesc", "tdAbsenteeismTypes", "AbsenteeismTypeID=" + oReq.AbsenteeismTypeID.ToString()));
                            oParam.AddParamInt("AbsenceTypeID", (int)PlanAllocAbsenceType.EmployeeAbsence);

                            //CalenderID = 0 ist default
                            //ResourceType ist default

                            DataMethods2.glDBExecutePQ(oClientInfo, "INSERT tdResourceAbsences (AbsenceID,ResourceID,AllocFrom,AllocTo,AbsenceDesc,AbsenceTypeID,EmployeeLeaveRequestsID,CalendarID) VALUES (@AbsenceID,@ResourceID,@AllocFrom,@AllocTo,@AbsenceDesc,@AbsenceTypeID,@EmployeeLeaveRequestsID,0)", oParam);
                        }
                    }
                    else if (lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Declined || lRequestStatus == (int)EmployeeLeaveRequestStatusesEnum.Canceled)
                    {
                        //delete ResourceAbsence
                        int lAbsenceID = oClientInfo.glGetDBValuePQ("AbsenceID", "tdResourceAbsences", "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", oParam, 0, wfEnumDataSources.wfDataSourceData);
                        // A decline or cancel removes the linked resource absence. Its allocation
                        // rows are deleted first, so no allocation keeps pointing at the removed
                        // AbsenceID.
                        if (lAbsenceID > 0)
                        {
                            oParam.AddParamInt("AbsenceID", lAbsenceID);
                            DataMethods2.glDBDeletePQ(oClientInfo, "tdResourceAllocation", "AbsenceID=@AbsenceID", oParam);
                            DataMethods2.glDBDeletePQ(oClientInfo, "tdResourceAbsences", "AbsenceID=@AbsenceID", oParam);

                        }
                    }
                }
            }

            // After event for the decision. Handlers receive the submitted form instance, not the
            // loaded one, along with the possibly shifted status; their result is not read back.
            DynamicObject oData = new DynamicObject();
            oData.set_Prop("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID);
            oData.set_Prop("EmployeeLeaveRequest", oParams);
            oData.set_Prop("RequestStatus", lRequestStatus);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "HRMEmployeeAbsences", "DecideLeaveRequest", "", oData);

            return true;
        }

        /// <summary>
        /// Fills this instance from form-style XML sub nodes. Employee id, start date, end date and
        /// absence type are required and give a translated error when missing or zero; other values
        /// default to empty, false or zero. It ends by loading the absence type flags and fails if
        /// the type does not exist. The order of start and end dates is not compared here.
        /// </summary>
        public bool gbInit(XmlNode oXmlNode, ref string sError)
        {
            EmployeeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtEmployeeID", ""));
            if (EmployeeID == 0)
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Mitarbeiterdaten.");
                return false;
            }

            string sAbsenceStartDate = XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtAbsenceStartDate", "");
            if (sAbsenceStartDate.bIsNullOrEmpty())
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein Startdatum ein.");
                return false;
            }

            string sAbsenceEndDate = XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtAbsenceEndDate", "");
            if (sAbsenceEndDate.bIsNullOrEmpty())
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie ein Enddatum ein.");
                return false;
            }

            // The dates are converted only after both strings are known to be non-empty;
            // mbCreateNew later replaces their times.
            AbsenceStartDate = DataTypeFunctions.gdtCDate(sAbsenceStartDate);
            AbsenceEndDate = DataTypeFunctions.gdtCDate(sAbsenceEndDate);

            AbsenteeismTypeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtAbsenteeismTypeID", ""));
            if (AbsenteeismTypeID == 0)
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie einen Fehlzeittyp an.");
                return false;
            }

            // Optional. Zero is accepted because mbInitVacationBaseData later sets the approver
            // from the vacation record.
            ApprovalEmployeeID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtApprovalEmployeeID", ""));

            CreateAppointmentForAbsence = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "chkCreateAppointmentForAbsence", ""));
            IsHalfDayPM = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "chkHalfDayPM", ""));
            IsHalfDayAM = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "chkHalfDayAM", ""));

            MemoText = XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtMemoText", "");
            DeviationReason = XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtDeviationReason", "");

            // Day count and both balances are taken as submitted; mbCreateNew writes the balances
            // to the vacation record without recalculating them.
            AbsenceDayCount = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtAbsenceDayCount", ""));
            VacationDaysTaken = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtVacationDaysTaken", ""));
            RemainingVacationDays = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtRemainingVacationDays", ""));

            LeaveRequestStatus = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtLeaveRequestStatus", ""));
            // Non-zero when the form refers to an existing request, which makes the conflict
            // queries exclude that request.
            EmployeeLeaveRequestsID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oXmlNode, "txtEmployeeLeaveRequestsID", ""));

            //Andere Properties initialisieren
            if (!mbInitAbsenteeismProperties())
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Ermitteln der Fehlzeitdaten.");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs creation and turns any exception into a false result, with its message in sError
        /// and the full text logged. Unlike gbDecideLeaveRequest, it opens no transaction of its
        /// own.
        /// </summary>
        public bool gbCreateNew(ref string sError, ref int lError)
        {
            try
            {
                return mbCreateNew(ref sError, ref lError);
            }
            catch (System.Exception e)
            {
                sError = e.Message;
                oClientInfo.LogSysEvent(e.ToString());
                return false;
            }
        }
        /// <summary>
        /// Overload for callers that do not need the numeric error code.
        /// </summary>
        public bool gbCreateNew(ref string sError)
        {
            int lError = 0;
            return gbCreateNew(ref sError, ref lError);
        }

        /// <summary>
        /// Creates the request described by this instance, which gbInit must have filled. Times are
        /// fixed first: the start is 08:00, or 12:30 with the first half-day flag, and the end is
        /// 17:00, or 12:00 with the last one. A one-day request with both flags set therefore runs
        /// from 12:30 to 17:00. Then the vacation record is checked, conflicts and approvers are
        /// resolved, and the row is inserted and logged. Balances are written next, and without
        /// auto-approval, tasks and appointments are created. lError carries a code only for an
        /// absent approver.
        /// </summary>
        private bool mbCreateNew(ref string sError, ref int lError)
        {
            //wenn nicht ganzttgig nimm die anfangszeit als VonDatum und die endzeit vom endedatum


            if (AbsenceStartDate.Date == AbsenceEndDate.Date && IsHalfDayPM && IsHalfDayAM)
                IsHalfDayAM = false;

            //Von
            if (IsHalfDayPM)
                AbsenceStartDate = new DateTime(AbsenceStartDate.Year, AbsenceStartDate.Month, AbsenceStartDate.Day, 12, 30, 0, 0);
            else
                AbsenceStartDate = new DateTime(AbsenceStartDate.Year, AbsenceStartDate.Month, AbsenceStartDate.Day, 8, 0, 0, 0);

            //Bis
            if (IsHalfDayAM)
                AbsenceEndDate = new DateTime(AbsenceEndDate.Year, AbsenceEndDate.Month, AbsenceEndDate.Day, 12, 0, 0, 0);
            else
                AbsenceEndDate = new DateTime(AbsenceEndDate.Year, AbsenceEndDate.Month, AbsenceEndDate.Day, 17, 00, 0, 0);


            //Prüfen auf Stammdatensatz von Start- oder Enddatum des Jahres
            if (EmployeeAbsencesTools.glCheckEmployeeVacationByYear(oClientInfo, AbsenceStartDate.Year, AbsenceEndDate.Year, EmployeeID) == 0)
            {
                // A zero from the year check means no vacation record was found; both the start
                // year and the end year are passed to it.
                sError = Dictionary.gsTranslate(oClientInfo, "Für dieses Jahr liegt kein Urlaubsstammdatensatz vor.");
                return false;
            }

            //Initialisieren des VacationBaseData
            mbInitVacationBaseData(false);

            // Only types with setting -1 are checked for overlaps with the employee's own absences
            // and for clashes with the employee's role as someone else's replacement. The result
            // of the mbInitVacationBaseData call just before is ignored.
            if (SubstractFromTotal == -1)//Urlaub
            {
                //1. Nur mehr ein Zeitabschnitt darf für den Mitarbeiter angelegt sein
                if (mbConflictingAbsences())
                {
                    sError = Dictionary.gsTranslate(oClientInfo, "Für diesen Zeitraum liegt bereits eine Abwesenheit vor.");
                    return false;
                }
                //2. Der Mitarbeiter darf in diesem Zeitraum nicht als Vertretung vorgesehen sein
                if (mbReplacemntAbsenceConflict())
                {
                    sError = Dictionary.gsTranslate(oClientInfo, "Für diesem Zeitraum sind sie bereits als Vertretung vorgesehen.");
                    return false;
                }
            }

            //Bei Autogenehmigung erhält der Mitarbeiter den Status genehmigt und als Genehmiger wird der angemeldete Mitarbeiter hinterlegt
            if (mbAutoApprove)
            {
                // Auto-approval skips every replacement and approver check below.
                EmployeeLeaveRequestStatusID = (int)EmployeeLeaveRequestStatusesEnum.Decissioned;
                ApprovalEmployeeID = EmployeeAbsencesTools.mlGetCurrentUserEmployeeID(oClientInfo);
            }
            else
            {
                //Wenn für die Abwesenheit ein Vertreter hinterlegt ist, muss dieser existieren
                if (IsAbsenceReplacementRequired)
                {
                    // Both checks rely on mbInitVacationBaseData having filled the candidate list
                    // and the chosen replacement. A list with candidates but a zero choice means
                    // every candidate was busy, inactive or absent.
                    if (string.IsNullOrEmpty(sAbsenceReplacementEmployeeIDs))
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "In den Stammdaten ist keine Vertretung hinterlegt.");
                        return false;
                    }

                    if (mlAbsenceReplacementEmployeeID == 0)
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Für diesen Zeitraum liegt bereits eine Abwesenheit für ihre Vertretung vor.");
                        return false;
                    }
                }

                // The client value defaults to -1 when unset and is converted to a boolean.
                bool bCheckApprovalEmployeeAbsent = DataTypeFunctions.gbCBool(ClientValues.glGetClientValue(oClientInfo, "CheckApprovalEmployeeAbsent", -1));
                if (bCheckApprovalEmployeeAbsent)
                {
                    //ist der Genehmiger nicht anwesend?
                    bool bIsAbsent = false;

                    // An employee who is their own approver is never treated as absent.
                    if (ApprovalEmployeeID != EmployeeID)
                        bIsAbsent = mbIsApprovalEmployeeAbsent();

                    if (bIsAbsent)
                    {
                        // Falls back to the absent approver's own approver, from that person's
                        // vacation record for the start year. The request fails with
                        // ErrorCode.ApprovalEmployeeAbsent if there is no such person or that
                        // person is absent too.
                        ApprovalEmployeeID = oClientInfo.glGetDBValue("ApproveAbsenceByEmployeeID", "tdEmployeeVacations", $"EmployeeID={ApprovalEmployeeID} AND CalendarYear={AbsenceStartDate.Year}");
                        if (ApprovalEmployeeID == 0 || mbIsApprovalEmployeeAbsent())
                        {
                            sError = Dictionary.gsTranslate(oClientInfo, "Momentan kann ihr Abwesenheitsantrag nicht bearbeitet werden. Befugte Vorgesetzte sind ihrerseits nicht anwesend.");
                            lError = (int)ErrorCode.ApprovalEmployeeAbsent;
                            return false;
                        }
                    }
                }
                //Abwesenheitstyp erfordert Mehtzugsprozess
                if (ApprovalChain)
                {
                    // Approval-chain types start at ChangeApprovalRequested, which sends the first
                    // approval task to the replacement; other types start at Requested.
                    EmployeeLeaveRequestStatusID = (int)EmployeeLeaveRequestStatusesEnum.ChangeApprovalRequested;
                }
                else
                {
                    EmployeeLeaveRequestStatusID = (int)EmployeeLeaveRequestStatusesEnum.Requested;
                }
            }

            //hier die antragsdaten speichern
            EmployeeLeaveRequestsID = RecordID.glGetNextRecordID(oClientInfo, "tdEmployeeLeaveRequests");

            // The id is reserved before the insert, so the same value is used for the row, the log
            // reload and the task links.
            if (EmployeeLeaveRequestsID == 0)
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim erzeugen: GetNextRecordID");
                return false;
            }

            QueryParams oParam = new QueryParams("AbsenteeismTypeID", AbsenteeismTypeID);
            oParam.AddParamLong("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID);
            oParam.AddParamInt("EmployeeID", EmployeeID);
            oParam.AddParamDateTime("AbsenceStartDate", AbsenceStartDate);
            oParam.AddParamDateTime("AbsenceEndDate", AbsenceEndDate);
            oParam.AddParamCurr("AbsenceDayCount", AbsenceDayCount);
            oParam.AddParamLong("EmployeeLeaveRequestStatusID", EmployeeLeaveRequestStatusID);
            // The replacement is stored only for types that require one; otherwise an empty string
            // is stored.
            oParam.AddParamString("AbsenceReplacementEmployeeID", IsAbsenceReplacementRequired ? AbsenceReplacementEmployeeID.ToString() : "");
            oParam.AddParamInt("CreateAppointmentForAbsence", DataTypeFunctions.glCInt(CreateAppointmentForAbsence));
            oParam.AddParamString("MemoText", MemoText);
            oParam.AddParamInt("ApprovalEmployeeID", ApprovalEmployeeID);
            oParam.AddParamDateTime("CreationDate", DateTime.Now);
            oParam.AddParamString("CreationUser", oClientInfo.oClientProperties.sCurrentUser);

            StringBuilder sbSQL = new StringBuilder("INSERT tdEmployeeLeaveRequests (");
            // PreEmployeeLeaveRequestStatusID is inserted as the literal 0. DeviationReason is
            // left out because it is written afterwards as a memo.
            sbSQL.Append("EmployeeLeaveRequestsID,EmployeeID,AbsenteeismTypeID,AbsenceStartDate,AbsenceEndDate,AbsenceDayCount,EmployeeLeaveRequestStatusID,PreEmployeeLeaveRequestStatusID,AbsenceReplacementEmployeeID,CreateAppointmentForAbsence,MemoText,ApprovalEmployeeID,CreationDate,CreationUser");
            sbSQL.Append(") VALUES (@EmployeeLeaveRequestsID,@EmployeeID,@AbsenteeismTypeID,@AbsenceStartDate,@AbsenceEndDate,@AbsenceDayCount,@EmployeeLeaveRequestStatusID,0,@AbsenceReplacementEmployeeID,@CreateAppointmentForAbsence,@MemoText,@ApprovalEmployeeID,@CreationDate,@CreationUser)");

            // All follow-up work depends on the insert reporting at least one affected row.
            if (DataMethods2.glDBExecutePQ(oClientInfo, sbSQL.ToString(), oParam) > 0)
            {
                //memofeld schreiben
                if (!string.IsNullOrEmpty(DeviationReason))
                    DataMethods2.gbUpdateMemo(oClientInfo, "tdEmployeeLeaveRequests", "DeviationReason", DeviationReason, "EmployeeLeaveRequestsID=" + EmployeeLeaveRequestsID.ToString());

                //Abwesenheitsantrag loggen
                EmployeeLeaveRequest oLog = new EmployeeLeaveRequest(oClientInfo, DateTime.Now, oClientInfo.oClientProperties.sCurrentUser, EmployeeLeaveRequestsID);
                // The freshly inserted row is reloaded through the loading constructor and logged
                // with 0 as the request id argument, so the log reflects what was actually stored.
                int lLogId = EmployeeAbsencesTools.glLogLeaveRequest(oClientInfo, oLog, 0);

                if (lLogId == 0)
                {
                    sError = Dictionary.gsTranslate(oClientInfo, "Eintrag in die Historie fehlgeschlagen");
                    return false;
                }

                if (ChangeLogMethods.gbChangeLogWithValues(oClientInfo, (int)pmChangeLog.AbsenceRequest))
                {
                    // Reads the new log row, which is written as a new change-log entry with no
                    // before image.
                    Recordset rs = oClientInfo.grsGetDBRecordsetPQ("*", "tdEmployeeLeaveRequestLogs", "EmployeeLeaveRequestLogID=@EmployeeLeaveRequestLogID", new QueryParams("EmployeeLeaveRequestLogID", lLogId), "", "", wfEnumDataSources.wfDataSourceData);

                    // Neu erstellte Datensätze müssen nicht verglichen werden.
                    if (!ChangeLogMethods.gbWriteChangeLogNew(oClientInfo, "EmployeeLeaveRequestLogs", lLogId.ToString(), "", rs, oClientInfo.oClientProperties.sCurrentUser))
                    {
                        sError = Dictionary.gsTranslate(oClientInfo, "Eintrag in die Historie fehlgeschlagen");
                        return false;
                    }
                }

                //neue vacation base data schreiben
                if (EmployeeAbsencesTools.glUpdateEmployeeVacationBaseData(oClientInfo, VacationDaysTaken, RemainingVacationDays, EmployeeID, AbsenceStartDate.Year) == 0)
                {
                    // The submitted taken and remaining days are written to the vacation record
                    // for the start year; zero from the update means failure.
                    sError = Dictionary.gsTranslate(oClientInfo, "Speicherung der Stammdaten fehlgeschlagen");
                    return false;
                }

                //Aufgaben //////////////////////////
                if (!mbAutoApprove)
                {
                    //aufgabe für vertretung erstellen
                    int lTaskRes;

                    // Under an approval chain the first approval task goes to the chosen
                    // replacement; otherwise it goes to the approver.
                    if (EmployeeLeaveRequestStatusID == (int)EmployeeLeaveRequestStatusesEnum.ChangeApprovalRequested)
                        lTaskRes = EmployeeAbsencesTools.glCreateAbsenceApprovalTask(oClientInfo, mlAbsenceReplacementEmployeeID, EmployeeLeaveRequestsID);
                    else
                        lTaskRes = EmployeeAbsencesTools.glCreateAbsenceApprovalTask(oClientInfo, ApprovalEmployeeID, EmployeeLeaveRequestsID);

                    // A positive task id is linked to the request. A result of -1 on an
                    // approval-chain request gives a message about the missing replacement; any
                    // other value gives a generic one.
                    if (lTaskRes > 0)
                        DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "AbsenceRequestTaskID=" + lTaskRes.ToString(), "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID));
                    else
                    {
                        if (lTaskRes == -1 && EmployeeLeaveRequestStatusID == (int)EmployeeLeaveRequestStatusesEnum.ChangeApprovalRequested)
                            sError = Dictionary.gsTranslate(oClientInfo, "Dieser Fehlzeitentyp erfordert einen Vertreter. Bitte prüfen Sie Ihre Mitarbeiterstammdaten, oder wenden Sie sich an einen Administrator.");
                        else
                            sError = Dictionary.gsTranslate(oClientInfo, "Anlegen einer Aufgabe ist fehlgeschlagen.");
                        return false;
                    }

                    //prüfen ob ein planned Appointment angelegt werden soll
                    if (CreateAppointmentForAbsence)
                    {
                        // Resource 0 means the employee's own calendar. The appointment id is
                        // stored so a later decision can delete it.
                        int lAbsenceTaskID = EmployeeAbsencesTools.glCreateAppointmentForAbsence(oClientInfo, EmployeeID, AbsenceStartDate, AbsenceEndDate, 0);
                        if (lAbsenceTaskID == 0)
                        {
                            sError = Dictionary.gsTranslate(oClientInfo, "Terminanlage fehlgeschlagen.");
                            return false;
                        }
                        DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "PlannedAbsenceTaskID=" + lAbsenceTaskID.ToString(), "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID));
                    }

                    //prüfen ob im Settings in einen zusätzlichen Kalender eingetragen werden soll.
                    int lResourceID = GeneralProperties.glGetGeneralProperty(oClientInfo, "AddResourceIDForAbsenceAppointment");
                    // A second appointment goes to the resource named by the
                    // AddResourceIDForAbsenceAppointment setting; its id is stored in
                    // AddApptTaskID.
                    if (lResourceID > 0)
                    {
                        int lAbsenceTaskID = EmployeeAbsencesTools.glCreateAppointmentForAbsence(oClientInfo, EmployeeID, AbsenceStartDate, AbsenceEndDate, lResourceID);
                        if (lAbsenceTaskID == 0)
                        {
                            sError = Dictionary.gsTranslate(oClientInfo, "Terminanlage für zusätzlichen Kalender fehlgeschlagen.");
                            return false;
                        }
                        DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "AddApptTaskID=" + lAbsenceTaskID.ToString(), "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID));
                    }

                    //Aufgabe an ersatzmitarbeiter wenn vorhanden
                    if (!mbCreateReplacementNotificationTasks())
                    {
                        // Fails only when a replacement is required and either none was chosen,
                        // the replacement's employee row is missing, or the task could not be
                        // saved.
                        sError = Dictionary.gsTranslate(oClientInfo, "Anlegen einer Aufgabe für ihre Vertretung ist fehlgeschlagen");
                        return false;
                    }
                }
            }
            else
            {
                sError = Dictionary.gsTranslate(oClientInfo, "Fehler beim Speichern der Daten.");
                return false;
            }

            // After event for creation, raised only when every step above succeeded. Handlers see
            // this request and may change both the result and the error text, so a completed save
            // can still be reported as failed. Missing properties read back as false and empty.
            bool res = true;
            DynamicObject oData = new DynamicObject();
            oData.set_Prop("LeaveRequest", this);
            oData.set_Prop("Res", res);
            oData.set_Prop("Error", sError);
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "HRMEmployeeLeaveRequest", "CreateNew", "", oData);
            res = oData.get_bProp("Res", false);
            sError = oData.get_sProp("Error", "");

            return res;

        }

        //Filtert nicht-numerische Werte aus der ID-Liste
        private string msHandleIds(string sIDs)
        {
            // Never returns an empty string: null, empty or fully non-numeric input gives "0".
            // Otherwise the numeric entries are kept in order, so "4,a,9" becomes "4,9".
            if (string.IsNullOrEmpty(sIDs)) return "0";

            int lID = 0;
            sIDs = string.Join(",", sIDs.Split(',').Where(sID => int.TryParse(sID, out lID)));

            if (string.IsNullOrEmpty(sIDs))
                return "0";
            return sIDs;
        }

        private bool mbConflictingAbsences()
        {
            // Checks the request's own employee.
            return mbConflictingAbsences(EmployeeID);
        }

        /// <summary>
        /// True when the employee has another request overlapping this request's dates whose type
        /// has the Debit setting and whose status is neither Declined nor Canceled. If so, a second
        /// query looks for a Plus-type request whose dates enclose the whole range, and finding one
        /// turns the result false.
        /// </summary>
        private bool mbConflictingAbsences(int lEmployeeID)
        {
            string query = "tdEmployeeLeaveRequests r "
                                    + "inner join tdAbsenteeismTypes t "
                                    + "on r.AbsenteeismTypeID=t.AbsenteeismTypeID";


            QueryParams oQueryParams = new QueryParams("EmployeeID", lEmployeeID);
            oQueryParams.AddParamDateTime("StartDate", AbsenceStartDate);
            oQueryParams.AddParamDateTime("EndDate", AbsenceEndDate);
            oQueryParams.AddParamInt("SubstractFromTotal", (int)ExecuteVacationDaysEnum.Debit);

            StringBuilder sbW = new StringBuilder("r.EmployeeID=@EmployeeID");
            sbW.Append(" AND t.SubstractFromTotal=@SubstractFromTotal");
            // Declined and canceled requests never block a new one.
            sbW.Append(" AND r.EmployeeLeaveRequestStatusID<>" + (long)EmployeeLeaveRequestStatusesEnum.Declined + " AND r.EmployeeLeaveRequestStatusID<>" + (long)EmployeeLeaveRequestStatusesEnum.Canceled);

            // When an existing request is edited, its own row is excluded so it does not conflict
            // with itself.
            if (EmployeeLeaveRequestsID != 0)
            {
                sbW.Append(" AND r.EmployeeLeaveRequestsID<>@EmployeeLeaveRequestsID");
                oQueryParams.AddParamLong("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID);
            }
            StringBuilder sbW2 = new StringBuilder();


            // Overlap test: an existing start or end inside the new range, with both bounds
            // inclusive, or an existing absence strictly enclosing it. Example: an existing
            // absence from day 1 to day 10 and a new one from day 3 to day 5. Neither endpoint
            // falls within 3 to 5, but the third clause matches.
            sbW2.Append(" AND ((r.AbsenceStartDate BETWEEN @StartDate AND @EndDate)");
            sbW2.Append(" OR (r.AbsenceEndDate BETWEEN @StartDate AND @EndDate)");
            sbW2.Append(" OR (r.AbsenceStartDate < @StartDate AND r.AbsenceEndDate > @EndDate))");

            bool bRes = DataMethods.gbDBExistsPQ(oClientInfo, "1", query, sbW.ToString() + sbW2.ToString(), oQueryParams);

            //Abwesenheiten, die den gesamten Zeitraum umschließen, gelten nicht als Konflikt
            if (bRes)
            {
                oQueryParams.AddParamInt("SubstractFromTotal", (int)ExecuteVacationDaysEnum.Plus);
                // Reuses the same base filter, with the SubstractFromTotal parameter added again
                // with the Plus value, and tests containment instead of overlap.
                if (DataMethods.gbDBExistsPQ(oClientInfo, "1", query, sbW.ToString() + " AND (r.AbsenceStartDate<=@StartDate AND r.AbsenceEndDate>=@EndDate)", oQueryParams))
                    bRes = false;
            }

            return bRes;
        }

        /// <summary>
        /// Walks the candidate list in order and returns the first positive id other than the
        /// employee. That candidate must be active, not already a replacement on an overlapping
        /// request, and without an overlapping Debit absence of their own. Returns 0 if no one
        /// qualifies.
        /// </summary>
        private int mlGetFirstFreeReplacementEmployee()
        {
            foreach (string sRepEmpId in AbsenceReplacementEmployeeIDs)
            {
                int lRepEmpID = DataTypeFunctions.glCInt(sRepEmpId);

                if (lRepEmpID <= 0 || lRepEmpID == EmployeeID)
                    continue;

                // Both conflict checks use this request's dates and still exclude this request's
                // own row, even though they are run for the candidate's id.
                if (mbIsEmployeeActive(lRepEmpID) && !mbReplacemntAbsenceConflict(lRepEmpID) && !mbConflictingAbsences(lRepEmpID))
                {
                    return lRepEmpID;
                }
            }
            return 0;
        }

        private bool mbReplacemntAbsenceConflict()
        {
            return mbReplacemntAbsenceConflict(EmployeeID);
        }

        private bool mbIsEmployeeActive(int lEmployeeID)
        {
            // Active means the employee is not disabled, with null treated as 0, and the linked
            // address has InActive equal to 0.
            return oClientInfo.gbDBExistsPQ("1", "tdEmployees e INNER JOIN tdAddresses a ON e.AddressID=a.AddressID", "e.EmployeeID=@EmployeeID AND ISNULL(e.IsDisabled,0)=0 AND a.InActive=0", new QueryParams("EmployeeID", lEmployeeID));
        }

        /// <summary>
        /// True when the employee is stored as the replacement on another overlapping request that
        /// is neither Declined nor Canceled. Unlike mbConflictingAbsences, the enclosing clause
        /// here is inclusive and no absence type filter applies.
        /// </summary>
        private bool mbReplacemntAbsenceConflict(int lEmployeeID)
        {
            //in dem Zeitraum darf der Mitarbeiter nicht bereits als Vertretung eingetragen sein
            QueryParams oQueryParams = new QueryParams("EmployeeID", lEmployeeID);
            oQueryParams.AddParamDateTime("StartDate", AbsenceStartDate);
            oQueryParams.AddParamDateTime("EndDate", AbsenceEndDate);

            StringBuilder sbW = new StringBuilder("r.AbsenceReplacementEmployeeID=@EmployeeID");
            sbW.Append(" AND r.EmployeeLeaveRequestStatusID<>" + (long)EmployeeLeaveRequestStatusesEnum.Declined + " AND r.EmployeeLeaveRequestStatusID<>" + (long)EmployeeLeaveRequestStatusesEnum.Canceled);

            if (EmployeeLeaveRequestsID != 0)
            {
                sbW.Append(" AND r.EmployeeLeaveRequestsID<>@EmployeeLeaveRequestsID");
                oQueryParams.AddParamLong("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID);
            }

            sbW.Append(" AND ((r.AbsenceStartDate BETWEEN @StartDate AND @EndDate)");
            sbW.Append(" OR (r.AbsenceEndDate BETWEEN @StartDate AND @EndDate)");
            sbW.Append(" OR (r.AbsenceStartDate <= @StartDate AND r.AbsenceEndDate >= @EndDate))");

            return oClientInfo.gbDBExistsPQ("1", "tdEmployeeLeaveRequests r", sbW.ToString(), oQueryParams);
        }

        /// <summary>
        /// Tells whether the approver is away right now. The checked span runs from now to the
        /// request start, or is just the current moment when the start is already past. The
        /// approver counts as absent when one of their Debit-type requests covers the whole span,
        /// unless one of their Plus-type requests overlaps it.
        /// </summary>
        private bool mbIsApprovalEmployeeAbsent()
        {

            DateTime dtChangeDate = System.DateTime.Now;

            // Example: now is Monday 09:00 and the request starts Friday 08:00, so the span runs
            // from Monday 09:00 to Friday 08:00. A request that began last week gives a span of
            // just now.
            DateTime dtCheckAbsenceStart = (dtChangeDate <= AbsenceStartDate) ? AbsenceStartDate : dtChangeDate;

            //prüfen auf existierende fehlzeiten von ApprovalEmployee
            QueryParams oQueryParams = new QueryParams("EmployeeID", ApprovalEmployeeID);

            oQueryParams.AddParamDateTime("StartDate", dtChangeDate);
            oQueryParams.AddParamDateTime("EndDate", dtCheckAbsenceStart);
            oQueryParams.AddParamInt("SubstractFromTotal", DataTypeFunctions.glCInt(ExecuteVacationDaysEnum.Debit));

            //Where
            StringBuilder sbW = new StringBuilder("r.EmployeeID=@EmployeeID");
            sbW.Append(" AND t.SubstractFromTotal=@SubstractFromTotal");
            sbW.Append(" AND r.EmployeeLeaveRequestStatusID<>" + (long)EmployeeLeaveRequestStatusesEnum.Declined + " AND r.EmployeeLeaveRequestStatusID<>" + (long)EmployeeLeaveRequestStatusesEnum.Canceled);

            string sA = "tdEmployeeLeaveRequests r inner join tdAbsenteeismTypes t on r.AbsenteeismTypeID=t.AbsenteeismTypeID";

            //prüfen ob die befugte Person gerade mitten im Urlaub ist.
            bool bRes = oClientInfo.gbDBExistsPQ("1", sA, sbW.ToString() + " AND r.AbsenceStartDate <= @StartDate AND r.AbsenceEndDate >= @EndDate", oQueryParams);

            if (bRes)
            {
                oQueryParams.AddParamInt("SubstractFromTotal", (int)ExecuteVacationDaysEnum.Plus);
                string sOverlap = " AND ((r.AbsenceStartDate BETWEEN @StartDate AND @EndDate) OR (r.AbsenceEndDate BETWEEN @StartDate AND @EndDate) OR (r.AbsenceStartDate <= @StartDate AND r.AbsenceEndDate >= @EndDate))";
                // The second query flips the result: any overlapping Plus-type request clears the
                // absence.
                bRes = !oClientInfo.gbDBExistsPQ("1", sA, sbW.ToString() + sOverlap, oQueryParams);
            }
            return bRes;
        }

        /// <summary>
        /// Creates a notification task for the chosen replacement and links it to the request.
        /// Returns true without doing anything when the type needs no replacement. Returns false
        /// when no replacement was chosen or the replacement's employee row is missing. No task is
        /// made when the replacement has no user account or is the employee.
        /// </summary>
        private bool mbCreateReplacementNotificationTasks()
        {
            if (!IsAbsenceReplacementRequired) return true;
            if (AbsenceReplacementEmployeeID == 0) return false;

            FastRecordset rs = oClientInfo.gfrsGetFastRecordsetPQ("UserAccount,EmployeeID", "tdEmployees", "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", AbsenceReplacementEmployeeID), "", "", wfEnumDataSources.wfDataSourceData);

            if (rs.EOF) return false;
            string sUserName = rs[0].sValue;
            int lEmployeeID = rs[1].lValue;

            if (sUserName.bIsNotNullOrEmpty() && lEmployeeID != EmployeeID)
            {
                // The requester's name in the task text is the address matchcode, or Name1 when
                // that is null.
                string sEmployeeMatchcode = oClientInfo.gsGetDBValuePQ("COALESCE(tdAddresses.Matchcode,tdAddresses.Name1)", "tdEmployees Join tdAddresses On tdAddresses.AddressID = tdEmployees.AddressID", "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", EmployeeID));
                string sReplacementDesc = $"{Dictionary.gsTranslate(oClientInfo, "Für den Zeitraum")} {AbsenceStartDate.ToString()} - {AbsenceEndDate.ToString()} {Dictionary.gsTranslate(oClientInfo, "vertreten sie")}: {sEmployeeMatchcode}.";

                Task oTask = new Task();
                oTask.gbNew(oClientInfo);
                oTask.oMember.set_Prop("UserName", sUserName);
                oTask.oMember.set_Prop("TaskDesc", sReplacementDesc);
                oTask.oMember.set_Prop("TaskDate", System.DateTime.Today);
                // The due date is the first absence day, so the task falls due when the absence
                // starts.
                oTask.oMember.set_Prop("TaskDueDate", AbsenceStartDate);
                oTask.oMember.set_Prop("TaskType", (int)TaskTypes.AbsenceNotification);
                oTask.oMember.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);

                int lTaskID = oTask.glSave(oClientInfo, false, false);
                if (lTaskID > 0)
                {
                    // The task id is stored so a later decline or cancel can mark the task done.
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdEmployeeLeaveRequests", "ReplacementNotificationTaskID=" + lTaskID.ToString(), "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", EmployeeLeaveRequestsID));
                    return true;
                }
                return false;
            }
            return true;
        }


        private string msGetEmployeeMatchcode(int lEmployeeID)
        {
            // Matchcode of the employee's address through a left join, so an employee without an
            // address still matches a row.
            return oClientInfo.gsGetDBValuePQ("tdAddresses.Matchcode", "tdEmployees LEFT JOIN tdAddresses ON tdAddresses.AddressID = tdEmployees.AddressID", "EmployeeID=@EmployeeID", new QueryParams("EmployeeID", lEmployeeID));
        }

        /// <summary>
        /// Reads only the stored status id of a request, without loading the object.
        /// </summary>
        public static int glGetRequestStatus(ClientInfo oClientInfo, int lEmployeeLeaveRequestsID)
        {
            return oClientInfo.glGetDBValuePQ("EmployeeLeaveRequestStatusID", "tdEmployeeLeaveRequests", "EmployeeLeaveRequestsID=@EmployeeLeaveRequestsID", new QueryParams("EmployeeLeaveRequestsID", lEmployeeLeaveRequestsID), 0, wfEnumDataSources.wfDataSourceData);
        }

    }
}
