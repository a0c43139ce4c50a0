/*
 * Decides whether the current user may read, insert, update or delete scheduler appointments,
 * combining global data permissions on one permission item with item approvals on resource
 * calendars. An instance is bound to a client and one task ID. On first access its properties load
 * the task's private flag with its creator and user resources, and separately the attendee
 * resources with the current user's resource, and cache them, so each query runs once per
 * instance. The instance checks test the global data permission first, then involvement, privacy
 * and calendar approvals. Static helpers list shared calendars, build combo strings and write the
 * no-access reply.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspScheduler
{
    /// <summary>
    /// permissions functions for Scheduler
    /// </summary>
    public class SchedulerPermissions
    {
        #region Ihr Kalender
		/// <summary>
		/// Both texts are dictionary keys, translated per client by the getters below before use.
		/// </summary>
		static string msPrivateAppointmentDescription = "privat";
		static string msNoAccessResponseText = "Sie haben keine Berechtigung!";

		/// <summary>
		/// Instance shortcuts to the static translators, using the stored client.
		/// </summary>
		public string sNoAccessResponseText
			{
			get { return gsGetNoAccessResponseText(moClientInfo); }
			}

		public string sPrivateAppointmentText
			{
			get { return gsGetPrivateAppointmentDescription(moClientInfo); }
			}

		#endregion


		#region Ihr Kalender

		private ClientInfo moClientInfo = null;
		private List<int> moAttendeeResourceIDs = new List<int>();

		private int mlTaskID = 0;
		private int mlCreatorResourceID = 0;
		private int mlCurrentUserResourceID = 0;
		private int mlUserResourceID = 0;
		private bool mbGotTaskInfo = false;
		private bool mbGotAttendeeInfo = false;
		/// <summary>
		/// Identifies the resource entity to ItemApprovals in every calendar check of this class.
		/// </summary>
		private static int mlResourceEntityID = 9500; 
		private bool mbIsPrivate = false;

		/// <summary>
		/// Global data permission item checked by the static read, update, delete and insert
		/// methods. The two task strings name and describe the extra permission needed to delete
		/// other people's appointments.
		/// </summary>
		private static string msDataPermissionItem = "BaseEdit_Appointments";
		private static string msPermissionTask = "DeleteForeignAppointment";
		private static string msPermissionTaskDesc = "Termine löschen, die von anderen angelegt wurden";



		/// <summary>
		/// Maps user initials to a ResourceID in tdResources, defaulting to the current user's
		/// initials when none are given. The initials pass through gs2Sql before going into the
		/// condition.
		/// </summary>
		private static int mlGetResourceIDFromUserInitials(ClientInfo oClientInfo, string sUserInitials = "")
		    {
		    if (sUserInitials.bIsNullOrEmpty())
			sUserInitials = oClientInfo.oClientProperties.sCurrentUser;
		    return DataMethods.glGetDBValue(oClientInfo, "ResourceID", "tdResources", "UserInitials = " + sUserInitials.gs2Sql());
		    }

		/// <summary>
		/// Loads the resources allocated to the planning the task belongs to, and also the current
		/// user's resource, so reading lCurrentUserResourceID triggers this query. The list is
		/// appended to, and the flag keeps it from being filled twice.
		/// </summary>
		private void mGetAttendeeInfo()
		    {
		    string sSelectFields = "ResourceID";
			string sTable = "tdResourcePlanningAllocation rpa JOIN tsTasks ts ON ts.ResourcePlanningID = rpa.PlanningID";
			string sWhereClause = "ts.TaskID = " + mlTaskID;

		    mlCurrentUserResourceID = mlGetResourceIDFromUserInitials(moClientInfo);
		    Recordset rs = DataMethods.grsGetDBRecordset(moClientInfo, sSelectFields, sTable, sWhereClause);

		    while (!rs.EOF) {
			moAttendeeResourceIDs.Add(rs[sSelectFields].lValue);
			rs.MoveNext();
		    }
		    rs.Close();
		    mbGotAttendeeInfo = true;
		    }

		/// <summary>
		/// Reads the task row: IsPrivate counts only when stored as -1, and the creator and user
		/// initials are mapped to resources. Without a row all three stay at their defaults, yet
		/// the flag is still set, so no retry happens.
		/// </summary>
		private void mGetTaskInfo()
		    {
		    Recordset rs;
		    string sSelectFields = "IsPrivate, CreatorName, UserName";
		    string sTable = "tsTasks";
		    string sWhereClause = "TaskID = " + mlTaskID;

		    rs = DataMethods.grsGetDBRecordset(moClientInfo, sSelectFields, sTable, sWhereClause);
		    if (!rs.EOF) {
			mbIsPrivate = rs["IsPrivate"].lValue == -1;
			mlCreatorResourceID = mlGetResourceIDFromUserInitials(moClientInfo, rs["CreatorName"].sValue);
			mlUserResourceID = mlGetResourceIDFromUserInitials(moClientInfo, rs["UserName"].sValue);
		    }
		    rs.Close();
		    mbGotTaskInfo = true;
		    }

		/// <summary>
		/// Each of these properties triggers the lazy loads it depends on; bIsCreator and bIsUser
		/// need both the task query and the attendee query.
		/// </summary>
		public bool bIsAttendee => oAttendeeResourceIDs.Contains(lCurrentUserResourceID);
		public bool bIsPrivate
		    {
		    get
			{
			if (!mbGotTaskInfo)
			    mGetTaskInfo();
			return mbIsPrivate;
			}
		    }
		public bool bIsCreator => lCurrentUserResourceID == lCreatorResourceID;
		public bool bIsUser => lCurrentUserResourceID == lUserResourceID;
		public int lCreatorResourceID {
		    get { 
			if (!mbGotTaskInfo)
			    mGetTaskInfo();
			return mlCreatorResourceID;
		    }
		}

		public int lCurrentUserResourceID {
		    get { 
			if (!mbGotAttendeeInfo)
			    mGetAttendeeInfo();
			return mlCurrentUserResourceID;
		    }
		}

		public int lUserResourceID {
		    get { 
			if (!mbGotTaskInfo)
			    mGetTaskInfo();
			return mlUserResourceID;
		    }
		}

		public List<int> oAttendeeResourceIDs {
		    get { 
			if (!mbGotAttendeeInfo)
			    mGetAttendeeInfo();
			return moAttendeeResourceIDs;
		    }
		}

		/// <summary>
		/// Stores only the client and the task ID; nothing is queried until a property or an
		/// instance check is used.
		/// </summary>
		public SchedulerPermissions(ClientInfo oClientInfo, int lTaskID)
		    {
		    moClientInfo = oClientInfo; 
		    mlTaskID = lTaskID; 
		    }

		public static string gsGetNoAccessResponseText(ClientInfo oClientInfo)
		    {
		    return Dictionary.gsTranslate(oClientInfo, msNoAccessResponseText);
		    }

		public static string gsGetPrivateAppointmentDescription(ClientInfo oClientInfo) { return "(" + Dictionary.gsTranslate(oClientInfo, msPrivateAppointmentDescription) + ")"; }

		/// <summary>
		/// The current user's own resource always comes first and is added without an approval
		/// check. The other active resources follow in UserInitials DESC, ResourceDesc order, and
		/// each is kept only when item approval on it is granted.
		/// </summary>
		public static List<int> goGetSharedCalendarResourceIDs(ClientInfo oClientInfo)
		    {
		    List<int> alResourceIDs = new List<int> {mlGetResourceIDFromUserInitials(oClientInfo)};
		    Recordset rs;
		    string sSelectFields = "ResourceID";
		    string sTable = "tdResources";
		    string sWhereClause = "InActive = 0 AND ResourceID <> " + alResourceIDs[0];
		    string sSortClause = "UserInitials DESC, ResourceDesc";

		    rs = DataMethods.grsGetDBRecordset(oClientInfo, sSelectFields, sTable, sWhereClause, "", sSortClause);
		    while (!rs.EOF) {
			var lResourceID = rs["ResourceID"].lValue;
			if (ItemApprovals.gbCheckItemPermission(oClientInfo, mlResourceEntityID, lResourceID)) alResourceIDs.Add(lResourceID);
			rs.MoveNext();
			}
		    rs.Close();
		    return alResourceIDs;
		    }

		/// <summary>
		/// Appends the shared calendars to sSrc (descriptions) and sData (IDs) as two parallel
		/// ';'-separated lists with no trailing separator, e.g. IDs 4 and 7 add "4;7" to sData.
		/// Existing content is kept with no separator placed before the new part, and each
		/// description costs one query.
		/// </summary>
		static public void gGetSharedCalendarDataCombo(ClientInfo oClientInfo, ref string sSrc, ref string sData)
		    {
		    List<int> alResourceIDs = SchedulerPermissions.goGetSharedCalendarResourceIDs(oClientInfo);

		    string sResourceDesc;
		    for (int i = 0; i <= alResourceIDs.Count-1; i++) {
			int lResourceID = alResourceIDs[i];
			sResourceDesc = DataMethods.gsGetDBValue(oClientInfo, "ResourceDesc", "tdResources", "ResourceID = " + lResourceID);
			sSrc = sSrc + sResourceDesc + DataTypeFunctions.gsCStr(BasicFunctions.IIf(i < alResourceIDs.Count - 1, ";", ""));
			sData = sData + lResourceID + DataTypeFunctions.gsCStr(BasicFunctions.IIf(i < alResourceIDs.Count - 1, ";", ""));
			}
		    }

		/// <summary>
		/// These static checks look only at the global data permission item, not at any task or
		/// calendar.
		/// </summary>
		public static bool gbTaskPermissionRead(ClientInfo oClientInfo)
		    {
		    return Permissions.gbCheckDataPermissionRead(oClientInfo, msDataPermissionItem);
		    }

		public static bool gbTaskPermissionUpdate(ClientInfo oClientInfo)
		    {
		    return Permissions.gbCheckDataPermissionUpdate(oClientInfo, msDataPermissionItem);
		    }

		public static bool gbTaskPermissionDelete(ClientInfo oClientInfo)
		    {
		    return Permissions.gbCheckDataPermissionDelete(oClientInfo, msDataPermissionItem);
		    }

		/// <summary>
		/// A positive lResourceID first requires allowed item approval on that calendar. Zero or
		/// less skips this step, and only the global insert permission counts.
		/// </summary>
		public static bool gbTaskPermissionInsert(ClientInfo oClientInfo, int lResourceID = 0)
		    {
		    if (lResourceID > 0) {
			if (!ItemApprovals.gbCheckItemPermission(oClientInfo, mlResourceEntityID, lResourceID, Permissions.wfEnumPermissions.wfPermissionAllowed,"",0,true))
			    return false;
		    }
		    return Permissions.gbCheckDataPermissionInsert(oClientInfo, msDataPermissionItem);
		    }
		
		public void gNoAccessResponse(System.Web.HttpResponse oResponse)
		    {
		    gNoAccessResponse(moClientInfo, oResponse);
		    }

		/// <summary>
		/// Replaces any buffered output with the translated no-access text, then flushes and closes
		/// the response.
		/// </summary>
		public static void gNoAccessResponse(ClientInfo oClientInfo, System.Web.HttpResponse oResponse)
		    {
		    System.Web.HttpResponse oHttpResponse = oResponse;
		    oHttpResponse.ClearContent();
		    oHttpResponse.Write(SchedulerPermissions.gsGetNoAccessResponseText(oClientInfo));
		    oHttpResponse.Flush();
		    oHttpResponse.Close();
		    }

	/// <summary>
	/// Returns true as soon as one attendee calendar grants the given access, and false when there
	/// are no attendees.
	/// </summary>
	private bool gbTaskPermissionAttendee(ClientInfo oClientInfo, Permissions.wfEnumPermissions sAccess = Permissions.wfEnumPermissions.wfPermissionReadOnly)
	    {
	    foreach (int lResourceID in oAttendeeResourceIDs) {
		if (ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lResourceID, sAccess)) return true;
	    }
	    return false;
	    }

	    
	/// <summary>
	/// True only if every attendee's calendar grants the access; false with no attendees, so the
	/// creator or user calendar decides.
	/// </summary>
	private bool gbTaskPermissionAllAttendees(ClientInfo oClientInfo, Permissions.wfEnumPermissions sAccess = Permissions.wfEnumPermissions.wfPermissionReadOnly)
	    {
	    int lPermissionsCount = 0;
	    foreach (int lResourceID in oAttendeeResourceIDs) {
		if (ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lResourceID, sAccess)) lPermissionsCount++;
	    }
	    // E.g. three attendees with two approvals give false.
	    return oAttendeeResourceIDs.Count > 0 && oAttendeeResourceIDs.Count == lPermissionsCount;
	    }


	/// <summary>
	/// Order matters. The global read permission can veto everything. The creator, user and
	/// attendees may then always read, and privacy stops everyone else. Only after that do calendar
	/// approvals count: any attendee calendar, or the creator's or user's calendar at the default
	/// access level.
	/// </summary>
	public bool gbTaskPermissionRead()
	    {
	    if (!gbTaskPermissionRead(moClientInfo)) return false;
	    if (bIsCreator || bIsUser || bIsAttendee) return true;
	    if (bIsPrivate) return false;
	    if (gbTaskPermissionAttendee(moClientInfo, Permissions.wfEnumPermissions.wfPermissionReadOnly)) return true;
	    return (ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lCreatorResourceID) 
							|| ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lUserResourceID));
	    }

	/// <summary>
	/// Being creator, user or attendee only lifts the privacy block here; write access still comes
	/// from approvals. All attendees granting allowed access decides only when the creator is not
	/// an attendee. Otherwise the creator's or user's calendar must grant allowed access.
	/// </summary>
	public bool gbTaskPermissionUpdate()
	    {
	    if (!gbTaskPermissionUpdate(moClientInfo)) return false;
	    if (bIsPrivate && !bIsCreator && !bIsUser && !bIsAttendee) return false;
	    if (!oAttendeeResourceIDs.Contains(lCreatorResourceID) && gbTaskPermissionAllAttendees(moClientInfo, Permissions.wfEnumPermissions.wfPermissionAllowed)) return true;
	    return (ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lCreatorResourceID, Permissions.wfEnumPermissions.wfPermissionAllowed) 
							|| ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lUserResourceID, Permissions.wfEnumPermissions.wfPermissionAllowed));
	    }

	    
	    /// <summary>
	    /// Deletion follows the update rules. Someone who is neither creator nor user first needs
	    /// the extra task permission, and in tablet mode is refused whenever an attendee other than
	    /// themselves exists.
	    /// </summary>
	    public bool gbTaskPermissionDelete()
	    {
	    if (!gbTaskPermissionDelete(moClientInfo)) return false;
	    if (!bIsCreator && !bIsUser) {
		if (!Permissions.gbCheckTaskPermission(moClientInfo, msPermissionTask, "", msPermissionTaskDesc)) return false;
		const string lField = "ClientValue";
		const string lTable = "tsClientValues";
		// Tablet mode is read per client from tsClientValues with a default of 0; only -1 switches
		// the attendee restriction on.
		string lCondition = "ValueName = 'ClientInfoTabletMode' AND ClientID = " + moClientInfo.sClientID.gs2Sql();
		var hasTabletMode = DataMethods.glGetDBValue(moClientInfo, lField, lTable, lCondition, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
		// E.g. attendees 3 and 8 with current resource 3: resource 8 differs, so deletion is
		// refused.
		if (hasTabletMode == -1 && oAttendeeResourceIDs.Exists(x => x!= lCurrentUserResourceID)) return false;
	    }
	    if (bIsPrivate && !bIsCreator && !bIsUser && !bIsAttendee) return false;
	    if (!oAttendeeResourceIDs.Contains(lCreatorResourceID) && gbTaskPermissionAllAttendees(moClientInfo, Permissions.wfEnumPermissions.wfPermissionAllowed)) return true;
	    return (ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lCreatorResourceID, Permissions.wfEnumPermissions.wfPermissionAllowed) 
							|| ItemApprovals.gbCheckItemPermission(moClientInfo, mlResourceEntityID, lUserResourceID, Permissions.wfEnumPermissions.wfPermissionAllowed));
	    }
        #endregion
    }
}
