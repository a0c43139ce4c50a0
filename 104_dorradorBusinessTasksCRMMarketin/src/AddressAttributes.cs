/*
 * Selects the addresses of a marketing target group, narrowed by attribute values stored as XML in
 * tdMarketingTargetGroupsDynamic. grsGetDynamicTargetGroup starts from the group's base clause. It
 * adds an EXISTS test for required attribute values and a NOT EXISTS test for excluded ones, built
 * from child elements whose text holds semicolon-separated values. gsAttrColumn maps each element
 * name to a bracketed column of tdAttributeValues, and gbUpdate stores the XML that gsGetConfig
 * reads back.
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

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class AddressAttributes : IDynamicTargetGroups
    {

        /// <summary>
        /// Returns an empty string for every group; the selection exists only as a recordset from
        /// grsGetDynamicTargetGroup.
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }
        /// <summary>
        /// Builds the WHERE clause in three stages (base membership, required attributes, excluded
        /// attributes) and then runs one query that returns AddressID from tdAddresses a.
        /// </summary>
        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset rsResult;
            string sFields;
            string sTables = "";
            string sWhere = "";
            string sAttrWhere = "";
            string sXMLDynTargetGroup;
            string sExists;
            string sAttrName;
            string sValues;
            string sNotExists;
            string sCondition;
            XmlDocument oXMLDynTargetGroups = new XmlDocument();
            XmlNode oXMLNode;

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);
            // The base clause is wrapped in an IN subquery so its tables stay out of the outer
            // FROM. An empty base clause becomes 1=2, so the subquery and the whole result are
            // empty.
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " + (sWhere.bIsNotNullOrEmpty() ? sWhere : "1=2") + ")";

            // The configuration is always read under the fixed name AddressAttributes, while
            // gbUpdate and gsGetConfig use the name the caller passes.
            sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql("AddressAttributes"), "", wfEnumDataSources.wfDataSourceData);
            if (bIsNotNullOrEmpty(sXMLDynTargetGroup))
            {
                oXMLDynTargetGroups.loadXML(sXMLDynTargetGroup);
                // consider only the document elem
                XmlNode xDynTargetGroups = oXMLDynTargetGroups.documentElement;
                // AttributeClauseType 0 joins the attribute conditions with AND, and any other
                // value joins them with OR.
                int lClauseType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "AttributeClauseType", ""));

                oXMLNode = oXMLDynTargetGroups.selectSingleNode("//*/AddressAttributes");
                sAttrWhere = "";
                if(oXMLNode != null)
                {
                    foreach (XmlNode oNode in oXMLNode.childNodes())
                    {
                        sAttrName = gsAttrColumn(oNode.nodeName);
                        sValues = oNode.text;
                        if (bIsNotNullOrEmpty(sValues))
                        {
                            // For example, a child with text "3;5" becomes a condition of the form
                            // column IN(...) holding both values, with the list produced by
                            // gsSeparetedStringToSQL.
                            sValues = gsSeparetedStringToSQL(sValues, ";");
                            sCondition = sAttrName + " IN(" + sValues + ")";
                            // if clause type is 'AND', then use 'AND' between attributes
                            if (lClauseType == 0)
                                sAttrWhere = DataTools.gsClauseAnd(sAttrWhere, sCondition);
                            else
                                // else use 'OR' between attributes
                                sAttrWhere = DataTools.gsClauseOr(sAttrWhere, sCondition);                            
                        }
                    }
                }
                
                // AddressAttributes
                if (bIsNotNullOrEmpty(sAttrWhere))
                {
                    // if 'OR' clause type, then add parentheses
                    if (lClauseType == 1)
                        sAttrWhere = "(" + sAttrWhere + ")";
                    
                    // All conditions are tested against a single tdAttributeValues row, so with
                    // AND one row must match every attribute at once. The OR chain is
                    // parenthesised above so that it binds as one term after the RecordID and
                    // EntityID tests.
                    sExists = "EXISTS (SELECT RecordID FROM tdAttributeValues " 
                            + " WHERE a.AddressID=tdAttributeValues.RecordID AND tdAttributeValues.EntityID=1000 ";
                    
                    sExists += " AND " + sAttrWhere;
                    sExists += ")";
                    sWhere = DataTools.gsClauseAnd(sWhere, sExists);
                }

                // Excluded values always use AND and ignore the clause type, so an address is
                // dropped only when one of its attribute rows matches every excluded condition
                // together.
                oXMLNode = oXMLDynTargetGroups.selectSingleNode("//*/AddressAttributesNo");
                sAttrWhere = "";
                if (oXMLNode != null)
                {
                    foreach (XmlNode oNode in oXMLNode.childNodes())
                    {
                        sAttrName = gsAttrColumn(oNode.nodeName);
                        sValues = oNode.text;
                        if (bIsNotNullOrEmpty(sValues))
                        {
                            sValues = gsSeparetedStringToSQL(sValues, ";");
                            sCondition = sAttrName + " IN(" + sValues + ")";
                            // use 'AND' between attributes
                            sAttrWhere = DataTools.gsClauseAnd(sAttrWhere, sCondition);
                        }
                    }
                }

                // AddressAttributes That are not connected to Address Entity
                if (bIsNotNullOrEmpty(sAttrWhere))
                {
                    sNotExists = "NOT EXISTS (SELECT RecordID FROM tdAttributeValues "
                            + " WHERE a.AddressID=tdAttributeValues.RecordID AND tdAttributeValues.EntityID=1000 ";
                    
                    sNotExists += " AND " + sAttrWhere;
                    sNotExists += ")";
                    sWhere = DataTools.gsClauseAnd(sWhere, sNotExists);
                }

            }

            // The base tables were already used inside the subquery, so sTables is reused here for
            // the outer FROM only.
            sFields = "a.AddressID";
            sTables = "tdAddresses a";

            rsResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            return rsResult;
        }
        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {

            // Writes sXML into Params for this group and name. The outcome of the call is not
            // checked.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                    "TargetGroupID=" + lTargetGroupID
                                    + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));

            return true;
        }
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            // An empty Values element stands in when nothing is stored, so callers always get XML
            // to load.
            string sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bIsNullOrEmpty(sXMLDynTargetGroup))
                sXMLDynTargetGroup = "<Values></Values>";

            return sXMLDynTargetGroup;
        }

        /// <summary>
        /// Builds a quoted column name from Attr_ plus the element name taken from position 2 by
        /// StringFunctions.Mid. Each ] is doubled so it cannot close the square-bracket quoting
        /// early.
        /// </summary>
        private static string gsAttrColumn(string sNodeName)
        {
            string sColumn = "Attr_" + StringFunctions.Mid(sNodeName, 2);
            return "[" + sColumn.Replace("]", "]]") + "]";
        }

    }
}
