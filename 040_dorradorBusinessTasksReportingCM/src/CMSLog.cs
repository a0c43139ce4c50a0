/*
 * Reports the portal click log. Each row is one logged click with its time, site, site group, a
 * detail description, caller IP, host, culture and user agent, filtered by a click-date range and
 * a client ID from sParams. The body runs one paged query over tdCMSLog left-joined to sites and
 * site groups, then walks the page to fill the Detail column before rewinding it.
 * glGetRptPageCount counts over the same joins and filter, so its pages match the body's. The
 * report has no footer and no group footer.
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
	public class CMSLog : IRptInterface
	{
		/// <summary>
		/// Matches a comma-separated list of plain or bracketed, optionally dotted names, each with
		/// an optional ASC or DESC.
		/// </summary>
		private const string OrderListPattern = @"^\s*(\[[^\]]*\]|\w+)(\.(\[[^\]]*\]|\w+))*(\s+(ASC|DESC))?(\s*,\s*(\[[^\]]*\]|\w+)(\.(\[[^\]]*\]|\w+))*(\s+(ASC|DESC))?)*\s*$";
		//===================================================================================
		// gsGetRptCaption
		//===================================================================================
		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams )
		{
			return Dictionary.gsTranslate(oClientInfo , "Klick Folge");
		}
		//===================================================================================
		// gsGetRptInfoString
		//===================================================================================
		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			string functionReturnValue = "";
			return functionReturnValue;
		}
		//===================================================================================
		// goGetRptHeader
		//===================================================================================
		public clsRptHeader goGetRptHeader (ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader retval = new clsRptHeader();
			try
			{
				// Only the time column carries a style, the date-time one, so click times print
				// with date and time.
				retval.gAddItem("120", "Zeit", PublicEnums.wfEnumAligns.AlignLeft,"",(int)PublicEnums.wfEnumStyles.wfStyleDateTime );
				retval.gAddItem("150", "Seite", PublicEnums.wfEnumAligns.AlignLeft);
				retval.gAddItem("200", "Gruppe", PublicEnums.wfEnumAligns.AlignLeft);
				retval.gAddItem("120", "Detail", PublicEnums.wfEnumAligns.AlignLeft);
				retval.gAddItem("120", "IP", PublicEnums.wfEnumAligns.AlignLeft);
				retval.gAddItem("250", "Host", PublicEnums.wfEnumAligns.AlignLeft);
				retval.gAddItem("75", "Gebiet", PublicEnums.wfEnumAligns.AlignLeft);
				retval.gAddItem("*", "UserAgent", PublicEnums.wfEnumAligns.AlignLeft);

				retval.gbTranslateDescriptions(oClientInfo, "", "*");
				return retval;
			}
			catch (Exception ex)
			{
				oClientInfo.LogSysEvent(ex.Message);
				return null;
			}
		}
		//===================================================================================
		// grsGetRptBody
		//===================================================================================
		public Recordset grsGetRptBody (ClientInfo oClientInfo, string sParams, int lPage)
		{
			int iPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// Detail is selected as an empty NVARCHAR(255) so the column exists with a string type
			// and room for the descriptions written in the loop below; the HIDDEN-prefixed log
			// types and LogValue feed that loop.
			string strFields = "ClientID as rptGroup,ClickTime,tdCMSLog.SiteID as EntityCMSSites, SiteDesc,tdCMSLog.GroupID as EntityCMSSiteGroups,SiteGroupDesc,CAST('' AS NVARCHAR(255)) AS Detail," +
				"RemoteIP,HostName,CultureName,UserAgent,tdCMSSiteGroups.Logtype as HIDDENSiteGroupLogtype,tdCMSSites.Logtype as HIDDENSiteLogtype,LogValue as HIDDENLogValue";
			string strTables = "tdCMSLog left join tdCMSSites on tdcmslog.SiteID=tdcmssites.SiteID " +
							" left join tdCMSSiteGroups on tdcmslog.GroupID=tdCMSSiteGroups.SitegroupID";
			string strClause = msGetClauseBody(oClientInfo, sParams);
			string strOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			// Strips characters other than word characters, dots, commas, whitespace and square
			// brackets; if the rest does not match OrderListPattern, an empty order is passed to
			// the paged query.
			strOrder = Regex.Replace(strOrder, @"[^\w\.,\s\[\]]", "");
			if (!Regex.IsMatch(strOrder, OrderListPattern, RegexOptions.IgnoreCase))
				strOrder = string.Empty;
			Recordset rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, iPageSize, strFields, strTables, strClause, "", strOrder, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			bool bHasRows = false;
			while (!(rs.EOF))
			{
				bHasRows = true;
				//fill detail
				if (rs["HIDDENLogValue"].sValue.bIsNotNullOrEmpty())
				{
					// Reached only when the click stored a LogValue. The site's log type takes
					// precedence over the site group's, and with neither set the cell stays empty;
					// gsGetEntityDesc is asked for the description of LogValue under the chosen
					// log type.
					if (rs["HIDDENSiteLogtype"].sValue.bIsNotNullOrEmpty())
						rs["Detail"].Value = dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, rs["HIDDENSiteLogtype"].sValue, rs["HIDDENLogValue"].sValue, wfEnumEntityDescType.EntityDesc);
					else if (rs["HIDDENSiteGroupLogtype"].sValue.bIsNotNullOrEmpty())
						rs["Detail"].Value = dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, rs["HIDDENSiteGroupLogtype"].sValue, rs["HIDDENLogValue"].sValue, wfEnumEntityDescType.EntityDesc);
				}
				rs.MoveNext();
			}
			// The loop leaves the cursor at EOF, so it is moved back to the first row for the
			// caller; an empty page is returned as it is, since it has no first row.
			if (bHasRows)
				rs.MoveFirst();
			return rs;
		}
		//===================================================================================
		// goGetRptFooter
		//===================================================================================
		public clsRptFooter goGetRptFooter (ClientInfo oClientInfo, string sParams, ref string  sRepeatParam)
		{
			// This report has no totals row.
			return null;
		}
	
		//===================================================================================
		// glGetRptPageCount
		//===================================================================================
		public int glGetRptPageCount  (ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int retCount = 1;
			int count = 0;
			string Clause = msGetClauseBody(oClientInfo, sParams);
			retCount = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// Uses the same joins as the body, and left joins drop no log row. For example, 101
			// matching rows with a page size of 50 give (100 / 50) + 1 = 3 pages; no rows gives 0.
			count = dorrador.Sys.Data.DataMethods.glGetDBCount(oClientInfo, "tdCMSLog " + " left join tdCMSSites on tdcmslog.SiteID=tdcmssites.SiteID " + 
							" left join tdCMSSiteGroups on tdcmslog.GroupID=tdCMSSiteGroups.SitegroupID", Clause, "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (count > 0 )
				return ((count - 1) / retCount) + 1;
			else 
				return 0;
		}
		//===================================================================================
		// goGetRptGroupFooter
		//===================================================================================
		public clsRptFooter goGetRptGroupFooter (ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			//not used here
			return null;
		}
		private string msGetClauseBody (ClientInfo oClientInfo, string sParams) 
		{
			string retval = string.Empty;
			string spattern = string.Empty;
			// Style 112 turns ClickTime into an eight-digit year-month-day string, so both date
			// bounds compare whole days and ignore the time of day. $Date$ and $1 mark where
			// gsBuildClauseFromXML places each parameter's value.
			spattern = "txtClickTimeFrom:CONVERT(nvarchar(10), ClickTime, 112)>=$Date$;" +
						"txtClickTimeTo:CONVERT(nvarchar(10), ClickTime, 112)<=$Date$;" + 
						"txtParamClientID:ClientID='$1'";
			retval = XmlFunctions.gsBuildClauseFromXML(spattern, sParams);
			return retval;
		}

	}
}
