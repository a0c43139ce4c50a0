/*
 * Lists serial numbers of products that went out through sales orders, by tracing each serial
 * number through the stock journal and stock session positions to the order, its customer and
 * order type. msTables and msGetClause supply the FROM and WHERE parts for both grsGetRptBody and
 * glGetRptPageCount, so page count and body see the same rows. The chkShowName parameter switches
 * one column between the order's name and the address matchcode, and goGetRptHeader and
 * grsGetRptBody both test it the same way so header and data stay aligned. No info strings, group
 * titles or footers are produced.
 */
using System;
using System.Text.RegularExpressions;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.SalesHistory
{
    public class SerialNumbers : IRptInterface
    {
        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Seriennummerkartei");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader;
            // Any non-empty chkShowName value counts as checked.
            var bShowName = XmlFunctions.gsGetXMLText(sParams, "chkShowName", "").bIsNotNullOrEmpty();  
            
            oHeader = new clsRptHeader();
            oHeader.gAddItem("70", "Datum", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gAddItem("70", "Belegart", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gAddItem("70", "BelegNr.", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gAddItem("70", "KundenNr.", wfEnumAligns.LeftAligned, "", 0);
            // This column must match the so.Name1 or a.Matchcode choice in grsGetRptBody.
            if(bShowName)
                oHeader.gAddItem("*", "Name", wfEnumAligns.LeftAligned, "", 0);
            else
                oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gAddItem("70", "ArtikelNr.", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gAddItem("150", "Seriennummer", wfEnumAligns.LeftAligned, "", 0);
            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
            
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRst;
            int lPageItems;
            string sFields, sTables, sClauses, sSort;
            var bShowName = XmlFunctions.gsGetXMLText(sParams, "chkShowName", "").bIsNotNullOrEmpty();

            lPageItems = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            sTables = msTables(oClientInfo, sParams);
            // Eight header items match the eight selected columns that are not aliased Entity….
            sFields = "so.BookingDate, sot.TypeInitials, so.OrderID AS EntitySalesOrders, so.OrderNumber,  c.CustomerID AS EntityCustomers, c.CustomerNumber, ";
            if (bShowName)
                sFields += "so.Name1, ";
            else
                sFields += "a.Matchcode, ";
            // The serial reference joins product ID and ident group with an "A", e.g. product 15
            // and group 7 give "15A7".
            sFields += " p.ProductID AS EntityProducts, p.ProductNumber, p.Matchcode, (CAST(s.ProductID AS varchar) + 'A' + cast(s.IdentGroup AS varchar)) AS EntitySerialNumberReferences, s.SerialNumber ";
            sClauses = msGetClause(oClientInfo, sParams);
            sSort = XmlFunctions.gsGetXMLText(sParams, "cboOrder", "so.BookingDate");
            // The sort text comes from the request, so only letters, digits, underscores, dots,
            // whitespace and commas may pass; anything else falls back to so.BookingDate.
            if (!Regex.IsMatch(sSort ?? "", @"^[\w\.\s,]*$"))
                sSort = "so.BookingDate";
            // The empty argument fills a paging parameter slot between the clause and the sort.
            oRst = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageItems, sFields, sTables, sClauses, "", sSort);
            return oRst;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageItems, lItemCount;
            lPageItems = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
            // The count uses the same tables and clause as grsGetRptBody so the pages it reports
            // match the body; e.g. 45 rows at 20 per page give (44 / 20) + 1 = 3.
            lItemCount = DataMethods.glGetDBCount(oClientInfo, msTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams));
            if (lItemCount > 0)
                return ((lItemCount - 1) / lPageItems) + 1;
            else
                return 0;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        private string msTables(ClientInfo oClientInfo, string sParams)
        {
            string sTables;
            // WITH (NOLOCK) makes SQL Server read without shared locks, so the report does not
            // wait on open stock transactions but may see uncommitted rows.
            sTables = "tdSerialNumbers s WITH (NOLOCK) INNER JOIN tdProducts p WITH (NOLOCK) ON s.ProductID=p.ProductID " +
                                                 "INNER JOIN tdStockJournalSerialNumbers sjs WITH (NOLOCK) ON sjs.IdentGroup=s.IdentGroup " +
                                                 "INNER JOIN tdStockJournalWarehouse sjw WITH (NOLOCK) ON sjw.JournalWarehouseID=sjs.JournalWarehouseID  " +
                                                 "INNER JOIN tdStockJournalMain sjm WITH (NOLOCK) ON sjw.JournalMainID=sjm.JournalMainID " +
                                                 "AND s.ProductID=sjm.ProductID " +
                                                 "INNER JOIN tdStockSessionPos ssp WITH (NOLOCK) ON sjm.PosID=ssp.PosID " +
                                                 "AND ssp.ReferenceEntity='SalesOrders'  " +
                                                 "INNER JOIN tdSalesOrders so WITH (NOLOCK) ON ssp.ReferenceInfo=so.OrderID " +
                                                 "INNER JOIN tdCustomers c WITH (NOLOCK) ON c.CustomerID=so.CustomerID " +
                                                 "INNER JOIN tdAddresses a WITH (NOLOCK) ON a.AddressID=c.AddressID " +
                                                 "INNER JOIN tdSalesOrderTypes sot WITH (NOLOCK) ON so.OrderType=sot.OrderType";
            return sTables;
        }
        
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClauses;
            // ReferenceInfo is compared with the numeric OrderID in the join, so only rows whose
            // reference is numeric are kept.
            sClauses = "IsNumeric(ssp.ReferenceInfo)=1";
            string sSerialNumber = XmlFunctions.gsGetXMLText(sParams, "txtSerialNumber", "");
            if (sSerialNumber.bIsNotNullOrEmpty())
            {
                // Lets the user type * as a wildcard and matches as a prefix: "AB*7" becomes
                // "AB%7%".
                sSerialNumber = StringFunctions.Replace(sSerialNumber, "*", "%", true);
                sSerialNumber = sSerialNumber + "%";
                sClauses = DataTools.gsClauseAnd(sClauses, "s.SerialNumber Like " + DataTools.gsStr2Sql(sSerialNumber));
            }

            string sClause;
            int lOrderType;
            string sFields, sCustomerGroupTree;
            bool bVisibleCustomer = false;

            string sCustomerFrom = XmlFunctions.gsGetXMLText(sParams, "txtCustomerFromExt", "");
            string sCustomerTo = XmlFunctions.gsGetXMLText(sParams, "txtCustomerToExt", "");
            // A single customer (from equals to) is resolved to its ID and checked against that
            // customer's own permission: a visible one filters by ID, otherwise "1=2" makes the
            // result empty.
            if (sCustomerFrom == sCustomerTo && sCustomerFrom.bIsNotNullOrEmpty())
            {
                int lCustomerID = DataMethods.glGetDBValue(oClientInfo, "CustomerID", "tdCustomers", "CustomerNumber=" + sCustomerFrom.gs2Sql());
                if (EntityPermissions.gbGetEntityPermission(oClientInfo, "Customers", lCustomerID))
                {
                    // This flag skips the general Customers permission clause further down,
                    // because the single customer was already checked.
                    bVisibleCustomer = true;
                    sClauses = sClauses.gsClauseAnd("c.CustomerID=" + lCustomerID.ToString());
                }
                else
                {
                    sClauses = sClauses.gsClauseAnd("1=2");
                }
            }
            else
            {
                // A true range, or only one bound given, uses the customer number conditions
                // instead.
                sClause = "txtCustomerFromExt:c.CustomerNumber>='$1';txtCustomerToExt:c.CustomerNumber<='$1'";
                sClauses = DataTools.gsClauseAnd(sClauses, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));
            }

            // Product number and booking period ranges, each side added from its own request
            // field.
            sClause = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1';cboPeriodFrom:so.BookingPeriod>='$1';cboPeriodTo:so.BookingPeriod<='$1'";
            sClauses = DataTools.gsClauseAnd(sClauses, XmlFunctions.gsBuildClauseFromXML(sClause, sParams));

            sFields = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup", "");
            if (sFields.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups only the exact group matches; with it, every group whose
                // tree path starts with the chosen group's path is included, e.g. a path "01.02"
                // also matches "01.02.05".
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "").bIsNullOrEmpty())
                    sClauses = DataTools.gsClauseAnd(sClauses, "c.CustomerGroup=" + sFields.gs2Sql());
                else
                {
                    // When the group has no tree path the filter falls back to the exact group
                    // name.
                    sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sFields.gs2Sql());
                    if (sCustomerGroupTree.bIsNotNullOrEmpty())
                        sClauses = DataTools.gsClauseAnd(sClauses, "c.CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")");
                    else
                        sClauses = DataTools.gsClauseAnd(sClauses, "c.CustomerGroup=" + sFields.gs2Sql());
                }
            }

            sFields = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (sFields.bIsNotNullOrEmpty())
            {
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups2", "").bIsNullOrEmpty())
                    sClauses = DataTools.gsClauseAnd(sClauses, "p.ProductGroup=" + sFields.gs2Sql());
                else
                {
                    // The same subgroup logic as for customer groups, driven by chkSubGroups2; the
                    // sCustomerGroupTree variable is reused here for the product tree.
                    sCustomerGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sFields.gs2Sql());
                    if (sCustomerGroupTree.bIsNotNullOrEmpty())
                        sClauses = DataTools.gsClauseAnd(sClauses, "p.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sCustomerGroupTree + "%").gs2Sql() + ")");
                    else
                        sClauses = DataTools.gsClauseAnd(sClauses, "p.ProductGroup=" + sFields.gs2Sql());
                }
            }

            // Unlike a "-1" test, any non-empty chkAllDivisions value lifts the division limit
            // here.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "").bIsNullOrEmpty())
                sClauses = DataTools.gsClauseAnd(sClauses, "so.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString());
            lOrderType = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboOrderType", "0"));
            // Type 1 selects offers with a StateOutput of 0; types 2, 3 and 4 test bits 0, 1 and 2
            // of StateOutput, e.g. with integer division a value of 6 gives 6 % 2 = 0, 3 % 2 = 1
            // and 1 % 2 = 1, so it matches types 3 and 4 only. Other values add no filter.
            switch (lOrderType)
            {
                case 1:
                    sClauses = DataTools.gsClauseAnd(sClauses, "sot.IsOffer = -1 AND sot.StateOutput = 0");
                    break;
                case 2:
                    sClauses = DataTools.gsClauseAnd(sClauses, "ABS(sot.StateOutput/1) % 2 = 1");
                    break;
                case 3:
                    sClauses = DataTools.gsClauseAnd(sClauses, "ABS(sot.StateOutput/2) % 2 = 1");
                    break;
                case 4:
                    sClauses = DataTools.gsClauseAnd(sClauses, "ABS(sot.StateOutput/4) % 2 = 1");
                    break;
            }
                
            if (!bVisibleCustomer)
            {
                sCustomerGroupTree = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
                if (sCustomerGroupTree.bIsNotNullOrEmpty())
                {
                    // Permission clauses name full tables, so "tdCustomers." is rewritten to the
                    // alias c used in msTables.
                    sCustomerGroupTree = StringFunctions.Replace(sCustomerGroupTree, "tdCustomers.", "c.", false);
                    sClauses = DataTools.gsClauseAnd(sClauses, sCustomerGroupTree);
                }
            }

            // Product permissions always apply, whatever the customer branch did.
            sCustomerGroupTree = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sCustomerGroupTree.bIsNotNullOrEmpty())
            {
                sCustomerGroupTree = StringFunctions.Replace(sCustomerGroupTree, "tdProducts.", "p.", false);
                sClauses = DataTools.gsClauseAnd(sClauses, sCustomerGroupTree);
            }
            if (sClauses.bIsNullOrEmpty())
                sClauses = " 1=1 ";

            return sClauses;

        }
    }
}
