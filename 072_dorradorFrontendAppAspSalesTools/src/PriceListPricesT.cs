/*
 * Saves per-price-list product prices that arrive as an XML string of form fields.
 * gbUpdatePriceListPrices edits up to ten product rows of one price list. gbUpdateProductPrices
 * edits one product's price in each active price list the user has permission to see. Both open a
 * transaction and call mSaveProduct for each filled row. mSaveProduct keeps a base price row
 * (Quantity=0) and optional quantity-scale rows in tdPriceListProducts, writes the change log,
 * stamps the product's ChangeDate/ChangeUser and raises an after-event.
 */
using dorrador.BusinessTasks.Base;
using dorrador.BusinessTasks.Base.Updates.General;

using System;

using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;




using System.Collections.Concurrent;

using PublicEnums = dorrador.Sys.Data.PublicEnums;
using ProductRID = dorrador.BusinessTasks.Base.RecordIDs.RecordIDsStdEnums.wfStdRecordIDEnum;




namespace dorrador.FrontendApp.AspSalesTools
{
    public class PriceListPricesT
    {
        /// <summary>
        /// Reads the fields txtProductID_R{n}, txtPriceID_R{n}, txtPrice_R{n} and
        /// txtPriceScale_R{n} from the document element. It returns false without touching the
        /// database when the price list is 0 or the XML does not parse.
        /// </summary>
        public static bool gbUpdatePriceListPrices(ClientInfo oClientInfo, int lPriceList, string sXmlValues)
        {
            // This check runs before parsing, so no transaction is opened for it.
            if (lPriceList == 0)
                return false;

            XmlDocument oParam = new Sys.Xml.XmlDocument();
            // A parse failure is logged and returns false before gbBeginTrans, so there is no
            // transaction to roll back.
            if (!oParam.loadXML(sXmlValues))
            {
                oClientInfo.LogSysEvent("PriceListPricesT: error parsing Values: " + oParam.parseError.reason);
                return false;
            }


            // The transaction covers every row, so a successful commit writes all ten rows
            // together; if a row throws, the transaction is rolled back.
            oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
            try
            {

            int lDBProdID;
            int lProdID;
            int lRow;


            XmlNode oRoot = oParam.documentElement;

            // The form always has rows R0 to R9, so the count is fixed here rather than taken from
            // the XML.
            for (lRow = 0; lRow <= 9; lRow++)
            {
                lProdID = 0;
                // Any exception while reading or converting the field leaves lProdID at 0, which
                // marks the row as having no product.
                try { lProdID = DataTypeFunctions.glCInt(oRoot.selectSingleNode("txtProductID_R" + lRow.ToString()).text); }
                catch { }

                int lPriceID = 0;
                int lPriceListProdID = 0;
                try { lPriceID = DataTypeFunctions.glCInt(oRoot.selectSingleNode("txtPriceID_R" + lRow).text); }
                catch { }

                lPriceListProdID = 0;
                // A non-zero PriceID marks a row that was loaded from the database. Its stored
                // ProductID is looked up, with 0 as the default when no row matches.
                if (lPriceID != 0)
                    lPriceListProdID = DataMethods.glGetDBValue(oClientInfo, "ProductID", "tdPriceListProducts", "PriceID=" + lPriceID, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

                if (lProdID != 0)
                {

                    // changed product in a saved entry ?
                    // change entry in database
                    if (lPriceListProdID != 0 && lProdID != lPriceListProdID)
                        DataMethods2.glDBDelete(oClientInfo, "tdpricelistproducts", "ProductID=" + lPriceListProdID + " AND PriceListID=" + lPriceList);


                    // mSaveProduct reads this row's price and scale fields through the same oRoot
                    // and row index.
                    mSaveProduct(oClientInfo, ref oRoot, lRow, lProdID, lPriceList);
                }
                else
                {
                    // The product field was cleared on a row that had been saved, so the stored
                    // product is removed from the price list. A row that is empty in both fields
                    // is skipped.
                    if (lPriceListProdID != 0)
                        DataMethods2.glDBDelete(oClientInfo, "tdpricelistproducts", "ProductID=" + lPriceListProdID + " AND PriceListID=" + lPriceList);
                }
            }

            // The method's result is the result of the commit.
            return (oClientInfo.oDataConn.gbCommitTrans(oClientInfo)); 
            }
            catch (Exception)
            {
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                // A bare throw keeps the original stack trace after the rollback.
                throw;
            }
        }


        /// <summary>
        ///  a product's default price may be change in each pricelist
        /// </summary>
        public static bool gbUpdateProductPrices(ClientInfo oClientInfo, int lProduct, string sXmlValues)
        {
            try
            {
                // These early returns happen before gbBeginTrans, while still inside the try.
                if (lProduct == 0)
                    return false;

                XmlDocument oParam = new Sys.Xml.XmlDocument();
                if (!oParam.loadXML(sXmlValues))
                {
                    oClientInfo.LogSysEvent("PriceListPricesT: error parsing Values: " + oParam.parseError.reason);
                    return false;
                }


                // For this dialog the row fields sit under txtXmlMasterPage4/DlgParams and not
                // directly under the document element.
                XmlNode oRoot = oParam.documentElement.selectSingleNode("txtXmlMasterPage4/DlgParams");
                if (oRoot == null)
                {
                    oClientInfo.LogSysEvent("PriceListPricesT: error parsing Values2: " + oParam.parseError.reason);
                    return false;
                }


                int lPriceListID;
                int lCount;
                int lRow;
                string sClause = "InActive=0";
                // The user's entity permission clause for PriceLists is added to the InActive=0
                // filter only when it is not empty.
                string sPermissionClause = EntityPermissions.gsGetEntityPermissionClause(oClientInfo, "PriceLists", "");
                if (sPermissionClause.bIsNotNullOrEmpty())
                    sClause = DataTools.gsClauseAnd(sClause, sPermissionClause);

                oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
                // The number of active, permitted price lists sets how many rows are read. For
                // example, a count of 4 reads txtPriceListID_R0 to txtPriceListID_R3.
                lCount = DataMethods.glGetDBCount(oClientInfo, "tdPriceLists", sClause);
                for (lRow = 0; lRow <= lCount - 1; lRow++)
                {
                    lPriceListID = (DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLSubNodeText(oRoot, "txtPriceListID_R" + lRow.ToString(), "")));
                    // A row whose price list ID is missing or converts to 0 is skipped.
                    if (lPriceListID != 0)
                        mSaveProduct(oClientInfo, ref oRoot, lRow, lProduct, lPriceListID);
                }

                return (oClientInfo.oDataConn.gbCommitTrans(oClientInfo));
            }
            catch (Exception ex)
            {
                // Every exception is logged and the transaction is rolled back before the
                // exception is thrown again.
                oClientInfo.LogSysEvent("Error in gbUpdateProductPrices: " + ex.Message);
                oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw ex;
            }
        }

