/*
 * Builds, trims and deletes the work plans of PPS production orders from temporary scheduling
 * data. gbCreateWorkplan reads the order's current journal from the session cache and inserts a
 * work-plan header. mbCreateWorkplanPositions then walks the order's position tree recursively and
 * turns the scheduling rows of each work-process position into work-plan positions, backed by
 * resource plannings, planning allocations or group and catalog allocation entries.
 * gbReduceWorkplan deletes or updates the positions booked for one journal position and drops
 * headers that have no positions left. gbDeleteWorkplans removes every plan of an order. The three
 * entry points catch exceptions, add a translated message to the client's error list and return
 * false.
 */
namespace dorrador.BusinessTasks.PPS.PPSOrders
{
    /// <summary>
    /// Klasse PPSOrderWorkPlanFunctions Funktions-Sammelstelle
    /// </summary>
    public class PPSOrderWorkPlanFunctions
    {
        #region Methoden

        /// <summary>
        /// Creates the work plan for the order's current journal in three steps: the header row,
        /// then the positions built from the scheduling rows of all order positions, then the plan
        /// dates. It returns false at the first step that fails.
        /// </summary>
        public static bool gbCreateWorkplan(dorrador.Sys.Data.ClientInfo oclientinfo, PPSOrder oPPSOrder)
        {
            PPSOrderWorkPlan oWorkPlan;

            try
            {
                // The journal ID is kept per order in the session cache under "CurrentJournal_"
                // plus the order ID, e.g. "CurrentJournal_512"; a missing entry yields the default
                // 0.
                int lPPSJournalID = oclientinfo.oSessionCache.glGetValue("PPS", "CurrentJournal_" + oPPSOrder.lPPSOrderID.ToString(), "JournalID", 0); ;
                // With no current journal there is nothing to plan, and this counts as success;
                // the return value alone does not tell a caller whether a plan was created.
                if (lPPSJournalID == 0)
                    return true;

                // The header holds only the order and journal keys; all of its positions come from
                // mbCreateWorkplanPositions.
                oWorkPlan = new PPSOrderWorkPlan();
                oWorkPlan.oMember.set_Prop("PPSOrderID", oPPSOrder.oMember.get_lProp("PPSOrderID", 0));
                oWorkPlan.oMember.set_Prop("PPSJournalID", lPPSJournalID);

                // The header is inserted before any position because every position copies the
                // header's PPSOrderWorkplanID into its own row.
                if (!oWorkPlan.bInsert(oclientinfo))
                    return false;

                // Starts the recursive walk at the order's top-level positions; child positions
                // are reached from inside the walk.
                if (!mbCreateWorkplanPositions(oclientinfo, oWorkPlan, oPPSOrder.oPositions, lPPSJournalID))
                    return false;

                // Runs only after all positions have been added, so the dates it updates can take
                // them into account.
                if (!oWorkPlan.bUpdateDates(oclientinfo))
                    return false;

                return true;
            }
            catch (System.Exception ex)
            {
                // Any exception ends here: the translated prefix followed by the exception message
                // is added to the client's error list.
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler bei Erzeugen des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Löscht alle Arbeitspläne des Auftrags
        /// </summary>
        /// <param name="oclientinfo"></param>
        /// <param name="oPPSOrder"></param>
        public static bool gbDeleteWorkplans(dorrador.Sys.Data.ClientInfo oclientinfo, PPSOrder oPPSOrder)
        {
            dorrador.Sys.Data.Recordset rsPlans;
            PPSOrderWorkPlan oWorkplane;

            dorrador.Sys.Data.QueryParams PQParams = new dorrador.Sys.Data.QueryParams();

            try
            {
                PQParams.AddParam("PPSOrderID", oPPSOrder.oMember.get_lProp("PPSOrderID", 0));
                // Fetches only the IDs of the order's work plans. Each plan is then loaded and
                // deleted through PPSOrderWorkPlan, so the object's own delete logic runs for it.
                // An order with no plans skips the loop and returns true.
                rsPlans = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPQ(oclientinfo, "PPSOrderWorkplanID", "tdPPSOrderWorkplans", "PPSOrderID=@PPSOrderID", PQParams,
                    "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!rsPlans.EOF)
                {

                    oWorkplane = new dorrador.BusinessTasks.PPS.PPSOrders.PPSOrderWorkPlan();
                    oWorkplane = new PPSOrderWorkPlan();
                    // Stops at the first plan that cannot be loaded or deleted and returns false;
                    // the remaining plans are left untouched.
                    if (!oWorkplane.bLoad(oclientinfo, rsPlans.get_Item("PPSOrderWorkplanID").lValue))
                        return false;
                    if (!oWorkplane.bDelete(oclientinfo))
                        return false;

                    rsPlans.MoveNext();
                }
                return true;

            }
            catch (System.Exception ex)
            {
                // An unexpected exception is reported with a translated prefix plus the exception
                // message, and the method returns false.
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Unerwarteter Fehler bei Löschen des Arbeitsplanes:") + ex.Message);
                return false;
            }
        }

        /// <summary>
        /// Reduziert oder löscht Werte für den Arbeitsplan
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lPPSOrderPosID"></param>
        /// <param name="lPPSJournalPosID"></param>
        /// <param name="bReduceComplete"></param>
        /// <returns></returns>
        public static bool gbReduceWorkplan(dorrador.Sys.Data.ClientInfo oClientInfo, int lPPSOrderPosID, int lPPSJournalPosID, bool bReduceComplete)
        {

            dorrador.Sys.Data.Recordset rsWorkplanPoss;
            PPSOrderWorkPlanPosition oWorkplanPos;
            //Kompletter Werkplan
            PPSOrderWorkPlan oWorkplan;
            int lID;

            int lPlanID;

            dorrador.Sys.Data.QueryParams PQParams = new dorrador.Sys.Data.QueryParams();

            try
            {
                // Selects every work-plan position booked against the given journal position,
                // newest first by descending PPSOrderWorkplanPosID.
                PQParams.AddParam("PPSJournalPosID", lPPSJournalPosID);
                rsWorkplanPoss = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPQ(oClientInfo, "*", "tdPPSOrderWorkplanPositions", "PPSJournalPosID=@PPSJournalPosID",
                    PQParams, "", "PPSOrderWorkplanPosID desc", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (!rsWorkplanPoss.EOF)
                {
                    oWorkplanPos = new PPSOrderWorkPlanPosition();
                    // Loads the position from the current row of the recordset rather than by ID,
                    // so no second query is needed.
                    oWorkplanPos.bLoad(oClientInfo, rsWorkplanPoss);

                    // The parent work-plan ID is read before any delete, so the parent can still
                    // be checked once the position is gone.
                    lID = oWorkplanPos.oMember.get_lProp("PPSOrderWorkplanID", 0);

                    // With bReduceComplete the position row is deleted. Otherwise the row is kept
                    // and updated, and its linked resource planning, if there is one, is deleted
                    // through glDeletePlan; a failure there aborts with false.
                    if (bReduceComplete)
                        oWorkplanPos.bDelete(oClientInfo);
                    else
                    {
                        oWorkplanPos.oMember.set_Prop(" ", -1);
                        oWorkplanPos.bUpdate(oClientInfo);
                        lPlanID = oWorkplanPos.oMember.get_lProp("PlanningID", 0);
                        if (lPlanID != 0)
                        {
                            if (!glDeletePlan(oClientInfo, lPlanID))
                                return false;
                        }
                    }

                    // The same QueryParams object is reused for every row, so this parameter is
                    // added here and removed below; otherwise the name would be added twice on the
                    // next row.
                    PQParams.AddParam("PPSOrderWorkplanID", lID);
                    // When no position of that work plan remains, the empty header is loaded and
                    // deleted as well. E.g. if the last two positions of plan 7 are deleted, plan
                    // 7 itself is removed while the second row is processed.
                    if (!dorrador.Sys.Data.DataMethods.gbDBExistsPQ(oClientInfo, "PPSOrderWorkplanID", "tdPPSOrderWorkplanPositions", "PPSOrderWorkplanID=@PPSOrderWorkplanID",
                        PQParams, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        oWorkplan = new PPSOrderWorkPlan();
                        oWorkplan.bLoad(oClientInfo, lID);
                        oWorkplan.bDelete(oClientInfo);
                    }
                    PQParams.RemoveParam("PPSOrderWorkplanID");
                    rsWorkplanPoss.MoveNext();
                }
                return true;
            }
            catch (System.Exception ex)
            {

                // An unexpected exception is reported with a translated prefix plus the exception
                // message, and the method returns false.
                oClientInfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Unerwarteter Fehler bei reduzieren der Arbeitsplanposition:") + ex.Message);
                return false;

            }
        }


        /// <summary>
        /// Erstellt die Arbeitsplanposition aus Terminierungstabelle
        /// </summary>
        /// <param name="oWorkPlan"></param>
        /// <param name="oPositions"></param>
        /// <param name="lPPSJournalID"></param>
        private static bool mbCreateWorkplanPositions(dorrador.Sys.Data.ClientInfo oClientinfo, PPSOrderWorkPlan oWorkPlan,
            PPSOrderPositions oPositions, int lPPSJournalID)
        {
            try
            {

                dorrador.Sys.Data.Recordset rsTime;

                int lPlanID = 0;
                PPSOrderWorkPlanPosition oWorkplanPosition;
                int lPPSJournalPosID;

                // This setting is read once per call, and again in each recursive call. When it is
                // true, a position on a single resource is split into one position per calendar
                // allocation instead of getting one allocation for the whole row.
                bool bCreateSingleResourceAllocSteps = dorrador.Sys.Tools.DataTypeFunctions.gbCBool(
                    PPSOrderFunctions.glGetPPSProperty(oClientinfo, "WorkPlanInSingleAllocSteps"));

                dorrador.Sys.Data.QueryParams PQParams;

                // Every position is first handled and then recursed into through its child
                // positions at the end of this loop, so nested positions at any depth are
                // included. Only work-process positions create rows themselves.
                foreach (PPSOrderPos oPos in oPositions)
                {

                    // Reset for each position, so every work-process position gets its own
                    // resource planning in the block below.
                    lPlanID = 0;

                    // Each position gets a fresh parameter set. UserInitials and PPSOrderPosID
                    // restrict the temporary scheduling table to the current user's rows for this
                    // position.
                    PQParams = new dorrador.Sys.Data.QueryParams();
                    PQParams.AddParam("UserInitials", oClientinfo.oClientProperties.sCurrentUser);
                    PQParams.AddParam("PPSOrderPosID", oPos.oMember.get_lProp("PPSOrderPosID", 0));
                    PQParams.AddParam("PPSJournalID", lPPSJournalID);

                    // Position types other than work processes fall through to default and are
                    // only recursed into.
                    switch (oPos.lComponentPosTypeID)
                    {

                        case PPSEnums.wfEnumPPSOrderPosTypes.wfPPSOrderPosTypeWorkProcess:

                            System.DateTime dtPlanStart = dorrador.Sys.Tools.DataTypeFunctions.dtNull;
                            System.DateTime dtPlanEnd = dorrador.Sys.Tools.DataTypeFunctions.dtNull;

                            // rsTime is used for two passes: first to find the date range, then,
                            // after MoveFirst, to create one position per row.
                            rsTime = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetPQ(oClientinfo, "*", "tsTempPPSScheduling",
                                "UserInitials=@UserInitials and PPSOrderPosID=@PPSOrderPosID", PQParams, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                            
                            // The first pass keeps the earliest Startdate and moves the end out to
                            // the latest EndDate it sees. E.g. rows from 08:00 to 10:00 and from
                            // 09:00 to 12:00 give a planning range of 08:00 to 12:00.
                            while (!rsTime.EOF)
                            {
                                if (dtPlanStart > rsTime.get_Item("Startdate").dtValue || dtPlanStart == dorrador.Sys.Tools.DataTypeFunctions.dtNull)
                                    dtPlanStart = rsTime.get_Item("Startdate").dtValue;

                                if (dtPlanEnd < rsTime.get_Item("EndDate").dtValue || dtPlanStart == dorrador.Sys.Tools.DataTypeFunctions.dtNull)
                                    dtPlanEnd = rsTime.get_Item("EndDate").dtValue;

                                rsTime.MoveNext();
                            }

                            // lPlanID is always 0 here because of the reset at the top of the
                            // loop, so the planning is created once per position, before its rows
                            // are processed.
                            if (lPlanID == 0)
                            {

                                // These two parameters are needed only for the number lookups
                                // below. They are removed afterwards because the per-row loop adds
                                // them again under the same names.
                                PQParams.AddParam("PPSOrderID", oPos.oMember.get_lProp("PPSOrderID", 0));
                                PQParams.AddParam("WorkProcessID", oPos.oMember.get_lProp("ReferenceKeyID", 0));

                                //Bessere Beschreibung für Planung
                                string sPlannungDesc = dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=@PPSOrderID", PQParams);
                                // The planning description joins the order number, the
                                // work-process number and the position text with " - ", e.g. "A100
                                // - WP7 - Cutting".
                                sPlannungDesc += " - ";
                                sPlannungDesc += dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "WorkProcessNumber", "tdWorkProcesses", "WorkProcessID=@WorkProcessID", PQParams);
                                sPlannungDesc += " - ";
                                sPlannungDesc += oPos.oMember.get_sProp("DescriptionText", "");


                                // Creates the planning over the range found in the first pass;
                                // mlCreatePlanning also marks it read-only.
                                lPlanID = mlCreatePlanning(oClientinfo, oPos.oMember.get_lProp("PPSOrderPosID", 0), sPlannungDesc, dtPlanStart, dtPlanEnd);

                                PQParams.RemoveParam("PPSOrderID");
                                PQParams.RemoveParam("WorkProcessID");
                            }

                            // Looks up this order position's journal position in the current
                            // journal, with 0 when none is found. Every work-plan position stores
                            // this value, and gbReduceWorkplan later finds the positions through
                            // it.
                            lPPSJournalPosID = dorrador.Sys.Data.DataMethods.glGetDBValuePQ(oClientinfo, "PPSJournalPosID", "tdPPSJournalOrderPosStates",
                                "PPSJournalID=@PPSJournalID and PPSOrderPosID=@PPSOrderPosID", PQParams, 0);

                            PQParams.AddParam("PPSJournalPosID", lPPSJournalPosID);

                            // Rewinds after the date-range pass so that every scheduling row is
                            // visited again.
                            rsTime.MoveFirst();

                            while (!rsTime.EOF)
                            {

                                oWorkplanPosition = new PPSOrderWorkPlanPosition();

                                // Copies the scheduling row's columns into the new position; a
                                // failed copy reports an error and aborts the whole creation.
                                if (!dorrador.Sys.Data.DynamicObjectTools.gbInit(oWorkplanPosition.oMember, rsTime))
                                {
                                    oClientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientinfo, "Fehler beim Einlesen der Einträge der Zeiteinplanung"));
                                    return false;
                                }
                                // These keys are set after gbInit, so they replace any same-named
                                // values taken from the row. They link the position to the header,
                                // the planning, the order position and the journal position.
                                oWorkplanPosition.oMember.set_Prop("PPSOrderWorkplanID", oWorkPlan.oMember.get_lProp("PPSOrderWorkplanID", 0));
                                oWorkplanPosition.oMember.set_Prop("PlanningID", lPlanID);
                                oWorkplanPosition.oMember.set_Prop("PPSOrderPosID", oPos.oMember.get_lProp("PPSOrderPosID", 0));
                                oWorkplanPosition.oMember.set_Prop("PPSJournalPosID", lPPSJournalPosID);

                                PQParams.AddParam("PPSOrderID", oPos.oMember.get_lProp("PPSOrderID", 0));
                                PQParams.AddParam("WorkProcessID", oPos.oMember.get_lProp("ReferenceKeyID", 0));
                                // TimeTypeID comes from the row just copied into the position, so
                                // the description names this row's time type.
                                PQParams.AddParam("TimeTypeID", oWorkplanPosition.oMember.get_lProp("TimeTypeID", 0));

                                //Bessere Beschreibung für Planung
                                string sPlannungDesc = dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=@PPSOrderID", PQParams);
                                sPlannungDesc += " - ";
                                sPlannungDesc += dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "WorkProcessNumber", "tdWorkProcesses", "WorkProcessID=@WorkProcessID", PQParams);
                                sPlannungDesc += " - ";
                                sPlannungDesc += oPos.oMember.get_sProp("DescriptionText", "");
                                // The per-row description adds the time type in brackets, e.g.
                                // "A100 - WP7 - Cutting(Setup)".
                                sPlannungDesc += "(" + dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "TimeDesc", "tdComponentTimeTypes", "ComponentTimeTypeID=@TimeTypeID", PQParams) + ")";

                                // The parameters are removed so the next row can add them again
                                // without duplicate names.
                                PQParams.RemoveParam("PPSOrderID");
                                PQParams.RemoveParam("WorkProcessID");
                                PQParams.RemoveParam("TimeTypeID");

                                // Rows with zero Duration create no position. The branches below
                                // are tried in order: a split single resource, a whole single
                                // resource, a resource group, a resource catalog, and finally no
                                // capacity at all.
                                if (oWorkplanPosition.oMember.get_lProp("Duration", 0) != 0)
                                {
                                    int lAllocationID;

                                    // These hold comma-separated IDs of the group or catalog
                                    // allocation entries made for this row. They are filled only
                                    // in the comprehensive-survey branches and start empty for
                                    // every row.
                                    string sGroupAlloc = "";
                                    string sCatalogAlloc = "";

                                    if (oWorkplanPosition.oMember.get_lProp("ResourceID", 0) != 0 & bCreateSingleResourceAllocSteps)
                                    {

                                        // The split branch starts from a fresh object built from
                                        // the same row. It gets the same keys and description as
                                        // above before the calendar is queried.
                                        oWorkplanPosition = new PPSOrderWorkPlanPosition();

                                        if (!dorrador.Sys.Data.DynamicObjectTools.gbInit(oWorkplanPosition.oMember, rsTime))
                                        {
                                            oClientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientinfo, "Fehler beim Einlesen der Einträge der Zeiteinplanung"));
                                            return false;
                                        }
                                        oWorkplanPosition.oMember.set_Prop("PPSOrderWorkplanID", oWorkPlan.oMember.get_lProp("PPSOrderWorkplanID", 0));
                                        oWorkplanPosition.oMember.set_Prop("PlanningID", lPlanID);
                                        oWorkplanPosition.oMember.set_Prop("PPSOrderPosID", oPos.oMember.get_lProp("PPSOrderPosID", 0));
                                        oWorkplanPosition.oMember.set_Prop("PPSJournalPosID", lPPSJournalPosID);

                                        PQParams.AddParam("PPSOrderID", oPos.oMember.get_lProp("PPSOrderID", 0));
                                        PQParams.AddParam("WorkProcessID", oPos.oMember.get_lProp("ReferenceKeyID", 0));
                                        PQParams.AddParam("TimeTypeID", oWorkplanPosition.oMember.get_lProp("TimeTypeID", 0));

                                        //Bessere Beschreibung für Planung
                                        sPlannungDesc = dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "PPSOrderNumber", "tdPPSOrders", "PPSOrderID=@PPSOrderID", PQParams);
                                        sPlannungDesc += " - ";
                                        sPlannungDesc += dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "WorkProcessNumber", "tdWorkProcesses", "WorkProcessID=@WorkProcessID", PQParams);
                                        sPlannungDesc += " - ";
                                        sPlannungDesc += oPos.oMember.get_sProp("DescriptionText", "");
                                        sPlannungDesc += "(" + dorrador.Sys.Data.DataMethods.gsGetDBValueCachePQ(oClientinfo, "TimeDesc", "tdComponentTimeTypes", "ComponentTimeTypeID=@TimeTypeID", PQParams) + ")";

                                        PQParams.RemoveParam("PPSOrderID");
                                        PQParams.RemoveParam("WorkProcessID");
                                        PQParams.RemoveParam("TimeTypeID");

                                        // TimeUnit "s" is set only around the calendar lookup and
                                        // cleared right after it, so only that call sees the
                                        // setting.
                                        oClientinfo.oSessionCache.gbSetValue("PPSOrders", "String", "TimeUnit", "s");
                                        dorrador.Sys.Data.Recordset rsAllCal = dorrador.BusinessTasks.Resources.ToolFunctions.grsGetCalendarAllocationsForAmount(oClientinfo,
                                            oWorkplanPosition.oMember.get_lProp("ResourceID", 0), oWorkplanPosition.oMember.get_dtProp("Startdate", new System.DateTime(0)),
                                            oWorkplanPosition.oMember.get_lProp("Duration", 0), "100", false, true, lPlanID, 0, false) ;
                                        oClientinfo.oSessionCache.gbClearValue("PPSOrders", "String", "TimeUnit");
                                        // Each calendar slot that is returned yields its own
                                        // planning allocation and work-plan position.
                                        while (!rsAllCal.EOF)
                                        {
                                            // The slot length is computed in seconds, e.g. 08:00
                                            // to 10:30 gives 9000. It replaces the row's Duration
                                            // on the position, and the slot's times replace its
                                            // start and end.
                                            decimal cDurationInSeconds = dorrador.Sys.Tools.DataTypeFunctions.DateDiff("s", rsAllCal.get_Item("FromTime").dtValue, rsAllCal.get_Item("ToTime").dtValue);

                                            oWorkplanPosition.oMember.set_Prop("StartDate", rsAllCal.get_Item("FromTime").dtValue);
                                            oWorkplanPosition.oMember.set_Prop("EndDate", rsAllCal.get_Item("ToTime").dtValue);
                                            oWorkplanPosition.oMember.set_Prop("Duration", cDurationInSeconds);

                                            // Books the slot on the resource within the position's
                                            // planning. An ID of 0 means the entry was not
                                            // created, which reports an error and aborts the
                                            // creation.
                                            lAllocationID = dorrador.BusinessTasks.Resources.ToolFunctions.glAddPlanningAllocationSeconds(oClientinfo,
                                             oWorkplanPosition.oMember.get_lProp("PlanningID", 0), oWorkplanPosition.oMember.get_lProp("ResourceID", 0),
                                             rsAllCal.get_Item("FromTime").dtValue, rsAllCal.get_Item("ToTime").dtValue, sPlannungDesc,
                                             dorrador.Sys.Tools.DataTypeFunctions.gsCStr(cDurationInSeconds), "100", false, 0, 0, false, true);

                                            if (lAllocationID == 0)
                                            {
                                                oClientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientinfo, "Der Terminierungseintrag konnte nicht erzeugt werden."));
                                                return false;
                                            }
                                            else
                                            {
                                                dorrador.BusinessTasks.Resources.Planning oPlaningAutomatic = new dorrador.BusinessTasks.Resources.Planning();
                                                // NoAllocationDivide is set to -1 only around
                                                // bTransferDirectToAlloc and cleared right after it,
                                                // so only this transfer runs with the setting.
                                                oClientinfo.oSessionCache.gbSetValue("wfResource.Planning", "Boolean", "NoAllocationDivide", "-1");
                                                oPlaningAutomatic.bTransferDirectToAlloc(oClientinfo, oWorkplanPosition.oMember.get_lProp("PlanningID", 0), lAllocationID, 0);
                                                oClientinfo.oSessionCache.gbClearValue("wfResource.Planning", "Boolean", "NoAllocationDivide");
                                                // The allocation ID is stored on the position before
                                                // the insert, which links the work-plan position to
                                                // its planning entry.
                                                oWorkplanPosition.oMember.set_Prop("PlanningPosID", lAllocationID);

                                                if (!oWorkplanPosition.bInsert(oClientinfo))
                                                    return false;
                                                // Besides being inserted, the position is also added
                                                // to the header's in-memory position collection.
                                                if (!oWorkPlan.oPositions.bAdd(oWorkplanPosition, -1))
                                                    return false;
                                            }

                                            rsAllCal.MoveNext();
                                        }

                                    }
                                    else if (oWorkplanPosition.oMember.get_lProp("ResourceID", 0) != 0)
                                    {

                                        // Without splitting, a single allocation covers the row's
                                        // own start and end, with the row's Duration passed as a
                                        // string.
                                        lAllocationID = dorrador.BusinessTasks.Resources.ToolFunctions.glAddPlanningAllocationSeconds(oClientinfo,
                                            oWorkplanPosition.oMember.get_lProp("PlanningID", 0), oWorkplanPosition.oMember.get_lProp("ResourceID", 0),
                                            oWorkplanPosition.oMember.get_dtProp("Startdate", new System.DateTime(0)), oWorkplanPosition.oMember.get_dtProp("Enddate", new System.DateTime(0)), sPlannungDesc,
                                            dorrador.Sys.Tools.DataTypeFunctions.gsCStr(oWorkplanPosition.oMember.get_lProp("Duration", 0)), "100", false, 0, 0, false, true);

                                        if (lAllocationID == 0)
                                        {
                                            oClientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientinfo, "Der Terminierungseintrag konnte nicht erzeugt werden."));
                                            return false;
                                        }
                                        else
                                        {
                                            // The allocation is transferred and stored on the
                                            // position in the same way as in the split branch
                                            // above.
                                            dorrador.BusinessTasks.Resources.Planning oPlaningAutomatic = new dorrador.BusinessTasks.Resources.Planning();
                                            oClientinfo.oSessionCache.gbSetValue("wfResource.Planning", "Boolean", "NoAllocationDivide", "-1");
                                            oPlaningAutomatic.bTransferDirectToAlloc(oClientinfo, oWorkplanPosition.oMember.get_lProp("PlanningID", 0), lAllocationID, 0);
                                            oClientinfo.oSessionCache.gbClearValue("wfResource.Planning", "Boolean", "NoAllocationDivide");
                                            oWorkplanPosition.oMember.set_Prop("PlanningPosID", lAllocationID);

                                            if (!oWorkplanPosition.bInsert(oClientinfo))
                                                return false;
                                            if (!oWorkPlan.oPositions.bAdd(oWorkplanPosition, -1))
                                                return false;
                                        }
                                    }
                                    else if (oWorkplanPosition.oMember.get_lProp("ResourceGroupID", 0) != 0)
                                    {

                                        // For a resource group, capacity is booked as daily
                                        // allocation entries only when the group is a
                                        // comprehensive survey; otherwise the position is inserted
                                        // without any booking.
                                        dorrador.BusinessTasks.Resources.ResourceGroup oResGroup = new dorrador.BusinessTasks.Resources.ResourceGroup();
                                        oResGroup.bInit(oClientinfo, oWorkplanPosition.oMember.get_lProp("ResourceGroupID", 0));

                                        if (oResGroup.bIsComprehensiveSurvey)
                                        {
                                            int i_GroupAllocID;

                                            decimal cDuration;
                                            decimal cAvialable;

                                            int iDays = 0;
                                            // The row's Duration is spread over consecutive days
                                            // from its StartDate. Each day with available time
                                            // gets an entry of that full amount until the rest
                                            // fits into one day, which gets the final entry. E.g.
                                            // Duration 20 with 8 available per day gives entries
                                            // of 8, 8 and 4 on days 0, 1 and 2.
                                            cDuration = rsTime.get_Item("Duration").cValue;

                                            cAvialable = oResGroup.cGetAvaiableTimeAtDate(oClientinfo,
                                                rsTime.get_Item("StartDate").dtValue);

                                            while (cDuration >= cAvialable)
                                            {
                                                // A day without available time gets no entry but
                                                // still moves the day counter forward.
                                                if (cAvialable > 0)
                                                {
                                                    i_GroupAllocID = oResGroup.glAddAllocationEntry(oClientinfo, oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays),
                                                        oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays), sPlannungDesc, 0, 0,
                                                        dorrador.Sys.Tools.DataTypeFunctions.glCInt(cAvialable));
                                                    if (!string.IsNullOrEmpty(sGroupAlloc))
                                                        sGroupAlloc += ",";
                                                    sGroupAlloc += i_GroupAllocID.ToString();
                                                    cDuration -= cAvialable;

                                                }
                                                iDays += 1;
                                                cAvialable = oResGroup.cGetAvaiableTimeAtDate(oClientinfo,
                                                       rsTime.get_Item("StartDate").dtValue.AddDays(iDays));
                                            }

