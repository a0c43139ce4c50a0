using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Reporting.wfIRptInterface
{
	/// <summary>
	/// Class ReportingTools
	/// General report helper functions
	/// 
	/// </summary>
	public class ReportingTools
	{
		
		#region " Calculations "
		
		/// <summary>
		/// Compare two decimals and return ...
		/// </summary>
		/// <param name="cData">First decimal</param>
		/// <param name="cDataComp">Decimal to compare</param>
		/// <param name="bComparePart">Return part of first number instead of percentage</param>
		/// <returns>Comparison of the numbers as percentage or part</returns>
		public static decimal gcCompare(decimal cData, decimal cDataComp, bool bComparePart)
		{
			
			// A zero comparison value returns 0 instead of dividing by zero. Otherwise, with cData
			// 150 and cDataComp 120, part mode gives 125 (150 as a percentage of 120) and the
			// default gives 25 (the increase in percent).
			if (cDataComp == decimal.Zero) {return decimal.Zero;}
			else if (bComparePart) {return cData * 100 / cDataComp;}
			else {return (cData - cDataComp) * 100 / cDataComp;}
			
		}
		
		#endregion
		#region " Preparation "
		
		/// <summary>
		/// Return number of pages for the page size defined in the settings (but for NUMERICALREPORT etc.)
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="lRecordCount">Number of records available</param>
		/// <returns>Number of pages</returns>
		public static int glGetRptPageCount(ClientInfo oClientInfo, int lRecordCount)
		{
			
			// Every report shares the report page size, whatever the calling report is.
			int nPageSize = Settings.glGetPageSize(oClientInfo, dorrador.Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
			// record count / page size
			if (lRecordCount > 0) {return (lRecordCount - 1) / nPageSize + 1;}
			else {return 0;}
			
		}
		
		/// <summary>
		/// Add all entity 'Optional fields' (from tsEntityOptionalFields) to the header object
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="oHeader">Report header object</param>
		/// <param name="sEntity">Name of the entity</param>
		/// <param name="sExclude">List of colums/fields to exclude (comma separated values - ONLY if you don't want to hide them with the right-click menu)</param>
		/// <returns>True if succesful</returns>
		public static bool gbAddOptionalFieldsHeader(ClientInfo oClientInfo, clsRptHeader oHeader, string sEntity, string sExclude)
		{
			
			Recordset rs;
			string sExcludeClause = "";
			// Spaces are stripped so that "a, b" matches the same field names as "a,b"; sExclude
			// must not be null.
			sExclude = sExclude.Replace(" ", string.Empty);
			// The whole list is quoted once, and each comma then becomes a closing and opening
			// quote pair, so "a,b" turns into 'a','b' inside NOT IN.
			if (sExclude.bIsNotNullOrEmpty()) {sExcludeClause = " AND FieldName NOT IN (" + StringFunctions.Replace(DataTools.gsStr2Sql(sExclude), ",", "','", true) + ") ";}
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "FieldName,FieldDesc,DefaultWidth", "tsEntityOptionalFields", "EntityName=" + DataTools.gsStr2Sql(sEntity) + sExcludeClause, "", "PosIndex", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rs.EOF)
			{
				// Columns are added in PosIndex order and always flagged optional, so
				// gbSettingShowCol hides them unless the user's setting shows them.
				oHeader.goAddItem(rs["DefaultWidth"].sValue, rs["FieldDesc"].sValue, PublicEnums.wfEnumAligns.wfAlignLeft, rs["FieldName"].sValue, (int)PublicEnums.wfEnumStyles.wfStyleOptional);
				rs.MoveNext();
			}
			// Always returns true; an entity with no optional fields simply adds no columns.
			return true;
		}
		
		/// <summary>
		/// Returns all entity 'Optional fields' (from tsEntityOptionalFields) to the header object
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sEntity">Name of the entity</param>
		/// <param name="sExclude">List of colums/fields to exclude (comma separated values - ONLY if you don't want to hide them with the right-click menu)</param>
		/// <param name="sReplaceTable">Replaces the given table name explicitly (used for example when the table is aliased)</param>
		/// <param name="sReplaceWith">Replaces the given table name explicitly with this (used for our example above)</param>
		/// <returns>List of field names</returns>
		public static string gsGetOptionalFieldsSQL(ClientInfo oClientInfo, string sEntity, string sExclude, string sReplaceTable, string sReplaceWith)
		{
			
			FastRecordset frs;
			string sExcludeClause = "";
			string sExpression;
			FastString sFields = new FastString();
			bool bFirst = true;
			
			sExclude = sExclude.Replace(" ", string.Empty);
			// Both prefixes are normalised to end in a dot so that "t" and "t." behave the same in
			// the replacements below.
			if (sReplaceTable.bIsNotNullOrEmpty() && (StringFunctions.Right(sReplaceTable, 1) != ".")) {sReplaceTable = sReplaceTable + ".";}
			if (sReplaceWith.bIsNotNullOrEmpty() && (StringFunctions.Right(sReplaceWith, 1) != ".")) { sReplaceWith = sReplaceWith + ".";}
			if (sExclude.bIsNotNullOrEmpty()) {sExcludeClause = " AND FieldName NOT IN (" + StringFunctions.Replace(DataTools.gsStr2Sql(sExclude), ",", "','", true) + ") ";}
			frs = DataMethods.gfrsGetFastRecordset(oClientInfo, "FieldName", "tsEntityOptionalFields", "EntityName=" + DataTools.gsStr2Sql(sEntity) + sExcludeClause, "", "PosIndex", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!frs.EOF)
			{
				sExpression = frs[0].sValue;
				//If clause starts with a bracket, no replaces are needed
				if (StringFunctions.Left(sExpression, 1) == "(")
				{
					if (sReplaceTable.bIsNotNullOrEmpty()) {sExpression = StringFunctions.Replace(sExpression, sReplaceTable, sReplaceWith, false);}
				}
				else
				{
					if (sReplaceTable.bIsNotNullOrEmpty()) {sExpression = StringFunctions.Replace(sExpression, sReplaceTable, "", false);}
					if (sReplaceWith.bIsNotNullOrEmpty()) {sExpression = sReplaceWith + sExpression;}
				}
				// Yields "f1, f2" with no leading separator; an empty string when the entity has
				// no optional fields.
				if (bFirst) {bFirst = false;}
				else {sFields.bAppend(", ");}
				sFields.bAppend(sExpression);
				frs.MoveNext();
			}
			return sFields.sString;
		}
		
		/// <summary>
		/// Check settings for the report to decide if a column should be shown - or not
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sReportName">Name of the report</param>
		/// <param name="sCol">Name of the column</param>
		/// <param name="bOptionalCol">Is a optional field in the report?</param>
		/// <returns>True if the col should be shown</returns>
		public static bool gbSettingShowCol(ClientInfo oClientInfo, string sReportName, string sCol, bool bOptionalCol = false)
		{
			int lSettingID;
			
			// Get cached settings
			string sSettingsName = oClientInfo.oSessionCache.gsGetValue("Reporting", "Settings", "Name", sReportName);
			// The setting name comes from the session cache under the report name, and settings
			// are looked up per current user. A missing row yields 0, which is treated as no
			// settings.
			lSettingID = DataMethods.glGetDBValue(oClientInfo, "SettingID", "tsReportingSettings", "ReportingSettingName=" + DataTools.gsStr2Sql(sSettingsName) + " AND UserName=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser), 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Without saved settings, regular columns are shown and optional ones are hidden.
			if (lSettingID == 0) {return !bOptionalCol;}
			Recordset rs;
			// Check the translated column description first
			string sColTranslated = Dictionary.gsTranslate(oClientInfo, sCol);
			// A saved entry for the translated description wins over one for the raw name; the raw
			// lookup runs only if the translation differs or has no entry.
			if (sColTranslated != sCol)
			{
				rs = DataMethods.grsGetDBRecordset(oClientInfo, "ShowCol", "tsReportingSettingCols", "SettingID=" + lSettingID.ToString() + " AND ColDesc=" + DataTools.gsStr2Sql(sColTranslated), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!rs.EOF) {return rs["ShowCol"].bValue;}
			}
			rs = DataMethods.grsGetDBRecordset(oClientInfo, "ShowCol", "tsReportingSettingCols", "SettingID=" + lSettingID.ToString() + " AND ColDesc=" + DataTools.gsStr2Sql(sCol), "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (!rs.EOF) {return rs["ShowCol"].bValue;}
			else {return !bOptionalCol;}
		}
		
		/// <summary>
		/// Sets the report footer text displayed by the numeric report engine or other multi purpose report engines
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="sFooterText">Footer text for all following reports</param>
		/// <returns>True if succesful</returns>
		public static bool gbSetReportFooterText(ClientInfo oClientInfo, string sFooterText)
		{
			// Stored in the session cache, so the text applies to every later report in the same
			// session until it is set again.
			return oClientInfo.oSessionCache.gbSetValue("ASPSystem", "Reporting", "ReportFooterText", sFooterText);
		}
		
		/// <summary>
		/// Returns the report footer text displayed by the numeric report engine or other multi purpose report engines
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <returns>Returns the defined value</returns>
		public static string gsGetReportFooterText(ClientInfo oClientInfo)
		{
			// Returns an empty string when no footer text was set in this session.
			return oClientInfo.oSessionCache.gsGetValue("ASPSystem", "Reporting", "ReportFooterText", "");
		}
		
		/// <summary>
		/// Add Attribute columns to other base table columns (JOIN)
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="lEntityID">Entity ID (use footer:gEntityReferene(sEntityName)</param>
		/// <param name="oHeader">Report header object</param>
		/// <param name="bOptional">Are those attributes optional fields?</param>
		/// <param name="sJoinField">Join field in the currently outer table</param>
		/// <param name="sFields">Currently selected fields (not including the fields of the attributes)</param>
		/// <param name="sTables">Currently selected tables (not including the table of the attributes)</param>
		public static void gAddAttributeColumns(ClientInfo oClientInfo, int lEntityID, clsRptHeader oHeader, bool bOptional, string sJoinField, ref string sFields, ref string sTables)
		{
			// The GROUP BY field list is built but thrown away by this overload.
			string fields = "";
			gAddAttributeColumns(oClientInfo, lEntityID, oHeader, bOptional, sJoinField, ref sFields, ref sTables, ref fields);
		}
		
		/// <summary>
		/// Add Attribute columns to other base table columns (JOIN)
		/// </summary>
		/// <param name="oClientInfo">Currently logged in client</param>
		/// <param name="lEntityID">Entity ID (use footer:gEntityReferene(sEntityName)</param>
		/// <param name="oHeader">Report header object</param>
		/// <param name="bOptional">Are those attributes optional fields?</param>
		/// <param name="sJoinField">Join field in the currently outer table</param>
		/// <param name="sFields">Currently selected fields (not including the fields of the attributes)</param>
		/// <param name="sTables">Currently selected tables (not including the table of the attributes)</param>
		/// <param name="sGroupByFields">Inserted with all field names</param>
		/// <remarks>A initial and trailing space is added (empty if none are selected)</remarks>
		public static void gAddAttributeColumns(ClientInfo oClientInfo, int lEntityID, clsRptHeader oHeader, bool bOptional, string sJoinField, ref string sFields, ref string sTables, ref string sGroupByFields)
		{
			Recordset rsa;
			// The alias contains the entity ID, so attribute joins for different entities in one
			// query do not collide. It starts with a space, which the join below relies on after
			// "AS".
			string sTableAlias = " av" + lEntityID.ToString();
			int lStyles = 0;
			
			string sExpression;
			string sGroupByExpression;
			
			FastString sExpressions = new FastString();
			FastString sGroupByExpressions = new FastString();
			
			// With no header nothing is changed, including sFields and sTables.
			if (oHeader == null) {return;}
			if (bOptional) {lStyles = (int)PublicEnums.wfEnumStyles.wfStyleOptional;}
			
			string sPerstr = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Attributes", "");
			// Only attributes the user may see and that target this entity are listed, sorted by
			// description.
			sPerstr = sPerstr.gsClauseAnd("tdAttributeTargets.AttributeEntity = " + lEntityID.ToString());
			rsa = DataMethods.grsGetDBRecordset(oClientInfo, "tdAttributes.AttributeName, tdAttributes.AttributeDesc, tdAttributes.AttributeType, tdAttributes.FieldEntity, tdAttributes.FieldEntityDescType", "tdAttributes INNER JOIN tdAttributeTargets ON tdAttributes.AttributeName = tdAttributeTargets.AttributeName", sPerstr, "", "tdAttributes.AttributeDesc", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsa.EOF)
			{
				
				if ((rsa["AttributeType"].lValue == (int)dorrador.Sys.Main.PublicEnums.wfEnumAttributeTypes.wfAttributeText) || (rsa["AttributeType"].lValue == (int)dorrador.Sys.Main.PublicEnums.wfEnumAttributeTypes.wfAttributeMemo))
				{
					// memo type - all others may include memo values, so we must handle them as memo as well
					sExpression = " convert(nvarchar(4000), " + sTableAlias + ".Attr_" + rsa[0].sValue + ") ";
					// Text and memo values are converted to nvarchar(4000) so that the column can
					// also be grouped on.
					sGroupByExpression = sExpression;
				}
				else if ((rsa["AttributeType"].lValue == (int)dorrador.Sys.Main.PublicEnums.wfEnumAttributeTypes.wfAttributeBoolean))
				{
					// boolean type - convert to yes/no
					sExpression = " CASE cast(" + sTableAlias + ".Attr_" + rsa[0].sValue + @" as nvarchar) WHEN '-1' Then " + Dictionary.gsTranslate(oClientInfo, "Ja").gs2Sql() + " WHEN '' THEN " + Dictionary.gsTranslate(oClientInfo, "Nein").gs2Sql() + " END ";
					// Only '-1' and '' are mapped to yes or no; any other stored value produces
					// NULL from the CASE.
					sGroupByExpression = sExpression;
				}
				else if ((rsa["AttributeType"].lValue == (int)dorrador.Sys.Main.PublicEnums.wfEnumAttributeTypes.wfAttributeEntityReference))
				{
					// user reference - get names
					Recordset rse = DataMethods.grsGetDBRecordset(oClientInfo, "DBIndexField,ExternalIndexField,DescriptionField,DBTableName,DBDefaultClause,DescriptionTable,DescriptionClause,DBIndexFieldType", "tsEntities", "EntityName=" + rsa["FieldEntity"].sValue.gs2Sql(),"", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// A referenced entity is shown through a correlated subquery that reads its
					// number and/or description according to FieldEntityDescType.
					if (!rse.EOF)
					{
						sExpression = "(SELECT ";
						switch (rsa["FieldEntityDescType"].lValue)
						{
							// datatype/further use: 0: normal, 1: number, 2: only description, 3: number + description
							case 0:
							case 1:
							case 3:
								sExpression = sExpression + rse["ExternalIndexField"].sValue;
								break;
						}
						// For type 3 the number and the description are joined as "number,
						// description".
						if (rsa["FieldEntityDescType"].lValue == 3)
						{
							sExpression = sExpression + " + ', ' + ";
						}
						if ((rsa["FieldEntityDescType"].lValue == 2) || (rsa["FieldEntityDescType"].lValue == 3))
						{
							if (rse["DescriptionTable"].sValue.bIsNullOrEmpty())
							{
								sExpression = sExpression + rse["DescriptionField"].sValue;
							}
							else
							{
								// When the description lives in a separate table, it is fetched by
								// a nested subquery with that entity's own clause.
								sExpression = sExpression + "(SELECT " + rse["DescriptionField"].sValue + " FROM " + rse["DescriptionTable"].sValue + " WHERE " + rse["DescriptionClause"].sValue + ")";
							}
						}
						//--- table
						sExpression = sExpression + " FROM " + rse["DBTableName"].sValue;
						//--- clause
						sExpression = sExpression + " WHERE ";
						if (rse["DBDefaultClause"].sValue.bIsNotNullOrEmpty())
						{
							sExpression = sExpression + rse["DBDefaultClause"].sValue + " AND ";
						}
						// Variant option handling: make necessary cast
						string sReferenceBy = rse["DBTableName"].sValue + "." + rse["DBIndexField"].sValue;
						// A non-zero index type casts the key to nvarchar so that it compares with
						// the attribute value stored as text.
						if (rse["DBIndexFieldType"].lValue != 0)
						{
							sReferenceBy = "CAST(" + sReferenceBy + " AS nvarchar)";
						}
						sExpression = sExpression + sTableAlias + ".Attr_" + rsa[0].sValue + " = " + sReferenceBy;
						sExpression = sExpression + ")";
						// Grouping uses the raw attribute value, because a correlated subquery
						// cannot appear in GROUP BY.
						sGroupByExpression = sTableAlias + ".Attr_" + rsa[0].sValue;
						//---
					}
					else
					{
						// If the referenced entity is not defined, the raw stored value is shown.
						sExpression = sTableAlias + ".Attr_" + rsa[0].sValue;
						sGroupByExpression = sExpression;
					}
					
				}
				else
				{
					sExpression = sTableAlias + ".Attr_" + rsa[0].sValue;
					sGroupByExpression = sExpression;
				}
				
				// Each expression starts with ", " so that the list can be added directly after
				// existing fields.
				sExpressions.bAppend(", " + sExpression);
				sGroupByExpressions.bAppend(", " + sGroupByExpression);
				
				// alignment of header cell: numeric types should be numerals
				if (rsa["AttributeType"].lValue == (int) dorrador.Sys.Main.PublicEnums.wfEnumAttributeTypes.wfAttributeNumeric)
				{
					// The width is fixed at 100 and the name is left empty, so these columns
					// cannot be found through goGetItem.
					oHeader.gAddItem("100", rsa[1].sValue, PublicEnums.wfEnumAligns.wfAlignRight, "", lStyles);
				}
				else
				{
					oHeader.gAddItem("100", rsa[1].sValue, PublicEnums.wfEnumAligns.wfAlignLeft, "", lStyles);
				}
				rsa.MoveNext();
			}
			
			// The LEFT JOIN keeps rows that have no attribute values. It is added even when no
			// attributes were found.
			sTables = sTables + " LEFT JOIN tdAttributeValues AS" + sTableAlias + "  ON " + sJoinField + "=" + sTableAlias + ".RecordID AND " + sTableAlias + ".EntityID = " + lEntityID.ToString();
			// The attribute fields are appended to sFields and sGroupByFields, as the join to
			// sTables.
			sExpressions.bAppend(" ");
			sGroupByExpressions.bAppend(" ");
			sFields = sFields + sExpressions.sString;
			sGroupByFields = sGroupByFields + sGroupByExpressions.sString;
		}
		
		#endregion
		
	}
}