        /// <summary>
        /// Writes the base price and scale rows of one product in one price list from row lRow of
        /// oRoot. It runs inside the caller's transaction. An empty price and empty scale delete
        /// all of the product's rows there. A scale of "N" keeps the existing scale rows. Any other
        /// scale replaces them.
        /// </summary>
        private static void mSaveProduct(ClientInfo oClientInfo, ref XmlNode oRoot, int lRow, int lProduct, int lPriceList)
        {
            string sPrice = "";
            string sScale = "";
            string sWhere;
            string sSQL;

            string[] Prices;
            string[] Quantity;

            int lCount;
            decimal cPrice, cQty;
            decimal cOldPrice = 0;
            try
            {
                // A missing node leaves the field empty, because the exception is swallowed.
                sPrice = oRoot.selectSingleNode("txtPrice_R" + lRow).text;
            }
            catch { }
            try
            {
                sScale = oRoot.selectSingleNode("txtPriceScale_R" + lRow).text;
            }
            catch { }

            if (DataTypeFunctions.IsNumeric(sPrice)) cPrice = DataTypeFunctions.gcCCur(sPrice);

            // Change-log entries are written only when change logging with values is enabled for
            // the Products record type.
            bool bAddChgLog = ChangeLogMethods.gbChangeLogWithValues(oClientInfo, (int)dorrador.BusinessTasks.Base.RecordIDs.RecordIDsStdEnums.wfStdRecordIDEnum.Products);
            // Only rows without a variant (VariantID=0) are touched through sWhere.
            sWhere = "PriceListID=" + lPriceList + " AND ProductID=" + lProduct + " AND VariantID=0";

            if (sPrice.bIsNullOrEmpty() && sScale.bIsNullOrEmpty())
            {
                // price deleted
                DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", sWhere);
                return;
            }

            // Scale "N" means the scale rows are kept. An empty price then removes the base row
            // only if no scale rows exist. Otherwise control falls through to the base-price
            // handling below.
            if (sPrice.bIsNullOrEmpty() && sScale == "N")
            {
                // no price exists, but scale set to N
                if (!DataMethods.gbDBExists(oClientInfo, "ProductID", "tdPriceListProducts", sWhere + " AND Quantity<>0"))
                {
                    // no price scale exists as well, save product
                    cOldPrice = DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", sWhere + " AND Quantity=0", 0);

                    // The single & evaluates both operands, so the delete always runs. The log
                    // entry, with the old price and an empty new value, is written only if rows
                    // were deleted and logging is on.
                    if (DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", sWhere) > 0 & bAddChgLog)
                    {
                        string sPriceListDesc;
                        sPriceListDesc = DataMethods.gsGetDBValue(oClientInfo, "PriceListDesc", "tdPriceLists", "PriceListID=" + lPriceList);
                        ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Products", lProduct.ToString(), "", "Einzelpreis " + sPriceListDesc, cOldPrice.Format("#,##0.00##"),
                                "");
                    }
                    return;
                }
            }

            if (sScale != "N")
            {
                // insert new product row
                DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", "PriceListID=" + lPriceList + " AND ProductID=" + lProduct + " AND Quantity<>0 AND VariantID=0");
                if (sScale.bIsNotNullOrEmpty())
                {
                    // The scale is "qty;price" pairs separated by '#', e.g. "10;9.50#50;8.00"
                    // gives two rows, 10 at 9.50 and 50 at 8.00. A pair with no ';' is skipped.
                    Quantity = sScale.Split('#');
                    for (lCount = 0; lCount <= BasicFunctions.UBound(Quantity); lCount++)
                    {
                        Prices = Quantity[lCount].Split(';');
                        if (Prices.Length < 2) continue;
                        cPrice = 0;
                        cQty = 0;
                        if (DataTypeFunctions.IsNumeric(Prices[1])) cPrice = DataTypeFunctions.gcCCur(Prices[1]);
                        if (DataTypeFunctions.IsNumeric(Prices[0])) cQty = DataTypeFunctions.gcCCur(Prices[0]);
                        // Each pair gets its own PriceID from RecordID.glGetNextRecordID.
                        sSQL = "INSERT INTO tdPriceListProducts(PriceID,PriceListID,ProductID,Quantity,Price) VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts").ToString() + "," + lPriceList + "," + lProduct + "," + DataTypeFunctions.Str(cQty) + "," + DataTypeFunctions.Str(cPrice) + ")";
                        DataMethods2.glDBExecute(oClientInfo, sSQL);
                    }
                }
            }


