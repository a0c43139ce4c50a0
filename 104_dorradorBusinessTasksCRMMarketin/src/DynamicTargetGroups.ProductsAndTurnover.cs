/*
 * Four dynamic target groups for marketing pick addresses by sold product groups, sold products,
 * sold serial numbers or turnover. Each class implements IDynamicTargetGroups and stores its
 * settings as XML in the Params memo of tdMarketingTargetGroupsDynamic, keyed by target group ID
 * and dynamic group name. gbUpdate writes that XML, and gsGetConfig reads it or supplies a default
 * skeleton. grsGetDynamicTargetGroup turns the stored base condition into an IN subquery, ANDs the
 * XML-driven subqueries onto it, and reads the matching AddressIDs from tdAddresses under the
 * alias a. Every subquery refers to that outer alias, so the clauses only work inside this final
 * query.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using wfEnumDataSources = dorrador.Sys.Data.PublicEnums.wfEnumDataSources;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    // Dynamische Zielgruppe anhand der verkauften Produktgruppe
    public class SalesProductGroups : IDynamicTargetGroups
    {
        /// <summary>
        /// Returns an empty string; the addresses of this group come from grsGetDynamicTargetGroup
        /// as a recordset.
        /// </summary>
        public string gsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }

        /// <summary>
        /// Combines the base target condition with an optional EXISTS part (must have bought) and
        /// an optional NOT EXISTS part (must not have bought), then reads the matching AddressIDs.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset transRstAddress;

            string sFieldList;
            string sStandardFilter = "";
            string sTargetClause = "";
            string sPartClause = "";
            string sResult = "";
            XmlDocument oXmlVals = new XmlDocument();
            XmlNode oRoot;
            string sVal = "";

            // Both strings are passed by ref: sTargetClause receives the group's base condition
            // and sStandardFilter receives text that is placed between FROM tdAddresses and WHERE
            // in the next line.
            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sTargetClause, ref sStandardFilter);
            // An empty base condition becomes 1=2, so the IN subquery returns no rows and the
            // group selects no addresses instead of every address.
            sTargetClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sStandardFilter + " WHERE " + (sTargetClause.bIsNotNullOrEmpty() ? sTargetClause : "1=2") + ")";

            // The row is looked up under the fixed name SalesProductGroups, so settings are only
            // found if they were saved with gbUpdate under exactly that name.
            sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("SalesProductGroups"), "", wfEnumDataSources.wfDataSourceData);

            // Without stored settings only the base condition restricts the result.
            if (sResult.bIsNotNullOrEmpty())
            {
                oXmlVals.loadXML(sResult);
                oRoot = oXmlVals.documentElement;

                // GroupType chooses which product group is compared: 0 uses the group stored on
                // the order position, any other value uses the group of the product master record
                // (see msGetSubClause).
                int lGroupType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "GroupType", ""));

                sVal = XmlFunctions.gsGetXMLSubNodeText(oRoot, "ProductGroupsData", "");

                int lType;

                // The positive condition is only added when an order type other than 0 is set and
                // the semicolon list of groups is not empty; otherwise this part is skipped
                // entirely.
                lType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "SalesOrderType", ""));
                if ((lType != 0) && (sVal.bIsNotNullOrEmpty()))
                {
                    // Turns the semicolon-separated group list into the text that is placed inside
                    // IN (...) in the subquery.
                    sVal = DataTools.gsSeparetedStringToSQL(sVal, ";");

                    sPartClause = msGetSubClause(oClientInfo, lType, sVal,
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodFrom", "")),
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodTo", "")),
                            DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "AllDivisions", "")),
                            lGroupType);
                    // The subquery is correlated on a.AddressID, so EXISTS keeps an address when
                    // at least one of its order positions matches.
                    sPartClause = "EXISTS(" + sPartClause + ")";
                    sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);
                }

                // The keys ending in No mirror the positive keys and describe the orders an
                // address must not have.
                sVal = XmlFunctions.gsGetXMLSubNodeText(oRoot, "ProductGroupsDataNo", "");
                lType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "SalesOrderTypeNo", ""));
                if ((lType != 0) && (sVal.bIsNotNullOrEmpty()))
                {
                    sVal = DataTools.gsSeparetedStringToSQL(sVal, ";");

                    sPartClause = msGetSubClause(oClientInfo, lType, sVal,
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodFromNo", "")),
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodToNo", "")),
                            DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "AllDivisionsNo", "")),
                            lGroupType);
                    // NOT EXISTS drops every address with a matching position; since both parts
                    // are ANDed, an address must meet the base condition, have a position in the
                    // first group set and have none in the second.
                    sPartClause = "NOT EXISTS(" + sPartClause + ")";
                    sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);
                }
            }

            // The alias must stay a, because the IN wrapper and all correlated subqueries refer to
            // a.AddressID.
            sFieldList = "a.AddressID";
            sStandardFilter = "tdAddresses a";
            transRstAddress = DataMethods.grsGetDBRecordset(oClientInfo, sFieldList, sStandardFilter, sTargetClause, "", "", wfEnumDataSources.wfDataSourceData);
            return transRstAddress;
        }


        /// <summary>
        /// Writes sXML into Params of the row matching the target group ID and name; the method
        /// returns true after the call and does not pass on the call's own result.
        /// </summary>
        public bool gbUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                                        "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }

        /// <summary>
        /// Returns the stored XML, or an empty skeleton with ProductGroupsData and
        /// ProductGroupsDataNo when nothing is stored for this group and name.
        /// </summary>
        public string gsGetConfig(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", 
                                    "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", wfEnumDataSources.wfDataSourceData);
            if (sResult.bIsNullOrEmpty())
                sResult = "<Values><ProductGroupsData></ProductGroupsData><ProductGroupsDataNo></ProductGroupsDataNo></Values>";

            return sResult;
        }

        //================================================================================
        // Rueckgabe SQL-Subklausel

        private string msGetSubClause(dorrador.Sys.Data.ClientInfo oClientInfo, int lOrderType, string sProductIDs, int lPeriodFrom, int lPeriodTo, bool bAllDivisions, int lGroupType)
        {
            string sPartClause = "";


            // The subquery returns customer AddressIDs from order headers joined with their
            // positions and order types; its WHERE is appended below.
            sPartClause = "SELECT so.AddressID " +
                                " FROM tdSalesOrders so INNER JOIN tdSalesOrderPos sop on so.OrderID = sop.OrderID " +
                                " INNER JOIN tdSalesOrderTypes t on so.OrderType = t.OrderType";

            // For GroupType 0 the group is taken from the position; otherwise tdProducts is joined
            // in, and that join has to be appended before the WHERE text, which is why both
            // branches write their own WHERE.
            if (lGroupType==0)
                sPartClause +=  " WHERE a.AddressID=so.AddressID " +
                                "   AND sop.ProductGroup IN (" + sProductIDs + ")";
            else
                sPartClause += " INNER JOIN tdProducts p on sop.ProductID = p.ProductID " +
                                " WHERE a.AddressID=so.AddressID " +
                                "   AND p.ProductGroup IN (" + sProductIDs + ")";

            // The order type filter treats StateOutput of tdSalesOrderTypes as bit flags: dividing
            // by 1, 2 or 4 and taking the remainder of 2 tests one bit each. For StateOutput 6,
            // 6/1%2=0, 6/2%2=1 and 6/4%2=1, so such a type matches cases 3 and 4 but not case 2.
            // Any value not listed adds no type filter.
            switch (lOrderType)
            {
                case 1: // Angebotssummen einbeziehen
                    // Offer types need IsOffer = -1 and no state bits at all.
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "t.IsOffer = -1 AND t.StateOutput = 0");
                    break;
                case 2: // Auftragssummen einbeziehen
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "ABS(t.StateOutput/1)%2 = 1");
                    break;
                case 3: // Lieferscheinsummen einbeziehen
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "ABS(t.StateOutput/2)%2 = 1");
                    break;
                case 4: // Rechnungssummen einbeziehen
                    // Invoice types match either by the third bit or by a non-zero Fincancials
                    // column.
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
                    break;
                case 5:
                    // Case 5 restricts to the single order type 7.
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "t.OrderType = 7");
                    break;
            }

            // A period bound of 0 or less counts as unset: PeriodFrom 5 with PeriodTo 0 adds only
            // so.BookingPeriod>=5.
            if (lPeriodFrom > 0)
                sPartClause = DataTools.gsClauseAnd(sPartClause, "so.BookingPeriod>=" + lPeriodFrom.ToString());
            if (lPeriodTo > 0)
                sPartClause = DataTools.gsClauseAnd(sPartClause, "so.BookingPeriod<=" + lPeriodTo.ToString());
            // Unless all divisions are wanted, only orders of the division in the caller's client
            // properties count.
            if (!bAllDivisions)
                sPartClause = DataTools.gsClauseAnd(sPartClause, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return sPartClause;

        }

    }

    // Dynamische Zielgruppe anhand des verkauften Produktes
    public class SalesProducts : IDynamicTargetGroups
    {
        public string gsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }

        /// <summary>
        /// Same flow as SalesProductGroups, but it compares product IDs of the order positions and
        /// has no group type.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset transRstAddress;

            string sFieldList;
            string sStandardFilter = "";
            string sTargetClause = "";
            string sPartClause = "";
            string sResult = "";
            XmlDocument oXmlVals = new XmlDocument();
            XmlNode oRoot;
            string sVal = "";

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sTargetClause, ref sStandardFilter);
            sTargetClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sStandardFilter + " WHERE " + (sTargetClause.bIsNotNullOrEmpty() ? sTargetClause : "1=2") + ")";

            // Looked up under the fixed name SalesProducts.
            sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("SalesProducts"), "", wfEnumDataSources.wfDataSourceData);

            if (sResult.bIsNotNullOrEmpty())
            {
                oXmlVals.loadXML(sResult);
                oRoot = oXmlVals.documentElement;

                sVal = XmlFunctions.gsGetXMLSubNodeText(oRoot, "ProductsData", "");
                // msGetIDList rebuilds the semicolon list as a comma list of numbers, which goes
                // straight into IN (...).
                sVal = msGetIDList(sVal);
                int lType;

                lType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "SalesOrderType", ""));
                // Skipped when no order type is set or when the list has no entries after
                // cleaning.
                if ((lType != 0) && (sVal.bIsNotNullOrEmpty()))
                {
                    sPartClause = msGetSubClause(oClientInfo, lType, sVal,
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodFrom", "")),
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodTo", "")),
                            DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "AllDivisions", ""))
                            );
                    // Keeps addresses that have at least one matching order position.
                    sPartClause = "EXISTS(" + sPartClause + ")";
                    sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);
                }

                sVal = XmlFunctions.gsGetXMLSubNodeText(oRoot, "ProductsDataNo", "");
                // The exclusion list is cleaned the same way as the positive list.
                sVal = msGetIDList(sVal);
                lType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "SalesOrderTypeNo", ""));

                if ((lType != 0) && (sVal.bIsNotNullOrEmpty()))
                {
                    sPartClause = msGetSubClause(oClientInfo, lType, sVal,
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodFromNo", "")),
                            DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodToNo", "")),
                            DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "AllDivisionsNo", ""))
                            );
                    // Drops addresses that have any position with one of the excluded products.
                    sPartClause = "NOT EXISTS(" + sPartClause + ")";
                    sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);
                }

            }

            sFieldList = "a.AddressID";
            sStandardFilter = "tdAddresses a";
            transRstAddress = DataMethods.grsGetDBRecordset(oClientInfo, sFieldList, sStandardFilter, sTargetClause, "", "", wfEnumDataSources.wfDataSourceData);
            return transRstAddress;
        }


        /// <summary>
        /// Writes sXML into Params of the row matching the target group ID and name and then
        /// returns true.
        /// </summary>
        public bool gbUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                                        "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }

        /// <summary>
        /// Returns the stored XML, or a skeleton with empty ProductsData and ProductsDataNo.
        /// </summary>
        public string gsGetConfig(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", 
                                    "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", wfEnumDataSources.wfDataSourceData);
            if (sResult.bIsNullOrEmpty())
                sResult = "<Values><ProductsData></ProductsData><ProductsDataNo></ProductsDataNo></Values>";

            return sResult;
        }

        //================================================================================
        // Produkt-IDs als kommagetrennte Zahlenliste

        private static string msGetIDList(string sIDs)
        {
            // A null list yields an empty string, which makes the caller skip its condition.
            if (sIDs == null)
                return "";

            List<string> oIDs = new List<string>();
            // Empty entries from doubled or trailing semicolons are dropped, and each remaining
            // entry passes through glCInt, so only integer text reaches the SQL: "12; 7;;30"
            // becomes "12,7,30".
            foreach (string sID in sIDs.Split(new char[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                oIDs.Add(DataTypeFunctions.glCInt(sID.Trim()).ToString());

            // A list made only of semicolons joins to an empty string and so disables the
            // condition.
            return string.Join(",", oIDs);
        }

        //================================================================================
        // Rueckgabe SQL-Subklausel

        private string msGetSubClause(dorrador.Sys.Data.ClientInfo oClientInfo, int lOrderType, string sProductIDs, int lPeriodFrom, int lPeriodTo, bool bAllDivisions)
        {
            string sPartClause = "";


            // All joins needed here are fixed, so the WHERE with the correlation on a.AddressID
            // and the product ID list is built in one go.
            sPartClause = "SELECT so.AddressID " +
                                " FROM tdSalesOrders so INNER JOIN tdSalesOrderPos sop on so.OrderID = sop.OrderID " +
                                " INNER JOIN tdSalesOrderTypes t on so.OrderType = t.OrderType" +
                                " WHERE a.AddressID=so.AddressID " +
                                "   AND sop.ProductID IN (" + sProductIDs + ")";

            // Same order type filters as in SalesProductGroups: StateOutput bits tested by
            // division and remainder, case 5 limited to order type 7, other values unfiltered.
            switch (lOrderType)
            {
                case 1: // Angebotssummen einbeziehen
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "t.IsOffer = -1 AND t.StateOutput = 0");
                    break;
                case 2: // Auftragssummen einbeziehen
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "ABS(t.StateOutput/1)%2 = 1");
                    break;
                case 3: // Lieferscheinsummen einbeziehen
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "ABS(t.StateOutput/2)%2 = 1");
                    break;
                case 4: // Rechnungssummen einbeziehen
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "(ABS(t.StateOutput/4)%2 = 1 OR t.Fincancials<>0)");
                    break;
                case 5:
                    sPartClause = DataTools.gsClauseAnd(sPartClause, "t.OrderType = 7");
                    break;
            }

            // Bounds of 0 or less are ignored, and without the all-divisions flag only the current
            // division is used.
            if (lPeriodFrom > 0)
                sPartClause = DataTools.gsClauseAnd(sPartClause, "so.BookingPeriod>=" + lPeriodFrom.ToString());
            if (lPeriodTo > 0)
                sPartClause = DataTools.gsClauseAnd(sPartClause, "so.BookingPeriod<=" + lPeriodTo.ToString());
            if (!bAllDivisions)
                sPartClause = DataTools.gsClauseAnd(sPartClause, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());

            return sPartClause;

        }

    }

    // Dynamische Zielgruppe anhand der verkauften Seriennummer
    public class SalesSerialNumbers : IDynamicTargetGroups
    {
        public string gsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }

        /// <summary>
        /// Builds one EXISTS condition that traces sold serial numbers through the stock journal to
        /// sales orders, customers and addresses; unlike the product classes there is no exclusion
        /// part.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset transRstAddress;

            string sFieldList;
            string sStandardFilter = "";
            string sTargetClause = "";
            string sPartClause = "";
            string sResult = "";
            string sPart2 = "";
            string sWhere = "";
            XmlDocument oXmlVals = new XmlDocument();

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sTargetClause, ref sStandardFilter);
            sTargetClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sStandardFilter + " WHERE " + (sTargetClause.bIsNotNullOrEmpty() ? sTargetClause : "1=2") + ")";

            // Looked up under the fixed name SalesSerialNumbers.
            sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("SalesSerialNumbers"), "", wfEnumDataSources.wfDataSourceData);

            if (sResult.bIsNotNullOrEmpty())
            {
                oXmlVals.loadXML(sResult);
                XmlNode oRoot;
                oRoot = oXmlVals.documentElement;

                int lProdID;
                // A ProductID of 0 adds no product filter, so serial numbers of every product
                // count.
                lProdID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "ProductID", ""));
                if (lProdID != 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "p.ProductID=" + lProdID.ToString());

                string sSNumFrom;
                sSNumFrom = XmlFunctions.gsGetXMLSubNodeText(oRoot, "SerialNumberFrom", "");
                // The serial number bounds are quoted with gsStr2Sql and compared as text, so
                // ordering follows the database collation character by character: "100" sorts
                // before "99".
                if (sSNumFrom.bIsNotNullOrEmpty())
                    sWhere = DataTools.gsClauseAnd(sWhere, "s.SerialNumber>=" + DataTools.gsStr2Sql(sSNumFrom));

                string sSNumTo;
                sSNumTo = XmlFunctions.gsGetXMLSubNodeText(oRoot, "SerialNumberTo", "");
                if (sSNumTo.bIsNotNullOrEmpty())
                    sWhere = DataTools.gsClauseAnd(sWhere, "s.SerialNumber<=" + DataTools.gsStr2Sql(sSNumTo));

                // Join chain from serial number via IdentGroup to the stock journal rows, then to
                // the stock session position whose ReferenceEntity is SalesOrders and whose
                // ReferenceInfo equals the order ID cast to text, then to the order's customer and
                // that customer's address a2. The main journal must also belong to the same
                // product as the serial number.
                sPart2 = "tdSerialNumbers s INNER JOIN tdProducts p ON s.ProductID=p.ProductID " +
                        "INNER JOIN tdStockJournalSerialNumbers sjs ON sjs.IdentGroup=s.IdentGroup " +
                        " INNER JOIN tdStockJournalWarehouse sjw ON sjw.JournalWarehouseID=sjs.JournalWarehouseID " +
                        "INNER JOIN tdStockJournalMain sjm ON sjw.JournalMainID=sjm.JournalMainID " +
                        "AND s.ProductID=sjm.ProductID " +
                        "INNER JOIN tdStockSessionPos ssp ON sjm.PosID=ssp.PosID " +
                        "AND ssp.ReferenceEntity='SalesOrders' " +
                        " INNER JOIN tdSalesOrders so ON ssp.ReferenceInfo=cast(so.OrderID as nvarchar(max)) " +
                        " INNER JOIN tdCustomers c ON c.CustomerID=so.CustomerID " +
                        "INNER JOIN tdAddresses a2 ON a2.AddressID=c.AddressID " +
                        "INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType";

                // Correlates on a.AddressID=a2.AddressID; EXISTS does not use the selected column,
                // only whether a row is found.
                sPartClause = "EXISTS (SELECT ContactID FROM " + sPart2 + " WHERE a.AddressID=a2.AddressID ";
                // With no filters set, any address that has a sales order linked to some serial
                // number qualifies.
                if (sWhere.bIsNotNullOrEmpty())
                    sPartClause += " AND " + sWhere;

                sPartClause += ")";

                // Added whenever settings are stored, even if all three fields are empty.
                sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);

            }
            sFieldList = "a.AddressID";
            sStandardFilter = "tdAddresses a";
            transRstAddress = DataMethods.grsGetDBRecordset(oClientInfo, sFieldList, sStandardFilter, sTargetClause, "", "", wfEnumDataSources.wfDataSourceData);
            return transRstAddress;
        }

        /// <summary>
        /// Writes sXML into Params of the row matching the target group ID and name and then
        /// returns true.
        /// </summary>
        public bool gbUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                                        "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }

        /// <summary>
        /// Default skeleton: ProductID 0 and open serial number bounds.
        /// </summary>
        public string gsGetConfig(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", 
                                    "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", wfEnumDataSources.wfDataSourceData);
            if (sResult.bIsNullOrEmpty())
                sResult = "<Values><ProductID>0</ProductID><SerialNumberFrom></SerialNumberFrom><SerialNumberTo></SerialNumberTo></Values>";

            return sResult;
        }

    }


    // Dynamische Zielgruppe anhand des Umsatzvolumens
    public class SalesTurnover : IDynamicTargetGroups
    {
        public string gsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            return "";
        }

        /// <summary>
        /// Applies up to two independent turnover ranges, each with its own periods and division
        /// flag, and ANDs both onto the base condition.
        /// </summary>
        public dorrador.Sys.Data.Recordset grsGetDynamicTargetGroup(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID)
        {
            Recordset transRstAddress;

            string sFieldList;
            string sStandardFilter = "";
            string sTargetClause = "";
            string sPartClause = "";
            string sResult = "";
            XmlDocument oXmlVals = new XmlDocument();

            TargetsAssignments.gGetBaseTargetClause(oClientInfo, lTargetGroupID, ref sTargetClause, ref sStandardFilter);
            sTargetClause = "a.AddressID IN (SELECT tdAddresses.AddressID FROM tdAddresses " + sStandardFilter + " WHERE " + (sTargetClause.bIsNotNullOrEmpty() ? sTargetClause : "1=2") + ")";

            // Looked up under the fixed name SalesTurnover.
            sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic",
                                                                        "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql("SalesTurnover"), "", wfEnumDataSources.wfDataSourceData);

            if (sResult.bIsNotNullOrEmpty())
            {
                oXmlVals.loadXML(sResult);
                XmlNode oRoot;
                oRoot = oXmlVals.documentElement;

                // First range from the keys PeriodFrom, PeriodTo, TurnoverFrom, TurnoverTo and
                // AllDivisions; msGetSubClause returns an empty string when both turnover bounds
                // are 0.
                sPartClause = msGetSubClause(oClientInfo,
                        DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodFrom", "")),
                        DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodTo", "")),
                        DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "TurnoverFrom", "")),
                        DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "TurnoverTo", "")),
                        DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "AllDivisions", ""))
                        );
                sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);

                // Second range from the same keys with suffix 2; an address must satisfy both
                // ranges.
                sPartClause = msGetSubClause(oClientInfo,
                        DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodFrom2", "")),
                        DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "PeriodTo2", "")),
                        DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "TurnoverFrom2", "")),
                        DataTypeFunctions.gcCCur(XmlFunctions.gsGetXMLSubNodeText(oRoot, "TurnoverTo2", "")),
                        DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLSubNodeText(oRoot, "AllDivisions2", ""))
                        );
                sTargetClause = DataTools.gsClauseAnd(sTargetClause, sPartClause);

            }

            sFieldList = "a.AddressID";
            sStandardFilter = "tdAddresses a";
            transRstAddress = DataMethods.grsGetDBRecordset(oClientInfo, sFieldList, sStandardFilter, sTargetClause, "", "",wfEnumDataSources.wfDataSourceData);
            return transRstAddress;
        }

        /// <summary>
        /// Writes sXML into Params of the row matching the target group ID and name and then
        /// returns true.
        /// </summary>
        public bool gbUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, string sXML, int lTargetGroupID, string sDynamicGroupName)
        {
            dorrador.Sys.Data.DataMethods2.gbUpdateMemo(oClientInfo, "tdMarketingTargetGroupsDynamic", "Params", sXML,
                                                        "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName));
            return true;
        }

        /// <summary>
        /// Default skeleton has no keys, so every value later reads as empty.
        /// </summary>
        public string gsGetConfig(dorrador.Sys.Data.ClientInfo oClientInfo, int lTargetGroupID, string sDynamicGroupName)
        {
            string sResult = DataMethods.gsGetDBValue(oClientInfo, "Params", "tdMarketingTargetGroupsDynamic", 
                                    "TargetGroupID=" + lTargetGroupID.ToString() + " AND DynamicGroupName=" + DataTools.gsStr2Sql(sDynamicGroupName), "", wfEnumDataSources.wfDataSourceData);
            if (sResult.bIsNullOrEmpty())
                sResult = "<Values></Values>";

            return sResult;
        }

        //================================================================================
        // Rueckgabe SQL-Subklausel

        private string msGetSubClause(dorrador.Sys.Data.ClientInfo oClientInfo, int lPeriodFrom, int lPeriodTo, decimal cTurnoverFrom,  decimal cTurnoverTo, bool bAllDivisions)
        {
            string sResult = "";
            string sPartClause = "";

            // Early exit when nothing is set; even when only periods are set, both turnover bounds
            // of 0 add no comparison, so the result is empty as well.
            if ((lPeriodFrom == 0) && (lPeriodTo == 0))
            {
                if ((cTurnoverFrom == 0) && (cTurnoverTo == 0))
                    return "";
            }

            // ISNULL(SUM(...),0) makes an address without statistic rows count as turnover 0, so
            // with TurnoverFrom 0 and TurnoverTo 1000 such addresses qualify.
            sPartClause = "SELECT ISNULL(SUM(sc.Turnover),0) " +
                                " FROM tdStatSalesCustomers sc INNER JOIN tdCustomers c ON sc.CustomerID=c.CustomerID " + 
                                " WHERE c.AddressID=a.AddressID ";

            // The subquery already has a WHERE, so further conditions are appended with a plain
            // AND; bounds of 0 or less are ignored.
            if (lPeriodFrom > 0)
                sPartClause = sPartClause + " AND sc.SalesPeriod>=" + lPeriodFrom.ToString();
            if (lPeriodTo > 0)
                sPartClause = sPartClause + " AND sc.SalesPeriod<=" + lPeriodTo.ToString();
            // Without the all-divisions flag only statistics of the current division are summed.
            if (!bAllDivisions)
                sPartClause = sPartClause + " AND sc.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            // A bound of 0 is treated as unset: TurnoverFrom 5000 with TurnoverTo 0 yields only
            // (sum)>=5000, so 0 cannot be used as an actual limit. The sum subquery is repeated in
            // each comparison.
            if (cTurnoverFrom != 0)
                sResult = DataTools.gsClauseAnd(sResult, "(" + sPartClause + ")>=" + DataTypeFunctions.Str(cTurnoverFrom));
            if (cTurnoverTo != 0)
                sResult = DataTools.gsClauseAnd(sResult, "(" + sPartClause + ")<=" + DataTypeFunctions.Str(cTurnoverTo));

            return sResult;

        }

    }


}
