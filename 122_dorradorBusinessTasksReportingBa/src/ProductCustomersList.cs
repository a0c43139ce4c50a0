/*
 * Produces the product–customer report, listing customer-specific product data with price tiers.
 * The report either groups rows by product or, when chkNoGroups is set, lists the product columns
 * inline. mbNoGroups is read separately by the header and the body, so both agree on the column
 * set for the same sParams. The body builds a full SELECT statement itself and asks for one page
 * of it directly. The page count reuses the same table expression and WHERE clause from
 * msGetTables and msGetClause. The group title resolves the grouped product ID back to product
 * details.
 */
using System;
using System.Collections.Generic;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Permissions;

using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using static dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;

using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using DataEnums = dorrador.Sys.Data.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    /// <summary>
    /// All interface members are implemented explicitly, so they are reachable only through an
    /// IRptInterface reference; mbNoGroups is the only public member.
    /// </summary>
    public class ProductCustomersList : IRptInterface
    {
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            string sText;

            // Kopfzeiletext holen
            sText = Dictionary.gsTranslate(oClientInfo, "Artikel-Kundenliste");

            return sText;
        }

        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {

            string sInfo = "";

            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // Reads the product named by the RptGroupValue element in sParams, the alias that
                // the body gives tdProductCustomers.ProductID in grouped mode.
                Recordset oRst = DataMethods.grsGetDBRecordset(oClientInfo, "ProductNumber,ManufacturerNumber,Matchcode,BaseUnit", "tdProducts", "ProductID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").gs2Sql(), "", "" , DataEnums.wfEnumDataSources.wfDataSourceData);
                if (!oRst.EOF)
                {
                    string sNumber = oRst.get_Fields("ManufacturerNumber").sValue;

                    string[] sTranslations = { "Artikelnummer", "Hersteller-Artikelnummer", "Kurzbezeichnung", "Basismengeneinheit" };
                    Dictionary.gbTranslateArray(oClientInfo, ref sTranslations);
                    // The $entityProducts$ marker follows the product number unchanged; for
                    // example the result is "Artikelnummer: 4711 $entityProducts$;
                    // Kurzbezeichnung: Bolt; Basismengeneinheit: pcs" when the manufacturer number
                    // is empty.
                    sInfo = sTranslations[0] + ": " + oRst.get_Fields("ProductNumber").sValue + " $entityProducts$; ";
                    // The manufacturer part is included only when that field has a value.
                    if (!String.IsNullOrEmpty(sNumber))
                        sInfo = sInfo + sTranslations[1] + ": " + oRst.get_Fields("ManufacturerNumber").sValue + "; ";
                    
                    sInfo += sTranslations[2] + ": " + oRst.get_Fields("Matchcode").sValue + "; "
                        + sTranslations[3] + ": " + oRst.get_Fields("BaseUnit").sValue;
                }
            }

            if (sInfo.bIsNotNullOrEmpty())
                return sInfo;
            else
                return "";
        }

        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {

            bool bNoGroups = mbNoGroups(oClientInfo, sParams);

            clsRptHeader oHeader = new clsRptHeader();

            // In ungrouped mode no group title shows the product, so three product columns come
            // first; they match the three product fields selected after EntityProducts in the
            // body.
            if (bNoGroups)
            {
                oHeader.gAddItem("80", "Artikelnummer", PublicEnums.wfEnumAligns.alLeft);
                oHeader.gAddItem("100", "Hersteller-Artikelnummer", PublicEnums.wfEnumAligns.alLeft, "", 0);
                oHeader.gAddItem("150", "Kurzbezeichnung", PublicEnums.wfEnumAligns.alLeft);
            }
            // These twelve columns match, in order, the twelve fields after EntityCustomers in the
            // body's field list.
            oHeader.gAddItem("100", "Kundennummer", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("*", "Bezeichnung", PublicEnums.wfEnumAligns.alLeft);

            oHeader.gAddItem("100", "Artikel-Kundenbez.", PublicEnums.wfEnumAligns.alLeft, "", 0);
            oHeader.gAddItem("100", "Kunden-Langtext", PublicEnums.wfEnumAligns.alLeft, "", 0);
            // Artikel
            oHeader.gAddItem("100", "Artikel-Langtext", PublicEnums.wfEnumAligns.alLeft, "", 0);
            oHeader.gAddItem("100", "Referenznummer", PublicEnums.wfEnumAligns.alLeft);

            // ProductCustomerPrices
            oHeader.gAddItem("100", "Preis", PublicEnums.wfEnumAligns.alRight);
            oHeader.gAddItem("100", "Währung", PublicEnums.wfEnumAligns.alLeft);
            oHeader.gAddItem("100", "Ab Menge", PublicEnums.wfEnumAligns.alRight);

            oHeader.gAddItem("50", "BME/VME", PublicEnums.wfEnumAligns.alLeft, "", 0);
            oHeader.gAddItem("100", "Vereinbarungsdatum", PublicEnums.wfEnumAligns.alLeft, ""); 

            oHeader.gbTranslateDescriptions(oClientInfo, "", "*");
            return oHeader;
        }

        /// <summary>
        /// Builds the complete statement as SELECT fields FROM tables WHERE clause ORDER BY sort,
        /// with WHERE left out when the clause is empty, and passes it with the page number and
        /// size.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
            int lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
            bool bNoGroups = mbNoGroups(oClientInfo, sParams);
            
            string sClause;
            string sSQL;
            string sSortClause;
            string sFields;

            // The first field is a key alias rather than a visible column: EntityProducts when
            // ungrouped, or RptGroupValue so rows group by product.
            if (bNoGroups)
                sFields = "tdProducts.ProductID as EntityProducts, tdProducts.ProductNumber, tdProducts.ManufacturerNumber, tdProducts.Matchcode";
            else
                sFields = "tdProductCustomers.ProductID AS RptGroupValue";
            // ISNULL(Name1 + ' ', '') yields an empty string when Name1 is NULL. For example,
            // Name1 "Acme" and Name2 NULL give "Acme ". The trailing space at the end of the field
            // list is needed because the statement appends "FROM " without a leading space.
            sFields = sFields + ", tdProductCustomers.CustomerID AS EntityCustomers, tdCustomers.CustomerNumber, tdAddresses.Matchcode, ISNULL(tdProductCustomers.Name1 + ' ','') + ISNULL(tdProductCustomers.Name2,''), ISNULL(tdProducts.Name1 + ' ','') + ISNULL(tdProducts.Name2,''), tdProductCustomers.DescriptionText, tdProductDesc.DescriptionText, tdProductCustomers.ReferenceNumber, tdProductCustomerPrices.Price, tdProductCustomers.CurrUnit, tdProductCustomerPrices.Quantity, COALESCE(tdProducts.SalesUnit, tdProducts.BaseUnit), tdProductCustomers.PriceDate ";

            //Statement zusammenbauen
            sSQL = "SELECT " + " " + sFields + "FROM " + msGetTables(oClientInfo, sParams);

            //Die Aufbau-Daten aus dem XML holen
            sClause = msGetClause(oClientInfo, sParams);
            if (sClause.bIsNotNullOrEmpty())
                sSQL += " WHERE " + sClause;

            // Unlike the component list, this pattern needs at least one character, so an empty or
            // rejected value falls back to sorting by customer number.
            sSortClause = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
            if (!System.Text.RegularExpressions.Regex.IsMatch(sSortClause ?? "", @"^[\w\.\s,\[\]]+$")) sSortClause = "tdCustomers.CustomerNumber";
            if (mbNoGroups(oClientInfo, sParams))
            {
                //Bei 1. Konkarz. Preis sortiert ebenfalls die Artikel
                sSortClause += ", Price DESC, tdProductCustomers.ProductID, tdProductCustomers.CustomerID";
            }
            else
            {
                // Product ID leads in grouped mode so each product's rows stay together; for
                // example cboOrder "tdAddresses.Matchcode" becomes "tdProductCustomers.ProductID,
                // tdAddresses.Matchcode, Price DESC".
                sSortClause = " tdProductCustomers.ProductID, " + sSortClause + ", Price DESC";
            }

            sClause = " ORDER BY " + sSortClause;

            if (sClause.bIsNotNullOrEmpty())
                sSQL += sClause;

            // Records holen
            return DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, sSQL);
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
        /// Counts over the same join and clause as the body and rounds up to whole pages, for
        /// example 41 rows at 20 per page give 3. Because prices are left-joined, each price tier
        /// counts as a row, while a product–customer pair without prices still counts once. Zero
        /// rows give 0 pages.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {

            int lRecordCount;
            int lPageSize;
            string sClause = msGetClause(oClientInfo, sParams);
            lRecordCount = DataMethods.glGetDBCount(oClientInfo, msGetTables(oClientInfo, sParams), msGetClause(oClientInfo, sParams), "*", DataEnums.wfEnumDataSources.wfDataSourceData);
            if (lRecordCount > 0)
            {
                lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
                return ((lRecordCount - 1) / lPageSize) + 1;
            }
            else
            {
                return 0;
            }
        }

        //////////////////////////////////////////////////////////////////////////
        // Interne Sub/Function
        //////////////////////////////////////////////////////////////////////////

        private string msGetTables(ClientInfo oClientInfo, string sParams)
        {
            //reine Artikel sollen angezeigt werden, also nur direkte Angaben in den Artikeln
            return "tdProductCustomers " + 
                "   INNER JOIN tdCustomers ON tdProductCustomers.CustomerID = tdCustomers.CustomerID " + 
                "   INNER JOIN tdAddresses ON tdAddresses.AddressID = tdCustomers.AddressID " + 
                "   INNER JOIN tdProducts ON tdProductCustomers.ProductID = tdProducts.ProductID " +
                "   LEFT JOIN tdProductCustomerPrices " +
                "            ON tdProductCustomers.CustomerID = tdProductCustomerPrices.CustomerID " +
                "            AND tdProductCustomers.ProductID = tdProductCustomerPrices.ProductID " +
                "  LEFT JOIN tdProductDesc ON tdProductDesc.ProductID = tdProductCustomers.ProductID AND tdProductDesc.Language = " + oClientInfo.oClientProperties.sCurrentLanguage.gs2Sql();
        }

        /// <summary>
        /// Converts the chkNoGroups text with gbCBool; the header and the body both call this, so
        /// the mode is decided by sParams alone.
        /// </summary>
        public bool mbNoGroups(ClientInfo oClientInfo, string sParams)
        {
            return DataTypeFunctions.gbCBool(XmlFunctions.gsGetXMLText(sParams, "chkNoGroups"));
        }

        /// <summary>
        /// Starts from the caller's FilterClause without rewriting it. The table expression uses
        /// full table names, so filters and permission clauses apply as given.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            string sClause;
            string sDone;
            string sTemp;
            string sGroup;

            // Was kommt aus dem XML?
            sClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

            //const for products
            sTemp = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1';txtMatchcodeProductFrom:tdProducts.Matchcode>='$1';txtMatchcodeProductTo:tdProducts.Matchcode<='$1'";
            // Adds the product range filters on number and matchcode; each template entry
            // contributes only for the controls it names.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));

            //const addresses
            sTemp = "txtCustomerFromExt:tdCustomers.CustomerNumber>='$1';txtCustomerToExt:tdCustomers.CustomerNumber<='$1';txtMatchcodeCustomerFrom:tdAddresses.Matchcode>='$1';txtMatchcodeCustomerTo:tdAddresses.Matchcode<='$1'";
            // Adds the same kind of range filters for customer number and address matchcode.
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sTemp, sParams));

            //const for productgroups
            sTemp = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");
            if (sTemp.bIsNotNullOrEmpty())
            {
                // The group name is converted with gsStr2Sql once and reused in both the exact
                // match and the tree lookup.
                sTemp = DataTools.gsStr2Sql(sTemp);
                //Untergruppen?
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "ProductGroup=" + sTemp);
                else
                {
                    // Looks up the group's tree path. A non-empty path includes every group whose
                    // path starts with it, and an empty path falls back to the exact match.
                    sGroup = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sTemp, "", DataEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroup.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sGroup + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "ProductGroup=" + sTemp);
                }
            }

            //const for customer groups
            sTemp = XmlFunctions.gsGetXMLText(sParams, "cboCustomerGroup");
            if (sTemp.bIsNotNullOrEmpty())
            {
                sTemp = DataTools.gsStr2Sql(sTemp);
                //Untergruppen?
                if (XmlFunctions.gsGetXMLText(sParams, "chkSubCustomerGroups").bIsNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sTemp);
                else
                {
                    // Works the same way for customer groups, using the customer group tree.
                    sGroup = DataMethods.gsGetDBValue(oClientInfo, "CustomerGroupTree", "tdCustomerGroups", "CustomerGroupName=" + sTemp, "", DataEnums.wfEnumDataSources.wfDataSourceData);
                    if (sGroup.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup IN (SELECT CustomerGroupName FROM tdCustomerGroups WHERE CustomerGroupTree LIKE " + (sGroup + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "CustomerGroup=" + sTemp);
                }
            }

            // Values below 1 filter on tdProducts.InActive, so 0 gives "tdProducts.InActive=0" and
            // -1 gives "tdProducts.InActive=-1". A value of 1 or more adds no filter.
            int lActiveProducts = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboActiveProducts"));

            if(lActiveProducts < 1)
                sClause = sClause.gsClauseAnd("tdProducts.InActive=" + lActiveProducts);

            // Applies the same rule to tdCustomers.InActive through cboActiveCustomers.
            int lActiveCustomers = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(sParams, "cboActiveCustomers"));

            if (lActiveCustomers < 1)
                sClause = sClause.gsClauseAnd("tdCustomers.InActive=" + lActiveCustomers);

            // Mandantenberechtigung
            sDone = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            // The product and customer permission clauses are ANDed in as returned, since this
            // query refers to tdProducts and tdCustomers by full name.
            if (sDone.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sDone);

            sDone = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Customers");
            if (sDone.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, sDone);

            return sClause;
        }
    }
}
