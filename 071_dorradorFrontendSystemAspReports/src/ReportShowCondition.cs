/*
 * Loads one report show condition and evaluates it to a show/hide decision for a report field, its
 * section and the current recordset row. gbInit must run first: it stores the report and the
 * condition settings that every later gbCheck call reads. gbCheck first lets a CheckShowCondition
 * event handler decide, then dispatches on the condition type. The types are fixed record-position
 * checks, And/Or combinations of other conditions loaded on the same report, and query conditions
 * that compare a data field or a system parameter with a compare value. Exceptions in the
 * combination and query paths turn into a false result rather than propagating.
 */
namespace dorrador.FrontendSystem.AspReports
{
    #region Using Directives

    using System;
    using dorrador.Sys.Data;
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Main;

    #endregion
    /// <summary>
    /// One instance per condition ID; the report keeps instances in its ReportShowConditions list,
    /// which combination conditions search by lConditionID.
    /// </summary>
    public class ReportShowCondition
    {
        /// <summary>
        /// Report that owns the condition; set only by a successful gbInit, and while it is null
        /// gbCheck skips the event hook.
        /// </summary>
        private SmartReport moReport;
        /// <summary>
        /// Selects the gbCheck branch: system, combination or query condition.
        /// </summary>
        private ShowConditionType mlConditionType;
        /// <summary>
        /// IDs below 1000 are system conditions that gbInit accepts without a database read.
        /// </summary>
        private int mlConditionID;
        private string msConditionDesc;
        /// <summary>
        /// Compared against ConditionCombinationType.And; any other value makes a combination
        /// behave as Or.
        /// </summary>
        private int mlCombinationType;
        /// <summary>
        /// For query conditions, picks data field, system parameter or aggregation checking.
        /// </summary>
        private int mlValueType;
        /// <summary>
        /// Tells mbCheckDataQuery whether msCompareValue is a literal or the name of a field whose
        /// value is compared.
        /// </summary>
        private int mlCompareValueSource;
        /// <summary>
        /// The value "SmartReportMainDataSource" redirects checks to the report's main data first
        /// record.
        /// </summary>
        private string msValueDataSource;
        /// <summary>
        /// Holds a data field name, a system parameter name such as CurrentUser, or the column
        /// index marker handled in mbCheckDataQuery.
        /// </summary>
        private string msValueField;
        /// <summary>
        /// Operator text such as "=", "&lt;&gt;", "like" or "%"; how each is applied depends on the
        /// checker.
        /// </summary>
        private string msCompareOperator;
        /// <summary>
        /// Already passed through msResolveSysPlaceholder at load, so whole-string placeholders
        /// such as $Date$ are fixed at gbInit time, not at check time.
        /// </summary>
        private string msCompareValue;

        public int lConditionID
        {
            get
            {
                return mlConditionID;
            }
        }

