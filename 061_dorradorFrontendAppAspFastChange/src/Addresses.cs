/*
 * Builds an SQL filter for addresses from a saved selection dialog and uses it to list addresses
 * or apply bulk field and attribute changes to every matching address. msGetClause reads the
 * client value "fastchange_addressesSelectAddresses", turns the DlgParams node into ANDed
 * conditions, appends the entity permission clause and lets a "SelectAddressesClause" event
 * handler replace the result. The three grsSelectAddresses overloads and goShowChanges each
 * rebuild that clause on every call rather than caching it. lChangeAttributeValue writes one
 * attribute value into tdAttributeValues for the matched addresses, and sAttributeClause restricts
 * which attributes apply to addresses.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;

namespace dorrador.FrontendApp.AspFastChange
{
    public class Addresses
    {
        #region "select"
        /// <summary>
        /// Returns AddressNumber and Matchcode for every address matching the saved filter,
        /// unsorted; an empty clause yields all addresses.
        /// </summary>
        public static Recordset grsSelectAddresses(ClientInfo oClientInfo)
        {
            string sClause = msGetClause(oClientInfo);
            string sSql = "SELECT tdAddresses.AddressNumber,tdAddresses.Matchcode " + "FROM tdAddresses";
            sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        }

        /// <summary>
        /// Same query with an optional row limit and sorting: lTop = 50 gives "SELECT TOP 50
        /// AddressNumber,Matchcode FROM tdAddresses WHERE … ORDER BY AddressNumber", while lTop of
        /// 0 or less omits TOP.
        /// </summary>
        public static Recordset grsSelectAddresses(ClientInfo oClientInfo, int lTop)
        {
            string sSql = "SELECT";

            if (lTop > 0)
            {
                sSql += " TOP " + lTop;
            }
            sSql += " AddressNumber,Matchcode FROM tdAddresses";
            string sClause = msGetClause(oClientInfo);
            sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");
            sSql += " ORDER BY AddressNumber";
            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        }

        /// <summary>
        /// Paged variant that also returns AddressID; lRecordCountTotal is set by ref before the
        /// page is fetched, so callers get the total filtered count alongside one page sorted by
        /// AddressNumber.
        /// </summary>
        public static Recordset grsSelectAddresses(ClientInfo oClientInfo, int lPage, int lPageSize, ref int lRecordCountTotal)
        {
            string sTable = "tdAddresses";
            string sClause = msGetClause(oClientInfo);
            // Counting and paging use the same table and clause, so the total matches the rows the
            // pages walk through.
            lRecordCountTotal = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "1", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "AddressID,AddressNumber,Matchcode",
                sTable, sClause, "", "AddressNumber");
        }

        #endregion

        #region "Changes"
        /// <summary>
        /// asTable and asCaption are parallel arrays: each caption belongs to the table name at the
        /// same index.
        /// </summary>
        public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, bool bProcess = false)
        {
            string[] asTable = { "Base", "Communication", "AddressAttributeValues" };
            string[] asCaption = { "Grundlagen", "Kommunikation", "Kennzeichen" };
            // Captions are translated in place through the ref array before goChangeData receives
            // them; bProcess is forwarded unchanged.
            Dictionary.gbTranslateArray(oClientInfo, ref asCaption);
            return FastChange.goChangeData(oClientInfo, sTitle, oXmlFields, asTable, asCaption, msGetClause(oClientInfo), bProcess);
        }
        #endregion

        /// <summary>
        /// Builds the WHERE condition (without the keyword) that every method here uses to pick
        /// addresses.
        /// </summary>
        private static string msGetClause(ClientInfo oClientInfo)
        {
            string sClause = string.Empty;
            string sCFG = ClientValues.gsGetClientValue(oClientInfo, "fastchange_addressesSelectAddresses", "");
            XmlDocument x = new XmlDocument();
            // When the stored config doesn't load, the method returns "" at once, so callers run
            // their queries without any WHERE clause.
            if (!x.loadXML(sCFG))
                return "";
            // From here on sCFG holds only the DlgParams XML, which every template lookup and the
            // event handler receive.
            sCFG = x.selectSingleNode("//Call/Params/DlgParams").xml;
            // Each template entry is "parameter:condition;", with $1 standing for that dialog
            // parameter's value; gsBuildClauseFromXML builds a condition from the entries against
            // sCFG and gsClauseAnd joins it to the clause built so far.
            string sTemplate = "txtAddressNumberFromExt:tdAddresses.AddressNumber>='$1';txtAddressNumberToExt:tdAddresses.AddressNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtZipCodeFrom:tdAddresses.PostalCode>='$1';txtZipCodeTo:tdAddresses.PostalCode<='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboCountry:tdAddresses.Country='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtRepresentativeFrom:tdAddresses.AddrRepresentativeID='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtZipCodeFrom:tdAddresses.PostalCode>='$1';txtZipCodeTo:tdAddresses.PostalCode<='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboAddressSources:tdAddresses.AdressSource='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboAccessFlags:tdAddresses.AccessFlag='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            // An address group filter is added only when cboAddressGroup has text.
            string sGroup = XmlFunctions.gsGetXMLText(sCFG, "cboAddressGroup", "");
            if (sGroup.bIsNotNullOrEmpty())
            {
                // Only the value "-1" in chkSubGroups takes the subgroup branch; any other value,
                // including a missing one, matches the group name exactly.
                if (XmlFunctions.gsGetXMLText(sCFG, "chkSubGroups", "") != "-1")
                {
                    sClause = DataTools.gsClauseAnd(sClause, "tdAddresses.AddressGroup=" +
                        sGroup.gs2Sql());
                }
                else
                {
                    // Looks up the selected group's AddressGroupTree so the filter can match by
                    // tree prefix.
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "AddressGroupTree",
                        "tdAddressGroups", "AddressGroupName=" + sGroup.gs2Sql());
                    if (sGroupTree.bIsNotNullOrEmpty())
                    {
                        // The "%" is appended before gs2Sql, so a tree value T becomes LIKE 'T%'
                        // and matches every group whose tree value starts with T.
                        sClause = DataTools.gsClauseAnd(sClause, "tdAddresses.AddressGroup IN " +
                            "(SELECT AddressGroupName FROM tdAddressGroups WHERE AddressGroupTree LIKE " +
                            (sGroupTree + "%").gs2Sql() + ")");
                    }
                    else
                    {
                        // With no tree value found, falls back to the exact group match.
                        sClause = DataTools.gsClauseAnd(sClause, "tdAddresses.AddressGroup=" +
                            sGroup.gs2Sql());
                    }
                }
            }
            sTemplate = "cboMarketingAttributes:tdAddresses.MarketingAttribute='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            int lNoNewsletters = -1;
            lNoNewsletters = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sCFG, "cboNoNewsletters", ""));
            // The newsletter filters are added only when the converted dialog value is greater
            // than -1.
            if (lNoNewsletters > -1)
            {
                sClause = DataTools.gsClauseAnd(sClause, "tdAddresses.NoNewsletters = " + lNoNewsletters);
            }
            int lNewsletter = -1;
            lNewsletter = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sCFG, "cboNewsletterRegistrationState", ""));
            if (lNewsletter > -1)
            {
                sClause = DataTools.gsClauseAnd(sClause, "tdAddresses.NewsletterRegistrationState = " + lNewsletter);
            }
            // $1 has no quotes in this template, so the value goes into the condition as written.
            sTemplate = "cboImports:tdAddresses.FromImport=$1;";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));

            // attribute
            string sAttributeClause = FastChange.fsGetAttributeClause(oClientInfo, 1000, sCFG);

            if (!String.IsNullOrEmpty(sAttributeClause))
            {
                // Attribute conditions are evaluated against tdAttributeValues rows with EntityID
                // 1000 and joined to addresses through RecordID = AddressID.
                sAttributeClause = "tdAddresses.AddressID in (select RecordID from tdAttributeValues where " + sAttributeClause + " AND EntityID=1000)";
                sClause = DataTools.gsClauseAnd(sClause, sAttributeClause);
            }

            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Addresses");
            // The permission clause is appended after every dialog filter, so it is already part
            // of the clause the event handler receives.
            sClause = sClause.gsClauseAnd(sPermClause);

            DynamicObject oArgs = new DynamicObject();
            oArgs.set_Prop("Clause", sClause);
            oArgs.set_Prop("XmlParams", sCFG);
            // A handler that returns true replaces the whole clause with its "Clause" property;
            // otherwise the built clause is kept.
            if (SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastChange", "SelectAddressesClause", "", oArgs))
                sClause = oArgs.get_sProp("Clause", "");
            return sClause;
        }

        /// <summary>
        /// Sets column "Attr_" + sAttribute to sFieldValue for every address matching sClause and
        /// returns the rows updated plus the rows inserted. sFieldValue is concatenated into the
        /// SQL as is, so the caller must pass an SQL literal: "Color" and "'red'" give SET
        /// Attr_Color='red'.
        /// </summary>
        internal static int lChangeAttributeValue(ClientInfo oClientInfo, string sAttribute, string sFieldValue, string sClause)
        {
            sAttribute = "Attr_" + sAttribute;

            string sSql;
            if (sClause.bIsNotNullOrEmpty())
                sSql = "SELECT AddressID FROM tdAddresses WHERE " + sClause;
            else
                sSql = "SELECT AddressID FROM tdAddresses";

            // First step: update the addresses that already have an EntityID 1000 row in
            // tdAttributeValues.
            int lUpdateCount = dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sAttribute + "=" + sFieldValue,
                "EntityID=1000 AND RecordID IN (" + sSql + ")");

            // Second step: insert a row carrying the value for matched addresses that have no
            // EntityID 1000 row yet; running it after the update keeps those addresses from being
            // counted twice.
            FastString fsInsert = new FastString();
            fsInsert.bAppend("INSERT INTO tdAttributeValues (RecordID,EntityID,");
            fsInsert.bAppend(sAttribute);
            fsInsert.bAppend(") SELECT distinct AddressID,1000,");
            fsInsert.bAppend(sFieldValue);
            fsInsert.bAppend(" FROM tdAddresses where " +
                "(AddressID NOT IN (SELECT RecordID from tdAttributeValues where EntityID=1000)) AND " +
                "AddressID IN (");
            fsInsert.bAppend(sSql);
            fsInsert.bAppend(")");
            try
            {
                lUpdateCount += dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, fsInsert.sString);
            }
            catch (Exception ex)
            {
                // An insert failure is logged rather than thrown, so the returned count then holds
                // only the updated rows.
                oClientInfo.LogSysEvent(ex.ToString());
            }

            return lUpdateCount;
        }

        /// <summary>
        /// Returns a condition for queries over tdAttributes: it keeps attributes that have a
        /// tdAttributeTargets row with AttributeEntity 1000 and EntitySubType 0 or 1.
        /// </summary>
        internal static string sAttributeClause(ClientInfo oClientInfo)
        {
            string sClause = "EXISTS (SELECT 1 FROM tdAttributeTargets t WHERE t.AttributeName=tdAttributes.AttributeName AND t.EntitySubType IN (0,1) AND t.AttributeEntity=1000)";
            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Attributes");
            // The "Attributes" permission clause is ANDed on only when it is non-empty.
            return dorrador.Sys.Data.Extensions.gsClauseAnd(sClause, sPermClause,
                dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sPermClause));
        }
    }
}