            // More than one base row is collapsed. For example, with 2 rows both are deleted,
            // lCount stays 2 and the else branch inserts a single new row.
            lCount = DataMethods.glGetDBCount(oClientInfo, "tdPriceListProducts", sWhere + " AND Quantity=0");
            if (lCount > 1) DataMethods2.glDBDelete(oClientInfo, "tdPriceListProducts", sWhere + " AND Quantity=0");

            cPrice = DataTypeFunctions.gcCCur(sPrice);
            if (lCount == 1)
            {
                cOldPrice = DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", sWhere + " AND Quantity=0", 0);
                // The log entry is written only when logging is on and the price actually changed.
                if (bAddChgLog && cOldPrice != cPrice)
                {
                    string sPriceListDesc;
                    sPriceListDesc = DataMethods.gsGetDBValue(oClientInfo, "PriceListDesc", "tdPriceLists", "PriceListID=" + lPriceList);
                    ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Products", lProduct.ToString(), "", "Einzelpreis " + sPriceListDesc, cOldPrice.Format("#,##0.00##"),
                        cPrice.Format("#,##0.00##"));
                }


                DataMethods2.glDBUpdate(oClientInfo, "tdPriceListProducts", "Price=" + DataTypeFunctions.Str(cPrice), sWhere + " AND Quantity=0");

                // The product is stamped only on a real change. The else branch below always
                // stamps it.
                if (cOldPrice != cPrice)
                {
                    sSQL = " ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
                    sSQL += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                    DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sSQL, "ProductID=" + lProduct);
                }

            }
            else
            {
                // This branch covers both no base row and duplicates deleted above. The entry is
                // logged as new with an empty old value.
                if (bAddChgLog)
                {
                    // new price in this price list
                    string sPriceListDesc;
                    sPriceListDesc = DataMethods.gsGetDBValue(oClientInfo, "PriceListDesc", "tdPriceLists", "PriceListID=" + lPriceList);
                    ChangeLogMethods.gbWriteChangeLogChange(oClientInfo, "Products", lProduct.ToString(),  "", "Einzelpreis " + sPriceListDesc, "", cPrice.Format("#,##0.00##"));
                }
                sSQL = "INSERT INTO tdPriceListProducts(PriceID,PriceListID,ProductID,Quantity,Price) VALUES(" + RecordID.glGetNextRecordID(oClientInfo, "tdPriceListProducts").ToString() + "," + lPriceList + "," + lProduct + ",0," + DataTypeFunctions.Str(cPrice) + ")";

                DataMethods2.glDBExecute(oClientInfo, sSQL);

                sSQL = " ChangeDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now);
                sSQL += ", ChangeUser=" + DataTools.gsStr2Sql(oClientInfo.oClientProperties.sCurrentUser);
                DataMethods2.glDBUpdate(oClientInfo, "tdProducts", sSQL, "ProductID=" + lProduct);
            }

            // Event arguments. OldPrice is still 0 when there was no earlier base row.
            DynamicObject sArgObject = new DynamicObject();
            sArgObject.set_Prop("ProductID", lProduct);
            sArgObject.set_Prop("PriceListID", lPriceList);
            sArgObject.set_Prop("Price", cPrice);
            sArgObject.set_Prop("OldPrice", cOldPrice);
            sArgObject.set_Prop("PriceScale", sScale);


            // Raised only on this path. The delete and the "N" early returns above exit without
            // raising it.
            dorrador.Sys.Main.SysEvents.gbRaiseAfterEventObject(oClientInfo, "PriceListPrices", "SaveProductPrice", "", sArgObject);

        }   //  Ende Sub SaveProduct


    }
}
