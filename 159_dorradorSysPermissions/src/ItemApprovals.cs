/*
 * Decides and manages per-item access for records of an entity, backed by rows in
 * tsSecItemApprovals keyed by item, entity, user name and user type. gsGetItemOwner resolves who
 * owns an item by reading the entity's table, index field and owner field from tsEntities and then
 * reading the item row. gbCheckItemPermission uses that owner, admin status, the user's own
 * approval row and rows for the user's groups from PermissionInfos.gsGetUserGroups, in that order.
 * The set, delete and transfer methods change rows only when the current user is an admin or owns
 * the item or items involved.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Permissions
{
	public class ItemApprovals
	{
		/// <summary>
		/// Returns wfPermissionNone for every input; an empty sUserName is replaced by the current
		/// user before that.
		/// </summary>
		public static Permissions.wfEnumPermissions glGetItemApproval(ClientInfo oClientInfo, int lEntityID, int lItemID, string sUserName = "")
		{
			if (sUserName.bIsNullOrEmpty())
				sUserName = oClientInfo.oClientProperties.sCurrentUser;
			Permissions.wfEnumPermissions glGetItemApproval = Permissions.wfEnumPermissions.wfPermissionNone;
			return glGetItemApproval;
		}

		public static string gsGetItemOwner(ClientInfo oClientInfo, int lEntityID, int lItemID)
		{
			string sDBTable;
			string sDBIndex;
			string sOwner = "";
			try
			{
				// The three tsEntities lookups go through the global cache; the owner column falls
				// back to "Owner" both through the lookup default and the empty check below, so an
				// entity without a DBOwnerField reads its Owner column.
				sDBTable = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "DBTableName", "tsEntities", "EntityID=" + lEntityID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				sDBIndex = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "DBIndexField", "tsEntities", "EntityID=" + lEntityID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				string sOwnerField = DataMethods.gsGetDBValueGlobalCache(oClientInfo, "DBOwnerField", "tsEntities", "EntityID=" + lEntityID.ToString(), "Owner", PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (sOwnerField.bIsNullOrEmpty())
					sOwnerField = "Owner";
				// Builds the item filter from the entity's index field, e.g. index "ID" and item
				// 42 give "ID=42" against the entity's own table.
				sOwner = DataMethods.gsGetDBValue(oClientInfo, sOwnerField, sDBTable, sDBIndex + "=" + lItemID.ToString(), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			catch (System.Exception Ex)
			{
				// Any failure is logged with the entity ID and swallowed, so callers get an empty
				// owner, which gbCheckItemPermission treats as an unowned item.
				oClientInfo.LogSysEvent("wfSysPermissions.ItemApprovals.gsGetItemOwner(EntityID):(" + lEntityID.ToString() + ")," + Ex.Message);
			}

			return sOwner;
		}

		/// <summary>
		/// The overloads chain to the last one, defaulting to ReadOnly access, the current user,
		/// user type 0 and false for bCheckCommonOwner, bOwnerDefault and bIgnoreShopOwner.
		/// </summary>
		public static bool gbCheckItemPermission(ClientInfo oClientInfo, int lEntityID, int lItemID, Permissions.wfEnumPermissions sAccess = Permissions.wfEnumPermissions.wfPermissionReadOnly, string sUserInitials = "", int lUserType = 0)
		{
			return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lItemID, sAccess, sUserInitials, lUserType, false);
		}

		public static bool gbCheckItemPermission(ClientInfo oClientInfo, int lEntityID, int lItemID, Permissions.wfEnumPermissions sAccess, string sUserInitials, int lUserType, bool bCheckCommonOwner)
		{
			return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lItemID, sAccess, sUserInitials, lUserType, bCheckCommonOwner, false);
		}

		public static bool gbCheckItemPermission(ClientInfo oClientInfo, int lEntityID, int lItemID, Permissions.wfEnumPermissions sAccess, string sUserInitials, int lUserType, bool bCheckCommonOwner, bool bOwnerDefault)
		{
			return ItemApprovals.gbCheckItemPermission(oClientInfo, lEntityID, lItemID, sAccess, sUserInitials, lUserType, bCheckCommonOwner, bOwnerDefault, false);
		}

		public static bool gbCheckItemPermission(ClientInfo oClientInfo, int lEntityID, int lItemID, Permissions.wfEnumPermissions sAccess, string sUserInitials, int lUserType, bool bCheckCommonOwner, bool bOwnerDefault, bool bIgnoreShopOwner)
		{
			string sEntityItemQuery;
			string sGroups;
			Permissions.wfEnumPermissions sOldPermission;
			string sOwner = ItemApprovals.gsGetItemOwner(oClientInfo, lEntityID, lItemID);
			if (sUserInitials.bIsNullOrEmpty())
				sUserInitials = oClientInfo.oClientProperties.sCurrentUser;
			// Exact, case-sensitive match of owner and user grants access, except that an owner of
			// "shop" in any case grants nothing here when bIgnoreShopOwner is true and falls
			// through to the later checks.
			if (sOwner == sUserInitials)
			{
				if (sOwner.ToLower() == "shop")
				{
					if (!bIgnoreShopOwner)
						return true;
				}
				else
					return true;
			}

			// With bCheckCommonOwner false, an empty or "*" owner opens the item to everyone; with
			// it true such items go through the approval rows and only get bOwnerDefault at the
			// end.
			if (!bCheckCommonOwner)
			{
				if (sOwner.bIsNullOrEmpty() || sOwner == "*")
					return true;
			}

			if (Permissions.gbIsAdminUser(oClientInfo))
				return true;
			else
			{
				sEntityItemQuery = " ItemID=" + lItemID.ToString() + " AND EntityID=" + lEntityID.ToString() + " AND UserName=" + sUserInitials.gs2Sql() + " AND UserType=" + lUserType.ToString();
				// With no matching row the default 0 is cast to the enum, so a missing row decides
				// none of the cases below.
				sOldPermission = (Permissions.wfEnumPermissions)DataMethods.glGetDBValue(oClientInfo, "Permission", "tsSecItemApprovals", sEntityItemQuery, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
				// The user's own row decides first: Denied refuses, a ReadOnly row grants only
				// ReadOnly requests, an Allowed row grants Allowed and ReadOnly requests; anything
				// else falls through to the group checks.
				if (sOldPermission == Permissions.wfEnumPermissions.wfPermissionDenied)
					return false;
				else if (sOldPermission == Permissions.wfEnumPermissions.wfPermissionReadOnly && sAccess == Permissions.wfEnumPermissions.wfPermissionAllowed)
					return false;
				else if (sOldPermission == Permissions.wfEnumPermissions.wfPermissionReadOnly && sAccess == Permissions.wfEnumPermissions.wfPermissionReadOnly)
					return true;
				else if (sOldPermission == Permissions.wfEnumPermissions.wfPermissionAllowed && sAccess == Permissions.wfEnumPermissions.wfPermissionAllowed)
					return true;
				else if (sOldPermission == Permissions.wfEnumPermissions.wfPermissionAllowed && sAccess == Permissions.wfEnumPermissions.wfPermissionReadOnly)
					return true;

				// Active groups only, including nested ones, already quoted and comma-separated
				// for the IN lists below.
				sGroups = PermissionInfos.gsGetUserGroups(oClientInfo, sUserInitials, false, true);
				if (sGroups.bIsNotNullOrEmpty())
				{
					// A Permission=2 row for any of the user's groups refuses before any group
					// grant is looked at, so this refusal outranks a grant on another group.
					if(DataMethods.gbDBExists(oClientInfo, "Permission", "tsSecItemApprovals", " ItemID=" + lItemID.ToString() + " AND EntityID=" + lEntityID.ToString() + " AND UserName IN(" + sGroups + ") AND UserType=-1 AND Permission=2", PublicEnums.wfEnumDataSources.wfDataSourceData))
						return false;
				}
				
				// An Allowed user row still grants here, after the group refusal check, for
				// requests the branches above left open.
				if (sOldPermission == Permissions.wfEnumPermissions.wfPermissionAllowed)
					return true;
					
				if (sGroups.bIsNotNullOrEmpty())
				{
					sEntityItemQuery = " ItemID=" + lItemID.ToString() + " AND EntityID=" + lEntityID.ToString() + " AND UserName IN(" + sGroups + ") AND UserType=-1 ";
					// Allowed requests need a group row with Permission=1; any other request is
					// satisfied by Permission 3 or 1.
					if (sAccess == Permissions.wfEnumPermissions.wfPermissionAllowed)
						sEntityItemQuery += " AND Permission=1";
					else
						sEntityItemQuery += " AND (Permission=3 OR Permission=1)";

					if (DataMethods.gbDBExists(oClientInfo, "Permission", "tsSecItemApprovals", sEntityItemQuery, PublicEnums.wfEnumDataSources.wfDataSourceData))
					{
						return true;
					}
				}

				// When nothing above decided, an unowned item checked with bCheckCommonOwner
				// returns bOwnerDefault; every other case is refused.
				if(bCheckCommonOwner && (sOwner.bIsNullOrEmpty() || sOwner == "*"))
					return bOwnerDefault;
				else
					return false;
			}
		}


		// lUserType:
		//	0: single user
		//	-1: user group
		public static bool gbSetItemApproval(ClientInfo oClientInfo, int lEntityID, int lItemID, Permissions.wfEnumPermissions sAccess, string sUserInitials, int lUserType)
        {
			// Only admins or the exact owner of the item may write; otherwise the table is
			// untouched and false is returned.
			bool bAdmin = Permissions.gbIsAdminUser(oClientInfo);
			string sOwner;
			bool bItemOwner;

			sOwner = ItemApprovals.gsGetItemOwner(oClientInfo, lEntityID, lItemID);
			bItemOwner = (sOwner == oClientInfo.oClientProperties.sCurrentUser);

			if (bAdmin || bItemOwner)
			{
				string sEntityItemQuery = " ItemID=" + lItemID.ToString() + " AND EntityID=" + lEntityID.ToString() + " AND UserName=" + sUserInitials.gs2Sql() + " AND UserType=" + lUserType.ToString();
				// Updates the Permission of an existing row with the same item, entity, user name
				// and user type, and inserts a new row otherwise; true is returned either way.
				if(DataMethods.gbDBExists(oClientInfo, "ItemID", "tsSecItemApprovals", sEntityItemQuery, PublicEnums.wfEnumDataSources.wfDataSourceData))
					DataMethods2.glDBUpdate(oClientInfo, "tsSecItemApprovals", "Permission=" + DataTypeFunctions.glCInt(sAccess).ToString(), sEntityItemQuery);
				else
				{
					string sSqlInsert = "INSERT INTO tsSecItemApprovals (ItemID,EntityID,UserName,UserType,Permission) VALUES(" + lItemID.ToString() + "," + lEntityID.ToString() + "," + sUserInitials.gs2Sql() + "," + lUserType.ToString() + "," + DataTypeFunctions.glCInt(sAccess).ToString() + ")";
					DataMethods2.glDBExecute(oClientInfo, sSqlInsert);
				}

				return true;
			}
			else
				return false;
		}

		public static bool gbDeleteItemApproval(ClientInfo oClientInfo, int lEntityID, int lItemID, string sUserInitials)
		{
			bool bAdmin = Permissions.gbIsAdminUser(oClientInfo);
			string sOwner;
			bool bItemOwner;

			sOwner = ItemApprovals.gsGetItemOwner(oClientInfo, lEntityID, lItemID);
			bItemOwner = (sOwner == oClientInfo.oClientProperties.sCurrentUser);

			if (bAdmin || bItemOwner)
			{
				string sDeleteQuery;
				// This filter leaves out UserType, so a name holding both a user row and a group
				// row matches two rows.
				string sEntityItemQuery = "ItemID = " + lItemID.ToString() + " AND EntityID=" + lEntityID.ToString() + " AND UserName=" + sUserInitials.gs2Sql();
				// Deletes only when exactly one row matches; with zero or several matches nothing
				// is removed, yet the method still returns true for an admin or owner.
				if (DataMethods.glGetDBCount(oClientInfo, "tsSecItemApprovals", sEntityItemQuery, "*", PublicEnums.wfEnumDataSources.wfDataSourceData) == 1)
				{
					sDeleteQuery = "DELETE tsSecItemApprovals WHERE " + sEntityItemQuery;
					DataMethods2.glDBExecute(oClientInfo, sDeleteQuery);
				}

				return true;
			}
			else
				return false;
		}

		public static bool gbTransferItemApprovals(ClientInfo oClientInfo, int lEntityIDFrom, int lItemIDFrom, int lEntityIDTo, int lItemIDTo)
		{
			string sSql;
			Recordset rsItemApproval;
			string sUserName;
			int lUserType;
			Permissions.wfEnumPermissions sPermission;

			bool bAdmin = Permissions.gbIsAdminUser(oClientInfo);
			string sOwnerFrom;
			bool bItemOwnerFrom;
			string sOwnerTo;
			bool bItemOwnerTo;

			sOwnerFrom = ItemApprovals.gsGetItemOwner(oClientInfo, lEntityIDFrom, lItemIDFrom);
			bItemOwnerFrom = (sOwnerFrom == oClientInfo.oClientProperties.sCurrentUser);

			sOwnerTo = ItemApprovals.gsGetItemOwner(oClientInfo, lEntityIDTo, lItemIDTo);
			bItemOwnerTo = (sOwnerTo == oClientInfo.oClientProperties.sCurrentUser);

			// Requires admin rights, or ownership of both the source and the target item.
			if (bAdmin || (bItemOwnerFrom && bItemOwnerTo))
			{
				sSql = "ItemID=" + lItemIDFrom.ToString() + " AND EntityID=" + lEntityIDFrom.ToString();
				rsItemApproval = DataMethods.grsGetDBRecordset(oClientInfo, "UserName,UserType,Permission", "tsSecItemApprovals", sSql, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!rsItemApproval.EOF)
				{
					sUserName = rsItemApproval.get_Fields("UserName").sValue;
					lUserType = rsItemApproval.get_Fields("UserType").lValue;
					sPermission = (Permissions.wfEnumPermissions)rsItemApproval.get_Fields("Permission").lValue;
					// Each source row is written through gbSetItemApproval, which repeats the
					// admin or owner check for the target and updates or inserts, so target rows
					// with the same key are overwritten, other target rows stay, and source rows
					// are kept.
					ItemApprovals.gbSetItemApproval(oClientInfo, lEntityIDTo, lItemIDTo, sPermission, sUserName, lUserType);
					rsItemApproval.MoveNext();
				}
				rsItemApproval.Close();

				return true;
			}
			else
				return false;
		}
	}
}
