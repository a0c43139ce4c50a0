/*
 * Decides whether one mail meets one named rule condition, using settings stored in
 * tdMailRuleConditionProperties for a given rule ID and condition name. gbMatchRule picks a
 * private check by the condition name. Each check loads its stored property and compares it with
 * the mail's sender, subject, received date, linked sales contacts or support cases. The condition
 * name is both the switch key and the MailConditionName filter, so a property row is found only
 * when it was stored under exactly that name.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Xml;

using dorrador.Sys.Tools;
using System.Globalization;

namespace dorrador.BusinessTasks.Base.MailTools
{
	public class RuleConditionDefault : IMailRuleCondition
	{
		#region IMailRuleCondition Members

		/// <summary>
		/// The switch compares names case-sensitively. Any name not listed, including null, gives
		/// false. "Always" matches without reading the database.
		/// </summary>
		public bool gbMatchRule(ClientInfo oClientInfo, int lMailRuleID, string sRuleCheckCondition, EMail oMail)
		{
			switch (sRuleCheckCondition)
			{
				case "AddressFrom":
					return mbCheckAddressFrom(oClientInfo, oMail, lMailRuleID, sRuleCheckCondition);
				case "Always":
					return true;
				case "Received":
					return mbCheckReceived(oClientInfo, oMail, lMailRuleID, sRuleCheckCondition);
				case "Subject":
					return mbCheckSubject(oClientInfo, oMail, lMailRuleID, sRuleCheckCondition);
				case "SalesContacts":
					return mbCheckSalesContacts(oClientInfo, oMail, lMailRuleID, sRuleCheckCondition);
				case "SupportCases":
					return mbCheckSupportCases(oClientInfo, oMail, lMailRuleID, sRuleCheckCondition);
			}
			return false;
		}


		#endregion

		#region private: Conditions
		private bool mbCheckSubject(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailConditionName)
		{
			string sText;

			sText = DataMethods.gsGetDBValue(oClientInfo, "ConditionProp", "tdMailRuleConditionProperties", "MailRuleID=" + lMailRuleID + " AND MailConditionName=" + DataTools.gsStr2Sql(sMailConditionName) + " AND ConditionName='Subject'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			// The stored text may occur anywhere in the subject. InStr returns a 1-based position,
			// so any value above 0 means it was found.
			if (StringFunctions.InStr(1, oMail.sSubject, sText, false) > 0)
				return true;

			return false;
		}

		/// <summary>
		/// When the stored flag is "-1", at least one sales contact must reference this mail. Any
		/// other flag value, including an empty one, requires that there are none. Example: flag
		/// "-1" with 2 contacts gives true, and flag "0" with 2 contacts gives false.
		/// </summary>
		private bool mbCheckSalesContacts(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailConditionName)
		{
			int lCount;
			string sHasSalesContacts;

			sHasSalesContacts = DataMethods.gsGetDBValue(oClientInfo, "ConditionProp", "tdMailRuleConditionProperties", "MailRuleID=" + lMailRuleID + " AND MailConditionName=" + DataTools.gsStr2Sql(sMailConditionName) + " AND ConditionName='HasSalesContacts'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			lCount = DataMethods.glGetDBCount(oClientInfo, "tdSalesContacts", "Referencetype='EMail' and ReferenceID=" + oMail.lMailID, "*", PublicEnums.wfEnumDataSources.wfDataSourceData); ;

			if (sHasSalesContacts == "-1")
			{
				if (lCount > 0)
					return true;
				else
					return false;
			}
			else
			{
				if (lCount > 0)
					return false;
				else
					return true;
			}
		}

		/// <summary>
		/// Each ReceivedFrom and ReceivedTo row is an inclusive bound on the calendar day only, so
		/// the time of day is ignored. Other property names are skipped, and a rule with no rows
		/// passes. A bound is applied only when its parsed value differs from
		/// DataTypeFunctions.dtNull. Example: with both bounds on the same day, a mail received at
		/// any hour of that day passes.
		/// </summary>
		private bool mbCheckReceived(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailConditionName)
		{
			QueryParams oParams;

			oParams = new QueryParams("MailRule", lMailRuleID);
			oParams.AddParamString("ConditionName", sMailConditionName);
			Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "ConditionName,ConditionProp", "tdMailRuleConditionProperties",
				"MailRuleID=@MailRule AND MailConditionName=@ConditionName", oParams, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF)
			{
				switch (rs["ConditionName"].sValue)
				{
					case "ReceivedFrom":
						DateTime dtFrom = mdtParseDate(oClientInfo, rs["ConditionProp"].sValue);
						if (dtFrom != DataTypeFunctions.dtNull)
						{
							if (oMail.dtReceivedDate.Date < dtFrom.Date)
								return false;
						}
						break;
					case "ReceivedTo":
						DateTime dtTo = mdtParseDate(oClientInfo, rs["ConditionProp"].sValue);
						if (dtTo != DataTypeFunctions.dtNull)
						{
							if (oMail.dtReceivedDate.Date > dtTo.Date)
								return false;
						}
						break;
				}
				rs.MoveNext();
			}
			return true;
		}

		/// <summary>
		/// Three parsers are tried in turn: exact day.month.year with two-digit day and month, then
		/// general parsing in the current culture, then gdtCDate. The result stays
		/// DateTime.MinValue for an empty input, and also when the first two parsers fail and
		/// gdtCDate throws, because a failed TryParse writes that default to its out value. Only
		/// the gdtCDate failure is logged.
		/// </summary>
		private DateTime mdtParseDate(ClientInfo oClientInfo, string sDate)
		{
			DateTime dt = DateTime.MinValue;

			if (!string.IsNullOrEmpty(sDate))
			{
				// try parsing first in German format "dd.MM.yyyy"
				string sGermanFormat = "dd.MM.yyyy";

				if (!DateTime.TryParseExact(sDate, sGermanFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out dt))
				{
					// if that fails, use general TryParse
					if (!DateTime.TryParse(sDate, out dt))
					{
						try
						{
							dt = DataTypeFunctions.gdtCDate(sDate);
						}
						catch (Exception)
						{
							oClientInfo.LogSysEvent(string.Format("Date format error '{0}'", sDate));
						}
					}
				}
			}

			return dt;
		}

		/// <summary>
		/// The stored property is XML whose VALUES/AddressFrom element holds Address children. The
		/// mail matches when the text of any of them occurs within the sender string. XML that
		/// cannot be loaded, a missing AddressFrom node, or no Address children all give false.
		/// </summary>
		private bool mbCheckAddressFrom(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailConditionName)
		{
			string sVal;
			XmlDocument oXMLDoc = new XmlDocument();

			sVal = DataMethods.gsGetDBValue(oClientInfo, "ConditionProp", "tdMailRuleConditionProperties", "MailRuleID=" + lMailRuleID + " AND MailConditionName=" + DataTools.gsStr2Sql(sMailConditionName) + " AND ConditionName='AddressFrom'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			oXMLDoc = new XmlDocument();

			if (!oXMLDoc.loadXML(sVal))
				return false;

			XmlNode oNode = oXMLDoc.selectSingleNode("//VALUES/AddressFrom");
			if (oNode == null)
				return false;

			foreach (XmlNode oNode2 in oNode.selectNodes("Address"))
			{
				if (StringFunctions.InStr(1, oMail.sFrom, oNode2.text, false) > 0)
					return true;
			}

			return false;
		}

		private bool mbCheckSupportCases(ClientInfo oClientInfo, EMail oMail, int lMailRuleID, string sMailConditionName)
		{
			int lCount;
			string sHasSupportCases;

			sHasSupportCases = DataMethods.gsGetDBValue(oClientInfo, "ConditionProp", "tdMailRuleConditionProperties", "MailRuleID=" + lMailRuleID + " AND MailConditionName=" + DataTools.gsStr2Sql(sMailConditionName) + " AND ConditionName='HasSupportCases'", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			// Counts the distinct support cases whose positions name this mail as received
			// (MailID) or sent (SendMailID). Flag "-1" then requires at least one such case, and
			// any other value requires none.
			lCount = DataMethods.glGetDBCount(oClientInfo, "tdSupportCasePos", "MailID=" + oMail.lMailID + " OR SendMailID=" + oMail.lMailID, "DISTINCT CaseID", PublicEnums.wfEnumDataSources.wfDataSourceData); ;

			if (sHasSupportCases == "-1")
			{
				if (lCount > 0)
					return true;
				else
					return false;
			}
			else
			{
				if (lCount > 0)
					return false;
				else
					return true;
			}
		}

		#endregion
	}
}
