/*
 * Builds the node collections for two permission tree views: one of entities and their methods,
 * the other of workplace menu items read from tsMenuTree. Both methods pass a DynamicObject
 * holding the parent node ID, parent data, user data and the node collection to a before event and
 * an after event, and return the empty collection early when the before event answers false. Each
 * reads one recordset to EOF, adds an AspTreeViewNode per accepted row with XML-encoded sData,
 * closes the recordset, and stores the tree level being shown as a user preference.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.FrontendSystem.AspTools;

namespace dorraDor.FrontendSystem.Permission
{
	public class EntityMethods
	{
		/// <summary>
		/// With a parent entity name this returns that entity's methods as leaf nodes, and with
		/// none it returns the entities as top-level nodes. For entity A and method B, the node ID
		/// is A_B and sData is A$;$B before XML encoding.
		/// </summary>
		public static Collection goGetMainTreeNodes(ClientInfo oClientInfo, string sParentNodeID, string sParentNodeData, string sUserData)
		{
			AspTreeViewNode Node;
			Collection colNodes= new Collection();
			Recordset rsData;
			string sCondition;
			bool bNodeExpandable;
			string sDesc;

            DynamicObject d = new DynamicObject();
            d.set_Prop("ParentNodeID", sParentNodeID);
			d.set_Prop("ParentNodeData", sParentNodeData);
			d.set_Prop("UserData", sUserData);
			d.set_Prop("Nodes", colNodes);

			// When the before event vetoes, no query runs, no preference is written and no after
			// event is raised.
			if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Entity_Permissions", "MainTree", "", d)== false) return colNodes;

			if (sParentNodeID.bIsNotNullOrEmpty())
			{
				sCondition = "tsEntityMethods.EntityName = " + DataTools.gsStr2Sql(sParentNodeID);
				User.gbSetUserPreference(oClientInfo, "Entity_Permissions_TreeParent", sUserData, true, false);
				rsData = DataMethods.grsGetDBRecordset(oClientInfo, "tsEntityMethods.EntityName,MethodName,MethodDesc, tsEntityMethods.Edition","tsEntityMethods LEFT JOIN tsEntities ON tsEntities.EntityName=tsEntityMethods.EntityName ", sCondition, "","");
				if (rsData.EOF == false) DataTools.gbReOrderRs(ref rsData, 2);
				while (rsData.EOF == false)
				{
					// Methods whose Edition fails the database edition check are left out, but the
					// cursor still advances below.
					if (Editions.gbCheckDBEditions(oClientInfo, rsData["Edition"].sValue))
					{
						bNodeExpandable = false;
						sDesc = Dictionary.gsTranslate(oClientInfo, rsData["MethodDesc"].sValue);
						Node = new AspTreeViewNode(rsData["EntityName"].sValue + "_" + rsData["MethodName"].sValue , sDesc, bNodeExpandable, true);
						Node.sData = rsData["EntityName"].sValue + "$;$" + rsData["MethodName"].sValue;
						Node.sData = XmlFunctions.gsXMLEncode(Node.sData);
						colNodes.Add(Node, "", -1, -1);
					}
					rsData.MoveNext();
				}
				rsData.Close();
			}
			else
			{
				// Only entities with at least one row in tsEntityMethods are listed.
				sCondition = "Exists(Select MethodDesc FROM tsEntityMethods WHERE tsEntityMethods.EntityName = tsEntities.EntityName)";
				rsData = DataMethods.grsGetDBRecordset(oClientInfo, "EntityName,ItemDescription","tsEntities ", sCondition, "","");
				if (rsData.EOF == false) DataTools.gbReOrderRs(ref rsData, 1);
				while (rsData.EOF == false)
				{
					// Expandability comes from a separate existence query for each entity row.
					bNodeExpandable = DataMethods.gbDBExists (oClientInfo, "*", "tsEntityMethods", "EntityNAme=" + DataTools.gsStr2Sql(rsData["EntityName"].sValue));
					sDesc = Dictionary.gsTranslate(oClientInfo, rsData["ItemDescription"].sValue);
					Node = new AspTreeViewNode(rsData["EntityName"].sValue, sDesc, bNodeExpandable, true);
					Node.sData = rsData["EntityName"].sValue;
					Node.sData = XmlFunctions.gsXMLEncode(Node.sData);
					colNodes.Add(Node, "", -1, -1);
					rsData.MoveNext();
				}
				rsData.Close();
				// "0" marks the root level in the stored preference.
				User.gbSetUserPreference(oClientInfo, "Entity_Permissions_TreeParent", "0", true, false);
			}
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "Entity_Permissions", "MainTree", "", d);
			return colNodes;
		}

		/// <summary>
		/// Picks the parent level in this order: sParentNodeID, then sUserData unless it is empty
		/// or "0", then the root rows where ItemParent is null. Only the sUserData and root cases
		/// update the Workplace_TreeParent preference. Rows come ordered by ItemIndex.
		/// </summary>
		public static Collection goGetMainTreeNodes1(ClientInfo oClientInfo, string sParentNodeID, string sParentNodeData, string sUserData)
		{
			AspTreeViewNode Node;
			Collection colNodes= new Collection();
			Recordset rsData;
			string sCondition;
			bool bAllowTask, bIsLeaf;
			string sDesc;


            DynamicObject d = new DynamicObject();
            d.set_Prop("ParentNodeID", sParentNodeID);
			d.set_Prop("ParentNodeData", sParentNodeData);
			d.set_Prop("UserData", sUserData);
			d.set_Prop("Nodes", colNodes);

			if (SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Workplace_Permissions", "MainTree", "", d)== false) return colNodes;

			if (sParentNodeID.bIsNotNullOrEmpty()) sCondition = "ItemParent = " + DataTools.gsStr2Sql(sParentNodeID);
			else if (sUserData.bIsNotNullOrEmpty() && sUserData != "0")
			{
				sCondition = "ItemParent = " + DataTools.gsStr2Sql(sUserData);
				User.gbSetUserPreference(oClientInfo, "Workplace_TreeParent", sUserData, true, false);
			}
			else
			{
				sCondition = "ItemParent is null";
				User.gbSetUserPreference(oClientInfo, "Workplace_TreeParent", "0", true, false);
			}

			rsData = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsMenuTree", sCondition, "", "ItemIndex");
			while (rsData.EOF == false)
			{
				// A row is kept only if the user's editions match Edition, the task permission
				// "WorkPlace_" plus ItemID is granted, and, unless NotEdition is "*", the user's
				// editions do not match NotEdition.
				bAllowTask = false; 
				if (Editions.gbCheckUserEditions(oClientInfo, rsData["Edition"].sValue) == true)
				{
					if (dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oClientInfo, "WorkPlace_" + rsData["ItemID"].sValue, "") == true)
					{
						bAllowTask = true ;
						if (rsData["NotEdition"].sValue != "*")
						{
							if (Editions.gbCheckUserEditions(oClientInfo, rsData["NotEdition"].sValue) ==true)
								bAllowTask = false;
						}
					}
				}
				// The module permission check applies only when the row names a partner or a
				// module.
				if (bAllowTask == true && (rsData["PartnerID"].sValue.bIsNotNullOrEmpty() || rsData["ModuleID"].sValue.bIsNotNullOrEmpty()))
				{
					if (AddInModules.gbModulePermission(oClientInfo, rsData["PartnerID"].sValue, rsData["ModuleID"].sValue,"")==false ) bAllowTask = false;
				}

				if (bAllowTask == true)
				{
					// Rows with an empty ItemCommand get no sData and no image.
					bIsLeaf = rsData["ItemCommand"].sValue.bIsNullOrEmpty();
					sDesc = Dictionary.gsTranslate(oClientInfo, rsData["ItemDescription"].sValue);
					Node = new AspTreeViewNode(rsData["ItemID"].sValue, sDesc, bIsLeaf, true);
					if (bIsLeaf == false)
					{
						// With command X, ItemId 5 and WindowMode 1, sData is X$;$5$;$1 before
						// encoding. IconID 3 gives the image images/tasks/task_main_3.gif under
						// the web page root.
						Node.sData = rsData["ItemCommand"].sValue + "$;$" + rsData["ItemId"].sValue + "$;$" + rsData["WindowMode"].lValue.ToString();
						Node.sData = XmlFunctions.gsXMLEncode(Node.sData);
						Node.sImage = oClientInfo.sWebPageRoot + "/images/tasks/task_main_" + rsData["IconID"].lValue.ToString() + ".gif";
					}
					colNodes.Add(Node, "", -1, -1);
				}
				rsData.MoveNext();
			}
			rsData.Close();
				
				
			SysEvents.gbRaiseAfterEventObject(oClientInfo, "Workplace_Permissions", "MainTree", "", d);
			return colNodes;
		}
	}
}
