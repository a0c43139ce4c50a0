/*
 * Builds two paging web-portal reports over the ratings table and shared SQL filter helpers for
 * the visitor-log reports. Ratings lists single ratings with the rater's address, and
 * RatingsAverage lists one average per rated record; both read the entity id from the XML
 * parameters in glGetRptPageCount and keep it in a field that the header, caption and body calls
 * then branch on. Table and clause text are rebuilt from that field for every call, so the page
 * count and each page come from the same query. ToolFunctions composes WHERE fragments over the
 * log aliases l and lp and fills country codes and browser types into the log rows.
 * TimerFillCountryCode runs the country-code fill from a system event.
 */
using System;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using wfEnumPageSize = dorrador.Sys.Main.PublicEnums.wfEnumPageSize;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using wfEnumRptInfoStrings = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums.wfEnumRptInfoStrings;


namespace dorrador.BusinessTasks.Reporting.WebPortal
{
	
	///<summary>
	///Report
	///</summary>
	public class Ratings : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Entity whose ratings are listed; 0 lists ratings of every entity. It is only set in
		/// glGetRptPageCount, so that call must come first on the same instance, or header, body
		/// and caption all take the 0 branch.
		/// </summary>
		private int mlEntityID;

		/// <summary>
		/// Counts every rating row that matches the same tables and clause the body uses, then
		/// turns the count into a page count for the reporting page size.
		/// </summary>
		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			mlEntityID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtEntityID"));
			long lCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams), "*", wfEnumDataSources.wfDataSourceData);
			
			if (lCount > 0)
			{
				long lSettingsID = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
				// Integer ceiling division: 45 rows at a page size of 20 give (44 / 20) + 1 = 3
				// pages, and exactly 40 rows give (39 / 20) + 1 = 2.
				return Convert.ToInt32((((lCount - 1) / lSettingsID)) + 1);
			}
			else
			{
				return 0;
			}
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
		    return null;
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, Object vntGroupValue)
		{
		    return null;
		}

		/// <summary>
		/// The leading columns depend on the entity and must line up with the entity-specific
		/// fields selected in grsGetRptBody; the five address and rating columns follow for every
		/// entity, the comment column getting width "*" instead of a number.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			switch (mlEntityID)
			{
				// With no entity the first two columns hold the entity label and record
				// description that grsGetRptBody fills in after its query.
				case 0:
					oHeader.gAddItem("100", "Bezug auf", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					oHeader.gAddItem("200", " ", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
				case wfEntityIDs.wfArticle:
					oHeader.gAddItem("100", "Artikelnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					oHeader.gAddItem("200", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
				// Only one leading column here, matching the two fields (id and description) the
				// body selects for texts.
				case wfEntityIDs.wfWPText:
					oHeader.gAddItem("200", "Text", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
				case wfEntityIDs.wfSupportCases:
					oHeader.gAddItem("100", "Supportfallnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					oHeader.gAddItem("200", "Supportfall Bezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
			}
			oHeader.gAddItem("90", "Adressnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
			oHeader.gAddItem("200", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
			oHeader.gAddItem("75", "Bewertung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
			oHeader.gAddItem("100", "Datum", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
			oHeader.gAddItem("*", "Kommentar", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);

			return oHeader;
		}

		/// <summary>
		/// Fetches one page of ratings with fields chosen by entity; with entity 0 it then walks
		/// the page and fills the label and description columns row by row.
		/// </summary>
		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			Recordset rs;
			
			int lSettingsID = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
		    string sFields;
		    string sTables = msGetTables();
            string sClause = msGetClause(oClientInfo, sParams);
			string sSortFields = "";
			// The sort text comes from the request and is pasted into SQL, so anything other than
			// word characters, dots, whitespace, commas and square brackets drops the sort
			// entirely; "Rating DESC" passes, "Rating; x" becomes empty.
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";

			switch (mlEntityID)
			{
				case 0:
					// Empty string columns reserve slots in the result so the loop below can write
					// the entity label and record description into each row.
					sFields = "EntityID as hiddenEntID, '' as EntName, ";
					// The CASE turns the three entity ids into a name column in SQL; any other
					// EntityID yields NULL there.
					sFields += "RecordID as Entity_hiddenRatingEntity, '' as RecDesc, CASE EntityID " + 
                                " WHEN 2000 THEN 'Products' " +
								" WHEN 5700 THEN 'WPTexts' " +
								" WHEN 7600 THEN 'SupportCases' " +
								"END AS hiddenRatingEntity, ";
					sFields += "RecordID as hiddenRecID ";
					break;
				case wfEntityIDs.wfArticle:
					sFields = "P.ProductID AS EntityProducts, P.ProductNumber, P.Matchcode ";
					break;
				case wfEntityIDs.wfWPText:
					sFields = "T.TextID as EntityWPTexts, T.TextDesc ";
					break;
				case wfEntityIDs.wfSupportCases:
					sFields = "C.CaseID AS EntitySupportCases, C.CaseNumber, C.CaseDesc ";
					break;
				default:
					sFields = "";
					break;
			}
			// The shared address and rating columns are appended with a leading comma, which is
			// why every entity case above ends its list without one.
			sFields += ", A.AddressID as EntityAddresses, A.AddressNumber, A.Matchcode, Rating, RatingDate, tdRatings.MemoText";

            sSortFields = sOrder;
        	
			// The empty argument before the sort is left empty here, whereas RatingsAverage passes
			// RecordID in the same place.
			rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lSettingsID, sFields, sTables,
                sClause, "", sSortFields, wfEnumDataSources.wfDataSourceData);

			if (mlEntityID == 0)
			{
				// One description lookup runs per row of the current page, so the cost grows with
				// the page size, not with the total count.
				while (!rs.EOF)
				{
					// Entity ids outside the three cases keep the empty label selected in SQL, but
					// still get a description lookup below.
					switch (rs["hiddenEntID"].lValue)
					{
						case wfEntityIDs.wfArticle:
							rs["EntName"].Value = "Artikel";
							break;
						case wfEntityIDs.wfWPText:
							rs["EntName"].Value = "Text";
							break;
						case wfEntityIDs.wfSupportCases:
							rs["EntName"].Value = "Supportfall";
							break;
					}
                    rs["RecDesc"].Value = dorrador.Sys.Main.Entities.gsGetEntityDesc(oClientInfo, rs["hiddenEntID"].lValue, rs["hiddenRecID"].lValue, wfEnumEntityDescType.wfLookupDescAndMatchcode);
					rs.MoveNext();
				}
			}
			return rs;
		}

		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			switch (mlEntityID)
			{
				case 0:
					return Dictionary.gsTranslate(oClientInfo, "Aktuelle Bewertungen");
				case wfEntityIDs.wfArticle:
					return Dictionary.gsTranslate(oClientInfo, "Artikel Bewertungen");
				case wfEntityIDs.wfWPText:
					return Dictionary.gsTranslate(oClientInfo, "Text Bewertungen");
				case wfEntityIDs.wfSupportCases:
					return Dictionary.gsTranslate(oClientInfo, "Supportfall Bewertungen");
				default:
					return "";
			}
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		#region Help-Functions
		/// <summary>
		/// The address join is a LEFT JOIN, so ratings without an address stay in the list; the
		/// entity joins are INNER, so with a chosen entity only ratings whose record exists in that
		/// entity's table remain.
		/// </summary>
		private string msGetTables()
		{
			string sTables;

			sTables = "tdRatings LEFT JOIN tdAddresses A on A.AddressID = tdRatings.AddressID";

			// Entity 0 adds no entity table, so its fields may not use the P, T or C aliases.
			switch (mlEntityID)
			{
				case wfEntityIDs.wfArticle:
					sTables += " INNER JOIN tdProducts P ON P.ProductID=tdRatings.RecordID ";
					break;
				case wfEntityIDs.wfWPText:
					sTables += " INNER JOIN tdWPTexts T ON T.TextID=tdRatings.RecordID ";
					break;
				case wfEntityIDs.wfSupportCases:
					sTables += " INNER JOIN tdSupportCases C ON C.CaseID=tdRatings.RecordID ";
					break;
			}

			return sTables;
		}

		/// <summary>
		/// Combines the entity filter, the date range and entity-specific criteria into one WHERE
		/// text shared by the count and the body.
		/// </summary>
		private string msGetClause(ClientInfo oClientInfo, string sParams)
		{
		    string sClause = "";
		    string sClauseAdd = "";

            // With entity 0 no EntityID condition is added, so ratings of all entities match.
            if (mlEntityID != 0)
                sClause = "EntityID=" + mlEntityID.ToString();
            // Each criteria entry pairs a request parameter name with a condition template,
            // entries ending in a semicolon; the placeholders are filled from the parameter values
            // by gsBuildClauseFromXML.
            string sCrit = "txtDateFrom: tdRatings.RatingDate >=$Date$; " +
                "txtDateTo: tdRatings.RatingDate <=$Date$; ";
            switch (mlEntityID)
			{
				case wfEntityIDs.wfArticle:
					sCrit += "txtProductNumberFromExt: P.ProductNumber >='$1';" +
						"txtProductNumberToExt: P.ProductNumber <='$1';";
				    // A product group restricts the list either to that group alone or, when the
				    // subgroup checkbox is set, to every group whose tree value starts with the
				    // chosen group's tree value.
				    var sProdGrp = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
				    if (sProdGrp.bIsNotNullOrEmpty())
				    {
						if (XmlFunctions.gsGetXMLText(sParams, "chkProductSubGroup").bIsNullOrEmpty())
						    sClauseAdd = "P.ProductGroup=" + DataTools.gsStr2Sql(sProdGrp);
						else
						{
						    string sSearchStr = DataMethods .gsGetDBValue(oClientInfo , "ProductGroupTree",
						        "tdProductGroups", "ProductGroupName=" + DataTools.gsStr2Sql(sProdGrp), "", wfEnumDataSources.wfDataSourceData);
						    // The prefix match takes the group itself and all its descendants: a
						    // tree value T matches every ProductGroupTree LIKE 'T%'. If the group
						    // has no tree value the filter falls back to the exact group name.
						    if (sSearchStr.bIsNotNullOrEmpty())
						        sClauseAdd = "P.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sSearchStr + "%").gs2Sql() + ")";
						    else
						        sClauseAdd = "P.ProductGroup=" + DataTools.gsStr2Sql(sProdGrp);
                        }
				    }
				    sClause = sClause.gsClauseAnd(sClauseAdd);
					break;
				case wfEntityIDs.wfWPText:
					sCrit += "txtTextDesc: T.TextDesc like '%$1%';";
				    // Same group logic as for products, but over text groups and with the checkbox
				    // named chbSubGroups.
				    string sTextGrp = XmlFunctions.gsGetXMLText(sParams, "cboTextGroup");
				    if (sTextGrp.bIsNotNullOrEmpty())
				    {
						if (XmlFunctions.gsGetXMLText(sParams, "chbSubGroups").bIsNullOrEmpty())
						    sClauseAdd = "T.TextGroup=" + DataTools.gsStr2Sql(sTextGrp);
						else
						{
						    string sSearchStr = DataMethods.gsGetDBValue(oClientInfo, "GroupTree",
						        "tdWPTextGroups", "GroupName=" + DataTools.gsStr2Sql(sTextGrp), "", wfEnumDataSources.wfDataSourceData);
						    if (sSearchStr.bIsNotNullOrEmpty())
						        sClauseAdd = "T.TextGroup IN (SELECT GroupName FROM tdWPTextGroups WHERE GroupTree LIKE " + (sSearchStr + "%").gs2Sql() + ")";
						    else
						        sClauseAdd = "T.TextGroup=" + DataTools.gsStr2Sql(sTextGrp);
                        }
				    }
				    sClause = sClause.gsClauseAnd(sClauseAdd);
					break;
				case wfEntityIDs.wfSupportCases:
					sCrit += "txtSupportCaseFromExt: C.CaseNumber >='$1';" +
						"txtSupportCaseToExt: C.CaseNumber <='$1';";
					break;
			}

			// The date and entity criteria are appended last, after any group condition.
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sCrit, sParams));
			return sClause;
		}

		#endregion
	}

	/// <summary>
	/// Average-rating report: one row per rated record of the chosen entity, with the mean rating.
	/// </summary>
	public class RatingsAverage : dorrador.BusinessTasks.Reporting.wfIRptInterface.IRptInterface
	{
		/// <summary>
		/// Read from cboEntityID (not txtEntityID as in Ratings) and again only set in
		/// glGetRptPageCount, which must run first.
		/// </summary>
		private int mlEntityID;

		public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
		{
			mlEntityID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams,"cboEntityID"));
			// Counting distinct RecordID gives the number of rows the grouped body produces, one
			// per rated record, so the page count matches the grouped pages.
			long lCount = DataMethods.glGetDBCount(oClientInfo, "tdRatings", msGetClause(sParams), "distinct RecordID", wfEnumDataSources.wfDataSourceData);
			
			if (lCount > 0)
			{
				long lSettingsID = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
				return Convert.ToInt32((((lCount - 1) / lSettingsID)) + 1);
			}
			else
			{
				return 0;
			}
		}

		public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
		{
		    return null;
		}

		public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, Object vntGroupValue)
		{
		    return null;
		}

		/// <summary>
		/// Without a matching entity only the average column is produced; the body then selects the
		/// average alone.
		/// </summary>
		public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
		{
			clsRptHeader oHeader = new clsRptHeader();

			switch (mlEntityID)
			{
				case wfEntityIDs.wfArticle:
					oHeader.gAddItem("100", "Artikelnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					oHeader.gAddItem("*", "Kurzbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
				case wfEntityIDs.wfWPText:
					oHeader.gAddItem("*", "Textbezeichnung", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
				case wfEntityIDs.wfSupportCases:
					oHeader.gAddItem("100", "Supportfallnr", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					oHeader.gAddItem("*", "Supportfall", wfIRptInterface.PublicEnums.wfEnumAligns.wfLeft);
					break;
			}
			// The average is the one right-aligned column.
			oHeader.gAddItem("100", "Durchschnittswert", wfIRptInterface.PublicEnums.wfEnumAligns.wfRight);
			
			return oHeader;
		}

		public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
		{
			int lSettingsID = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
			Recordset rs;
			string sFields = "";
			string sTables;
			string sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "");
			if (!System.Text.RegularExpressions.Regex.IsMatch(sOrder ?? "", @"^[\w\.\s,\[\]]*$")) sOrder = "";

			sTables = "tdRatings ";
			
			switch (mlEntityID)
			{
				case wfEntityIDs.wfArticle:
					// MIN over the joined descriptive columns yields one value per group; all rows
					// of one RecordID join the same product, so MIN just picks that value.
					sFields = "RecordID AS EntityProducts, MIN(P.ProductNumber), MIN(P.Matchcode), ";
					sTables += " INNER JOIN tdProducts P on P.ProductID=tdRatings.RecordID";
					break;
				case wfEntityIDs.wfWPText:
					sFields = "RecordID AS EntityWPTexts, MIN(T.TextDesc), ";
					sTables += " INNER JOIN tdWPTexts T on T.TextID=tdRatings.RecordID";
					break;
				case wfEntityIDs.wfSupportCases:
					sFields = "RecordID AS EntitySupportCases, MIN(C.CaseNumber), MIN(C.CaseDesc), ";
					sTables += " INNER JOIN tdSupportCases C on C.CaseID=tdRatings.RecordID";
					break;
			}
			// Casting to Money before AVG keeps fractions, since AVG over an integer column stays
			// integer: ratings 3 and 4 average to 3.5 instead of 3.
			sFields += "AVG(CAST(Rating AS Money)) AS Rate";

			// RecordID is passed in the place Ratings leaves empty, and the MIN and AVG fields
			// rely on rows being aggregated per RecordID.
			rs = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lSettingsID, sFields, sTables,
                msGetClause(sParams), "RecordID", sOrder, wfEnumDataSources.wfDataSourceData);

			return rs;
		}

		public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
		{
			return Dictionary.gsTranslate(oClientInfo, "Durchschnittsbewertung");
		}

		public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
		{
			return "";
		}

		#region Help-Functions

		/// <summary>
		/// Unlike Ratings, the EntityID condition is always added, so entity 0 filters on
		/// EntityID=0; no group or number ranges are applied.
		/// </summary>
		private string msGetClause(string sParams)
		{
			string sClause;
			string sCrit = "txtDateFrom: tdRatings.RatingDate >=$Date$; " +
					"txtDateTo: tdRatings.RatingDate <=$Date$; ";

			sClause = XmlFunctions.gsBuildClauseFromXML(sCrit, sParams);
			sClause = sClause.gsClauseAnd("EntityID=" + mlEntityID.ToString());

			return sClause;
		}

		#endregion
	}

    public class ToolFunctions
    {
        /// <summary>Ermittelt eine Filter-Clause für Auswertungen</summary>
        public static string gsGetGeneralFilterClause(ClientInfo oClientInfo, string sParams, bool bPos)
        {
            // Overload that always includes the portal condition when a portal id is given.
            return gsGetGeneralFilterClause(oClientInfo, sParams, bPos, false);
        }

        /// <summary>
        /// Expects a semicolon-separated list in fixed positions: date from, date to, portal,
        /// access filter, visitor type, marketing attribute, marketing key, referer, sub-keys flag,
        /// empty-key flag and region. The result refers to the alias l, and to lp when bPos is set,
        /// so the caller's query must define them.
        /// </summary>
        public static string gsGetGeneralFilterClause(ClientInfo oClientInfo, string sParams, bool bPos, bool bNoPortalClause)
        {
            string[] oParaAry;
            int lPortalID, lAccessFilter, lMarketingKey, lType, lReferer;
            string sMarketingAttribute;
            DateTime dtDateFrom, dtDateTo;
            bool bSubKeys, bMarketingKeyEmpty;
            string sRegionName;
            string sClause = "";

            // The appended semicolons make sure positions up to 10 exist even when the caller
            // passes fewer fields; missing ones read as empty and convert to 0, false or no date.
            sParams = sParams + ";;;;;;;;;;;;;";
            oParaAry = StringFunctions.Split(sParams, ";");

            dtDateFrom = DataTypeFunctions.gdtCDate(oParaAry[0]);
            dtDateTo = DataTypeFunctions.gdtCDate(oParaAry[1]);
            lPortalID = DataTypeFunctions.glCInt(oParaAry[2]);
            lAccessFilter = DataTypeFunctions.glCInt(oParaAry[3]);
            lType = DataTypeFunctions.glCInt(oParaAry[4]);
            sMarketingAttribute = oParaAry[5];
            lMarketingKey = DataTypeFunctions.glCInt(oParaAry[6]);
            lReferer = DataTypeFunctions.glCInt(oParaAry[7]);
            bSubKeys = DataTypeFunctions.gbCBool(oParaAry[8]);
            bMarketingKeyEmpty = DataTypeFunctions.gbCBool(oParaAry[9]);
            sRegionName = oParaAry[10];

            // bNoPortalClause lets a caller skip the portal EXISTS condition even when a portal is
            // given.
            if (lPortalID != 0 && !bNoPortalClause)
                sClause = sClause.gsClauseAnd(gsGetPortalClause(oClientInfo, lPortalID));

            // bPos filters on the click date of the page-position rows (lp), otherwise on the
            // first hit of the log row (l).
            if (bPos)
            {
                if (DataTypeFunctions.gbDate(dtDateFrom))
                    sClause = DataTools.gsClauseAnd(sClause, "lp.ClickDate>=" + DataTools.gsDate2Sql(dtDateFrom));
                if (DataTypeFunctions.gbDate(dtDateTo))
                    sClause = DataTools.gsClauseAnd(sClause, "lp.ClickDate<" + DataTools.gsDate2Sql(dtDateTo.AddDays(1)));
            }
            else
            {
                if (DataTypeFunctions.gbDate(dtDateFrom))
                    sClause = DataTools.gsClauseAnd(sClause, "l.FirstHit>=" + DataTools.gsDate2Sql(dtDateFrom));
                if (DataTypeFunctions.gbDate(dtDateTo))
                    sClause = DataTools.gsClauseAnd(sClause, "l.FirstHit<" + DataTools.gsDate2Sql(dtDateTo.AddDays(1)));
            }

            if (lAccessFilter != 0)
                sClause = sClause.gsClauseAnd(gsGetAccessFilterClause(oClientInfo, lAccessFilter));

            // The empty-key flag takes precedence: when set, the marketing key and sub-keys
            // settings are ignored.
            if (bMarketingKeyEmpty)
                sClause = sClause.gsClauseAnd("l.MarketingKey IS NULL ");
            else if (lMarketingKey != 0)
            {
                if (bSubKeys)
                {
                    // Matches the key itself or any key whose MarketingKeyTree starts with the
                    // given key's tree, that is, the key and all keys beneath it.
                    string sSubClause = "(l.MarketingKey=" + lMarketingKey.ToString() +
                        " OR l.MarketingKey IN (SELECT MK.MarketingKeyID FROM tdMarketingKeys MK WITH (NOLOCK) " +
                        " WHERE MK.MarketingKeyTree LIKE (SELECT MKT.MarketingKeyTree + '%' FROM tdMarketingKeys MKT WHERE MKT.MarketingKeyID="
                        + lMarketingKey.ToString() + ")))";
                    sClause = sClause.gsClauseAnd(sSubClause);
                }
                else
                    sClause = sClause.gsClauseAnd("l.MarketingKey=" + lMarketingKey.ToString());
            }

            if (!string.IsNullOrEmpty(sRegionName))
            {
                // The region's codes are stored as one comma-separated value and turned into an
                // SQL IN list.
                string lstRegiCodes = DataMethods.gsGetDBValue(oClientInfo, "CountryCodes", "tdWPReportRegions", "RegionName=" + sRegionName.gs2Sql(), "", wfEnumDataSources.wfDataSourceData);
                if (!string.IsNullOrEmpty(lstRegiCodes))
                {
                    string normRegiCodes = string.Empty;
                    // stellen sicher, dass keine doppelteinträge und nur "anführungszeichen wrapped" codes zustande kommen
                    foreach (string code in lstRegiCodes.Split(','))
                    {
                        string tmpCode = code.Trim();
                        if (string.IsNullOrEmpty(tmpCode))
                            continue;
                        tmpCode = tmpCode.gs2Sql();
                        // The duplicate check searches the quoted code in the list built so far: "
                        // AT, DE,AT" gives 'AT','DE'.
                        if (!normRegiCodes.Contains(tmpCode))
                            normRegiCodes += tmpCode + ",";
                    }
                    // hinten angehängter Beistrich muss weg!!
                    normRegiCodes = normRegiCodes.TrimEnd(',');
                    sClause = sClause.gsClauseAnd("l.CountryCode IN (" + normRegiCodes + ")");
                }
            }

            // Visitor type 1 and 2 select by RepeatVisitor value 0 and -1; any other value adds no
            // condition.
            if (lType == 1)
                sClause = sClause.gsClauseAnd("l.RepeatVisitor=0");
            else if (lType == 2)
                sClause = sClause.gsClauseAnd("l.RepeatVisitor=-1");

            // Referer values 1 to 6 each select one referer condition; 0 or any other value adds
            // none.
            if (lReferer == 1)
                // alle externen Referers
                sClause = sClause.gsClauseAnd("l.Referer IS NOT NULL");
            else if (lReferer == 2) // google
                sClause = sClause.gsClauseAnd("l.RefererShort like 'www.google.%'");
            else if (lReferer == 3) // google Ads
                sClause = sClause.gsClauseAnd("l.RefererShort like 'www.googlead%'");
			else if (lReferer == 4) // other websearch (yandex, yahoo, bing)
				sClause = sClause.gsClauseAnd("(l.RefererShort like '%yahoo.%' OR l.RefererShort like '%yandex.%' or l.RefererShort like '%.bing.%')");
            else if (lReferer == 5) // own referers
            {
				// Own referers come from a semicolon-separated general property; if it is empty or
				// holds only blanks, option 5 adds no condition.
				string ownReferers = GeneralProperties.gsGetGeneralProperty(oClientInfo, "WebportalReportOwnReferers", string.Empty);
				if (!string.IsNullOrEmpty(ownReferers))
				{
					string reqOwnRef = string.Empty;
					foreach (string ownRef in ownReferers.Split(';'))
					{
						string tmpOwnRef = ownRef.Trim();
						if (!string.IsNullOrEmpty(tmpOwnRef))
						{
							if (string.IsNullOrEmpty(reqOwnRef))
								reqOwnRef = tmpOwnRef.gs2Sql();
							else
								reqOwnRef = reqOwnRef + "," + tmpOwnRef.gs2Sql();
						}
					}
					if (!string.IsNullOrEmpty(reqOwnRef))
						sClause = sClause.gsClauseAnd("l.RefererShort IN (" + reqOwnRef + ")");
				}
            }
            else if (lReferer == 6) // no Referer
                sClause = sClause.gsClauseAnd("l.Referer IS NULL");

            // The marketing attribute is checked on the address linked to the log row through an
            // EXISTS subquery.
            if (sMarketingAttribute.bIsNotNullOrEmpty())
                sClause = sClause.gsClauseAnd("EXISTS (SELECT * FROM tdAddresses a WITH (NOLOCK) WHERE a.AddressID=l.AddressID AND a.MarketingAttribute=" + sMarketingAttribute.gs2Sql() + ")");

            return sClause;
        }
        /// <summary>
        /// Restricts log rows (alias l) to those with at least one page position on a page of the
        /// given portal; portal 0 gives an empty clause.
        /// </summary>
        public static string gsGetPortalClause(ClientInfo oClientInfo, int lPortalID)
        {
            if (lPortalID == 0)
                return "";
            else
                return	"EXISTS( SELECT p.PortalID " +
                    " FROM tdWPPages p WITH (NOLOCK) " +
                    " INNER JOIN tdWPLogPos lp WITH (NOLOCK) ON p.PageID=lp.PageID " +
                    " WHERE lp.LogID=l.LogID AND p.PortalID=" + lPortalID.ToString() + ")";
        }


        /// <summary>
        /// Filter 1 keeps only log rows whose remote IP is in the internal list, filter 2 drops
        /// them; any other value returns an empty clause.
        /// </summary>
        public static string gsGetAccessFilterClause(ClientInfo oClientInfo, int lAccessFilter)
        {
            if (lAccessFilter == 0)
                return ""; // kein Filter
            else
            {
                string sInternIP = GeneralProperties.gsGetGeneralProperty(oClientInfo, "WebportalReportInternURLs", "");
                // Without an internal list, filter 1 returns 1=2, which matches no row, while
                // filter 2 falls through to an empty clause and keeps every row.
                if (sInternIP.bIsNullOrEmpty())
                {
                    if (lAccessFilter == 1)
                        return "1=2";
                }
                else
                {
                    string[] aryURLs = sInternIP.Split(';');
                    string allowed = string.Empty;

                    // Every entry is trimmed and quoted; unlike the region list, empty entries are
                    // not skipped.
                    foreach (string oneURL in aryURLs)
                    {
                        if (string.IsNullOrEmpty(allowed))
                            allowed = oneURL.Trim().gs2Sql();
                        else
                            allowed = allowed + "," + oneURL.Trim().gs2Sql();
                    }

                    if (lAccessFilter == 1)
                        return "l.RemoteIP IN (" + allowed + ")";
                    else if (lAccessFilter == 2)
                        return "l.RemoteIP NOT IN (" + allowed + ")";
                }
                return "";
            }
        }

        /// <summary>
        /// Turns a preset period number into a date range over l.FirstHit, or lp.ClickDate when
        /// bPos is set.
        /// </summary>
        public static string gsGetDefaultDateClause(ClientInfo oClientInfo, int lDateType, bool bPos)
        {
            DateTime From, To;
            string sClause = "";

            // Today at midnight is the upper bound for the rolling periods, and both comparisons
            // below are strict, so today's rows are left out and rows exactly at From's midnight
            // are excluded too.
            To = DateTime.Today; // ohne Zeitangabe

            switch (lDateType)
            {
                case 0: // Letzte 4 Wochen
                    From = To.AddDays(-28);
                    break;
                case 1: // Letzte Woche
                    From = To.AddDays(-7);
                    break;
                case 10: // Letzte 4 Wochen
                    From = To.AddDays(-28);
                    break;
                case 11: // Letzte Woche
                    From = To.AddDays(-7);
                    break;
                case 12: // Gestern
                    From = To.AddDays(-1);
                    break;
                // Previous month: From becomes the first of last month and To the first of this
                // month, so the range is last month without its first midnight.
                case 20: // Vormonat
                    From = To.AddMonths(-1);

                    From = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(From),
                                                        DataTypeFunctions.Month(From), 1);
                    To = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(To),
                                                      DataTypeFunctions.Month(To), 1);
                    break;
                // Any other value gives the previous full week: To becomes this week's Monday
                // (Sunday steps back 6 days, a Wednesday, DayOfWeek 3, steps back 1 - 3 = 2 days)
                // and From the Monday before.
                default: // Letzte Woche
                    if (To.DayOfWeek == DayOfWeek.Sunday)
                        To = To.AddDays(-6); //Montag
                    else
                        To = To.AddDays(1 - (int)To.DayOfWeek); //Montag
                    From = To.AddDays(-7);
                    break;
            }
            if (bPos)
            {
                sClause = sClause.gsClauseAnd("lp.ClickDate>" + From.gs2Sql());
                sClause = sClause.gsClauseAnd("lp.ClickDate<" + To.gs2Sql());
            }
            else
            {
                sClause = sClause.gsClauseAnd("l.FirstHit>" + From.gs2Sql());
                sClause = sClause.gsClauseAnd("l.FirstHit<" + To.gs2Sql());
            }
            return sClause;
        }

        /// <summary>
        /// Fills the country code of the visitor log's rows without one (at most lMaxAmountOfData, 0: all)
        /// from the IP-location service (general property WebportalReportCountryCodeURL, else ip-api.com),
        /// waiting lSleepBetweenRequest ms between its requests; an address it places nowhere gets an
        /// empty code, so it is not asked again. A failed request ends the run (the rest stay for the next).
        /// </summary>
        public static bool gbFillWPLogCountryCode(ClientInfo oClientInfo, string sClause, int lMaxAmountOfData = 0, int lSleepBetweenRequest = 0)
        {
            // Ids are read in LogID order, optionally limited by TOP, and the extra clause from
            // the caller is added with AND.
            string sURL = GeneralProperties.gsGetGeneralProperty(oClientInfo, "WebportalReportCountryCodeURL", "http://ip-api.com");
            var dicCodes = new System.Collections.Generic.Dictionary<string, string>();
            var orqRequest = new System.Net.WebClient();
            bool bOK = true;
            FastRecordset frs = DataMethods.gfrsGetFastRecordset(oClientInfo, (lMaxAmountOfData > 0 ? "TOP " + lMaxAmountOfData.ToString() + " " : "") + "LogID, RemoteIP",
                "tdWPLog", "CountryCode IS NULL AND RemoteIP<>''".gsClauseAnd(sClause), "", "LogID", wfEnumDataSources.wfDataSourceData);
            while (!frs.EOF)
            {
                string sIP = frs[1].sValue, sCountryCode;
                // The dictionary caches each address already resolved in this run, so repeated
                // addresses cause one request and no extra wait.
                if (!dicCodes.TryGetValue(sIP, out sCountryCode))
                {
                    // The pause is only taken before a real request and never before the first
                    // one.
                    if (dicCodes.Count > 0 && lSleepBetweenRequest > 0)
                        System.Threading.Thread.Sleep(lSleepBetweenRequest);
                    try
                    {
                        string sResponse = orqRequest.DownloadString(sURL + "/xml/" + Uri.EscapeDataString(sIP) + "?fields=status,message,countryCode");
                        // Any status other than success gives an empty code, which is still
                        // written so the row leaves the IS NULL selection.
                        sCountryCode = XmlFunctions.gsGetXMLText(sResponse, "status") == "success" ? XmlFunctions.gsGetXMLText(sResponse, "countryCode") : "";
                    }
                    catch (Exception ex)
                    {
                        oClientInfo.LogSysEvent(ex, "gbFillWPLogCountryCode");
                        bOK = false;
                        // The failing row is not updated and the loop ends; rows written so far
                        // keep their codes and the recordset is still closed below.
                        break;
                    }
                    dicCodes[sIP] = sCountryCode;
                }
                var oParams = new QueryParams("CountryCode", sCountryCode);
                oParams.AddParamInt("LogID", frs[0].lValue);
                // An empty parameter would write NULL: a place nowhere is written as an empty code.
                DataMethods2.glDBUpdatePQ(oClientInfo, "tdWPLog", sCountryCode == "" ? "CountryCode=''" : "CountryCode=@CountryCode", "LogID=@LogID", oParams);
                frs.MoveNext();
            }
            frs.Close();
            return bOK;
        }

        /// <summary>
        /// Assigns a browser type to log rows in the date range that have none yet, then fills the
        /// leftovers with the reserved types 1 and 2.
        /// </summary>
        public static bool gbFillWPLogBrowserTypes(ClientInfo oClientInfo, DateTime dtFrom, DateTime dtTo)
        {
            // load all possible user agent definitions
            FastRecordset frsUserAgents = DataMethods.gfrsGetFastRecordset(oClientInfo, "BrowserTypeID, UserAgentString, UserAgentNotString",
	              "tdWPLogStatBrowserTypes", "BrowserTypeID > 2", "", "", wfEnumDataSources.wfDataSourceData);
            
			// set this filter to speed up things....
			string sBaseClause = "tdWPLog.BrowserType IS NULL AND tdWPLog.FirstHit >= " + dtFrom.gs2Sql() + 
				" AND tdWPLog.FirstHit <= " + dtTo.gs2Sql();
            
			// Every update is limited to rows whose BrowserType is still NULL, so a row keeps the
			// first type, in the recordset's order, whose patterns match it.
			while (!frsUserAgents.EOF)
            {
                // Both columns hold semicolon-separated substrings; with wanted "abc;def" and
                // unwanted "xyz" the clause becomes (UserAgent LIKE '%abc%' OR UserAgent LIKE
                // '%def%') AND UserAgent NOT LIKE '%xyz%'.
                string[] agentString = frsUserAgents[1].sValue.Split(';');
                string[] agentNotString = frsUserAgents[2].sValue.Split(';');
                string sAgentClause = string.Empty;
                string sClause = string.Empty;

                // first part is an OR clause for all wanted agentStrings
                foreach (var agent in agentString)
                {
                    if (string.IsNullOrEmpty(agent))
                        continue;
                    var agentString2 = "%" + agent + "%";
                    sAgentClause = sAgentClause.gsClauseOr("tdWPLog.UserAgent LIKE " + agentString2.gs2Sql());
                }

                // second part is an AND clause for all unwanted agentStrings
                if (!string.IsNullOrEmpty(sAgentClause))
                {
                    sAgentClause = "(" + sAgentClause + ")";
                    sClause = sClause.gsClauseAnd(sAgentClause);
                }

                foreach (var agent in agentNotString)
                {
                    if (string.IsNullOrEmpty(agent)) 
                        continue;               
                    var agentString2 = "%" + agent + "%";
                    sClause = sClause.gsClauseAnd(" tdWPLog.UserAgent NOT LIKE " + agentString2.gs2Sql());
                }

                // update all matching entries; a type without any wanted agent string matches none
                if (!string.IsNullOrEmpty(sAgentClause))
                    DataMethods2.glDBUpdate(oClientInfo, "tdWPLog", "BrowserType = " + frsUserAgents[0].lValue, 
					sBaseClause.gsClauseAnd(sClause));

                // Types with only unwanted strings update nothing, as noted above.
                frsUserAgents.MoveNext();
            }
            frsUserAgents.Close();

            // UserAgent not set
            DataMethods2.glDBUpdate(oClientInfo, "tdWPLog", "BrowserType = 1", sBaseClause.gsClauseAnd("tdWPLog.UserAgent IS NULL"));

            // simple bots seem to be identified as anonymous connections
            DataMethods2.glDBUpdate(oClientInfo, "tdWPLog", "BrowserType = 2", sBaseClause);
            // These two fallback updates must run after all typed updates: run first, type 2 would
            // take every row still without a type. The method returns true in every case.
            return true;
        }
    }

    /// <summary>
    /// System event handler used by a timer; only OnBefore acts.
    /// </summary>
    public class TimerFillCountryCode : dorrador.Sys.Main.ISysEvents2
    {
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, Object oParam, ref bool bError, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, Object oParam, ref bool bCancel, ref string sMsg)
        {
            // When the general property is set, each event resolves at most 30 log rows of any
            // kind, waiting 4000 ms between address requests.
            if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "WebportalReportTimerServiceCountryCode"))
                ToolFunctions.gbFillWPLogCountryCode(oClientInfo, string.Empty, 30, 4000);
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, Object oParam, ref string sMsg)
        {
        }
    }
}
