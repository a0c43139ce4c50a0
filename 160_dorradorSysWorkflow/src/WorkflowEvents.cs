/*
 * Evaluates configured workflow rules when an event is raised and runs each matching rule's
 * action. gbRaiseWorkflowEvent loads the rules for the event, the current user and the current
 * division, and hands each one to gbExecuteRule. gbExecuteRule checks the rule's conditions
 * against values in the caller's DynamicObject (gbCheckRuleConditions, gbCheckCondition). If they
 * hold, gbExecuteAction picks a task, mail or calendar handler from the action type's main type.
 * Action settings arrive as XML text. Before-events let outside handlers see the parameters, and
 * two of them let a handler supply the result itself. tdWorkflowRuleProcessings records rule,
 * entity and record after a calendar run, and the calendar and mail handlers check it to avoid
 * repeats.
 */
using System;
using System.Globalization;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Base.General;

namespace dorrador.Sys.Workflow
{
    /// <summary>
    /// Holds only static methods and no fields, so every call must pass its ClientInfo and
    /// parameters explicitly.
    /// </summary>
    public class WorkflowEvents
    {
        #region Public methods
        /// <summary>
        /// Entry point for an event: oDyn carries the event's parameter values, which conditions
        /// read by name and the actions read as EntityName and RecordID. Returns true when no rule
        /// matches the filter.
        /// </summary>
        public static bool gbRaiseWorkflowEvent(ClientInfo oClientInfo, int lEventID, DynamicObject oDyn)
        {
            Recordset rsRules;
            string sFilter;
            bool bReturn = true;

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("EventID", lEventID);
            oParams.set_Prop("Params", oDyn);
            // Outside handlers see the event ID and parameters here, but nothing in oParams is
            // read back afterwards, unlike the CheckConditions and ExecuteAction events.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SysWorkflow", "RaiseWorkflowEvent", "", oParams);

            // Selects rules that apply to everyone (UserName NULL) or to the current user, and to
            // all divisions (0) or the current one. For example, the current user AB in division 3
            // matches rules with UserName NULL or 'AB' and DivisionNr 0 or 3. The user name is
            // quoted through gsStr2Sql; the division number is inserted as a number.
            sFilter = "(UserName IS NULL OR UserName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser) + ") AND (DivisionNr=0 OR DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + ")";
            sFilter = sFilter.gsClauseAnd("EventID=" + lEventID);

            // No sort order is given, so rules run in whatever order the recordset returns them.
            rsRules = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdWorkflowRules", sFilter, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsRules.EOF)
            {
                // bReturn is overwritten on each pass, so the method returns only the last rule's
                // result. A false from an earlier rule does not stop the rules after it.
                bReturn = gbExecuteRule(oClientInfo, lEventID, rsRules["RuleID"].lValue, rsRules["ActionType"].lValue, rsRules["ActionParams"].sValue, oDyn);
                rsRules.MoveNext();
            }

            return bReturn;
        }

        /// <summary>
        /// A rule whose conditions fail still returns true, so "not applicable" and "action
        /// succeeded" look the same to the caller; only a failing action yields false.
        /// </summary>
        public static bool gbExecuteRule(ClientInfo oClientInfo, int lEventID, int lRuleID, int lActionType, string sActionParams, DynamicObject oDynParams)
        {
            bool bReturn = true;

            // The action runs only when gbCheckRuleConditions returns true. A rule with no
            // condition rows always passes that check.
            if (gbCheckRuleConditions(oClientInfo, lEventID, lRuleID, oDynParams))
                bReturn = gbExecuteAction(oClientInfo, lActionType, lRuleID, sActionParams, oDynParams);

            return bReturn;
        }

        /// <summary>
        /// Combines the rule's conditions strictly left to right, with no precedence of AND over
        /// OR. Each row after the first is joined to the running result by its own AndCondition
        /// flag. For example, A=true, then B=false with AND, then C=true with OR gives (true &amp;
        /// false) | true = true. With no condition rows the result stays true.
        /// </summary>
        public static bool gbCheckRuleConditions(ClientInfo oClientInfo, int lEventID, int lRuleID, DynamicObject oDynParams)
        {
            bool bReturn = true;
            Recordset rsConditions;
            bool bConditionResult;
            bool bIsFirstCondition = true;

            // Sorting by ConditionID fixes the order in which the conditions are combined. Because
            // there is no precedence, changing this order can change a rule's outcome.
            rsConditions = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdWorkflowRuleConditions", "RuleID=" + lRuleID, "", "ConditionID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rsConditions.EOF)
            {
                bConditionResult = gbCheckCondition(oClientInfo, lEventID, rsConditions["ParamName"].sValue, rsConditions["Operator"].lValue, rsConditions["ParamValue"].sValue, oDynParams);

                // The first condition only seeds the result, so its AndCondition flag is never
                // read.
                if (bIsFirstCondition)
                {
                    bReturn = bConditionResult;
                    bIsFirstCondition = false;
                }
                else if (rsConditions["AndCondition"].bValue)
                    bReturn &= bConditionResult;
                else
                    bReturn |= bConditionResult;

                rsConditions.MoveNext();
            }

            return bReturn;
        }

