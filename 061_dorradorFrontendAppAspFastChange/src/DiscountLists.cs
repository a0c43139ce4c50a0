/*
 * Drives a bulk-edit screen for discount lists, which stores per-product discount scales by
 * quantity in tdDiscountListProducts. goChangeDiscountList reads the chosen processing option and
 * discount list from stored dialog values, selects the matching products, and hands the product
 * recordset to one of four routines: change, copy, expand or copy discounts. The product selection
 * is built from msGetTable and msGetClause, which both read the same stored product-filter dialog
 * XML. Each routine computes new discount values through mcCalculateDiscount, which reads the
 * ChangeDiscounts dialog values again on every call. Each routine returns a collection of
 * HTML-ready progress lines.
 */
using System;
using dorrador.FrontendApp.ASPImport;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspFastChange
{
    /// <summary>
    /// Holds only static members and keeps no state of its own; all inputs come from stored dialog
    /// values looked up through the ClientInfo.
    /// </summary>
    public class DiscountLists
    {
        /// <summary>
        /// Returns all products matching the stored filter, with no row limit and no ORDER BY, so
        /// the row order is whatever the database returns.
        /// </summary>
        public static Recordset grsSelectProducts(ClientInfo oClientInfo)
        {
            string sTable;
            string sCriteria;
            string sSQL = "SELECT tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode FROM ";
            sTable = msGetTable(oClientInfo);
            sSQL += sTable;
            sCriteria = msGetClause(oClientInfo);
            // An empty criteria string leaves out the WHERE keyword entirely rather than emitting
            // an empty condition.
            sSQL += BasicFunctions.IIf(sCriteria.bIsNotNullOrEmpty(), " WHERE " + sCriteria, "");
            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
        }

        /// <summary>
        /// Paged variant: lRecordCountTotal receives the total number of matches over the same
        /// table and criteria, so a caller can work out the page count while getting just one page
        /// of rows.
        /// </summary>
        public static Recordset grsSelectProducts(ClientInfo oClientInfo, int lPage, int lPageSize, ref int lRecordCountTotal)
        {
            string sTable;
            string sCriteria;
            sTable = msGetTable(oClientInfo);
            sCriteria = msGetClause(oClientInfo);
            lRecordCountTotal = DataMethods.glGetDBCount(oClientInfo, sTable, sCriteria, "1", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            // Pages are ordered by product number, which keeps page boundaries stable between
            // calls with the same filter.
            return DataMethods.grsGetDBRecordsetPage(oClientInfo, lPage, lPageSize, "tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode", sTable, sCriteria, "", "tdProducts.ProductNumber", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
        }

        /// <summary>
        /// Variant capped at lTop rows; zero or a negative value adds no TOP clause and returns
        /// every match, as the first overload does.
        /// </summary>
        public static Recordset grsSelectProducts(ClientInfo oClientInfo, int lTop)
        {
            string sTable;
            string sCriteria;
            string sSQL = "SELECT";
            if (lTop > 0) sSQL += " TOP " + lTop;
            sSQL += " tdProducts.ProductID, tdProducts.ProductNumber, tdProducts.Matchcode FROM ";
            sTable = msGetTable(oClientInfo);
            sSQL += sTable;
            sCriteria = msGetClause(oClientInfo);
            sSQL += BasicFunctions.IIf(sCriteria.bIsNotNullOrEmpty(), " WHERE " + sCriteria, "");
            return DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSQL);
        }


        /// <summary>
        /// Entry point for running the stored operation; if the processing option matches none of
        /// the four cases, the method returns null, not an empty collection.
        /// </summary>
        public static Collection goChangeDiscountList(ClientInfo oClientInfo)
        {
            string sProcessingOption;
            int lDiscountListID;
            Collection colProgress = null;
            // Keeps the stored option value from character position 8 onward, and the switch below
            // compares that remainder with the operation names.
            sProcessingOption = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "SelectType", "optType").Mid(8);
            lDiscountListID = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "SelectType", "cboDiscountList").glCInt();
            // The unpaged overload is used, so the operation runs over every product that passes
            // the filter, not just one page.
            Recordset rsProducts = grsSelectProducts(oClientInfo);

            switch (sProcessingOption)
            {
                case "Change":
                    colProgress = moChangeDiscountList(oClientInfo, lDiscountListID, rsProducts);
                    break;
                case "Copy":
                    colProgress = moCopyDiscountList(oClientInfo, lDiscountListID, rsProducts);
                    break;
                case "Expand":
                    colProgress = moExpandDiscountList(oClientInfo, lDiscountListID, rsProducts);
                    break;
                case "CopyDiscounts":
                    colProgress = moCopyDiscountsToDiscountList(oClientInfo, lDiscountListID, rsProducts);
                    break;
            }

            return colProgress;
        }

        /// <summary>
        /// Recalculates each existing scale row of the given list in place, for every product in
        /// the recordset, and reports each successful update.
        /// </summary>
        private static Collection moChangeDiscountList(ClientInfo oClientInfo, int lDiscountListID, Recordset oProducts)
        {
            Recordset rsDiscount;
            Collection colProgress = new Collection();
            decimal cDiscount;
            bool bOverwriteScale;
            int lProductID;
            // Convert.ToInt16 throws for a stored change type that is not numeric, including an
            // empty one.
            int lChangeTypeDiscount = System.Convert.ToInt16(GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "cboChangeType"));
            bOverwriteScale = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "chkOverwriteScale") == "-1";

            // Only this path raises the GetProducts before-event, passing the products and list ID
            // so that a handler can swap in a different product recordset.
            DynamicObject oEventParams = new DynamicObject();
            oEventParams.set_Prop("Products", oProducts);
            oEventParams.set_Prop("DiscountListID", lDiscountListID);
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "FastChangeDiscountLists", "GetProducts", "", oEventParams);
            // The recordset is read back from the event parameters because a handler may have
            // replaced it; the loop below walks that returned object.
            oProducts = (Recordset)oEventParams.get_oProp("Products");

            while (!oProducts.EOF)
            {
                lProductID = oProducts.get_Fields("ProductID").lValue;
                // Sorting by Quantity processes and reports each product's scale rows from the
                // lowest quantity up.
                rsDiscount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdDiscountListProducts "
                    + " WHERE DiscountListID = " + lDiscountListID + " AND ProductID = " + lProductID + " ORDER BY Quantity");

                while (!rsDiscount.EOF)
                {
                    int lDiscountID = rsDiscount.get_Fields("DiscountID").lValue;
                    cDiscount = mcCalculateDiscount(oClientInfo,
                                                  rsDiscount.get_Fields("ProductID").lValue,
                                                  rsDiscount.get_Fields("Discount").cValue,
                                                  rsDiscount.get_Fields("Quantity").cValue,
                                                  lDiscountListID);
                    // Unless overwriting is ticked, only the quantity-0 base row takes the
                    // recalculated value, and all higher scale rows keep their stored discount.
                    // For example, rows at 0 and 10 units with 5% and 8% under change type 1 with
                    // value 2 become 7% and 8%.
                    if (!bOverwriteScale && rsDiscount.get_Fields("Quantity").cValue != 0)
                        cDiscount = rsDiscount.get_Fields("Discount").cValue;

                    // If the update throws, no progress line is added for that row and the loop
                    // goes on to the next row.
                    try
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdDiscountListProducts", "Discount=" + DataTypeFunctions.Str(cDiscount),
                                             "DiscountID=" + lDiscountID);
                        colProgress.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Dictionary.gsTranslate(oClientInfo, "Menge: ")
                                        + dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", rsDiscount.get_Fields("Quantity").cValue)
                                        + " - " + Dictionary.gsTranslate(oClientInfo, "Rabatt erfolgreich aktualisiert: ") + cDiscount + "%");
                    }
                    catch { }

                    rsDiscount.MoveNext();

                }

                oProducts.MoveNext();
            }

            return colProgress;
        }

        /// <summary>
        /// Creates a new list from the source list's header columns under the name entered in the
        /// dialog, then copies each selected product's scale rows into it with recalculated
        /// discounts.
        /// </summary>
        private static Collection moCopyDiscountList(ClientInfo oClientInfo, int lDiscountListID, Recordset oProducts)
        {
            Recordset rsDiscount;
            Collection colProgress = new Collection();
            string sDiscountListName = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "SelectType", "txtChangeName");
            bool bOverwriteScale;
            int lDiscountListIDNew;
            decimal cDiscount;
            int lDiscountID;
            int lProductID;
            int lChangeTypeDiscount = System.Convert.ToInt16(GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "cboChangeType"));
            bOverwriteScale = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "chkOverwriteScale") == "-1";
            // The new list ID is taken before the insert and is used below as the target of every
            // copied scale row.
            lDiscountListIDNew = RecordID.glGetNextRecordID(oClientInfo, "tdDiscountLists");
            // The INSERT…SELECT copies every header column except ID and description from the
            // source list, so validity dates, type and flags carry over unchanged.
            string sSQL = "INSERT INTO tdDiscountLists (DiscountListID, DiscountListDesc, ExternalDiscount, DiscountListType, ValidFrom, ValidTo, ActionDiscountList, BaseDiscountList, InActive) "
                + "SELECT " + lDiscountListIDNew + ", " + sDiscountListName.gs2Sql() + ", ExternalDiscount, DiscountListType, ValidFrom, ValidTo, ActionDiscountList, BaseDiscountList,InActive " +
                        " FROM tdDiscountLists WHERE DiscountListID = " + lDiscountListID;
            // A result of zero or less means no header row was inserted, for example when the
            // source list ID does not exist. Products are then not touched, and the only progress
            // entry is the bold error.
            if (DataMethods2.glDBExecute(oClientInfo, sSQL) <= 0)
            {
                colProgress.Add("<B>" + Dictionary.gsTranslate(oClientInfo, "Die Rabattliste konnte nicht angelegt werden.") + "</B>");
                return colProgress;
            }
            else
            {
                colProgress.Add(Dictionary.gsTranslate(oClientInfo, "Rabattliste wurde angelegt: ") + "&nbsp;" + sDiscountListName);
                while (!oProducts.EOF)
                {
                    lProductID = oProducts.get_Fields("ProductID").lValue;
                    rsDiscount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdDiscountListProducts "
                        + " WHERE DiscountListID = " + lDiscountListID + " AND ProductID = " + lProductID + " ORDER BY Quantity");

                    while (!rsDiscount.EOF)
                    {
                        cDiscount = mcCalculateDiscount(oClientInfo,
                                                      rsDiscount.get_Fields("ProductID").lValue,
                                                      rsDiscount.get_Fields("Discount").cValue,
                                                      rsDiscount.get_Fields("Quantity").cValue,
                                                      lDiscountListID);
                        // Each copied scale row gets a fresh record ID, so source and copy never
                        // share a DiscountID.
                        lDiscountID = RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts");

                        // Unlike the change routine, the original discount is kept here only for
                        // change types 0 and 3. With type 1 or 2 every row is recalculated even
                        // when overwriting is not ticked.
                        if (!bOverwriteScale && (lChangeTypeDiscount == 0 || lChangeTypeDiscount == 3) && rsDiscount.get_Fields("Quantity").cValue != 0)
                            cDiscount = rsDiscount.get_Fields("Discount").cValue;

                        // Quantity and VariantID are copied from the source row by its DiscountID,
                        // and only the discount value is replaced.
                        try
                        {
                            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountListProducts"
                          + "(DiscountID, DiscountListID, ProductID, Quantity, Discount, VariantID)"
                            + "SELECT " + lDiscountID + ", " + lDiscountListIDNew + ", ProductID, Quantity, "
                            + DataTypeFunctions.Str(cDiscount) + ",VariantID FROM tdDiscountListProducts "
                            + "WHERE DiscountID=" + rsDiscount.get_Fields("DiscountID").lValue);
                            colProgress.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Dictionary.gsTranslate(oClientInfo, "Menge: ")
                                     + dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", rsDiscount.get_Fields("Quantity").cValue)
                           + " - " + Dictionary.gsTranslate(oClientInfo, "Rabatt erfolgreich hinzugefügt: ") + cDiscount + "%");
                        }
                        catch { }

                        rsDiscount.MoveNext();

                    }

                    oProducts.MoveNext();
                }
            }
            return colProgress;
        }

        /// <summary>
        /// Adds a quantity-0 base row to the given list for each selected product that lacks one;
        /// products that already have it are skipped and get no progress line.
        /// </summary>
        private static Collection moExpandDiscountList(ClientInfo oClientInfo, int lDiscountListID, Recordset oProducts)
        {
            Collection colProgress = new Collection();
            bool bOverwriteScale,
                 bAddNullScale;
            decimal cDiscount;
            int lDiscountID;
            int lProductID;
            int lChangeTypeDiscount = System.Convert.ToInt16(GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "cboChangeType"));
            bOverwriteScale = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "chkOverwriteScale") == "-1";

            while (!oProducts.EOF)
            {
                lProductID = oProducts.get_Fields("ProductID").lValue;
                // The existence check is limited to quantity 0, so any higher scale rows a product
                // has do not count.
                bAddNullScale = !DataMethods.gbDBExists(oClientInfo, "DiscountID", "tdDiscountListProducts", "DiscountListID = " + lDiscountListID + " AND ProductID = " + lProductID + " AND Quantity = 0");

                if (bAddNullScale)
                {
                    // The base discount passed in is 0, so change type 0 or 3 yields the entered
                    // value, type 1 yields 0 plus the value, and type 2 yields 0. For example,
                    // type 2 with value 10 gives 0 × 110 / 100 = 0.
                    cDiscount = mcCalculateDiscount(oClientInfo,
                                                  lProductID,
                                                  0,
                                                  0,
                                                  lDiscountListID);
                    lDiscountID = RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts");

                    try
                    {
                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountListProducts"
                                                            + "(DiscountID, DiscountListID, ProductID, Quantity, Discount) "
                                                            + "VALUES (" + lDiscountID + ", " + lDiscountListID + ", " + lProductID + ", 0, " + DataTypeFunctions.Str(cDiscount) + ")");
                        colProgress.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Dictionary.gsTranslate(oClientInfo, "Menge: ")
                                        + dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", 0)
                              + " - " + Dictionary.gsTranslate(oClientInfo, "Rabatt erfolgreich hinzugefügt: ") + cDiscount + "%");
                    }
                    catch { }
                }
                oProducts.MoveNext();
            }

            return colProgress;
        }

        /// <summary>
        /// Copies the selected products' scale rows from the source list into a second list chosen
        /// in the dialog, replacing whatever rows those products had there.
        /// </summary>
        private static Collection moCopyDiscountsToDiscountList(ClientInfo oClientInfo, int lDiscountListID, Recordset oProducts)
        {
            Recordset rsDiscount = null;
            Collection colProgress = new Collection();
            bool bOverwriteScale;
            decimal cDiscount;
            int lDiscountID;
            int lProductID;
            int lChangeTypeDiscount = System.Convert.ToInt16(GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "cboChangeType"));
            bOverwriteScale = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "chkOverwriteScale") == "-1";
            int lDiscountListID2 = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "SelectType", "cboDiscountList2").glCInt();
            // A target of 0 means no list was chosen; the method returns at once with one bold
            // message and changes no data.
            if (lDiscountListID2 == 0)
            {
                colProgress.Add("<B>" + Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie die Rabattliste aus, in die die Rabatte übernommen werden sollen.") + "</B>");
                return colProgress;
            }
            else if (lDiscountListID2 == lDiscountListID)
            {
                // Copying a list onto itself is refused, because the delete below would wipe the
                // very rows that are about to be read.
                colProgress.Add("<B>" + Dictionary.gsTranslate(oClientInfo, "Bitte wählen Sie zum Übernehmen eine abweichende Rabattliste aus.") + "</B>");
                return colProgress;
            }
            else
            {
                while (!oProducts.EOF)
                {
                    lProductID = oProducts.get_Fields("ProductID").lValue;
                    // The target's rows for the product are deleted before the source is read and
                    // outside the try, so a product with no rows in the source list ends up with
                    // none in the target either.
                    DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", "ProductID=" + lProductID + " AND DiscountListID=" + lDiscountListID2);


                    rsDiscount = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT * FROM tdDiscountListProducts "
                        + " WHERE DiscountListID = " + lDiscountListID + " AND ProductID = " + lProductID + " ORDER BY Quantity");

                    while (!rsDiscount.EOF)
                    {
                        // The recalculation starts from each source row's own discount, so change
                        // types 1 and 2 adjust relative to the source list's values.
                        cDiscount = mcCalculateDiscount(oClientInfo,
                                                      lProductID,
                                                      rsDiscount["Discount"].cValue,
                                                      rsDiscount["Quantity"].cValue,
                                                      lDiscountListID2);
                        // A new record ID is taken per copied row; VariantID and Quantity come
                        // from the source row.
                        lDiscountID = RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts");

                        try
                        {
                            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountListProducts"
                                                                + "(DiscountID, DiscountListID, ProductID, Quantity, Discount, VariantID) "
                                                                + "VALUES (" + lDiscountID + ", " + lDiscountListID2 + ", " + lProductID + ", " + rsDiscount["Quantity"].cValue.gs2Sql() + ", " + cDiscount.gs2Sql() + "," + rsDiscount["VariantID"].lValue + ")");
                            colProgress.Add(oProducts.get_Fields("ProductNumber").sValue + " - " + Dictionary.gsTranslate(oClientInfo, "Menge: ")
                                                + dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gsFormatUnit(oClientInfo, lProductID, "", rsDiscount.get_Fields("Quantity").cValue)
                                    + " - " + Dictionary.gsTranslate(oClientInfo, "Rabatt erfolgreich hinzugefügt: ") + cDiscount + "%");
                        }
                        catch { }
                        rsDiscount.MoveNext();
                    }

                    oProducts.MoveNext();
                }
            }
            return colProgress;
        }


        /// <summary>
        /// Derives a new discount from an existing one using the change type, value and surcharge
        /// stored in the ChangeDiscounts dialog. The product, quantity and list ID parameters take
        /// no part in the arithmetic.
        /// </summary>
        private static decimal mcCalculateDiscount(ClientInfo oClientInfo, int lProductID, decimal cDiscount, decimal cQuantity, int lDiscountListID)
        {
            string sValue,
                   sSurcharge,
                   sProcessingOption,
                   sType;
            decimal cDiscountNew = 0;

            sSurcharge = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "txtSurcharge");
            sType = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "cboDiscountType");
            sProcessingOption = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "cboChangeType");
            sValue = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "txtValue");

            // Change type 3 takes its value from the surcharge field instead of the value field,
            // then behaves exactly like type 0.
            if (System.Convert.ToInt16(sProcessingOption) == 3)
                sValue = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "ChangeDiscounts", "txtSurcharge");

            decimal cValue = 0;
            // An empty value field leaves cValue at 0, so type 0 sets discounts to 0 and type 1
            // leaves them unchanged.
            if (sValue.bIsNotNullOrEmpty()) cValue = sValue.gcCCur();

            // Any change type outside 0 to 3 falls through and returns 0.
            switch (System.Convert.ToInt16(sProcessingOption))
            {
                case 0:
                case 3:
                    cDiscountNew = cValue;
                    break;
                case 1:
                    cDiscountNew = cDiscount + cValue;
                    break;
                case 2:
                    // Type 2 scales the discount by a percentage. For example, a 10% discount with
                    // value 20 gives 10 × 120 / 100 = 12%, and value −50 gives 5%.
                    cDiscountNew = cDiscount * (cValue + 100) / 100;
                    break;
            }

            return cDiscountNew;
        }

       
        /// <summary>
        /// Returns the FROM part of the product query: tdProducts alone, or joined to
        /// tdWebshopProducts when the dialog asks for webshop products only.
        /// </summary>
        private static string msGetTable(ClientInfo oClientInfo)
        {
            string sDialogConfig = ClientValues.gsGetClientValue(oClientInfo, "fastchange_discountlistsSelectProducts", "");
            XmlDocument oDialogConfig = new XmlDocument();
            // If the stored dialog XML cannot be loaded, for example when nothing was stored, the
            // plain product table is used with no join.
            if (!oDialogConfig.loadXML(sDialogConfig)) return "tdProducts";
            sDialogConfig = oDialogConfig.selectSingleNode("//Call/Params/DlgParams").xml;

            bool bChkWebshopOnly = XmlFunctions.gsGetXMLText(sDialogConfig, "chkWebshopOnly", "").gbCBool();
            string sTable = "tdProducts";

            // The inner join drops every product that has no tdWebshopProducts row.
            if (bChkWebshopOnly)
                sTable += " inner join tdWebshopProducts on tdWebshopProducts.ProductID = tdProducts.ProductID";

            return sTable;
        }

        /// <summary>
        /// Builds the WHERE condition for the product selection from the stored filter dialog. Each
        /// filter is ANDed onto the clause, and the entity permission clause is always added last.
        /// </summary>
        private static string msGetClause(ClientInfo oClientInfo)
        {
            string sClauseDiscountList = "";
            string sClause = "";
            string sPattern;
            string sValue;
            decimal cValue;
            XmlDocument oDialogConfig = new XmlDocument();
            string sDialogConfig = ClientValues.gsGetClientValue(oClientInfo, "fastchange_discountlistsSelectProducts", "");
            // Without a readable dialog configuration only the permission clause is applied,
            // and every product the user may access is selected.
            if (!oDialogConfig.loadXML(sDialogConfig)) return dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            try
            {
                // If the DlgParams node cannot be read, sDialogConfig keeps the whole stored XML,
                // and the field lookups below run against that.
                sDialogConfig = oDialogConfig.selectSingleNode("//Call/Params/DlgParams").xml;
            }
            catch { }

            // Re-reads the processing option the same way goChangeDiscountList does, because the
            // discount-list restriction depends on it.
            string sProcessingOption = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "SelectType", "optType").Mid(8);
            string sDiscountList = GetParameter.gsGetStoredValue(oClientInfo, "fastchange_discountlists", "SelectType", "cboDiscountList");

            // Each pattern entry pairs a dialog field name with a condition template in which $1
            // stands for that field's value; entries are separated by semicolons.
            sPattern = "txtProductNumberFromExt:tdProducts.ProductNumber>='$1';" +
                       "txtProductNumberToExt:tdProducts.ProductNumber<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sDialogConfig));

            sPattern = "cboProductStates:tdProducts.ProductState='$1'";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sDialogConfig));

            sPattern = "txtMainSuppliersFrom:tdProducts.MainSupplier>='$1';" +
                       "txtMainSuppliersTo:tdProducts.MainSupplier<='$1';";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sDialogConfig));

            // For these options, products must already have at least one row in the chosen list.
            // Expand is not included, so it can reach products that have no rows in that list yet.
            if (sProcessingOption == "Change" || sProcessingOption == "Copy" || sProcessingOption == "Convert" || sProcessingOption == "CopyDiscounts")
                sClauseDiscountList = "DiscountListID = " + sDiscountList.glCInt();

            // The discount and quantity range conditions are added to the same subquery, so a
            // single scale row must meet all of them together with the list restriction.
            sValue = XmlFunctions.gsGetXMLText(sDialogConfig, "txtDiscountFrom", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                cValue = sValue.gcCCur();
                sClauseDiscountList = DataTools.gsClauseAnd(sClauseDiscountList, "tdDiscountListProducts.Discount>=" + DataTypeFunctions.Str(cValue));
            }

            sValue = XmlFunctions.gsGetXMLText(sDialogConfig, "txtDiscountTo", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                cValue = sValue.gcCCur();
                sClauseDiscountList = DataTools.gsClauseAnd(sClauseDiscountList, "tdDiscountListProducts.Discount<=" + DataTypeFunctions.Str(cValue));
            }

            sValue = XmlFunctions.gsGetXMLText(sDialogConfig, "txtQuantityFrom", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                cValue = sValue.gcCCur();
                sClauseDiscountList = DataTools.gsClauseAnd(sClauseDiscountList, "tdDiscountListProducts.Quantity>=" + DataTypeFunctions.Str(cValue));
            }

            sValue = XmlFunctions.gsGetXMLText(sDialogConfig, "txtQuantityTo", "");
            if (sValue.bIsNotNullOrEmpty())
            {
                cValue = sValue.gcCCur();
                sClauseDiscountList = DataTools.gsClauseAnd(sClauseDiscountList, "tdDiscountListProducts.Quantity<=" + DataTypeFunctions.Str(cValue));
            }

            // For example, Change on list 4 with a discount-from of 5 selects products that have a
            // row in list 4 whose discount is at least 5.
            if (sClauseDiscountList.bIsNotNullOrEmpty())
                sClause = DataTools.gsClauseAnd(sClause, "(tdProducts.ProductID IN (SELECT ProductID FROM tdDiscountListProducts WHERE " + sClauseDiscountList + "))");

            // A product group filter matches that group alone, unless the sub-groups box is
            // ticked.
            String sProductGroup = XmlFunctions.gsGetXMLText(sDialogConfig, "txtProductGroup", "");
            if (sProductGroup.bIsNotNullOrEmpty())
            {
                // Only the exact value "-1" counts as ticked; any other value matches the group by
                // exact name.
                if (XmlFunctions.gsGetXMLText(sDialogConfig, "chkSubGroups", "") != "-1")
                    sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                else
                {
                    // With sub-groups, the group's stored tree value is used as a LIKE prefix, so
                    // every group whose tree begins with it is matched. If no tree is found, the
                    // filter falls back to the exact group name.
                    String sTree = DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName=" + sProductGroup.gs2Sql());
                    if (sTree.bIsNotNullOrEmpty())
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup IN (SELECT ProductGroupName FROM tdProductGroups WHERE ProductGroupTree LIKE " + (sTree + "%").gs2Sql() + ")");
                    else
                        sClause = DataTools.gsClauseAnd(sClause, "tdProducts.ProductGroup=" + sProductGroup.gs2Sql());
                }
            }

            // A catalog value that is empty or not numeric gives 0 here, and then no catalog
            // filter is applied.
            int lProductCatalog = XmlFunctions.gsGetXMLText(sDialogConfig, "txtProductCatalog", "").glCInt();
            if (lProductCatalog != 0)
            {
                // Without sub-catalogs, the product must be linked directly to this catalog in
                // tdProductCatalogProducts.
                if (XmlFunctions.gsGetXMLText(sDialogConfig, "chkSubCatalogs", "") != "-1")
                    sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp " +
                                                  "WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProductCatalog + ")");
                else
                {
                    // With sub-catalogs, a product qualifies if it is linked to any catalog whose
                    // tree starts with this catalog's tree. An empty tree falls back to the
                    // direct-link test.
                    String sTree = DataMethods.gsGetDBValue(oClientInfo, "CatalogTree", "tdProductCatalogs", "CatalogID=" + lProductCatalog);
                    if (sTree.bIsNullOrEmpty())
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp " +
                                                  "WHERE tdProducts.ProductID=pcp.ProductID AND pcp.CatalogID=" + lProductCatalog + ")");
                    else
                        sClause = sClause.gsClauseAnd(" EXISTS(SELECT * FROM tdProductCatalogProducts pcp " +
                                                         " INNER JOIN tdProductCatalogs pc ON pcp.CatalogID=pc.CatalogID " +
                                                         " WHERE tdProducts.ProductID=pcp.ProductID AND pc.CatalogID IN " +
                                                         "    (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogTree LIKE " + (sTree + "%").gs2Sql() + "))");
                }
            }

            // The import value is inserted without quotes, unlike the other patterns, so it is
            // compared as a number.
            sPattern = "cboImports:tdProducts.FromImport=$1;";
            sClause = DataTools.gsClauseAnd(sClause, XmlFunctions.gsBuildClauseFromXML(sPattern, sDialogConfig));

            // Applied after all other filters, so no dialog setting can widen the selection beyond
            // what the user is permitted to see.
            String sPermissionClause = dorrador.Sys.Permissions.EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "Products");
            sClause = sClause.gsClauseAnd(sPermissionClause);


            return sClause;
        }
    }
}
