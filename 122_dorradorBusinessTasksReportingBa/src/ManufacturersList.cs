/*
 * Produces a report listing manufacturers or, when the chkProducts parameter is set, manufacturers
 * joined to their products. Every member reads its options from the XML string sParams. The
 * header, the body query and the page count each branch on chkProducts in the same way, so the
 * columns, the rows and the page total describe the same result set. msGetClause builds the shared
 * WHERE clause, and both the body and the page count use it, so the counted rows are the rows that
 * get paged. No footers are produced.
 */
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class ManufacturersList : IRptInterface
    {
        #region IRptInterface of wfInterface


        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Herstellerliste");
        }

        /// <summary>
        /// Only the group title request yields text; every other nInfoString value returns an empty
        /// string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            string sResult = "";
            // RptGroupValue carries the manufacturer ID of the current group, and that ID is used
            // to look up the manufacturer name.
            if (nInfoString == wfEnumRptInfoStrings.wfRptInfoGroupTitle)
                sResult = DataMethods.gsGetDBValue(oClientInfo, "ManufacturerName", "tdManufacturers", "ManufacturerID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // When no name is found the result stays empty and no $entityManufacturers$ token is
            // appended.
            if (sResult.bIsNotNullOrEmpty())
                return sResult + "$entityManufacturers$";
            return "";
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oHeader = new clsRptHeader();
            // The four product columns follow the order of ProductNumber, Matchcode, Name1 and
            // Name2 in the body query.
            if (XmlFunctions.gsGetXMLText(sParams, "chkProducts").bIsNotNullOrEmpty())
            {
                oHeader.gAddItem("50", "Artikelnummer", wfEnumAligns.wfAlignLeft);
                oHeader.gAddItem("*", "Kurzbezeichnung", wfEnumAligns.wfAlignLeft);
                oHeader.gAddItem("200", "Bezeichnung", wfEnumAligns.wfAlignLeft);
                oHeader.gAddItem("150", "Zusatz", wfEnumAligns.wfAlignLeft);
            }
            else
                oHeader.gAddItem("*", "Herstellername", wfEnumAligns.wfAlignLeft);

            // Translation runs after all items are added, so it covers every column label.
            oHeader.gbTranslateDescriptions(oClientInfo);
            return oHeader;
        }

        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset rsResult;
            string sSelect;
            string sClause;
            int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
            // The LEFT OUTER JOIN keeps manufacturers that have no products, which yields rows
            // with empty product columns. In this mode RptGroupMan groups rows by manufacturer.
            if (XmlFunctions.gsGetXMLText(sParams, "chkProducts").bIsNotNullOrEmpty())
                sSelect = "SELECT Man.ManufacturerID AS RptGroupMan,ProductID AS EntityProducts,ProductNumber,Matchcode,Name1,Name2 FROM tdManufacturers Man LEFT OUTER JOIN tdProducts Prod " +
                                                                 " ON Man.ManufacturerID=Prod.ManufacturerID";
            else
            sSelect = "SELECT ManufacturerID AS EntityManufacturers,ManufacturerName " +
                                                                 " FROM tdManufacturers ";

            sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sSelect += " WHERE " + sClause;
            sSelect += " ORDER BY ManufacturerName";
            rsResult = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSelect);
            return rsResult;
        }
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Computes the ceiling of rows divided by page size. For example, 45 rows at a page size
        /// of 20 give (45-1)/20+1 = 3. sInfoText is left unchanged.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            int lItemCount;
            int lPageCount;
            string sTables;
            if (XmlFunctions.gsGetXMLText(sParams, "chkProducts").bIsNotNullOrEmpty())
                sTables = "tdManufacturers Man LEFT OUTER JOIN tdProducts Prod ON Man.ManufacturerID=Prod.ManufacturerID";
            else
                sTables = "tdManufacturers";
            // Uses the same joins and clause as grsGetRptBody, so the count matches the paged
            // rows.
            lItemCount = DataMethods.glGetDBCount(oClientInfo, sTables, msGetClause(oClientInfo, sParams), "*", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (lItemCount > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, Sys.Main.PublicEnums.wfEnumPageSize.wfPageSizeReporting);
                lPageCount = (lItemCount - 1) / lPageSize + 1;
                return lPageCount;
            }
            else
                return 0;
        }

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");
            string sClauseParams;
            // Herstellernummer-Filterung
            if (XmlFunctions.gsGetXMLText(sParams, "chkProducts").bIsNotNullOrEmpty())
            {
                // Entries take the form field:condition and are separated by semicolons.
                sClauseParams = "txtManufacturerFrom:man.ManufacturerID>='$1';txtManufacturerTo:man.ManufacturerID<='$1'";
                sClauseParams += ";txtProductFromExt:ProductNumber>='$1';txtProductToExt:ProductNumber<='$1'";
            }
            else
                sClauseParams = "txtManufacturerFrom:ManufacturerID>='$1';txtManufacturerTo:ManufacturerID<='$1'";
            // Range conditions are ANDed onto any FilterClause that is passed in.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sClauseParams, sParams));

            // Produktgruppen-Filterung
            string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            // The product group filter applies only in product mode, since ProductGroup is a
            // product column.
            if (sProductGroup.bIsNotNullOrEmpty() && XmlFunctions.gsGetXMLText(sParams, "chkProducts").bIsNotNullOrEmpty())
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = sClause.gsClauseAnd("ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // With subgroups requested, the group's ProductGroupTree value is used as a
                    // LIKE prefix. For example, a tree of 01.02 matches groups whose tree is 01.02
                    // or 01.02.05. If no tree value is found, the filter falls back to an exact
                    // group match.
                    string sGroupLevel = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql(), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroupLevel.bIsNotNullOrEmpty())
                        sClause = sClause.gsClauseAnd("ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroupLevel + "%").gs2Sql() + ")");
                    else
                        sClause = sClause.gsClauseAnd("ProductGroup=" + sProductGroup.gs2Sql());
                }
            return sClause;
        }
        #endregion
    }
}