        /// <summary>
        /// Returns false only when a user-defined ID has no row; in that case nothing is stored and
        /// moReport stays null.
        /// </summary>
        public bool gbInit(SmartReport oReport, int lConditionID)
        {
            // System IDs need no stored settings; only the ID and report are kept, and the other
            // fields stay at their defaults.
            if (lConditionID < 1000)
            { // System Defined Condition
                mlConditionType = ShowConditionType.SystemCondition;
                mlConditionID = lConditionID;
                moReport = oReport;

                return true;
            }
            else
            { // User Defined Condition
                // The nine columns are read back by position below, so the column order in this
                // list must match the indexes 0 to 8.
                FastRecordset frsConditions = DataMethods.gfrsGetFastRecordsetPQ(oReport.oClientInfo,
                    "ConditionDesc,ConditionType,CombinationType,ValueType,ValueDataSource,ValueField,CompareOperator,CompareValue,CompareValueSource", "tdSmartReportShowConditions",
                    "ConditionID=@ConditionID", new QueryParams("ConditionID", lConditionID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // No matching row means the condition cannot be built, and the caller receives
                // false.
                if (frsConditions.EOF)
                    return false;
                // moReport must be set before msResolveSysPlaceholder runs below, because that
                // method reads the client info through it.
                moReport = oReport;
                mlConditionID = lConditionID;
                msConditionDesc = frsConditions[0].sValue;
                mlConditionType = (ShowConditionType)frsConditions[1].lValue;
                mlCombinationType = frsConditions[2].lValue;
                mlValueType = frsConditions[3].lValue;
                msValueDataSource = frsConditions[4].sValue;
                msValueField = frsConditions[5].sValue;
                msCompareOperator = frsConditions[6].sValue;
                // Placeholder resolution happens once here, so a $Date$ compare value keeps the
                // time of loading for every later check.
                msCompareValue = msResolveSysPlaceholder(frsConditions[7].sValue);
                mlCompareValueSource = frsConditions[8].lValue;

                return true;
            }
        }

        /// <summary>
        /// Replaces the string only when it equals a placeholder exactly; text with a placeholder
        /// inside other characters, or an unknown placeholder, comes back unchanged.
        /// </summary>
        private string msResolveSysPlaceholder(string sString)
        {
            string sReturn = sString;

            switch (sString)
            {
                case "$Date$":
                    sReturn = DateTime.Now.ToString();
                    break;

                case "$PrintUser$":
                case "$CurrentUser$":
                    sReturn = moReport.oClientInfo.oClientProperties.sCurrentUser;
                    break;

                // Four spellings map to the same division number, so any of them in stored
                // conditions resolves alike.
                case "$DevisionNumber$":
                case "$DevisionID$":
                case "$DivisionID$":
                case "$DivisionNumber$":
                    sReturn = moReport.oClientInfo.oClientProperties.lDivisionNr.ToString();
                    break;

                // Currency unit is looked up for the client's current period.
                case "$CurrUnit$":
                    sReturn = Currencies.gsCurrUnitInternal(moReport.oClientInfo, moReport.oClientInfo.oClientProperties.lCurrentPeriod);
                    break;
            }

            return sReturn;
        }

        /// <summary>
        /// Convenience overload that checks against the field's own section.
        /// </summary>
        public bool gbCheck(ReportField oReportField, Recordset rs, DynamicObject oDynAggregation)
        {
            return gbCheck(oReportField, oReportField.oSection, rs, oDynAggregation);
        }

        /// <summary>
        /// Result order is: event handler decision, then the type-specific check. For combination
        /// conditions each sub-condition runs through this same method, including its own event
        /// hook.
        /// </summary>
        public bool gbCheck(ReportField oReportField, ReportSection oReportSection, Recordset rs, DynamicObject oDynAggregation)
        {
            bool bUseMainDataSource = false;
            // The recordset is swapped before the event is raised and before sub-conditions run,
            // so handlers and sub-conditions see the main data record, not the caller's rs.
            if (msValueDataSource == "SmartReportMainDataSource")
            {
                rs = oReportSection.oReport.rsMainDataFirstRecord;
                bUseMainDataSource = true;
            }

            ClientInfo oClientInfo = null;
            
            // The event hook needs the report's client info, so an uninitialized instance goes
            // straight to the type dispatch.
            if (moReport != null)
            {
                oClientInfo = moReport.oClientInfo;

                // Property bag handed to event handlers; they read the context from it and write
                // bResolved and bShow back into it.
                DynamicObject dynObj = new DynamicObject();
                dynObj.set_Prop("lConditionID", mlConditionID);
                dynObj.set_Prop("oShowCondition", this);
                dynObj.set_Prop("oReport", moReport);
                dynObj.set_Prop("oReportField", oReportField);
                dynObj.set_Prop("oReportSection", oReportSection);
                dynObj.set_Prop("oRecordSet", rs);
                dynObj.set_Prop("oDynAggregation", oDynAggregation);

                // Event key is the condition ID as text, so a handler can target a single
                // condition.
                SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SmartReport", "CheckShowCondition", mlConditionID.ToString(), dynObj);

                // A handler must set bResolved for its answer to count; bShow then defaults to
                // false if it was left unset.
                if (dynObj.get_bProp("bResolved", false))
                {
                    return dynObj.get_bProp("bShow", false);
                }
            }

            switch (mlConditionType)
            {
                case ShowConditionType.SystemCondition:
                    return mbCheckSystemCondition(oReportField, rs, oDynAggregation);

                // Sub-conditions are read from the database on every check, while their instances
                // come from the report's already loaded list.
                case ShowConditionType.CombinationCondition:
                    try
                    {
                        FastRecordset frsSubConditions = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo,
                            "CombinationConditionID,Invert", "tdSmartReportShowConditionCombinations",
                            "ConditionID=@ConditionID", new QueryParams("ConditionID", lConditionID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // A combination with no sub-condition rows is hidden, whether it is And or
                        // Or.
                        if (frsSubConditions.EOF)
                            return false;

                        bool bChecked = false;

                        //refreshes the collection, in case the conditions are changed since the object was initialized
                        ReportShowCondition oSubCondition = null;
                        while (!frsSubConditions.EOF)
                        {
                            // IDs that are not in the report's list are skipped and affect neither
                            // And nor Or.
                            oSubCondition = moReport.ReportShowConditions.Find(x => x.lConditionID == frsSubConditions[0].lValue);
                            if (oSubCondition != null)
                            {
                                // Recursive check; a combination that contained itself would
                                // recurse without end.
                                bChecked = oSubCondition.gbCheck(oReportField, oReportSection, rs, oDynAggregation);

                                // Invert flips the sub-result before combining; e.g. an And over a
                                // true sub-condition and an inverted true one becomes true then
                                // false, so the result is false.
                                if (frsSubConditions[1].bValue)
                                    bChecked = !bChecked;

                                // Short-circuits: And stops at the first false and Or at the first
                                // true, so later sub-conditions are not evaluated.
                                if (mlCombinationType == (int)ConditionCombinationType.And)
                                {
                                    if (!bChecked)
                                        return false;    // when one false 'And' combination is false
                                }
                                else
                                {
                                    if (bChecked)
                                        return true;     // when one true 'Or' combination is true
                                }
                            }

                            // Advances to the next combination row; without it the loop would
                            // repeat the same sub-condition.
                            frsSubConditions.MoveNext();
                        }
                        // Reaching the end means And found no false (true) and Or found no true
                        // (false); with every sub-ID skipped, And gives true and Or gives false.
                        if (mlCombinationType == (int)ConditionCombinationType.Or)
                            return false;

                        return true;
                    }
                    catch (Exception)
                    {
                        // Any exception from the query or a sub-condition hides the element.
                        return false;
                    }

                case ShowConditionType.QueryCondition:
                    try
                    {
                        // Exceptions thrown in either checker are caught below and give false.
                        switch (mlValueType)
                        {
                                //Note: no DataFields in Headers and Footers
                            case (int)ConditionValueType.DataFields:
                                return mbCheckDataQuery(oReportField, rs, oDynAggregation, bUseMainDataSource);
                
                            case (int)ConditionValueType.SystemParameters:
                                return mbCheckSysParamQuery(oReportField, rs, oDynAggregation);

                            // Aggregation value types are not evaluated here and always show.
                            case (int)ConditionValueType.Aggregation:
                                return true;

                            // Unknown value types hide the element, as do unknown condition types
                            // below.
                            default:
                                return false;
                        }
                    }
                    catch
                    {
                        return false;
                    }

                default:
                    return false;
            }
        }

        /// <summary>
        /// IDs 1 to 3 are evaluated from the recordset position; every other system ID is handed to
        /// a ResolveShowCondition event.
        /// </summary>
        private bool mbCheckSystemCondition(ReportField oReportField, Recordset rs, DynamicObject oDynAggregation)
        {
            switch (mlConditionID)
            {
                case 1:
                    //FirstRecordInDetail
                    if (rs == null)
                        return false;
                    // AbsolutePosition is zero-based here, so position 0 is the first row.
                    return rs.AbsolutePosition == 0;

                    
                case 2:
                    //LastRecordInDetail
                    if (rs == null)
                        return false;
                    // With RecordCount 5 the last row is at AbsolutePosition 4.
                    return rs.AbsolutePosition == (rs.RecordCount - 1);

                    
                // A missing recordset counts as empty, unlike cases 1 and 2, which hide on null.
                case 3:
                    //EmptyDetail
                    return rs == null || rs.RecordCount == 0;

               default:
                    //check if it is implemented elswhere
                    DynamicObject dynObj = new DynamicObject();
                    dynObj.set_Prop("oReport", moReport);
                    dynObj.set_Prop("oReportField", oReportField);
                    dynObj.set_Prop("ConditionID", mlConditionID);

                    // Uses moReport without a null check, so this path expects gbInit to have run.
                    SysEvents.gbRaiseBeforeEventObject(moReport.oClientInfo, "SmartReport", "ResolveShowCondition", string.Empty, dynObj);

                    // Unhandled or unresolved IDs default to hidden because Show defaults to
                    // false.
                    return dynObj.get_bProp("Show", false);

            }
        }

        /// <summary>
        /// Compares a runtime value selected by msValueField with msCompareValue. Unknown parameter
        /// names and unmatched operators fall through to true, so they show the element.
        /// </summary>
        private bool mbCheckSysParamQuery(ReportField oReportField, Recordset rs, DynamicObject oDynAggregation)
        {
            switch (msValueField)
            {
                //Note: no DataFields in Headers and Footers
                case "CurrentUser":
                    // Only "<>" and "not like" negate; every other operator, including ">" or "<",
                    // is treated as equality for this and the next two parameters.
                    switch (msCompareOperator)
                    {
                        case "<>":
                        case "not like":
                            return moReport.oClientInfo.oClientProperties.sCurrentUser != msCompareValue;
                        default:
                            return moReport.oClientInfo.oClientProperties.sCurrentUser == msCompareValue;
                    }

                case "DevisionNumber":
                    switch (msCompareOperator)
                    {
                        case "<>":
                        case "not like":
                            // The stored compare text is converted to an integer before comparing
                            // with the division number.
                            return moReport.oClientInfo.oClientProperties.lDivisionNr != DataTypeFunctions.glCInt(msCompareValue);
                        default:
                            return moReport.oClientInfo.oClientProperties.lDivisionNr == DataTypeFunctions.glCInt(msCompareValue);
                    }

                case "Language":
                    switch (msCompareOperator)
                    {
                        case "<>":
                        case "not like":
                            // Compared against the report's print language as plain text.
                            return moReport.sPrintLanguage != msCompareValue;
                        default:
                            return moReport.sPrintLanguage == msCompareValue;
                    }

                // Record number is 1-based: AbsolutePosition 0 becomes record 1.
                case "CurrentRecordNumber":
                    if (rs == null)
                        return false;

                    // A compare value that converts to 0 hides the element before any operator
                    // runs, so "%" never divides by zero here.
                    if (DataTypeFunctions.glCInt(msCompareValue) == 0)
                        return false;

                    int lCurrentRecordNumber = rs.AbsolutePosition + 1;

                    switch (msCompareOperator)
                    {
                        case "=":
                        case "like":
                            return lCurrentRecordNumber == DataTypeFunctions.glCInt(msCompareValue);

                        case "<>":
                        case "not like":
                            return lCurrentRecordNumber != DataTypeFunctions.glCInt(msCompareValue);

                        case ">":
                            return lCurrentRecordNumber > DataTypeFunctions.glCInt(msCompareValue);

                        case "<":
                            return lCurrentRecordNumber < DataTypeFunctions.glCInt(msCompareValue);

                        case "<=":
                            return lCurrentRecordNumber <= DataTypeFunctions.glCInt(msCompareValue);

                        case ">=":
                            return lCurrentRecordNumber >= DataTypeFunctions.glCInt(msCompareValue);

                        // "%" tests divisibility; with compare value 3 it is true on records 3, 6
                        // and 9.
                        case "%":
                            return lCurrentRecordNumber % DataTypeFunctions.glCInt(msCompareValue) == 0;
                    }
                    // An unrecognized operator leaves the switch and reaches the final return
                    // true.
                    break;

                case "AvailableHeight":

                    // Parsed as a decimal and compared with the report's current available height
                    // value.
                    decimal cCompareValue = DataTypeFunctions.gcCCur(msCompareValue);

                    switch (msCompareOperator)
                    {
                        case "=":
                        case "like":
                            return moReport.cTempAvailibleHeightInMM == cCompareValue;

                        case "<>":
                        case "not like":
                            return moReport.cTempAvailibleHeightInMM != cCompareValue;

                        case ">":
                            return moReport.cTempAvailibleHeightInMM > cCompareValue;

                        case "<":
                            return moReport.cTempAvailibleHeightInMM < cCompareValue;

                        case "<=":
                            return moReport.cTempAvailibleHeightInMM <= cCompareValue;

                        case ">=":
                            return moReport.cTempAvailibleHeightInMM >= cCompareValue;

                        // Divisibility test on decimals, e.g. height 30 with compare value 10
                        // gives true.
                        case "%":
                            return moReport.cTempAvailibleHeightInMM % cCompareValue == 0;
                    }
                    break;

                case "CurrentDate":
                    // An unparsable date hides the element instead of comparing against a default
                    // date.
                    if (!DataTypeFunctions.gbDate(msCompareValue))
                        return false;
                    DateTime dtCompareValue = DataTypeFunctions.gdtCDate(msCompareValue);

                    switch (msCompareOperator)
                    {
                        case "=":
                        case "like":
                            // Both sides use .Date, so only the day matters and the time of day is
                            // ignored.
                            return DateTime.Now.Date == dtCompareValue.Date;

                        case "<>":
                        case "not like":
                            return DateTime.Now.Date != dtCompareValue.Date;

                        case ">":
                            return DateTime.Now.Date > dtCompareValue.Date;

                        case "<":
                            return DateTime.Now.Date < dtCompareValue.Date;

                        case "<=":
                            return DateTime.Now.Date <= dtCompareValue.Date;

                        case ">=":
                            return DateTime.Now.Date >= dtCompareValue.Date;

                        // Divisibility has no meaning for dates and always hides.
                        case "%":
                            return false;
                    }
                    break;

                // Compared against the report's current page number, so the result depends on
                // where in paging the check runs.
                case "CurrentPageNumber":
                    switch (msCompareOperator)
                    {
                        case "=":
                        case "like":
                            return moReport.CurrentPageNumber == DataTypeFunctions.glCInt(msCompareValue);
                        case "<>":
                        case "not like":
                            return moReport.CurrentPageNumber != DataTypeFunctions.glCInt(msCompareValue);
                        case ">":
                            return moReport.CurrentPageNumber > DataTypeFunctions.glCInt(msCompareValue);
                        case "<":
                            return moReport.CurrentPageNumber < DataTypeFunctions.glCInt(msCompareValue);
                        case "<=":
                            return moReport.CurrentPageNumber <= DataTypeFunctions.glCInt(msCompareValue);
                        case ">=":
                            return moReport.CurrentPageNumber >= DataTypeFunctions.glCInt(msCompareValue);
                        case "%":
                            return moReport.CurrentPageNumber % DataTypeFunctions.glCInt(msCompareValue) == 0;
                    }
                    break;

            }

            // Reached by unknown parameter names and by operators none of the inner switches
            // matched.
            return true;
        }

        /// <summary>
        /// Compares one recordset field (by name or column index) with the compare value, using
        /// typed comparison for dates, times, currency and long values and string comparison
        /// otherwise. Fields missing from the recordset are fetched through a GetDataValue event
        /// and always compared as strings.
        /// </summary>
        private bool mbCheckDataQuery(ReportField oReportField, Recordset rs, DynamicObject oDynAggregation, bool bUseMainDataSource)
        {
            const string OP_EQUAL = "=";
            const string OP_NOT_EQUAL = "<>";
            const string OP_LESS = "<";
            const string OP_GREATER = ">";
            const string OP_LESS_EQUAL = "<=";
            const string OP_GREATER_EQUAL = ">=";
            const string OP_DIVIDABLE = "%";
            const string OP_LIKE = "like";
            const string OP_NOT_LIKE = "not like";

            // No recordset means nothing to read, so the element is hidden.
            if (rs == null)
                return false;

            DataTypeFunctions.wfEnumDataTypes eDataType;
            // A local copy is used so that per-row substitutions never change the stored compare
            // value.
            string sCompareValue = msCompareValue;
            string sValue = string.Empty;

            int lColumnIndex = 0;

            try
            {
                // A field name containing this marker addresses a column by position; the rest of
                // the text is converted to the index with glCInt.
                if (msValueField.Contains("$$$_INDEX_$$$"))
                {
                    lColumnIndex = DataTypeFunctions.glCInt(msValueField.Replace("$$$_INDEX_$$$", string.Empty));
                }
                // The index path is taken only when the index is positive, so a converted index of
                // 0 falls back to lookup by name.
                if (rs.Fields.get_bItemExists(msValueField) || lColumnIndex > 0)
                {
                    // Type and text value come from the same column that the typed comparisons
                    // read later.
                    if (lColumnIndex > 0)
                    {
                        eDataType = rs[lColumnIndex].Type;
                        sValue = rs[lColumnIndex].sValue;
                    }
                    else
                    {
                        eDataType = rs[msValueField].Type;
                        sValue = rs[msValueField].sValue;
                    }
                }
                else
                {
                    //FieldRoles.OverflowFlag
                    eDataType = DataTypeFunctions.wfEnumDataTypes.DT_STRING;

                    // Fallback for names not in the recordset: the value comes from an event
                    // handler, and the type is fixed to string so only the string comparisons
                    // apply.
                    ReportSection oReportSection = null;
                    DynamicObject dynObj = new DynamicObject();
                    // The main data source section is used when the condition targets main data;
                    // otherwise the parent of the field's own section is used.
                    if (bUseMainDataSource)
                    {
                        oReportSection = moReport.ReportSections.Find(x => x.bIsMainDataSource);
                    }
                    else if (moReport != null && oReportField != null && oReportField.oSection.lParentSectionID > 0)
                    {
                        oReportSection = moReport.ReportSections.Find(x => x.lSectionID == oReportField.oSection.lParentSectionID);
                    }
                    // Without a matching section no event is raised and sValue stays empty.
                    if (oReportSection != null)
                    {
                        dynObj.set_Prop("SmartReport", moReport);
                        dynObj.set_Prop("Section", oReportSection);
                        dynObj.set_Prop("DataSource", oReportSection.sDataSource);
                        dynObj.set_Prop("DataSourceType", oReportSection.DatasourceType);
                        dynObj.set_Prop("DataField", msValueField);
                        dynObj.set_Prop("Recordset", rs);
                        // The handler is expected to put the resolved text into Value, which is
                        // read back below with an empty default.
                        SysEvents.gbRaiseBeforeEventObject(moReport.oClientInfo, "SmartReportField", "GetDataValue", "", dynObj);
                        sValue = dynObj.get_sProp("Value", "");
                    }
                }
            }
            catch
            {
                return false;
            }

            // Row-relative and time placeholders are substituted only for fields read directly
            // from the recordset, not for event-supplied values.
            if (rs.Fields.get_bItemExists(msValueField) || lColumnIndex > 0)
            {
                // The previous-row value is read by moving the cursor back and then forward again,
                // so the current row is restored before comparing.
                if (sCompareValue == "$PreviousRecordValue$")
                {
                    // On the first row there is no previous record; no cursor move happens and the
                    // text of Guid.Empty is used as the compare value instead.
                    if (rs.AbsolutePosition == 0)
                    {
                        sCompareValue = Guid.Empty.ToString();
                    }
                    else
                    {
                        rs.MovePrevious();
                        sCompareValue = lColumnIndex > 0 ? rs[lColumnIndex].sValue : rs[msValueField].sValue;
                        //move back to original record
                        rs.MoveNext();
                    }
                }
                else if (sCompareValue == "$NextRecordValue$")
                {
                    // On the last row the current value is compared with itself, so "=" is true
                    // there; e.g. with RecordCount 5 and AbsolutePosition 4 no move happens.
                    if (rs.AbsolutePosition + 1 >= rs.RecordCount)
                    {
                        sCompareValue = lColumnIndex > 0 ? rs[lColumnIndex].sValue : rs[msValueField].sValue;
                    }
                    else
                    {
                        rs.MoveNext();
                        sCompareValue = lColumnIndex > 0 ? rs[lColumnIndex].sValue : rs[msValueField].sValue;
                        //move back to original record
                        rs.MovePrevious();
                    }
                }
                else if (sCompareValue == "$CurrentUser$")
                    sCompareValue = oReportField.oClientInfo.oClientProperties.sCurrentUser;
                else if (sCompareValue == "$CurrentTime$")
                {
                    sCompareValue = DateTime.Now.TimeOfDay.ToString();
                }
                else if (sCompareValue == "$CurrentDate$")
                {
                    sCompareValue = DateTime.Now.Date.ToString();
                }
                else if (sCompareValue == "$CurrentDateTime$")
                {
                    sCompareValue = DateTime.Now.ToString();
                }
            }

            // For field-sourced compare values, msCompareValue names a field, and the compare
            // value becomes that field's text.
            if (mlCompareValueSource == (int)ConditionValueSource.Field || mlCompareValueSource == (int)ConditionValueSource.MainSourceField)
            {
                // Reads from the same recordset as the compared value, which can be the main data
                // record if the condition was redirected.
                if (mlCompareValueSource == (int)ConditionValueSource.Field)
                    sCompareValue = rs[sCompareValue].sValue;

                if (mlCompareValueSource == (int)ConditionValueSource.MainSourceField)
                {
                    Recordset rsMainData = oReportField.oSection.oReport.rsMainDataFirstRecord;
                    // Looks in the main data first record first, then asks a GetDataValue handler
                    // on the main data source section.
                    if (rsMainData.Fields.get_bItemExists(sCompareValue))
                        sCompareValue = rsMainData[sCompareValue].sValue;
                    else
                    {
                        ReportSection oReportSection = moReport.ReportSections.Find(x => x.bIsMainDataSource);
                        if (oReportSection != null)
                        {
                            DynamicObject dynObj = new DynamicObject();
                            dynObj.set_Prop("SmartReport", moReport);
                            dynObj.set_Prop("Section", oReportSection);
                            dynObj.set_Prop("DataSource", oReportSection.sDataSource);
                            dynObj.set_Prop("DataSourceType", oReportSection.DatasourceType);
                            dynObj.set_Prop("DataField", sCompareValue);
                            dynObj.set_Prop("Recordset", rsMainData);
                            SysEvents.gbRaiseBeforeEventObject(moReport.oClientInfo, "SmartReportField", "GetDataValue", "", dynObj);
                            sCompareValue = dynObj.get_sProp("Value", "");
                        }
                    }
                }
            }

            // Date-like types require a parsable compare value; otherwise the element is hidden
            // before any conversion in the operator switch.
            switch (eDataType)
            {
                case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                    if (!DataTypeFunctions.gbDate(sCompareValue))
                        return false;
                    break;

                case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                    if (!DataTypeFunctions.gbTime(sCompareValue))
                        return false;
                    break;
            }

            // Typed cases reread the value from the recordset column rather than using sValue, so
            // they need the field to exist there; failures throw to gbCheck's catch and give
            // false.
            switch (msCompareOperator)
            {
                case OP_EQUAL:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            // Date values are compared with their full time part, unlike the
                            // CurrentDate system parameter.
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue) == DataTypeFunctions.gdtCDate(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue) == DataTypeFunctions.gdtTime(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) == DataTypeFunctions.gcCCur(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) == DataTypeFunctions.glCInt(sCompareValue);

                        default:
                            // String equality is exact and case-sensitive.
                            return sValue == sCompareValue;
                    }

                case OP_NOT_EQUAL:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue) != DataTypeFunctions.gdtCDate(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue) != DataTypeFunctions.gdtTime(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) != DataTypeFunctions.glCInt(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) != DataTypeFunctions.gcCCur(sCompareValue);

                        default:
                            return sValue != sCompareValue;
                    }

                case OP_LESS:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue) < DataTypeFunctions.gdtCDate(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue) < DataTypeFunctions.gdtTime(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) < DataTypeFunctions.glCInt(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) < DataTypeFunctions.gcCCur(sCompareValue);

