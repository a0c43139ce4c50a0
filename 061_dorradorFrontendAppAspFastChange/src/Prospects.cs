/*
 * Builds a WHERE fragment over tdProspects joined to tdAddresses from the prospect selection
 * dialog (client value "fastchange_prospectsSelectProspects") in msGetClause. The list, TOP, paged
 * and change methods all filter through it. goShowChanges passes the clause, three change areas
 * and their translated captions to FastChange.goChangeData. Attribute values for prospects are
 * stored under entity 1000 and keyed by AddressID, not ProspectID; lChangeAttributeValue and
 * sAttributeClause follow that.
 */
using System;

	using dorrador.Sys.Data;
	using dorrador.Sys.Main;
	using dorrador.Sys.Tools;
	using dorrador.Sys.Xml;
	using dorrador.Sys.Permissions;

namespace dorrador.FrontendApp.AspFastChange
{
	public class Prospects
	{
		/// <summary>
		/// Returns ProspectNumber and the address Matchcode for every matching prospect; the join
		/// lets the clause test address columns such as PostalCode and Country.
		/// </summary>
		public static Recordset grsSelectProspects(ClientInfo oClientInfo)
		{
			string sSql;
			string sClause;

			sSql = "SELECT tdProspects.ProspectNumber, tdAddresses.Matchcode FROM tdProspects INNER JOIN tdAddresses ON tdProspects.AddressID = tdAddresses.AddressID";
			sClause = msGetClause(oClientInfo);
			sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

			return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
		}

		/// <summary>
		/// lTop &gt; 0 adds a TOP limit, e.g. lTop = 20 gives "SELECT TOP 20 ..."; otherwise every
		/// matching row is returned.
		/// </summary>
		public static Recordset grsSelectProspects(ClientInfo oClientInfo, int lTop)
		{
			string sSql;
			string sClause;

			sSql = @"SELECT";
			if(lTop > 0)
				sSql = sSql + " TOP " + lTop;
			sSql = sSql + " tdProspects.ProspectNumber, tdAddresses.Matchcode FROM tdProspects INNER JOIN tdAddresses ON tdProspects.AddressID = tdAddresses.AddressID";
			sClause = msGetClause(oClientInfo);
			sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

			return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
		}

		/// <summary>
		/// Counts the matching rows into lRecordCountTotal, then returns one page ordered by
		/// ProspectNumber, with the count and page sharing one clause.
		/// </summary>
		public static Recordset grsSelectProspects(ClientInfo oClientInfo, int lPage, int lPageSize, ref int lRecordCountTotal)
		{
			string sFrom;
			string sClause;

			sFrom = "tdProspects INNER JOIN tdAddresses ON tdProspects.AddressID = tdAddresses.AddressID";
			sClause = msGetClause(oClientInfo);
			lRecordCountTotal = DataMethods.glGetDBCount(oClientInfo, sFrom, sClause, "1");

			return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "tdProspects.ProspectID,tdProspects.ProspectNumber,tdAddresses.Matchcode", sFrom, sClause, "", "tdProspects.ProspectNumber");
		}

