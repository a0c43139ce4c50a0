/*
 * Lists forum entries with their group, topic, author address and contact, title, text, publish
 * state, creation date and, when chkWithIP is set, the IP. msGetClause turns sParams into one
 * filter over address-number range, creation-date range, topic, group (optionally with its
 * sub-groups) and group owner. Both glGetRptPageCount and grsGetRptBody apply that filter to the
 * same five-table join, so page count and body agree. The body fills the visible EntryPublish
 * column from the stored flag after the page is read. The footer is an empty object and there is
 * no group footer.
 */
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.CMS
{
	public class ForumEntries : IRptInterface
	{
		/// <summary>
		/// Matches a comma-separated list of plain or bracketed, optionally dotted names, each with
		/// an optional ASC or DESC.
		/// </summary>
		private const string OrderListPattern = @"^\s*(\[[^\]]*\]|\w+)(\.(\[[^\]]*\]|\w+))*(\s+(ASC|DESC))?(\s*,\s*(\[[^\]]*\]|\w+)(\.(\[[^\]]*\]|\w+))*(\s+(ASC|DESC))?)*\s*$";
		//===================================================================================
		// glGetRptPageCount
		//===================================================================================
		public int glGetRptPageCount  (ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			// SQL spezifisch
			string table = "tdCMSForumEntries fe " +
						   "INNER JOIN tdCMSForumTopics ft ON ft.ForumTopicID=fe.ForumTopicID " +
						   "INNER JOIN tdCMSForumGroups fg ON fg.ForumGroupID=ft.ForumGroupID " +
						   "LEFT JOIN tdAddresses a ON a.AddressID=fe.AddressID " +
						   "LEFT JOIN tdContacts c ON c.ContactID=fe.ContactID";

			int count = 1;
			int pageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			string filter = msGetClause(oClientInfo, sParams); 

			// Unlike the other reports, an empty result still reports one page. With 61 entries
			// and a page size of 30: (60 / 30) + 1 = 3.
			count = DataMethods.glGetDBCount (oClientInfo, table, filter);

			if (count > 0)
				return ((count - 1) / pageSize) + 1;
			else
				return 1;
		}
		//===================================================================================
		// goGetRptFooter
		//===================================================================================
		public clsRptFooter goGetRptFooter (ClientInfo oClientInfo, string sParams, ref string  sRepeatParam)
		{
			// Returns an empty footer object rather than null, so the report gets a footer with no
			// cells.
			return new clsRptFooter ();
		}
		//===================================================================================
		// goGetRptGroupFooter
		//===================================================================================
		public clsRptFooter goGetRptGroupFooter (ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}
		//===================================================================================
		// goGetRptHeader
		//===================================================================================
		public clsRptHeader goGetRptHeader (ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader retval = new clsRptHeader();
			try
			{
				// The IP column is added only when gbCBool yields true, matching the IP field the
				// body adds to its select under the same test.
				bool withIP		= DataTypeFunctions.gbCBool(XmlFunctions.glGetXMLTextValue(sParams, "chkWithIP", 0));

				retval.gAddItem("100", "Forengruppe", PublicEnums.wfEnumAligns.AlignLeft, "ForumGroupDesc");
				retval.gAddItem("100", "Forenthema", PublicEnums.wfEnumAligns.AlignLeft, "ForumTopicDesc");
				retval.gAddItem("100", "Adresse", PublicEnums.wfEnumAligns.AlignLeft, "a.Matchcode");
				retval.gAddItem("100", "Ansprechpartner", PublicEnums.wfEnumAligns.AlignLeft, "c.Matchcode");
				retval.gAddItem("100", "Bezeichnung", PublicEnums.wfEnumAligns.AlignLeft, "EntryName");
				retval.gAddItem("*", "Text", PublicEnums.wfEnumAligns.AlignLeft, "EntryContent");
				retval.gAddItem("65", "Öffentlich", PublicEnums.wfEnumAligns.AlignLeft, "EntryPublish");
				retval.gAddItem("135", "Datum", PublicEnums.wfEnumAligns.AlignLeft,"CreationDate",(int)PublicEnums.wfEnumStyles.wfStyleDateTime);
				if (withIP)
					retval.gAddItem("100", "IP", PublicEnums.wfEnumAligns.AlignLeft, "IP");

				retval.gbTranslateDescriptions(oClientInfo, "", "*");
			}
			catch (Exception oError)
			{
				oClientInfo.LogSysEvent(oError.Message);
				return null;
			}
			return retval;
		}
		//===================================================================================
		// grsGetRptBody
		//===================================================================================
		public Recordset grsGetRptBody (ClientInfo oClientInfo, string sParams, int lPage)
		{
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// Strips characters other than word characters, dots, commas, whitespace and square
			// brackets; an order that then fails OrderListPattern is replaced by an empty one.
			sOrder = Regex.Replace(sOrder, @"[^\w\.,\s\[\]]", "");
			if (!Regex.IsMatch(sOrder, OrderListPattern, RegexOptions.IgnoreCase))
				sOrder = string.Empty;
			string sClause = msGetClause(oClientInfo, sParams);
			bool withIp = DataTypeFunctions.gbCBool(XmlFunctions.glGetXMLTextValue(sParams, "chkWithIP", 0));
			int pageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

			// SQL spezifisch
			string fields = "fg.ForumGroupDesc,ft.ForumTopicDesc,a.AddressID As EntityAddresses,a.Matchcode,c.Matchcode,fe.ForumEntryID As EntityCMSForumEntries,fe.EntryName,fe.EntryContent,'' AS EntryPublish,fe.CreationDate,fe.EntryPublish AS HiddenEntryPublish";
			if (withIp)
				fields += ",IP";

			string sTable = "tdCMSForumEntries fe " +
						   "INNER JOIN tdCMSForumTopics ft ON ft.ForumTopicID=fe.ForumTopicID " +
						   "INNER JOIN tdCMSForumGroups fg ON fg.ForumGroupID=ft.ForumGroupID " +
						   "LEFT JOIN tdAddresses a ON a.AddressID=fe.AddressID " +
						   "LEFT JOIN tdContacts c ON c.ContactID=fe.ContactID";


			// Index 0 is Ja and index 1 is Nein, the reverse of the array in the address report;
			// keep the indexes used in the loop below in step if this changes.
			string[] translate = new String[2];
			translate[0] = "Ja";
			translate[1] =  "Nein";
			Dictionary.gbTranslateArray(oClientInfo, ref translate);
			// EntryPublish is selected as an empty string so the visible column exists; the stored
			// flag returns as HiddenEntryPublish and is written into it as translated text in the
			// loop.
			Recordset rsdata = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, pageSize, fields, sTable, sClause, string.Empty, sOrder);
			while(!rsdata.EOF)
			{
				// Only -1 shows as published. Any other value, including null, shows
				// "Nein".
				if (rsdata["HiddenEntryPublish"].lValue == -1)
					rsdata["EntryPublish"].Value = translate[0];
				else
					rsdata["EntryPublish"].Value = translate[1];
				rsdata.MoveNext();
			}
			// Rewinds so the caller reads from the first row after the loop has moved to EOF.
			rsdata.MoveFirst();
			return rsdata;
		}
		//===================================================================================
		// gsGetRptCaption
		//===================================================================================
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Foreneinträge");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return string.Empty;
		}

		/// <summary>
		/// Collects every filter input from sParams and chains the conditions with gsClauseAnd into
		/// one clause shared by the page count and the body.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string retval = string.Empty;
			string adrNumberFrom = XmlFunctions.gsGetXMLText(sParams, "txtAddressNumberFromExt", "");
			string adrNumberTo = XmlFunctions.gsGetXMLText(sParams, "txtAddressNumberToExt", "");
			// A date equal to dtNull counts as not given. A given from-date is moved to midnight
			// and a to-date to 23:59:59, so both bounds cover whole days: a to-date entered at
			// 10:00 still matches entries from that evening.
			DateTime changedFrom = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtChangedFrom", ""));
			DateTime changedTo = DataTypeFunctions.gdtCDate(XmlFunctions.gsGetXMLText(sParams, "txtChangedTo", ""));
			Int32 forumTopicID = XmlFunctions.glGetXMLTextValue(sParams, "txtForumTopicID", 0);
			Int32 forumGroupId = XmlFunctions.glGetXMLTextValue(sParams, "txtForumGroupID", 0);
			bool subGroups = DataTypeFunctions.gbCBool(XmlFunctions.glGetXMLTextValue(sParams, "chkWithSubGroups", 0));
			string owner = XmlFunctions.gsGetXMLText(sParams, "txtForumGroupOwner", "");

			// clear up date fields
			if (changedFrom != DataTypeFunctions.dtNull)
				changedFrom = new DateTime(changedFrom.Year, changedFrom.Month, changedFrom.Day, 0, 0, 0);

			if (changedTo != DataTypeFunctions.dtNull)
				changedTo = new DateTime(changedTo.Year, changedTo.Month, changedTo.Day, 23, 59, 59);

			// build filter
			retval = DataTools.gsClauseAnd(retval, "a.AddressNumber>=" + DataTools.gsStr2Sql(adrNumberFrom), !string.IsNullOrEmpty(adrNumberFrom));
			retval = DataTools.gsClauseAnd(retval, "a.AddressNumber<=" + DataTools.gsStr2Sql(adrNumberTo), !string.IsNullOrEmpty(adrNumberTo));
			retval = DataTools.gsClauseAnd(retval, "fe.CreationDate>=" + DataTools.gsDateTime2Sql(changedFrom), changedFrom != DataTypeFunctions.dtNull);
			retval = DataTools.gsClauseAnd(retval, "fe.CreationDate<=" + DataTools.gsDateTime2Sql(changedTo), changedTo != DataTypeFunctions.dtNull);
			retval = DataTools.gsClauseAnd(retval, "fe.ForumTopicID=" + forumTopicID.ToString(), forumTopicID != 0);
			if (subGroups)
			{
				// With sub-groups, the chosen group's ForumGroupTree value is read and matched
				// with LIKE as a prefix, so every group whose tree value starts with it is
				// included; if no tree value is found, the filter falls back to the exact group
				// ID.
				string tree = DataMethods.gsGetDBValue(oClientInfo, "ForumGroupTree", "tdCMSForumGroups", "ForumGroupID=" + forumGroupId.ToString(), string.Empty);
				if (!string.IsNullOrEmpty(tree))
					retval = DataTools.gsClauseAnd(retval, "fg.ForumGroupTree LIKE " + DataTools.gsStr2Sql(tree + "%"));
				else
					retval = DataTools.gsClauseAnd(retval, "ft.ForumGroupID=" + forumGroupId.ToString(), forumGroupId != 0);	
			}
			else
				retval = DataTools.gsClauseAnd(retval, "ft.ForumGroupID=" + forumGroupId.ToString(), forumGroupId != 0);

			// Owner is compared for equality as quoted text.
			retval = DataTools.gsClauseAnd(retval, "fg.ForumGroupOwner=" + DataTools.gsStr2Sql(owner), !string.IsNullOrEmpty(owner));
			
			return retval;
		}
	}
}
