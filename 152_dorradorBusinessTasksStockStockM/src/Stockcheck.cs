/*
 * Checks and rebuilds the stock tables tdStockMain, tdStockWarehouses and tdStockSerialNumbers
 * from the stock journal. gbCheckStock compares stored totals against each other and records each
 * mismatch in tdStockErr through mbAddErrorProduct. As an IServerProcess, the class runs a full
 * rebuild. bOpenServerProcess refuses to start when journal headers and their warehouse lines
 * disagree, and otherwise empties the stock tables. bGetItemList supplies every product ID,
 * bProcessItem replays one product's journal through gbReorgStock, and bCloseServerProcess removes
 * zero rows and recalculates valuation. Because the replay adds journal quantities onto existing
 * rows, it depends on the tables having been emptied first.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using System;
using System.Diagnostics.CodeAnalysis;
using dorrador.BusinessTasks.Stock.StockValuation;
using dorrador.BusinessTasks.Stock.Valuation.wfIStockValuation;


namespace dorrador.BusinessTasks.Stock.StockMovement
{
    /// <summary>
    /// Has no fields, so the process steps share state only through the database tables.
    /// </summary>
    public class StockCheck : IServerProcess
    {
        /// <summary>
        /// Returns false only when the per-product check finds a mismatch or an exception is
        /// thrown. Mismatches from the second and third checks are written to tdStockErr but leave
        /// the result unchanged. tdStockErr is emptied first, with an empty where clause, so it
        /// holds only the latest run.
        /// </summary>
        public static bool gbCheckStock(ClientInfo oClientInfo)
        {
            try
            {
                Recordset rs;
                decimal cQuantity;
                bool bOk = true;

                DataMethods2.glDBDelete(oClientInfo, "tdStockErr", "");

                // The left join keeps products that have no stock-info row for division 0 and
                // variant 0; for those, Stock comes back null.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "p.ProductID,psi.Stock", "tdProducts as p left join tdProductstockInfo as psi  on p.ProductID = psi.Productid  AND psi.DivisionNr=0 AND psi.VariantID=0", "", "", "p.ProductID", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rs.EOF)
                {
                    // A product with no tdStockMain rows gets the default 0 instead of a null sum,
                    // so it matches a stored Stock of 0. Example: main rows of 4 and 6 sum to 10;
                    // a stored Stock of 9 records check type 2 with values 10 and 9.
                    cQuantity = DataMethods.gcGetDBValue(oClientInfo, "Sum(Quantity)", "tdStockMain", "ProductID=" + rs["ProductID"].lValue.ToString(), 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (cQuantity != rs["Stock"].cValue)
                    {
                        mbAddErrorProduct(oClientInfo, rs["ProductID"].lValue, cQuantity, rs["Stock"].cValue, 2);
                        bOk = false;
                    }
                    rs.MoveNext();
                }

                // Second check: each stock main row whose Quantity differs from the sum of its
                // warehouse rows. The StockMainID, not a product ID, goes into the ProductID
                // column, with check type 4. A main row without warehouse rows sums to null, and
                // the having comparison with null is not true, so such rows are not reported.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "productid, tdStockMain.Stockmainid, quantity as SumMain , sum(WarehouseQuantity) as SumWarehouse", "tdStockMain left join tdstockWarehouses on tdStockMain.Stockmainid = tdstockWarehouses.StockMainiD", "", "tdStockMain.Stockmainid,quantity, Productid having quantity <> sum(WarehouseQuantity)", "Productid", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rs.EOF)
                {
                    mbAddErrorProduct(oClientInfo, rs["tdStockMain.Stockmainid"].lValue, rs["SumMain"].cValue, rs["SumWarehouse"].cValue, 4);
                    rs.MoveNext();
                }

                // Flags journal headers whose added or removed quantity differs from the sums of
                // their warehouse lines. A header with no lines gets null sums, and a SQL
                // comparison with null is not true, so it is not flagged.
                string sWhere = "(tdStockJournalMain.QuantityAdded !=";
                sWhere += "(";
                sWhere += " select sum(tdStockJournalWarehouse.QuantityAdded) ";
                sWhere += " from tdStockJournalWarehouse ";
                sWhere += " where tdStockJournalMain.JournalmainID = tdStockJournalWarehouse.JournalmainID";
                sWhere += " )";
                sWhere += " or ";
                sWhere += " tdStockJournalMain.QuantityRemoved !=";
                sWhere += " ( ";
                sWhere += " select sum(tdStockJournalWarehouse.QuantityRemoved)";
                sWhere += " from tdStockJournalWarehouse ";
                sWhere += " where tdStockJournalMain.JournalmainID = tdStockJournalWarehouse.JournalmainID";
                sWhere += ")";
                sWhere += ")";

                // Because of the left join, a flagged header appears once per warehouse line. One
                // header can therefore produce several tdStockErr rows, each with check type -1,
                // the JournalMainID and the header's added and removed quantities.
                rs = DataMethods.grsGetDBRecordset(oClientInfo, "tdStockJournalMain.Productid,tdStockJournalMain.JournalMainID,	journalWarehouseid, tdStockJournalMain.QuantityAdded, tdStockJournalMain.QuantityRemoved, PosID", "tdStockJournalMain left join tdStockJournalWarehouse on tdStockJournalMain.JournalmainID = tdStockJournalWarehouse.JournalmainID", sWhere, "", "tdStockJournalMain.Productid", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rs.EOF)
                {
                    mbAddErrorProduct(oClientInfo, rs["tdStockJournalMain.JournalMainID"].lValue, rs["tdStockJournalMain.QuantityAdded"].cValue, rs["tdStockJournalMain.QuantityRemoved"].cValue, -1);
                    rs.MoveNext();
                }
                return bOk;
            }
            catch (Exception exc)
            {
                // Any exception ends the check; rows already written to tdStockErr stay.
                oClientInfo.LogSysEvent("Error gbCheckStock:" + exc.Message);
                return false;
            }
        }

        /// <summary>
        /// Replays every journal header of one product onto the stock tables, in JournalMainID
        /// order. Existing rows receive the net quantity (added minus removed). Missing rows are
        /// inserted with that net and with the IDs carried in the journal, so rebuilt rows keep the
        /// same keys. Running it twice without emptying the tables doubles the quantities.
        /// </summary>
        public static bool gbReorgStock(ClientInfo oClientInfo, int lProductID)
        {
            try
            {
                string sSQLVal;
                Recordset rsJournalMain;
                Recordset rsJournalWarehouse;
                Recordset rsSerial;

                rsJournalMain = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockJournalMain", "ProductID=" + lProductID.ToString(), "", "JournalMainID", PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rsJournalMain.EOF)
                {
                    //Insert/Update StockMain
                    if (DataMethods.gbDBExists(oClientInfo, "StockMainID", "tdStockMain", "StockMainID=" + rsJournalMain["StockMainID"].lValue.ToString()))
                    {
                        // A net of zero needs no update. Example: added 10 and removed 3 gives
                        // Quantity=Quantity+(7); added 3 and removed 10 gives +(-7).
                        if (rsJournalMain["QuantityAdded"].cValue - rsJournalMain["QuantityRemoved"].cValue != 0)
                        {
                            sSQLVal = "Quantity=Quantity+(" + DataTypeFunctions.Str(rsJournalMain["QuantityAdded"].cValue - rsJournalMain["QuantityRemoved"].cValue) + ")";
                            DataMethods2.glDBUpdate(oClientInfo, "tdStockMain", sSQLVal, "StockMainID=" + rsJournalMain["StockMainID"].lValue.ToString());
                        }
                    }
                    else
                    {
                        sSQLVal = "Insert tdStockMain(StockMainID,ProductID,Quantity,Unit,MovementDate,Price)";
                        sSQLVal += " VALUES($1$,$2$,$3$,'$4$',$5$,$6$)";
                        sSQLVal = StringFunctions.Replace(sSQLVal, "$1$", rsJournalMain["StockMainID"].lValue, true);
                        sSQLVal = StringFunctions.Replace(sSQLVal, "$2$", rsJournalMain["ProductID"].lValue, true);
                        sSQLVal = StringFunctions.Replace(sSQLVal, "$3$", DataTypeFunctions.Str(rsJournalMain["QuantityAdded"].cValue - rsJournalMain["QuantityRemoved"].cValue), true);
                        // Unit is embedded inside quotes, so single quotes are doubled and null
                        // becomes an empty string.
                        sSQLVal = StringFunctions.Replace(sSQLVal, "$4$", (rsJournalMain["Unit"].sValue ?? "").Replace("'", "''"), true);
                        sSQLVal = StringFunctions.Replace(sSQLVal, "$5$", DataTools.gsDateTime2Sql(rsJournalMain["MovementDate"].dtValue, false), true);
                        sSQLVal = StringFunctions.Replace(sSQLVal, "$6$", DataTypeFunctions.Str(rsJournalMain["Price"].cValue), true);
                        DataMethods2.glDBExecute(oClientInfo, sSQLVal);

                    }

                    //Insert/Update Warehouse
                    rsJournalWarehouse = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockJournalWarehouse", "JournalMainID=" + rsJournalMain["JournalMainID"].lValue.ToString(), "", "JournalMainID,JournalWarehouseID", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Warehouse lines are replayed right after their header, so the StockMainID
                    // they reference exists by then.
                    while (!rsJournalWarehouse.EOF)
                    {
                        if (DataMethods.gbDBExists(oClientInfo, "StockWarehouseID", "tdStockWarehouses", "StockWarehouseID=" + rsJournalWarehouse["StockWarehouseID"].lValue.ToString()))
                        {
                            if (rsJournalWarehouse["QuantityAdded"].cValue - rsJournalWarehouse["QuantityRemoved"].cValue != 0)
                            {
                                sSQLVal = "WarehouseQuantity=WarehouseQuantity+(" + DataTypeFunctions.Str(rsJournalWarehouse["QuantityAdded"].cValue - rsJournalWarehouse["QuantityRemoved"].cValue) + ")";
                                DataMethods2.glDBUpdate(oClientInfo, "tdStockWarehouses", sSQLVal, "StockWarehouseID=" + rsJournalWarehouse["StockWarehouseID"].lValue.ToString());
                            }
                        }
                        else
                        {
                            sSQLVal = "Insert tdStockWarehouses(StockWarehouseID,StockMainID,WarehouseID,WarehouseQuantity,WarehouseUnit,VariantID)";
                            sSQLVal += " VALUES($1$,$2$,$3$,$4$,'$5$',$6$)";
                            sSQLVal = StringFunctions.Replace(sSQLVal, "$1$", rsJournalWarehouse["StockWarehouseID"].lValue, true);
                            sSQLVal = StringFunctions.Replace(sSQLVal, "$2$", rsJournalMain["StockMainID"].lValue, true);
                            sSQLVal = StringFunctions.Replace(sSQLVal, "$3$", rsJournalWarehouse["WarehouseID"].lValue, true);
                            sSQLVal = StringFunctions.Replace(sSQLVal, "$4$", DataTypeFunctions.Str(rsJournalWarehouse["QuantityAdded"].cValue - rsJournalWarehouse["QuantityRemoved"].cValue), true);
                            sSQLVal = StringFunctions.Replace(sSQLVal, "$5$", (rsJournalWarehouse["Unit"].sValue ?? "").Replace("'", "''"), true);
                            sSQLVal = StringFunctions.Replace(sSQLVal, "$6$", rsJournalWarehouse["VariantID"].lValue, true);
                            DataMethods2.glDBExecute(oClientInfo, sSQLVal);
                        }

                        //Insert/Update SerialNumbers
                        rsSerial = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdStockJournalSerialNumbers", "JournalWarehouseID=" + rsJournalWarehouse["JournalWarehouseID"].lValue.ToString(), "", "JournalWarehouseID", PublicEnums.wfEnumDataSources.wfDataSourceData);
                        while (!rsSerial.EOF)
                        {
                            // This test reads the warehouse line, not the serial row. If the line
                            // added any quantity, every listed identity group is inserted; if it
                            // added none, each group is deleted from this stock warehouse row.
                            if (rsJournalWarehouse["QuantityAdded"].cValue != 0)
                            {
                                sSQLVal = "Insert tdStockSerialNumbers(StockWarehouseID,IdentGroup)";
                                sSQLVal += " VALUES($1$,$2$)";
                                sSQLVal = StringFunctions.Replace(sSQLVal, "$1$", rsJournalWarehouse["StockWarehouseID"].lValue, true);
                                sSQLVal = StringFunctions.Replace(sSQLVal, "$2$", rsSerial["IdentGroup"].lValue, true);
                                DataMethods2.glDBExecute(oClientInfo, sSQLVal);
                            }
                            else
                            {
                                sSQLVal = "StockWarehouseID = $1$ and IdentGroup = $2$";
                                sSQLVal = StringFunctions.Replace(sSQLVal, "$1$", rsJournalWarehouse["StockWarehouseID"].lValue, true);
                                sSQLVal = StringFunctions.Replace(sSQLVal, "$2$", rsSerial["IdentGroup"].lValue, true);
                                DataMethods2.glDBDelete(oClientInfo, "tdStockSerialNumbers", sSQLVal);
                            }
                            rsSerial.MoveNext();
                        }

                        rsJournalWarehouse.MoveNext();
                    }
                    rsJournalMain.MoveNext();
                }

                //Clean
                DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", "WarehouseQuantity=0");
                // Runs after the zero warehouse rows are deleted, so a main row left without
                // warehouse rows also qualifies. Both deletes cover all products, not only
                // lProductID.
                DataMethods2.glDBDelete(oClientInfo, "tdStockMain", "Quantity = 0 and not exists(select StockMainID  from tdStockWarehouses where tdStockWarehouses.StockMainID = tdStockMain.StockMainID)");

                return true;
            }
            catch (Exception exc)
            {
                // Errors are logged and reported as false; nothing in this method rolls back
                // changes already made for the product.
                oClientInfo.LogSysEvent("Fehler bei Lagerreorg: " + exc.Message);
                return false;
            }
        }

        /// <summary>
        /// Writes one tdStockErr row. lProductID holds a product, stock main or journal ID
        /// depending on the caller, and lCheckType (2, 4 or -1) tells which. Insert errors are
        /// swallowed and true is returned in every case, so callers cannot see a failed write.
        /// </summary>
        private static bool mbAddErrorProduct(ClientInfo oClientInfo, int lProductID, decimal cValue1, decimal cValue2, int lCheckType)
        {
            string sql = "Insert tdStockErr(ProductID, Value1, Value2,CheckType)  Values($1$,$2$,$3$,$4$)";
            sql = StringFunctions.Replace(sql, "$1$", lProductID, true);
            sql = StringFunctions.Replace(sql, "$2$", DataTypeFunctions.Str(cValue1), true);
            sql = StringFunctions.Replace(sql, "$3$", DataTypeFunctions.Str(cValue2), true);
            sql = StringFunctions.Replace(sql, "$4$", lCheckType, true);
            try
            {
                DataMethods2.glDBExecute(oClientInfo, sql);

            }
            catch (Exception)
            {
            }
            return true;
        }

        /// <summary>
        /// Does no per-batch work and returns true.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Repeats the zero-row cleanup from gbReorgStock once more after all items, then
        /// recalculates valuation over the rebuilt stock. bCancel is not consulted, so these steps
        /// also run on cancel.
        /// </summary>
        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            StockValuation.Valuation Valuation = new StockValuation.Valuation();
            DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", "WarehouseQuantity=0");
            DataMethods2.glDBDelete(oClientInfo, "tdStockMain", "Quantity = 0 and not exists(select StockMainID  from tdStockWarehouses where tdStockWarehouses.StockMainID = tdStockMain.StockMainID)");
            Valuation.bRecalcValuation(oClientInfo);

            return true;
        }

        /// <summary>
        /// Joins every product ID with semicolons and no trailing separator, e.g. products 3, 8 and
        /// 11 give "3;8;11". Each entry is in the form bProcessItem parses with glCInt.
        /// </summary>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            Recordset rsTmp;
            FastString sRet = new FastString();

            rsTmp = DataMethods.grsGetDBRecordset(oClientInfo, "ProductID", "tdProducts");
            bool bFirst = true;
            while (!rsTmp.EOF)
            {
                if (!bFirst) sRet.bAppend(";");
                sRet.bAppend(rsTmp["ProductID"].sValue);
                rsTmp.MoveNext();
                bFirst = false;
            }

            sItemList = sRet.sString;
            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// Refuses to start when any journal header disagrees with its warehouse lines, because
        /// replaying such a journal would give main and warehouse totals that differ. The stock
        /// tables are emptied only when this check returns no rows.
        /// </summary>
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            string sCheckSql = " select tdStockJournalMain.Productid,tdStockJournalMain.JournalMainID,journalWarehouseid,tdStockJournalWarehouse.QuantityAdded, tdStockJournalWarehouse.QuantityRemoved, *";
            sCheckSql += " from tdStockJournalMain ";
            sCheckSql += " left join tdStockJournalWarehouse on tdStockJournalMain.JournalmainID = tdStockJournalWarehouse.JournalmainID";
            sCheckSql += " left join tdStockSessionpos on tdStockSessionpos.PosID = tdStockJournalMain.PosID";
            sCheckSql += " where ";
            sCheckSql += " (tdStockJournalMain.QuantityAdded !=";
            sCheckSql += " (";
            sCheckSql += " select sum(tdStockJournalWarehouse.QuantityAdded) ";
            sCheckSql += " from tdStockJournalWarehouse ";
            sCheckSql += " where tdStockJournalMain.JournalmainID = tdStockJournalWarehouse.JournalmainID";
            sCheckSql += " )";
            sCheckSql += " or ";
            sCheckSql += " tdStockJournalMain.QuantityRemoved !=";
            sCheckSql += " (";
            sCheckSql += " select sum(tdStockJournalWarehouse.QuantityRemoved) ";
            sCheckSql += " from tdStockJournalWarehouse ";
            sCheckSql += " where tdStockJournalMain.JournalmainID = tdStockJournalWarehouse.JournalmainID";
            sCheckSql += " )";
            sCheckSql += " )";

            // The session-position join only adds columns; whether any row exists is all that
            // decides the outcome.
            Recordset rsCheck = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sCheckSql);
            if (rsCheck.EOF == false)
            {
                oClientInfo.LogSysEvent("Fehler bei Bestandreorganisation: Journal nicht korrekt.");
                return false;
            }

            // Deletes go children first: serial numbers refer to StockWarehouseID, and warehouse
            // rows refer to StockMainID. Stock in tdProductStockInfo is reset to 0, and
            // gbReorgStock does not write it back.
            DataMethods2.glDBDelete(oClientInfo, "tdStockSerialNumbers", "");
            DataMethods2.glDBDelete(oClientInfo, "tdStockWarehouses", "");
            DataMethods2.glDBDelete(oClientInfo, "tdStockMain", "");
            DataMethods2.glDBUpdate(oClientInfo, "tdProductStockInfo", "Stock=0", "");
            return true;
        }

        /// <summary>
        /// sItemID is converted with glCInt to the product whose journal is replayed, and the
        /// result of gbReorgStock is returned as the item's success.
        /// </summary>
        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            //Bestimmte Bestände reorganisieren
            return gbReorgStock(oClientInfo, DataTypeFunctions.glCInt(sItemID));
        }
    }
}
