/*
 * Two batch processes on IServerProcess. The first writes one row of tdStatResourceWorkloads per
 * resource and calendar day, holding available, planned and used amounts. The second rewrites the
 * current user's rows in tsTempPPSPlanning from booked or pre-confirmed times. In each,
 * bGetItemList builds a semicolon-separated list of item IDs and bProcessItem handles one such ID.
 * The other hooks just return true, except bOpenServerProcess of the second class, which first
 * copies AllocFrom, AllocTo and AllocAmount into the Temp columns of that user's rows.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.PPS.PPSOrders;

namespace dorrador.BusinessTasks.PPS.PPSOrderTools
{
    /// <summary>
    /// Computes daily workload statistics, with one item per pair of resource and day.
    /// </summary>
    class ServerProcessCreateResourceWorkloadStats : IServerProcess
    {
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        /// <summary>
        /// Reads resource, group and catalog IDs and a date range from the sParams XML. It emits
        /// "ResourceID§§date" for every matching resource on every day from dtDateFrom to dtDateTo
        /// inclusive, grouped by day. Example: two resources and a range from the 1st to the 3rd
        /// give six items. If dtDateTo is before dtDateFrom, the list is empty.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            int lResourceID;
            int lResourceGroupID;
            int lResourceCatalogID;
            DateTime dtDateFrom;
            DateTime dtDateTo;
            // Puts the separator before every item except the first.
            bool bFirst = true;
            FastString oSB = new FastString();
            int lDays = 0;
            FastRecordset frsResources;
            string sClause = "";

            lResourceID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtResourceID", ""));
            lResourceGroupID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtResourceGroupID", ""));
            lResourceCatalogID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "//txtResourceCatalogID", ""));
            dtDateFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "//txtDateFrom", "")).Date;
            dtDateTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "//txtDateTo", "")).Date;

            // Each filter is added only when its ID is positive, so a missing or zero value leaves
            // that condition out. The IDs go into the clause as parsed integers.
            if (lResourceID > 0) { sClause = sClause.gsClauseAnd("ResourceID=" + lResourceID.ToString()); }
            if (lResourceGroupID > 0) { sClause = sClause.gsClauseAnd("ResourceGroupID=" + lResourceGroupID.ToString()); }
            if (lResourceCatalogID > 0) { sClause = sClause.gsClauseAnd("EXISTS(SELECT * FROM tdResourceCatalogResources rcr WHERE rcr.ResourceID=tdResources.ResourceID AND rcr.ResourceCatalogID=" + lResourceCatalogID.ToString() + ")"); }
            frsResources = DataMethods.gfrsGetFastRecordset(oClientInfo, "ResourceID", "tdResources", sClause, "", "ResourceID", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // lDays is the offset from dtDateFrom, so the loop ends once the next day passes
            // dtDateTo.
            while (dtDateFrom.AddDays(lDays) <= dtDateTo)
            {
                // The inner loop leaves the resource recordset at EOF, so it has to be rewound for
                // each day.
                frsResources.MoveFirst();
                while (!frsResources.EOF)
                {
                    if (bFirst) { bFirst = false; }
                    else { oSB.bAppend(";"); }

                    // bProcessItem splits on "§§", so the resource ID must come before the date.
                    oSB.bAppend(frsResources[0].lValue.ToString() + "§§" + DataTypeFunctions.gsCStr(dtDateFrom.AddDays(lDays)));
                    frsResources.MoveNext();
                }
                lDays++;
            }

            sItemList = oSB.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            return true;
        }

        /// <summary>
        /// Computes the statistics for one resource and day. It then inserts a new
        /// tdStatResourceWorkloads row or updates the existing one. It returns false only when the
        /// resource cannot be loaded.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            int lResourceID;
            DateTime dtDate;
            bool bOverride = false;
            DynamicObject oObject = new DynamicObject();
            Recordset rs;
            QueryParams oQueryParams = new QueryParams();
            decimal cAmount;
            PPSResource oPPSResource;
            FastRecordset frsAlloc;
            string sExpression;

            lResourceID = DataTypeFunctions.glCInt(StringFunctions.Split(sItemID, "§§")[0]);
            dtDate = DataTypeFunctions.gdtCDate(StringFunctions.Split(sItemID, "§§")[1]);

            // The override flag is a per-client value and defaults to 0, meaning off.
            bOverride = DataTypeFunctions.gbCBool(ClientValues.glGetClientValue(oClientInfo, "StatCreateResourceWorkload_Override", 0));

            oQueryParams.AddParam("ResourceID", lResourceID);
            oQueryParams.AddParam("Date", dtDate);
            // StartDate and EndDate bound the day as [date, date+1) for the overlap queries below.
            // Every later query reuses this one parameter set, so the parameter names in their
            // clauses must match these.
            oQueryParams.AddParam("StartDate", dtDate);
            oQueryParams.AddParam("EndDate", dtDate.AddDays(1));
            rs = oClientInfo.grsGetDBRecordsetPQ("*", "tdStatResourceWorkloads", "ResourceID=@ResourceID AND Date=@Date", oQueryParams, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // An existing row for a day before today is kept as it is unless override is set.
            // Today and future days are always recalculated.
            if (!bOverride && !rs.EOF && dtDate < DateTime.Now.Date)
            {
                return true;
            }

            // Starting from the existing row lets the update expression below compare new values
            // against rs and write only changed columns.
            if (!rs.EOF) { DynamicObjectTools.gbInit(oObject, rs); }
            else { oObject.set_Prop("ResourceID", lResourceID); oObject.set_Prop("Date", dtDate); }

            oObject.set_Prop("ResourceGroupID", oClientInfo.glGetDBValuePQ("ResourceGroupID", "tdResources", "ResourceID=@ResourceID", oQueryParams));

            oPPSResource = new PPSResource();
            // On failure a translated error is added and nothing is written.
            if (!oPPSResource.bLoad(oClientInfo, lResourceID))
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ressource konnte nicht geladen werden."));
                return false;
            }

            // Capacity for the whole day, up to 23:59:59.
            cAmount = oPPSResource.gcGetAvailableAmount(oClientInfo, dtDate, dtDate.AddDays(1).AddSeconds(-1));
            oObject.set_Prop("AvailableAmount", cAmount);

            // Columns are start, end and amount, in the order mcCalculateAmount reads them. Here
            // the amount is the position's Duration.
            frsAlloc = oClientInfo.gfrsGetFastRecordsetPQ("StartDate,EndDate,Duration", "tdPPSOrderWorkPlanPositions", "ResourceID=@ResourceID AND StartDate<@EndDate AND EndDate>@StartDate", oQueryParams, "", "StartDate");
            cAmount = this.mcCalculateAmount(oClientInfo, dtDate, oPPSResource, frsAlloc);
            oObject.set_Prop("PPSPlannedAmount", cAmount);

            // Adds resource allocations that belong to no work plan position, matched by
            // PlanningID and PlanningPosID. Allocations created by PPS planning are therefore not
            // counted twice in PlannedAmount.
            frsAlloc = oClientInfo.gfrsGetFastRecordsetPQ("AllocFrom,AllocTo,AllocAmount", "tdResourceAllocation ra", "ResourceID=@ResourceID AND AllocTo>@StartDate AND AllocFrom<@EndDate AND NOT EXISTS(SELECT * FROM tdPPSOrderWorkplanPositions p WHERE p.ResourceID=ra.ResourceID AND p.PlanningID=ra.AllocationPlanID AND p.PlanningPosID=ra.PlanningAllocationID)", oQueryParams);
            cAmount += this.mcCalculateAmount(oClientInfo, dtDate, oPPSResource, frsAlloc);
            oObject.set_Prop("PlannedAmount", cAmount);

            // Booked journal time is split over the work plan positions of the same
            // PPSOrderPosTimeID in proportion to their durations. Example: 600 booked with
            // positions lasting 100 and 200 gives 200 and 400.
            sExpression = "jt.BaseTimeValue * p.Duration / (SELECT SUM(Duration) FROM tdPPSOrderWorkplanPositions pwp WHERE pwp.PPSOrderPosTimeID=p.PPSOrderPosTimeID)";
            frsAlloc = oClientInfo.gfrsGetFastRecordsetPQ("p.StartDate,p.EndDate," + sExpression, "tdPPSJournalTimes jt INNER JOIN tdPPSOrderWorkplanPositions p ON jt.PPSOrderPosTimeID=p.PPSOrderPosTimeID", "jt.ResourceID=@ResourceID AND p.StartDate<@EndDate AND p.EndDate>@StartDate", oQueryParams);
            cAmount = this.mcCalculateAmount(oClientInfo, dtDate, oPPSResource, frsAlloc);
            oObject.set_Prop("PPSUsedAmount", cAmount);

            // UsedAmount is PPSUsedAmount plus the same non-PPS allocations that were added to
            // PlannedAmount.
            frsAlloc = oClientInfo.gfrsGetFastRecordsetPQ("AllocFrom,AllocTo,AllocAmount", "tdResourceAllocation ra", "ResourceID=@ResourceID AND AllocTo>@StartDate AND AllocFrom<@EndDate AND NOT EXISTS(SELECT * FROM tdPPSOrderWorkplanPositions p WHERE p.ResourceID=ra.ResourceID AND p.PlanningID=ra.AllocationPlanID AND p.PlanningPosID=ra.PlanningAllocationID)", oQueryParams);
            cAmount += this.mcCalculateAmount(oClientInfo, dtDate, oPPSResource, frsAlloc);
            oObject.set_Prop("UsedAmount", cAmount);

            // A new row is inserted in full. For an existing row, an empty update expression means
            // nothing changed and no write is made.
            if (rs.EOF)
            {
                string sSqlInsert = DynamicObjectTools.gsBuildInsertExpression(oClientInfo, oObject, "tdStatResourceWorkloads");
                DataMethods2.glDBExecute(oClientInfo, sSqlInsert);
            }
            else
            {
                string sSqlUpdate = "";

                DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oObject, rs, "", ref sSqlUpdate);
                if (!String.IsNullOrEmpty(sSqlUpdate))
                {
                    DataMethods2.glDBUpdatePQ(oClientInfo, "tdStatResourceWorkloads", sSqlUpdate, "ResourceID=@ResourceID AND Date=@Date", oQueryParams);
                }
            }

            return true;
        }

        /// <summary>
        /// Sums the records in frs for dtDate. A record that starts and ends on the same calendar
        /// date adds its third column as is. A record spanning several days instead adds the
        /// resource's availability over the part of dtDate it covers. Example: a record from the
        /// 1st 14:00 to the 3rd 10:00 counts 14:00–23:59:59 on the 1st, the whole day on the 2nd
        /// and 00:00–10:00 on the 3rd. It reads frs from its current position up to EOF.
        /// </summary>
        private decimal mcCalculateAmount(ClientInfo oClientInfo, DateTime dtDate, PPSResource oPPSResource, FastRecordset frs)
        {
            DateTime dtFrom;
            DateTime dtTo;
            decimal cAmount = 0;

            while (!frs.EOF)
            {
                if (frs[0].dtValue.Date == frs[1].dtValue.Date)
                {
                    cAmount += frs[2].cValue;
                }
                else
                {
                    // Defaults to the whole day, which is the case of a middle day of the span.
                    dtFrom = dtDate.Date;
                    dtTo = dtDate.Date.AddDays(1).AddSeconds(-1);
                    // First day of the span: capacity is counted from the record's start time.
                    if (dtDate.Date == frs[0].dtValue.Date && dtDate.Date < frs[1].dtValue.Date) { dtFrom = frs[0].dtValue; }
                    else
                    {
                        if (dtDate.Date > frs[0].dtValue.Date && dtDate.Date < frs[1].dtValue.Date) { }
                        else
                        {
                            // Last day of the span: capacity is counted up to the record's end
                            // time.
                            if (dtDate.Date > frs[0].dtValue.Date && dtDate.Date == frs[1].dtValue.Date) { dtTo = frs[1].dtValue; }
                        }
                    }

                    cAmount += oPPSResource.gcGetAvailableAmount(oClientInfo, dtFrom, dtTo, true);
                }

                frs.MoveNext();
            }

            return cAmount;
        }
    }

    /// <summary>
    /// Refreshes the current user's temporary planning rows from booked and pre-confirmed times.
    /// </summary>
    public class ServerProcessRefreshConfirmedTimes : IServerProcess
    {
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oProcessParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            return true;
        }

        /// <summary>
        /// Items are the EntryIDs of the current user's temporary planning rows, ordered by
        /// AllocFrom ascending.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastRecordset frsItems;
            FastString oSB = new FastString();
            bool bFirst = true;
            QueryParams oParams = new QueryParams();

            oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            frsItems = oClientInfo.gfrsGetFastRecordsetPQ("EntryID", "tsTempPPSPlanning", "UserInitials=@UserInitials", oParams, "", "AllocFrom ASC");

            while (!frsItems.EOF)
            {
                if (bFirst) { bFirst = false; }
                else { oSB.bAppend(";"); }

                oSB.bAppend(frsItems[0].lValue);
                frsItems.MoveNext();
            }

            sItemList = oSB.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oProcessParams)
        {
            return true;
        }

        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            QueryParams oParams = new QueryParams();

            oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
            // Saves the current allocation into the Temp columns before any row is changed.
            DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", "TempAllocFrom=AllocFrom,TempAllocTo=AllocTo,TempAllocAmount=AllocAmount", "UserInitials=@UserInitials", oParams);
            return true;
        }

        /// <summary>
        /// Loads the planning entry and returns false if it is gone. A finished booking sets the
        /// allocation to the booked time on the pre-confirmed resource. A started booking only
        /// switches the resource and marks the row as started. With neither, nothing changes and
        /// true is returned.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oProcessParams, string sItemID)
        {
            FastRecordset frs;
            int lEntryID;
            int lPPSOrderPosID;
            int lPPSOrderID;
            int lPPSOrderPosTimeID;
            DateTime dtAllocFrom;
            decimal cTimeValue;
            int lResourceID;

            frs = oClientInfo.gfrsGetFastRecordsetPQ("EntryID,PPSOrderPosID,PPSOrderID,PPSOrderPosTimeID,AllocFrom", "tsTempPPSPlanning", "EntryID=@EntryID", new QueryParams("EntryID", DataTypeFunctions.glCInt(sItemID)));
            if (frs.EOF) return false;

            lEntryID = frs[0].lValue;
            lPPSOrderPosID = frs[1].lValue;
            lPPSOrderID = frs[2].lValue;
            lPPSOrderPosTimeID = frs[3].lValue;
            dtAllocFrom = frs[4].dtValue;

            // A booking counts as finished when the position's State3 equals a positive State4, or
            // when the order is closed.
            if (oClientInfo.gbDBExistsPQ("*", "tdPPSOrderPosStates", "State3=State4 AND State4>0 AND PPSOrderPosID=@PPSOrderPosID", new QueryParams("PPSOrderPosID", lPPSOrderPosID)) ||
                oClientInfo.gbDBExistsPQ("*", "tdPPSOrders", "IsClosed<>0 AND PPSOrderID=@PPSOrderID", new QueryParams("PPSOrderID", lPPSOrderID)))
            {
                // Buchung abgeschlossen => dauerhaftes Update
                QueryParams oParams = new QueryParams();

                oParams.AddParamInt("EntryID", lEntryID);
                oParams.AddParamInt("PPSOrderPosID", lPPSOrderPosID);
                oParams.AddParamInt("PPSOrderID", lPPSOrderID);
                oParams.AddParamInt("PPSOrderPosTimeID", lPPSOrderPosTimeID);
                
                cTimeValue = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(BaseTimeValue)", "tdPPSJournalTimes", "PPSOrderPosTimeID=@PPSOrderPosTimeID", oParams);

                int lResourceIDFromPreconfirmTime = oClientInfo.glGetDBValuePQ(
                    "ResourceID", 
                    "tdPPSPreConfirmTimes", 
                    "PPSOrderPosTimeID=@PPSOrderPosTimeID", 
                    oParams
                );

                // The booked time is treated as seconds. Example: 5400 puts AllocTo 90 minutes
                // after AllocFrom, and AllocAmount becomes 5400.
                DateTime dtAllocTo = dtAllocFrom.AddSeconds(
                    DataTypeFunctions.glCInt(cTimeValue)
                );

                // Force created reservation to be the same resource used in the confirm time
                // To prevent resource swap if there wasn't enough capacity on the other resource
                lResourceID = lResourceIDFromPreconfirmTime;

                // The WHERE matches on PPSOrderPosTimeID, so every tsTempPPSPlanning row of this
                // time record is updated, not only this entry.
                DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning", 
                    "ResourceID=" + lResourceID + ",IsStarted=-1,AllocTo=" + dtAllocTo.gs2Sql(true) + ",AllocAmount=" + DataTypeFunctions.glCInt(cTimeValue).ToString(), 
                    "PPSOrderPosTimeID=@PPSOrderPosTimeID", 
                    oParams
                );
            }
            else if (oClientInfo.gbDBExistsPQ("*", "tdPPSPreConfirmTimes", "PPSOrderPosTimeID=@PPSOrderPosTimeID", new QueryParams("PPSOrderPosTimeID", lPPSOrderPosTimeID)))
            {
                QueryParams oParams = new QueryParams();

                oParams.AddParam("PPSOrderPosTimeID", lPPSOrderPosTimeID);
                int lResourceIDFromPreconfirmTime = oClientInfo.glGetDBValuePQ(
                    "ResourceID", 
                    "tdPPSPreConfirmTimes", 
                    "PPSOrderPosTimeID=@PPSOrderPosTimeID", 
                    oParams
                );

                // The resource is added to the same parameter set, so the update can bind both
                // values.
                oParams.AddParam("ResourceID", lResourceIDFromPreconfirmTime);
                // Buchung gestartet => temporäres Update
                DataMethods2.glDBUpdatePQ(oClientInfo, "tsTempPPSPlanning",
                    "ResourceID=@ResourceID,IsStarted=-1", 
                    "PPSOrderPosTimeID=@PPSOrderPosTimeID", 
                    oParams
                );
            }

            return true;
        }
    }
}
