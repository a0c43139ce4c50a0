/*
 * Selects the addresses of a marketing target group whose customer record uses one of the price
 * lists stored as XML under the name CustomersByPriceList. grsGetDynamicTargetGroup turns the
 * semicolon-separated IDs into a comma list with gsToIDList. It then ANDs an EXISTS over
 * tdPriceLists onto the base clause. gbUpdate and gsGetConfig write and read the XML.
 */
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using static dorrador.Sys.Tools.BooleanFunctions;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataTools;
using System.Collections.Generic;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class CustomersByPriceList : IDynamicTargetGroups
    {

        /// <summary>
        /// The result of gbUpdateMemo is ignored, and the method always reports true.
        /// </summary>
        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                    "TargetGroupID=" + lTargetGroupID
                                    + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));

            return true;
        }
        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset rsResult;
            string sFields;
            string sTables = "";
            string sWhere = "";
            string sExists = "";
            string sCondition;
            XmlDocument oXMLDynTargetGroups = new XmlDocument();
            XmlNode oXMLNode;

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);
            // An empty base clause becomes 1=2, so no address qualifies.
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " + (sWhere.bIsNotNullOrEmpty() ? sWhere : "1=2") + ")";

            string sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql("CustomersByPriceList"), "", wfEnumDataSources.wfDataSourceData);
            if (bIsNotNullOrEmpty(sXMLDynTargetGroup))
            {
                oXMLDynTargetGroups.loadXML(sXMLDynTargetGroup);
                
                // Without this element, no price-list filter is added and every base address is
                // returned.
                oXMLNode = oXMLDynTargetGroups.selectSingleNode("//*/CustomersByPriceList");
                sExists = "";
                if (oXMLNode != null)
                {
                    // Empty text gives '', so the IN list is never empty.
                    string sCommaSeperatedPrceList = string.IsNullOrEmpty(oXMLNode.text) ? "''" : gsToIDList(oXMLNode.text);

                    // The EXISTS refers to tdCustomers from the outer FROM, so it depends on the
                    // join set below. An address without a customer row has a null PriceListID and
                    // fails the test.
                    sExists = string.Format("EXISTS({0} {1} {2})", "SELECT PriceListID FROM tdPriceLists ", "WHERE tdCustomers.PriceListID=tdPriceLists.PriceListID"
                                            , string.Format("AND tdPriceLists.PriceListID IN ({0})", sCommaSeperatedPrceList));
                    
                }

                if (bIsNotNullOrEmpty(sExists))
                {
                    sCondition = "(" + sExists + ")";
                    sWhere = DataTools.gsClauseAnd(sWhere, sCondition);
                }
            }

            sFields = "a.AddressID";
            // The LEFT JOIN supplies tdCustomers.PriceListID to the EXISTS. Addresses lacking a
            // customer row still appear when no price-list filter is set.
            sTables = "tdAddresses a LEFT JOIN tdCustomers ON tdCustomers.AddressID = a.AddressID";

            rsResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            return rsResult;
        }
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            // An empty Values element stands in when nothing is stored.
            string sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bIsNullOrEmpty(sXMLDynTargetGroup))
                sXMLDynTargetGroup = "<Values></Values>";

            return sXMLDynTargetGroup;
        }

        /// <summary>
        /// Always returns an empty string.
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }

        /// <summary>
        /// Keeps only entries that parse as integers after trimming, so " 4; x ;7" becomes "4,7".
        /// If none parse, it returns '' instead.
        /// </summary>
        private static string gsToIDList(string sValues)
        {
            List<string> asIDs = new List<string>();
            foreach (string sValue in sValues.Split(';'))
            {
                int lID;
                if (int.TryParse(sValue.Trim(), out lID))
                    asIDs.Add(lID.ToString());
            }

            return asIDs.Count > 0 ? string.Join(",", asIDs) : "''";
        }

    }
}
