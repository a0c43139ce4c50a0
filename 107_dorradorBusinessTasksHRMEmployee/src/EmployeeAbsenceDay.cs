/*
 * Classifies a single calendar day for absence planning: on construction it records whether the
 * day is a Saturday or Sunday, looks up a holiday or special-day description from the database,
 * and sets half-day flags. The description comes from msGetHighDay, which checks the time model's
 * dated entries and enabled weekdays when time-model use is switched on, otherwise treats weekends
 * as non-working, and finally falls back to a table of special days that recur every year. The
 * same lookup sets IsWorkingDay, so that flag only holds a real value once a constructor has run
 * checkIfLegalHoliday.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Resources;

namespace dorrador.BusinessTasks.HRMEmployeeAbsences {
    [Serializable]
    public class EmployeeAbsenceDay {

        /// <summary>
        /// Client context passed to every database and general-property lookup made while
        /// classifying the day.
        /// </summary>
        ClientInfo moClientInfo;
        DateTime mDay;
        bool mbIsSaturday;
        bool mbIsSunday;
        string msLegalHoliday;
        /// <summary>
        /// Time model ID; a value of zero or below skips the time-model lookup in msGetHighDay.
        /// </summary>
        int mlTimeModel;
        /// <summary>
        /// Written only by msGetHighDay; IsWorkingDay exposes it without a setter.
        /// </summary>
        bool mbIsWorkingDay;

        private bool _isHalfDayAM;
        private bool _isHalfDayPM;
        /// <summary>
        /// Taken from the HalfDay column of a matching special day; a half special day still counts
        /// as a working day.
        /// </summary>
        private bool _isHalfSpecialDay;

        public int TimeModel { get { return mlTimeModel; } set { mlTimeModel = value; } }
        public DateTime day { get { return mDay; } set { mDay = value; } }
        public bool isHalfDayAM { get { return _isHalfDayAM; } set { _isHalfDayAM = value; } }
        public bool isHalfDayPM { get { return _isHalfDayPM; } set { _isHalfDayPM = value; } }
        public bool isHalfSpecialDay { get { return _isHalfSpecialDay; } set { _isHalfSpecialDay = value; } }
        public bool isSaturday { get { return mbIsSaturday; } set { mbIsSaturday = value; } }
        public bool isSunday { get { return mbIsSunday; } set { mbIsSunday = value; } }
        public bool IsWorkingDay { get { return mbIsWorkingDay; } }
        public string legalHoliday { get { return msLegalHoliday; } set { msLegalHoliday = value; } }

        #region constructors
        public EmployeeAbsenceDay(ClientInfo oClientInfo, DateTime dtDate) {

            this.moClientInfo = oClientInfo;
            this.mDay = dtDate;
            // Resolves the time model from the current user's employee instead of taking it as an
            // argument.
            this.mlTimeModel = EmployeeAbsencesTools.glGetEmployeeTimeModel(oClientInfo, EmployeeAbsencesTools.mlGetCurrentUserEmployeeID(oClientInfo));
            checkIfSaturday();
            checkIfSunday();
            // Must run after the Saturday and Sunday checks, because msGetHighDay reads those
            // flags when no time model applies.
            checkIfLegalHoliday();
            checkIfHalfDay();
        }

        public EmployeeAbsenceDay(ClientInfo oClientInfo, int lTimeModelID, DateTime dtDate) {

            this.moClientInfo = oClientInfo;
            this.mDay = dtDate;
            this.mlTimeModel = lTimeModelID;
            checkIfSaturday();
            checkIfSunday();
            checkIfLegalHoliday();
            checkIfHalfDay();
        }

        /// <summary>
        /// Unlike the other constructors, this one takes the half-day flags from the caller instead
        /// of reading them from the time of day, so a 12:00 or 12:30 time has no effect here.
        /// </summary>
        public EmployeeAbsenceDay(ClientInfo oClientInfo, int lTimeModelID, DateTime dtDate,Boolean bIsHalfDayPM = false,Boolean bIsHalfDayAM=false) {

            this.moClientInfo = oClientInfo;
            this.mDay = dtDate;
            this.mlTimeModel = lTimeModelID;
            checkIfSaturday();
            checkIfSunday();
            checkIfLegalHoliday();
            this._isHalfDayPM = bIsHalfDayPM;
            this._isHalfDayAM = bIsHalfDayAM;
        }

        #endregion
        #region helpermethodes

        private void checkIfSaturday() {
            mbIsSaturday = (day.DayOfWeek == DayOfWeek.Saturday);
        }

        private void checkIfSunday() {
            mbIsSunday = (mDay.DayOfWeek == DayOfWeek.Sunday);
        }

        private void checkIfLegalHoliday() {
            msLegalHoliday = msGetHighDay();
        }

        private void checkIfHalfDay() {
            // The time of day encodes the half: 12:30 marks an afternoon half day, 12:00 a morning
            // half day, and any other time, such as midnight for a plain date, clears both flags.
            if (day.Hour == 12 && day.Minute == 30) {
                _isHalfDayAM = false;
                _isHalfDayPM = true;
            } else if(day.Hour == 12 && day.Minute == 0) {
                _isHalfDayAM = true;
                _isHalfDayPM = false;
            } else
            {
                _isHalfDayAM = false;
                _isHalfDayPM = false;
            }
        }

        /// <summary>
        /// method to check a specific day if it is a high day, saturday, sunday or a working day by considering the respective TimeModelID
        /// </summary>
        /// <returns>String with the high day description, or empty for working day</returns>
        private string msGetHighDay() {

            string sHighDay = string.Empty;
            // Stays 0 unless a time model is set and the AbsenteeismPlaningUseTimeModel property
            // is enabled; while it is 0, the check takes the weekend branch below.
            int lLeastTimeModelMember = 0;

            // get LeastTimeModelMember if timemodel was provided
            if (mlTimeModel > 0 && GeneralProperties.gbGetGeneralProperty(moClientInfo, "AbsenteeismPlaningUseTimeModel", false, 0, 0)) {
                lLeastTimeModelMember = ToolFunctions.glGetLeastTimeModelMember(moClientInfo, mlTimeModel, mDay.Date);
            }
            if (lLeastTimeModelMember > 0) {
                // check if date is defined in selected timemodel
                sHighDay = DataMethods.gsGetDBValuePQ(
                        moClientInfo, "ISNULL(TimeModelEntryDesc,'Sondertag')",
                        "tdTimeModelEntries",
                        "IsDay=-1 AND IsDate=@IsDate AND TimeModelID=" + lLeastTimeModelMember.ToString(),
                        new QueryParams("IsDate", mDay.Date),
                        "",
                        PublicEnums.wfEnumDataSources.wfDataSourceData);

                //if no highday for current date was found, then check if usual worktime is enabled for this day of week, if not use it as highday
                if (string.IsNullOrEmpty(sHighDay)) {
                    //can currently only be used with use of LeastTimeModelMember
                    int lDay = (int)mDay.DayOfWeek;
                    // DayOfWeek numbers Sunday as 0 while IsDay is compared as 1 to 7, so Sunday
                    // becomes 7 and Monday stays 1.
                    if (lDay == 0) lDay = 7;    // change sunday day of week from 0 to 7
                    QueryParams oParams = new QueryParams("IsDay", lDay);
                    oParams.AddParamInt("TimeModel", lLeastTimeModelMember);
                    // A weekday with no Available=-1 entry in the time model is treated as a
                    // non-working special day.
                    if (!DataMethods.gbDBExistsPQ(moClientInfo, "1", "tdTimeModelEntries", "TimeModelID=@TimeModel AND IsDay=@IsDay AND Available=-1", oParams, PublicEnums.wfEnumDataSources.wfDataSourceData)) {
                        sHighDay = "Sondertag";
                    }
                }
            } else {
                // Without a time model, weekends are the only non-working days before the
                // special-day check.
                if (this.isSaturday || this.isSunday) {
                    sHighDay = "Wochenende";
                }
            }

            //if no highday based on the respective general calendar was found, then check sidewide highday calendar
            if (string.IsNullOrEmpty(sHighDay)) {
                QueryParams objParams = new QueryParams();
                objParams.AddParamInt("Day", mDay.Day);
                objParams.AddParamInt("Month", mDay.Month);
                // Matches on day and month only, so an entry recurs every year: a stored 25
                // December of any year matches a 25 December date.
                string sWhereClause = "DATEPART(day,SpecialDay)=@Day AND DATEPART(month,SpecialDay)=@Month";
                if (DataMethods.gbDBExistsPQ(
                            moClientInfo, "1",
                            "tdAbsenteeismSpecialDays", sWhereClause, objParams,
                            PublicEnums.wfEnumDataSources.wfDataSourceData)) {
                    sHighDay = DataMethods.gsGetDBValuePQ(
                                        moClientInfo, "Description",
                                        "tdAbsenteeismSpecialDays", sWhereClause, objParams, "",
                                        PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // A matching entry with an empty description is still marked as a special day,
                    // using the default literal.
                    if (string.IsNullOrEmpty(sHighDay))
                        sHighDay = "Sondertag";
                    _isHalfSpecialDay = DataMethods.gbGetDBValuePQ(
                                        moClientInfo, "HalfDay",
                                        "tdAbsenteeismSpecialDays", sWhereClause, objParams, false,
                                        PublicEnums.wfEnumDataSources.wfDataSourceData);
                }
            }


            //set flag for working day
            this.mbIsWorkingDay = (_isHalfSpecialDay || string.IsNullOrEmpty(sHighDay));

            return sHighDay;
        }
        #endregion
    }
}
