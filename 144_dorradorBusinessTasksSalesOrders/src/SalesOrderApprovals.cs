/*
 * Runs the approval workflow for sales orders. It picks an approval scheme for an order from
 * configured rules and finds the next level that the order's net value reaches. It checks whether
 * a user may approve that level, then sends, approves or denies the order with a save, a task, an
 * optional mail and a state-log entry. Almost every step first raises a before event whose handler
 * can supply the result and skip the built-in lookup. The shared state is the order's ApprovalID
 * and ApprovalLevelID properties, where level 0 means no level has been approved yet; each action
 * refreshes ApprovalID before checking permission, because the level and permission lookups read
 * those properties.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorraDor.FrontendSystem.Permission;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;
using wfEnumErrorTypes = dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes;

namespace dorrador.BusinessTasks.Sales.Orders
{
	/// <summary>
	/// All members are static and keep no state between calls; everything is read from and written
	/// to the order's member properties and the database.
	/// </summary>
	public class SalesOrderApprovals
	{
		/// <summary>
		/// Returns 0 for a null order without raising the event; otherwise the handler's value
		/// wins, and else the scheme is matched from the order's type, project, cost center, cost
		/// objective and manual order state.
		/// </summary>
		public static int glGetApprovalID(ClientInfo oClientInfo, SalesOrder oOrder)
		{
			int glGetApprovalID = 0;
			if (oOrder == null) return glGetApprovalID;
			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetApprovalIDOrder", "", args);
			// The value is tested as a string and read as an integer, so a handler that sets "0"
			// still counts as a result and yields 0 instead of falling through to the rule match.
			if (args.get_sProp("ApprovalID", "").bIsNotNullOrEmpty())
			{
				return args.get_lProp("ApprovalID", 0);
			}

			glGetApprovalID = mlGetApprovalID(oClientInfo, oOrder.oMember.get_lProp("OrderType", 0), oOrder.oMember.get_lProp("ProjectID", 0), oOrder.oMember.get_lProp("CostCenter", 0), oOrder.oMember.get_lProp("CostObjective", 0), oOrder.oMember.get_lProp("ManualOrderState", 0));

			return glGetApprovalID;
		}

		/// <summary>
		/// Lets a handler answer from the ID alone before any load; otherwise it loads the order
		/// and defers to the overload that takes an order, returning 0 when the load fails.
		/// </summary>
		public static int glGetApprovalID(ClientInfo oClientInfo, int lOrderID)
		{
			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("OrderID", lOrderID);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetApprovalID", "", args);
			if (args.get_sProp("ApprovalID", "").bIsNotNullOrEmpty())
			{
				return args.get_lProp("ApprovalID", 0);
			}

			SalesOrder oOrder = new SalesOrder();
			if (!oOrder.gbLoad(oClientInfo, lOrderID, true)) return 0;
			return SalesOrderApprovals.glGetApprovalID(oClientInfo, oOrder);
		}

		/// <summary>
		/// Finds the next level above the current ApprovalLevelID that the order's value reaches,
		/// or 0 when no further level applies, which callers treat as fully approved or as needing
		/// no approval.
		/// </summary>
		public static int glGetNextLevelID(ClientInfo oClientInfo, SalesOrder oOrder)
		{
			int lLevelID;
			decimal cLimit;
			decimal cOrderSum;
			Sys.Data.Recordset rs;
			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetNextLevelID", "", args);
			if (args.get_sProp("LevelID", "").bIsNotNullOrEmpty())
			{
				return args.get_lProp("LevelID", 0);
			}

			lLevelID = oOrder.oMember.get_lProp("ApprovalLevelID", 0);
			// The net value (gross minus tax) is converted with the order's booking date, currency
			// unit and rate, so it is compared with the level thresholds in the converted
			// currency.
			cOrderSum = Currencies.gcCurrConvert(oClientInfo, oOrder.oMember["OrderSumGross", decimal.Zero] - oOrder.oMember["TaxSum", decimal.Zero], oOrder.oMember.get_dtProp("BookingDate", DateTime.MinValue), oOrder.oMember.get_sProp("CurrUnit", ""), oOrder.oMember.get_dProp("CurrRate", 0.0), "", 0.0, true);

			// With no level approved yet, a limit of -1 admits every level with a threshold of 0
			// or more; otherwise only levels priced above the current level's threshold remain.
			if (lLevelID == 0)
				cLimit = -1;
			else
				cLimit = DataMethods.gcGetDBValue(oClientInfo, "OrderValue", "tdOrderApprovalLevels", "LevelID=" + lLevelID, 0, wfEnumDataSources.wfDataSourceData);

			// Rows are ordered by OrderValue, so the first row is the lowest threshold still open.
			// Example: levels 5 at 1000 and 6 at 5000, order net 3000: from level 0 the first row
			// is 1000, which 3000 reaches, giving 5; from level 5 the first row is 5000, and 3000
			// is below it, giving 0.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "LevelID,OrderValue", "tdOrderApprovalLevels", "ApprovalID=" + oOrder.oMember.get_lProp("ApprovalID", 0) + " AND InActive=0 AND OrderValue>" + Sys.Tools.DataTypeFunctions.Str(cLimit), "", "OrderValue", wfEnumDataSources.wfDataSourceData);
			if (rs.EOF) return 0;
			// Only the lowest remaining level is tested, so an order that does not reach it gets 0
			// even when other levels exist.
			if (cOrderSum < rs.get_Item("OrderValue").cValue) return 0;

			return rs.get_Item("LevelID").lValue;

		}

		public static bool gbGetApprovalPermission(ClientInfo oClientInfo, SalesOrder oOrder)
		{
			return SalesOrderApprovals.gbGetApprovalPermission(oClientInfo, oOrder, oClientInfo.oClientProperties.sCurrentUser);
		}

		/// <summary>
		/// Computes the level first so that the event handler receives it, then checks in order:
		/// the own-user ban, the level's named user, the user's groups, and finally the level's
		/// user list.
		/// </summary>
		public static bool gbGetApprovalPermission(ClientInfo oClientInfo, SalesOrder oOrder, string sUser)
		{
			int lLevelID = SalesOrderApprovals.glGetNextLevelID(oClientInfo, oOrder);
			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);
			args.set_Prop("LevelID", lLevelID);
			args.set_Prop("User", sUser);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetApprovalPermission", "", args);
			if (args.get_sProp("HasPermission", "").bIsNotNullOrEmpty())
			{
				return Sys.Tools.DataTypeFunctions.gbCBool(args.get_sProp("HasPermission", ""));
			}

			int lApprovalID = oOrder.oMember.get_lProp("ApprovalID", 0);
			// When the scheme forbids the own user, this ban runs before any grant below, so it
			// overrides even a user named on the level.
			if (DataMethods.gbGetDBValue(oClientInfo, "ForbidOwnUser", "tdOrderApprovals", "ApprovalID=" + lApprovalID, false, wfEnumDataSources.wfDataSourceData))
			{
				int lApprovalLevelID = oOrder.oMember.get_lProp("ApprovalLevelID", 0);
				// At level 0 the banned user is the order's UserName; at a later level it is the
				// user of the newest state-log entry for this order with AreaID 0, ActionType 2
				// and the current level.
				if (lApprovalLevelID == 0)
				{
					if (sUser == oOrder.oMember.get_sProp("UserName", "")) return false;
				}
				else
				{
					int lLogID = DataMethods.glGetDBValue(oClientInfo, "MAX(LogID)", "tdOrderStateLog", "OrderID=" + oOrder.lOrderID + " AND AreaID=0 AND ActionType=2 AND ApprovalLevelID=" + lApprovalLevelID, 0, wfEnumDataSources.wfDataSourceData);
					if (sUser == DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdOrderStateLog", "LogID=" + lLogID, "", wfEnumDataSources.wfDataSourceData))
						return false;
				}
			}

			// A user named directly on the level is granted without checking groups or lists.
			if (sUser == DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdOrderApprovalLevels", "LevelID=" + lLevelID, "", wfEnumDataSources.wfDataSourceData)) return true;

			// The group list is inserted as is into an IN clause, so it is expected in SQL list
			// form; an empty list skips the group check.
			string sUserGroups = dorrador.Sys.Permissions.PermissionInfos.gsGetUserGroups(oClientInfo, sUser, false, true);
			if (!String.IsNullOrEmpty(sUserGroups))
			{
				if (DataMethods.gbDBExists(oClientInfo, "LevelID", "tdOrderApprovalLevelUserGroups", "LevelID=" + lLevelID + " AND UserGroup IN (" + sUserGroups + ")", wfEnumDataSources.wfDataSourceData))
					return true;
			}

			// The user name is passed through gsStr2Sql here, unlike the group list above, because
			// it is compared as a single string literal.
			return DataMethods.gbDBExists(oClientInfo, "LevelID", "tdOrderApprovalLevelUsers", "LevelID=" + lLevelID + " AND UserName=" + DataTools.gsStr2Sql(sUser), wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Builds a semicolon-separated list of everyone who may approve the next level: the
		/// level's named user, then its listed users, then the members of its groups, resolved
		/// recursively.
		/// </summary>
		public static string gsGetApprovalUsers(ClientInfo oClientInfo, SalesOrder oOrder)
		{
			int lLevelID = SalesOrderApprovals.glGetNextLevelID(oClientInfo, oOrder);
			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);
			args.set_Prop("LevelID", lLevelID);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetApprovalUsers", "", args);
			if (args.get_sProp("Users", "").bIsNotNullOrEmpty())
			{
				return args.get_sProp("Users", "");
			}

			string sRes, sUserName, sGroup;
			Sys.Data.Recordset rs;
			sRes = DataMethods.gsGetDBValue(oClientInfo, "UserName", "tdOrderApprovalLevels", "LevelID=" + lLevelID, "", wfEnumDataSources.wfDataSourceData);

			rs = DataMethods.grsGetDBRecordset(oClientInfo, "UserName", "tdOrderApprovalLevelUsers", "LevelID=" + lLevelID, "", "", wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF)
			{
				sUserName = rs.get_Item("UserName").sValue;
				// InStr with a start of -1 and true searches the whole result case-insensitively;
				// a name is appended only when it is not found anywhere in the text collected so
				// far.
				if (Sys.Tools.StringFunctions.InStr(-1, sRes, sUserName, true) == 0)
					sRes += ";" + sUserName;
				rs.MoveNext();
			}

			rs = DataMethods.grsGetDBRecordset(oClientInfo, "UserGroup", "tdOrderApprovalLevelUserGroups", "LevelID=" + lLevelID, "", "", wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF)
			{
				sGroup = rs.get_Item("UserGroup").sValue;
				Sys.Data.Recordset rsUsers = dorraDor.FrontendSystem.Permission.ToolFunctions.grsGetRecursiveGroupUsers(oClientInfo, sGroup);
				while (!rsUsers.EOF)
				{
					// Group members are read from the UserInitials column, whereas the level
					// tables use UserName.
					sUserName = rsUsers.get_Item("UserInitials").sValue;
					if (Sys.Tools.StringFunctions.InStr(-1, sRes, sUserName, true) == 0)
						sRes += ";" + sUserName;
					rsUsers.MoveNext();
				}
				rs.MoveNext();
			}
			return sRes;
		}

		/// <summary>
		/// Returns false before any event is raised when no next level exists; otherwise the
		/// handler's answer or the level's NeedsApproval flag decides.
		/// </summary>
		public static bool gbNeedsApproval(ClientInfo oClientInfo, SalesOrder oOrder)
		{
			int lLevelID = SalesOrderApprovals.glGetNextLevelID(oClientInfo, oOrder);
			if (lLevelID == 0) return false;

			var args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);
			args.set_Prop("LevelID", lLevelID);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "NeedsApproval", "", args);
			if (args.get_sProp("NeedsApproval", "").bIsNotNullOrEmpty())
			{
				return Sys.Tools.DataTypeFunctions.gbCBool(args.get_sProp("NeedsApproval", ""));
			}

			return DataMethods.gbGetDBValue(oClientInfo, "NeedsApproval", "tdOrderApprovalLevels", "LevelID=" + lLevelID, false, wfEnumDataSources.wfDataSourceData);
		}

		/// <summary>
		/// Sends the order to sUserName for approval. The permission check is made for that
		/// recipient, not for the current user, so the send fails unless the recipient may approve
		/// the next level.
		/// </summary>
		public static bool gbSendOrder(ClientInfo oClientInfo, SalesOrder oOrder, string sComment, string sUserName)
		{
			int lApprovalID = SalesOrderApprovals.glGetApprovalID(oClientInfo, oOrder);
			// A changed scheme resets the level to 0, which restarts the chain at the scheme's
			// lowest level.
			if (oOrder.oMember.get_lProp("ApprovalID", 0) != lApprovalID)
			{
				oOrder.oMember.set_Prop("ApprovalID", lApprovalID);
				oOrder.oMember.set_Prop("ApprovalLevelID", 0);
			}

			if (!SalesOrderApprovals.gbGetApprovalPermission(oClientInfo, oOrder, sUserName))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Dieser Benutzer ist zur Freigabe nicht berechtigt."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			// Stores -1 under the Sales/OrderStateLog/Approval session key before the save runs,
			// so the value is already cached when the save starts.
			oClientInfo.oSessionCache.gbSetValue("Sales", "OrderStateLog", "Approval", -1);
			oOrder.oMember.set_Prop("ApprovalText", sComment);
			// A return of 0 means the save failed; the order's Message property carries the reason
			// into the error list.
			if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false) == 0)
			{
				oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("Message", ""), "", wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			int lLevelID = SalesOrderApprovals.glGetNextLevelID(oClientInfo, oOrder);
			// Returns true without a task, mail or log entry when the saved order has no next
			// level left.
			if (lLevelID == 0) return true;

			string sSubject, sContent, sEmailTo, sEmailFrom;
			// In the subject template, $1 becomes the order type description and $2 the matchcode;
			// in the long text, $0 becomes the comment, and the comment alone is used when no long
			// text is configured.
			sSubject = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderApproval_Text");
			sSubject = Sys.Tools.StringFunctions.Replace(sSubject, "$1", oOrder.oMember.get_sProp("OrderTypeDesc", ""), true);
			sSubject = Sys.Tools.StringFunctions.Replace(sSubject, "$2", oOrder.oMember.get_sProp("Matchcode", ""), true);
			sContent = GeneralProperties.gsGetGeneralPropertyMemo(oClientInfo, "OrderApproval_TextLong");
			if (String.IsNullOrEmpty(sContent))
				sContent = sComment;
			else
				sContent = Sys.Tools.StringFunctions.Replace(sContent, "$0", sComment, true);

			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);
			args.set_Prop("Subject", sSubject);
			args.set_Prop("Body", sContent);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetSendTexts", "", args);
			// The texts are read back after the event, so a handler can rewrite them; one that
			// removes them leaves them empty.
			sSubject = args.get_sProp("Subject", "");
			sContent = args.get_sProp("Body", "");

			// The task goes to the recipient and is linked to the order through the SalesOrders
			// entity and the OrderID.
			Tasks.glCreateEntityTask(oClientInfo, sSubject, sUserName, "SalesOrders", oOrder.oMember.get_lProp("OrderID", 0), sContent);

			// Mail is sent only when the level has SendMail set; the sender falls back to the
			// address returned for an empty user name, and nothing is sent unless both addresses
			// are non-empty.
			if (DataMethods.gbGetDBValue(oClientInfo, "SendMail", "tdOrderApprovalLevels", "LevelID=" + lLevelID, false, wfEnumDataSources.wfDataSourceData))
			{
				sEmailFrom = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderApproval_EMailFrom");
				sEmailTo = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, sUserName);
				if (String.IsNullOrEmpty(sEmailFrom)) sEmailFrom = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, "");

				if (sEmailFrom.bIsNotNullOrEmpty() && sEmailTo.bIsNotNullOrEmpty())
				{
					var mailArgs = new dorrador.BusinessTasks.Base.MailTools.SaveMailParams();
					mailArgs.sTo = sEmailTo;
					mailArgs.sFrom = sEmailFrom;
					mailArgs.sSubject = sSubject;
					mailArgs.sContent = sContent;
					mailArgs.lContentType = 1;
					mailArgs.bSend = true;
					dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, mailArgs);
				}
			}

			OrderStateLog oLog = new OrderStateLog(oClientInfo);
			oLog.bInit(oOrder);
			// Records the recipient as the second user of the log entry for the send action.
			oLog.sUserName2 = sUserName;
			oLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionApprovalSend);
			return true;
		}

		/// <summary>
		/// Approves the next level as the current user. It advances ApprovalLevelID, saves and
		/// logs, and it notifies the order's creator only when this was the last level.
		/// </summary>
		public static bool gbApproveOrder(ClientInfo oClientInfo, SalesOrder oOrder, string sComment)
		{
			int lApprovalID, lLevelID;
			lApprovalID = SalesOrderApprovals.glGetApprovalID(oClientInfo, oOrder);
			if (oOrder.oMember.get_lProp("ApprovalID", 0) != lApprovalID)
			{
				oOrder.oMember.set_Prop("ApprovalID", lApprovalID);
				oOrder.oMember.set_Prop("ApprovalLevelID", 0);
			}

			if (!gbGetApprovalPermission(oClientInfo, oOrder))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Sie sind zur Freigabe nicht berechtigt."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			lLevelID = glGetNextLevelID(oClientInfo, oOrder);
			// When there is no next level, it returns true without saving, logging or notifying.
			if (lLevelID == 0) return true;

			// Advancing the level before the save makes the save and the log entry record the
			// level just approved.
			oOrder.oMember.set_Prop("ApprovalLevelID", lLevelID);

			oClientInfo.oSessionCache.gbSetValue("Sales", "OrderStateLog", "Approval", -1);
			oOrder.oMember.set_Prop("ApprovalText", sComment);
			if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false) == 0)
			{
				oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("Message", ""), "", wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			OrderStateLog oLog = new OrderStateLog(oClientInfo);
			oLog.bInit(oOrder);
			oLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionApprovalOK);

			// This recomputes from the new level; a non-zero result means more levels remain, and
			// no one is notified yet.
			if (SalesOrderApprovals.glGetNextLevelID(oClientInfo, oOrder) != 0) return true;

			string sSubject, sContent, sEmailTo, sEmailFrom;
			// Builds the texts the same way as a send, with the approval-OK templates and the
			// GetOKTexts event, and addresses them to the order's UserName.
			sSubject = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderApproval_TextOK");
			sSubject = Sys.Tools.StringFunctions.Replace(sSubject, "$1", oOrder.oMember.get_sProp("OrderTypeDesc", ""), true);
			sSubject = Sys.Tools.StringFunctions.Replace(sSubject, "$2", oOrder.oMember.get_sProp("Matchcode", ""), true);
			sContent = GeneralProperties.gsGetGeneralPropertyMemo(oClientInfo, "OrderApproval_TextOKLong");
			if (String.IsNullOrEmpty(sContent))
				sContent = sComment;
			else
				sContent = Sys.Tools.StringFunctions.Replace(sContent, "$0", sComment, true);

			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);
			args.set_Prop("Subject", sSubject);
			args.set_Prop("Body", sContent);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetOKTexts", "", args);
			sSubject = args.get_sProp("Subject", "");
			sContent = args.get_sProp("Body", "");

			Tasks.glCreateEntityTask(oClientInfo, sSubject, oOrder.oMember.get_sProp("UserName", ""), "SalesOrders", oOrder.oMember.get_lProp("OrderID", 0), sContent);

			// lLevelID is the level just approved, so that level's SendMail flag decides whether
			// the final mail goes out.
			if (DataMethods.gbGetDBValue(oClientInfo, "SendMail", "tdOrderApprovalLevels", "LevelID=" + lLevelID, false, wfEnumDataSources.wfDataSourceData))
			{
				sEmailFrom = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderApproval_EMailFrom");
				sEmailTo = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName", ""));
				if (String.IsNullOrEmpty(sEmailFrom)) sEmailFrom = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, "");

				if (sEmailFrom.bIsNotNullOrEmpty() && sEmailTo.bIsNotNullOrEmpty())
				{
					var mailArgs = new dorrador.BusinessTasks.Base.MailTools.SaveMailParams();
					mailArgs.sTo = sEmailTo;
					mailArgs.sFrom = sEmailFrom;
					mailArgs.sSubject = sSubject;
					mailArgs.sContent = sContent;
					mailArgs.lContentType = 1;
					mailArgs.bSend = true;
					dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, mailArgs);
				}
			}
			return true;
		}

		/// <summary>
		/// Denies the next level as the current user. It resets ApprovalLevelID to 0, saves,
		/// notifies the order's creator and logs the denied level.
		/// </summary>
		public static bool gbDenyOrder(ClientInfo oClientInfo, SalesOrder oOrder, string sComment)
		{
			int lApprovalID = SalesOrderApprovals.glGetApprovalID(oClientInfo, oOrder);
			// Unlike send and approve, a changed scheme here updates ApprovalID without resetting
			// the level.
			if (oOrder.oMember.get_lProp("ApprovalID", 0) != lApprovalID)
				oOrder.oMember.set_Prop("ApprovalID", lApprovalID);

			if (!SalesOrderApprovals.gbGetApprovalPermission(oClientInfo, oOrder))
			{
				oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Sie sind zur Freigabe nicht berechtigt."), "", wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			int lLevelID = glGetNextLevelID(oClientInfo, oOrder);
			// When there is no next level, it returns true with nothing saved, sent or logged.
			if (lLevelID == 0) return true;

			// Setting the level to 0 means the next send starts again at the scheme's lowest
			// level.
			oOrder.oMember.set_Prop("ApprovalLevelID", 0);

			oClientInfo.oSessionCache.gbSetValue("Sales", "OrderStateLog", "Approval", -1);
			oOrder.oMember.set_Prop("ApprovalText", sComment);
			if (SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oOrder, false) == 0)
			{
				oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("Message", ""), "", wfEnumErrorTypes.wfErrorTypeError, 0);
				return false;
			}

			string sSubject, sContent, sEmailTo, sEmailFrom;
			// Uses the deny templates and the GetDenyTexts event, with the same placeholder rules
			// as a send.
			sSubject = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderApproval_TextDeny");
			sSubject = Sys.Tools.StringFunctions.Replace(sSubject, "$1", oOrder.oMember.get_sProp("OrderTypeDesc", ""), true);
			sSubject = Sys.Tools.StringFunctions.Replace(sSubject, "$2", oOrder.oMember.get_sProp("Matchcode", ""), true);
			sContent = GeneralProperties.gsGetGeneralPropertyMemo(oClientInfo, "OrderApproval_TextDenyLong");
			if (String.IsNullOrEmpty(sContent))
				sContent = sComment;
			else
				sContent = Sys.Tools.StringFunctions.Replace(sContent, "$0", sComment, true);

			Sys.Tools.DynamicObject args = new Sys.Tools.DynamicObject();
			args.set_Prop("Order", oOrder);
			args.set_Prop("Subject", sSubject);
			args.set_Prop("Body", sContent);

			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrderApprovals", "GetDenyTexts", "", args);
			sSubject = args.get_sProp("Subject", "");
			sContent = args.get_sProp("Body", "");

			Tasks.glCreateEntityTask(oClientInfo, sSubject, oOrder.oMember.get_sProp("UserName", ""), "SalesOrders", oOrder.oMember.get_lProp("OrderID", 0), sContent);

			// SendMail is read from the denied level, which was computed before the reset.
			if (DataMethods.gbGetDBValue(oClientInfo, "SendMail", "tdOrderApprovalLevels", "LevelID=" + lLevelID, false, wfEnumDataSources.wfDataSourceData))
			{
				sEmailFrom = GeneralProperties.gsGetGeneralProperty(oClientInfo, "OrderApproval_EMailFrom");
				sEmailTo = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, oOrder.oMember.get_sProp("UserName", ""));
				if (String.IsNullOrEmpty(sEmailFrom)) sEmailFrom = dorrador.Sys.Main.User.gsGetUserEMail(oClientInfo, oClientInfo.sAppName, "");

				if (sEmailFrom.bIsNotNullOrEmpty() && sEmailTo.bIsNotNullOrEmpty())
				{
					var mailArgs = new dorrador.BusinessTasks.Base.MailTools.SaveMailParams();
					mailArgs.sTo = sEmailTo;
					mailArgs.sFrom = sEmailFrom;
					mailArgs.sSubject = sSubject;
					mailArgs.sContent = sContent;
					mailArgs.lContentType = 1;
					mailArgs.bSend = true;
					dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oClientInfo, mailArgs);
				}
			}

			OrderStateLog oLog = new OrderStateLog(oClientInfo);
			oLog.bInit(oOrder);
			// bInit takes its values from the order, whose level is already 0, so the denied level
			// is set afterwards to keep it in the entry.
			oLog.lApprovalLevelID = lLevelID;
			oLog.bWrite(PublicEnums.wfEnumOrderStateLogTypes.wfLogTypeActionApprovalDeny);
			return true;
		}

		/// <summary>
		/// Returns the ApprovalID of the first active rule for the order type whose criteria all
		/// match, or 0 when none does.
		/// </summary>
		private static int mlGetApprovalID(ClientInfo oClientInfo, int lOrderType, int lProjectID, int lCostCenter, int lCostObjective, int lOrderState)
		{
			Sys.Data.Recordset rs;
			string sTabs = "tdOrderApprovalTypes INNER JOIN tdOrderApprovals ON tdOrderApprovalTypes.ApprovalID=tdOrderApprovals.ApprovalID";
			// Only rules with AreaID 0 and an active scheme (InActive=0) are considered.
			string sWhere = "AreaID=0 AND InActive=0 AND OrderTypeID=" + lOrderType;

			// The existence check returns 0 early when no rule exists for the order type, before
			// the full recordset is loaded.
			if (!DataMethods.gbDBExists(oClientInfo, "TypeID", sTabs, sWhere, wfEnumDataSources.wfDataSourceData))
				return 0;

			// No sort order is given, so when several rules match, the one returned depends on the
			// order in which the rows come back.
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdOrderApprovalTypes.*", sTabs, sWhere, "", "",wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF)
			{
				int lProjOK = rs.get_Item("ProjectID").lValue;
				int lCostCenterOK = rs.get_Item("CostCenterID").lValue;
				int lCostObjectiveOK = rs.get_Item("CostObjectiveID").lValue;
				int lStateOK = rs.get_Item("OrderState").lValue;

				// A criterion of 0 acts as a wildcard and a positive value must match exactly.
				// Example: a rule with project 0 and cost center 12 matches any project with cost
				// center 12, and skips an order with cost center 7.
				if ((lProjOK > 0) && (lProjOK != lProjectID))
				{ rs.MoveNext(); continue; }

				if ((lCostCenterOK > 0) && (lCostCenterOK != lCostCenter))
				{ rs.MoveNext(); continue; }

				if ((lCostObjectiveOK > 0) && (lCostObjectiveOK != lCostObjective))
				{ rs.MoveNext(); continue; }

				if ((lStateOK > 0) && (lStateOK != lOrderState))
				{ rs.MoveNext(); continue; }

				return rs.get_Item("ApprovalID").lValue;
			}
			// It returns 0 when every row fails at least one criterion.
			return 0;
		}
	}
}
