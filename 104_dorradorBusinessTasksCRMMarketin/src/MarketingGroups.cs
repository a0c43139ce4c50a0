/*
 * Selects addresses for a marketing target group from their marketing group memberships. The rules
 * are kept as XML in the Params column of tdMarketingTargetGroupsDynamic, keyed by TargetGroupID
 * and DynamicGroupName. grsGetDynamicTargetGroup starts from the group's base clause, wrapped as a
 * subselect on tdAddresses. It then adds one EXISTS test per included group and one NOT EXISTS
 * test per excluded group, and returns the matching a.AddressID values. gbUpdate and gsGetConfig
 * write and read that XML.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    /// <summary>
    /// Verwaltet die dynamische Zielgruppe "MarketingGroups": Zielgruppe über Marketing-Gruppenzuweisung
    /// </summary>
    public class MarketingGroups : IDynamicTargetGroups
    {
        public string gsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            // Returns an empty string. The selection itself is built by grsGetDynamicTargetGroup.
            return "";
        }

        public Recordset grsGetDynamicTargetGroup(ClientInfo oClientInfo, int lTargetGroupID)
        {
            #region Declarations
            Recordset rs;
            String sSqlTarget = "";
            String sWhereTarget = "";
            String sLocalSource = "";
            String sLocalWhere = "";
            String sLocalClause = "";
            dorrador.Sys.Xml.XmlDocument oTargetDoc = new dorrador.Sys.Xml.XmlDocument();
            dorrador.Sys.Xml.XmlNode oNode;
            #endregion Declarations

            #region "Grundwerte"
            // //zuerst die Basis-Einschränkungen abfragen (GroupingID,Sonstige Einschränkungen im String)
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sLocalWhere, ref sLocalSource);

            // aus der WHERE-Clause einen Subselect bauen
            sLocalWhere = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sLocalSource + " WHERE " + (sLocalWhere.bIsNotNullOrEmpty() ? sLocalWhere : "1=2") + ")";
            #endregion Grundwerte

            #region "Daten der dynamischen Gruppe laden"
            // Daten einlesen
            string sXML = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("MarketingGroups"));
            // Without stored XML, only the base subselect filters the addresses. An empty base
            // clause is replaced by 1=2, so nothing matches.
            if (sXML.bIsNotNullOrEmpty())
            {
                oTargetDoc.loadXML(sXML);
                #region Select-Kriterien auslesen


                // Werden ALLE oder NUR EINE der Gruppen angegeben
                bool bAnd = false;

                // Zuerst die Groups-And
                oNode = oTargetDoc.selectSingleNode("//*/GroupsAnd");
                // When GroupsAnd is missing, the included groups are combined with OR.
                if (oNode != null)
                    bAnd = DataTypeFunctions.gbCBool(oNode.text);
                

                // Alle einzuschliessende Gruppen
                // Gruppen abarbeiten
                oNode = oTargetDoc.selectSingleNode("//*/MarketingGroups");
                string sListe = "";
                string sWhereClauseLocal = "";
                if (oNode != null)
                {
                    sListe = oNode.text;
                    // The list is split on ";" and each name becomes an EXISTS test on
                    // tdMarketingGroupMembers, quoted by gsStr2Sql. For example, "A;B" gives
                    // EXISTS(A) AND EXISTS(B) when GroupsAnd is true, and EXISTS(A) OR EXISTS(B)
                    // otherwise.
                    string[] vTargets = StringFunctions.Split(sListe, ";");

                    for (int i = 0; i <= BasicFunctions.UBound(vTargets); i++)
                    {
                        String sWh = "EXISTS(SELECT MarketingGroup FROM tdMarketingGroupMembers  WHERE a.AddressID=tdMarketingGroupMembers.AddressID  AND tdMarketingGroupMembers.MarketingGroup=" + DataTools.gsStr2Sql(vTargets[i]) + ")";
                        if (bAnd)
                            sWhereClauseLocal = DataTools.gsClauseAnd(sWhereClauseLocal, sWh);
                        else
                            sWhereClauseLocal = DataTools.gsClauseOr(sWhereClauseLocal, sWh);
                    }
                }

                if (sWhereClauseLocal.bIsNotNullOrEmpty())
                {
                    // The parentheses keep OR-joined terms from binding with the AND that attaches
                    // them to the base clause.
                    sLocalClause = "(" + sWhereClauseLocal + ")";
                    // an die globale Where-Clause dranhängen
                    sLocalWhere = DataTools.gsClauseAnd(sLocalWhere, sLocalClause);
                }

                // Alle ausgeschlossenen Gruppen
                oNode = oTargetDoc.selectSingleNode("//*/MarketingGroupsNo");
                // Excluded groups are always joined with AND, whatever GroupsAnd says. An address
                // must belong to none of them.
                sWhereClauseLocal = "";
                if (oNode != null)
                {
                    sListe = oNode.text;
                    string[] vTargets = StringFunctions.Split(sListe, ";");
                    for (int i = 0; i <= BasicFunctions.UBound(vTargets); i++)
                        sWhereClauseLocal = DataTools.gsClauseAnd(sWhereClauseLocal, "NOT EXISTS(SELECT MarketingGroup FROM tdMarketingGroupMembers  WHERE a.AddressID=tdMarketingGroupMembers.AddressID  AND tdMarketingGroupMembers.MarketingGroup=" + DataTools.gsStr2Sql(vTargets[i]) + ")");

                    if (sWhereClauseLocal.bIsNotNullOrEmpty())
                    {
                        sLocalClause = "(" + sWhereClauseLocal + ")";
                        // an die globale Where-Clause dranhängen
                        sLocalWhere = DataTools.gsClauseAnd(sLocalWhere, sLocalClause);
                    }
                }
                #endregion Select-Kriterien auslesen
            }
            #endregion Daten der dynamischen Gruppe laden

            #region der SQL gestalten

            // Jetzt die Werte zusammenbauen
            sSqlTarget = "a.AddressID";
            // Only the AddressID of tdAddresses, aliased a, is selected. The EXISTS subqueries are
            // correlated through that alias.
            sWhereTarget = sLocalWhere;
            #endregion der SQL gestalten

            // Select ausführen und zurückgeben
            // die Query ausführen
            rs = DataMethods.grsGetDBRecordset(oClientInfo, sSqlTarget, "tdAddresses a", sWhereTarget);
            return rs;
        }

        public bool gbUpdate(ClientInfo oClientInfo, String sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            // The XML is stored as a memo on the row for this target group and dynamic group name.
            DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML, "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }
        public string gsGetConfig(ClientInfo oClientInfo, int lTargetGroupID, String sDynamicGroupName)
        {
            string sXml = dorrador.Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + dorrador.Sys.Data.DataTools.gsStr2Sql(sDynamicGroupName));
            // When no configuration is stored, an empty <Values> root is returned, so callers
            // always receive parseable XML.
            if (sXml.bIsNullOrEmpty())
                sXml = "<Values></Values>";
            return sXml;


        }
    }
}
