/*
 * Selects target group addresses that lie within a given radius of a map point. The base group
 * filter becomes an IN subquery. The XML stored under GeodataDistance supplies MapLat, MapLng and
 * Distance, and msGetSubClause turns these into a SQL Server geography distance test that is ANDed
 * to the base filter. gbUpdate and gsGetConfig write and read that stored XML.
 */
namespace dorrador.BusinessTasks.CRM.Marketing
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;

    internal class GeodataDistance : IDynamicTargetGroups
    {
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID) => "";

        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            string sFields = "a.AddressID";
            string sTables = "";
            string sClause = "";
            string sClause3 = "";
            XmlDocument objOutput = new XmlDocument();
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sClause, ref sTables);
            // An empty base filter turns into 1=2, so no address is returned even when a radius is
            // configured.
            sClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " + (sClause.bIsNotNullOrEmpty() ? sClause : "1=2") + ")";
            string sConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("GeodataDistance"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sConfig.bIsNotNullOrEmpty())
            {
                objOutput.loadXML(sConfig);
                // Unlike the list-based groups, the values are read as children of the root
                // element itself.
                XmlNode objNode = objOutput.documentElement;
                sClause3 = msGetSubClause(oClientInfo, objNode);
                sClause = DataTools.gsClauseAnd(sClause, sClause3);
            }
            // The base tables were already used inside the subquery, so the outer query needs only
            // the aliased address table that the distance clause refers to.
            sTables = "tdAddresses AS a";
            Recordset objResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return objResult;
        }

        private string msGetSubClause(ClientInfo oClientInfo, XmlNode oNode)
        {
            decimal cLat = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode, "MapLat", ""));
            decimal cLng = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode, "MapLng", ""));
            decimal cDistance = DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oNode, "Distance", ""));
            string sClause = "";
            // A zero radius, or a centre at exactly 0,0, returns an empty subclause instead of a
            // distance test.
            if (cDistance == 0m || (cLat == 0m && cLng == 0m))
                return "";

            // Distance in km
            sClause = "(geography::Point(a.MapLat, a.MapLng, 4326).STDistance(geography::Point( " + cLat.gs2Sql() + "," + cLng.gs2Sql() + ", 4326)) / 1000) < " + cDistance.gs2Sql();
            // STDistance gives metres for SRID 4326, hence the division by 1000; e.g. Distance 25
            // keeps addresses less than 25000 m away. Rows without coordinates are excluded
            // explicitly.
            sClause += " AND a.MapLat is not null AND a.MapLng is not null";
            return sClause;
        }

        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML, "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }

        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sResult.bIsNullOrEmpty())
                sResult = "<Values></Values>";
            return sResult;
        }
    }
}
