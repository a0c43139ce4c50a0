/*
 * Builds the supplier filter for a fast-change screen and applies attribute changes to the
 * suppliers it matches. The three grsSelectSuppliers overloads and goShowChanges all take their
 * WHERE text from msGetClause. That method reads the saved dialog parameters as XML from a client
 * value and ANDs field conditions, supplier group, attribute and permission clauses, then lets an
 * after-event handler replace the result. lChangeAttributeValue updates existing attribute rows
 * for the matched addresses and inserts rows where none exist. sAttributeClause limits attributes
 * to those targeted at entity 1000 and permitted to the client.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.FrontendApp.AspFastChange {

    public class Suppliers {

        public static Recordset grsSelectSuppliers(ClientInfo oClientInfo) {
            // The inner join leaves out suppliers without a matching address row; an empty clause
            // returns every joined supplier.
            var sSQL = "SELECT tdSuppliers.SupplierNumber, tdAddresses.Matchcode FROM tdSuppliers " +
                "INNER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID";
            var sClause = msGetClause(oClientInfo);
            sSQL += sClause.bIsNotNullOrEmpty() ? " WHERE " + sClause : "";

            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
        }

        public static Recordset grsSelectSuppliers(ClientInfo oClientInfo, int lTop) {
            var sSQL = "SELECT";

            // A zero or negative lTop adds no limit, so the query equals the first overload;
            // lTop=50 gives "SELECT TOP 50 tdSuppliers.SupplierNumber, ...".
            if (lTop > 0)
                sSQL += " TOP " + lTop;

            sSQL += " tdSuppliers.SupplierNumber, tdAddresses.Matchcode FROM tdSuppliers " +
                "INNER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID";

            var sClause = msGetClause(oClientInfo);
            sSQL += sClause.bIsNotNullOrEmpty() ? " WHERE " + sClause : "";

            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
        }

        public static Recordset grsSelectSuppliers(ClientInfo oClientInfo, int lPage, int lPageSize, ref int lRecordCountTotal) {
            var sTable = "tdSuppliers INNER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID";
            var sClause = msGetClause(oClientInfo);

            // The count uses the same table expression and clause as the page query, so the total
            // matches the filtered set; pages are ordered by SupplierNumber.
            lRecordCountTotal = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "1", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "tdSuppliers.SupplierID, tdSuppliers.SupplierNumber, tdAddresses.Matchcode",
                sTable, sClause, "", "tdSuppliers.SupplierNumber", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, bool bProcess = false) {
            var sClause = msGetClause(oClientInfo);

            var aTabs = new string[]{ "Base", "Purchase", "Delivery", "Billing", "SuppliersAttributeValues" };
            var aTabNames = new string[] { "Grundlagen", "Einkauf", "Lieferdaten", "Buchhaltung", "Kennzeichen" };

            // Both arrays list the same five tabs in the same order; only the display names are
            // translated.
            Dictionary.gbTranslateArray(oClientInfo, ref aTabNames);

            return FastChange.goChangeData(oClientInfo, sTitle, oXmlFields, aTabs, aTabNames, sClause, bProcess);
        }

        private static string msGetClause(ClientInfo oClientInfo) {
            var oXMLDoc = new XmlDocument();
            string sClauseTemplate, sClause = String.Empty;
            var sXML = ClientValues.gsGetClientValue(oClientInfo, "fastchange_suppliersSelectSuppliers", "");

            // If no loadable XML is saved, the result is an empty clause, which also skips the
            // permission clause and the event further down.
            if (!oXMLDoc.loadXML(sXML))
                return "";

            // All later templates and lookups read only the DlgParams subtree.
            sXML = oXMLDoc.selectSingleNode("//Call/Params/DlgParams").xml;

            // Entries are separated by semicolons, each pairing a dialog control name with a
            // condition containing $1.
            sClauseTemplate = "txtSupplierNumberFromExt:tdSuppliers.SupplierNumber>='$1';txtSupplierNumberToExt:tdSuppliers.SupplierNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML));

            sClauseTemplate = "cboCurrency:tdSuppliers.CurrencyUnit='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML));

            sClauseTemplate = "txtMatchcodeFrom:tdAddresses.Matchcode>='$1';txtMatchcodeTo:tdAddresses.Matchcode<='$1';";
            // Conditions on tdAddresses (matchcode, postal code, country) are gathered apart from
            // sClause so they can be wrapped in one address subquery.
            var sClauseTmp = XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML);

            sClauseTemplate = "txtZipCodeFrom:tdAddresses.PostalCode>='$1';txtZipCodeTo:tdAddresses.PostalCode<='$1';";
            sClauseTmp = DataTools.gsClauseAnd(sClauseTmp, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML));

            sClauseTemplate = "cboCountry:tdAddresses.Country='$1';";
            sClauseTmp = DataTools.gsClauseAnd(sClauseTmp, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML));

            // TaxEUCountry lives on tdSuppliers, so it goes straight into sClause although it sits
            // among the address filters.
            sClauseTemplate = "cboTaxEUCountry:tdSuppliers.TaxEUCountry='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML));

            // For example, a matchcode start of "A" and a country give one IN subquery on
            // tdAddresses holding both conditions.
            if (sClauseTmp.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "(tdSuppliers.AddressID IN (SELECT AddressID FROM tdAddresses WHERE " + sClauseTmp + "))");

            var sSupplierGroup = sXML.gsGetXMLText("cboSupplierGroup", "");
            if (sSupplierGroup.bIsNotNullOrEmpty()) {
                var sSubGroups = sXML.gsGetXMLText("chkSubGroups", ""); // Check box if sub groups clause should be used

                // Only the value "-1" turns on sub groups; any other value, including an empty
                // one, filters on the exact group.
                if (sSubGroups != "-1") {
                    // Use simple clause on supplier group
                    sClause = DataTools.gsClauseAnd(sClause, "tdSuppliers.SupplierGroup=" + sSupplierGroup.gs2Sql());
                } else {
                    // Use sub group clause
                    var sSupplierGroupTree = oClientInfo.gsGetDBValue("SupplierGroupTree", "tdSupplierGroups",
                        "SupplierGroupName=" + sSupplierGroup.gs2Sql());

                    // LIKE with the tree plus "%" matches the group and every group whose tree
                    // path starts with it, e.g. "001" matches "001" and "001002". Without a tree
                    // value the exact group is used.
                    if (sSupplierGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdSuppliers.SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sSupplierGroupTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdSuppliers.SupplierGroup=" + sSupplierGroup.gs2Sql());
                }
            }

            // Unlike the other templates, $1 is not quoted here.
            sClauseTemplate = "cboImports:tdAddresses.FromImport=$1;";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseTemplate, sXML));

            // Attribute conditions are checked against tdAttributeValues rows with EntityID 1000
            // whose RecordID is the supplier's AddressID.
            string fsWhereClause = FastChange.fsGetAttributeClause(oClientInfo, 1200, sXML);
            if (!String.IsNullOrEmpty(fsWhereClause)) {
                fsWhereClause = "tdSuppliers.AddressID in (select RecordID from tdAttributeValues where " + fsWhereClause + " AND EntityID=1000)";
                sClause = DataTools.gsClauseAnd(sClause, fsWhereClause);
            }

            // The permission clause is ANDed after all dialog filters.
            var sEntityPermissionClause = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers", "");
            sClause = sClause.gsClauseAnd(sEntityPermissionClause);

            var oParam = new DynamicObject();

            oParam.set_Prop("Clause", sClause);
            oParam.set_Prop("XmlParams", sXML);

            // The handler's Clause is taken only when the event reports true; it also receives the
            // dialog XML.
            if (SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastChange", "SelectSuppliersClause", "", oParam))
                sClause = oParam.get_sProp("Clause", "");

            return sClause;
        }

        internal static int lChangeAttributeValue(ClientInfo oClientInfo, string sAttribute,
            string sFieldValue, string sClause) {

            // sFieldValue is placed into the SQL unchanged, so callers must pass a ready SQL
            // literal.
            sAttribute = "Attr_" + sAttribute;
            string fsSelect;
            // With no clause, every supplier's address is targeted.
            if (sClause.bIsNotNullOrEmpty())
                fsSelect = "SELECT tdAddresses.AddressID FROM tdSuppliers INNER JOIN tdAddresses ON tdSuppliers.AddressID = tdAddresses.AddressID WHERE " + sClause;
            else
                fsSelect = "SELECT AddressID FROM tdSuppliers";

		    // Existing rows are updated first; the insert below then skips addresses that already
		    // have a row, so each address is counted once.
		    var lUpdated = oClientInfo.glDBUpdate("tdAttributeValues", sAttribute + "=" + sFieldValue, "EntityID=1000 AND RecordID IN (" + fsSelect + ")");

            var ofsSQL = new FastString();
            ofsSQL.bAppend("INSERT INTO tdAttributeValues (RecordID,EntityID,");
            ofsSQL.bAppend(sAttribute);
            // DISTINCT keeps one row per AddressID when several suppliers share an address.
            ofsSQL.bAppend(") SELECT distinct AddressID,1000,");
            ofsSQL.bAppend(sFieldValue);

            ofsSQL.bAppend(" FROM tdSuppliers where (AddressID NOT IN (SELECT RecordID from tdAttributeValues where EntityID=1000)) AND AddressID IN (");
            ofsSQL.bAppend(fsSelect);
            ofsSQL.bAppend(")");

            // Insert errors are logged and the update count is still returned; errors from the
            // update above are not caught here.
            try
            {
                lUpdated += oClientInfo.glDBExecute(ofsSQL.sString);
            }
            catch (Exception e)
            {
                oClientInfo.LogSysEvent(e.ToString());
            }

            return lUpdated;
        }

        internal static string sAttributeClause(ClientInfo oClientInfo) {
            // Only attributes with a target row for entity 1000 and subtype 0 or 4 qualify; the
            // permission clause is added only when it is non-empty.
            var sClause = "EXISTS (SELECT 1 FROM tdAttributeTargets t WHERE t.AttributeName=tdAttributes.AttributeName AND t.EntitySubType IN (0,4) AND t.AttributeEntity=1000)";
            var sPermission = Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Attributes", "");
            return sClause.gsClauseAnd(sPermission, sPermission.bIsNotNullOrEmpty());
        }
    }
}
