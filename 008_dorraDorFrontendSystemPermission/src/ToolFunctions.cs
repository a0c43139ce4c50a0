/*
 * Manages user groups and their memberships for the permission front end. It reads icon and entity
 * permission lists filtered by the user's editions, and it adds, links, unlinks, renames and
 * deletes groups and members in tsUserGroups and tsUserGroupMembers. It also renders the group
 * hierarchy as tree-view XML. Membership rows use MemberType 0 for users and -1 for nested groups,
 * and group-into-group inserts pass a duplicate, self-reference and ring check first, which the
 * recursive walks over the hierarchy depend on. gbGroupTree maps a method code to the private
 * mutators, and the tree's underscore-joined node IDs come back in as parent paths when a member
 * is removed.
 */
namespace dorraDor.FrontendSystem.Permission
{
	using dorrador.Sys.Data;
	using dorrador.Sys.Tools;
	using dorrador.Sys.Main;
	using dorrador.Sys.Permissions;
	using dorrador.Sys.Xml;
	using System;
	
	/// <summary>
	/// Mostly static helpers. Only gbCheckIsCurrDBGroup and the two tree-XML builders are instance
	/// methods, so the tree must be built through an instance. The try/catch wrappers log the error
	/// to the client's system event log, prefixed with the method name, before rethrowing it.
	/// </summary>
	public class ToolFunctions
	{
		/// <summary>Typ eines Gruppenmitglieds</summary>
		public enum wfEnumMemberType : int
		{
			/// <summary>
			/// These values are written into tsUserGroupMembers.MemberType. Several queries in this
			/// class hard-code MemberType=0 and MemberType=-1, so changing a value here would put
			/// them out of step.
			/// </summary>
			IsUser = 0,
			IsGroup = -1
		}


        /// <summary>Die Masterbenutzergruppe, niemals löschen</summary>
        private const string csMasterGroup = "AL001";
        #region "BenutzergruppenZuordnung"
        #region "Icons"

        /// <summary>
        /// Returns the WorkPlaceIcon_ task permissions that have a top-level menu item in an
        /// edition the user holds, with PermissionDesc replaced by that menu item's description.
        /// Rows failing either test are deleted from the recordset while it is walked.
        /// </summary>
        public static dorrador.Sys.Data.Recordset grsGetTaskIcons(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            try
            {
                string sSql=null;
                dorrador.Sys.Data.Recordset rsIconLoop=null;
                string sIndex=null;
                string sDesc=null;
                string sDesc1=null;

                // sIndex aliases PermissionName. The part after the 14-character prefix
                // WorkPlaceIcon_ is the menu item id used by the lookups below.
                sSql = "SELECT PermissionName as sIndex, PermissionDesc from tsSecTaskPermissions WHERE PermissionName LIKE 'WorkPlaceIcon_%'";

                rsIconLoop = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql,
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (! rsIconLoop.EOF)
                {
                    sIndex = rsIconLoop.get_Fields("sIndex").sValue;

                    // Mid from position 15 skips the prefix: for sIndex "WorkPlaceIcon_Sales" the
                    // lookup uses ItemId 'Sales', restricted to top-level items where ItemParent
                    // is null.
                    sDesc = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsMenuTree", 
                        "ItemParent IS Null AND ItemId=" + dorrador.Sys.Tools.StringFunctions.Mid(sIndex, 15).gs2Sql(),
                        "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);



                    // The same top-level menu item supplies its Edition, which gbCheckUserEditions
                    // tests against the current user.
                    sDesc1 = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsMenuTree", 
                        "ItemParent IS Null AND ItemId=" + dorrador.Sys.Tools.StringFunctions.Mid(sIndex, 15).gs2Sql(),
                        "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // An empty description means no matching top-level menu item, so such icons
                    // are dropped together with icons of editions the user lacks.
                    if (sDesc.bIsNullOrEmpty() || ! dorrador.Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, sDesc1))
                    {
                        rsIconLoop.Delete();
                    }
                    else
                    {
                        // The returned recordset carries the menu text instead of the permission's
                        // own description, so callers display the menu wording.
                        rsIconLoop.get_Fields("PermissionDesc").Value = sDesc;
                    }

                    // MoveNext runs after either branch, so each fetched row is examined exactly
                    // once whether it was deleted or kept.
                    rsIconLoop.MoveNext();
                }

                // After the walk the cursor sits at EOF. Rewinding only when rows remain avoids
                // MoveFirst on an empty recordset.
                if (rsIconLoop.RecordCount != 0)
                {
                    rsIconLoop.MoveFirst();
                }

                return rsIconLoop;
            }
            catch (System.Exception excep)
            {
                oClientInfo.LogSysEvent("grsGetTaskIcons:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
                throw excep;
            }
        }
        #endregion

