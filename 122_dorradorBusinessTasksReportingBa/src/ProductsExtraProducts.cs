/*
 * Produces a report of product relations: for each product P, it lists the products SP linked to
 * it through tdProductProducts, together with the usage description of the link. The field
 * lRelationType is set from cboRelationType at the start of both glGetRptPageCount and
 * grsGetRptBody. It is set before msGetTables runs, because the join direction is chosen from that
 * field. Rows are grouped by P.ProductID, and gsGetRptInfoString turns the group value into a
 * product label. msGetClause supplies the same filter to both the count and the body.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class ProductsExtraProducts : IRptInterface
    {
        /// <summary>
        /// Shared between calls. It must be assigned before msGetTables is called, because it
        /// selects the join direction.
        /// </summary>
        int lRelationType;

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            lRelationType = XmlFunctions.gsGetXMLText(sParams, "cboRelationType").glCInt();
            int lItemCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(), msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lItemCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                // Ceiling division. For example, 41 rows at a page size of 20 give (41-1)/20+1 =
                // 3.
                return (lItemCount - 1) / lPageSize + 1;
            }
            else
                return 0;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam) =>
            null;

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue) =>
            null;

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            oHeader.gAddItem("100", "Artikelnr", wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("*", "Artikelkurzbezeichnung", wfEnumAligns.wfAlignLeft);
            oHeader.gAddItem("200", "Art", wfEnumAligns.wfAlignLeft);
            return oHeader;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            // Has to run before msGetTables is called below.
            lRelationType = XmlFunctions.gsGetXMLText(sParams, "cboRelationType").glCInt();
            Recordset rsResult;
            string sSelect = "";
            string sClause;
            string tables;
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);

            // A column list without the SELECT keyword, because grsGetRptBodyPage takes the
            // select, tables and clause as separate parts.
            sSelect = "P.ProductID AS RptGroupProduct, SP.ProductID AS EntityProducts, SP.ProductNumber, SP.Matchcode, PU.ProductUsageDesc";
            tables = msGetTables();
            sClause = msGetClause(oClientInfo, sParams);
            // Ordering by P.ProductID first keeps each group's rows together across pages.
            rsResult = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sSelect, tables, sClause, "", "P.ProductID, P.ProductNumber", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return rsResult;
        }

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Zusatzartikel");
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            // Any nInfoString value is handled the same way. A RptGroupValue that is not positive
            // gives an empty result.
            int lProductID = XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").glCInt();
            string sResult = "";
            if (lProductID > 0)
                sResult = "$entityProducts$ " + DataMethods.gsGetDBValue(oClientInfo, "ProductNumber + '; ' + Matchcode", "tdProducts", "ProductID=" + lProductID.ToString(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            return sResult;
        }

        public string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = "";
            string sClauseParams;

            sClauseParams = "txtProductNumberFromExt: P.ProductNumber >= '$1'; txtProductNumberToExt: P.ProductNumber <= '$1'; ";

            int lType = XmlFunctions.gsGetXMLText(sParams, "cboType").glCInt();
            // A cboType of 0 means no relation type filter.
            if (lType != 0)
                sClause = sClause.gsClauseAnd("PP.RelationType=" + lType.ToString());

            int lActive = XmlFunctions.gsGetXMLText(sParams, "cboActive").glCInt();
            // Values below 1 filter on that exact InActive value. For example, 0 adds
            // P.InActive=0, while 1 or higher adds no filter.
            if (lActive < 1)
                sClause = sClause.gsClauseAnd("P.InActive=" + lActive.ToString());

            // Produktgruppen-Filterung
            string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            if (sProductGroup.bIsNotNullOrEmpty())
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("P.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // Subgroup matching uses the group's ProductGroupTree as a LIKE prefix. If no
                    // tree value is found, it falls back to an exact match on P.ProductGroup.
                    string sGroupLevel = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroupLevel.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("P.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupLevel + "%").gs2Sql() + ")");
                    else
                        sClause = sClause.gsClauseAnd("P.ProductGroup=" + sProductGroup.gs2Sql());
                }
            // Product number range conditions are ANDed on last.
            sClause = sClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(sClauseParams, sParams));
            return sClause;
        }

        public string msGetTables()
        {
            string tables ="";
            switch (lRelationType)
            {
                // Case 1 treats P as the main product and SP as its sub-product.
                case 1:
                    tables = " tdProducts P " +
                        " INNER JOIN tdProductProducts PP ON P.ProductID=PP.MainProductID " +
                        " INNER JOIN tdProducts SP ON SP.ProductID=PP.SubProductID ";
                    break;
                // Case 2 reverses the link, so SP is the main product that P belongs to.
                case 2:
                    tables = " tdProducts P " +
                        " INNER JOIN tdProductProducts PP ON P.ProductID=PP.SubProductID " +
                        " INNER JOIN tdProducts SP ON SP.ProductID=PP.MainProductID ";
                    break;
            }
            // Joins the usage row whose ID equals the link's RelationType, which supplies
            // PU.ProductUsageDesc.
            tables += " INNER JOIN tdProductUsages PU ON PU.ProductUsageID=PP.RelationType ";
            return tables;
        }
    }

}
