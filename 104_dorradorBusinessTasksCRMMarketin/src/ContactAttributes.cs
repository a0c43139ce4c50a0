/*
 * Builds the address list for a dynamic marketing target group from a stored XML set of contact
 * attribute filters. grsGetDynamicTargetGroup starts from the base clause and FROM fragment that
 * TargetsAssignments.gGetBaseTargetClause returns. It turns the XML's include list into an EXISTS
 * test and its exclude list into a NOT EXISTS test over tdAttributeValues joined to tdContacts,
 * then returns the matching AddressID values of tdAddresses. When the XML sets MarkContacts,
 * tdMarketingTargetGroupContacts for the group is cleared and refilled with matching contacts.
 * gsGetConfig and gbUpdate read and write the Params memo that this query step consumes.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class ContactAttributes : IDynamicTargetGroups
    {
        /// <summary>
        /// Always returns an empty string; the recordset variant below does the selection.
        /// </summary>
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }

        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset rs;
            string sSQLColumns;
            string sSQLFrom = "";
            string sSQLClause = "";
            string sSQLAttributeClause = "";
            string sSQLBaseClause = "";
            string sSQLExistsAttributeClause = "";
            string sSQLNotExistsAttributeClause = "";

            XmlDocument xXMLDocument = new XmlDocument();
            XmlNode xNode, xNodeRoot;
            string sXMLAttribute;
            string sValues;
            string sClauseAttribute;
            string sClauseOr;
            string sClauseTemp;

            string sNotTargetGroupContacts = "";

            // Both arguments are filled by reference. A copy of the bare clause is kept in
            // sSQLBaseClause because sSQLClause is extended below, and the contact-marking insert
            // needs the unextended base condition.
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sSQLClause, ref sSQLFrom);

            sSQLBaseClause = sSQLClause;

            // An empty base clause becomes "1=2", so the subquery selects no address and a group
            // without base criteria returns nothing rather than every address.
            sSQLClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sSQLFrom + " WHERE " + (sSQLClause.bIsNotNullOrEmpty() ? sSQLClause : "1=2") + ")";

            // The dynamic group name is fixed to ContactAttributes here, while gsGetConfig and
            // gbUpdate take it as an argument. With no stored XML the whole attribute block is
            // skipped and only the base clause filters.
            sXMLAttribute = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("ContactAttributes"));

            if (sXMLAttribute.bIsNotNullOrEmpty())
            {
                xXMLDocument.loadXML(sXMLAttribute);
                xNodeRoot = xXMLDocument.documentElement;

                // With AttributeClauseType 0, the include conditions are ANDed together; with any
                // other value they are ORed. Only value 1 wraps the result in parentheses before
                // it is ANDed into the EXISTS clause.
                int lAttributeClauseType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(xNodeRoot, "AttributeClauseType"));
                bool bMarkContacts = DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(xNodeRoot, "MarkContacts"));

                // The group's marked contacts are deleted before any condition is built. If no
                // attribute node yields a condition, nothing is inserted afterwards and the table
                // is left empty for this group.
                if (bMarkContacts)
                    DataMethods2.glDBDelete(oClientInfo, "tdMarketingTargetGroupContacts", "TargetGroupID=" + lTargetGroupID.ToString());

                xNode = xXMLDocument.selectSingleNode("//*/ContactAttributes");
                sClauseAttribute = "";

                if (xNode != null)
                {
                    foreach (XmlNode aNode in xNode.childNodes())
                    {
                        // The column name is Attr_ followed by what Mid returns for the node name
                        // from position 2. The node text holds the accepted values, separated by
                        // semicolons.
                        sXMLAttribute = "Attr_" + StringFunctions.Mid(aNode.nodeName, 2);
                        sValues = aNode.text;

                        // Nodes with empty text are ignored. So are names that mbIsColumnName
                        // rejects, so only names made of letters, digits and underscores reach the
                        // SQL text.
                        if (sValues.bIsNotNullOrEmpty() && mbIsColumnName(sXMLAttribute))
                        {
                            sValues = DataTools.gsSeparetedStringToSQL(sValues, ";");
                            sClauseOr = sXMLAttribute + " IN(" + sValues + ")";

                            if (lAttributeClauseType == 0)
                                sClauseAttribute = DataTools.gsClauseAnd(sClauseAttribute, sClauseOr);
                            else
                                sClauseAttribute = DataTools.gsClauseOr(sClauseAttribute, sClauseOr);
                        }
                    }
                }

                if (sClauseAttribute.bIsNotNullOrEmpty())
                {
                    if (lAttributeClauseType == 1)
                        sClauseAttribute = "(" + sClauseAttribute + ")";

                    // An address qualifies when at least one of its contacts has a joined
                    // attribute row that satisfies the whole combined condition. All conditions
                    // are tested against that one joined row.
                    sSQLExistsAttributeClause = "EXISTS (SELECT tdAttributeValues.RecordID FROM tdAttributeValues " + " INNER JOIN tdContacts c ON tdAttributeValues.EntityID=1050 AND tdAttributeValues.RecordID=c.ContactID ";
                    sSQLExistsAttributeClause = sSQLExistsAttributeClause + " WHERE a.AddressID=c.AddressID";
                    sSQLExistsAttributeClause = sSQLExistsAttributeClause + " AND " + sClauseAttribute;
                    sSQLExistsAttributeClause = sSQLExistsAttributeClause + ")";

                    sSQLClause = DataTools.gsClauseAnd(sSQLClause, sSQLExistsAttributeClause);

                    sSQLAttributeClause = sClauseAttribute;
                }

                //Nicht enthalten Attribute

                xNode = xXMLDocument.selectSingleNode("//*/ContactAttributesNo");
                // The exclusion list always ANDs its conditions, whatever AttributeClauseType
                // says. An address is dropped when any of its contacts has a row matching all of
                // them.
                sClauseAttribute = "";

                if (xNode != null)
                {
                    foreach (XmlNode aNode in xNode.childNodes())
                    {
                        sXMLAttribute = "Attr_" + StringFunctions.Mid(aNode.nodeName, 2);
                        sValues = aNode.text;

                        if (sValues.bIsNotNullOrEmpty() && mbIsColumnName(sXMLAttribute))
                        {
                            sValues = DataTools.gsSeparetedStringToSQL(sValues, ";");
                            sClauseOr = sXMLAttribute + " IN(" + sValues + ")";
                            sClauseAttribute = DataTools.gsClauseAnd(sClauseAttribute, sClauseOr);
                        }
                    }
                }

                if (sClauseAttribute.bIsNotNullOrEmpty())
                {
                    sSQLNotExistsAttributeClause = "NOT EXISTS (SELECT tdAttributeValues.RecordID FROM tdAttributeValues " + " INNER JOIN tdContacts c ON tdAttributeValues.EntityID=1050 AND tdAttributeValues.RecordID=c.ContactID ";
                    sSQLNotExistsAttributeClause = sSQLNotExistsAttributeClause + " WHERE a.AddressID=c.AddressID ";
                    sSQLNotExistsAttributeClause = sSQLNotExistsAttributeClause + " AND " + sClauseAttribute;
                    sSQLNotExistsAttributeClause = sSQLNotExistsAttributeClause + ")";

                    sSQLClause = DataTools.gsClauseAnd(sSQLClause, sSQLNotExistsAttributeClause);

                    // The bare exclusion condition is kept so the marking query can reapply it per
                    // contact.
                    sNotTargetGroupContacts = sClauseAttribute;
                }

                // The marking clause is built when either list produced a condition. sClauseTemp
                // may start empty when only exclusions exist.
                if (sSQLAttributeClause.bIsNotNullOrEmpty() || sSQLNotExistsAttributeClause.bIsNotNullOrEmpty())
                {
                    // Contacts are marked using the include condition as a positive filter and the
                    // exclude condition negated per contact, as in the address query.
                    sClauseTemp = sSQLAttributeClause;
                    // This check is correlated to c.ContactID through alias v. A contact is
                    // therefore excluded only by its own attribute rows, while the address query
                    // above drops a whole address if any of its contacts matches.
                    if (sNotTargetGroupContacts.bIsNotNullOrEmpty())
                        sClauseTemp = sClauseTemp.gsClauseAnd("NOT EXISTS (SELECT v.RecordID FROM tdAttributeValues v WHERE v.EntityID=1050 AND v.RecordID=c.ContactID AND " + sNotTargetGroupContacts + ")");
                    sClauseTemp = sClauseTemp.gsClauseAnd("tdAttributeValues.EntityID=1050");
                    // Marked contacts are limited to addresses in the saved base selection, with
                    // the same "1=2" fallback when that clause is empty.
                    sClauseTemp = sClauseTemp.gsClauseAnd("c.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sSQLFrom + " WHERE " + (sSQLBaseClause.bIsNotNullOrEmpty() ? sSQLBaseClause : "1=2") + ")");

                    if (bMarkContacts)
                    {
                        // GROUP BY RecordID inserts each contact once, even when several of its
                        // attribute rows match.
                        string sSQL = "INSERT INTO tdMarketingTargetGroupContacts(TargetGroupID,ContactID) SELECT " + lTargetGroupID.ToString() + ", RecordID ";
                        sSQL = sSQL + " FROM tdAttributeValues ";
                        sSQL = sSQL + " INNER JOIN tdContacts c ON tdAttributeValues.EntityID=1050 AND tdAttributeValues.RecordID=c.ContactID ";
                        sSQL = sSQL + " WHERE " + sClauseTemp + " GROUP BY RecordID";
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                }
            }

            // Addressen holen

            sSQLColumns = "a.AddressID";
            // sSQLFrom is replaced here; the base FROM fragment is only used inside the subqueries
            // built above.
            sSQLFrom = "tdAddresses a";

            rs = DataMethods.grsGetDBRecordset(oClientInfo, sSQLColumns, sSQLFrom, sSQLClause);

            return rs;
        }

        public bool gbUpdate(ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            // Returns true whatever gbUpdateMemo reports.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML, "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));

            return true;
        }
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sXML = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));

            // A missing or empty config yields an empty Values element, so callers always receive
            // an XML string.
            if (sXML.bIsNullOrEmpty())
                sXML = "<Values></Values>";

            return sXML;
        }

        /// <summary>
        /// Returns false for null or empty input, and true only if every character is a letter,
        /// digit or underscore. For example, "Attr_12" passes and "Attr_1-2" fails on the hyphen.
        /// </summary>
        private static bool mbIsColumnName(string sName)
        {
            if (string.IsNullOrEmpty(sName))
                return false;

            foreach (char c in sName)
            {
                if (!char.IsLetterOrDigit(c) && c != '_')
                    return false;
            }

            return true;
        }
    }
}
