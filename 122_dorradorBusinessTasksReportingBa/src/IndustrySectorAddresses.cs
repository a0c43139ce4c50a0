/*
 * Lists addresses per industry sector with the sector group, contact data and marketing attribute,
 * sorted by sector name. msGetTables and msGetClause are shared by the paged body query and the
 * page count, so both see the same rows. Only sector and sector-group filters exist, and no info
 * strings, footers or group footers are produced.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
	/// <summary>
	/// Zusammenfassung für Adressenliste nach Branche
	/// </summary>
	public class IndustrySectorAddresses : IRptInterface
	{
		#region IRptInterface Member

		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Adressenliste Branche");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
		{
			return string.Empty;
		}

		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oRptHeader = new clsRptHeader();

			// Header items follow the order of the selected fields, leaving out the two
			// Entity-aliased IDs; moving one means moving the other.
			oRptHeader.gAddItem("200", "Branche", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Branchengruppe", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("100", "Adresse", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Name", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Name (Zusatz)", PublicEnums.wfEnumAligns.wfRptAlignLeft, "", 0);
			oRptHeader.gAddItem("200", "PLZ", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Ort", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Straße", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Tel1", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Tel2", PublicEnums.wfEnumAligns.wfRptAlignLeft);
			oRptHeader.gAddItem("200", "Marketingkennz.", PublicEnums.wfEnumAligns.wfRptAlignLeft, "", 0);

			oRptHeader.gbTranslateDescriptions(oClientInfo, "", "*");

			return oRptHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			// Abfrage bilden
			string sSQL;

			// An address appears once per sector assigned to it, because tdAddressSectors is
			// inner-joined.
			sSQL = "SELECT ti.SectorID AS EntityIndustries,ti.SectorName,tig.IndustryGroupDesc,ta.AddressID AS EntityAddresses,ta.AddressNumber,ta.Matchcode,ta.Name1,ta.Name2,ta.PostalCode,ta.City,ta.Street,ta.PhoneNr,ta.PhoneNr2,ma.AttributeDesc";
			sSQL = sSQL + " FROM " + this.msGetTables();
			string sClause = this.msGetClause(oClientInfo, sParams);

			if(sClause.bIsNotNullOrEmpty()) 
				sSQL = sSQL + " WHERE " + sClause;

			// Sorting is by sector name only, so rows within one sector have no fixed order
			// between pages.
			sSQL += " ORDER BY SectorName";

			int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
		}

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			int lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams), "*", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

			if(lCount > 0)
			{
				int lPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
				// This is a ceiling division: 101 rows with a page size of 50 give (100/50)+1 = 3
				// pages.
				return ((lCount - 1)/ lPageSize) + 1;
			}
			else
				return 0;
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
			return null;
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
		{
			return null;
		}

		#endregion

		private string msGetTables()
		{
			// Left joins keep sectors without a group and addresses without a marketing attribute,
			// whose text columns then come back NULL.
			return "tdAddresses ta " + 
				" INNER JOIN tdAddressSectors tas ON ta.AddressID = tas.AddressID " +
				" INNER JOIN tdIndustrySectors ti ON tas.IndustrySectorID = ti.SectorID " +
				" LEFT JOIN tdIndustrySectorGroups tig ON ti.GroupName = tig.IndustryGroupName " +
				" LEFT JOIN tdMarketingAttributes ma ON ta.MarketingAttribute = ma.AttributeName";
  		}

		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
			string sClause = string.Empty;

			// Both filters compare whole values after SQL quoting, and an empty parameter adds no
			// condition.
			string sSector = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtIndustryExt", "");
			if(!string.IsNullOrEmpty(sSector))
			{
				sClause = "SectorName=" + sSector.gs2Sql();
			}

			string sGroup = dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sParams, "txtIndustryGrpExt", "");
			if(!string.IsNullOrEmpty(sGroup))
			{
				// When both filters are given, a row must match both.
				sClause = sClause.gsClauseAnd("GroupName=" + sGroup.gs2Sql());
			}

			return sClause;
		}
	}
}
