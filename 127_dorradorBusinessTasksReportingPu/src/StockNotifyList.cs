/*
 * Produces a paged list of active stock products with their notification threshold, current stock,
 * maximum stock and, optionally, stock in one warehouse. glGetRptPageCount reads
 * txtShowWarehouseID into mlShowWarehouseID, and the header and body later use that field to add
 * the warehouse column, so it must run first on the same instance. msGetTables joins stock info
 * and notification settings for one division, and msGetClause applies the filters shared by count
 * and body. The body returns raw numbers in hidden columns, and its loop formats them with each
 * product's decimal places.
 */
using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using dorrador.BusinessTasks.Stock.StockMain;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using static dorrador.Sys.Data.PublicEnums;
using static dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.PurchaseDispo
{
    public class StockNotifyList : IRptInterface
    {
        #region StockNotifyList Members

        /// <summary>
        /// Warehouse whose stock gets an extra column. A value of 0 or less leaves the column out.
        /// Only glGetRptPageCount sets it.
        /// </summary>
        int mlShowWarehouseID;

        public string gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sRetVal;
            sRetVal = Dictionary.gsTranslate(oClientInfo, "Meldebestandsliste");

            return sRetVal;
        }

        public string gsGetRptInfoString(ClientInfo oClientInfo, string sParams, wfEnumRptInfoStrings nInfoString)
        {
            return "";
        }

        public clsRptHeader goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            clsRptHeader oRetVal = new clsRptHeader();

            oRetVal.gAddItem("50", "Artikelnr.");
            oRetVal.gAddItem("*", "Kurzbez.");

            oRetVal.gAddItem("150", "Bezeichnung", wfEnumAligns.wfAlignNone, "", (int)wfEnumStyles.wfStyleOptional);
            oRetVal.gAddItem("150", "Bezeichnung (Zusatz)", wfEnumAligns.wfAlignNone, "", (int)wfEnumStyles.wfStyleOptional);
            oRetVal.gAddItem("150", "Variante", wfEnumAligns.wfAlignNone, "");

            oRetVal.gAddItem("60", "Meldebestand", wfEnumAligns.wfAlignRight);

            // Uses the same condition as the WarehouseStock field in the body, so the header and
            // data columns line up.
            if (mlShowWarehouseID > 0)
            {
                oRetVal.gAddItem("100", "Lagerbestand", wfEnumAligns.wfAlignRight);
            }

            oRetVal.gAddItem("100", "Gesamtbestand", wfEnumAligns.wfAlignRight);
            oRetVal.gAddItem("100", "Maximalbestand", wfEnumAligns.wfAlignRight, "", (int)wfEnumStyles.wfStyleOptional);

            oRetVal.gAddItem("40", "ME");
            oRetVal.gAddItem("90", "Hst.-ArtikelNr.", wfEnumAligns.wfAlignNone, "", (int)wfEnumStyles.wfStyleOptional);

            oRetVal.gbTranslateDescriptions(oClientInfo, "");

            return oRetVal;
        }

        public Recordset grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            Recordset oRetVal;
            string sFields, sClause, sTables, sOrder = string.Empty;
            int lPageSize;

            lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);

            // The threshold is the first positive value in this order: division and variant
            // setting, variant, division setting, product. Example: pnv 0, pv 10 and pn 5 give 10,
            // and if all three are 0 or missing the product value is used. Current stock comes
            // from the variant stock row when the row has a variant, and from the product stock
            // row otherwise.
            sFields = "p.ProductID as EntityProducts, p.ProductNumber,p.Matchcode,p.Name1,p.Name2 , pv.VariantDesc, pv.VariantID as hiddenVariantID, \'\' AS Notify, " +
              "CASE WHEN pnv.StockNotification>0 THEN pnv.StockNotification " +
              " WHEN pv.StockNotification > 0 THEN pv.StockNotification" +
              " WHEN pn.StockNotification > 0 THEN pn.StockNotification" +
              " ELSE p.StockNotification END AS hiddenNotify" + (mlShowWarehouseID > 0 ? ",\'\' as WarehouseStock" : "") + "," +
              "\'\' AS CurrentStock, CASE WHEN pv.VariantID IS NULL THEN psi.Stock ELSE psiv.Stock END  AS hiddenCurrentStock, '' as MaxStock, " +
              "case when pnv.StockNotificationMax > 0 then pnv.StockNotificationMax when pv.StockNotificationMax > 0 then pv.StockNotificationMax  when pn.StockNotificationMax > 0 then pn.StockNotificationMax else p.StockNotificationMax end as hiddenMaxStock " +
              ",p.BaseUnit, p.ManufacturerNumber "
              + ", p.BaseDecimals AS hiddenBaseDecimals"
              ;
            sTables = msGetTables(oClientInfo, sParams);



            sClause = msGetClause(oClientInfo, sParams);

            // Sorted by product number, product ID and variant ID, so the variants of each product
            // stay together.
            oRetVal = DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, sFields, sTables, sClause, sOrder, "P.ProductNumber,P.ProductID, pv.VariantID", wfEnumDataSources.wfDataSourceData);

            while (!oRetVal.EOF)
            {
                // The visible columns are filled as text from the hidden raw values, formatted
                // with the product's BaseDecimals.
                oRetVal.get_Item("Notify").Value = oRetVal.get_Item("hiddenNotify").cValue.gsFormatNumber(oRetVal.get_Item("hiddenBaseDecimals").lValue);
                if (mlShowWarehouseID > 0)
                {
                    // Runs one stock query per row, and only when a warehouse was chosen.
                    decimal xStock = dorrador.BusinessTasks.Stock.StockMain.StockProductInfo.gcGetWarehouseStock(oClientInfo, DataTypeFunctions.glCInt(oRetVal.get_Item("EntityProducts").sValue), DataTypeFunctions.glCInt(oRetVal.get_Item("hiddenVariantID").sValue), mlShowWarehouseID);
                    oRetVal.get_Item("WarehouseStock").Value = xStock.gsFormatNumber(oRetVal.get_Item("hiddenBaseDecimals").lValue);
                }
                oRetVal.get_Item("CurrentStock").Value = oRetVal.get_Item("hiddenCurrentStock").cValue.gsFormatNumber(oRetVal.get_Item("hiddenBaseDecimals").lValue);

                // A maximum of 0 leaves the column empty instead of showing 0.
                if (oRetVal.get_Item("hiddenMaxStock").cValue != 0)
                {
                    oRetVal.get_Item("MaxStock").Value = oRetVal.get_Item("hiddenMaxStock").cValue.gsFormatNumber(oRetVal.get_Item("hiddenBaseDecimals").lValue);
                }
                oRetVal.MoveNext();
            }
            return oRetVal;
        }

        public clsRptFooter goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        public clsRptFooter goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        public int glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Must run before any header or body call, because both read mlShowWarehouseID.
            mlShowWarehouseID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtShowWarehouseID"));

            int lCount, lPageSize;

            string sTables = msGetTables(oClientInfo, sParams);

            string sClause = msGetClause(oClientInfo, sParams);

            lCount = DataMethods.glGetDBCount(oClientInfo, sTables, sClause, "*", wfEnumDataSources.wfDataSourceData);
            if (lCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, wfEnumPageSize.wfPageSizeReporting);
                // Rounds up to whole pages: 21 rows at a page size of 20 give 20/20+1 = 2. A count
                // of 0 skips this and returns 0.
                lCount = (lCount - 1) / lPageSize + 1;
            }
            return lCount;
        }

        #endregion

        #region Own Functions

        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause, sProductGroupTree;
            sClause = "p.InActive=0 AND pt.IsStock=-1";
            // Each entry maps an XML parameter to a condition with $1 standing for its value,
            // which gives an inclusive product-number range.
            string XMLTextProduct = "txtProductFromExt:P.ProductNumber>=\'$1\';txtProductToExt:P.ProductNumber<=\'$1\'";

            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(XMLTextProduct, sParams));

            // Mode 1 keeps products with a positive threshold. Mode 2 keeps products whose
            // threshold exceeds current stock, with missing stock counted as 0: threshold 10 with
            // no stock row gives 10 > 0, so the product is listed. Any other mode adds no filter.
            // The CASE repeats the body's expression because a SELECT alias cannot be used in
            // WHERE.
            int nShowMode = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboShowMode"));
            //Anzeige-Auswahl
            if (nShowMode == 1)
                sClause = DataTools.gsClauseAnd(sClause,
                "(CASE WHEN pnv.StockNotification>0 THEN pnv.StockNotification " +
                "WHEN pv.StockNotification>0 THEN pv.StockNotification " +
                "WHEN pn.StockNotification>0 THEN pn.StockNotification " +
                "ELSE p.StockNotification END) > 0");
            else if (nShowMode == 2)
                sClause = DataTools.gsClauseAnd(sClause,
                "(CASE WHEN pnv.StockNotification>0 THEN pnv.StockNotification " +
                "WHEN pv.StockNotification>0 THEN pv.StockNotification " +
                "WHEN pn.StockNotification>0 THEN pn.StockNotification " +
                "ELSE p.StockNotification END) > " +
                " ISNULL(CASE WHEN pv.VariantID IS NULL THEN psi.Stock ELSE psiv.Stock END,0 )");



            //Produktgruppen
            string sProductGroup = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // Without chkSubGroups, only the exact group matches. With it, the group's tree
                // path is looked up and every group whose path starts with it matches, so path
                // 01.03 matches 01.03 and 01.03.02. If no path is found, the exact match is used.
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "P.ProductGroup=" + DataTools.gsStr2Sql(sProductGroup));
                else
                {
                    sProductGroupTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + DataTools.gsStr2Sql(sProductGroup));
                    if (sProductGroupTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "P.ProductGroup IN " +
                              "(SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + DataTools.gsStr2Sql(sProductGroupTree + "%") + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "P.ProductGroup=" + DataTools.gsStr2Sql(sProductGroup));
                }
            }
            // Lieferant
            int lSupplier = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtMainSupplier"));
            if (lSupplier != 0)
                sClause = sClause.gsClauseAnd("p.MainSupplier=" + lSupplier);
            //Hauptlager
            int lMainWarehouseID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "txtMainWarehouseID"));
            // A product qualifies when its main warehouse equals the chosen one, or when the
            // chosen warehouse has a stock row for that product and variant. The main warehouse
            // comes from the current-division stock info for division-dependent products and from
            // division 0 otherwise.
            if (lMainWarehouseID != 0)
                sClause = sClause.gsClauseAnd("((p.DivisionDependency<>0 AND psi.MainWarehouse=" + lMainWarehouseID.ToString() + ") OR " +
                      " (p.DivisionDependency=0 AND psi0.MainWarehouse=" + lMainWarehouseID.ToString() + ") OR " +
                      " EXISTS(SELECT * FROM tdStockMain sm" +
                      " INNER JOIN tdStockWarehouses AS sw ON sm.StockMainID = sw.StockMainID " +
                      " WHERE sw.WarehouseID=" + lMainWarehouseID.ToString() + " AND p.ProductID = sm.ProductID AND (sw.VariantID = pv.VariantID OR pv.VariantID IS NULL)) " +
                      " )");

            string sEntityPerClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (sEntityPerClause.bIsNotNullOrEmpty())
            {
                // The permission clause refers to tdProducts, which is aliased p here, so its
                // prefix is rewritten.
                sEntityPerClause = dorrador.Sys.Tools.StringFunctions.Replace(sEntityPerClause, "tdProducts.", "p.", true);
                sClause = DataTools.gsClauseAnd(sClause, sEntityPerClause);
            }
            return sClause;
        }

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            string sRetVal;
            int lDivNr;


            // With chkAllDivisions empty, the stock and notification rows of the user's division
            // are joined, and otherwise those of division 0.
            if (XmlFunctions.gsGetXMLText(sParams, "chkAllDivisions").bIsNullOrEmpty())
                lDivNr = oClientInfo.oClientProperties.lDivisionNr;
            else
                lDivNr = 0; //notwendig für abfrage nach verschiedenen Divisions gruppiert!


            // Only non-expired main variants are joined, where MainVariantID equals VariantID. A
            // product without such a variant gets one row with empty variant columns. psi0 always
            // uses division 0 for the main-warehouse filter, whatever division is chosen.
            sRetVal = " tdProducts p " +
                      " INNER JOIN tdProductTypes pt ON p.ProductType = pt.ProductTypeID" +
                      " LEFT JOIN tdProductVariants pv ON p.ProductID=pv.ProductID AND pv.IsExpired=0 " +
                      " AND pv.MainVariantID=pv.VariantID" +
                      " LEFT JOIN tdProductStockInfo psi " +
                                "ON p.ProductID=psi.ProductID " +
                                "AND psi.VariantID=0 AND psi.DivisionNr=" + lDivNr.ToString() +
                      " LEFT JOIN tdProductStockInfo psiv " +
                                "ON p.ProductID=psiv.ProductID " +
                                "AND psiv.VariantID=pv.VariantID AND psiv.DivisionNr=" + lDivNr.ToString() +
                      " LEFT JOIN tdProductStockInfo psi0 " +
                                "ON p.ProductID=psi0.ProductID " +
                                "AND psi0.VariantID=0 AND psi0.DivisionNr=0 " +
                      " LEFT JOIN tdProductStockNotifications pn" +
                                " ON p.ProductID=pn.ProductID" +
                                " AND pn.VariantID=0 AND pn.DivisionNr=" + lDivNr.ToString() +
                      " LEFT JOIN tdProductStockNotifications pnv" +
                                " ON p.ProductID=pnv.ProductID" +
                                " AND pnv.VariantID=pv.VariantID AND pnv.DivisionNr=" + lDivNr.ToString();


            return sRetVal;

        }

        #endregion
    }
}
