/*
 * Selects the addresses of a marketing target group, optionally narrowed by newsletter fields of
 * tdAddresses read from XML stored under the name AddressNewsletter. grsGetDynamicTargetGroup
 * starts from the group's base clause and ANDs on a registration state, a date range and a
 * no-reference test. Each of these is added only when its element is present and usable. gbUpdate
 * and gsGetConfig write and read that XML.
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
    public class AddressNewsletter : IDynamicTargetGroups
    {

        /// <summary>
        /// Always returns an empty string; results come only from grsGetDynamicTargetGroup.
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }
        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset rsResult;
            string sFields;
            string sTables = "";
            string sWhere = "";
            string sXMLDynTargetGroup;

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);
            // Wrapping the base clause in an IN subquery keeps its tables out of the outer FROM.
            // An empty base clause becomes 1=2 and yields no rows.
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " + (bIsNotNullOrEmpty(sWhere) ? sWhere : "1=2") + ")";

            

            // Without a stored row, none of the newsletter filters below apply, and the result is
            // the base membership alone.
            sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql("AddressNewsletter"), "", wfEnumDataSources.wfDataSourceData);
            if (bIsNotNullOrEmpty(sXMLDynTargetGroup))
            {
                XmlDocument oXMLDynTargetGroups = new XmlDocument();
                oXMLDynTargetGroups.loadXML(sXMLDynTargetGroup);
                // consider only the document elem
                XmlNode xDynTargetGroups = oXMLDynTargetGroups.documentElement;

                string sNewsletterRegistrationState = XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NewsletterRegistrationState", "-1");
                // "-1" means any state. A missing node gives "-1", so the state
                // filter is skipped.
                if (sNewsletterRegistrationState != "-1")
                    sWhere = DataTools.gsClauseAnd(sWhere, "a.NewsletterRegistrationState = " + DataTypeFunctions.glCInt(sNewsletterRegistrationState));

                string sNewsletterRegistrationDateFrom = XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NewsletterRegistrationDateFrom", "");
                // Both bounds are inclusive. Each is added only if IsDate accepts the text, so a
                // missing or malformed bound leaves that side open.
                if (DataTypeFunctions.IsDate(sNewsletterRegistrationDateFrom))
                    sWhere = DataTools.gsClauseAnd(sWhere, "a.NewsletterRegistrationDate >=" + DataTools.gsDate2Sql(sNewsletterRegistrationDateFrom));

                // The From variable is reused here to hold the upper bound.
                sNewsletterRegistrationDateFrom = XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NewsletterRegistrationDateTo", "");
                if (DataTypeFunctions.IsDate(sNewsletterRegistrationDateFrom))
                    sWhere = DataTools.gsClauseAnd(sWhere, "a.NewsletterRegistrationDate <=" + DataTools.gsDate2Sql(sNewsletterRegistrationDateFrom));

                // When true, keeps only addresses whose NewsletterReferenceID is null or 0.
                bool bNoReference = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NoReference", ""));
                if (bNoReference)
                    sWhere = DataTools.gsClauseAnd(sWhere, "ISNULL(a.NewsletterReferenceID, 0) = 0");
            }

            // The outer query reads only tdAddresses a, because the base tables were consumed
            // inside the subquery.
            sFields = "a.AddressID";
            sTables = "tdAddresses a";

            rsResult = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sWhere, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

            return rsResult;
        }
        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {

            // The result of gbUpdateMemo is ignored, and the method always reports true.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                    "TargetGroupID=" + lTargetGroupID
                                    + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));

            return true;
        }
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            // An empty Values element stands in when nothing is stored, so callers always get XML
            // they can load.
            string sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bIsNullOrEmpty(sXMLDynTargetGroup))
                sXMLDynTargetGroup = "<Values></Values>";

            return sXMLDynTargetGroup;
        }

    }
}
