/*
 * Server process that applies chosen mail rules to the mails of a folder. bGetItemList builds a
 * list of the folder's mail IDs, filtered by read state. bOpenBatch stores the chosen rule IDs in
 * the shared oParams. bProcessItem checks each chosen rule's enabled conditions against one mail
 * and, when one matches, runs the rule's actions through RuleFunctions.gbRunRules. Condition and
 * action classes are looked up by name in tsMailRuleConditions and tsMailRuleActions and created
 * at run time.
 */
using System;
using System.Xml.XPath;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;

using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Base.MailTools
{
	/// <summary>
	/// Bei diesem Server-Prozess werden die Regeln angewendet. Es gibt für Bedingungen und Aktionen
	/// für die Mailregeln entsprechende Klassen.
	/// </summary>
	public class RunRulesProcess : IServerProcess
	{
		public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
		{
			XmlDocument oXMLDoc;
			Recordset oRS;
			int lMailFolderID, lReadMode;
			FastString oFastString;

			oFastString = new FastString();

			oXMLDoc = new XmlDocument();
			oXMLDoc.loadXML(sParams);
			// Both txtMailFolderID and cboReadMode must be present. For a missing element
			// selectSingleNode returns null, and reading .text then throws.
			lMailFolderID = DataTypeFunctions.glCInt(oXMLDoc.selectSingleNode("//*/txtMailFolderID").text);
			lReadMode = DataTypeFunctions.glCInt(oXMLDoc.selectSingleNode("//*/cboReadMode").text);

			// Mode 1 keeps mails that have a read row with a ReadDate. Mode 2 keeps mails with no
			// read row, or with a read row whose ReadDate is null. Any other value keeps the whole
			// folder. Every list is sorted by descending MailID.
			switch (lReadMode)
			{
				// Because of the left join, a mail with several read rows can appear more than
				// once in the unread list.
				case 1://nur gelesene
					oRS = DataMethods.grsGetDBRecordset(oClientInfo,
						"tdMailInfos.MailID",
						"tdMailInfos",
						"FolderID=" + lMailFolderID + " and tdMailInfos.MailID in (select tdMailReads.MailID from tdMailReads where not tdMailReads.ReadDate is null)",
						"",
						"MailID desc",
						PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;
				case 2://nur ungelesene
					oRS = DataMethods.grsGetDBRecordset(oClientInfo,
						"tdMailInfos.MailID",
						"tdMailInfos left join tdMailReads on tdMailReads.MailID = tdMailInfos.MailID",
						"FolderID=" + lMailFolderID + " and ReadDate is null",
						"",
						"MailID desc",
						PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;
				default:
					oRS = DataMethods.grsGetDBRecordset(oClientInfo,
						"tdMailInfos.MailID",
						"tdMailInfos",
						"FolderID=" + lMailFolderID,
						"",
						"MailID desc",
						PublicEnums.wfEnumDataSources.wfDataSourceData);
					break;
			}

			// IDs are joined with ";" and no trailing separator; for example, mails 42 and 17 give
			// "42;17".
			while (!oRS.EOF)
			{
				if (oFastString.sString.bIsNotNullOrEmpty())
					oFastString.bAppend(";");

				oFastString.bAppend(oRS["MailID"].sValue);
				oRS.MoveNext();
			}

			sItemList = oFastString.sString;

			return true;
		}

		public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			XmlDocument oXMLDoc;

			oXMLDoc = new XmlDocument();
			oXMLDoc.loadXML(sParams);

			// The RuleIDs element must exist. Its text is stored as it is and tidied later in
			// bProcessItem.
			oParams.set_Prop("RuleIDs", oXMLDoc.selectSingleNode("//*/RuleIDs").text);

			return true;
		}

		public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
		{
			return true;
		}


		public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
		{
			int lMailID;
			EMail oMail = new EMail();
			Recordset oRS, oRSConditions;
			IMailRuleCondition oMailCondition = null;
			Recordset oRSConditionDef;
			string sRuleIDs;

			// Tidies the rule list for the IN clause. An empty list becomes "0", semicolons become
			// commas, and each piece is trimmed and converted with glCInt, so "3; 5" becomes
			// "3,5".
			sRuleIDs = oParams.get_sProp("RuleIDs", "");
			if (sRuleIDs.bIsNullOrEmpty())
				sRuleIDs = "0";

			sRuleIDs = StringFunctions.Replace(sRuleIDs, ";", ",");

			string[] asRuleIDs = sRuleIDs.Split(',');
			for (int i = 0; i < asRuleIDs.Length; i++)
				asRuleIDs[i] = DataTypeFunctions.glCInt(asRuleIDs[i].Trim()).ToString();
			sRuleIDs = string.Join(",", asRuleIDs);

			lMailID = DataTypeFunctions.glCInt(sItemID);
			// A mail that fails to load is skipped by returning true, so the batch goes on.
			if (oMail.gbLoadInfo(oClientInfo, lMailID) == false)
				return true;

			oRS = DataMethods.grsGetDBRecordset(oClientInfo,
				"*",
				"tdMailRules",
				"MailRuleID in (" + sRuleIDs + ")",
				"",
				"",
				PublicEnums.wfEnumDataSources.wfDataSourceData);

			// Rules are read without a sort order. Within a rule, its enabled conditions are
			// alternatives. The first one that matches, and whose actions all succeed, ends that
			// rule through break, so its remaining conditions are not checked. When the actions
			// return false, the next condition is still tried.
			while (!oRS.EOF)
			{
				oRSConditions = DataMethods.grsGetDBRecordset(oClientInfo,
					"*",
					"tdMailRuleConditions",
					"MailRuleID=" + oRS["MailRuleID"].lValue + " AND UseCondition=-1",
					"",
					"",
					PublicEnums.wfEnumDataSources.wfDataSourceData);

				while (!oRSConditions.EOF)
				{
					oMailCondition = null;
					oRSConditionDef = DataMethods.grsGetDBRecordset(oClientInfo,
						"*",
						"tsMailRuleConditions",
						"MailRuleConditionName=" + DataTools.gsStr2Sql(oRSConditions["MailConditionName"].sValue),
						"",
						"",
						PublicEnums.wfEnumDataSources.wfDataSourceData);

					if (!oRSConditionDef.EOF)
						oMailCondition = (IMailRuleCondition)BasicFunctions.CreateObject(oRSConditionDef["BusinessTask"].sValue, oRSConditionDef["BusinessTaskFullName"].sValue);
					else
						oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Regelbedingung unbekannt:") + oRSConditions["MailConditionName"].sValue);

					// oMailCondition is reset on each pass, so an unknown condition name is
					// skipped rather than reusing the previous evaluator.
					if (oMailCondition != null)
					{
						if (oMailCondition.gbMatchRule(oClientInfo, oRS["MailRuleID"].lValue, oRSConditions["MailConditionName"].sValue, oMail))
						{
							if (RuleFunctions.gbRunRules(oClientInfo, oRS["MailRuleID"].lValue, oMail))
								break;
						}
					}
					else
						oClientInfo.LogSysEvent(Dictionary.gsTranslate(oClientInfo, "Regelbedingung kann nicht erzeugt:") + oRSConditions["MailConditionName"].sValue);

					oRSConditions.MoveNext();
				}
				oRS.MoveNext();
			}
			return true;
		}

		public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
		{
			return true;
		}

		public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
		{
			return true;
		}
	}
}
