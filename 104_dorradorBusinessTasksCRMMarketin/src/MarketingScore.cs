/*
 * Records a marketing score entry for an address and contact and keeps the running MarketingScore
 * total on tdAddresses. It raises a follow-up task when that total first reaches a configured
 * limit. The steps run in this order: insert the score row, read the old total, store old plus
 * new, then compare both with the MarketingScore_TaskCreateValue general property. The task owner,
 * text and follow-up period also come from general properties.
 */
namespace dorrador.BusinessTasks.CRM.Marketing
{
    using dorrador.BusinessTasks.Base.General;
    using dorrador.Sys.Data;
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    using dorrador.Sys.Main;
    using dorrador.Sys.Tools;
    using System;

    public class MarketingScore
    {
        /// <summary>
        /// Shorthand that always adds a new entry, even when a matching one already exists.
        /// </summary>
        public static int glAddScoreValue(ClientInfo oClientInfo, int lAddressID, int lContactID, int lScoreTypeID, int lReferenceID, decimal cScoreValue) => 
            glAddScoreValue(oClientInfo, lAddressID, lContactID, lScoreTypeID, lReferenceID, cScoreValue, false);

        public static int glAddScoreValue(ClientInfo oClientInfo, int lAddressID, int lContactID, int lScoreTypeID, int lReferenceID, decimal cScoreValue, bool bOnlySingle)
        {
            // A zero value writes nothing and returns 0; negative values are stored and lower the
            // total.
            if (cScoreValue == 0m)
            {
                return 0;
            }
            QueryParams objParams = new QueryParams();
            objParams.AddParam("AddressID", lAddressID);
            objParams.AddParam("ContactID", lContactID);
            objParams.AddParam("TypeID", lScoreTypeID);
            objParams.AddParam("ReferenceID", lReferenceID);
            objParams.AddParam("ScoreValue", cScoreValue);
            // With bOnlySingle, an existing entry for the same address, contact, type and
            // reference blocks the insert and the call returns 0, so repeated calls count only
            // once.
            if (bOnlySingle)
            {
                string sClause = "AddressID=@AddressID AND ContactID=@ContactID AND TypeID=@TypeID AND ReferenceID=@ReferenceID";
                if (DataMethods.gbDBExistsPQ(oClientInfo, "EntryID", "tdAddressMarketingScores", sClause, objParams, PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    return 0;
                }
            }
            int lEntryID = RecordID.glGetNextRecordID(oClientInfo, "tdAddressMarketingScores");
            objParams.AddParam("EntryID", lEntryID);
            objParams.AddParamDateTime("EntryDate", DateTime.Now);
            string sSQL = "INSERT INTO tdAddressMarketingScores(EntryID,AddressID,ContactID,TypeID,ReferenceID,ScoreValue,EntryDate) VALUES(@EntryID,@AddressID,@ContactID,@TypeID,@ReferenceID,@ScoreValue,@EntryDate)";
            DataMethods2.glDBExecutePQ(oClientInfo, sSQL, objParams);
            // The total is read from tdAddresses, so it does not yet include this value even
            // though the score row is already inserted; 0 is used when no value is found.
            decimal cOriginalAddressScore = DataMethods.gcGetDBValuePQ(oClientInfo, "MarketingScore", "tdAddresses", "AddressID=@AddressID", objParams, 0m, PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Mit dem neuen Score-Wert prüfen, ob das Score-Limit überschritten wird
            decimal cAddressScore = cOriginalAddressScore + cScoreValue;
            objParams.AddParam("AddressScore", cAddressScore);
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdAddresses", "MarketingScore=@AddressScore", "AddressID=@AddressID", objParams);
            decimal cTaskCreateMarketingScore = DataTypeFunctions.gcCCur(GeneralProperties.gsGetGeneralProperty(oClientInfo, "MarketingScore_TaskCreateValue", null, 0, 0));
            // A task is created only when this value moves the total from below the limit to the
            // limit or above it, e.g. limit 100, old 90, new 100 or 110. Staying at or above does not
            // trigger again.
            if (cTaskCreateMarketingScore > 0m && cOriginalAddressScore < cTaskCreateMarketingScore && cAddressScore >= cTaskCreateMarketingScore)
            {
                // Folgeaufgabe an entsprechende User(Gruppe) anlegen
                string sTaskUserInitials = GeneralProperties.gsGetGeneralProperty(oClientInfo, "MarketingScore_TaskUserInitials", null, 0, 0);
                int lTaskTeamID = GeneralProperties.glGetGeneralProperty(oClientInfo, "MarketingScore_TaskTeamID", null, 0, 0);
                // A task is created only if a team or user initials are configured; a negative
                // team ID passes this test but is not assigned below.
                if (lTaskTeamID != 0 || sTaskUserInitials.bIsNotNullOrEmpty())
                {
                    Task objNewTask = new Task();
                    objNewTask.gbNew(oClientInfo);
                    var sTaskDesc = GeneralProperties.gsGetGeneralProperty(oClientInfo, "MarketingScore_TaskDesc", null, 0, 0);
                    // Without a configured text the German default is used; it goes through
                    // translation, and $1 becomes the address description.
                    if (sTaskDesc.bIsNullOrEmpty())
                        sTaskDesc = "Neues Score-Lead $1";
                    sTaskDesc = Dictionary.gsTranslate(oClientInfo, sTaskDesc);
                    sTaskDesc = StringFunctions.Replace(sTaskDesc, "$1", Entities.gsGetEntityDesc(oClientInfo, "Addresses", lAddressID), true);
                    objNewTask.oMember.set_Prop("TaskDesc", sTaskDesc);
                    if (!string.IsNullOrWhiteSpace(sTaskUserInitials))
                        objNewTask.oMember.set_Prop("UserName", sTaskUserInitials);
                    if (lTaskTeamID > 0)
                        objNewTask.oMember.set_Prop("TaskTeam", lTaskTeamID);
                    DateTime dDatTaskDate = DateTime.Today;
                    // A positive follow-up period moves the task, due and reminder dates forward,
                    // e.g. 3 gives today plus three days; otherwise all three dates are today.
                    int lFollowUpDays = GeneralProperties.glGetGeneralProperty(oClientInfo, "MarketingScore_TaskFollowUpPeriod", null, 0, 0);
                    if (lFollowUpDays > 0)
                        dDatTaskDate = dDatTaskDate.AddDays(lFollowUpDays);
                    objNewTask.oMember.set_Prop("TaskDate", dDatTaskDate);
                    objNewTask.oMember.set_Prop("TaskDueDate", dDatTaskDate);
                    objNewTask.oMember.set_Prop("ReminderDate", dDatTaskDate);
                    objNewTask.oMember.set_Prop("Remind", 1);
                    // Links the task to the address record in the form Addresses;ID.
                    objNewTask.oMember.set_Prop("TaskCommand", $"Addresses;{lAddressID}");
                    objNewTask.oMember.set_Prop("PercentComplete", 0);
                    objNewTask.oMember.set_Prop("TaskState", 0);
                    int lTaskID = objNewTask.glSave(oClientInfo, false, false);
                }
            }
            // Returns the new EntryID whether or not a task was created.
            return lEntryID;
        }
    }
}
