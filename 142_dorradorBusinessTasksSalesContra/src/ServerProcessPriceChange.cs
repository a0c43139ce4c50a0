/*
 * Applies staged contract price, discount and name changes to sales order positions and records
 * each applied change in a change report. Staged values live in tsTempGeneral rows of type
 * ContractPriceChange for the current user, keyed by order position ID. bGetItemList turns those
 * rows into the list of items to process. bOpenServerProcess creates the report header and seeds
 * the shared client values. bProcessItem reads those values to count and log each saved position,
 * and bCloseServerProcess turns the final count into a message, so open must run before items are
 * processed.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Sales.Orders;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

namespace dorrador.BusinessTasks.Sales.Contracts
{
    /// <summary>
    /// Server process whose state between calls is held only in the client values
    /// SalesContractsPriceChangeCount, SalesContractsPriceChangeReportID and
    /// SalesContractsPriceChangeMsg, not in fields.
    /// </summary>
    internal class ServerProcessPriceChange : IServerProcess
    {
        /// <summary>
        /// Batch hooks do no work here and always report success.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            // A count that is missing or not numeric is converted by glCInt, so the message can
            // still be built.
            int lCount = DataTypeFunctions.glCInt(ClientValues.gsGetClientValue(oClientInfo, "SalesContractsPriceChangeCount"));

            string sMessage = Sys.Main.Dictionary.gsTranslate(oClientInfo, "$1 Positionen wurden angepasst");
            // With a count of 3, the $1 placeholder in the translated text is replaced to give "3
            // Positionen wurden angepasst".
            sMessage = StringFunctions.Replace(sMessage, "$1", lCount);

            // The finished message is stored as a client value for the caller to read.
            ClientValues.gbSetClientValue(oClientInfo, "SalesContractsPriceChangeMsg", sMessage);

            return true;
        }

        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            // Requiring t.TempType in the WHERE clause makes the LEFT JOIN on tsTempGeneral act
            // like an inner join, so only positions with a staged change for this user are listed.
            string sClause =
                "t.TempType='ContractPriceChange' " +
                " AND t.UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql();

            string sTable =
                "tdSalesOrderContracts soc " +
                " INNER JOIN tdSalesOrders so ON soc.OrderID = so.OrderID " +
                " INNER JOIN tdSalesOrderPos sop ON so.OrderID = sop.OrderID " +
                " INNER JOIN tdCustomers c ON soc.CustomerID = c.CustomerID " +
                " INNER JOIN tdAddresses a ON c.AddressID = a.AddressID " +
                " LEFT JOIN tdSalesOrderAddresses soa ON so.OrderID = soa.OrderID " +
                " LEFT JOIN tsTempGeneral t ON t.TempType='ContractPriceChange' " +
                " AND t.UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() +
                " AND t.MainID=sop.OrderPosID ";

            // An optional extra filter stored by the caller is ANDed onto the base clause.
            string sListClause = ClientValues.gsGetClientValue(oClientInfo, "SalesContractsPriceChangeListClause");
            sClause = sClause.gsClauseAnd(sListClause);

            // The flag starts false so the separator is written before every value except the
            // first.
            bool bFirst = false;
            FastString oResults = new FastString();

            FastRecordset oFRS = DataMethods.gfrsGetFastRecordset(oClientInfo, "MainID", sTable, sClause, "", "MainID", PublicEnums.wfEnumDataSources.wfDataSourceData);

            while (!oFRS.EOF)
            {
                if (bFirst)
                    oResults.bAppend(";");
                else
                    bFirst = true;

                // Only the first column, MainID (the order position ID), is taken. For IDs 17 and
                // 42 the list becomes "17;42", and with no rows it is an empty string.
                oResults.bAppend(oFRS[0].sValue);

                oFRS.MoveNext();
            }

            sItemList = oResults.sString;

            return true;
        }

        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            // The new report ID is stored in the client values below so that each processed item
            // can link its report line to this header.
            int lReportID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractsChangeReport");
            string sUser = oClientInfo.oClientProperties.sCurrentUser;
            DateTime dtNow = DateTime.Now;

            string sReportDesc = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Änderung $1 $2");
            sReportDesc = StringFunctions.Replace(sReportDesc, "$1", Sys.Main.User.gsGetUserDesc(oClientInfo));
            // The description gets the user's description and the current time formatted as
            // yyyy-MM-dd HH:mm.
            sReportDesc = StringFunctions.Replace(sReportDesc, "$2", dtNow.ToString("yyyy-MM-dd HH:mm"));

            string sSQL = "INSERT INTO tdSalesOrderContractsChangeReport" +
                "(ReportID, ReportDesc, UserName, CreationDate) " +
                " VALUES( " +
                lReportID.ToString() + ", " +
                sReportDesc.gs2Sql(50) + ", " +
                sUser.gs2Sql() + ", " +
                dtNow.gs2Sql(true) +
                ")";

            DataMethods2.glDBExecute(oClientInfo, sSQL);

            // Resets the per-run counter so that bCloseServerProcess reports only positions
            // changed in this run.
            ClientValues.gbSetClientValue(oClientInfo, "SalesContractsPriceChangeCount", "0");
            ClientValues.gbSetClientValue(oClientInfo, "SalesContractsPriceChangeReportID", lReportID);

            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            // Every early return below yields true, so an item that cannot be resolved is skipped
            // quietly instead of failing the run.
            int lOrderPosID = DataTypeFunctions.glCInt(sItemID);

            if (lOrderPosID == 0)
                return true;

            int lOrderID = DataMethods.glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos",
                "OrderPosID=" + lOrderPosID,
                0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (lOrderID == 0)
                return true;

            SalesOrder oSalesOrder = new SalesOrder();

            if (!oSalesOrder.gbLoad(oClientInfo, lOrderID))
                return true;

            SalesOrderPos oSalesOrderPos = SalesOrderPosMethods.goGetPosition(oClientInfo, oSalesOrder, lOrderPosID);

            if (oSalesOrderPos == null)
                return true;

            // Collects the old and new values of each changed field, plus identifying IDs added
            // later, for the report line.
            DynamicObject oChangedValues = new DynamicObject();

            // The same clause locates the staged row here and deletes it after saving.
            string sItemClause = "TempType='ContractPriceChange' " +
                " AND UserInitials=" + oClientInfo.oClientProperties.sCurrentUser.gs2Sql() +
                " AND MainID=" + lOrderPosID.ToString();

            Recordset rsTemp = DataMethods.grsGetDBRecordset(oClientInfo,
                "Value1,Value2,Desc1,Desc2",
                "tsTempGeneral",
                sItemClause, "", "",
                PublicEnums.wfEnumDataSources.wfDataSourceData);

            if (rsTemp.EOF)
                return true;

            bool bChanged = false;

            // An empty staged field means "leave unchanged"; only filled fields overwrite the
            // position.
            if (rsTemp["Value1"].sValue.bIsNotNullOrEmpty())
            {
                // The new value is read back after set_Prop, so the report holds what the position
                // actually stores rather than the raw staged text.
                oChangedValues.set_Prop("PriceOld", oSalesOrderPos.oMember.get_cProp("Price", decimal.Zero));
                oSalesOrderPos.oMember.set_Prop("Price", rsTemp["Value1"].cValue);
                oChangedValues.set_Prop("PriceNew", oSalesOrderPos.oMember.get_cProp("Price", decimal.Zero));

                bChanged = true;
            }

            if (rsTemp["Value2"].sValue.bIsNotNullOrEmpty())
            {
                oChangedValues.set_Prop("DiscountOld", oSalesOrderPos.oMember.get_cProp("Discount", decimal.Zero));
                oSalesOrderPos.oMember.set_Prop("Discount", rsTemp["Value2"].cValue);
                oChangedValues.set_Prop("DiscountNew", oSalesOrderPos.oMember.get_cProp("Discount", decimal.Zero));

                bChanged = true;
            }

            if (rsTemp["Desc1"].sValue.bIsNotNullOrEmpty())
            {
                oChangedValues.set_Prop("Name1Old", oSalesOrderPos.oMember.get_sProp("Name1", ""));
                oSalesOrderPos.oMember.set_Prop("Name1", rsTemp["Desc1"].sValue);
                oChangedValues.set_Prop("Name1New", oSalesOrderPos.oMember.get_sProp("Name1", ""));

                bChanged = true;
            }

            if (rsTemp["Desc2"].sValue.bIsNotNullOrEmpty())
            {
                oChangedValues.set_Prop("Name2Old", oSalesOrderPos.oMember.get_sProp("Name2", ""));
                oSalesOrderPos.oMember.set_Prop("Name2", rsTemp["Desc2"].sValue);
                oChangedValues.set_Prop("Name2New", oSalesOrderPos.oMember.get_sProp("Name2", ""));

                bChanged = true;
            }

            if (bChanged)
            {
                // The staged row is deleted whatever iResult is, so a position whose save does not
                // succeed is neither counted nor logged and is not offered again.
                int iResult = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oSalesOrder, true);

                DataMethods2.glDBDelete(oClientInfo, "tsTempGeneral", sItemClause);

                if (iResult > 0)
                {
                    // Counter is read, incremented and written back as a string; it starts from
                    // the "0" set in bOpenServerProcess.
                    int lCount = DataTypeFunctions.glCInt(ClientValues.gsGetClientValue(oClientInfo, "SalesContractsPriceChangeCount"));
                    lCount++;
                    ClientValues.gbSetClientValue(oClientInfo, "SalesContractsPriceChangeCount", lCount.ToString());

                    // Reads the header ID set by bOpenServerProcess. If that method has not run,
                    // glCInt converts the missing value and the line gets no matching header.
                    int lReportID = DataTypeFunctions.glCInt(ClientValues.gsGetClientValue(oClientInfo, "SalesContractsPriceChangeReportID"));
                    int lReportPosID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderContractsChangeReportPos");

                    oChangedValues.set_Prop("ReportID", lReportID);
                    oChangedValues.set_Prop("ReportPosID", lReportPosID);
                    oChangedValues.set_Prop("OrderID", lOrderID);
                    oChangedValues.set_Prop("OrderPosID", lOrderPosID);
                    // The contract is looked up through the order. If no contract row matches, 0
                    // is stored.
                    oChangedValues.set_Prop("ContractID", DataMethods.glGetDBValue(oClientInfo, "ContractID", "tdSalesOrderContracts",
                        "OrderID=" + lOrderID.ToString(),
                        0, PublicEnums.wfEnumDataSources.wfDataSourceData));
                    oChangedValues.set_Prop("ProductID", oSalesOrderPos.oMember.get_lProp("ProductID", 0));

                    string sFields = "";
                    string sValues = "";

                    // The condition 1=2 returns no rows. The recordset only supplies the report
                    // table's columns for building the insert.
                    rsTemp = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderContractsChangeReportPos", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

                    // The field list and value list are built from the collected properties
                    // together with the recordset's columns.
                    DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oChangedValues, rsTemp, "", ref sFields, ref sValues);

                    // The insert runs only when both lists are non-empty, so no empty INSERT
                    // statement is sent.
                    if (sFields.bIsNotNullOrEmpty() && sValues.bIsNotNullOrEmpty())
                    {
                        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderContractsChangeReportPos(" +
                            sFields + ") VALUES(" + sValues + ")");
                    }
                }
            }

            return true;
        }
    }
}