        /// <summary>
        /// Runs an action without a rule by passing RuleID 0. The calendar and mail handlers then
        /// key their processing-record lookups on RuleID 0.
        /// </summary>
        public static bool gbExecuteAction(ClientInfo oClientInfo, int lActionType, string sActionParams, DynamicObject oDynParams)
        {
            return gbExecuteAction(oClientInfo, lActionType, 0, sActionParams, oDynParams);
        }
        /// <summary>
        /// Dispatches one action to its handler. Before that, it gives outside handlers the chance
        /// to replace the default behaviour completely.
        /// </summary>
        public static bool gbExecuteAction(ClientInfo oClientInfo, int lActionType, int lRuleID, string sActionParams, DynamicObject oDynParams)
        {
            bool bReturn=false;

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("ActionType", lActionType);
            oParams.set_Prop("RuleID", lRuleID);
            oParams.set_Prop("ActionParams", sActionParams );
            oParams.set_Prop("DynParams", oDynParams );

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "WorkflowRule", "ExecuteAction", "", oParams );
            // If a before-event handler sets Return to true, its Result is returned and none of
            // the built-in handlers runs.
            if (oParams.get_bProp("Return", false))
                return oParams.get_bProp("Result", false);

            // The action type's MainTypeID from tsWorkflowActionTypes chooses the handler. A value
            // other than 0, 1 or 2 matches no case and leaves bReturn false.
            switch (DataMethods.glGetDBValue(oClientInfo, "MainTypeID", "tsWorkflowActionTypes", "TypeID=" + lActionType, 0, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                case 0:	//Task
                    bReturn = mbExecuteActionTask(oClientInfo, lActionType, lRuleID, sActionParams, oDynParams);
                    break;
                case 1:	//Email
                    bReturn = mbExecuteActionMail(oClientInfo, lActionType, lRuleID, sActionParams, oDynParams);
                    break;
                case 2:	//Calendar
                    bReturn = mbExecuteActionCalendar(oClientInfo, lActionType, lRuleID, sActionParams, oDynParams);
                    break;
            }

            return bReturn;
        }        

