/*
 * Does the same work as the address module, but for customers joined to their addresses through
 * AddressID. msGetClause turns the dialog parameters saved under
 * "fastchange_customersSelectCustomers" into ANDed conditions over tdCustomers and tdAddresses,
 * then adds the customer permission clause and a "SelectCustomersClause" event hook. The select
 * overloads and goShowChanges rebuild that clause on each call. Attribute values are read and
 * written on the address rows with EntityID 1000 that belong to a customer's AddressID, so the
 * attribute methods here write to the same tdAttributeValues rows as the address module.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
namespace dorrador.FrontendApp.AspFastChange
{
    public class Customers
    {
        #region "select"
        /// <summary>
        /// Returns CustomerNumber and the address Matchcode for every matching customer, unsorted;
        /// the inner join leaves out customers without an address row.
        /// </summary>
        public static Recordset grsSelectCustomers(ClientInfo oClientInfo)
        {
            string sSql = "SELECT tdCustomers.CustomerNumber, tdAddresses.Matchcode " + "FROM tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID";
            string sClause = msGetClause(oClientInfo);
            sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");

            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        }

        /// <summary>
        /// Optional row limit and sorting: lTop = 20 gives "SELECT TOP 20 …" ordered by
        /// tdCustomers.CustomerNumber, while lTop of 0 or less omits TOP.
        /// </summary>
        public static Recordset grsSelectCustomers(ClientInfo oClientInfo, int lTop)
        {
            string sSql = "SELECT";

            if (lTop > 0)
            {
                sSql += " TOP " + lTop;
            }
            sSql += " tdCustomers.CustomerNumber, tdAddresses.Matchcode FROM tdCustomers";
            sSql += " INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID";
            string sClause = msGetClause(oClientInfo);
            sSql += BasicFunctions.IIf(sClause.bIsNotNullOrEmpty(), " WHERE " + sClause, "");
            sSql += " ORDER BY tdCustomers.CustomerNumber";
            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
        }

        /// <summary>
        /// Paged variant; the join string serves as the table for both the count and the page, so
        /// the total in lRecordCountTotal and the pages cover the same rows.
        /// </summary>
        public static Recordset grsSelectCustomers(ClientInfo oClientInfo, int lPage, int lPageSize, ref int lRecordCountTotal)
        {
            string sTable = "tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID";
            string sClause = msGetClause(oClientInfo);
            lRecordCountTotal = DataMethods.glGetDBCount(oClientInfo, sTable, sClause, "1", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

            // Columns are qualified with their table because both joined tables have an AddressID
            // column.
            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "tdCustomers.CustomerID, tdCustomers.CustomerNumber, tdAddresses.Matchcode",
                sTable, sClause, "", "tdCustomers.CustomerNumber");
        }
        #endregion

        #region "Changes"
        public static Collection goShowChanges(ClientInfo oClientInfo, string sTitle, XmlDocument oXmlFields, bool bProcess = false)
        {
            string sClause = msGetClause(oClientInfo);
            // Five table names, each paired with the caption at the same index in asCaption.
            string[] asTable = { "Base", "Sales", "Delivery", "Billing", "CustomersAttributeValues" };
            string[] asCaption = { "Grundlagen", "Verkauf", "Lieferdaten", "Zahlung und Mahnwesen", "Kennzeichen" };
            // Captions are translated in place before goChangeData receives them.
            Dictionary.gbTranslateArray(oClientInfo, ref asCaption);
            return FastChange.goChangeData(oClientInfo, sTitle, oXmlFields, asTable, asCaption, sClause, bProcess);
        }
        #endregion


        /// <summary>
        /// Builds the customer WHERE condition without the keyword; filters may name tdCustomers or
        /// tdAddresses columns, so every query using it must join both tables.
        /// </summary>
        private static string msGetClause(ClientInfo oClientInfo)
        {
            string sClause = string.Empty;

            XmlDocument x = new XmlDocument();
            string sCFG = Sys.Data.ClientValues.gsGetClientValue(oClientInfo, "fastchange_customersSelectCustomers", "");
            // A config that doesn't load yields "", and callers then select all customers.
            if (!x.loadXML(sCFG))
                return "";
            // Narrows sCFG to the DlgParams XML; later lookups and the event handler see only this
            // part.
            sCFG = x.selectSingleNode("//Call/Params/DlgParams").xml;
            // Each "parameter:condition;" entry puts the dialog value in place of $1, and the
            // result is ANDed onto the clause.
            string sTemplate = "txtCustomerNumberFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerNumberToExt:tdCustomers.CustomerNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtRepresentativeFrom:tdCustomers.Representative='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtTourFrom:tdCustomers.TourID='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtShipmentConditionFrom:tdCustomers.ShipmentCondition='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "txtSalesDistrictFrom:tdCustomers.SalesDistrictID='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            // Postal code and country come from the joined address row, not from tdCustomers.
            sTemplate = "txtZipCodeFrom:tdAddresses.PostalCode>='$1';txtZipCodeTo:tdAddresses.PostalCode<='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboCountry:tdAddresses.Country='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboCurrency:tdCustomers.CurrencyUnit='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboPriceList:tdCustomers.PriceListID='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            // A customer group filter is added only when a group was chosen.
            string sGroup = XmlFunctions.gsGetXMLText(sCFG, "cboCustomerGroup", "");
            if (sGroup.bIsNotNullOrEmpty())
            {
                // Only chkSubGroups = "-1" enables prefix matching on the group tree; anything
                // else compares the group name exactly.
                if (XmlFunctions.gsGetXMLText(sCFG, "chkSubGroups", "") != "-1")
                {
                    sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" +
                        sGroup.gs2Sql());
                }
                else
                {
                    // Reads the chosen group's CustomerGroupTree from tdCustomerGroups.
                    string sGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree",
                        "tdCustomerGroups", "CustomerGroupName=" + sGroup.gs2Sql());
                    if (sGroupTree.bIsNotNullOrEmpty())
                    {
                        // With tree value T, the subquery keeps every group whose
                        // CustomerGroupTree is LIKE 'T%', the chosen group included.
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup IN " +
                            "(SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " +
                            (sGroupTree + "%").gs2Sql() + ")");
                    }
                    else
                    {
                        // When no tree value is found, the exact group match is used instead.
                        sClause = DataTools.gsClauseAnd(sClause, "tdCustomers.CustomerGroup=" +
                            sGroup.gs2Sql());
                    }
                }
            }
            // $1 is unquoted here and in the cboImports template, so these values enter the
            // condition as written.
            sTemplate = "cboTaxation:tdCustomers.Taxation=$1;";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboTaxEUCountry:tdCustomers.TaxEUCountry='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboPaymentConditions:tdCustomers.PaymentConditions='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboReminderConditions:tdCustomers.ReminderCondition='$1';";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));
            sTemplate = "cboImports:tdAddresses.FromImport=$1;";
            sClause = DataTools.gsClauseAnd(sClause,
                XmlFunctions.gsBuildClauseFromXML(sTemplate, sCFG));

            // attribute
            string sAttributeClause = FastChange.fsGetAttributeClause(oClientInfo, 1100, sCFG);

            if (!string.IsNullOrEmpty(sAttributeClause))
            {
                // The attribute condition is built with 1100 but checked against address attribute
                // rows (EntityID 1000) through tdCustomers.AddressID.
                sAttributeClause = "tdCustomers.AddressID in (select RecordID from tdAttributeValues where " + sAttributeClause + " AND EntityID=1000)";
                sClause = DataTools.gsClauseAnd(sClause, sAttributeClause);
            }

            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            // Permission filtering is applied after the dialog filters and before the event, so a
            // handler sees the full clause.
            sClause = sClause.gsClauseAnd(sPermClause);

            DynamicObject oArgs = new DynamicObject();
            oArgs.set_Prop("Clause", sClause);
            oArgs.set_Prop("XmlParams", sCFG);
            // When the handler returns true, its "Clause" property replaces the built clause
            // outright.
            if (SysEvents.gbRaiseAfterEventObject(oClientInfo, "FastChange", "SelectCustomersClause", "", oArgs))
                sClause = oArgs.get_sProp("Clause", "");
            return sClause;

        }

        /// <summary>
        /// Writes "Attr_" + sAttribute = sFieldValue into the address attribute rows of the matched
        /// customers and returns the rows updated plus inserted; sFieldValue must already be an SQL
        /// literal because it is concatenated into the SQL.
        /// </summary>
        internal static int lChangeAttributeValue(ClientInfo oClientInfo, string sAttribute, string sFieldValue, string sClause)
        {
            sAttribute = "Attr_" + sAttribute;

            string sSql;
            // With a clause, the subquery joins tdAddresses so the clause's address columns
            // resolve; without one, it takes the AddressID of every customer.
            if (sClause.bIsNotNullOrEmpty())
                sSql = "SELECT tdAddresses.AddressID FROM tdCustomers INNER JOIN tdAddresses ON tdCustomers.AddressID = tdAddresses.AddressID WHERE " + sClause;
            else
                sSql = "SELECT AddressID FROM tdCustomers";

            // Updates the existing EntityID 1000 rows whose RecordID is one of those AddressIDs.
            int lUpdateCount = dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", sAttribute + "=" + sFieldValue,
                "EntityID=1000 AND RecordID IN (" + sSql + ")");

            // Then inserts rows for matched addresses that have no EntityID 1000 row yet; DISTINCT
            // gives one insert per AddressID even if several customers share it.
            FastString fsInsert = new FastString();
            fsInsert.bAppend("INSERT INTO tdAttributeValues (RecordID,EntityID,");
            fsInsert.bAppend(sAttribute);
            fsInsert.bAppend(") SELECT distinct AddressID,1000,");
            fsInsert.bAppend(sFieldValue);
            fsInsert.bAppend(" FROM tdCustomers where " +
                "(AddressID NOT IN (SELECT RecordID from tdAttributeValues where EntityID=1000)) AND " +
                "AddressID IN (");
            fsInsert.bAppend(sSql);
            fsInsert.bAppend(")");
            try
            {
                lUpdateCount += dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, fsInsert.sString);
            }
            catch (System.Exception ex)
            {
                // A failed insert is only logged, and the count then reflects the update alone.
                oClientInfo.LogSysEvent(ex.ToString());
            }

            return lUpdateCount;
        }

        /// <summary>
        /// Condition for queries over tdAttributes: keeps attributes targeted at AttributeEntity
        /// 1000 with EntitySubType 0 or 2, and adds the "Attributes" permission clause only when it
        /// is non-empty.
        /// </summary>
        internal static string sAttributeClause(ClientInfo oClientInfo)
        {
            string sClause = "EXISTS (SELECT 1 FROM tdAttributeTargets t WHERE t.AttributeName=tdAttributes.AttributeName AND t.EntitySubType IN (0,2) AND t.AttributeEntity=1000)";
            string sPermClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Attributes");
            return sClause.gsClauseAnd(sPermClause, sPermClause.bIsNotNullOrEmpty());
        }
    }
}
