/*
 * Saves per-product discounts for discount lists into tdDiscountListProducts from an XML document
 * of numbered form fields. It handles two layouts: one list with a row per product, or one product
 * with a row per discount list. Both public methods parse the XML, open a transaction, walk the
 * numbered rows, hand each filled row to mSaveProduct and return the commit result. mSaveProduct
 * reads the row's single discount and its quantity scale string, rewrites the scale rows, keeps
 * one base row with Quantity 0, stamps the product's change fields and raises an after-event.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Base.Updates.General;

namespace dorrador.FrontendApp.AspSalesTools
{

    // Tabelle : DiscountLists (Bsp. GH A)
    // Tabelle : DiscountListProducts (aus ASP.DiscountListDiscounts kann man sehen wie der Prozess verläuft (Bsp. unter ASP.DiscountListDiscounts)

    /// <summary>
    /// Prozess zum hinzufügen der Rabatte für die zugehörigen Rabattliste 
    /// </summary>
    public class DiscountListDiscT
    {
        // Rabattsaetze eintragen

        // Werte eintragen
        /// <summary>
        /// Updatet die Rabatte für eine Rabattliste 
        /// </summary>
        /// <param name="oClientInfo">Datenverbindung und Benutzerinformationen</param>
        /// <param name="lDiscountList">Lfd.Nummer der Rabattliste</param>
        /// <param name="sXmlValues">Xml-String mit den Formularfeldern</param>
        /// <returns>Bool ob die Aktion funktioniert hat</returns>
        public static bool gbUpdateDiscountListDiscounts(ClientInfo oClientInfo, int lDiscountList, string sXmlValues)
        {
            int lCount, lProduct, lOldProduct, lDiscountID;

            // A list id of 0 is rejected before any parsing or database work, so no transaction is
            // opened.
            if (lDiscountList == 0) return false;

            XmlDocument oValues = new XmlDocument();
            // A parse failure is logged with the parser's reason and returns false; the
            // transaction is opened only after this check.
            if (!oValues.loadXML(sXmlValues))
            {
                oClientInfo.LogSysEvent("DiscountListDiscountsT: error parsing Values: " + oValues.parseError.reason);
                return false;
            }

            // The number of form rows comes from the general property PriceMatrixScaleCount; when
            // that yields 0 the form is taken to have 10 rows, fields _R0 to _R9.
            int lScaleCount = GeneralProperties.glGetGeneralProperty(
                oClientInfo,
                "PriceMatrixScaleCount");

            if (lScaleCount == 0)
                lScaleCount = 10;

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

            XmlNode oRoot = oValues.documentElement;
            for (lCount = 0; lCount <= lScaleCount - 1; lCount++)
            {
                // Produkt uebernehmen
                lProduct = 0;
                // If reading or converting the field throws, the empty catch leaves lProduct at 0,
                // which marks the row as empty.
                try { lProduct = DataTypeFunctions.glCInt(oRoot.selectSingleNode("txtProductID_R" + lCount.ToString()).text); } catch { }

                // Schon vorhandenes Produkt holen
                lDiscountID = 0;
                // A nonzero discount id is used to look up which product this form row held in the
                // database before the edit.
                try { lDiscountID = DataTypeFunctions.glCInt(oRoot.selectSingleNode("txtDiscountID_R" + lCount.ToString()).text); } catch { }

                lOldProduct = 0;
                // The stored product is read so that a replaced or cleared product number can be
                // detected.
                if (lDiscountID != 0)
                    lOldProduct = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdDiscountListProducts", "DiscountID=" + lDiscountID.ToString());

                // Zeile nur bearbeiten wenn es auch eine Produktnummer gibt
                if (lProduct != 0)
                {
                    // When the row's product was replaced, all rows of the previous product in
                    // this list are deleted, scales included, before the new one is saved.
                    // Example: stored product 17, form shows 23, so the rows of 17 in this list go
                    // and mSaveProduct then writes 23.
                    if ((lOldProduct != 0) && (lProduct != lOldProduct))
                        // Beim Produktwechsel altes Produkt loeschen
                        DataMethods2.glDBDelete(oClientInfo, "tdDiscountlistproducts", 
                            "ProductID=" + lOldProduct.ToString() 
                            + " AND DiscountListID=" + lDiscountList.ToString());

                    // Passendes Produkt suchen oder neu anlegen
                    mSaveProduct(oClientInfo, ref oRoot, lCount, lProduct, lDiscountList);
                }
                else
                    if (lOldProduct != 0)           // Hat die Zeile ein Produkt in der DB, dann loeschen
                    DataMethods2.glDBDelete(oClientInfo, "tdDiscountlistproducts", 
                            "ProductID=" + lOldProduct.ToString() 
                            + " AND DiscountListID=" + lDiscountList.ToString());
            }

            // The method's return value is the commit's outcome.
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }

        /// <summary>
        /// Updatet die Rabatte für ein einzelnes Produkt anhand einer Rabattliste
        /// </summary>
        /// <param name="oClientInfo">Datenverbindung und Benutzerinformationen</param>
        /// <param name="lProduct">Lfd.Nr des Produktes</param>
        /// <param name="sXmlValues">Xml-String mit den Formularfeldern</param>
        /// <returns>Bool ob die Aktion funktioniert hat</returns>
        public static bool gbUpdateProductDiscounts(ClientInfo oClientInfo, int lProduct, string sXmlValues)
        {
            // lDiscountlist is reset for every row, so a row with no readable list id is skipped.
            int lCount, lCountMax, lDiscountlist = 0;

            // Product 0 is rejected before parsing, so no transaction is opened.
            if (lProduct == 0) return false;

            XmlDocument oValues = new XmlDocument();
            if (!oValues.loadXML(sXmlValues))
            {
                oClientInfo.LogSysEvent("DiscountListDiscountsT: error parsing Values: " + oValues.parseError.reason);
                return false;
            }

            // In this layout the rows sit under txtXmlMasterPage5/DlgParams inside the document
            // element, not directly under it as in gbUpdateDiscountListDiscounts.
            XmlNode oRoot = oValues.documentElement.selectSingleNode("txtXmlMasterPage5/DlgParams");
            // Without that node there is nothing to save; false is returned before the transaction
            // starts.
            if (oRoot == null)
            {
                oClientInfo.LogSysEvent("DiscountListDiscountsT: error parsing Values2: " + oValues.parseError.reason);
                return false;
            }

            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);

            // Hoechesten Zeilenwert geben
            lCountMax = DataMethods.glGetDBCount(oClientInfo, "tdDiscountLists", "InActive=0");

            // Rows are numbered by the count of active discount lists (InActive=0). With 5 active
            // lists, fields _R0 to _R4 are read and any further form rows are ignored.
            for (lCount = 0; lCount <= lCountMax - 1; lCount++)
            {
                // DiscountListId uebernehmen
                lDiscountlist = 0;
                // Each row carries a discount list id, while the product id is the parameter and
                // is the same for every row.
                try { lDiscountlist = DataTypeFunctions.glCInt(oRoot.selectSingleNode("txtDiscountListID_R" + lCount.ToString()).text); } catch { }

                // Zeile nur bearbeiten wenn es auch eine Produktnummer gibt
                if (lDiscountlist != 0)
                {
                    // Passendes Produkt suchen oder neu anlegen
                    mSaveProduct(oClientInfo, ref oRoot, lCount, lProduct, lDiscountlist);
                }
            }

            // Transaktion abschließen
            return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
        }

        /// <summary>
        /// Updatet die Rabatte anhand einer einzelnen Rabattliste für ein Produkt 
        /// </summary>
        /// <param name="oClientInfo">Datenverbindung und Benutzerinformationen</param>
        /// <param name="oRoot">Xml-Knoten mit den Formularfeldern</param>
        /// <param name="lRow">Nr. der AUftragszeile</param>
        /// <param name="lProduct">Lfd.Nr des Produktes</param>
        /// <param name="lDiscountList">Lfd.Nr.der Rabattliste</param>
        private static void mSaveProduct(ClientInfo oClientInfo, ref XmlNode oRoot, int lRow, int lProduct, int lDiscountList)
        {
            // A field that cannot be read leaves these strings empty, which the checks below treat
            // as no single discount and no scale.
            string sDiscount = "";
            string sDiscountScale = "", sDummy;
            string sSql;
            string[] sDiscountScaleDummy, sDummyArr;
            int lScale;
            decimal fVariant, fDiscount, fOldDiscount;
            bool bChangeLogWithValues = false;


            // Decides whether discount changes go to the change history with old and new values;
            // it is read once per saved row.
            bChangeLogWithValues = ChangeLogMethods.gbChangeLogWithValues(oClientInfo, 2000);

            // fOldDiscount stays 0 unless an existing base row is updated below, and it is passed
            // to the after-event either way.
            fOldDiscount = 0;
            try { sDiscount = oRoot.selectSingleNode("txtDiscount_R" + lRow.ToString()).text; } catch { }
            try { sDiscountScale = oRoot.selectSingleNode("txtDiscountScale_R" + lRow.ToString()).text; } catch { }
            if (DataTypeFunctions.IsNumeric(sDiscount)) fDiscount = DataTypeFunctions.gcCCur(sDiscount);

            // sDummy selects every row of this list and product with VariantID 0, both the base
            // row and all scale rows.
            sDummy = "DiscountListID=" + lDiscountList.ToString()
                + " AND ProductID=" + lProduct.ToString() + " AND VariantID=0";

            // Both fields empty means the row was cleared: every stored row for the pair is
            // deleted and no event is raised.
            if ((sDiscount.bIsNullOrEmpty() && sDiscountScale.bIsNullOrEmpty()))
            {
                DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", sDummy);
                return;
            }

            // A scale value of N leaves stored scale rows untouched. With no single discount and
            // no stored scale rows (Quantity<>0) the pair is deleted; if scale rows exist,
            // processing goes on with the base row.
            if ((sDiscount.bIsNullOrEmpty()) && (sDiscountScale == "N"))
            {
                if (DataMethods.gbDBExists(oClientInfo, "ProductID", "tdDiscountListProducts", sDummy + " AND Quantity<>0") == false)
                {
                    DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts", sDummy);
                    return;
                }
            }

            // Löschen der Staffeln, für neu Einträge oder Overflow 
            if (sDiscountScale != "N")
            {
                // Any scale value other than N replaces the scales: existing scale rows are
                // deleted first, so an empty scale string simply removes them.
                DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts",
                    "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProduct.ToString() + " AND Quantity<>0 AND VariantID=0");

                // Staffeln wieder anlegen
                if (sDiscountScale.bIsNotNullOrEmpty())
                {
                    // The scale string is a #-separated list of quantity;discount pairs. Example:
                    // "10;5#50;7.5" inserts Quantity 10 with Discount 5 and Quantity 50 with
                    // Discount 7.5.
                    sDiscountScaleDummy = StringFunctions.Split(sDiscountScale, "#");
                    for (lScale = 0; lScale <= BasicFunctions.UBound(sDiscountScaleDummy); lScale++)
                    {
                        sDummyArr = StringFunctions.Split(sDiscountScaleDummy[lScale], ";");
                        // Entries with fewer than two parts are skipped, and a non-numeric part is
                        // stored as 0. An entry with quantity 0 is still inserted and then has
                        // Quantity 0 like a base row, so the count below includes it.
                        if (sDummyArr == null || sDummyArr.Length < 2) continue;
                        fDiscount = 0;
                        fVariant = 0;
                        if (DataTypeFunctions.IsNumeric(sDummyArr[1]))
                            fDiscount = DataTypeFunctions.gcCCur(sDummyArr[1]);
                        if (DataTypeFunctions.IsNumeric(sDummyArr[0]))
                            fVariant = DataTypeFunctions.gcCCur(sDummyArr[0]);

                        // Each scale row takes its key from RecordID.glGetNextRecordID for
                        // tdDiscountListProducts.
                        sSql = "INSERT INTO tdDiscountListProducts(DiscountID,DiscountListID,ProductID,Quantity,Discount)" +
                                " VALUES(" +
                                RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts") + "," +
                                lDiscountList.ToString() + "," +
                                lProduct.ToString() + "," +
                                DataTypeFunctions.Str(fVariant) + "," +
                                DataTypeFunctions.Str(fDiscount) +
                                ")";
                        DataMethods2.glDBExecute(oClientInfo, sSql);
                    }

                }

            }

            // This count runs after the scales are rewritten. With more than one base row
            // (Quantity 0) all are deleted, and because lCountOther stays above 1 the else branch
            // inserts one fresh row. Example: 2 duplicate base rows are both deleted, then one is
            // inserted.
            int lCountOther = DataMethods.glGetDBCount(oClientInfo, "tdDiscountListProducts",
                "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProduct.ToString() + " AND Quantity=0 AND VariantID=0");
            if (lCountOther > 1)
                DataMethods2.glDBDelete(oClientInfo, "tdDiscountListProducts",
                    "DiscountListID=" + lDiscountList.ToString() + " AND ProductID=" + lProduct.ToString() + " AND Quantity=0 AND VariantID=0");

            // The discount is converted again from the raw text, replacing whatever the scale loop
            // left in fDiscount.
            fDiscount = DataTypeFunctions.gcCCur(sDiscount);

            // With exactly one base row it is updated in place, and its old value is read first
            // for the history and the event.
            if (lCountOther == 1)
            {

                // Updaten
                fOldDiscount = DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdDiscountListProducts", "DiscountListID=" + lDiscountList.ToString() +
                    " AND ProductID=" + lProduct.ToString() + " AND Quantity=0 AND VariantID=0");

                // A history entry is written only when the value changes, labelled with the list's
                // description.
                if (bChangeLogWithValues == true)
                {
                    // Soll die kpl. Einträge in der Aenderungshistorie existieren
                    if (fOldDiscount != fDiscount)
                    {
                        string sDiscountListDesc = DataMethods.gsGetDBValue(oClientInfo, "DiscountListDesc",
                            "tdDiscountLists", "DiscountListID=" + lDiscountList.ToString());

                        ChangeLogMethods.gbWriteChangeLogChange(oClientInfo,
                                                        "Products", lProduct.ToString(), "",
                                                        "Einzelrabatt " + sDiscountListDesc,
                                                        StringFunctions.Format(fOldDiscount, "0.00##"), StringFunctions.Format(fDiscount, "0.00##"));
                    }
                }

                DataMethods2.glDBUpdate(oClientInfo, "tdDiscountListProducts",
                    "Discount=" + DataTypeFunctions.Str(fDiscount), "DiscountListID=" + lDiscountList.ToString() +
                    " AND ProductID=" + lProduct.ToString() + " AND Quantity=0 AND VariantID=0");

                // The product's ChangeDate and ChangeUser are stamped only on a real change,
                // whereas the insert branch below always stamps them.
                if (fOldDiscount != fDiscount)
                {
                    sSql = " ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
                    sSql += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sSql, "ProductID=" + lProduct.ToString());
                }
            }
            else
            {
                // fDiscount zeigt auf einen neuen Satz
                if (bChangeLogWithValues == true)
                {
                    // Soll die kpl. Einträge in der Aenderungshistorie existieren
                    string sDiscountListDesc = DataMethods.gsGetDBValue(oClientInfo, "DiscountListDesc",
                        "tdDiscountLists", "DiscountListID=" + lDiscountList.ToString());
                    // A new base row has no previous value, so the history entry gets an empty old
                    // value.
                    ChangeLogMethods.gbWriteChangeLogChange(oClientInfo,
                                                    "Products", lProduct.ToString(), "",
                                                    "Einzelrabatt " + sDiscountListDesc,
                                                    "", StringFunctions.Format(fDiscount, "0.00##"));
                }

                // The base row is inserted with Quantity 0, which is what the count and update
                // above match on.
                sSql = "INSERT INTO tdDiscountListProducts(DiscountID,DiscountListID,ProductID,Quantity,Discount)" +
                        " VALUES(" +
                        RecordID.glGetNextRecordID(oClientInfo, "tdDiscountListProducts") + "," +
                        lDiscountList.ToString() + "," +
                        lProduct.ToString() + ",0," +
                        DataTypeFunctions.Str(fDiscount) +
                        ")";
                DataMethods2.glDBExecute(oClientInfo, sSql);

                sSql = " ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now);
                sSql += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sSql, "ProductID=" + lProduct.ToString());
            }

            // The after-event gets the product, the list, the new and old discount and the raw
            // scale string; it is not raised when the method returned early.
            DynamicObject oAfterParams = new DynamicObject();
            oAfterParams.set_Prop("ProductID", lProduct);
            oAfterParams.set_Prop("DiscountListID", lDiscountList);
            oAfterParams.set_Prop("Discount", fDiscount);
            oAfterParams.set_Prop("OldDiscount", fOldDiscount);
            oAfterParams.set_Prop("DiscountScale", sDiscountScale);

            SysEvents.gbRaiseAfterEventObject(
                oClientInfo, "DiscountListDiscounts", "SaveProductDiscount", "", oAfterParams);
        }
    }
}
