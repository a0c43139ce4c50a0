/*
 * Selects the addresses of a marketing target group, narrowed to customers in chosen sales
 * districts. The base selection from TargetsAssignments.gGetBaseTargetClause is wrapped in an IN
 * subquery. The XML stored for this group under the name ClientsByRegion then adds one EXISTS test
 * per listed district ID. gbUpdate and gsGetConfig write and read that same Params memo, keyed by
 * target group ID and dynamic group name.
 */
namespace dorrador.BusinessTasks.CRM.Marketing
{
    using dorrador.Sys.Data;
    using dorrador.Sys.Tools;
    using dorrador.Sys.Xml;
    using System;

    public class ClientsByRegion : IDynamicTargetGroups
    {
        /// <summary>
        /// Returns an empty string for every target group; only the recordset method below makes
        /// the selection.
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID) => "";

        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            string sFields = "a.AddressID";
            string sTables = "";
            string sClause = "";
            string sClause2 = "";
            string sClause3 = "";
            string sClause4 = "";
            XmlDocument objOutput = new XmlDocument();
            // Fills sClause and sTables with the group's base filter and its extra tables; both
            // are used only inside the subquery built next.
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sClause, ref sTables);
            // With no base filter the subquery gets 1=2, which matches no address, so the result
            // stays empty whatever districts are configured.
            sClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " + (sClause.bIsNotNullOrEmpty() ? sClause : "1=2") + ")";
            string sConfig = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("ClientsByRegion"), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (sConfig.bIsNotNullOrEmpty())
            {
                objOutput.loadXML(sConfig);
                // The XPath matches a ClientsByRegion element that has a parent element, such as
                // one under a Values root; if there is none, no district filter is added.
                XmlNode objNode = objOutput.selectSingleNode("//*/ClientsByRegion");
                sClause3 = "";
                if (objNode != null)
                {
                    string sValue = objNode.text;
                    // The text is a semicolon list of SalesDistrictID values; e.g. A;B gives two
                    // EXISTS tests, one per ID, joined by gsClauseOr, so an address in either
                    // district qualifies.
                    string[] sSplitted = StringFunctions.Split(sValue, ";");
                     int lBookOfRightID = 0;
                    int UBoundstemp = BasicFunctions.UBound(sSplitted);
                    for (lBookOfRightID = 0; lBookOfRightID <= UBoundstemp; lBookOfRightID++)
                    {
                        sClause4 = "EXISTS(SELECT SalesDistrictID FROM tdSalesDistricts " +
                                   " WHERE tdCustomers.SalesDistrictID=tdSalesDistricts.SalesDistrictID " +
                                   " AND tdSalesDistricts.SalesDistrictID=" + DataTools.gsStr2Sql(sSplitted[lBookOfRightID]) +
                                   ")";
                        sClause3 = DataTools.gsClauseOr(sClause3, sClause4);
                    }
                }
                if (sClause3.bIsNotNullOrEmpty())
                {
                    sClause2 = "(" + sClause3 + ")";
                    sClause = DataTools.gsClauseAnd(sClause, sClause2);
                }
            }
            // The outer FROM must join tdCustomers because the EXISTS tests refer to
            // tdCustomers.SalesDistrictID; once a district filter is set, an address with no
            // customer row fails them.
            sTables = "tdAddresses a LEFT JOIN tdCustomers ON tdCustomers.AddressID = a.AddressID";
            Recordset objResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            return objResult;
        }

        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML, "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }

        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            // An empty or missing stored value is replaced by an empty Values element, which still
            // loads as XML.
            if (sResult.bIsNullOrEmpty())
                sResult = "<Values></Values>";
            return sResult;
        }
    }
}
