/*
 * Creates and fills marketing target groups from lists of address IDs, shifts campaign start and
 * end dates, and copies a campaign together with a new target group. gbCreateTargetGroup inserts a
 * tdMarketingTargetGroups row and hands the IDs to gbApplyTargetGroup, which links each address in
 * tdMarketingTargetGroupFilter. glCopyCampaign gathers the addresses stored in
 * tdCampaignAddressesResults, builds a group from them, and then copies the old group's dynamic
 * settings and the campaign row. The public field lNewTargetGroupID is instance state written by
 * every create call.
 */
using dorrador.Sys.Data;
using System;
using static dorrador.Sys.Data.DataTools;
using System.Collections.Generic;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.BooleanFunctions;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class CampaignManager
    {
        /// <summary>
        /// Set before the insert, so after a failed create it can still hold the ID that was
        /// attempted.
        /// </summary>
        public int lNewTargetGroupID = 0;

        /// <summary>
        /// Passes 0, so a fresh ID is drawn from tdMarketingTargetGroups.
        /// </summary>
        public bool gbCreateTargetGroup(ClientInfo oClientInfo, string[] sAddressIDs, string sTargetGroupDesc)
        {
            int iTempID = 0;
            return gbCreateTargetGroup(oClientInfo, sAddressIDs, sTargetGroupDesc, ref iTempID);
        }
        /// <summary>
        /// On missing input or any exception, returns false and adds a message to
        /// oClientInfo.oErrors. lTargetGroupID is written back only after the insert and all
        /// address links have run.
        /// </summary>
        public bool gbCreateTargetGroup(ClientInfo oClientInfo, string[] sAddressIDs, string sTargetGroupDesc, ref int lTargetGroupID)
        {
            bool retval = false;
            string sSQLCommand = "";

            // An empty description or an empty address array stops here, before any ID is drawn.
            if (bIsNullOrEmpty(sTargetGroupDesc) || sAddressIDs.Length == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es wurde keine Bezeichnung übergeben oder keine Adresse gefunden"));
                return retval;
            }

            try
            {
                // A positive caller-supplied ID is used as is; otherwise the next record ID is
                // taken.
                if (lTargetGroupID > 0)
                {
                    lNewTargetGroupID = lTargetGroupID;
                }
                else
                {
                    lNewTargetGroupID = RecordID.glGetNextRecordID(oClientInfo, "tdMarketingTargetGroups");
                }

                QueryParams qp = new QueryParams();
                qp.AddParamInt("TargetGroupID", lNewTargetGroupID);
                qp.AddParamString("TargetGroupDesc", sTargetGroupDesc);
                qp.AddParamDateTime("CreationDate", DateTime.Now);
                qp.AddParamString("TargetGroupFilter", $"<CombinedFilter><Addresses><Selection>{-11}</Selection></Addresses></CombinedFilter>");

                sSQLCommand = "INSERT INTO tdMarketingTargetGroups (TargetGroupID,TargetGroupDesc,CreationDate,TargetGroupFilter) "
                            + "VALUES (@TargetGroupID,@TargetGroupDesc,@CreationDate,@TargetGroupFilter) ";
                DataMethods2.glDBExecutePQ(oClientInfo, sSQLCommand, qp);

                gbApplyTargetGroup(oClientInfo, sAddressIDs, lNewTargetGroupID);

                lTargetGroupID = lNewTargetGroupID;
                retval = true;
            }
            catch (Exception exc)
            {
                oClientInfo.oErrors.bAdd(exc.Message);
                return false;
            }

            return retval;
        }

        /// <summary>
        /// Parses each ID with int.TryParse, and text that does not parse becomes 0. The IF NOT
        /// EXISTS guard means repeated IDs or reruns add no duplicate rows.
        /// </summary>
        public bool gbApplyTargetGroup(ClientInfo oClientInfo, string[] asAddressIDs, int lTargetGroupID)
        {
            foreach (string sAddressID in asAddressIDs)
            {
                int lAddressID;
                int.TryParse(sAddressID, out lAddressID);

                string sCommand;

                QueryParams qp = new QueryParams();
                qp.AddParamInt("TargetGroupID", lTargetGroupID);
                qp.AddParamInt("AddressID", lAddressID);

                sCommand = "IF NOT EXISTS(SELECT * FROM tdMarketingTargetGroupFilter WHERE (TargetGroupID = @TargetGroupID AND AddressID = @AddressID)) ";
                sCommand += "BEGIN ";
                sCommand += "INSERT INTO tdMarketingTargetGroupFilter (TargetGroupID,AddressID,AdditionalAddress) VALUES (@TargetGroupID,@AddressID,-1) ";
                sCommand += "END";
                DataMethods2.glDBExecutePQ(oClientInfo, sCommand, qp);
            }

            return true;
        } 

        public bool gbStartCampaign(ClientInfo oClientInfo, int lCampaignID)
        {
            return gbStartCampaign(oClientInfo, lCampaignID, DateTime.Now);
        }
        /// <summary>
        /// Clears DateEnd unless it lies after the current time, which reopens an ended campaign.
        /// For example, a DateEnd of yesterday becomes null, while one next month is kept. Open
        /// promotions (Done=0) take the start date as their DueDate.
        /// </summary>
        public bool gbStartCampaign(ClientInfo oClientInfo, int lCampaignID, DateTime dtStartDate)
        {
            QueryParams qp = new QueryParams();
            qp.AddParamInt("CampaignID", lCampaignID);
            qp.AddParamDateTime("DateStart", dtStartDate);
            qp.AddParamDateTime("CurrentDate", DateTime.Now);
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdCampaigns", "DateStart=@DateStart,DateEnd=IIF(DateEnd>@CurrentDate,DateEnd,null)", "CampaignID=@CampaignID", qp);
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdPromotions", "DueDate=@DateStart", "CampaignID=@CampaignID AND Done=0", qp);
            return true;
        }

        /// <summary>
        /// Pulls DateStart back to now only when it lies in the future, and keeps DateEnd only when
        /// it is later than now. For example, a start next week becomes now, while a start last
        /// month stays. Promotions are not touched.
        /// </summary>
        public bool gbRestartCampaign(ClientInfo oClientInfo, int lCampaignID)
        {
            QueryParams qp = new QueryParams();
            qp.AddParamInt("CampaignID", lCampaignID);
            qp.AddParamDateTime("DateStart", DateTime.Now);
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdCampaigns", "DateStart=IIF(DateStart<=@DateStart,DateStart,@DateStart),DateEnd=IIF(DateEnd> @DateStart,DateEnd,null)", "CampaignID=@CampaignID", qp);
            return true;
        }

        /// <summary>
        /// Stamps DateEnd with the current time and leaves DateStart and promotions as they are.
        /// </summary>
        public bool gbEndCampaign(ClientInfo oClientInfo, int lCampaignID)
        {
            QueryParams qp = new QueryParams();
            qp.AddParamInt("CampaignID", lCampaignID);
            qp.AddParamDateTime("DateEnd", DateTime.Now);
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdCampaigns", "DateEnd=@DateEnd", "CampaignID=@CampaignID", qp);
            return true;
        }

        /// <summary>
        /// Returns the new campaign ID, or 0 with an error added when no target group could be
        /// created. The campaign ID is drawn before any check, so a failed copy still uses one up.
        /// </summary>
        public int glCopyCampaign(ClientInfo oClientInfo, int lCampaignID, DateTime dtStartDate, DateTime dtEndDate, string sCampaignName, string sTargetGroupDesc, string sAddressResultName)
        {
            string sCommand = "";
            int lTargetGroupID;
            int lNewCampaignID = RecordID.glGetNextRecordID(oClientInfo, "tdCampaigns");
            string sWhere = "";
            string sTables = "";
            string sTableAddress = "";
            string sCommonTable = "";

            lTargetGroupID = DataMethods.glGetDBValue(oClientInfo, "TargetGroup", "tdCampaigns", "CampaignID=" + lCampaignID, 0, wfEnumDataSources.wfDataSourceData);
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);

            if (bIsNotNullOrEmpty(sWhere))
            {
                // Takes only address rows stored for this campaign under the given result name,
                // further limited by the source group's base clause when there is one.
                sTableAddress = "ca.CampaignID=" + lCampaignID + " AND ca.AddressResultName= " + sAddressResultName.gs2Sql() + " AND " + sWhere;
            }
            else
            {
                sTableAddress = "ca.CampaignID=" + lCampaignID + " AND ca.AddressResultName= " + sAddressResultName.gs2Sql();
            }

            if (bIsNotNullOrEmpty(sTables))
            {
                sCommonTable = "tdCampaignAddressesResults as ca INNER JOIN tdAddresses ON ca.AddressID=tdAddresses.AddressID " + sTables;
            }
            else
            {
                sCommonTable = "tdCampaignAddressesResults as ca INNER JOIN tdAddresses ON ca.AddressID=tdAddresses.AddressID ";

            }

            Recordset rsMarketingAddresses = DataMethods.grsGetDBRecordset(oClientInfo, "ca.AddressID", sCommonTable, sTableAddress, "", "", wfEnumDataSources.wfDataSourceData);

            // If no address rows are found, the array stays empty. gbCreateTargetGroup then
            // rejects it and the copy ends with 0.
            string[] sAddIDs = new string[rsMarketingAddresses.RecordCount];

            while (!rsMarketingAddresses.EOF)
            {
                sAddIDs[rsMarketingAddresses.AbsolutePosition] = rsMarketingAddresses.get_Item("AddressID").sValue;
                rsMarketingAddresses.MoveNext();
            }

            // lNewTargetGroupID is reset to 0, so a new ID is drawn. If creation fails, the
            // field is set back to 0.
            lNewTargetGroupID = 0;
            // Passing the field by ref lets gbCreateTargetGroup write the new ID straight into it.
            if (!gbCreateTargetGroup(oClientInfo, sAddIDs, sTargetGroupDesc, ref lNewTargetGroupID))
            {
                lNewTargetGroupID = 0;
            }

            QueryParams qp = new QueryParams();
            qp.AddParamInt("CampaignID", lCampaignID);
            qp.AddParamString("CampaignName",sCampaignName);
            qp.AddParamInt("NewCampaignID", lNewCampaignID);
            qp.AddParamInt("OldTargetGroupID", lTargetGroupID);
            qp.AddParamInt("NewTargetGroupID", lNewTargetGroupID);
            qp.AddParamString("AddressResultName", sAddressResultName);
            qp.AddParamDateTime("DateStart", dtStartDate);
            qp.AddParamString("CurrentUser", oClientInfo.oClientProperties.sCurrentUser);
            // An end date that is unset (MinValue) or not in the future is stored as null, which
            // leaves the copy open-ended.
            if (dtEndDate <= DateTime.Now || dtEndDate == DateTime.MinValue)
            {
                qp.AddParam("DateEnd",null);
            }
            else
            {
                qp.AddParamDateTime("DateEnd", dtEndDate);
            }
            if (lNewTargetGroupID > 0)
            {
                // Copies every dynamic filter row of the old group to the new one, so the new
                // group keeps the same dynamic settings.
                DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdMarketingTargetGroupsDynamic(TargetGroupID,DynamicGroupName,Params) SELECT @NewTargetGroupID,DynamicGroupName,Params FROM tdMarketingTargetGroupsDynamic WHERE TargetGroupID = @OldTargetGroupID ",qp);

                // Type, contact fields and ChangeUserOnEdit come from the source campaign. Name,
                // user, start, end and target group come from the parameters, and InActive is set
                // to 0. The guard skips the insert if the new ID already exists.
                sCommand = "IF NOT EXISTS(SELECT * FROM tdCampaigns WHERE (CampaignID = @NewCampaignID)) ";
                sCommand += "BEGIN ";
                sCommand += "INSERT INTO tdCampaigns ([CampaignID], [CampaignName], [UserName], [DateStart], [TypeID], [TargetGroup], [ContactType], [ContactTopic], [ContactResult], [InActive], [ChangeUserOnEdit], [DateEnd]) "
                          + "SELECT @NewCampaignID,@CampaignName,@CurrentUser,@DateStart,TypeID,@NewTargetGroupID,ContactType,ContactTopic,ContactResult,0,ChangeUserOnEdit,@DateEnd FROM tdCampaigns WHERE CampaignID=@CampaignID ";
                sCommand += "END";

                DataMethods2.glDBExecutePQ(oClientInfo, sCommand,qp);

                return lNewCampaignID;
            }
            else
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Es konnte keine Zielgruppe erzeugt werden, Prozess abgebrochen"));
                return 0;
            }
             
        }
    }
}