        #region "Entities"
        /// <summary>
        /// Lists one row per entity, grouped by name, description and edit edition, with sIndex
        /// built as Entity_&lt;EntityName&gt;. It keeps only entities that have at least one
        /// EntityMethod_&lt;name&gt;_ task permission and whose edition passes the user's edition
        /// check or contains -1.
        /// </summary>
        public static dorrador.Sys.Data.Recordset grsGetTaskEntities(dorrador.Sys.Data.ClientInfo oClientInfo)
        {
            try
            {
                string sSql=null;
                dorrador.Sys.Data.Recordset rsEntitiesLoop=null;
                string sIndex=null;

                sSql = "SELECT ('Entity_'+EntityName) as sIndex, ItemDescription as PermissionDesc , EditEdition from tsEntities group by EntityName,ItemDescription,EditEdition order by PermissionDesc";

                rsEntitiesLoop = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql, 
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                while (! rsEntitiesLoop.EOF)
                {
                    sIndex = rsEntitiesLoop.get_Fields("sIndex").sValue;

                    // Splitting on underscore takes the second piece, so "Entity_Customer" gives
                    // "Customer". In the LIKE pattern [_] matches a literal underscore, so the
                    // pattern means EntityMethod_Customer_ followed by anything.
                    if (dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "PermissionName", "tsSecTaskPermissions", 
                        "PermissionName LIKE 'EntityMethod[_]" + dorrador.Sys.Tools.StringFunctions.Split(sIndex, "_")[1] + "[_]%'",
                        "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData).bIsNullOrEmpty())
                    {
                        rsEntitiesLoop.Delete();
                    }
                    else if (! dorrador.Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, rsEntitiesLoop.get_Fields("EditEdition").sValue))
                    {
                        // InStr returns 0 when the text is absent, so an edition value containing
                        // -1 keeps the row even though the edition check failed.
                        if (dorrador.Sys.Tools.StringFunctions.InStr(1, rsEntitiesLoop.get_Fields("EditEdition").sValue, "-1", true) == 0)
                        {
                            rsEntitiesLoop.Delete();
                        }
                    }

                    rsEntitiesLoop.MoveNext();
                }


                // Rewinds so the caller starts reading at the first row that survived the
                // filtering.
                rsEntitiesLoop.MoveFirst();

                return rsEntitiesLoop;
            }
            catch (System.Exception excep)
            {
                oClientInfo.LogSysEvent("grsGetTaskEntities:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
                throw excep;
            }
		}

        #endregion

        #region "BenutzergruppenZuordnung"
		/// <summary>
		/// Dispatches on the method code in sMethod. sNewGroupUser carries a user name, group
		/// initials, a new group name, a parent path or a new description, depending on the code.
		/// An unrecognized code leaves the result false.
		/// </summary>
		public static bool gbGroupTree(dorrador.Sys.Data.ClientInfo oClientInfo, string sGroup, string sNewGroupUser, string sMethod, string sInfo)
		{
			bool returnValue = false;
			try
			{
				//1 = add User to Group
				//2 = delete User from Group
				//3 = add new Group for User
				//4 = delete a Group and all Entries for this Group in UserPerms
				//6 = add Group to Group
				//7 = diese Gruppe im Baum umbenennen
				switch (sMethod)
				{
					case "1" :  // Benutzer zur Gruppe hinzufügen
						// Code 1 expects a user name, which mbAddUserToGroup resolves to initials
						// through TsUsers.
						returnValue = mbAddUserToGroup(ref oClientInfo, ref sGroup, ref sNewGroupUser);
						break;
					case "2" :  // Benutzer aus der Gruppe löschen
						// Code 2 passes the tree ID of the parent node in sNewGroupUser, and
						// sGroup is the member to remove from that parent.
						returnValue = mbDeleteUserFromGroup(ref oClientInfo, ref sGroup, ref sNewGroupUser);
						break;
					case "3" :  // Hinzufügen einer neuen Gruppe
						// Here sGroup is the parent to link under and sNewGroupUser is the new
						// group's description. The returned initials become true when non-empty,
						// so a refused duplicate name yields false.
						returnValue = msAddNewGroup(ref oClientInfo, ref sGroup, ref sNewGroupUser).bIsNotNullOrEmpty();
						break;
					case "4" :  // Gruppe im Baum löschen
						// mbDeleteGroup does not read sNewGroupUser. Only sGroup decides what is
						// removed.
						returnValue = mbDeleteGroup(ref oClientInfo, ref sGroup, ref sNewGroupUser);
						break;
					case "6" :  // Gruppe zur Gruppe hinzufügen
						// sNewGroupUser holds the initials of the group to nest inside sGroup.
						returnValue = mbAddGroupToGroup(ref oClientInfo, ref sGroup, ref sNewGroupUser);
						break;
					case "7" :  // Name der Gruppe im Baum ändern
						// sNewGroupUser holds the new description for group sGroup.
						returnValue = mbRenameGroup(ref oClientInfo, ref sGroup, ref sNewGroupUser);
						break;
				}
			}
			catch (System.Exception excep)
			{
				oClientInfo.LogSysEvent("gbGroupTree:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
				throw excep;
			}
			return returnValue;
		}

		public static bool gbAddUserInitialsToGroup(dorrador.Sys.Data.ClientInfo oClientInfo, string sGroup, string sUserInitials)
		{
			// Public entry for adding a user who is already known by initials. It skips the
			// name-to-initials lookup that mbAddUserToGroup performs.
			return mbAddUserInitialsToGroup(oClientInfo, sGroup, sUserInitials);
		}

		private static bool mbAddUserInitialsToGroup(dorrador.Sys.Data.ClientInfo oClientInfo, string sGroup, string sUserInitials)
		{
			// Unlike mbAddUserToGroup, this variant does not verify that sGroup exists in
			// tsUserGroups. It refuses only an empty group and an existing membership row.
			if (sGroup.bIsNullOrEmpty())
			{
				return false;
			}

			string sUserName = sUserInitials;
			
			// The statement is built from $n$ placeholders replaced by quoted values, and $3$
			// receives MemberType 0.
			string sSql = "Insert tsUserGroupMembers(UserGroup,MemberName,MemberType) Values ($1$,$2$,$3$)";
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sGroup.gs2Sql(), true);
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", sUserName.gs2Sql(), true);
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int) ToolFunctions.wfEnumMemberType.IsUser, true);
            // Any existing row for this member name and group, whatever its MemberType, counts as
            // a duplicate and makes the method return false without inserting.
            dorrador.Sys.Data.Recordset rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsUserGroupMembers", "MemberName=" + sUserName.gs2Sql() + " and UserGroup=" + sGroup.gs2Sql(),
                "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			if (rs.RecordCount == 0)
			{
				// glDBExecute returns the affected row count. Only a positive count raises the
				// after-event and reports success.
				bool iInsert = dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0;
				if (iInsert)
				{
					dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
					oParameters.set_Prop("UserInitials", sUserInitials);
					oParameters.set_Prop("UserGroup", sGroup);
					
					dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "AddUserInitialsToGroup", "", oParameters);
				}
				return iInsert;
			}
			else
			{
				rs.Close();
				return false;
			}
		}

		/// <summary>
		/// Benutzer zur Gruppe hinzufügen
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sGroup"></param>
		/// <param name="sNewGroupUserName"></param>
		/// <returns></returns>
		private static bool mbAddUserToGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, ref string sNewGroupUserName)
		{
			if (sGroup.bIsNullOrEmpty())
			{
				return false;
			}

			// Members are stored by initials, so the user name coming from the caller is
			// translated through TsUsers before any check or insert.
			string sNewGroupUserInitials = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserInitials", "TsUsers",
                "UserName=" + sNewGroupUserName.gs2Sql(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            bool bGroupExists = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUserGroups",
                "UserGroupInitials=" + sGroup.gs2Sql(), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;

            // A target without a tsUserGroups row queues the translated error on
            // oClientInfo.oErrors, whose wording treats the target as a user, and nothing is
            // written.
            if (! bGroupExists)
			{
				oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Einem Benutzer können keine Mitglieder hinzugefügt werden."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
			}

			string sSql = "Insert tsUserGroupMembers(UserGroup,MemberName,MemberType) Values ($1$,$2$,$3$)";
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sGroup.gs2Sql(), true);
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", sNewGroupUserInitials.gs2Sql(), true);
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int) ToolFunctions.wfEnumMemberType.IsUser, true);

            dorrador.Sys.Data.Recordset rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, 
                "*", "tsUserGroupMembers", "MemberName=" + sNewGroupUserInitials.gs2Sql() + " and UserGroup=" + sGroup.gs2Sql(), 
                "","", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The insert runs only when no membership row exists yet for these initials in this
			// group.
			if (bGroupExists && rs.RecordCount == 0)
			{
				bool iInsert = dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0;
				if (iInsert)
				{
					dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
					oParameters.set_Prop("NewGroupUserInitials", sNewGroupUserInitials);
					oParameters.set_Prop("UserGroup", sGroup);
					
					dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "AddUserToGroup", "", oParameters);
				}
				return iInsert;
			}
			else
			{
				rs.Close();
				return false;
			}
		}

		/// <summary>
		/// Nests the group given by initials in sNewGroupUserName inside sGroup. It first checks
		/// that the target is a group and that mbExistsGroup reports no duplicate, self-nesting or
		/// ring. Refusals return false with an error queued on oClientInfo.oErrors.
		/// </summary>
		private static bool mbAddGroupToGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, ref string sNewGroupUserName)
		{
			string sNewGroupUserInitials = null;
			
			if (sGroup.bIsNullOrEmpty())
			{
				return false;
			}

			bool bGroupExists = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tsUserGroups",
                "UserGroupInitials=" + sGroup.gs2Sql(), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) > 0;

			if (! bGroupExists)
			{
                // Einem Benutzer können keine Mitglieder hinzugefügt werden.
				oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Einem Benutzer können keine Mitglieder hinzugefügt werden."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return false;
			}

			// The name argument already holds group initials, so unlike adding a user no lookup in
			// TsUsers is made.
			sNewGroupUserInitials = sNewGroupUserName;

			string sSql = "Insert tsUserGroupMembers(UserGroup,MemberName,MemberType) Values ($1$,$2$,$3$)";
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sGroup.gs2Sql(), true);
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", sNewGroupUserName.gs2Sql(), true);
			// MemberType -1 marks the member as a group, which is the link type that
			// mbExistsParent and the tree walk follow.
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int) ToolFunctions.wfEnumMemberType.IsGroup, true);


			// This check must come before the insert, because the recursive readers of the
			// hierarchy rely on it never containing a ring.
			if (mbExistsGroup(oClientInfo, sGroup, sNewGroupUserInitials)) { return false; }

			bool iInsert = dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0;
			if (iInsert)
			{
				dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
				oParameters.set_Prop("NewGroupUserName", sNewGroupUserName);
				oParameters.set_Prop("UserGroup", sGroup);
				
				dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "AddGroupToGroup", "", oParameters);
			}
			return iInsert;
		}
		
		public static bool gbCheckGroupLoop(dorrador.Sys.Data.ClientInfo oClientInfo, string sParentGroup, string sChildGroup)
		{
			// Returns true when putting sChildGroup into sParentGroup must be refused. As a side
			// effect, the reason is added to oClientInfo.oErrors.
			return mbExistsGroup(oClientInfo, sParentGroup, sChildGroup);
		}

		/// <summary>
		/// Überprüft auf Zyklus
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sParentGroup"></param>
		/// <param name="sChildGroup"></param>
		/// <returns></returns>
		private static bool mbExistsGroup(dorrador.Sys.Data.ClientInfo oClientInfo, string sParentGroup, string sChildGroup)
		{
			// überprüft ob doppelt eingetragen
			if (dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "UserGroup", "tsUserGroupMembers", 
                "UserGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sParentGroup) + " AND MemberName=" +
                dorrador.Sys.Data.DataTools.gsStr2Sql(sChildGroup) + " AND MemberType=-1",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
                // Die Gruppe ist bereits Mitglied
                oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Gruppe ist bereits Mitglied"), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                // A duplicate counts only as a row with MemberType -1. The checks run in the order
                // duplicate, self, ring, and each hit returns at once, so exactly one error
                // message is queued.
                return true;
			}
			// überprüft ob in sich selbst eingetragen
			if (dorrador.Sys.Tools.StringFunctions.LCase(sParentGroup) == dorrador.Sys.Tools.StringFunctions.LCase(sChildGroup))
			{
				// Die Gruppe kann nicht in sich selbst eingefügt werden.
				oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Gruppe kann nicht in sich selbst eingefügt werden."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                // Self-nesting is compared through LCase, so "sa002" into "SA002" is refused as
                // well.
                return true;
			}
			// überprüft auf Endlosschleife bzw. Ringverkettung
			bool functionReturnValue = mbExistsParent(oClientInfo, sChildGroup, sParentGroup);
			// mbExistsParent walks upward from the parent. If A already contains B and A is being
			// added into B, it is called with condition A and start B, finds A as a parent of B,
			// and the ring is reported.
			if (functionReturnValue)
			{
				// Die Gruppe kann nicht eingefügt werden, da eine Ringverkettung entstehen würde.
				oClientInfo.oErrors.bAdd(0, dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Gruppe kann nicht eingefügt werden, da eine Ringverkettung entstehen würde."), "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
				return functionReturnValue;
			}
			return functionReturnValue;
		}
		
		/// <summary>
		/// Depth-first search over parent links. It reads every group that has sGroup as a
		/// group-type member and returns true as soon as one of them equals sCondition (compared
		/// case-insensitively) or has it as an ancestor. A group with no parents yields false, and
		/// the search ends because mbExistsGroup keeps rings out of the stored hierarchy.
		/// </summary>
		private static bool mbExistsParent(dorrador.Sys.Data.ClientInfo oClientInfo, string sCondition,
            string sGroup)
		{

            dorrador.Sys.Data.Recordset rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordset(oClientInfo, "UserGroup",
                "tsUserGroupMembers", " MemberName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sGroup) +
                " AND MemberType=-1", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			
			while (! rs.EOF)
			{
				if (dorrador.Sys.Tools.StringFunctions.LCase(rs.get_Item(0).sValue) == dorrador.Sys.Tools.StringFunctions.LCase(sCondition))
				{
					return true;
				}
				// The recursive call finishes before MoveNext, so each level keeps its own
				// recordset open until its whole branch is searched.
				if (mbExistsParent(oClientInfo, sCondition, rs.get_Item(0).sValue)) { return true; }
				rs.MoveNext();
			}

			return false;
		}
		
		public bool gbCheckIsCurrDBGroup(dorrador.Sys.Data.ClientInfo oClientInfo, ref string sInitials)
		{
            // True when the initials exist in tsUserGroups. The edition-filtered tree walk uses
            // this to skip members that have no group row. sInitials is read but not changed.
            return dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "UserGroupInitials", "tsUserGroups",
                "UserGroupInitials=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sInitials), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

		/// <summary>
		/// 
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sNewGroupName"></param>
		/// <param name="sParentGroup"></param>
        /// <param name="sFirstMember"> Name des Usersx, der automatisch in die neue Gruppe eingefügt wird</param>
        /// <param name="lMembertype">0=User,-1=Gruppe</param>
		/// <returns></returns>
        public static string gsAddNewGroup(dorrador.Sys.Data.ClientInfo oClientInfo, string sNewGroupName, string sParentGroup = "", string sFirstMember = "", ToolFunctions.wfEnumMemberType lMembertype = ToolFunctions.wfEnumMemberType.IsGroup)
		{
			// The argument order is swapped: the public signature takes the new name first and the
			// parent second, while msAddNewGroup takes the parent (sGroup) first. The result is
			// the new group's initials, or empty when the description is already used.
			return msAddNewGroup(ref oClientInfo, ref sParentGroup, ref sNewGroupName, sFirstMember, lMembertype);
		}

        /// <summary>
        /// Neue Benutzergruppe erzeugen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sGroup">Mitgliedname, in den die Gruppe einzufügen ist</param>
        /// <param name="sNewGroupUserName">Name der neuen Gruppe</param>
        /// <param name="sFirstMember"> Name des Usersx, der automatisch in die neue Gruppe eingefügt wird</param>
        /// <param name="lMembertype">0=User,-1=Gruppe</param>
        /// <returns>the initials of the new group</returns>
		private static string msAddNewGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, 
            ref string sNewGroupUserName, string sFirstMember = "", ToolFunctions.wfEnumMemberType lMembertype = ToolFunctions.wfEnumMemberType.IsGroup)
		{
			string sSql;
			
			// Initials are computed before the duplicate-name test, so msGetInitials runs its
			// lookups even when the name is then refused. An existing UserGroupDesc equal to the
			// new name makes the method return an empty string and write nothing.
			string sNewGroupUserInitials = msGetInitials(ref oClientInfo, sNewGroupUserName);
			// bei doppelter Benutzergruppe keine neue Gruppe einfügen
			if(dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", "UserGroupDesc=" + sNewGroupUserName.gs2Sql(), "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
			{return "";}
			
			// The group row is written first, then the optional parent link, then the optional
			// first member. Insert results are not checked, so the after-event and the returned
			// initials follow even if a statement affected no rows.
			sSql = "Insert tsUserGroups (UserGroupInitials,UserGroupDesc) Values ($1$,$2$)";
            sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sNewGroupUserInitials.gs2Sql(), true);
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", sNewGroupUserName.gs2Sql(), true);
			dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql);

            // With a parent given, the new group becomes its member. An empty parent leaves it
            // unlinked, so a tree walk that starts from another group does not reach it.
            if (sGroup.bIsNotNullOrEmpty()) { 
                sSql = "Insert tsUserGroupMembers (UserGroup,MemberName,MemberType) Values ($1$,$2$,$3$)";
                sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sGroup.gs2Sql(), true);
                sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", sNewGroupUserInitials.gs2Sql(), true);
                if (lMembertype == ToolFunctions.wfEnumMemberType.IsUser) {
                    sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int)ToolFunctions.wfEnumMemberType.IsGroup, true);
                } else {
                    sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int)ToolFunctions.wfEnumMemberType.IsGroup, true);
                }
                dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql);
            }

            // The first member goes into the new group with MemberType taken from lMembertype:
            // IsUser writes 0, and anything else writes -1.
            if (sFirstMember.bIsNotNullOrEmpty())
			{
				sSql = "Insert tsUserGroupMembers (UserGroup,MemberName,MemberType) Values ($1$,$2$,$3$)";
				sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sNewGroupUserInitials.gs2Sql(), true);
				sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$2$", sFirstMember.gs2Sql(), true);
                if (lMembertype == ToolFunctions.wfEnumMemberType.IsUser) {
                    sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int)ToolFunctions.wfEnumMemberType.IsUser, true);
                } else {
                    sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$3$", (int)ToolFunctions.wfEnumMemberType.IsGroup, true);
                }
                dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql);
			}
			
			dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
			oParameters.set_Prop("NewGroupInitials", sNewGroupUserInitials);
			oParameters.set_Prop("UserGroupDesc", sNewGroupUserName);
			
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "AddNewGroup", "", oParameters);

            return sNewGroupUserInitials;
		}
		
		/// <summary>
		/// Changes only UserGroupDesc, so the initials, every membership row and every tree ID stay
		/// the same. A description already held by any group, including this one, makes it return
		/// false without updating.
		/// </summary>
		private static bool mbRenameGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, ref string sNewGroupUserName)
		{
			// bei doppelter Benutzergruppe keine neue Gruppe einfügen
			if(dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", "UserGroupDesc=" + sNewGroupUserName.gs2Sql(), "",
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData).bIsNotNullOrEmpty())
			{
                return false;
			}
			
			string sNewUserGoupDesc = sNewGroupUserName;
			
			string sSql = "UPDATE tsUserGroups " +
				" SET UserGroupDesc=$1$ " +
				" WHERE UserGroupInitials=" + sGroup.gs2Sql();
			sSql = dorrador.Sys.Tools.StringFunctions.Replace(sSql, "$1$", sNewUserGoupDesc.gs2Sql(), true);
			// The after-event below is raised even when the update matched no row. The returned
			// value still reflects the affected count.
			bool iInsert = dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql) > 0;
			
			dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
            oParameters.set_Prop("NewGroupUserName", sNewGroupUserName);
            

			oParameters.set_Prop("UserGroup", sGroup);

			
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "RenameGroup", "", oParameters);
			
			return iInsert;
		}

		/// <summary>
		/// Builds initials from the first two letters of the cleaned name in upper case, followed
		/// by a number one above the highest number found in characters 3 to 7 of existing group
		/// initials. The number is padded to at least three digits.
		/// </summary>
		private static string msGetInitials(ref dorrador.Sys.Data.ClientInfo oClientInfo, string sNewGroupUserName)
		{
            dorrador.Sys.Data.Recordset rs;
			string sSql, sNewInitials;
			string sMaxN = "";
			int iAdd;
			string sGroupInitials = "";
			
			// Umlauts and the characters space, *, _ and & are removed before the prefix is taken,
			// so "Sales Team" becomes "SalesTeam" and yields the prefix "SA".
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, "ä", "", false);
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, "ö", "", false);
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, "ü", "", false);
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, " ", "", true);
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, "*", "", true);
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, "_", "", true);
			sNewGroupUserName = dorrador.Sys.Tools.StringFunctions.Replace(sNewGroupUserName, "&", "", true);
			
			// SUBSTRING(UserGroupInitials,3,5) yields up to five characters starting at position
			// 3, so "AL001" contributes "001". The maximum is taken over these substrings.
			sSql = "SELECT max(Number) as MaxNumber FROM (SELECT SUBSTRING(UserGroupInitials,3,5) AS Number FROM tsUserGroups) AS temp1";
            rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
			iAdd = 1;
			
			// Worked example: with MaxNumber 1, sNewInitials is "2", its length 1 selects the
			// padding "00", and the name "Sales Team" gives the candidate "SA002". A number of
			// three or more digits gets no padding.
			sNewInitials = dorrador.Sys.Tools.DataTypeFunctions.gsCStr(rs.get_Fields("MaxNumber").lValue + iAdd);
			if (dorrador.Sys.Tools.StringFunctions.Len(sNewInitials) == 1)
			{
				sMaxN = "00";
			}
			else if (dorrador.Sys.Tools.StringFunctions.Len(sNewInitials) == 2)
			{
				sMaxN = "0";
			}
			sGroupInitials = dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sNewGroupUserName, 2)) + sMaxN + dorrador.Sys.Tools.DataTypeFunctions.gsCStr(rs.get_Fields("MaxNumber").lValue + 1);
			// The candidate is retried with the next number while a user with matching initials
			// exists in tsUsers (compared with LIKE), at most until iAdd reaches 999. After that
			// the last candidate is returned as it is.
			while (dorrador.Sys.Data.DataMethods.gbDBExists(oClientInfo, "UserInitials", "tsUsers", "UserInitials like " + sGroupInitials.gs2Sql(),
                dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) && iAdd != 999)
			{
				iAdd++;
				// Padding is reset each round, so a number that has grown longer does not keep the
				// previous zeros.
				sMaxN = "";
				sNewInitials = dorrador.Sys.Tools.DataTypeFunctions.gsCStr(rs.get_Fields("MaxNumber").lValue + iAdd);
				if (dorrador.Sys.Tools.StringFunctions.Len(sNewInitials) == 1)
				{
					sMaxN = "00";
				}
				else if (dorrador.Sys.Tools.StringFunctions.Len(sNewInitials) == 2)
				{
					sMaxN = "0";
				}
				sGroupInitials = dorrador.Sys.Tools.StringFunctions.UCase(dorrador.Sys.Tools.StringFunctions.Left(sNewGroupUserName, 2)) + sMaxN + dorrador.Sys.Tools.DataTypeFunctions.gsCStr(rs.get_Fields("MaxNumber").lValue + iAdd);
			}
			
			return sGroupInitials;
		}
        #endregion


		/// <summary>
		/// Looks up a display text for a tree member: -1 reads the group description, 0 reads the
		/// user name from tsDatabaseUsers, and any other number gives an empty string.
		/// Convert.ToInt16 returns 0 for a null string, so null is treated as a user. A non-numeric
		/// string raises FormatException, which is logged and rethrown.
		/// </summary>
		public static string gsGetDesc(dorrador.Sys.Data.ClientInfo oClientInfo, string sIndex, string vntMemberType)
		{
			string sTemp = "";
			try
			{
				switch (System.Convert.ToInt16(vntMemberType))
				{
					case -1 :  // Gruppe suchen
						sTemp = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", "UserGroupInitials=" + sIndex.gs2Sql(), "",
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						break;
					case 0 :  // Benutzer suchen
						sTemp = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials=" + sIndex.gs2Sql(), "",
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						break;
					default : 
						sTemp = "";
						break;
				}
			}
			catch (System.Exception excep)
			{
				sTemp = "";
				oClientInfo.LogSysEvent("gsGetDesc:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
				throw excep;
			}
			return sTemp;
		}
		
		
		/// <summary>
		/// Same lookup for a boxed member type such as a field value. A null object converts to 0
		/// and is looked up as a user, and a value that cannot be converted to Int16 throws and is
		/// logged before rethrowing.
		/// </summary>
		public static string gsGetDesc(dorrador.Sys.Data.ClientInfo oClientInfo, string sIndex, object vntMemberType)
		{
			string sTemp = "";
			try
			{
				switch (System.Convert.ToInt16(vntMemberType))
				{
					case -1 :  // Gruppe lesen
						sTemp = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", "UserGroupInitials=" + sIndex.gs2Sql(), "",
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						break;
					case 0 :  // Benutzer lesen
						sTemp = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials=" + sIndex.gs2Sql(), "",
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						break;
					default : 
						sTemp = "";
						break;
				}
			}
			catch (System.Exception excep)
			{
				sTemp = "";
				oClientInfo.LogSysEvent("gsGetDesc:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
				throw excep;
			}
			return sTemp;
		}
		
		
		/// <summary>
		/// Returns the users (MemberType 0) who belong directly to the group or to any group that
		/// gsGetGroupGroupMembers reports for it, ordered by user name. There is no DISTINCT, so a
		/// user in several of these groups appears once per membership. The left join keeps members
		/// who lack a tsDatabaseUsers row, with a null UserDesc.
		/// </summary>
		public static dorrador.Sys.Data.Recordset grsGetRecursiveGroupUsers(dorrador.Sys.Data.ClientInfo oClientInfo,
            string sGroupInitials)
		{


			try
			{
				// The group and its subgroups are formatted as the IN list, so it is never empty.
				string sGroups = dorrador.Sys.Permissions.PermissionInfos.gsGetGroupGroupMembers(oClientInfo, sGroupInitials);
				// The group's own initials are prepended with a semicolon before the list is
				// formatted for the IN clause.
				sGroups = dorrador.Sys.Permissions.PermissionInfos.gsGroupsSQLFormat(sGroupInitials + ";" + sGroups);
				
				string sSQL = "SELECT tsUserGroupMembers.MemberName as UserInitials, " + 
					" tsDatabaseUsers.UserName AS UserDesc " + 
					" FROM tsUserGroupMembers left join tsDatabaseUsers" + 
					" ON tsUserGroupMembers.MemberName=tsDatabaseUsers.UserInitials " + 
					" WHERE (UserGroup=" + sGroupInitials.gs2Sql() + " OR UserGroup IN ("+sGroups+") ) " +
					" AND MemberType=0 " + 
					" ORDER BY tsDatabaseUsers.UserName ";
				return dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
			}
			catch (System.Exception excep)
			{
				oClientInfo.LogSysEvent("grsGetRecursiveGroupUsers:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
				throw excep;
			}
        }

        #region "bMemberGroup"

        /// <summary>
        /// Entfernt einen Benutzer aus der Benutzergruppe
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sGroup"></param>
        /// <param name="sUser"></param>
        /// <returns></returns>
        public static bool gbDeleteUserInitialsFromGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, ref string sUser)
		{
			// Removes the membership row matching these initials and this group regardless of
			// MemberType, so the same call also unlinks a nested group with these initials. The
			// after-event fires only when a row was deleted.
			string sCond = "MemberName=" + sUser.gs2Sql() + " AND UserGroup=" + sGroup.gs2Sql();
            bool berg = dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsUserGroupMembers", sCond) > 0;

            if (berg)
			{
				dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
				oParameters.set_Prop("UserInitials", sUser);
				oParameters.set_Prop("UserGroup", sGroup);
				
				dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "DeleteUserInitialsFromGroup", "", oParameters);
			}
			return berg;
		} 
        /// <summary>
        /// Entfernt Benutzer aus der Benutzergruppe
        /// sParentString = Parentgroup_Group Group to delete
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="sGroup"></param>
        /// <param name="sParentString"></param>
        /// <returns></returns>
        private static bool mbDeleteUserFromGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, ref string sParentString)
		{
			string sSql;
			string[] sParent;
			string sParentGroup;
			
			// sParentString is a tree node ID built from underscore-joined initials, and its last
			// segment is the immediate parent. For "AL001_SA002" with sGroup "MA003", the row with
			// MemberName MA003 and UserGroup SA002 is deleted.
			if (dorrador.Sys.Tools.StringFunctions.InStr(1, sParentString, "_", false) > 0)
			{
				sParent = dorrador.Sys.Tools.StringFunctions.Split(sParentString, "_");
				sParentGroup = sParent[dorrador.Sys.Tools.BasicFunctions.UBound(sParent)];
			}
			else
			{
				sParentGroup = "";
                // A path without an underscore is a root-level ID. The method then returns true
                // and deletes nothing.
                return true; 
			}
			sSql = "MemberName=" + sGroup.gs2Sql() + " AND UserGroup=" + sParentGroup.gs2Sql();
			// Deletes regardless of MemberType and only under that parent, so the member keeps its
			// other memberships elsewhere in the tree.
			bool bdel = dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsUserGroupMembers", sSql) > 0;
			
			if (bdel)
			{
				dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
				oParameters.set_Prop("ParentString", sParentString);
				oParameters.set_Prop("UserGroup", sGroup);
				
				dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "DeleteUserFromGroup", "", oParameters);
			}
            return bdel;
		}

        #endregion
        #region "cbDeleteGroup"
        
		/// <summary>
		/// Benutzergruppe löschen
		/// </summary>
		/// <param name="oClientInfo"></param>
		/// <param name="sGroup"></param>
		/// <param name="sNewGroupUserName"></param>
		/// <returns></returns>
		private static bool mbDeleteGroup(ref dorrador.Sys.Data.ClientInfo oClientInfo, ref string sGroup, ref string sNewGroupUserName)
		{
			// The master group is refused with false before any delete runs.
			if (sGroup == csMasterGroup) { return false; }

			// Removes the group row, the group's own member rows and every row where it is itself
			// a member, so no parent references it any longer. Users and subgroups that were its
			// members remain in their own tables.
			dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsUserGroups", "UserGroupInitials=" + sGroup.gs2Sql());
            dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsUserGroupMembers", "UserGroup=" + sGroup.gs2Sql());
            dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsUserGroupMembers", "MemberName=" + sGroup.gs2Sql());

            dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
			oParameters.set_Prop("UserGroup", sGroup);
			
			// The event is raised before the permission rows are removed. The method's result is
			// whatever gbDeletePermEntries returns.
			dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "DeleteGroup", "", oParameters);
			
			return gbDeletePermEntries(oClientInfo, sGroup, -1);
		}
		
		/// <summary>
		/// Clears the permission assignments of a user (nUserType 0) or a group (nUserType -1) from
		/// seven permission tables, all with one shared condition on UserName and UserType. It
		/// returns true unless a delete throws, in which case the error is logged and rethrown.
		/// </summary>
		public static bool gbDeletePermEntries(dorrador.Sys.Data.ClientInfo oClientInfo, string sUserGroupInitials, short nUserType)
		{
			string sCond = "";
			try
			{
					string sGroups = dorrador.Sys.Permissions.PermissionInfos.gsGetGroupGroups(oClientInfo, sUserGroupInitials);
					sGroups = dorrador.Sys.Permissions.PermissionInfos.gsGroupsSQLFormat(sUserGroupInitials);
					

					if (nUserType == 0)
                    { sCond = "UserName=" + sUserGroupInitials.gs2Sql() + " AND UserType=" + dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nUserType); }
                    else if (nUserType == -1)
                    {
                        // For a group, the condition also covers the names in sGroups, formatted
                        // as an SQL IN list.
                        sCond = "(UserName=" + sUserGroupInitials.gs2Sql() + " OR UserName IN (" + sGroups + ") ) AND UserType=" + dorrador.Sys.Tools.DataTypeFunctions.gsCStr(nUserType);
                    }
				
					// The seven deletes are separate statements, so a failure part-way leaves the
					// earlier tables already cleared.
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecDataPermissionUsers", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecTaskPermissionUsers", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecFieldPermissionUsers", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecDivisionPermissionUsers", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecYearPermissionUsers", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecRulePermissionUsers", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					dorrador.Sys.Data.DataMethods2.glDBDelete(oClientInfo, "tsSecItemApprovals", sCond, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

				dorrador.Sys.Tools.DynamicObject oParameters = new dorrador.Sys.Tools.DynamicObject();
				oParameters.set_Prop("UserGroupInitials", sUserGroupInitials);
				oParameters.set_Prop("UserType", nUserType);
				oParameters.set_Prop("SubGroups", sGroups);
				
				dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PermissionToolFunctions", "DeletePermEntries", "", oParameters);
			}
			catch (System.Exception excep)
			{
				oClientInfo.LogSysEvent("gbDeletePermEntries:" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + excep.Message);
				throw excep;
			}
			return true;
		}
        #endregion
        #endregion

        /// <summary>
        /// Wraps the recursive child nodes in a wfTreeView root whose ID is the starting group's
        /// initials. Only the master group's description passes through the translation dictionary,
        /// and other descriptions are shown as stored. The label text is XML-encoded, while IDs are
        /// inserted as they are.
        /// </summary>
        public string gsGetUserGroupsTreeXML(dorrador.Sys.Data.ClientInfo oClientInfo,
            string sParentUserGroupInitials = csMasterGroup)
		{
            string sParentUserGroupDesc = null;
            
			if (sParentUserGroupInitials == csMasterGroup) { 
				sParentUserGroupDesc = dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", "UserGroupInitials="+dorrador.Sys.Data.DataTools.gsStr2Sql(sParentUserGroupInitials), "",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
			} else
			{
				sParentUserGroupDesc = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", "UserGroupInitials="+dorrador.Sys.Data.DataTools.gsStr2Sql(sParentUserGroupInitials), "",
                    dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			}

            // The root node carries empty Data and ContextMenu elements, the same as each child
            // node.
            return "<wfTreeView>"+ dorrador.Sys.Tools.StringFunctions.vbCrLf()+
                "<TreeViewNode>"+ dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                "<ID>"+sParentUserGroupInitials+"</ID>"+ dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                "<Text>"+dorrador.Sys.Xml.XmlFunctions.gsXMLEncode(sParentUserGroupDesc)+"</Text>"+
                "<Data></Data>"+ dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                "<ContextMenu></ContextMenu>" +
                msGetUserGroupsTreeXML(oClientInfo, sParentUserGroupInitials, sParentUserGroupInitials) +
                "</TreeViewNode>" +
                "</wfTreeView>";
		}
		
		/// <summary>
		/// Emits one TreeViewNode for each group-type member of sParentUserGroupInitials and
		/// recurses into each of them. An empty parent selects the group-type rows of every group.
		/// Node IDs extend the parent path with "_" and the member's initials, for example
		/// "AL001_SA002_MA003", which is the format mbDeleteUserFromGroup later splits.
		/// </summary>
		private string msGetUserGroupsTreeXML(dorrador.Sys.Data.ClientInfo oClientInfo, string sParentID,
            string sParentUserGroupInitials = csMasterGroup)
		{
            dorrador.Sys.Data.Recordset rs = null;
            string sSql = null;
			dorrador.Sys.Tools.FastString sReturn = new dorrador.Sys.Tools.FastString();
            string sNewID = null;
            bool bEditions = false;

            string sTemp;

            // When edition ASP1 or ASP2 is active, members without a tsUserGroups row are skipped
            // together with their subtree. Otherwise every group-type member is shown. The test is
            // evaluated anew at each recursion level.
            if (dorrador.Sys.Permissions.Editions.gbCheckAppEditions(oClientInfo, "ASP1") ||
				dorrador.Sys.Permissions.Editions.gbCheckAppEditions(oClientInfo, "ASP2"))
			{
				bEditions = true;
			}
			else
			{
				bEditions = false;
			}
			
			sSql = "SELECT  * FROM tsUserGroupMembers " +
				" Where MemberType=-1 " + 
				dorrador.Sys.Tools.BasicFunctions.IIf(sParentUserGroupInitials.bIsNotNullOrEmpty(), " AND UserGroup=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sParentUserGroupInitials), "");
				
			rs = dorrador.Sys.Data.DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);

			while (! rs.EOF)
			{
                sTemp = rs.get_Fields("MemberName").sValue;

				if (bEditions)
				{
					if (gbCheckIsCurrDBGroup(oClientInfo, ref sTemp))
					{
                        sReturn.bAppend("<TreeViewNode>" + dorrador.Sys.Tools.StringFunctions.vbCrLf() +
                            "<ID>" + sParentID + "_" + rs.get_Fields("MemberName").sValue + "</ID>" + 
                            dorrador.Sys.Tools.StringFunctions.vbCrLf() + "<Text>");
					
                        sTemp =  dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups", 
                            "UserGroupInitials=" + dorrador.Sys.Data.DataTools.gsStr2Sql(rs.get_Fields("MemberName").sValue), "",
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                        // The InActive flag, read with false as its default, appends the
                        // translated Inaktiv marker to the label before encoding.
                        if (dorrador.Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "InActive", "tsUserGroups",
                            "UserGroupInitials=" + dorrador.Sys.Data.DataTools.gsStr2Sql(rs.get_Fields("MemberName").sValue), false,
                            dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)) { 
                            sTemp += " ("+ dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Inaktiv")+")";
                        }
                        sReturn.bAppend(dorrador.Sys.Xml.XmlFunctions.gsXMLEncode(sTemp));

                        sReturn.bAppend("</Text><Data></Data>" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "<ContextMenu>");
					    sReturn.bAppend("");
                        sReturn.bAppend("</ContextMenu>");
					
					    sNewID = sParentID + "_" + rs.get_Fields("MemberName").sValue;
					    // Recursion follows MemberType -1 links downward. It relies on the ring
					    // check made before group-into-group inserts, since a ring in the data
					    // would make it recurse without end.
					    sReturn.bAppend(msGetUserGroupsTreeXML(oClientInfo, sNewID, rs.get_Fields("MemberName").sValue));
					
					    sReturn.bAppend("</TreeViewNode>");
					}
				}
				else
				{
                    // This branch builds the same node markup as the edition branch above, without
                    // the tsUserGroups existence test.
                    sReturn.bAppend("<TreeViewNode>" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "<ID>" + sParentID + "_" +
                        rs.get_Fields("MemberName").sValue + "</ID>" + dorrador.Sys.Tools.StringFunctions.vbCrLf());

                    sReturn.bAppend("<Text>");
					
                    sTemp = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "UserGroupDesc", "tsUserGroups",
                        "UserGroupInitials=" + dorrador.Sys.Data.DataTools.gsStr2Sql(rs.get_Fields("MemberName").sValue), "",
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (dorrador.Sys.Data.DataMethods.gbGetDBValue(oClientInfo, "InActive", "tsUserGroups",
                        "UserGroupInitials=" + dorrador.Sys.Data.DataTools.gsStr2Sql(rs.get_Fields("MemberName").sValue), false,
                        dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        sTemp += " (" + dorrador.Sys.Main.Dictionary.gsTranslate(oClientInfo, "Inaktiv") + ")";
                    }
                    sReturn.bAppend(dorrador.Sys.Xml.XmlFunctions.gsXMLEncode(sTemp));

                    sReturn.bAppend("</Text><Data></Data>" + dorrador.Sys.Tools.StringFunctions.vbCrLf() + "<ContextMenu>");
					sReturn.bAppend("");
                    sReturn.bAppend("</ContextMenu>");
					
					sNewID = sParentID + "_" + rs.get_Fields("MemberName").sValue;
					sReturn.bAppend(msGetUserGroupsTreeXML(oClientInfo, sNewID, rs.get_Fields("MemberName").sValue));
					
					sReturn.bAppend("</TreeViewNode>");
				}
				
				rs.MoveNext();
			}

            // The concatenated child nodes are returned without an enclosing element, and the
            // caller supplies the parent node around them.
            return sReturn.sString;
		}
	}
}
