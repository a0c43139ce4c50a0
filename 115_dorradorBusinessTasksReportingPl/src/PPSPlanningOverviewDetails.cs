/*
 * Supplies the rows and bars of a Gantt-style planning table from the temporary planning table,
 * limited to the current user's entries that overlap the shown date window. Row keys are strings
 * of a type prefix and a numeric ID: the top level lists orders ("PO-n"), and expanding an order
 * lists its positions ("POP-n") and its allocation plans without a position ("ALLOC-n").
 * goGetBarIDs turns a row key into bar keys, either one synthetic "PPSOrders-n" bar spanning a
 * whole order or the EntryID values of single entries. goGetBarParams resolves each bar key into
 * text, dates, completion and colour, and gbMoveBar writes shifted dates back into the same
 * temporary table.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.PPS.PPSOrders;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Data.DataTools;

namespace dorrador.BusinessTasks.Reporting.PlanningTable
{
    /// <summary>
    /// Zeigt eine detaillierte Übersicht der Produktionsaufträge des aktuellen Benutzers
    /// </summary>
    public class PPSPlanningOverviewDetails : PlanningTable
    {
        /// <summary>
        /// Every query in this class reads this table, and the order filter in goGetRowIDs also
        /// names it literally inside its EXISTS subquery, so a rename has to change both places.
        /// </summary>
        private const string TEMPTABLE = "tsTempPPSPlanning";
        /// <summary>
        /// Keys are split on this character with index 0 as the type and index 1 as the ID; for
        /// example "PO-42" gives "PO" and "42".
        /// </summary>
        private const string DELIMITER = "-";

        #region Methods
        /// <summary>
        /// Returns a collection whose keys are row IDs and whose values are empty strings; an empty
        /// parent key yields order rows, and any other parent key yields that order's child rows.
        /// </summary>
        protected override Sys.Tools.Collection goGetRowIDs(Sys.Data.ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sParentRowID, Sys.Tools.DynamicObject oDynParams)
        {
            Recordset oRS;
            string sWhere;
            Sys.Tools.Collection oRows = new Sys.Tools.Collection();
            if (string.IsNullOrEmpty(sParentRowID))
            {
                // An entry qualifies when it belongs to the current user and overlaps the window:
                // AllocFrom must not be after the window end and AllocTo must not be before the
                // window start, so an allocation from the 6th to the 10th shows in a window from
                // the 1st to the 7th.
                sWhere = "UserInitials=" + gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                sWhere = gsClauseAnd(sWhere, "AllocFrom<=" + gsDateTime2Sql(dtEndDate));
                sWhere = gsClauseAnd(sWhere, "AllocTo>=" + gsDateTime2Sql(dtStartDate));
                // Treats a null order ID like 0, so entries without an order never produce an
                // order row.
                sWhere = gsClauseAnd(sWhere, "ISNULL(PPSOrderID,0)>0");

                //Falls Einstellung angekreuzt ist sollen nur Produktionsaufträge im Gantt erscheinen die Offen sind
                if (PPSOrderFunctions.glGetPPSProperty(oClientInfo, "ShowNoClosedPPSOrdersForPlanning") != 0)
                    sWhere = gsClauseAnd(sWhere, "EXISTS(SELECT PPSOrderID FROM tdPPSOrders WHERE IsClosed=0 AND PPSOrderID=tsTempPPSPlanning.PPSOrderID)");

                // A filter value of 0 means the filter is not set, and the same holds for the
                // resource and resource group filters below.
                if (oDynParams.get_lProp("txtPPSOrderID") != 0) sWhere = gsClauseAnd(sWhere, "PPSOrderID=" + oDynParams.get_lProp("txtPPSOrderID"));

                if (oDynParams.get_lProp("txtResourceID") != 0) sWhere = gsClauseAnd(sWhere, "ResourceID=" + oDynParams.get_lProp("txtResourceID"));

                if (oDynParams.get_lProp("txtResourceGroupID") != 0) sWhere = gsClauseAnd(sWhere, "ResourceGroupID=" + oDynParams.get_lProp("txtResourceGroupID"));

                // DISTINCT keeps an order with many entries down to a single row.
                oRS = grsGetDBRecordset(oClientInfo, "DISTINCT PPSOrderID", TEMPTABLE, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oRS.EOF)
                {
                    oRows.Add("PO" + DELIMITER + Convert.ToString(oRS["PPSOrderID"].lValue), "");
                    oRS.MoveNext();
                }
            }
            else
            {
                //Filter auf den/die angezeigten Produktionsauftäge setzen
                sWhere = "UserInitials=" + gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                sWhere = gsClauseAnd(sWhere, "AllocFrom<=" + gsDateTime2Sql(dtEndDate));
                sWhere = gsClauseAnd(sWhere, "AllocTo>=" + gsDateTime2Sql(dtStartDate));
                // The parent key "PO-17" yields order 17, and the user and window filter is
                // repeated so only visible children are listed.
                sWhere = gsClauseAnd(sWhere, "PPSOrderID=" + glCInt(Split(sParentRowID, DELIMITER)[1]));

                // Position rows are added first, so they come before the allocation rows in the
                // returned order.
                oRS = grsGetDBRecordset(oClientInfo, "DISTINCT PPSOrderPosID", TEMPTABLE, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oRS.EOF)
                {
                    oRows.Add("POP" + DELIMITER + Convert.ToString(oRS["PPSOrderPosID"].lValue), "");
                    oRS.MoveNext();
                }

                // Entries with PPSOrderPosID 0 belong to the order but to no position, so they are
                // grouped by allocation plan instead.
                oRS = grsGetDBRecordset(oClientInfo, "DISTINCT AllocationPlanID", TEMPTABLE, gsClauseAnd(sWhere, "PPSOrderPosID=0"), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oRS.EOF)
                {
                    oRows.Add("ALLOC" + DELIMITER + Convert.ToString(oRS["AllocationPlanID"].lValue), "");
                    oRS.MoveNext();
                }
            }

            return oRows;
        }

        /// <summary>
        /// Resolves a row key from goGetRowIDs into its description, tooltip and place in the
        /// hierarchy by reading the matching master table.
        /// </summary>
        protected override RowParameters goGetRowParams(Sys.Data.ClientInfo oClientInfo, string sRowID)
        {
            RowParameters oParams = new RowParameters();
            // Assigning a recordset up front gives oRS a value on every path through the switch,
            // including a prefix that no case matches.
            Recordset oRS = new Recordset();
            string sType = Split(sRowID, DELIMITER)[0];
            string sID = Split(sRowID, DELIMITER)[1];
            // ToLower makes the prefix match case-insensitive, so the upper-case prefixes from
            // goGetRowIDs reach these lower-case cases.
            switch (sType.ToLower())
            {
                case "po":
                    // The description is built as order number, " : ", component number.
                    oRS = grsGetDBRecordset(oClientInfo, "(CAST(PPSOrderNumber as nvarchar(MAX)) + ' : ' + CAST(ComponentNumber as nvarchar(MAX)))  as Description,DescriptionText", "tdPPSOrders", "PPSOrderID=" + glCInt(sID));
                    oParams.bHasSubRows = true;
                    oParams.sMainRowID = sRowID; //Wegen Löschen
                    // Any failure reading the description text is swallowed, and the row then
                    // simply has no tooltip.
                    try { oParams.sRowToolTip = oRS["DescriptionText"].sValue; } catch { }
                    break;
                case "pop":
                    oRS = grsGetDBRecordset(oClientInfo, "(CAST(wp.WorkProcessNumber as nvarchar(MAX)) + ' : ' + CAST(pop.DescriptionText as nvarchar(MAX))) as Description",
                       "tdPPSOrderPositions pop INNER JOIN tdWorkProcesses wp ON pop.ReferenceKeyID=wp.WorkProcessID", "pop.PPSOrderPosID=" + glCInt(sID));
                    // The parent order key is rebuilt in the same "PO-n" form that goGetRowIDs
                    // produces, so the position row attaches to its order row.
                    oParams.sMainRowID = "PO-" + Convert.ToString(glGetDBValue(oClientInfo, "PPSOrderID", "tdPPSOrderPositions", "PPSOrderPosID=" + glCInt(sID)));
                    oParams.sParentRowID = oParams.sMainRowID;
                    oParams.bHasSubRows = false;
                    break;
                case "alloc":
                    // The ALLOC row's ID is the AllocationPlanID from the temporary table, matched
                    // here against PlanningID.
                    oRS = grsGetDBRecordset(oClientInfo, "PlanningDesc as Description", "tdResourcePlannings", "PlanningID=" + glCInt(sID));
                    oParams.bHasSubRows = false;
                    break;
            }
            // Without a matching record the row gets neither a description nor a row ID.
            if (oRS.EOF) return oParams;
            oParams.sRowDesc = oRS["Description"].sValue;
            oParams.sRowID = sRowID;
            return oParams;
        }

        /// <summary>
        /// Returns the bar keys for one row; an unknown prefix returns null rather than an empty
        /// collection.
        /// </summary>
        protected override Sys.Tools.Collection goGetBarIDs(Sys.Data.ClientInfo oClientInfo, DateTime dtStartDate, DateTime dtEndDate, string sRowID, Sys.Tools.DynamicObject oDynParams)
        {
            Recordset oRS;
            string sWhere;
            Sys.Tools.Collection oRows = new Sys.Tools.Collection();
            string sType = Split(sRowID, DELIMITER)[0];
            string sID = Split(sRowID, DELIMITER)[1];
            // The user and window filter limits the position and allocation queries to bars the
            // table can currently show.
            sWhere = "UserInitials=" + gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
            sWhere = gsClauseAnd(sWhere, "AllocFrom<=" + gsDateTime2Sql(dtEndDate));
            sWhere = gsClauseAnd(sWhere, "AllocTo>=" + gsDateTime2Sql(dtStartDate));
            switch (sType.ToLower())
            {
                case "po":
                    sWhere = gsClauseAnd(sWhere, "PPSOrderID=" + glCInt(sID));
                    // A one-row in-memory recordset lets the shared loop below emit a single
                    // summary bar, for example "PPSOrders-17" for row "PO-17".
                    oRS = new Recordset();
                    oRS.AddField(new Sys.Data.Field(oRS, 0, "EntryID", 10, DataTypeFunctions.wfEnumDataTypes.wfDataTypeString));
                    oRS.AddNew();
                    oRS.MoveFirst();
                    oRS["EntryID"].Value = "PPSOrders-" + sID;
                    break;
                case "pop":
                    sWhere = gsClauseAnd(sWhere, "PPSOrderPosID=" + glCInt(sID));
                    // Sorting by AllocFrom returns the bars in time order.
                    oRS = grsGetDBRecordset(oClientInfo, "EntryID", TEMPTABLE, sWhere, "", "AllocFrom ASC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                case "alloc":
                    sWhere = gsClauseAnd(sWhere, "AllocationPlanID=" + glCInt(sID));
                    oRS = grsGetDBRecordset(oClientInfo, "EntryID", TEMPTABLE, sWhere, "", "AllocFrom ASC", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    break;
                default:
                    return null;
            }

            while (!oRS.EOF)
            {
                oRows.Add(oRS["EntryID"].sValue, "");
                oRS.MoveNext();
            }
            return oRows;
        }

        protected override BarParameters goGetBarParams(Sys.Data.ClientInfo oClientInfo, string sBarID)
        {
            BarParameters oParams = new BarParameters();
            Recordset oRS;
            // "PPSOrders-n" keys describe a whole order; any other key is taken as a numeric
            // EntryID of the temporary table.
            if (Split(sBarID, DELIMITER)[0].ToLower() == "ppsorders")
            {
                int lPPSOrderID = glCInt(Split(sBarID, DELIMITER)[1]);
                // The order bar runs from the earliest start to the latest end of all the order's
                // entries, with no user or window filter; entries from the 3rd to the 5th and from
                // the 4th to the 9th give a bar from the 3rd to the 9th.
                oRS = grsGetDBRecordset(oClientInfo, "MIN(AllocFrom) as AllocFrom,MAX(AllocTo) as AllocTo", TEMPTABLE, "PPSOrderID=" + lPPSOrderID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                oParams.sBarText = gsGetDBValue(oClientInfo, "DescriptionText", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID);
                oParams.sBarID = sBarID;
                oParams.sBarDesc = oParams.sBarText;
                oParams.bClipBarText = true;
                oParams.dtEndDate = oRS["AllocTo"].dtValue;
                oParams.dtStartDate = oRS["AllocFrom"].dtValue;
                // The entity name and record ID tie the bar to the order record.
                oParams.sEntity = "PPSOrders";
                oParams.sEntityRecordID = gsCStr(lPPSOrderID);
                // Closed orders are drawn in grey.
                if (gbGetDBValue(oClientInfo, "IsClosed", "tdPPSOrders", "PPSOrderID=" + lPPSOrderID))
                {
                    oParams.sColor = "#dddddd";
                    oParams.sColorCompleted = "#cccccc";
                }
            }
            else
            {
                // Loads everything this branch needs for one entry in a single query.
                oRS = grsGetDBRecordset(oClientInfo, "AllocDesc,PPSOrderWorkplanPosID,Utilization,AllocFrom,AllocTo,IsReadOnly,ResourceGroupID,ResourceID", TEMPTABLE, "EntryID=" + glCInt(sBarID), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                // Entries with a work plan position take their text from the position's time type.
                if (oRS["PPSOrderWorkplanPosID"].lValue > 0)
                {
                    oParams.sBarText = gsGetDBValue(oClientInfo, "TimeDesc", "tdComponentTimeTypes ctt INNER JOIN tdPPSOrderWorkplanPositions powp ON ctt.ComponentTimeTypeID=powp.TimeTypeID", "powp.PPSOrderWorkplanPosID=" + oRS["PPSOrderWorkplanPosID"].lValue);

                    //Sondererfassung
                    if (gbDBExists(oClientInfo, "*", "tdResourceGroups", "IsComprehensiveSurvey<>0 AND ResourceGroupID=" + oRS["ResourceGroupID"].lValue))
                        oParams.sBarDesc = oParams.sBarText + "(" + gsGetDBValueCache(oClientInfo, "ResourceGroupDesc", "tdResourceGroups", "ResourceGroupID=" + oRS["ResourceGroupID"].lValue) + ")";
                    else
                        oParams.sBarDesc = oParams.sBarText + "(" + gsGetDBValueCache(oClientInfo, "ResourceDesc", "tdResources", "ResourceID=" + oRS["ResourceID"].lValue) + ")";

                    // Removes an empty "()" left when the group or resource description is empty,
                    // so "Setup()" becomes "Setup".
                    oParams.sBarDesc = Replace(oParams.sBarDesc, "()", "", true);
                }
                else
                {
                    // Entries without a work plan position use their own allocation description
                    // for both text and description.
                    oParams.sBarDesc = oRS["AllocDesc"].sValue;
                    oParams.sBarText = oRS["AllocDesc"].sValue;
                }

                // Utilization holds a percentage, so 75 becomes a completion value of 0.75.
                oParams.cCompletingValue = gcCCur(oRS["Utilization"].lValue / 100m);
                oParams.bClipBarText = true;
                oParams.dtStartDate = oRS["AllocFrom"].dtValue;
                oParams.dtEndDate = oRS["AllocTo"].dtValue;
                oParams.sBarID = sBarID;
                // Read-only entries are drawn in the same grey as closed orders.
                if (oRS["IsReadOnly"].bValue)
                {
                    oParams.sColor = "#dddddd";
                    oParams.sColorCompleted = "#cccccc";
                }
            }
            return oParams;
        }

        /// <summary>
        /// Moves a bar so it starts at dtNewStartDate; it returns false after adding a translated
        /// error when a read-only entry blocks the move, and true otherwise.
        /// </summary>
        protected override bool gbMoveBar(Sys.Data.ClientInfo oClientInfo, BarParameters oBarParams, DateTime dtNewStartDate)
        {
            // A non-zero client value selects connected mode, in which later or earlier entries of
            // the same order move along with the dragged one.
            bool bConnected = Sys.Data.ClientValues.glGetClientValue(oClientInfo, "PPSPlanningOverViewMoveConnected") != 0;
            if (Split(oBarParams.sBarID, DELIMITER)[0].ToLower() == "ppsorders")
            {
                double dDiff;
                DateTime dtOldStartDate;

                int lPPSOrderID = glCInt(Split(oBarParams.sBarID, DELIMITER)[1]);
                // A single read-only entry anywhere in the order blocks moving the whole order.
                if (gbDBExists(oClientInfo, "*", TEMPTABLE, "PPSOrderID=" + lPPSOrderID + " AND IsReadOnly<>0"))
                {
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Arbeitsgang kann nicht verschoben werden: er ist bereits angearbeitet."));
                    return false;
                }
                // The shift is measured from the earliest start, so if that start is 08:00 and the
                // bar is dropped at 10:00, every entry moves 7200 seconds and the gaps and
                // durations between them stay the same.
                dtOldStartDate = gdtGetDBValue(oClientInfo, "MIN(AllocFrom)", TEMPTABLE, "PPSOrderID=" + lPPSOrderID);
                dDiff = (dtNewStartDate - dtOldStartDate).TotalSeconds;

                Recordset oRS = grsGetDBRecordset(oClientInfo, "AllocFrom,AllocTo,EntryID", TEMPTABLE, "PPSOrderID=" + lPPSOrderID, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!oRS.EOF)
                {
                    DateTime dtNewAllocFrom, dtNewAllocTo;
                    dtNewAllocFrom = oRS["AllocFrom"].dtValue.AddSeconds(dDiff);
                    dtNewAllocTo = oRS["AllocTo"].dtValue.AddSeconds(dDiff);
                    // Each entry is updated on its own, keyed by its EntryID.
                    DataMethods2.glDBUpdate(oClientInfo, TEMPTABLE, "AllocFrom=" + dtNewAllocFrom.gs2Sql(true) + ",AllocTo=" + dtNewAllocTo.gs2Sql(true), "EntryID=" + oRS["EntryID"].lValue);
                    oRS.MoveNext();
                }
            }
            else
            {
                Sys.Data.QueryParams oParams = new Sys.Data.QueryParams();
                oParams.AddParamString("EntryID", oBarParams.sBarID);

                // The bar key is passed as a parameter because it comes straight from the client.
                if (gbGetDBValuePQ(oClientInfo, "IsReadOnly", TEMPTABLE, "EntryID=@EntryID", oParams))
                {
                    oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Arbeitsgang kann nicht verschoben werden: er ist bereits angearbeitet."));
                    return false;
                }

                if (bConnected)
                {
                    int lPPSOrderID = glGetDBValuePQ(oClientInfo, "PPSOrderID", TEMPTABLE, "EntryID=@EntryID", oParams);
                    oParams.AddParamInt("PPSOrderID", lPPSOrderID);
                    DateTime dtOldAllocFrom = gdtGetDBValuePQ(oClientInfo, "AllocFrom", TEMPTABLE, "EntryID=@EntryID", oParams);
                    oParams.AddParamDateTime("AllocFrom", dtOldAllocFrom);
                    // The difference is new start minus old start in seconds; an old start of
                    // 08:00 and a new start of 09:30 give 5400.
                    int lDiffSeconds = glCInt((dtOldAllocFrom - dtNewStartDate).TotalSeconds) * -1;

                    // A positive shift moves the dragged entry and every entry of the order
                    // starting at or after it; zero or negative shifts move it and every entry
                    // starting at or before it.
                    if (lDiffSeconds > 0) //Produktionsauftrag nach rechts verschieben
                        DataMethods2.glDBUpdatePQ(oClientInfo, TEMPTABLE, "AllocFrom=DATEADD(ss," + lDiffSeconds + ",AllocFrom),AllocTo=DATEADD(ss," + lDiffSeconds + ",AllocTo)", "PPSOrderID=@PPSOrderID AND AllocFrom>=@AllocFrom", oParams);
                    else //Produktionsauftrag nach links verschieben
                        DataMethods2.glDBUpdatePQ(oClientInfo, TEMPTABLE, "AllocFrom=DATEADD(ss," + lDiffSeconds + ",AllocFrom),AllocTo=DATEADD(ss," + lDiffSeconds + ",AllocTo)", "PPSOrderID=@PPSOrderID AND AllocFrom<=@AllocFrom", oParams);
                }
                else
                {

                    if (gbGetDBValuePQ(oClientInfo, "IsReadOnly", TEMPTABLE, "EntryID=@EntryID", oParams))
                    {
                        oClientInfo.oErrors.bAdd(Sys.Main.Dictionary.gsTranslate(oClientInfo, "Der Arbeitsgang kann nicht verschoben werden: einer der abhängigen Vorgänge ist bereits angearbeitet."));
                        return false;
                    }
                    // AllocAmount is used as a duration in seconds, so 3600 puts the new end one
                    // hour after the new start.
                    decimal cDuration = gcGetDBValuePQ(oClientInfo, "AllocAmount", TEMPTABLE, "EntryID=@EntryID", oParams);

                    // Without connected mode only this entry moves, and its end is recomputed from
                    // the new start and its duration.
                    DataMethods2.glDBUpdatePQ(oClientInfo, TEMPTABLE, "AllocFrom=" + gsDateTime2Sql(dtNewStartDate) + ",AllocTo=" + gsDateTime2Sql(dtNewStartDate.AddSeconds((double)cDuration)), "EntryID=@EntryID", oParams);
                }
            }
            return true;
        }
        #endregion
    }
}
