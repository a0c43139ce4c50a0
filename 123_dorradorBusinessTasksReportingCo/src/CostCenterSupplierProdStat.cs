/*
 * Builds a paged report of one supplier's purchase-order turnover, grouped by cost center and
 * listed per product. The private helpers msGetTables and msGetClause supply the same joins and
 * filter to the body query, the page count and each group footer. A position's cost center is
 * taken from the position itself and, if that is missing, from its order header. Turnover is
 * InternalTurnover multiplied by the negated sign of the order type's Fincancials value. All
 * report parameters arrive as one XML string whose fields are read by name.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Reporting.CostAccounting
{
    public class CostCenterSupplierProdStat : wfIRptInterface.IRptInterface
    {
        #region "Properties"

        #endregion
        
        #region "Implement IRptInterface"
        public  string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sReturn;
            // The caption is the translated title, a line break, and the supplier's description
            // looked up from the txtSupplierID parameter.
            int lSupplierID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtSupplierID", ""));

            sReturn = Dictionary.gsTranslate(oClientInfo, "Lieferantenartikelumsätze nach Kostenstelle") 
                    + "<br>" + Entities.gsGetEntityDesc(oClientInfo, "Suppliers", lSupplierID, Sys.Main.PublicEnums.wfEnumEntitySpecialViews.lDescription);

            return sReturn;
        }

        public  string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfIRptInterface.PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            // For a group title, RptGroupValue carries the cost center ID produced by the
            // rptGroupValue column of the body query, and it is turned into that cost center's
            // description.
            if (nInfoString == wfIRptInterface.PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                string sCostCenter;
                sCostCenter = Entities.gsGetEntityDesc(oClientInfo, "CostCenter", XmlFunctions.gsGetXMLText(sParams, "RptGroupValue", ""), Sys.Main.PublicEnums.wfEnumEntitySpecialViews.lDescription);
                return sCostCenter;
            }
            else
            {
                int lSupplierID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtSupplierID", ""));
                // Any other info string shows a prompt while no supplier is chosen, matching the
                // empty result that msGetClause forces in that case.
                if (lSupplierID == 0)
                    return Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie einen Lieferanten aus");
                return "";
            }
        }

        public  wfIRptInterface.clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            wfIRptInterface.clsRptHeader oReturn;
            string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, -1);;

            oReturn = new wfIRptInterface.clsRptHeader();
            // The three columns line up with the product number, matchcode and turnover fields of
            // the body query; "*" lets the short-name column take the remaining width.
            oReturn.gAddItem("70", "Artikel", wfIRptInterface.PublicEnums.wfEnumAligns.lLeft);
            oReturn.gAddItem("*", "Kurzbez", wfIRptInterface.PublicEnums.wfEnumAligns.lLeft);
            oReturn.gAddItem("100", "Umsatz(" + sCurrUnit + ")", wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
            // Column descriptions are added untranslated and then translated together in this
            // call.
            oReturn.gbTranslateDescriptions(oClientInfo);

            return oReturn;
        }

        public  Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsReturn;
            int lPageSize;
            string sFields, sTables, sClause, sGroup, sOrder;

            // The first field is aliased rptGroupValue so the report groups rows by cost center.
            // Sign example: InternalTurnover 100 with Fincancials 1 gives -100, and with
            // Fincancials -1 gives +100. Order types with Fincancials 0 are filtered out in
            // msGetClause.
            sFields = "ISNULL(cc1.CostCenterID,cc2.CostCenterID) as rptGroupValue " + " ,p.ProductID AS EntityProducts" + ", " + "p.ProductNumber, p.Matchcode" + " " + ", SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)";
            sTables = msGetTables(oClientInfo, sParams);
            sOrder = "ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), p.ProductNumber" ;
            sClause = msGetClause(oClientInfo, sParams);
            // Every non-aggregated field and the cost center number used in the sort appear here,
            // so the grouping yields one row per cost center and product.
            sGroup = "ISNULL(cc1.CostCenterID,cc2.CostCenterID),ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber),p.ProductID,p.ProductNumber,p.Matchcode";
            
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            rsReturn = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, sGroup, sOrder);

            return rsReturn;
        }

        public  wfIRptInterface.clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// Runs the same grouped query as grsGetRptBody, selecting only ProductID, and counts its
        /// rows, each of which is one cost center and product pair.
        /// </summary>
        public  int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lPageSize;
            int lReturn;
            string sFields, sTables, sClause, sGroup, sOrder;

            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            sFields = "p.ProductID";
            sTables = msGetTables(oClientInfo, sParams);
            sOrder = "ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber), p.ProductNumber";
            sClause = msGetClause(oClientInfo, sParams);
            sGroup = "ISNULL(cc1.CostCenterID,cc2.CostCenterID),ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber),p.ProductID,p.ProductNumber,p.Matchcode";
            lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            Recordset rsDaten = DataMethods.grsGetDBRecordset(oClientInfo, sFields, sTables, sClause, sGroup, sOrder);
            lReturn = rsDaten.RecordCount;
            // Ceiling division by integer arithmetic, for example 45 rows and page size 20 give 44
            // / 20 + 1 = 3 pages; no rows give 0 pages.
            if (lReturn > 0)
                return ((lReturn - 1) / lPageSize + 1);
            else
                return 0;
        }

        /// <summary>
        /// vntGroupValue is the cost center ID of the group just finished.
        /// </summary>
        public wfIRptInterface.clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            wfIRptInterface.clsRptFooter goReturn = new wfIRptInterface.clsRptFooter();
            int lCostCenter = DataTypeFunctions.glCInt(vntGroupValue);
            string sTables;
            decimal cReturn;

            string sClause = msGetClause(oClientInfo, sParams);
            // The total is computed over the whole group in the database, not over the rows on the
            // current page, so groups that span pages still show their full sum.
            sClause = sClause.gsClauseAnd("ISNULL(cc1.CostCenterID,cc2.CostCenterID)=" + lCostCenter);
            sTables = msGetTables(oClientInfo, sParams);

            // Uses the same turnover expression as the body query and passes 0 as the default
            // value.
            cReturn = DataMethods.gcGetDBValue(oClientInfo, "SUM(pop.InternalTurnover * SIGN(pot.Fincancials) * -1)", sTables, sClause, 0);
            // The three footer cells align with the three header columns: blank, the translated
            // "Summe" label, then the formatted amount.
            goReturn.gAddItem("", wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
            goReturn.gAddItem(Dictionary.gsTranslate(oClientInfo, "Summe"), wfIRptInterface.PublicEnums.wfEnumAligns.lRight);
            goReturn.gAddItem(Currencies.gsCurrFormat(oClientInfo, cReturn, Currencies.gsCurrUnitInternal(oClientInfo, -1), -1), wfIRptInterface.PublicEnums.wfEnumAligns.lRight);

            return goReturn;
        }
        #endregion
        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            // cc1 is the position's cost center and cc2 the order header's; both are LEFT JOINs so
            // that the ISNULL expressions elsewhere can fall back from cc1 to cc2. The INNER JOINs
            // drop positions that lack a matching order type, supplier or product.
            string sReturn = "tdPurchaseOrders po " 
                + " INNER JOIN tdPurchaseOrderPos pop ON pop.OrderID=po.OrderID "
                + " INNER JOIN tdPurchaseOrderTypes pot ON po.OrderType = pot.OrderType"
                + " INNER JOIN tdSuppliers s ON po.SupplierID=s.SupplierID "
                + " LEFT JOIN tdCostCenter cc1 ON pop.CostCenter=cc1.CostCenterID "
                + " LEFT JOIN tdCostCenter cc2 ON po.CostCenter=cc2.CostCenterID "
                + " INNER JOIN tdProducts p ON pop.ProductID=p.ProductID ";
            return sReturn;
        }
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "", sClausePart, sGroup;
            int lSupplierID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtSupplierID", ""));
            // Without a supplier the clause "1=2" matches no row, so the body is empty, the page
            // count is 0 and footers sum nothing.
            if (lSupplierID == 0)
                return "1=2";

            sClause = "pot.Fincancials<>0";
            // Drops positions where neither the position nor its order header has a cost center.
            sClause = sClause.gsClauseAnd("ISNULL(ISNULL(cc1.CostCenterID,cc2.CostCenterID),0)<>0");
            sClause = sClause.gsClauseAnd("po.SupplierID=" + lSupplierID);

            // Each "field:condition" pair ties a parameter to a condition in which $1 stands for
            // that parameter's value; text bounds are quoted here, while the booking period bounds
            // further down are not.
            sClausePart = "txtCostCenterFromExt:ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)>='$1';txtCostCenterToExt:ISNULL(cc1.CostCenterNumber,cc2.CostCenterNumber)<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClausePart, sParams));

            sClausePart = "txtProductFromExt:p.ProductNumber>='$1';txtProductToExt:p.ProductNumber<='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClausePart, sParams));

            sGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup", "");
            if (!string.IsNullOrEmpty(sGroup))
            {
                // Without chkSubGroups only the exact product group matches.
                if (string.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkSubGroups", "")))
                    sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sGroup.gs2Sql());
                else
                {
                    string sTree;
                    // With subgroups, the group's ProductGroupTree path is looked up and every
                    // group whose path starts with it is included; if no path is found the exact
                    // group is used instead.
                    sTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sGroup.gs2Sql(), "");
                    if (!string.IsNullOrEmpty(sTree))
                        sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup IN" + " (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "p.ProductGroup=" + sGroup.gs2Sql());
                }
            }

            sClausePart = "cboPeriodFrom:po.BookingPeriod>=$1;cboPeriodTo:po.BookingPeriod<=$1";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClausePart, sParams));

            // Unless chkAllDivisions is set, only orders from the client's current division are
            // counted.
            if (string.IsNullOrEmpty(XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions", "")))
                sClause = DataTools.gsClauseAnd(sClause, "po.DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
            string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products", "");
            if (!string.IsNullOrEmpty(sPermissionClause))
            {
                // The permission clause refers to tdProducts, but the table is joined under the
                // alias p, so the prefix is rewritten before it is added.
                sPermissionClause = StringFunctions.Replace(sPermissionClause, "tdProducts.", "p.", false);
                sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);
            }

            return sClause;
        }
    }   //class
}   //namespace
