/*
 * Fills tsTempComponentProductUsage for the current user so that FinalProductUsage can report it.
 * bOpenServerProcess clears the user's old rows. bGetItemList turns a product ID into the IDs of
 * the components in its type 1 or 2 positions with variant 0. bProcessItem inserts each listed
 * component, recursively adds every component that uses it, and then flags the listed one as
 * directly contained.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Reporting.ManufacturingBaseLists
{
	/// <summary>
	/// Prozess für die Ermittlung der Teileverwendung in Endprodukten.
	/// </summary>
	public class ProcessFinalProductUsage : IServerProcess
	{
		#region IServerProcess
		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			return true;
		}

		/// <summary>
		/// sParams is parsed as the product ID. Positions with components 5, 8 and 9 give "5;8;9";
		/// no positions give an empty list, and the method still returns true.
		/// </summary>
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			FastString csBuffer = new FastString();
			Recordset rst;
			int lProductID;
			bool bFirstItem = true;

			lProductID = DataTypeFunctions.glCInt(sParams);
			rst = DataMethods.grsGetDBRecordset(oClientInfo, "ComponentID", "tdComponentPos", "ReferenceKeyID=" + lProductID + " AND ReferenceKeyVariantID=0 AND ComponentPosTypeID IN (1,2)");
			while (!rst.EOF)
			{
				// Writes a separator before every item except the first.
				if (bFirstItem)
					bFirstItem = false;
				else
					csBuffer.bAppend(";");

				csBuffer.bAppend(rst.get_Item("ComponentID").lValue);

				rst.MoveNext();
			}
			sItemList = csBuffer.sString;

			return true;
		}

		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			// Deletes only the current user's earlier results, so rows belonging to other users
			// are untouched.
			DataMethods2.glDBDelete(oClientInfo, "tsTempComponentProductUsage", "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql());
			return true;
		}

		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			// The component and everything above it are added first, and a false result from that
			// walk ends the item.
			if (!mbAddComponent(oClientInfo, DataTypeFunctions.glCInt(sItemID)))
				return (false);

			// Only IDs from the item list get IsDirectIn=-1; components reached through recursion
			// are not updated here.
			DataMethods2.glDBUpdate(oClientInfo, "tsTempComponentProductUsage", "IsDirectIn=-1", "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + " AND ComponentID=" + DataTypeFunctions.glCInt(sItemID));
			return (true);
		}
		#endregion IServerProcess

		#region private
		/// <summary>
		/// Inserts the component once per user, using the existence check to skip duplicates. It
		/// then reads the component's product and recurses into every component with a type 1 or 2
		/// position referencing that product, in any variant. This walks upward to every bill of
		/// material that contains the part. The method can only return false when a recursive call
		/// does, and no step creates a false result itself.
		/// </summary>
		private bool mbAddComponent(ClientInfo oClientInfo, int lComponentID)
		{
			if (!DataMethods.gbDBExists(oClientInfo, "*", "tsTempComponentProductUsage", "UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + " AND ComponentID=" + lComponentID))
				DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTempComponentProductUsage(UserInitials,ComponentID)VALUES(" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() + "," + lComponentID + ")");

			int lProductID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdComponents", "ComponentID=" + lComponentID);
			Recordset rst = DataMethods.grsGetDBRecordset(oClientInfo, "ComponentID", "tdComponentPos", "ReferenceKeyID=" + lProductID + " AND ComponentPosTypeID IN (1,2)");
			while (!rst.EOF)
			{
				if (!mbAddComponent(oClientInfo, rst.get_Item("ComponentID").lValue))
					return (false);
				rst.MoveNext();
			}
			return (true);
		}
		#endregion private
	}
}
