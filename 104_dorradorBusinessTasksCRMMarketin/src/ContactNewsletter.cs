/*
 * Selects the addresses of a marketing target group that have at least one contact matching
 * newsletter conditions stored as XML under the name ContactNewsletter. grsGetDynamicTargetGroup
 * builds contact conditions from registration state, a date range and a no-reference flag, and
 * tests them per address through EXISTS over tdContacts. With MarkContacts set, the same call also
 * rewrites the group's rows in tdMarketingTargetGroupContacts as a side effect. gbUpdate and
 * gsGetConfig write and read the XML.
 */
using dorrador.Sys.Xml;
using dorrador.Sys.Data;
using Extensions = dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using static dorrador.Sys.Tools.BooleanFunctions;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Data.DataTools;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class ContactNewsletter : IDynamicTargetGroups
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
            string sFields = "";
            string sTables = "";
            string sWhere = "";
            string sXMLDynTargetGroup;
            string sAddWhere = "";
            string sExists;
            string sAdditionalWhere = "";

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sWhere, ref sTables);
            // The raw base clause is kept before wrapping, because the contact insert below needs
            // it unwrapped.
            var sAddressFilter = sWhere;
            // An empty base clause becomes 1=2, so no address qualifies.
            sWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " + (sWhere.bIsNotNullOrEmpty() ? sWhere : "1=2") + ")";

            sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql("ContactNewsletter"), "", wfEnumDataSources.wfDataSourceData);
            if (bIsNotNullOrEmpty(sXMLDynTargetGroup))
            {
                XmlDocument oXMLDynTargetGroups = new XmlDocument();
                oXMLDynTargetGroups.loadXML(sXMLDynTargetGroup);
                // consider only the document elem
                XmlNode xDynTargetGroups = oXMLDynTargetGroups.documentElement;
                // With MarkContacts set, the group's contact rows are deleted before any condition
                // is checked. If no condition is set afterwards, the rows stay deleted and none
                // are inserted.
                bool bMarkContacts = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "MarkContacts", ""));
                if (bMarkContacts)
                    DataMethods2.glDBDelete(oClientInfo, "tdMarketingTargetGroupContacts", "TargetGroupID=" + lTargetGroupID);

                // Conditions collect in sAddWhere with the contact alias c and are applied only
                // through the EXISTS and the insert below.
                string sNewsletterRegistrationState = XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NewsletterRegistrationState", "-1");
                // "-1" means any state. A missing node gives "-1", so no state condition is
                // added.
                if (sNewsletterRegistrationState != "-1")
                    sAddWhere = DataTools.gsClauseAnd(sAddWhere, "c.NewsletterRegistrationState = " + DataTypeFunctions.glCInt(sNewsletterRegistrationState));

                // Both bounds are inclusive, and each is added only when IsDate accepts the text.
                string sNewsletterRegistrationDateFrom = XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NewsletterRegistrationDateFrom", "");
                if (DataTypeFunctions.IsDate(sNewsletterRegistrationDateFrom))
                    sAddWhere = DataTools.gsClauseAnd(sAddWhere, "c.NewsletterRegistrationDate >=" + DataTools.gsDate2Sql(sNewsletterRegistrationDateFrom));

                // The From variable is reused here to hold the upper bound.
                sNewsletterRegistrationDateFrom = XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NewsletterRegistrationDateTo", "");
                if (DataTypeFunctions.IsDate(sNewsletterRegistrationDateFrom))
                    sAddWhere = DataTools.gsClauseAnd(sAddWhere, "c.NewsletterRegistrationDate <=" + DataTools.gsDate2Sql(sNewsletterRegistrationDateFrom));

                // When true, only contacts whose NewsletterReferenceID is null or 0 count.
                bool bNoReference = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(xDynTargetGroups, "NoReference", ""));
                if (bNoReference)
                    sAddWhere = DataTools.gsClauseAnd(sAddWhere, "ISNULL(c.NewsletterReferenceID, 0) = 0");

                if (bIsNotNullOrEmpty(sAddWhere))
                {
                    // An address qualifies when any one of its contacts meets all the conditions
                    // together.
                    sExists = "EXISTS (SELECT c.ContactID FROM tdContacts c WHERE a.AddressID = c.AddressID";
                    sExists = sExists + " AND " + sAddWhere;
                    sExists += ")";
                    sWhere = DataTools.gsClauseAnd(sWhere, sExists);

                    sAdditionalWhere = sAddWhere;
                    // The insert uses the same contact conditions plus a test that the contact's
                    // address is in the base filter, rebuilt from sAddressFilter and the base
                    // tables.
                    sAdditionalWhere = Extensions.gsClauseAnd(sAdditionalWhere, "c.AddressID IN" 
                        + " (SELECT tdAddresses.AddressID FROM tdAddresses " + sTables + " WHERE " +  sAddressFilter + ")");

                    if (bMarkContacts)
                    {
                        // GROUP BY ContactID writes one row per contact. Together with the delete
                        // above, each run replaces the group's marked contacts with the ones that
                        // currently match.
                        string insSQLCommand = "INSERT INTO tdMarketingTargetGroupContacts(TargetGroupID,ContactID) " 
                                + "SELECT " + lTargetGroupID.ToString() + ", c.ContactID"
                                + " FROM tdContacts c"
                                + " WHERE " + sAdditionalWhere
                                + " GROUP BY c.ContactID";
                    
                        DataMethods2.glDBExecute(oClientInfo, insSQLCommand);
                    }

                }

            }

            // The outer query reads only tdAddresses a.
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
            // An empty Values element stands in when nothing is stored.
            string sXMLDynTargetGroup = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bIsNullOrEmpty(sXMLDynTargetGroup))
                sXMLDynTargetGroup = "<Values></Values>";

            return sXMLDynTargetGroup;
        }

    }
}