		public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, bool bProcess = false)
		{
			string sClause;
			string[] aTables;
			string[] aCaptions;
			Collection oColFields;

			sClause = msGetClause(oClientInfo);
			// The areas and captions are parallel arrays; caption i labels area i.
			aTables = new string[] { "Base", "Prospects", "ProspectsAttributeValues" };
			aCaptions = new string[] { "Grundlagen", "Interessentendaten", "Kennzeichen" };
			Dictionary.gbTranslateArray(oClientInfo, ref aCaptions);
			oColFields = FastChange.goChangeData(oClientInfo, sTitle, oXmlFields, aTables, aCaptions, sClause, bProcess);

			return oColFields;
		}

		/// <summary>
		/// Returns "" if the saved selection XML cannot be loaded; otherwise it ANDs a condition
		/// for each filled control.
		/// </summary>
		private static string msGetClause(ClientInfo oClientInfo)
		{
			string sClause;
			XmlDocument oXml;
			string sXml;
			string sClauseDes;
			string sAttributeClause;
			string sMainEntityPermissionClause;

			sClause = string.Empty;
			oXml = new XmlDocument();
			sXml = ClientValues.gsGetClientValue(oClientInfo, "fastchange_prospectsSelectProspects");
			if(!oXml.loadXML(sXml))
				return "";

			sXml = oXml.selectSingleNode("//Call/Params/DlgParams").xml;

			sClauseDes = "txtProspectNumberFromExt:tdProspects.ProspectNumber>='$1';txtProspectNumberToExt:tdProspects.ProspectNumber<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));
			sClauseDes = "txtZipCodeFrom:tdAddresses.PostalCode>='$1';txtZipCodeTo:tdAddresses.PostalCode<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));
			// Country is matched as a quoted exact value.
			sClauseDes = "cboCountry:tdAddresses.Country='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtRepresentativeFrom:tdProspects.Representative='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "txtZipCodeFrom:tdAddresses.PostalCode>='$1';txtZipCodeTo:tdAddresses.PostalCode<='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			sClauseDes = "cboProspectSources:tdProspects.ProspectSource='$1';";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			string sClausePart = sXml.gsGetXMLText("cboProspectGroup", "");
			string sProspectGroupTree;
			if(sClausePart.bIsNotNullOrEmpty())
			{
				// With the sub-group checkbox set to "-1", the filter matches every prospect group
				// whose ProspectGroupTree starts with the chosen group's tree value. Without the
				// checkbox, or when no tree value exists, it is an exact group match.
				if(sXml.gsGetXMLText("chkSubGroups", "") != "-1")
				{
					sClause = sClause.gsClauseAnd("tdProspects.ProspectGroup=" + sClausePart.gs2Sql());
				}
				else
				{
					sProspectGroupTree = oClientInfo.gsGetDBValue("ProspectGroupTree", "tdProspectGroups", "ProspectGroupName=" + sClausePart.gs2Sql());
					if(sProspectGroupTree.bIsNotNullOrEmpty())
						sClause = sClause.gsClauseAnd("tdProspects.ProspectGroup IN (SELECT ProspectGroupName FROM tdProspectGroups WHERE ProspectGroupTree LIKE " + (sProspectGroupTree + "%").gs2Sql() + ")");
					else
						sClause = sClause.gsClauseAnd("tdProspects.ProspectGroup=" + sClausePart.gs2Sql());
				}
			}


			// The import flag is tested on the address, unquoted, so a numeric value is expected.
			sClauseDes = "cboImports:tdAddresses.FromImport=$1;";
			sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseDes, sXml));

			// eigene Kennzeichen als Filter angegeben?
			sAttributeClause = FastChange.fsGetAttributeClause(oClientInfo, 1400, sXml);
			// Attribute filters match tdAttributeValues rows of entity 1000 against the prospect's
			// AddressID.
			if(!string.IsNullOrEmpty(sAttributeClause))
			{
				sAttributeClause = "tdProspects.AddressID in (select RecordID from tdAttributeValues where " + sAttributeClause + " AND EntityID=1000)";
				sClause = sClause.gsClauseAnd(sAttributeClause);
			}

			// Mandatenabhängige Berechtigung (wenn vorhanden) anhängen
			sMainEntityPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Prospects");
			sClause = sClause.gsClauseAnd(sMainEntityPermissionClause);

			DynamicObject oArgs = new DynamicObject();
			oArgs.set_Prop("Clause", sClause);
			oArgs.set_Prop("XmlParams", sXml);
			// Handlers get the full clause, including permissions, plus the DlgParams XML; the
			// clause is replaced only when the event reports true.
			if(SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastChange", "SelectProspectsClause", "", oArgs))
				sClause = oArgs.get_sProp("Clause");

			return sClause;

		}

		/// <summary>
		/// Sets column Attr_&lt;sAttribute&gt; for every matching prospect's address under entity
		/// 1000. Existing rows are updated first, then rows are inserted for addresses with no
		/// entity-1000 row, so no address is counted twice. A failed insert is logged and leaves
		/// only the update count.
		/// </summary>
		internal static int lChangeAttributeValue(ClientInfo oClientInfo, string sAttribute, string sFieldValue, string sClause)
		{
			string sSql;
			int lCount;

			sAttribute = "Attr_" + sAttribute;
			// With a clause the subquery includes the address join, because the clause may name
			// tdAddresses columns; without one it takes every prospect's AddressID.
			if(sClause.bIsNotNullOrEmpty())
				sSql = @"SELECT tdAddresses.AddressID FROM tdProspects INNER JOIN tdAddresses ON tdProspects.AddressID = tdAddresses.AddressID WHERE " + sClause;
			else
				sSql = @"SELECT AddressID FROM tdProspects";

			// zunächst alle Updaten
			lCount = oClientInfo.glDBUpdate("tdAttributeValues", sAttribute + "=" + sFieldValue, "EntityID=1000 AND RecordID IN (" + sSql + ")");

			// alle Neu einfügen
			FastString oSql = new FastString();
			oSql.bAppend(@"INSERT INTO tdAttributeValues (RecordID,EntityID,");
			oSql.bAppend(sAttribute);
			oSql.bAppend(@") SELECT distinct AddressID,1000,");
			oSql.bAppend(sFieldValue);
			oSql.bAppend(" FROM tdProspects where (AddressID NOT IN (SELECT RecordID from tdAttributeValues where EntityID=1000)) AND AddressID IN (");
			oSql.bAppend(sSql);
			oSql.bAppend(")");
			try
			{
				lCount += oClientInfo.glDBExecute(oSql.sString);
			}
			catch(Exception ex)
			{
				oClientInfo.LogSysEvent(ex.ToString());
			}

			return lCount;
		}

		/// <summary>
		/// Limits tdAttributes to attributes targeted at entity 1000 with EntitySubType 0 or 8; the
		/// attribute permission clause is added only when non-empty.
		/// </summary>
		internal static string sAttributeClause(ClientInfo oClientInfo)
		{
			string sClause;
			string sClausePermissions;

			// (Mandantenabhängige) Berechtigung auf Kennzeichen prüfen
			sClause = "EXISTS (SELECT 1 FROM tdAttributeTargets t WHERE t.AttributeName=tdAttributes.AttributeName AND t.EntitySubType IN (0,8) AND t.AttributeEntity=1000)";
			sClausePermissions = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Attributes");
			return sClause.gsClauseAnd(sClausePermissions, sClausePermissions.bIsNotNullOrEmpty());
		}
	}
}
