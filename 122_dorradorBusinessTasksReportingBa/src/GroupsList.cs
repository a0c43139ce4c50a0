/*
 * Lists product, customer, supplier or address groups, chosen by the cboMode parameter, as a paged
 * report. Modes "1" to "4" pick the table in each of the caption, header, body and page count, and
 * msGetClause builds the matching group filter for the same mode. The body and the page count both
 * call msGetClause, so they see the same rows, and the page count queries only the base group
 * table. In customer mode the body also joins price and discount lists and the header gains two
 * columns for them. Sorting is limited to known column names through msGetOrderColumn.
 */
using System;
using dorrador.Sys;
using dorrador.Sys.Data;
using System.Collections.Generic;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.Sys.Data.Extensions;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class GroupsList : IRptInterface
    {
        /// <summary>
        /// Mode "1" lists product groups, "2" customer groups, "3" supplier groups and "4" address
        /// groups. Any other value leaves the caption empty before translation.
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            var sCaption = "";
            switch (XmlFunctions.gsGetXMLText(sParams, "cboMode"))
            {
                case "1":
            // Artikelgruppenliste
                    {
                        sCaption = "Artikelgruppenliste";
                        break;
                    }

                case "2":
            // Kundengruppenliste
                    {
                        sCaption = "Kundengruppenliste";
                        break;
                    }

                case "3":
            // Lieferantengruppenliste
                    {
                        sCaption = "Lieferantengruppenliste";
                        break;
                    }

                case "4":
            // Adressengruppenliste
                    {
                        sCaption = "Adressengruppenliste";
                        break;
                    }
            }

            return Dictionary.gsTranslate(oClientInfo, sCaption);
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        clsRptHeader? IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            var oHeader = new clsRptHeader();

            oHeader.gAddItem("50", "Gruppenkürzel", PublicEnums.wfEnumAligns.LEFT);
            oHeader.gAddItem("*", "Beschreibung", PublicEnums.wfEnumAligns.LEFT);
            // Only customer mode selects PriceListDesc and DiscountListDesc, so these two extra
            // header items line up with the last two fields of that statement.
            if (XmlFunctions.gsGetXMLText(sParams, "cboMode") == "2")
            {
                oHeader.gAddItem("50", "Preisliste", PublicEnums.wfEnumAligns.LEFT);
                oHeader.gAddItem("50", "Rabattliste", PublicEnums.wfEnumAligns.LEFT);
            }

            // The header descriptions are passed to the dictionary for translation, as the caption
            // is in gsGetRptCaption.
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        Recordset? IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            var rs = default(Recordset);
            var sStmt = "";
            var sClause = "";
            var sOrder = "";
            var lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // cboOrder may hold the generic names GroupName or GroupDesc, or a column name. Each
            // mode maps it to a column of its own table, so the ORDER BY never receives arbitrary
            // text.
            sOrder = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            switch (XmlFunctions.gsGetXMLText(sParams, "cboMode"))
            {
                case "1":
            // Produktgruppe
                    {
                        sStmt = "SELECT ProductGroupName, ProductGroupDesc FROM tdProductGroups";
                        // The null guard keeps the switch from failing when the parameter is
                        // missing; such a value then goes through the default branch.
                        switch (sOrder ?? "")
                        {
                            case "GroupName":
                                {
                                    sOrder = "ProductGroupName";
                                    break;
                                }
                            case "GroupDesc":
                                {
                                    sOrder = "ProductGroupDesc";
                                    break;
                                }

                            default:
                                {
                                    // An unrecognised value is matched case-insensitively against
                                    // the table's columns, so "productgroupdesc" becomes
                                    // "ProductGroupDesc", while a value such as "Price" falls back
                                    // to ProductGroupName.
                                    sOrder = msGetOrderColumn(sOrder, "ProductGroupName", "ProductGroupName", "ProductGroupDesc");
                                    break;
                                }
                        }

                        break;
                    }

                case "2":
            // Kundengruppe
                    {
                        // The left joins keep customer groups that have no price list or discount
                        // list, showing NULL for those descriptions. The count query uses
                        // tdCustomerGroups alone, and a left join never removes a group row.
                        sStmt = "SELECT CustomerGroupName, CustomerGroupDesc, PriceListDesc, DiscountListDesc FROM tdCustomerGroups " + "LEFT JOIN tdPriceLists ON (tdCustomerGroups.PriceListID=tdPriceLists.PriceListID) LEFT JOIN tdDiscountLists " + "ON (tdCustomerGroups.DiscountListID=tdDiscountLists.DiscountListID)";
                        switch (sOrder ?? "")
                        {
                            case "GroupName":
                                {
                                    sOrder = "CustomerGroupName";
                                    break;
                                }
                            case "GroupDesc":
                                {
                                    sOrder = "CustomerGroupDesc";
                                    break;
                                }

                            default:
                                {
                                    // The default here is empty, so the next line can tell an
                                    // unmatched value apart from a real column.
                                    var sOrderColumn = msGetOrderColumn(sOrder, "", "CustomerGroupName", "CustomerGroupDesc", "PriceListDesc", "DiscountListDesc");
                                    // Any chosen column other than CustomerGroupName gets
                                    // CustomerGroupName as a tie breaker: "PriceListDesc" becomes
                                    // "PriceListDesc, CustomerGroupName". An unmatched value or
                                    // CustomerGroupName itself gives just "CustomerGroupName".
                                    sOrder = sOrderColumn.Length > 0 && sOrderColumn != "CustomerGroupName" ? sOrderColumn + ", CustomerGroupName" : "CustomerGroupName";
                                    break;
                                }
                        }

                        break;
                    }

                case "3":
            // Lieferantengruppe
                    {
                        sStmt = "SELECT SupplierGroupName, SupplierGroupDesc FROM tdSupplierGroups";
                        switch (sOrder ?? "")
                        {
                            case "GroupName":
                                {
                                    sOrder = "SupplierGroupName";
                                    break;
                                }
                            case "GroupDesc":
                                {
                                    sOrder = "SupplierGroupDesc";
                                    break;
                                }

                            default:
                                {
                                    sOrder = msGetOrderColumn(sOrder, "SupplierGroupName", "SupplierGroupName", "SupplierGroupDesc");
                                    break;
                                }
                        }

                        break;
                    }

                case "4":
            // Adressgruppe
                    {
                        sStmt = "SELECT AddressGroupName, AddressGroupDesc FROM tdAddressGroups";
                        switch (sOrder ?? "")
                        {
                            case "GroupName":
                                {
                                    sOrder = "AddressGroupName";
                                    break;
                                }
                            case "GroupDesc":
                                {
                                    sOrder = "AddressGroupDesc";
                                    break;
                                }

                            default:
                                {
                                    sOrder = msGetOrderColumn(sOrder, "AddressGroupName", "AddressGroupName", "AddressGroupDesc");
                                    break;
                                }
                        }

                        break;
                    }
            }

            // The clause uses unqualified column names of the group table, which stay unambiguous
            // in the customer join because the price and discount tables are referenced only by
            // their own description and ID columns.
            sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sStmt = sStmt + " WHERE " + sClause;

            sStmt = sStmt + " ORDER BY " + sOrder;
            // The full statement, including its order, is handed to the paging call, so the pages
            // follow the sort chosen above.
            rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, Convert.ToInt32(lPageSize), sStmt);

            return rs;
        }

        clsRptFooter? IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        clsRptFooter? IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object? vntGroupValue)
        {
            return null;
        }

        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            var lRecordCount = 0;

            // The same mode values pick the table to count. For any other mode lRecordCount stays
            // 0 and the method returns 0 pages.
            switch (XmlFunctions.gsGetXMLText(sParams, "cboMode"))
            {
                case "1":
            // Artikelgruppe
                    {
                        lRecordCount = DataMethods.glGetDBCount(oClientInfo, "tdProductGroups", msGetClause(oClientInfo, sParams));
                        break;
                    }

                case "2":
            // Kundengruppe
                    {
                        lRecordCount = DataMethods.glGetDBCount(oClientInfo, "tdCustomerGroups", msGetClause(oClientInfo, sParams));
                        break;
                    }

                case "3":
            // Lieferantengruppe
                    {
                        lRecordCount = DataMethods.glGetDBCount(oClientInfo, "tdSupplierGroups", msGetClause(oClientInfo, sParams));
                        break;
                    }

                case "4":
            // Adressgruppe
                    {
                        lRecordCount = DataMethods.glGetDBCount(oClientInfo, "tdAddressGroups", msGetClause(oClientInfo, sParams));
                        break;
                    }
            }

            if (lRecordCount > 0)
            {
                var lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division: 21 groups with a page size of 10 give (20 / 10) + 1 = 3 pages,
                // and exactly 20 give (19 / 10) + 1 = 2.
                return ((lRecordCount - 1) / lPageSize) + 1;
            }

            return 0;
        }

        /// <summary>
        /// Returns the spelling from aColumns of the first column equal to sOrder, ignoring case.
        /// If nothing matches, including when sOrder is null or empty, it returns sDefault. Because
        /// only listed names or the default come back, the result can be placed into ORDER BY as it
        /// is.
        /// </summary>
        private static string msGetOrderColumn(string sOrder, string sDefault, params string[] aColumns)
        {
            foreach (var sColumn in aColumns)
            {
                if (string.Equals(sOrder, sColumn, StringComparison.OrdinalIgnoreCase))
                    return sColumn;
            }

            return sDefault;
        }

        /// <summary>
        /// Each mode reads its own combo box and subgroup checkbox names, so a parameter meant for
        /// one mode has no effect in another. When no group is selected the result is empty and the
        /// report shows every group of that kind.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            var sClause = "";
            var sGroup = "";
            switch (XmlFunctions.gsGetXMLText(sParams, "cboMode"))
            {
                case "1":
                    {
                        sGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
                        if (sGroup.bIsNotNullOrEmpty())
                        {
                            // An empty checkbox value selects only the chosen product group.
                            // Otherwise its tree value is used as a prefix, so all groups whose
                            // tree starts with it, the chosen group included, are listed.
                            if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups").bIsNullOrEmpty())
                                sClause = DataTools.gsClauseAnd(sClause, "ProductGroupName=" + sGroup.gs2Sql());
                            else
                            {
                                var sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroup.gs2Sql());
                                // If the chosen group has no tree value, the pattern would reduce
                                // to "%" and match every group, so the exact-name condition is
                                // used instead. The other three modes repeat this fallback for
                                // their own tables.
                                if (sProductGroupTree.bIsNotNullOrEmpty())
                                    sClause = DataTools.gsClauseAnd(sClause, "ProductGroupName IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sProductGroupTree + "%").gs2Sql() + ")");
                                else
                                    sClause = DataTools.gsClauseAnd(sClause, "ProductGroupName=" + sGroup.gs2Sql());
                            }
                        }

                        break;
                    }

                case "2":
                    {
                        sGroup = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
                        if (sGroup.bIsNotNullOrEmpty())
                        {
                            if (XmlFunctions.gsGetXMLText(sParams, "chkSubCustomerGroups").bIsNullOrEmpty())
                                sClause = DataTools.gsClauseAnd(sClause, "CustomerGroupName=" + sGroup.gs2Sql());
                            else
                            {
                                var sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sGroup.gs2Sql());
                                // A tree value "A1" produces CustomerGroupTree LIKE 'A1%', which
                                // matches groups with trees "A1" and "A1B2" but not "A2".
                                if (sCustomerGroupTree.bIsNotNullOrEmpty())
                                    sClause = DataTools.gsClauseAnd(sClause, "CustomerGroupName IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")");
                                else
                                    sClause = DataTools.gsClauseAnd(sClause, "CustomerGroupName=" + sGroup.gs2Sql());
                            }
                        }

                        break;
                    }

                case "3":
                    {
                        sGroup = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");
                        if (sGroup.bIsNotNullOrEmpty())
                        {
                            if (XmlFunctions.gsGetXMLText(sParams, "chkSubSupplierGroups").bIsNullOrEmpty())
                                sClause = DataTools.gsClauseAnd(sClause, "SupplierGroupName=" + sGroup.gs2Sql());
                            else
                            {
                                // The tree value is looked up by the chosen supplier group's name.
                                // A name that does not exist yields no tree value and so falls
                                // back to the exact-name condition, which then matches no rows.
                                var sSupplierGroupTree = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + sGroup.gs2Sql());
                                if (sSupplierGroupTree.bIsNotNullOrEmpty())
                                    sClause = DataTools.gsClauseAnd(sClause, "SupplierGroupName IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (sSupplierGroupTree + "%").gs2Sql() + ")");
                                else
                                    sClause = DataTools.gsClauseAnd(sClause, "SupplierGroupName=" + sGroup.gs2Sql());
                            }
                        }

                        break;
                    }

                case "4":
                    {
                        sGroup = XmlFunctions.gsGetXMLText(sParams, "cboAddressGroup");
                        if (sGroup.bIsNotNullOrEmpty())
                        {
                            if (XmlFunctions.gsGetXMLText(sParams, "chkSubAddressGroups").bIsNullOrEmpty())
                                sClause = DataTools.gsClauseAnd(sClause, "AddressGroupName=" + sGroup.gs2Sql());
                            else
                            {
                                // Address groups follow the same prefix rule as the other modes,
                                // using AddressGroupTree from tdAddressGroups.
                                var sAddressGroupTree = DataMethods.gsGetDBValue(oClientInfo, "AddressGroupTree", "tdAddressGroups", "AddressGroupName=" + sGroup.gs2Sql());
                                if (sAddressGroupTree.bIsNotNullOrEmpty())
                                    sClause = DataTools.gsClauseAnd(sClause, "AddressGroupName IN (SELECT AddressGroupName FROM tdAddressGroups WHERE AddressGroupTree LIKE " + (sAddressGroupTree + "%").gs2Sql() + ")");
                                else
                                    sClause = DataTools.gsClauseAnd(sClause, "AddressGroupName=" + sGroup.gs2Sql());
                            }
                        }

                        break;
                    }
            }

            // Returns an empty string for an unknown mode or when no group was chosen.
            return sClause;
        }
    }
}
