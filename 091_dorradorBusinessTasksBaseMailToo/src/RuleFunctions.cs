/*
 * Creates, configures, deletes and runs mail rules stored in tdMailRules and the action and
 * condition tables that hang off it. A new rule ID is reserved through RecordID before the insert.
 * The set-use and preview-text helpers each check for an existing rule/name row, then update one
 * column or insert a new row. glCreateSimpleAutoReplyRule is built from these helpers. gbRunRules
 * turns a rule's enabled action rows into IMailRuleAction objects named in tsMailRuleActions and
 * runs them one after another.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;

using dorrador.Sys.Tools;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public class RuleFunctions
	{
		/// <summary>
		/// With no folder it returns 0 and writes nothing. Otherwise it inserts the rule row and
		/// returns the newly reserved rule ID.
		/// </summary>
		public static int glCreateRule(ClientInfo oClientInfo, int lMailFolderID, string sMailRuleDesc)
		{
			int lRuleID;
			string sSql;

			if (lMailFolderID == 0)
				return 0;

			lRuleID = RecordID.glGetNextRecordID(oClientInfo, "tdMailRules");
			sSql = "Insert tdMailRules(MailRuleID,MailRuleDesc,FolderID) Values($1$,$2$,$3$)";
			sSql = StringFunctions.Replace(sSql, "$1$", lRuleID);
			sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sMailRuleDesc));
			sSql = StringFunctions.Replace(sSql, "$3$", lMailFolderID);

			DataMethods2.glDBExecute(oClientInfo, sSql);

			return lRuleID;
		}

		/// <summary>
		/// Inserts a rule with OnSave -1, OnMove 0 and the translated description, then enables its
		/// AutoReply action and its Always condition. Always matches every mail in
		/// RuleConditionDefault, so the action runs for any mail the rule is checked against.
		/// Returns 0 without writing when no folder is given.
		/// </summary>
		public static int glCreateSimpleAutoReplyRule(ClientInfo oClientInfo, int lMailFolderID)
		{
			int lRuleID;
			string sSql, sText;

			if (lMailFolderID == 0)
				return 0;

			lRuleID = RecordID.glGetNextRecordID(oClientInfo, "tdMailRules");

			sText = Dictionary.gsTranslate(oClientInfo, "Abwesenheitsnotiz");

			sSql = "Insert tdMailRules(MailRuleID,FolderID,OnSave,OnMove,SimpleAutoReply,MailRuleDesc) Values(" + lRuleID + "," + lMailFolderID + ",-1,0,0," + sText.gs2Sql() + ")";
			DataMethods2.glDBExecute(oClientInfo, sSql);

			RuleFunctions.gbSetActionUse(oClientInfo, lRuleID, "AutoReply", true);
			RuleFunctions.gbSetConditionUse(oClientInfo, lRuleID, "Always", true);

			return lRuleID;
		}

		/// <summary>
		/// The rule row is deleted first and doubles as the existence check. If no row was removed,
		/// the method returns false and leaves the other tables alone. Otherwise every action,
		/// condition, property and auto-answer log row with the same MailRuleID is removed as well.
		/// </summary>
		public static bool gbDeleteRule(ClientInfo oClientInfo, int lMailRuleID)
		{
			string sWhere;
			int lRet;

			sWhere = "MailRuleID=" + lMailRuleID;
			lRet = DataMethods2.glDBDelete(oClientInfo, "tdMailRules", sWhere);

			if (lRet == 0)
				return false;

			DataMethods2.glDBDelete(oClientInfo, "tdMailRuleActionProperties", sWhere);
			DataMethods2.glDBDelete(oClientInfo, "tdMailRuleActions", sWhere);
			DataMethods2.glDBDelete(oClientInfo, "tdMailRuleConditionProperties", sWhere);
			DataMethods2.glDBDelete(oClientInfo, "tdMailRuleConditions", sWhere);
			DataMethods2.glDBDelete(oClientInfo, "tdMailRuleAutoAnswerLog", sWhere);

			return true;
		}

		/// <summary>
		/// Writes the UseCondition flag for one rule and condition name, by update or insert, and
		/// returns true either way. RunRulesProcess only evaluates conditions whose UseCondition is
		/// -1, so the value from glCInt(bUse) decides whether the condition takes part.
		/// </summary>
		public static bool gbSetConditionUse(ClientInfo oClientInfo, int lMailRuleID, string sConditionName, bool bUse)
		{
			string sSql;

			if (DataMethods.gbDBExists(oClientInfo, "MailRuleID", "tdMailRuleConditions", "MailRuleID= " + lMailRuleID + " AND MailConditionName= " + DataTools.gsStr2Sql(sConditionName), PublicEnums.wfEnumDataSources.wfDataSourceData) == true)
			{
				sSql = "MailRuleID=$1$ and MailConditionName=$2$";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sConditionName));
				DataMethods2.glDBUpdate(oClientInfo, "tdMailRuleConditions", "UseCondition=" + DataTypeFunctions.glCInt(bUse), sSql);
			}
			else
			{
				sSql = "INSERT tdMailRuleConditions(MailRuleID,MailConditionName,UseCondition) VALUES($1$,$2$,$3$)";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sConditionName));
				sSql = StringFunctions.Replace(sSql, "$3$", DataTypeFunctions.glCInt(bUse));
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}

			return true;
		}

		public static bool gbSetConditionPreviewText(ClientInfo oClientInfo, int lMailRuleID, string sConditionName, string sPreviewText)
		{
			string sSql;

			// Keeps only the first 255 characters; for example, a 300-character text keeps 255. A
			// null text throws here, because Length is read before any check.
			if (sPreviewText.Length > 255)
				sPreviewText = sPreviewText.Substring(0, 255);

			if (DataMethods.gbDBExists(oClientInfo, "MailRuleID", "tdMailRuleConditions", "MailRuleID= " + lMailRuleID + " AND MailConditionName= " + DataTools.gsStr2Sql(sConditionName), PublicEnums.wfEnumDataSources.wfDataSourceData) == true)
			{
				sSql = "MailRuleID=$1$ and MailConditionName=$2$";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sConditionName));
				DataMethods2.glDBUpdate(oClientInfo, "tdMailRuleConditions", "PreviewText=" + DataTools.gsStr2Sql(sPreviewText), sSql);
			}
			else
			{
				// This insert writes only the preview text; it does not set UseCondition.
				sSql = "INSERT tdMailRuleConditions(MailRuleID,MailConditionName,PreviewText) VALUES($1$,$2$,$3$)";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sConditionName));
				sSql = StringFunctions.Replace(sSql, "$3$", DataTools.gsStr2Sql(sPreviewText));
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}

			return true;
		}

		/// <summary>
		/// Same update-or-insert for the UseAction flag. gbRunRules only runs actions whose
		/// UseAction is -1.
		/// </summary>
		public static bool gbSetActionUse(ClientInfo oClientInfo, int lMailRuleID, string sActionName, bool bUse)
		{
			string sSql;

			if (DataMethods.gbDBExists(oClientInfo, "MailRuleID", "tdMailRuleActions", "MailRuleID= " + lMailRuleID + " AND MailActionName= " + DataTools.gsStr2Sql(sActionName), PublicEnums.wfEnumDataSources.wfDataSourceData) == true)
			{
				sSql = "MailRuleID=$1$ and MailActionName=$2$";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sActionName));
				DataMethods2.glDBUpdate(oClientInfo, "tdMailRuleActions", "UseAction=" + DataTypeFunctions.glCInt(bUse), sSql);
			}
			else
			{
				sSql = "INSERT tdMailRuleActions(MailRuleID,MailActionName,UseAction) VALUES($1$,$2$,$3$)";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sActionName));
				sSql = StringFunctions.Replace(sSql, "$3$", DataTypeFunctions.glCInt(bUse));
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}

			return true;
		}

		/// <summary>
		/// Same update-or-insert for the action preview text. Unlike the condition version, the
		/// text is stored without cutting its length.
		/// </summary>
		public static bool gbSetActionPreviewText(ClientInfo oClientInfo, int lMailRuleID, string sActionName, string sPreviewText)
		{
			string sSql;

			if (DataMethods.gbDBExists(oClientInfo, "MailRuleID", "tdMailRuleActions", "MailRuleID= " + lMailRuleID + " AND MailActionName= " + DataTools.gsStr2Sql(sActionName), PublicEnums.wfEnumDataSources.wfDataSourceData) == true)
			{
				sSql = "MailRuleID=$1$ and MailActionName=$2$";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sActionName));
				DataMethods2.glDBUpdate(oClientInfo, "tdMailRuleActions", "PreviewText=" + DataTools.gsStr2Sql(sPreviewText), sSql);
			}
			else
			{
				sSql = "INSERT tdMailRuleActions(MailRuleID,MailActionName,PreviewText) VALUES($1$,$2$,$3$)";
				sSql = StringFunctions.Replace(sSql, "$1$", lMailRuleID);
				sSql = StringFunctions.Replace(sSql, "$2$", DataTools.gsStr2Sql(sActionName));
				sSql = StringFunctions.Replace(sSql, "$3$", DataTools.gsStr2Sql(sPreviewText));
				DataMethods2.glDBExecute(oClientInfo, sSql);
			}

			return true;
		}

		/// <summary>
		/// Runs the rule's enabled actions in the order the query returns them. The first action
		/// that returns false makes the whole call return false, and the actions after it do not
		/// run. With no enabled actions the result is true.
		/// </summary>
		public static bool gbRunRules(ClientInfo oClientInfo, int lMailRuleID, EMail oMail)
		{
			Recordset oRSActionDefs;
			Recordset oRSActions;
			IMailRuleAction oMailAction = null;

			oRSActions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdMailRuleActions", "MailRuleID=" + lMailRuleID + " AND UseAction=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			while (!oRSActions.EOF)
			{
				oMailAction = null;
				// The action name is looked up in tsMailRuleActions, whose BusinessTask and
				// BusinessTaskFullName columns name the class created below. An unknown name is
				// logged twice: once here, and once more when the object is found to be null.
				oRSActionDefs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsMailRuleActions", "MailRuleActionName=" + DataTools.gsStr2Sql(oRSActions["MailActionName"].sValue), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

				if (!oRSActionDefs.EOF)
					oMailAction = (IMailRuleAction)BasicFunctions.CreateObject(oRSActionDefs["BusinessTask"].sValue, oRSActionDefs["BusinessTaskFullName"].sValue);
				else
					oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Regelaktion unbekannt:") + oRSActions["MailActionName"].sValue);

				// oMailAction is reset on each pass, so an unknown action name is skipped
				// rather than reusing the object created on the previous pass.
				if (oMailAction != null)
				{
					if (oMailAction.gbRunAction(oClientInfo, lMailRuleID, oRSActions["MailActionName"].sValue, oMail) == false)
						return false;
				}
				else
					oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Regelaction kann nicht erzeugt:") + oRSActions["MailActionName"].sValue);
				oRSActions.MoveNext();
			}

			return true;
		}
	}
}