        /// <summary>
        /// Compares one event parameter with a stored value. The parameter's type is looked up in
        /// tsWorkflowEventParams by event and name. That type decides how the value is read from
        /// oDynParams and how sParamValue is converted. Operator codes 0 to 5 mean =, &lt;, &lt;=,
        /// &gt;, &gt;= and &lt;&gt;. An unknown type or operator code leaves the result false.
        /// </summary>
        public static bool gbCheckCondition(ClientInfo oClientInfo, int lEventID, string sParamName, int lOperator, string sParamValue, DynamicObject oDynParams)
        {
            bool bReturn = false;

            string sWhere;
            bool bIsLong=false;
            bool bIsCurr=false;
            bool bIsDate=false;
            bool bIsText=false;
            int lParamValue=0;
            decimal cParamValue=0;
            DateTime dtParamValue=DataTypeFunctions.dtNull;
            string sTextValue="";

            DynamicObject oParams = new DynamicObject();
            oParams.set_Prop("EventID", lEventID);
            oParams.set_Prop("ParamName", sParamName);
            oParams.set_Prop("Operator", lOperator);
            oParams.set_Prop("ParamValue", sParamValue);
            oParams.set_Prop("DynParams", oDynParams);

            // A before-event handler can decide the condition itself by setting Return and Result;
            // otherwise the built-in comparison runs.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SysWorkflow", "CheckConditions", "", oParams);
            if (oParams.get_bProp("Return", false))
                return oParams.get_bProp("Result", false);

            sWhere = "EventID=" + lEventID + " AND ParamName=" + DataTools.gsStr2Sql( sParamName );
            
            // Exactly one of the four type flags is set here. For a type value outside 0 to 3, no
            // flag is set, so every operator below returns false.
            switch (DataMethods.glGetDBValue(oClientInfo, "ParamType", "tsWorkflowEventParams", sWhere, 0, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                case 1: //Long
                    bIsLong=true;
                    // A parameter missing from oDynParams is read as its default: 0 for long, zero
                    // for currency, DateTime with 0 ticks for date, and an empty string for text.
                    // So a missing long parameter still satisfies "= 0".
                    lParamValue = oDynParams.get_lProp(sParamName, 0);
                    break;
                case 2: //Currency
                    bIsCurr = true;
                    cParamValue = oDynParams[sParamName, decimal.Zero];
                    break;
                 case 3: //Date
                    bIsDate = true;
                    dtParamValue = oDynParams.get_dtProp(sParamName, new DateTime(0L));
                    break;
                case 0: //Text
                    bIsText = true;
                    sTextValue = oDynParams.get_sProp(sParamName, "");
                    break;
            }
           
            // sParamValue is converted again in each branch with the conversion that matches the
            // type. Only the statement for the flag that is set assigns bReturn.
            switch (lOperator)
            {
                case 0:	//=
                    // Example: the parameter has type 1, oDynParams holds 5, sParamValue is "10"
                    // and the operator is 1 (<). Then 5 < glCInt("10") gives true.
                    if (bIsLong) bReturn = lParamValue == DataTypeFunctions.glCInt(sParamValue);
                    if (bIsCurr) bReturn = cParamValue == DataTypeFunctions.gcCCur(sParamValue);
                    if (bIsDate) bReturn = dtParamValue == DataTypeFunctions.gdtCDate(sParamValue);
                    // For text, = and <> use ordinal equality, so case and exact characters must
                    // match.
                    if (bIsText) bReturn = sTextValue == sParamValue;
                    break;
                case 1:	//<
                    if (bIsLong) bReturn = lParamValue < DataTypeFunctions.glCInt(sParamValue);
                    if (bIsCurr) bReturn = cParamValue < DataTypeFunctions.gcCCur(sParamValue);
                    if (bIsDate) bReturn = dtParamValue < DataTypeFunctions.gdtCDate(sParamValue);
                    // string.Compare with two arguments is culture-sensitive and case-sensitive.
                    // Text ordering for <, <=, > and >= therefore follows the current culture, not
                    // the ordinal rules used by = and <>.
                    if (bIsText) bReturn = string.Compare(sTextValue, sParamValue) < 0;
                    break;
                case 2:	//<=
                    if (bIsLong) bReturn = lParamValue <= DataTypeFunctions.glCInt(sParamValue);
                    if (bIsCurr) bReturn = cParamValue <= DataTypeFunctions.gcCCur(sParamValue);
                    if (bIsDate) bReturn = dtParamValue <= DataTypeFunctions.gdtCDate(sParamValue);
                    if (bIsText) bReturn = string.Compare(sTextValue, sParamValue) <= 0;
                    break;
                case 3:	//>
                    if (bIsLong) bReturn = lParamValue > DataTypeFunctions.glCInt(sParamValue);
                    if (bIsCurr) bReturn = cParamValue > DataTypeFunctions.gcCCur(sParamValue);
                    if (bIsDate) bReturn = dtParamValue > DataTypeFunctions.gdtCDate(sParamValue);
                    if (bIsText) bReturn = string.Compare(sTextValue, sParamValue) > 0;
                    break;
                case 4: //>=
                    if (bIsLong) bReturn = lParamValue >= DataTypeFunctions.glCInt(sParamValue);
                    if (bIsCurr) bReturn = cParamValue >= DataTypeFunctions.gcCCur(sParamValue);
                    if (bIsDate) bReturn = dtParamValue >= DataTypeFunctions.gdtCDate(sParamValue);
                    if (bIsText) bReturn = string.Compare(sTextValue, sParamValue) >= 0;
                    break;
                case 5: //<>
                    if (bIsLong) bReturn = lParamValue != DataTypeFunctions.glCInt(sParamValue);
                    if (bIsCurr) bReturn = cParamValue != DataTypeFunctions.gcCCur(sParamValue);
                    if (bIsDate) bReturn = dtParamValue != DataTypeFunctions.gdtCDate(sParamValue);
                    if (bIsText) bReturn = sTextValue != sParamValue;
                    break;
            }

            return bReturn;
        }



        #endregion

        #region private methods

        /// <summary>
        /// Creates a task from the XML settings unless an open task with the same description,
        /// assignee or team, type and command already exists. In that case it returns true without
        /// inserting. Invalid XML returns false.
        /// </summary>
        private static bool mbExecuteActionTask(ClientInfo oClientInfo, int lActionType, int lRuleID, string sActionParams, DynamicObject oDynParams)
        {
            string sSql;
            int lNr;
            DynamicObject oDynTask = new DynamicObject();
            Recordset rsTask;
            string sFields="";
            string sValues="";
            string sEntityName;
            string sEntityTaskName;

            XmlDocument oXmlParams = new XmlDocument();
            // The parse error reason is written to the system log before the action reports
            // failure.
            if (!oXmlParams.loadXML(sActionParams))
            {
                oClientInfo.LogSysEvent("ExecuteActionTask Error loading XmlParams " + oXmlParams.parseError.reason);
                return false;
            }
            XmlNode oXmlParamsRoot = oXmlParams.documentElement;

            // StartDays moves both TaskDate and TaskDueDate the same number of days from today.
            // With StartDays 3, both dates fall three days after the current date.
            int lStartDays = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("StartDays", ""));
            oDynTask.set_Prop("TaskDesc", oXmlParamsRoot.gsGetXMLSubNodeText("TaskDesc", ""));            
            oDynTask.set_Prop("UserName", oXmlParamsRoot.gsGetXMLSubNodeText("UserName", ""));
            oDynTask.set_Prop("CreatorName", oClientInfo.oClientProperties.sCurrentUser);
            oDynTask.set_Prop("TaskTeam", DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("TaskTeam", "")));
            oDynTask.set_Prop("TaskDate", DateTime.Today.AddDays(lStartDays));
            oDynTask.set_Prop("TaskDueDate", DateTime.Today.AddDays(lStartDays));
            oDynTask.set_Prop("TaskText", oXmlParamsRoot.gsGetXMLSubNodeText("TaskText", ""));
            // $NL$ markers in the configured text become line breaks.
            oDynTask.set_Prop("TaskText", StringFunctions.Replace(oDynTask.get_sProp("TaskText", ""), "$NL$", StringFunctions.vbCrLf(), true ));
            oDynTask.set_Prop("CreationDate", DateTime.Now);
            oDynTask.set_Prop("Importance", DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("TaskPriority", "")));
            oDynTask.set_Prop("TaskGroupName", oXmlParamsRoot.gsGetXMLSubNodeText("TaskGroups", ""));

            sEntityName = oDynParams.get_sProp("EntityName", "");
            // Without an entity the task is a system task (type 0). With an entity it becomes an
            // entity task (type 2) whose command is "EntityName;RecordID", for example
            // "SalesOrders;42". In that case $1 in the description and text is replaced by the
            // entity description.
            if (sEntityName.bIsNullOrEmpty())
                oDynTask.set_Prop("TaskType", 0); // Sys Task            
            else
            {
                oDynTask.set_Prop("TaskType", 2); // Entity Task
                oDynTask.set_Prop("TaskCommand", sEntityName + ";" + oDynParams.get_sProp("RecordID", ""));
                sEntityTaskName = Entities.gsGetEntityDesc(oClientInfo, sEntityName, oDynParams.get_sProp("RecordID", ""), 15);
                // The description is cut to 200 characters after the substitution, so a long
                // entity description cannot push it past that limit.
                oDynTask.set_Prop("TaskDesc", StringFunctions.Left(StringFunctions.Replace(oDynTask.get_sProp("TaskDesc", ""), "$1", sEntityTaskName, true), 200));
                oDynTask.set_Prop("TaskText", StringFunctions.Replace(oDynTask.get_sProp("TaskText", ""), "$1", sEntityTaskName, true));
            }

            // With no configured user, a task for no team goes to its creator (the current user),
            // while a team task gets "*" as its user name.
            if (oDynTask.get_sProp("UserName", "").bIsNullOrEmpty())
            {
                if (oDynTask.get_lProp("TaskTeam", 0) == 0)
                    oDynTask.set_Prop("UserName", oDynTask.get_sProp("CreatorName", ""));
                else
                    oDynTask.set_Prop("UserName", "*");
            }
            
            // Only open tasks (TaskDone=0) count as duplicates. Team tasks are matched by team and
            // the others by user. So the same rule firing twice for "SalesOrders;42" creates one
            // task, and creates another only after the first is marked done.
            sSql = "TaskDone=0";
            sSql = sSql.gsClauseAnd("TaskDesc=" + oDynTask.get_sProp("TaskDesc", "").gs2Sql());
            if (oDynTask.get_lProp("TaskTeam", 0) == 0)
                sSql = sSql.gsClauseAnd("UserName=" + oDynTask.get_sProp("UserName", "").gs2Sql());
            else
                sSql = sSql.gsClauseAnd("TaskTeam=" + oDynTask.get_lProp("TaskTeam", 0));
            sSql = sSql.gsClauseAnd("TaskType=" + oDynTask.get_lProp("TaskType", 0));
            sSql = sSql.gsClauseAnd("TaskCommand=" + oDynTask.get_sProp("TaskCommand", "").gs2Sql());

            if (DataMethods.gbDBExists(oClientInfo, "TaskID", "tsTasks", sSql, PublicEnums.wfEnumDataSources.wfDataSourceData))
                return true;

            // The new ID is taken only after the duplicate check, so skipped runs use up no record
            // IDs.
            lNr = RecordID.glGetNextRecordID(oClientInfo, "tsTasks");
            oDynTask.set_Prop("TaskID", lNr);

            // The condition 1=2 returns no rows; the recordset supplies only the tsTasks column
            // layout, which gbBuildInsertExpression uses to turn oDynTask's properties into the
            // column and value lists.
            rsTask = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsTasks", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oDynTask, rsTask, "", ref sFields, ref sValues);
            sSql = "INSERT INTO tsTasks(" + sFields + ") VALUES(" + sValues + ")";
            // The statement's return value is not checked; the method reports true once the insert
            // has been issued.
            DataMethods2.glDBExecute(oClientInfo, sSql);

            return true;
        }

        /// <summary>
        /// Appointments
        /// </summary>
        private static bool mbExecuteActionCalendar(ClientInfo oClientInfo, int lActionType, int lRuleID, string sActionParams, DynamicObject oDynParams)
        {
            string sEntityName = "";

            // Einlesen der XML Datei
            XmlDocument oXmlParams = new XmlDocument();
            if (!oXmlParams.loadXML(sActionParams))
            {
                oClientInfo.LogSysEvent("ExecuteActionTask Error loading XmlParams " + oXmlParams.parseError.reason);
                return false;
            }
            XmlNode oXmlParamsRoot = oXmlParams.documentElement;

            int lAppointmentAddressID = 0,
                lDynAddression = 0,
                lAddressID = 0,
                lSalesOrPurchaseOrderAddressID = 0,
                lOrderAddressID = 0,
                lOrderDeliveryAddressID = 0,
                lOrderPaymentAddressID = 0,
                lDynContact = 0,
                lPurchaseOrderContactID = 0,
                lAppointmentContactID = 0,
                lOrderContactID = 0,
                lKarrenz = 0, lResource = 0, lDynResource = 0, lUserResource = 0, lAlternativResource = 0,
                lAppointmentResourceID = 0,
                lAmount = 0,
                lAppointmentTypeID = 0,
                lTaskImportance = 0;
 
            bool bConsiderDynResource, bWholeDay;
            int lReminder = 0;
            int lStartDate  = 0;

            // Termindatum usw setzen
            DateTime dtOrderDate = DateTime.Today,
                dtDeliveryDate = DateTime.Today,
                dtAppointmentDate = DateTime.Today,
                dtAppointmentDeliveryDate = DateTime.Today,
                dtAppointmentUntilDate = DateTime.Today;

            int lDuration = 0;
            int lExistentTaskID = 0;

            string sUserName = "";
            int lEmployeeID = 0;
            string sCalendarTaskDesc = "";
            string sCalendarTaskText = "";
            string sTaskCommand;
            int lEntityID;
            int lEntityRecordID;

            Appointment oAppointment;

            // Datenbank Felder auslesen
            sEntityName = oDynParams.get_sProp("EntityName", "");
            // Only the two order entities are handled; any other entity returns true and creates
            // nothing.
            if (!sEntityName.Equals("SalesOrders") && !sEntityName.Equals("PurchaseOrders"))
            {
                return true;
            }

            lEntityRecordID = oDynParams.get_lProp("RecordID", 0);
            lEntityID = Entities.glGetEntityID(oClientInfo, sEntityName);

            // The command "EntityName;RecordID" links the appointment to its order and is the key
            // used below to find an earlier appointment.
            sTaskCommand = sEntityName + ";" + lEntityRecordID;

            // Textfelder für die Terminiserung
            sCalendarTaskDesc = oXmlParamsRoot.gsGetXMLSubNodeText("CalendarTaskDesc", "");
            // Placeholders are replaced before the 200-character cut, so the limit applies to the
            // final description.
            sCalendarTaskDesc = msReplaceTextPlaceholders(oClientInfo, sCalendarTaskDesc, sEntityName, lEntityRecordID);
            sCalendarTaskDesc = sCalendarTaskDesc.gsLeft(200);

            // lKarrenz, from CalendarKarrenzDays, is a day offset added to the chosen base date
            // below.
            lKarrenz = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarKarrenzDays", ""));

            bWholeDay = DataTypeFunctions.gbCBool(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarWholeDay", ""));
            lReminder = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarReminderTime", ""));
            lResource = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarResource", ""));
            lAlternativResource = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarAltResource", ""));
            lUserResource = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarDynResource", ""));

            sCalendarTaskText = oXmlParamsRoot.gsGetXMLSubNodeText("CalendarTaskText", "");
            sCalendarTaskText = msReplaceTextPlaceholders(oClientInfo, sCalendarTaskText, sEntityName, lEntityRecordID);

            lDynAddression = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarDynAddress", ""));
            lAddressID = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarAddress", ""));

            lDynContact = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarDynContact", ""));
            lAppointmentContactID = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarContact", ""));

            lStartDate = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarStartDate", ""));

            lAmount = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarAmount", ""));
            lAppointmentTypeID = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarAppointmentTypeID", ""));

            lTaskImportance = DataTypeFunctions.glCInt(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarImportance", ""));

            bConsiderDynResource = DataTypeFunctions.gbCBool(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarConsiderDynResource", ""));

            // The start time is applied to the appointment only when gbTime accepts it; otherwise
            // the appointment starts at midnight.
            DateTime dtStartTime = DataTypeFunctions.gdtTime(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarStartTime", ""));

            // returns without adding a new appointment if ChangeTracking is off
            // and the appointment already exist
            bool bTraceChanges = DataTypeFunctions.gbCBool(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarTraceChanges", ""));
            // With change tracing off, a record this rule has already processed keeps its existing
            // appointment: the method returns without changes. With tracing on, execution
            // continues and the appointment is deleted and created again below.
            if (!bTraceChanges)
            {
                bool bApointmentExists = DataMethods.gbDBExists(oClientInfo
                    , "ProcessingID"
                    , "tdWorkflowRuleProcessings"
                    , "RuleID=" + lRuleID + " AND " +
                    "EntityID=" + lEntityID + " AND " +
                    "RecordID=" + lEntityRecordID, PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (bApointmentExists)
                {
                    // The existing task is found by TaskCommand alone, so any task carrying this
                    // order's command counts, whichever rule created it.
                    lExistentTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", "tsTasks", "TaskCommand=" + sTaskCommand.gs2Sql());
                    if (lExistentTaskID != 0)
                    {
                        return true;
                    }
                }
            }

            // Adressdaten zuweisen
            if (sEntityName.Equals("SalesOrders"))
            {
                // If the order row is missing, all IDs stay 0 and all dates stay today.
                Recordset rsOrder = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID,DeliveryAddressID,PaymentAddressID,ContactID,OrderDate,DeliveryDate,EmployeeID,UserName",
                    "tdSalesOrders", "OrderID=" + lEntityRecordID);

                if (!rsOrder.EOF)
                {
                    lOrderAddressID = rsOrder["AddressID"].lValue;
                    lOrderDeliveryAddressID = rsOrder["DeliveryAddressID"].lValue;
                    lOrderPaymentAddressID = rsOrder["PaymentAddressID"].lValue;
                    lOrderContactID = rsOrder["ContactID"].lValue;

                    dtOrderDate = rsOrder["OrderDate"].dtValue;
                    dtAppointmentDeliveryDate = rsOrder["DeliveryDate"].dtValue;

                    lEmployeeID = rsOrder["EmployeeID"].lValue;
                    sUserName = rsOrder["UserName"].sValue;
                }
            }
            else
            {
                // Purchase orders read no payment address or employee, so address option 3
                // resolves to 0 for them.
                Recordset rsOrder = DataMethods.grsGetDBRecordset(oClientInfo, "AddressID,DeliveryAddressID,ContactID,OrderDate,DeliveryDate,UserName", "tdPurchaseOrders", "OrderID=" + lEntityRecordID);

                if (!rsOrder.EOF)
                {
                    lOrderAddressID = rsOrder["AddressID"].lValue;
                    lOrderDeliveryAddressID = rsOrder["DeliveryAddressID"].lValue;
                    lOrderContactID = rsOrder["ContactID"].lValue;

                    dtOrderDate = rsOrder["OrderDate"].dtValue;
                    dtAppointmentDeliveryDate = rsOrder["DeliveryDate"].dtValue;

                    sUserName = rsOrder["UserName"].sValue;
                }
            }

            // Address precedence: the fixed CalendarAddress is used first, then replaced by the
            // dynamically chosen order address (1 order, 2 delivery, 3 payment) when that ID is
            // positive. Example: CalendarAddress 7, option 2 and delivery address 12 give 12; if
            // the delivery address is 0, the result is 7.
            if (lAddressID > 0)
            {
                lAppointmentAddressID = lAddressID;
            }

            switch (lDynAddression)
            {
                case 1:
                    lSalesOrPurchaseOrderAddressID = lOrderAddressID;
                    break;
                case 2:
                    lSalesOrPurchaseOrderAddressID = lOrderDeliveryAddressID;
                    break;
                case 3:
                    lSalesOrPurchaseOrderAddressID = lOrderPaymentAddressID;
                    break;
                default:
                    break;
            }

            if (lSalesOrPurchaseOrderAddressID > 0)
            {
                lAppointmentAddressID = lSalesOrPurchaseOrderAddressID;
            }

            // The fixed contact is replaced by the order's contact only when both the dynamic
            // address option and the dynamic contact option are 1 and the order has a contact.
            if (lAppointmentContactID > 0)
            {
                lPurchaseOrderContactID = lAppointmentContactID;
            }

            if (lDynAddression == 1 && lOrderContactID > 0 &&
                lDynContact == 1)
            {
                lPurchaseOrderContactID = lOrderContactID;
            }

            // Option 1 finds the resource whose UserInitials equal the order's UserName.
            switch (lUserResource)
            {
                case 1:
                    lDynResource = DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources",
                        "UserInitials=" + sUserName.gs2Sql());
                    break;
                case 2:
                    lDynResource = DataMethods.glGetDBValue(oClientInfo, "ResourceID",
                        "tdEmployees e INNER JOIN tdResources r ON e.UserAccount=r.UserInitials", "");
                    break;
                default:
                    break;
            }

            // When this rule has already processed the record, the existing appointment is deleted
            // and a new one created, so a rerun replaces the appointment instead of editing it in
            // place.
            if (DataMethods.gbDBExists(oClientInfo
                , "ProcessingID"
                , "tdWorkflowRuleProcessings"
                , "RuleID=" + lRuleID + " AND " +
                "EntityID=" + lEntityID + " AND " +
                "RecordID=" + lEntityRecordID, PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                lExistentTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", "tsTasks", "TaskCommand=" + sTaskCommand.gs2Sql());
                if (lExistentTaskID == 0)
                {
                    oAppointment = new Appointment();
                    oAppointment.gbNew(oClientInfo);
                }
                else
                {
                    oAppointment = new Appointment();
                    oAppointment.gbLoad(oClientInfo, lExistentTaskID);
                    // After the delete, a fresh Appointment object is created so that the saved
                    // appointment is new rather than the deleted one.
                    oAppointment.gbDel();
                    oAppointment = new Appointment();
                    oAppointment.gbNew(oClientInfo);
                }
            }
            else
            {
                oAppointment = new Appointment();
                oAppointment.gbNew(oClientInfo);
            }

            oAppointment.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oAppointment.oMember.set_Prop("TaskDesc", sCalendarTaskDesc);

            // Option 0 uses the order date and option 2 the order's delivery date. Values outside
            // 0 to 2 keep the initial value of today.
            switch (lStartDate)
            {
                case 0:  // Auftragsdatum
                    dtAppointmentDate = dtOrderDate;
                    break;
                case 1:
                    dtAppointmentDate = dtDeliveryDate;
                    break;
                case 2:
                    dtAppointmentDate = dtAppointmentDeliveryDate;
                    break;
                default:
                    break;
            }

            // Example: base day D, lKarrenz 3, start time 08:30 and CalendarAmount 90 give a start
            // of D+3 at 08:30 and an end of D+3 at 10:00.
            dtAppointmentDate = dtAppointmentDate.AddDays(lKarrenz);
            // Clears any time part that came from the order date before the configured start time
            // is added.
            dtAppointmentDate = dtAppointmentDate.Date + new TimeSpan(0, 0, 0);
            if (DataTypeFunctions.gbTime(dtStartTime))                
            {
                dtAppointmentDate = dtAppointmentDate + new TimeSpan(dtStartTime.Hour, dtStartTime.Minute, dtStartTime.Second);
            }

            // End-time precedence: the start plus CalendarAmount minutes, overridden by 23:59:59
            // for whole-day appointments, overridden again by the appointment type's Duration when
            // it is positive. Example: whole day with a 60-minute type gives start plus 60
            // minutes.
            dtAppointmentUntilDate = dtAppointmentDate.AddMinutes(lAmount);

            if (bWholeDay)
            {
                dtAppointmentUntilDate = dtAppointmentDate.Date + new TimeSpan(23, 59, 59);
            }

            lDuration = DataMethods.glGetDBValue(oClientInfo, "Duration", "tdAppointmentTypes", "AppointmentTypeID=" + lAppointmentTypeID);
            if (lDuration > 0)
            {
                dtAppointmentUntilDate = dtAppointmentDate.AddMinutes(lDuration);
            }

            // Reminder 1 uses the order date; a larger value means that many minutes before the
            // start, for example 15 gives the start minus 15 minutes; 0 or less sets no reminder.
            if (lReminder == 1)
            {
                oAppointment.oMember.set_Prop("ReminderDate", dtOrderDate);
            }

            if (lReminder > 1)
            {
                oAppointment.oMember.set_Prop("ReminderDate", dtAppointmentDate.AddMinutes(-lReminder));
            }

            // Dates are stored without a time part, and the times go in separately as HH:mm:ss
            // strings. The From time comes directly from the configured start time.
            oAppointment.oMember.set_Prop("TaskDate", dtAppointmentDate.Date);
            oAppointment.oMember.set_Prop("TaskDueDate", dtAppointmentUntilDate.Date);
            oAppointment.oMember.set_Prop("TaskTimeFrom", dtStartTime.ToString("HH:mm:ss"));
            oAppointment.oMember.set_Prop("TaskTimeTo", dtAppointmentUntilDate.ToString("HH:mm:ss"));
            oAppointment.oMember.set_Prop("TaskText", sCalendarTaskText);
            oAppointment.oMember.set_Prop("TaskCommand", sTaskCommand);
            oAppointment.oMember.set_Prop("IsPrivate", DataTypeFunctions.gbCBool(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarIsPrivate", "")));
            oAppointment.oMember.set_Prop("AddressID", lAppointmentAddressID);
            oAppointment.oMember.set_Prop("ContactID", lPurchaseOrderContactID);
            oAppointment.oMember.set_Prop("Importance", lTaskImportance);
            oAppointment.oMember.set_Prop("AppointmentTypeID", lAppointmentTypeID);


            // CalendarIsEvent chooses task type 5 instead of 0.
            if (DataTypeFunctions.gbCBool(oXmlParamsRoot.gsGetXMLSubNodeText("CalendarIsEvent", "")))
            {
                oAppointment.oMember.set_Prop("TaskType", 5);
            }
            else
            {
                oAppointment.oMember.set_Prop("TaskType", 0);
            }

            // Bereinigen der AppointmentResources (im Falle einer Neubearbeitung)
            oAppointment.AppointmentResources.bClear();

            // At least one resource source must be configured. Otherwise the problem is logged and
            // the method returns false without saving or recording a processing row.
            if (lResource == 0 && lDynResource == 0 && lAlternativResource == 0)
            {
                oClientInfo.LogSysEvent("Termin konnte auf Grund fehlender Ressource nicht angelegt werden.");
                return false;
            }
            else
            {
                // Main resource precedence: fixed resource, then the dynamic resource, then the
                // alternative resource.
                lAppointmentResourceID = lResource;

                if (lAppointmentResourceID == 0)
                {
                    lAppointmentResourceID = lDynResource;
                }

                if (lAppointmentResourceID == 0)
                {
                    lAppointmentResourceID = lAlternativResource;
                }

                // Haupt Ressource setzen
                if (lAppointmentResourceID > 0)
                {
                    AppointmentResource oAppointmentResource = new AppointmentResource();
                    oAppointmentResource.lResourceID = lAppointmentResourceID;
                    oAppointment.AppointmentResources.bAdd(oAppointmentResource, -1);
                }

                // weitere Ressource hinzufügen
                if (((lDynResource > 0 && lDynResource != lAppointmentResourceID)) && bConsiderDynResource)
                {
                    AppointmentResource oAppointmentResource = new AppointmentResource();
                    oAppointmentResource.lResourceID = lDynResource;
                    oAppointment.AppointmentResources.bAdd(oAppointmentResource, -1);
                }

                oAppointment.glSave(oClientInfo, false, false);

                // A new processing row is inserted on every successful run. The TraceChanges check
                // above and the mail handler's OnlyOneMail check look for these rows.
                int lProcessingID = RecordID.glGetNextRecordID(oClientInfo, "tdWorkflowRuleProcessings");
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRuleProcessings  (ProcessingID,RuleID,ProcessingDate, EntityID, RecordID )  VALUES (" +
                    lProcessingID + "," + lRuleID + "," + DataTools.gsDateTime2Sql(DateTime.Now) + "," + lEntityID + "," + lEntityRecordID + ")");
                return true;
            }

        }

        /// <summary>
        /// Does not send mail itself. It passes entity, record, rule and the XML settings root to
        /// after-event handlers, which do the sending. With OnlyOneMail set, it returns true
        /// without raising the event if a processing row exists for this rule and record. This
        /// method does not write a processing row.
        /// </summary>
        private static bool mbExecuteActionMail(ClientInfo oClientInfo, int lActionType, int lRuleID, string sActionParams, DynamicObject oDynParams)
        {
            string sEntityName = "";
            XmlDocument oXmlParams = new XmlDocument();
            if (!oXmlParams.loadXML(sActionParams))
            {
                oClientInfo.LogSysEvent("ExecuteActionTask Error loading XmlParams " + oXmlParams.parseError.reason);
                return false;
            }
            XmlNode oXmlParamsRoot = oXmlParams.documentElement;

            sEntityName = oDynParams.get_sProp("EntityName", "");
            int lEntityRecordID = oDynParams.get_lProp("RecordID", 0);
            int lEntityID = Entities.glGetEntityID(oClientInfo, sEntityName);


            bool bOnlyOneMail = DataTypeFunctions.gbCBool(oXmlParamsRoot.gsGetXMLSubNodeText("OnlyOneMail", ""));
            if (bOnlyOneMail)
            {
                string sWhere = "RuleID=" + lRuleID + " AND " +
                    "EntityID=" + lEntityID + " AND " +
                    "RecordID=" + lEntityRecordID;
                Boolean bMailWasSentBefore = DataMethods.gbDBExists(oClientInfo
                    , "ProcessingID"
                    , "tdWorkflowRuleProcessings"
                    , sWhere
                    , PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (bMailWasSentBefore)
                    return true;
            }

            DynamicObject oDyn = new DynamicObject();
            oDyn.set_Prop("Entity", sEntityName);
            oDyn.set_Prop("EntityID", lEntityID);
            oDyn.set_Prop("EntityRecordID", lEntityRecordID);
            oDyn.set_Prop("RuleID", lRuleID);
            oDyn.set_Prop("XmlRootParam", oXmlParamsRoot);

            SysEvents.gbRaiseAfterEventObject(oClientInfo, "SysWorkflow", "ExecuteActionMail", "", oDyn );

            return true;
        }

        

        /// <summary>
        /// Fills $...$ placeholders in a text. The order row is loaded with a parameterised query.
        /// $CustomerNumber$ or $SupplierNumber$ depends on the entity, the order fields are shared
        /// by both order types, and $EntityDesc$ applies to any named entity. $CurrentUser$ is
        /// always replaced. string.Replace is ordinal and case-sensitive; tokens without data stay
        /// in the text.
        /// </summary>
        private static string msReplaceTextPlaceholders(ClientInfo oClientInfo, string sText, string sEntityName, int lEntityRecordId)
        {
            // Starts as an empty Recordset so the variable is always assigned, including for
            // entities the switch does not handle.
            Recordset oRecOrder = new Recordset();

            switch (sEntityName)
            {
                case "SalesOrders":
                    oRecOrder = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "CustomerNumber,Matchcode,OrderNumber,OrderSumGross,OrderSum,CurrUnit,RepresentativeID,TaxSum,ProjectID",
                        "tdSalesOrders",
                        "OrderID=@OrderID", new QueryParams("OrderID", lEntityRecordId));

                    if (!oRecOrder.EOF)
                        sText = sText.Replace("$CustomerNumber$", oRecOrder["CustomerNumber"].sValue);
                    break;

                case "PurchaseOrders":
                    oRecOrder = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "SupplierNumber,Matchcode,OrderNumber,OrderSumGross,OrderSum,CurrUnit,RepresentativeID,TaxSum,ProjectID",
                        "tdPurchaseOrders",
                        "OrderID=@OrderID", new QueryParams("OrderID", lEntityRecordId));

                    if (!oRecOrder.EOF)
                        sText = sText.Replace("$SupplierNumber$", oRecOrder["SupplierNumber"].sValue);
                    break;

                default:
                    break;

            }



            // The Contains checks skip currency formatting and extra database reads when a
            // placeholder is absent.
            if (sEntityName.Equals("SalesOrders") || sEntityName.Equals("PurchaseOrders"))
            {
                if (!oRecOrder.EOF)
                {
                    sText = sText.Replace("$OrderMatchcode$", oRecOrder["Matchcode"].sValue);
                    sText = sText.Replace("$OrderNumber$", oRecOrder["OrderNumber"].sValue);

                    if (sText.Contains("$OrderSumGross$"))
                        sText = sText.Replace("$OrderSumGross$", Currencies.gsCurrFormat(oClientInfo, oRecOrder["OrderSumGross"].cValue, oRecOrder["CurrUnit"].sValue, -1));
                    if (sText.Contains("$OrderSum$"))
                        sText = sText.Replace("$OrderSum$", Currencies.gsCurrFormat(oClientInfo, oRecOrder["OrderSum"].cValue, oRecOrder["CurrUnit"].sValue, -1));
                    if (sText.Contains("$Representative$"))
                    {
                        // With no representative (ID 0 or less), the $Representative$ token stays
                        // in the text.
                        if (oRecOrder["RepresentativeID"].lValue > 0)
                            sText = sText.Replace("$Representative$", DataMethods.gsGetDBValue(oClientInfo, "a.Matchcode", "tdRepresentatives r INNER JOIN tdAddresses a on r.AddressID=a.AddressID", "RepresentativeID=" + oRecOrder["RepresentativeID"].lValue));
                    }

                    if (sText.Contains("$OrderDesc$"))
                    {
                        sText = sText.Replace("$OrderDesc$", oRecOrder["Matchcode"].sValue);
                    }
                    // The project number, name and description are each read with a separate
                    // lookup by the order's ProjectID.
                    if (sText.Contains("$ProjectNumber$"))
                        sText = sText.Replace("$ProjectNumber$", DataMethods.gsGetDBValue(oClientInfo, "ProjectNumber", "tdProjects", "ProjectID=" + oRecOrder["ProjectID"].lValue));
                    if (sText.Contains("$ProjectName$"))
                        sText = sText.Replace("$ProjectName$", DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tdProjects", "ProjectID=" + oRecOrder["ProjectID"].lValue));
                    if (sText.Contains("$ProjectDesc$"))
                        sText = sText.Replace("$ProjectDesc$", DataMethods.gsGetDBValue(oClientInfo, "Memo", "tdProjects", "ProjectID=" + oRecOrder["ProjectID"].lValue));

                    sText = sText.Replace("$CurrUnit$", oRecOrder["CurrUnit"].sValue);
                    // The net sum is gross minus tax, for example 119.00 - 19.00 = 100.00,
                    // formatted in the order's currency unit.
                    sText = sText.Replace("$OrderSumNet$", Currencies.gsCurrFormat(oClientInfo, oRecOrder["OrderSumGross"].cValue - oRecOrder["TaxSum"].cValue, oRecOrder["CurrUnit"].sValue, -1));
                }
            }


            if (!sEntityName.Equals(""))
            {
                string sEntityDesc = Entities.gsGetEntityDesc(oClientInfo, sEntityName, lEntityRecordId, 15);
                sText = sText.Replace("$EntityDesc$", sEntityDesc);
            }

            // The current user's initials are matched against tsDatabaseUsers to put the user's
            // full name in place of $CurrentUser$.
            sText = sText.Replace("$CurrentUser$", DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql()));

            return sText;
        }
        #endregion
    }
}