                        default:
                            // string.Compare with two arguments uses culture-sensitive ordering,
                            // so the outcome can depend on the current culture.
                            return string.Compare(sValue, sCompareValue) < 0;
                    }

                case OP_GREATER:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue) > DataTypeFunctions.gdtCDate(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue) > DataTypeFunctions.gdtTime(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) > DataTypeFunctions.glCInt(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) > DataTypeFunctions.gcCCur(sCompareValue);

                        default:
                            return string.Compare(sValue, sCompareValue) > 0;
                    }

                case OP_LESS_EQUAL:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue) <= DataTypeFunctions.gdtCDate(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue) <= DataTypeFunctions.gdtTime(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) <= DataTypeFunctions.glCInt(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) <= DataTypeFunctions.gcCCur(sCompareValue);

                        default:
                            return string.Compare(sValue, sCompareValue) <= 0;
                    }

                case OP_GREATER_EQUAL:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue) >= DataTypeFunctions.gdtCDate(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue) >= DataTypeFunctions.gdtTime(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) >= DataTypeFunctions.glCInt(sCompareValue);

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) >= DataTypeFunctions.gcCCur(sCompareValue);

                        default:
                            return string.Compare(sValue, sCompareValue) >= 0;
                    }

                // Divisibility on date types works on the tick counts; string values never count
                // as divisible.
                case OP_DIVIDABLE:
                    switch (eDataType)
                    {
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIME:
                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMESTAMP:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtValue : rs[msValueField].dtValue).Ticks % DataTypeFunctions.gdtCDate(sCompareValue).Ticks == 0;

                        case DataTypeFunctions.wfEnumDataTypes.DT_TIMEONLY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].dtTimeValue : rs[msValueField].dtTimeValue).Ticks % DataTypeFunctions.gdtTime(sCompareValue).Ticks == 0;

                        case DataTypeFunctions.wfEnumDataTypes.DT_LONG:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].lValue : rs[msValueField].lValue) % DataTypeFunctions.glCInt(sCompareValue) == 0;

                        case DataTypeFunctions.wfEnumDataTypes.DT_CURRENCY:
                            return (lColumnIndex > 0 ? rs[lColumnIndex].cValue : rs[msValueField].cValue) % DataTypeFunctions.gcCCur(sCompareValue) == 0;

                        default:
                            return false;
                    }

                // "*" is turned into the SQL "%" wildcard; e.g. "A*" becomes "A%".
                case OP_LIKE:
                    sCompareValue = sCompareValue.Replace("*", "%");
                    // The match is decided by the database's LIKE on the two quoted values, so
                    // wildcard and case rules follow that database.
                    return DataMethods.gbDBExistsCache(moReport.oClientInfo, "*", "tdSmartReportFieldTypes", sValue.gs2Sql() + " like " + sCompareValue.gs2Sql(), PublicEnums.wfEnumDataSources.wfDataSourceData);

                case OP_NOT_LIKE:
                    sCompareValue = sCompareValue.Replace("*", "%");
                    return !DataMethods.gbDBExistsCache(moReport.oClientInfo, "*", "tdSmartReportFieldTypes", sValue.gs2Sql() + " like " + sCompareValue.gs2Sql(), PublicEnums.wfEnumDataSources.wfDataSourceData);

            }
            // Operators outside the listed constants show the element.
            return true;
        }
    }
}
