/*
 * Builds the visible nodes for one level of a menu tree read from tsMenuTree, keeping only rows
 * that pass edition, task, excluded-edition and add-in module checks. The same event object, whose
 * Nodes property is the returned collection, goes to the before event and the after event. The
 * parent node ID picks the level; otherwise the user data does, and the chosen root is saved as a
 * user preference.
 */
using System;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorraDor.FrontendSystem.Permission
{
	public class Workplace
	{

		
		public static Collection goGetMainTreeNodes(ClientInfo oClientInfo, string sParentNodeID, string sParentNodeData, string sUserData)
		{
			Collection oNodes = new Collection();
			AspTreeViewNode oNode = null;
			Recordset oRs = null;
			string sFilter;
			Boolean bAllowed, bEmpty;
			string sDescrTranslated;
			DynamicObject oTreeViewEventObj = new DynamicObject();

			oTreeViewEventObj.set_Prop("ParentNodeID", sParentNodeID);
			oTreeViewEventObj.set_Prop("ParentNodeData", sParentNodeData);
			oTreeViewEventObj.set_Prop("UserData", sUserData);
			oTreeViewEventObj.set_Prop("Nodes", oNodes);

			// If the before event returns false, the empty collection comes back and no query
			// runs.
			if (!SysEvents.gbRaiseBeforeEventObject(oClientInfo, "Workplace_Permissions", "MainTree", "", oTreeViewEventObj))
				return oNodes;

			try
			{
				// Parent ID wins over user data, and empty or "0" user data means the top level;
				// e.g. user data "42" loads the children of item 42 and saves "42".
				if (sParentNodeID.bIsNotNullOrEmpty())
					sFilter = "ItemParent = " + DataTools.gsStr2Sql(sParentNodeID);
				else if (sUserData.bIsNotNullOrEmpty() && sUserData != "0") 
				{
					sFilter = "ItemParent = " + DataTools.gsStr2Sql(sUserData);
					User.gbSetUserPreference(oClientInfo, "Workplace_TreeParent", sUserData, true, false);
				}
				else
                {
					sFilter = "ItemParent is null";
					User.gbSetUserPreference(oClientInfo, "Workplace_TreeParent", "0", true, false);
				}

				oRs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsMenuTree", sFilter, "", "ItemIndex", PublicEnums.wfEnumDataSources.wfDataSourceData);

				while (!oRs.EOF)
				{
					// A row passes only if its Edition matches, the user holds task "WorkPlace_"
					// plus ItemID, and, unless NotEdition is "*", NotEdition does not match.
					bAllowed = false;

					if (Editions.gbCheckUserEditions(oClientInfo, oRs.get_Item("Edition").sValue))
					{
						if (Permissions.gbCheckTaskPermission(oClientInfo, "WorkPlace_" + oRs.get_Item("ItemID").sValue, "")) 
						{
							bAllowed = true;

							if (oRs.get_Item("NotEdition").sValue != "*")
								if (Editions.gbCheckUserEditions(oClientInfo, oRs.get_Item("NotEdition").sValue)) //NotEdition
									bAllowed = false;
						}
					}

					if (bAllowed)
					{
						// Rows tied to a partner or module also need module permission.
						if (oRs.get_Item("PartnerID").sValue.bIsNotNullOrEmpty() || oRs.get_Item("ModuleID").sValue.bIsNotNullOrEmpty())
						{
							if (!AddInModules.gbModulePermission(oClientInfo, oRs.get_Item("PartnerID").sValue, oRs.get_Item("ModuleID").sValue, ""))
								bAllowed = false;
						}
					}

					if (bAllowed)
					{
						bEmpty = oRs.get_Item("ItemCommand").sValue.bIsNullOrEmpty();
						sDescrTranslated = Dictionary.gsTranslate(oClientInfo, oRs.get_Item("ItemDescription").sValue);

						oNode = new AspTreeViewNode(oRs.get_Item("ItemID").sValue, sDescrTranslated, bEmpty, true);

						// Only rows with a command get data (command, ID and window mode joined by
						// "$;$", then XML-encoded) and an icon path built from IconID.
						if (!bEmpty)
						{
							oNode.sData = oRs.get_Item("ItemCommand").sValue + "$;$" + oRs.get_Item("ItemId").sValue + "$;$" + oRs.get_Item("WindowMode").lValue;

							oNode.sData = XmlFunctions.gsXMLEncode(oNode.sData);

							oNode.sImage = oClientInfo.sWebPageRoot + "/images/tasks/task_main_" + oRs.get_Item("IconID").lValue + ".gif";
						}

						oNodes.Add(oNode, oRs.get_Item("ItemID").sValue, -1, -1);
					}

					oRs.MoveNext();
				}

				oRs.Close();

				SysEvents.gbRaiseAfterEventObject(oClientInfo, "Workplace_Permissions", "MainTree", "", oTreeViewEventObj);

				return oNodes;
			}
			catch (Exception e)
			{
				// Any failure is wrapped in dorraDorException, and the after event then does not
				// fire.
				throw new dorraDorException(e);
			}
		}
	}
}
