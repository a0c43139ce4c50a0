/*
 * Resolves group membership from tsUserGroupMembers, where MemberType 0 rows link a user to a
 * group and MemberType -1 rows link a group to a group. gsGetUserGroups takes a user's direct
 * groups and walks upward through gsGetGroupGroups, while gsGetGroupGroupMembers walks downward to
 * groups nested inside a group. The recursive walkers share one accumulator string with ";" on
 * both sides of each name, e.g. ";A;B;", which lets them skip groups already collected and so end
 * on cycles; the wrappers trim the delimiters afterwards. The remaining methods rewrite list-view
 * print descriptions in tsSecTaskPermissions from entity, edit-page and menu tables.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Permissions
{
	public class PermissionInfos
	{
		public static string gsGetUserGroups(ClientInfo oClientInfo, string sUser = "")
		{
			return PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false);
		}

		public static string gsGetUserGroups(ClientInfo oClientInfo, string sUser, bool bWithInActive)
		{
			return PermissionInfos.gsGetUserGroups(oClientInfo, sUser, bWithInActive, false);
		}

		/// <summary>
		/// An empty sUser means the current user; with bWithInActive false the join to tsUserGroups
		/// keeps only groups with InActive=0, and groups without a tsUserGroups row are dropped
		/// too, because their InActive is NULL.
		/// </summary>
		public static string gsGetUserGroups(ClientInfo oClientInfo, string sUser, bool bWithInActive, bool bSQLFormat)
		{
			string sGroups = "";
			Recordset rsGroups;

			string sUser1;
			if (sUser.bIsNullOrEmpty())
				sUser1 = oClientInfo.oClientProperties.sCurrentUser;
			else
				sUser1 = sUser;

			string sQuery = "MemberName=" + sUser1.gsStr2Sql() + " AND MemberType=0";
			if (!bWithInActive)
			{
				sQuery = sQuery.gsClauseAnd("ug.InActive=0");
				rsGroups = DataMethods.grsGetDBRecordsetCache(oClientInfo, "UserGroup", "tsUserGroupMembers um LEFT JOIN tsUserGroups ug ON um.UserGroup=ug.UserGroupInitials", sQuery, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			else
				rsGroups = DataMethods.grsGetDBRecordsetCache(oClientInfo, "UserGroup", "tsUserGroupMembers", sQuery, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsGroups.EOF)
			{
				// A group is added only when ";Name;" is not already in the accumulator; its
				// parent groups are then appended through the same string, so each group appears
				// once.
				if (StringFunctions.InStr(1, sGroups, ";" + rsGroups.get_Fields("UserGroup").sValue + ";", true) == 0)
				{
					if (sGroups.bIsNullOrEmpty())
						sGroups = ";";
					sGroups += rsGroups.get_Fields("UserGroup").sValue + ";";
					sGroups = PermissionInfos.gsGetGroupGroups(oClientInfo, rsGroups.get_Fields("UserGroup").sValue, sGroups, bWithInActive);
				}
				rsGroups.MoveNext();
			}
			rsGroups.Close();

			// Strips one trailing and one leading ";", e.g. ";A;B;" becomes "A;B"; an empty result
			// stays empty.
			if (StringFunctions.Right(sGroups, 1) == ";")
				sGroups = StringFunctions.Left(sGroups, StringFunctions.Len(sGroups) - 1);
			if (StringFunctions.Left(sGroups, 1) == ";")
				sGroups = StringFunctions.Mid(sGroups, 2);

			if (bSQLFormat)
				sGroups = PermissionInfos.gsGroupsSQLFormat(sGroups);

			return sGroups;
		}

		/// <summary>
		/// Splits a ";" list and quotes each name with gs2Sql, joined by ",", e.g. "A;B" becomes
		/// the two quoted names with a comma between them; empty input is returned as is.
		/// </summary>
		public static string gsGroupsSQLFormat(string sGroups)
		{
			if (sGroups.bIsNotNullOrEmpty())
			{
				string[] v;
				
				v = StringFunctions.Split(sGroups, ";");

				int idx;
				int _to = BasicFunctions.UBound(v);
				for (idx = 0; idx <= _to; ++idx)
				{
					v[idx] = v[idx].gs2Sql();
				}
				sGroups = StringFunctions.Join(v, ",");
			}
			
			return sGroups;
		}

		public static string gsGetGroupGroups(ClientInfo oClientInfo, string sGroup)
		{
			return PermissionInfos.gsGetGroupGroups(oClientInfo, sGroup, false);
		}

		public static string gsGetGroupGroups(ClientInfo oClientInfo, string sGroup, bool bWithInActive)
		{
			// Only the trailing ";" is removed here, so two groups come back as ";A;B".
			string sGroups = PermissionInfos.gsGetGroupGroups(oClientInfo, sGroup, "", bWithInActive);
			if (StringFunctions.Right(sGroups, 1) == ";")
				sGroups = StringFunctions.Left(sGroups, StringFunctions.Len(sGroups) - 1);
			return sGroups;
		}

		public static string gsGetGroupGroups(ClientInfo oClientInfo, string sGroup, string sGroups)
		{
			return PermissionInfos.gsGetGroupGroups(oClientInfo, sGroup, sGroups, false);
		}

		public static string gsGetGroupGroups(ClientInfo oClientInfo, string sGroup, string sGroups, bool bWithInActive)
		{
			Recordset rsGroups;
			string sQuery;
			string sUserGroup;

			// Looks upward: rows where sGroup is itself a member (MemberType -1) name the groups
			// that contain it.
			sQuery = "MemberName=" + sGroup.gsStr2Sql() + " AND MemberType=-1";
			if (!bWithInActive)
			{
				sQuery = sQuery.gsClauseAnd("ug.InActive=0");
				rsGroups = DataMethods.grsGetDBRecordsetCache(oClientInfo, "UserGroup", "tsUserGroupMembers um LEFT JOIN tsUserGroups ug ON um.UserGroup=ug.UserGroupInitials", sQuery, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			else
				rsGroups = DataMethods.grsGetDBRecordsetCache(oClientInfo, "UserGroup", "tsUserGroupMembers", sQuery, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!rsGroups.EOF)
			{
				sUserGroup = rsGroups.get_Fields("UserGroup").sValue;
				// Skips a group listed as a member of itself and any group already collected;
				// without this the recursion would not end on circular memberships.
				if ((sUserGroup != sGroup) && StringFunctions.InStr(1, sGroups, ";" + sUserGroup + ";", true) == 0)
				{
					if (sGroups.bIsNullOrEmpty())
						sGroups = ";";
					sGroups += sUserGroup + ";";
					sGroups = PermissionInfos.gsGetGroupGroups(oClientInfo, sUserGroup, sGroups, bWithInActive);
				}
				rsGroups.MoveNext();
			}
			rsGroups.Close();
			return sGroups;
		}

		public static string gsGetGroupGroupMembers(ClientInfo oClientInfo, string sGroup)
		{
			return PermissionInfos.gsGetGroupGroupMembers(oClientInfo, sGroup, false);
		}

		public static string gsGetGroupGroupMembers(ClientInfo oClientInfo, string sGroup, bool bWithInActive)
		{
			string sGroupMembers = PermissionInfos.gsGetGroupGroupMembers(oClientInfo, sGroup, "", bWithInActive);
			if (StringFunctions.Right(sGroupMembers,1) == ";")
				sGroupMembers = StringFunctions.Left(sGroupMembers, StringFunctions.Len(sGroupMembers) - 1);
			return sGroupMembers;
		}

		public static string gsGetGroupGroupMembers(ClientInfo oClientInfo, string sGroup, string sGroups)
		{
			return PermissionInfos.gsGetGroupGroupMembers(oClientInfo, sGroup, sGroups, false);
		}

		public static string gsGetGroupGroupMembers(ClientInfo oClientInfo, string sGroup, string sGroups, bool bWithInActive)
		{
			Recordset rsGroups;
			string sQuery;
			string sMemberName;

			// Looks downward: rows of sGroup whose members are groups; the join here is on
			// MemberName, so the active filter applies to the nested group, not to sGroup.
			sQuery = "UserGroup=" + sGroup.gsStr2Sql() + " AND MemberType=-1";
			if (!bWithInActive)
			{
				sQuery = sQuery.gsClauseAnd("ug.InActive=0");
				rsGroups = DataMethods.grsGetDBRecordsetCache(oClientInfo, "MemberName", "tsUserGroupMembers um LEFT JOIN tsUserGroups ug ON um.MemberName=ug.UserGroupInitials", sQuery, "", "",  PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			else
				rsGroups = DataMethods.grsGetDBRecordsetCache(oClientInfo, "MemberName", "tsUserGroupMembers", sQuery, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsGroups.EOF)
			{
				sMemberName = rsGroups.get_Fields("MemberName").sValue;
				if ((sMemberName != sGroup) && StringFunctions.InStr(1, sGroups, ";" + sMemberName + ";", true) == 0)
				{
					if (sGroups.bIsNullOrEmpty())
						sGroups = ";";
					sGroups += sMemberName + ";";
					sGroups = PermissionInfos.gsGetGroupGroupMembers(oClientInfo, sMemberName, sGroups, bWithInActive);
				}
				rsGroups.MoveNext();
			}
			rsGroups.Close();
			return sGroups;
		}

		/// <summary>
		/// For each permission whose description starts with LVPrint, takes its name from the ninth
		/// character on, builds a description, cuts it to 80 characters (77 plus "..."), adds a
		/// fixed prefix and writes it back by PermissionName.
		/// </summary>
		public static void gRefreshListViewPrintPermissionDesc(ClientInfo oClientInfo)
		{
			FastRecordset rsPermissions = DataMethods.gfrsGetFastRecordset(oClientInfo, "PermissionName", "tsSecTaskPermissions", "PermissionDesc Like 'LVPrint%'", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsPermissions.EOF)
			{
				string sPermName = StringFunctions.Mid(rsPermissions[0].sValue, 9);
				string sPermDesc = PermissionInfos.msGetLVPermissionDesc(oClientInfo, sPermName);
				if (StringFunctions.Len(sPermDesc) > 80)
					sPermDesc = StringFunctions.Left(sPermDesc, 77) + "...";
				sPermDesc = "ListView-Druck " + sPermDesc;
				DataMethods2.glDBUpdate(oClientInfo, "tsSecTaskPermissions", "PermissionDesc=" + sPermDesc.gsStr2Sql(), "PermissionName=" + rsPermissions[0].sValue.gsStr2Sql());
				rsPermissions.MoveNext();
			}
		}

		/// <summary>
		/// Works on the lowercased name, so every comparison below is against lowercase literals.
		/// </summary>
		private static string msGetLVPermissionDesc(ClientInfo oClientInfo, string sPermName)
		{
			sPermName = StringFunctions.LCase(sPermName);

			string sPermDesc;
			if (StringFunctions.Left(sPermName, 14) == "entitylistview")
			{
				// Takes the entity name from the 16th character on, skipping the 14-character
				// prefix and the one character after it.
				string sEntityName = StringFunctions.Mid(sPermName, 16);
				sPermDesc = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsEntities", "EntityName=" + sEntityName.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				sPermDesc = "Datensatzliste " + sPermDesc;
				return sPermDesc;
			}
			else
			if (StringFunctions.Left(sPermName, 15) == "generaleditlist")
			{
				string[] arrPermName = StringFunctions.Split(sPermName, "_");
				// Needs at least three "_" parts, the second naming the base edit and the third
				// the page; with fewer parts the name falls through to the menu lookup.
				if (BasicFunctions.UBound(arrPermName) > 1)
				{
					string sBaseEditName = arrPermName[1];
					string sPageName = arrPermName[2];
					string sBaseEditDesc = DataMethods.gsGetDBValue(oClientInfo, "BaseEditDesc", "tsBaseEdit", "BaseEditName=" + sBaseEditName.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					string sPageDesc = DataMethods.gsGetDBValue(oClientInfo, "PageDesc", "tsBaseEditPages", "BaseEditName=" + sBaseEditName.gsStr2Sql() + " AND PageName=" + sPageName.gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					sPermDesc = "Datensatzregister " + sBaseEditDesc + " " + sPageDesc;
					return sPermDesc;
				}
			}
			else
			if (sPermName == "base/baseeditmain.asp")
			{
				sPermDesc = "Allgemeiner Stammdatendialog";
				return sPermDesc;
			}
			else
			if (sPermName == "system/search/searchbrowser/searchbrowsermain.asp")
			{
				sPermDesc = "Allgemeiner Suchdialog";
				return sPermDesc;
			}

			// Falls back to the first menu item whose ItemCommand starts with the name, and to the
			// lowercased name itself when that lookup is empty.
			sPermDesc = DataMethods.gsGetDBValue(oClientInfo, "ItemDescription", "tsMenuTree", "ItemCommand like " + (sPermName + "%").gsStr2Sql(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (sPermDesc.bIsNotNullOrEmpty())
				return sPermDesc;
			else
				return sPermName;
		}
	}
}