                                            // The remaining duration, which is smaller than that
                                            // day's available time, is booked on the day the loop
                                            // stopped at.
                                            i_GroupAllocID = oResGroup.glAddAllocationEntry(oClientinfo, oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays),
                                                   oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays), sPlannungDesc, 0, 0,
                                                   dorrador.Sys.Tools.DataTypeFunctions.glCInt(cDuration));
                                            if (!string.IsNullOrEmpty(sGroupAlloc))
                                                sGroupAlloc += ",";
                                            sGroupAlloc += i_GroupAllocID.ToString();

                                            // The position keeps only the last entry's ID and is
                                            // detached from the planning. All entry IDs stay in
                                            // sGroupAlloc for the update after the insert.
                                            oWorkplanPosition.oMember.set_Prop("GroupAllocationID", i_GroupAllocID);
                                            oWorkplanPosition.oMember.set_Prop("PlanningID", 0);

                                        }

                                        // Reached both with and without a comprehensive survey;
                                        // only the survey case has booked group entries before
                                        // this insert.
                                        if (!oWorkplanPosition.bInsert(oClientinfo))
                                            return false;
                                        if (!oWorkPlan.oPositions.bAdd(oWorkplanPosition, -1))
                                            return false;
                                    }
                                    else if (oWorkplanPosition.oMember.get_lProp("ResourceCatalogID", 0) != 0)
                                    {
                                        // The catalog branch follows the group branch but books
                                        // entries in the resource catalog.
                                        dorrador.BusinessTasks.Resources.ResourceCatalog oResCatalog = new dorrador.BusinessTasks.Resources.ResourceCatalog();
                                        oResCatalog.bInit(oClientinfo, oWorkplanPosition.oMember.get_lProp("ResourceCatalogID", 0));

                                        if (oResCatalog.bIsComprehensiveSurvey)
                                        {
                                            int i_CatAllocID;

                                            decimal cDuration;
                                            decimal cAvialable;

                                            int iDays = 0;
                                            // Spreads the duration the same way, e.g. Duration 10
                                            // with 6 available per day gives entries of 6 and 4 on
                                            // days 0 and 1.
                                            cDuration = rsTime.get_Item("Duration").cValue;

                                            cAvialable = oResCatalog.cGetAvaiableTimeAtDate(oClientinfo,
                                                rsTime.get_Item("StartDate").dtValue);

                                            while (cDuration >= cAvialable)
                                            {

                                                i_CatAllocID = oResCatalog.glAddAllocationEntry(oClientinfo, oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays),
                                                    oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays), sPlannungDesc, 0, 0,
                                                    dorrador.Sys.Tools.DataTypeFunctions.glCInt(cAvialable));
                                                if (!string.IsNullOrEmpty(sCatalogAlloc))
                                                    sCatalogAlloc += ",";
                                                sCatalogAlloc += i_CatAllocID.ToString();
                                                cDuration -= cAvialable;

                                                iDays += 1;
                                                cAvialable = oResCatalog.cGetAvaiableTimeAtDate(oClientinfo,
                                                       rsTime.get_Item("StartDate").dtValue.AddDays(iDays));
                                            }
                                            i_CatAllocID = oResCatalog.glAddAllocationEntry(oClientinfo, oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays),
                                                    oWorkplanPosition.oMember.get_dtProp("StartDate", new System.DateTime(0)).AddDays(iDays), sPlannungDesc, 0, 0,
                                                    dorrador.Sys.Tools.DataTypeFunctions.glCInt(cDuration));
                                            if (!string.IsNullOrEmpty(sCatalogAlloc))
                                                sCatalogAlloc += ",";
                                            sCatalogAlloc += i_CatAllocID.ToString();

                                            // As for groups, the position keeps the last catalog
                                            // entry's ID and has its PlanningID cleared.
                                            oWorkplanPosition.oMember.set_Prop("CatalogAllocationID", i_CatAllocID);
                                            oWorkplanPosition.oMember.set_Prop("PlanningID", 0);

                                        }

                                        if (!oWorkplanPosition.bInsert(oClientinfo))
                                            return false;
                                        if (!oWorkPlan.oPositions.bAdd(oWorkplanPosition, -1))
                                            return false;
                                    }
                                    else if (PPSOrderFunctions.glGetPPSProperty(oClientinfo, "CreateWorkPlanPositionsWithoutCapacity", -1) != 0)
                                    {
                                        if (!oWorkplanPosition.bInsert(oClientinfo))
                                            return false;
                                        if (!oWorkPlan.oPositions.bAdd(oWorkplanPosition, -1))
                                            return false;
                                    }


                                    // After the insert, the new position's PPSOrderWorkplanPosID
                                    // is written into every group or catalog allocation made for
                                    // this row, e.g. AllocationID IN (31,32,33).
                                    if (!string.IsNullOrEmpty(sGroupAlloc))
                                        dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientinfo, "tdResourceGroupAllocations", "PPSOrderWorkplanPosID=" + oWorkplanPosition.oMember.get_lProp("PPSOrderWorkplanPosID", 0), "AllocationID IN (" + sGroupAlloc + ")");
                                    if (!string.IsNullOrEmpty(sCatalogAlloc))
                                        dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientinfo, "tdResourceCatalogAllocations", "PPSOrderWorkplanPosID=" + oWorkplanPosition.oMember.get_lProp("PPSOrderWorkplanPosID", 0), "AllocationID IN (" + sCatalogAlloc + ")");
                                }
                                // Moves on to the next scheduling row of the same order position.
                                rsTime.MoveNext();
                            }

                            break;

                        default: break;

                    }

                    // Recurses into the child positions with the same header and journal, whatever
                    // the type of the current position.
                    if (!mbCreateWorkplanPositions(oClientinfo, oWorkPlan, oPos.oPositions, lPPSJournalID))
                        return false;

                }

                return true;

            }
            catch (System.Exception ex)
            {
                // An unexpected exception is reported with a translated prefix plus the exception
                // message, and the method returns false.
                oClientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oClientinfo, "Unerwarteter Fehler bei Erzeugen der Arbeitsplanposition:") + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Loads the resource planning by ID and deletes it. When the planning cannot be loaded,
        /// the method adds a translated message and returns false; once it has loaded, the method
        /// returns true whatever bDelete returns.
        /// </summary>
        public static bool glDeletePlan(dorrador.Sys.Data.ClientInfo oclientinfo, int lPlanID)
        {
            dorrador.BusinessTasks.Resources.Planning oPlan = new dorrador.BusinessTasks.Resources.Planning();
            if (!oPlan.bInit(oclientinfo, lPlanID))
            {
                oclientinfo.oErrors.bAdd(dorrador.Sys.Main.Dictionary.gsTranslate(oclientinfo, "Fehler beim Einlesen des Ressourcenplanes."));
                return false;
            }

            if (!oPlan.bDelete())
            {

            }

            return true;
        }

        /// <summary>
        /// Creates a resource planning for the order position with the given description, date
        /// range and current user, passing 4 as the second argument. It then marks the planning
        /// read-only and returns its ID, which the caller stores as PlanningID on every position of
        /// that order position.
        /// </summary>
        private static int mlCreatePlanning(dorrador.Sys.Data.ClientInfo oclientinfo, int lPPSOrderPosID, string sPlannungDesc, System.DateTime dtStart, System.DateTime dtEnd)
        {
            int lPlanID = dorrador.BusinessTasks.Resources.ToolFunctions.glCreatePlanning(oclientinfo, sPlannungDesc,
                4, lPPSOrderPosID, dtStart, dtEnd, oclientinfo.oClientProperties.sCurrentUser);

            dorrador.Sys.Data.QueryParams PQparams = new dorrador.Sys.Data.QueryParams();
            PQparams.AddParam("PlanningID", lPlanID);
            // The read-only flag is set by a separate update on tdResourcePlannings, keyed by the
            // newly returned planning ID.
            dorrador.Sys.Data.DataMethods2.glDBUpdatePQ(oclientinfo, "tdResourcePlannings", "IsReadOnly=-1", "PlanningID=@PlanningID", PQparams);

            return lPlanID;
        }

        #endregion
    }//End Class
}//End Namespace
