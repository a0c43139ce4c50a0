/*
 * Builds the supplier product list report for the reporting framework: a translated caption, a
 * group title for each supplier, a fixed column header, paged body rows and a page count, with no
 * footers. glGetRptPageCount reads the price reduction mode from the parameters into the shared
 * field glPriceReductionType. grsGetRptBody and mrsAdaptRecords depend on that field, so the page
 * count has to run on the same instance before the body, or the body uses the default mode without
 * tiers. msGetClause builds the one WHERE condition that both the count and the body use, so page
 * numbers and rows agree. The body computes a cost price per row, can add a row for each price or
 * discount tier, and fills in a product picture link where the user may read it.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Permissions;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Reporting.wfIRptInterface;
using System;
using PublicEnums = dorrador.BusinessTasks.Reporting.wfIRptInterface.PublicEnums;
using MainEnums = dorrador.Sys.Main.PublicEnums;

namespace dorrador.BusinessTasks.Reporting.BaseLists
{
    public class SupplierProductsList : IRptInterface
    {

        #region " IRptInterface implementation "

        /// <summary>
        /// The German caption is a dictionary key, and the translation for the client's language is
        /// returned.
        /// </summary>
        string IRptInterface.gsGetRptCaption(ClientInfo oClientInfo, string sParams)
        {
            return Dictionary.gsTranslate(oClientInfo, "Lieferanten-Artikelliste");
        }

        /// <summary>
        /// Only the group title is produced. For any other info string, or when no supplier matches
        /// the group value, the result is an empty string.
        /// </summary>
        string IRptInterface.gsGetRptInfoString(ClientInfo oClientInfo, string sParams, PublicEnums.wfEnumRptInfoStrings nInfoString)
        {
            string functionReturnValue = null;
            functionReturnValue = "";
            if (nInfoString == PublicEnums.wfEnumRptInfoStrings.wfRptInfoGroupTitle)
            {
                // RptGroupValue carries the SupplierID, because the body selects
                // tdProductSuppliers.SupplierID under that alias. It goes through glCInt before it
                // is joined into the filter.
                Recordset rsAddress = DataMethods.grsGetDBRecordset(oClientInfo, "SupplierNumber,Matchcode", "tdSuppliers INNER JOIN tdAddresses ON tdAddresses.AddressID = tdSuppliers.AddressID", "SupplierID=" + XmlFunctions.gsGetXMLText(sParams, "RptGroupValue").glCInt());
                if (!rsAddress.EOF)
                {
                    string[] sLabel = new[]
                    {
                        "Lieferantennummer",
                        "Kurzbezeichnung"
                    };
                    // The labels are translated in place through the ref array, so sLabel[0] and
                    // sLabel[1] keep their order.
                    Dictionary.gbTranslateArray(oClientInfo, ref sLabel);
                    // The title has the form "label: number $entitySuppliers$; label: matchcode".
                    // The token is written verbatim right after the supplier number.
                    functionReturnValue = sLabel[0] + ": " + rsAddress.get_Fields("SupplierNumber").sValue + " $entitySuppliers$; " + sLabel[1] + ": " + rsAddress.get_Fields("Matchcode").sValue;
                }
            }

            if (functionReturnValue.bIsNotNullOrEmpty())
                return functionReturnValue;
            else
                return "";
        }

        /// <summary>
        /// Holds the integer value of wfEnumPriceReductionType. glGetRptPageCount sets it, and
        /// grsGetRptBody and mrsAdaptRecords read it. Until it is set it stays 0 (Without), so no
        /// tier tables are joined.
        /// </summary>
        private int glPriceReductionType = (int)wfEnumPriceReductionType.wfPriceReductionWithout;

        /// <summary>
        /// The members have the implicit values 0, 1 and 2, which are compared against the number
        /// parsed from cboPriceReduction.
        /// </summary>
        private enum wfEnumPriceReductionType
        {
            wfPriceReductionWithout,
            wfPriceReductionDifferencialPrices,
            wfPriceReductionDiscounts
        }

        /// <summary>
        /// The 20 header items line up in order with the SELECT columns of the body, leaving out
        /// RptGroupValue, EntityProducts and the two HIDDEN columns. Adding or moving a column here
        /// means changing strStandardClause the same way.
        /// </summary>
        clsRptHeader IRptInterface.goGetRptHeader(ClientInfo oClientInfo, string sParams)
        {
            var go = new clsRptHeader();

            go.gAddItem("100", "Artikelnummer", PublicEnums.wfEnumAligns.wfAlignLeft);
            go.gAddItem("*", "Kurzbezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft);
            go.gAddItem("100", "Bezeichnung", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            go.gAddItem("100", "Bezeichnung(Zusatz)", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            go.gAddItem("100", "Hersteller-Nr.", PublicEnums.wfEnumAligns.wfAlignLeft, "", 0);
            go.gAddItem("100", "Bestellnummer", PublicEnums.wfEnumAligns.wfAlignLeft);
            go.gAddItem("80",  "Preis", PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
            go.gAddItem("50",  "Wkz", PublicEnums.wfEnumAligns.wfAlignLeft);
            go.gAddItem("50",  "PE", PublicEnums.wfEnumAligns.wfAlignRight);
            go.gAddItem("50",  "ME", PublicEnums.wfEnumAligns.wfAlignRight);
            go.gAddItem("80",  "Rabatt", PublicEnums.wfEnumAligns.wfAlignRight);
            go.gAddItem("100", "Einstandspreis", PublicEnums.wfEnumAligns.wfAlignRight, "", 0);
            go.gAddItem("100", "Lieferzeit", PublicEnums.wfEnumAligns.wfAlignLeft);
            go.gAddItem("100", "Mindestbestellmenge", PublicEnums.wfEnumAligns.wfAlignRight);
            go.gAddItem("100", "WBZ Artikel", PublicEnums.wfEnumAligns.wfAlignLeft,"", 0);
            go.gAddItem("300", "Lieferanten-Langtext", PublicEnums.wfEnumAligns.wfAlignLeft,"", 0);

            go.gAddItem("80", "Artikelbild", PublicEnums.wfEnumAligns.wfAlignCenter, "", 0);
            go.gAddItem("120", "Konditions-Datum", PublicEnums.wfEnumAligns.wfAlignRight,"", 0);
            go.gAddItem("180", "Lieferanten-Gebindemenge", PublicEnums.wfEnumAligns.wfAlignRight, "", 0|0);
            go.gAddItem("100", "Hersteller", PublicEnums.wfEnumAligns.wfAlignLeft,"", 0);

            // The German descriptions are dictionary keys and are translated only after all
            // columns have been added.
            go.gbTranslateDescriptions(oClientInfo, "", "*");

            return go;
        }

        /// <summary>
        /// Returns one page of rows. It relies on glPriceReductionType having been set by
        /// glGetRptPageCount beforehand.
        /// </summary>
        Recordset IRptInterface.grsGetRptBody(ClientInfo oClientInfo, string sParams, int lPage)
        {
           var rs = default(Recordset);
           decimal cPrice;
           int lPageSize;
           string strOrderClause;
           string strClause = string.Empty;

           // The page size must be the same one glGetRptPageCount divides by, so that the page
           // count matches the pages fetched here.
           lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);

           // CostPrice starts as a zero MONEY column and ProductImg as an empty string, and both
           // are filled in row by row later. Unit uses the purchase unit and falls back to the
           // product's base unit when that is NULL.
           string strStandardClause = "SELECT tdProductSuppliers.SupplierID AS RptGroupValue, tdProductSuppliers.ProductID AS EntityProducts, tdProducts.ProductNumber, tdProducts.Matchcode, tdProducts.Name1, tdProducts.Name2 ,tdProducts.ManufacturerNumber, tdProductSuppliers.ProductPurchaseNumber, tdProductSuppliers.Price, tdProductSuppliers.CurrUnit, tdProductSuppliers.PriceUnit, ISNULL(tdProductSuppliers.PurchaseUnit, tdProducts.BaseUnit) AS Unit, tdProductSuppliers.Discount, CAST(0 AS MONEY) AS CostPrice, tdProductSuppliers.ProcurementTime, tdProductSuppliers.MinQuantity, tdProductSuppliers.PurchaseUnit AS HIDDENPurchaseUnit ,tdProductSuppliers.PriceDecimals AS HIDDENPriceDecimals,tdProducts.ProcurementTime,tdProductSuppliers.DescriptionText, '' AS ProductImg, tdProductSuppliers.PriceDate, tdProductSuppliers.BundleQuantity ,tdManufacturers.ManufacturerName";
            
           string strJoinClause = " FROM tdProductSuppliers INNER JOIN tdAddresses INNER JOIN tdSuppliers ON tdAddresses.AddressID = tdSuppliers.AddressID ON tdProductSuppliers.SupplierID = tdSuppliers.SupplierID INNER JOIN tdProducts ON tdProductSuppliers.ProductID = tdProducts.ProductID  LEFT JOIN tdManufacturers on tdProducts.ManufacturerID=tdManufacturers.ManufacturerID ";

           // In the two tier modes, hiddenQuantity and hiddenValue are appended before FROM. The
           // LEFT JOIN then yields one row per tier, or a single row with NULL tier columns when
           // the product has no tiers.
           if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionWithout)
               strClause = strStandardClause + strJoinClause;
           else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDifferencialPrices)
               strClause = strStandardClause + ", sp.Quantity As hiddenQuantity, sp.Price As hiddenValue " + strJoinClause + "LEFT JOIN tdProductSupplierPrices sp ON tdProductSuppliers.SupplierID=sp.SupplierID AND tdProductSuppliers.ProductID=sp.ProductID ";
           else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDiscounts)
               strClause = strStandardClause + ", sd.Quantity As hiddenQuantity, sd.Discount As hiddenValue " + strJoinClause + "LEFT JOIN tdProductSupplierDiscounts sd ON tdProductSuppliers.SupplierID=sd.SupplierID AND tdProductSuppliers.ProductID=sd.ProductID ";

           // WHERE is added only when msGetClause returns a non-empty condition.
           strClause = msGetClause(oClientInfo, sParams) is var withBlock && withBlock.bIsNotNullOrEmpty() ? strClause + " WHERE " + withBlock : strClause;

           strOrderClause = XmlFunctions.gsGetXMLText(sParams, "cboOrder");
           // The sort text may contain only letters, digits, underscores, dots, whitespace, commas
           // and square brackets. Any other character drops the user sort completely.
           if (!System.Text.RegularExpressions.Regex.IsMatch(strOrderClause ?? "", @"^[\w\.\s,\[\]]*$")) strOrderClause = "";

           // Rows are always sorted by supplier first so that each group stays together. For
           // example, "ProductNumber" gives " ORDER BY RptGroupValue , ProductNumber".
           strOrderClause = " ORDER BY RptGroupValue " + BasicFunctions.IIf((strOrderClause.bIsNotNullOrEmpty()), ", " + strOrderClause, "");

           if (strOrderClause.bIsNotNullOrEmpty())
               strClause += strOrderClause;

           rs = DataMethods.grsGetDBRecordsetPageDirect(oClientInfo, lPage, lPageSize, strClause);

           // Computes the cost price of each fetched row. Example: Price 250, PriceUnit 100 and
           // Discount 10 give 2.5, then 2.25, which is then converted from the row's currency at
           // the booking date.
           while (!rs.EOF)
           {
               cPrice = rs.get_Fields("Price").cValue;
               var cPriceUnit = rs.get_Item("PriceUnit").cValue;

               // A price unit of 0 or 1 leaves the price undivided, which also prevents a division
               // by zero.
               if (cPriceUnit != 0 && cPriceUnit != 1)
                   cPrice = cPrice / cPriceUnit;

               cPrice = cPrice * (100 - rs.get_Fields("Discount").cValue) / 100;
               cPrice = Currencies.gcCurrConvert(oClientInfo, cPrice, oClientInfo.oClientProperties.dtBookingDate, rs.get_Fields("CurrUnit").sValue, 0d, "", 0d, false);

               // The cost price is stored as text with 4 decimals. Price is reformatted to the
               // row's own number of price decimals only after the cost has been computed from the
               // raw value.
               rs.get_Fields("CostPrice").Value = cPrice.gsFormatNumber(4);
               rs.get_Item("Price").Value = rs.get_Item("Price").cValue.gsFormatNumber(rs.get_Item("HiddenPriceDecimals").lValue);
               rs.MoveNext();
           }        

            // The tier expansion runs after the cost price loop, so the base rows it copies are
            // already calculated and formatted.
            if (glPriceReductionType != (int)wfEnumPriceReductionType.wfPriceReductionWithout)
                rs = mrsAdaptRecords(oClientInfo, sParams, rs);

            // Picture lookups, which take one database query per row, happen only when the
            // Artikelbild column is shown for this report.
            string sReport = XmlFunctions.gsGetXMLText(sParams, "Report");

            if (ReportingTools.gbSettingShowCol(oClientInfo, sReport, "Artikelbild", true))
            {
                // The cursor is rewound because the cost price loop or mrsAdaptRecords left it at
                // the end. An empty recordset skips MoveFirst.
                if (rs.RecordCount > 0)
                    rs.MoveFirst();

                while (!rs.EOF)
                {
                    // Looks up the document that is referenced as the main picture of the product.
                    int lProductID = rs.get_Item("EntityProducts").lValue;

                    // ProductID nach eingetragenem Dokument mit PreviewImage suchen
                    var lDocumentID = DataMethods.glGetDBValue(oClientInfo, "DocumentID", "tdDocumentReferences", "ReferenceID="+lProductID+" AND TypeID=2 AND IsMainPicture=-1");

                    // A DocumentID of 0 means no main picture was found, and ProductImg stays
                    // empty.
                    if (lDocumentID != 0)
                    {
                        // Berechtigung zum Dokument
                        var bPerm = DocPermissions.gbCheckDocPermission(oClientInfo, lDocumentID, DocPermissions.AccessRightsEnum.PermRead);

                        // A picture link is written only when the user has read permission on the
                        // document. Otherwise the cell stays empty.
                        if (bPerm)
                        {
                            string sHTTPOutPath = "";
                            var gs = DocDocumentsT.gsGetDocumentLink(oClientInfo, oClientInfo.bSSLRequest, lDocumentID, false, "", ref sHTTPOutPath);
                            // The image is limited to 100px in height and 200px in width, so large
                            // pictures don't stretch the row.
                            rs.get_Item("ProductImg").Value = $@"<img height=""100px"" src=""{gs}"" style=""max-height:100px;max-width:200px""  />";
                        }
                    }

                    rs.MoveNext();
                }
            }

            return rs;
        }

        /// <summary>
        /// The report has no footer.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptFooter(ClientInfo oClientInfo, string sParams, ref string sRepeatParam)
        {
            return null;
        }

        /// <summary>
        /// The report has no group footers.
        /// </summary>
        clsRptFooter IRptInterface.goGetRptGroupFooter(ClientInfo oClientInfo, string sParams, object vntGroupValue)
        {
            return null;
        }

        /// <summary>
        /// Besides counting pages, this sets glPriceReductionType for the later body call.
        /// cboPriceReduction must contain an integer, because Convert.ToInt32 throws a
        /// FormatException for an empty or non-numeric string.
        /// </summary>
        int IRptInterface.glGetRptPageCount(ClientInfo oClientInfo, string sParams, ref string sInfoText)
        {
            // Einstellung für Preisreduzierung auswerten
            // nach Preiseinstellung entsprechend Query anpassen, damit es möglich ist von mehreren Staffelpreisen 
            // Datensätze zu bilden
            glPriceReductionType = Convert.ToInt32(XmlFunctions.gsGetXMLText(sParams, "cboPriceReduction"));             

            int lRecords;

            var strClause = msGetClause(oClientInfo, sParams);

            // Uses the same supplier, address and product joins as the body. The tier joins are
            // added for the same modes, so each tier row is counted just as the body returns it.
            string strFromClause = "tdProductSuppliers INNER JOIN tdAddresses INNER JOIN tdSuppliers ON tdAddresses.AddressID = tdSuppliers.AddressID ON tdProductSuppliers.SupplierID = tdSuppliers.SupplierID INNER JOIN tdProducts ON tdProductSuppliers.ProductID = tdProducts.ProductID ";

            if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDifferencialPrices)
                strFromClause += "LEFT JOIN tdProductSupplierPrices sp ON tdProductSuppliers.SupplierID=sp.SupplierID AND tdProductSuppliers.ProductID=sp.ProductID ";
            else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDiscounts)
                strFromClause += "LEFT JOIN tdProductSupplierDiscounts sd ON tdProductSuppliers.SupplierID=sd.SupplierID AND tdProductSuppliers.ProductID=sd.ProductID ";

            // Counts query rows only. Rows that mrsAdaptRecords adds are not part of this count.
            lRecords = DataMethods.glGetDBCount(oClientInfo, strFromClause, strClause, "*");

            if (lRecords > 0)
            {
                int lPageSize = Settings.glGetPageSize(oClientInfo, MainEnums.wfEnumPageSize.wfPageSizeReporting);
                // Rounds the page count up. With a page size of 20, 45 records give 44/20+1 = 3
                // pages and 40 records give 39/20+1 = 2.
                return (lRecords - 1) / lPageSize + 1;
            }
            else
                return 0;
        }

        #endregion

        /// <summary>
        /// Starts from the FilterClause parameter and ANDs on range, group, inactive, main supplier
        /// and permission conditions. Both the count and the body use the result.
        /// </summary>
        private string msGetClause(ClientInfo oClientInfo, string sParams)
        {
            var sFilterClause = XmlFunctions.gsGetXMLText(sParams, "FilterClause");

            // Gives from/to bounds on product number and product matchcode.
            var strFilterFieldsProduct = "txtProductFromExt:tdProducts.ProductNumber>='$1';txtProductToExt:tdProducts.ProductNumber<='$1';txtMatchcodeProductFrom:tdProducts.Matchcode>='$1';txtMatchcodeProductTo:tdProducts.Matchcode<='$1'";
            sFilterClause = sFilterClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(strFilterFieldsProduct, sParams));
            
            // Gives from/to bounds on supplier number and on the address matchcode.
            var strFilterFieldsSupplier = "txtSupplierFromExt:tdSuppliers.SupplierNumber>='$1';txtSupplierToExt:tdSuppliers.SupplierNumber<='$1';txtMatchcodeSupplierFrom:tdAddresses.Matchcode>='$1';txtMatchcodeSupplierTo:tdAddresses.Matchcode<='$1'";
            sFilterClause = sFilterClause.gsClauseAnd(XmlFunctions.gsBuildClauseFromXML(strFilterFieldsSupplier, sParams));

            string strClause;

            var strValue = XmlFunctions.gsGetXMLText(sParams, "cboProductGroup");

            // When the sub-group box is not ticked, only the exact group matches. When it is
            // ticked, every group whose tree path starts with the chosen group's path matches; for
            // a path "0102" that is LIKE '0102%'.
            if (strValue.bIsNotNullOrEmpty())
            {
                strValue = strValue.gsStr2Sql();

                if (XmlFunctions.gsGetXMLText(sParams, "chkSubProductGroups").bIsNullOrEmpty())
                    sFilterClause = sFilterClause.gsClauseAnd("ProductGroup=" + strValue);
                else
                {
                    strClause = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + strValue);

                    // When the group has no tree path, the filter falls back to an exact group
                    // match.
                    if (strClause.bIsNotNullOrEmpty())
                        sFilterClause = sFilterClause.gsClauseAnd("ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (strClause + "%").gs2Sql() + ")");
                    else
                        sFilterClause = sFilterClause.gsClauseAnd("ProductGroup=" + strValue);
                }
            }

            strValue = XmlFunctions.gsGetXMLText(sParams, "cboSupplierGroup");

            // Applies the same exact-or-subtree rule to supplier groups.
            if (strValue.bIsNotNullOrEmpty())
            {
                strValue = strValue.gsStr2Sql();

                if (XmlFunctions.gsGetXMLText(sParams, "chkSubSupplierGroups").bIsNullOrEmpty())
                    sFilterClause = sFilterClause.gsClauseAnd("SupplierGroup=" + strValue);
                else
                {
                    strClause = DataMethods.gsGetDBValue(oClientInfo, "SupplierGroupTree", "tdSupplierGroups", "SupplierGroupName=" + strValue);

                    if (strClause.bIsNotNullOrEmpty())
                        sFilterClause = sFilterClause.gsClauseAnd("SupplierGroup IN (SELECT SupplierGroupName FROM tdSupplierGroups WHERE SupplierGroupTree LIKE " + (strClause + "%").gs2Sql() + ")");
                    else
                        sFilterClause = sFilterClause.gsClauseAnd("SupplierGroup=" + strValue);
                }
            }

            var lBoolean = XmlFunctions.gsGetXMLText(sParams, "cboInActiveProducts").glCInt();
            // A value below 1 filters on InActive equal to that value, so 0 keeps only active
            // products. A value of 1 or more adds no filter.
            if (lBoolean < 1)
                sFilterClause = sFilterClause.gsClauseAnd("tdProducts.InActive=" + lBoolean);

            lBoolean = XmlFunctions.gsGetXMLText(sParams, "cboInActiveSuppliers").glCInt();
            // Applies the same rule to the InActive flag of suppliers.
            if (lBoolean < 1)
                sFilterClause = sFilterClause.gsClauseAnd("tdSuppliers.InActive=" + lBoolean);

            bool boolValue = XmlFunctions.gsGetXMLText(sParams, "chkMainSupplier").gbCBool();

            if (boolValue == true)
            {
                // Keeps only the rows where the supplier is the product's main supplier.
                sFilterClause = sFilterClause.gsClauseAnd("tdProducts.MainSupplier = tdSuppliers.SupplierID");
            }

            // Rechteclause fuer Artikel und Lieferanten einbauen 
            strValue = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            if (strValue.bIsNotNullOrEmpty())
                sFilterClause = sFilterClause.gsClauseAnd(strValue);

            strValue = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Suppliers");
            if (strValue.bIsNotNullOrEmpty())
                sFilterClause = sFilterClause.gsClauseAnd(strValue);

            return sFilterClause;
        }

        /// <summary>
        /// Turns the tier rows into a layout where each product shows its base row followed by one
        /// row per tier. It walks rsSource and inserts rows into a copy that is positioned after
        /// the last inserted row.
        /// </summary>
        private Recordset mrsAdaptRecords(ClientInfo oClientInfo, string sParams, Recordset rsSource)
        {
            bool bPriceRow, bDiscountRow;
            
            Recordset rsNewSource = DataTools.grsCopyRecordset(rsSource, true);

            rsSource.MoveFirst();
            rsNewSource.MoveFirst();

            // solange alle records
            while (!rsSource.EOF)
            {
                // Both flags are reset for each source row.
                bDiscountRow = false;
                bPriceRow = false;

                // wenn der vorhergegangene Datensatz nicht den Basisdatensatz darstellt und der Betrachtete nicht identisch ist => Reset auf Basissatz
                if (rsNewSource.AbsolutePosition != -1)
                {
                    // wenn von den Where-Conditions verschiedene datensätze entstehen, müssen bei der Auswertung nur die jeweils gleichen Datensätze verglichen werden
                    if (rsSource.get_Fields(0).sValue == rsNewSource.get_Fields(0).sValue &&
                        rsSource.get_Fields(1).sValue == rsNewSource.get_Fields(1).sValue)
                        bPriceRow = true;
                }

                // A row counts as a tier row only when both the tier quantity and the tier value
                // are filled. An unmatched LEFT JOIN leaves both empty.
                if (rsSource.get_Fields("hiddenQuantity").sValue != "" && rsSource.get_Fields("hiddenValue").sValue != "")
                    bDiscountRow = true;

                // diesen Eintrag als Detail vom Hauptdatensatz anlegen
                if (!bPriceRow)
                {
                    // The base row is inserted only when the current target row belongs to a
                    // different supplier or product. The match is checked on fields 0 and 1
                    // (RptGroupValue and EntityProducts). All fields are copied by index, so both
                    // recordsets must share the same column order.
                    rsNewSource.Insert(rsNewSource.AbsolutePosition + 1);
                    for (int lCount = 0; lCount < rsSource.Fields.Count(); lCount++)
                        rsNewSource.SetValue(lCount, rsSource.get_Fields(lCount).Value);
                }

                // wenn dies ein separater Preisreduktionsdatensatz ist, neuen Eintrag anlegen
                if (bDiscountRow)
                {
                    // The tier row goes directly after the current row. Because its fields 0 and 1
                    // equal the product's, the next source row of the same product adds only its
                    // own tier row and no second base row.
                    rsNewSource.Insert(rsNewSource.AbsolutePosition + 1);

                    // Only the supplier, product ID and product number are copied, so the other
                    // columns start empty except those set below.
                    rsNewSource.SetValue(0, rsSource.get_Fields(0).Value);
                    rsNewSource.SetValue(1, rsSource.get_Fields(1).Value);
                    rsNewSource.SetValue(2, rsSource.get_Fields(2).Value);

                    string strDescription = string.Empty;
                    string strTranslate = string.Empty;
                    var strPieces = Dictionary.gsTranslate(oClientInfo, "Stück");

                    if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDifferencialPrices)
                    {
                        strTranslate = Dictionary.gsTranslate(oClientInfo, "Staffelpreis ab");
                        // Matchcode becomes "<matchcode> - <translated Staffelpreis ab> <quantity>
                        // <translated Stück>".
                        strDescription = string.Format("{0} - {1} {2:d} {3}", rsSource.get_Fields(3).sValue, strTranslate, rsSource.get_Fields("hiddenQuantity").sValue, strPieces);
                        // For differential prices, the tier price replaces Price and the base
                        // discount is kept.
                        rsNewSource.get_Item("Price").Value = rsSource.get_Item("hiddenValue").Value;
                        rsNewSource.get_Item("Discount").Value = rsSource.get_Item("Discount").Value;
                    }
                    else if (glPriceReductionType == (int)wfEnumPriceReductionType.wfPriceReductionDiscounts)
                    {
                        strTranslate = Dictionary.gsTranslate(oClientInfo, "Staffelrabatt ab");
                        // For discount tiers, the base price is kept and the tier discount
                        // replaces Discount. The percentage is appended to the description.
                        strDescription = string.Format("{0} - {1} {2:d} {3} {4:0n}%", rsSource.get_Fields(3).sValue, strTranslate, rsSource.get_Fields("hiddenQuantity").sValue, strPieces, rsSource.get_Fields("hiddenValue").sValue);
                        rsNewSource.get_Item("Price").Value = rsSource.get_Item("Price").Value;
                        rsNewSource.get_Item("Discount").Value = rsSource.get_Item("hiddenValue").Value;
                    }

                    
                    rsNewSource.get_Item("Matchcode").Value = strDescription;

                    rsNewSource.get_Item("ManufacturerNumber").Value = rsSource.get_Item("ManufacturerNumber").Value;
                    rsNewSource.get_Item("ProductPurchaseNumber").Value = rsSource.get_Item("ProductPurchaseNumber").Value;
                    rsNewSource.get_Item("CurrUnit").Value = rsSource.get_Item("CurrUnit").Value;
                    rsNewSource.get_Item("PriceUnit").Value = rsSource.get_Item("PriceUnit").Value;
                    rsNewSource.get_Item("Unit").Value = rsSource.get_Item("Unit").Value;

                    decimal cBase, cPercentageBase;

                    // The cost price is the price reduced by the discount. Example: Price 200 with
                    // Discount 5 gives 190, PriceUnit 10 then gives 19, and the result is
                    // converted from the row's currency.
                    if (rsNewSource.get_Fields("Discount").cValue != 0)
                    {
                        cBase = mcGetDecValue(rsNewSource.get_Item("Price").cValue, rsNewSource.get_Fields("Discount").cValue);
                        cPercentageBase = cBase;
                    }
                    else
                        cPercentageBase = rsNewSource.get_Fields("Price").cValue;

                    var cPriceUnit = rsSource.get_Item("PriceUnit").cValue;

                    if (cPriceUnit != 0 && cPriceUnit != 1)
                        cPercentageBase = cPercentageBase / cPriceUnit;

                    // Wkz umrechnen
                    cPercentageBase = Currencies.gcCurrConvert(oClientInfo, cPercentageBase, oClientInfo.oClientProperties.dtBookingDate,
                               rsSource.get_Fields("CurrUnit").sValue, 0d, "", 0d, false);

                    rsNewSource.get_Item("Price").Value = rsNewSource.get_Item("Price").cValue.gsFormatNumber(rsSource.get_Item("HiddenPriceDecimals").lValue);
                    rsNewSource.get_Item("CostPrice").Value = cPercentageBase.gsFormatNumber(4);

                    rsNewSource.get_Item("ProcurementTime").Value = rsSource.get_Item("ProcurementTime").Value;
                    // MinQuantity shows the tier's threshold quantity instead of the supplier
                    // minimum.
                    rsNewSource.get_Item("MinQuantity").Value = rsSource.get_Item("hiddenQuantity").Value;
                }
                
                rsSource.MoveNext();
            }
            
            return rsNewSource;
        }

        /// <summary>
        /// Returns 0 when the base is 0 or the percentage is above 100. Otherwise the base is
        /// reduced by the percentage; for example, 80 with 25 gives 80/100*75 = 60.
        /// </summary>
        private decimal mcGetDecValue(decimal cBase, decimal cPercentage)
        {
            if (cBase == 0)
                return Convert.ToDecimal(0);
            else if (cPercentage > 100)
                return Convert.ToDecimal(0);
            else
            {
                return cBase / 100 * (100 - cPercentage);
            }
        }
    }
}
