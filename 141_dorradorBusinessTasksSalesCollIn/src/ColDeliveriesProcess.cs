/*
 * Turns the orders selected in a collective delivery batch into new sales orders of a chosen order
 * type, working as a server process. bOpenServerProcess stores the user's choices and refuses a
 * batch whose DeliveryDate is already set. bGetItemList lists the OrderIDs that have included
 * positions, and bProcessItem handles one such OrderID: it creates the new order, deletes
 * positions not picked in the batch, may filter by stock, saves, logs the result and may queue
 * print jobs. bCloseServerProcess stamps the DeliveryDate unless cancelled. Every method reads the
 * batch ID from the first field of the same semicolon-separated sParams, and items share one print
 * batch through client values keyed by that ID.
 */
namespace dorrador.BusinessTasks.Sales.CollInvoices
{
    #region Using
    
    using System;

    using dorrador.Sys.Main;
    using dorrador.Sys.Data;
    using dorrador.Sys.Xml;
    using dorrador.Sys.Tools;

    using dorrador.BusinessTasks.Sales.Orders;
    using dorrador.BusinessTasks.PrintServices;
    using PublicEnums = dorrador.BusinessTasks.Sales.Orders.PublicEnums;

    #endregion
    /// <summary>
    /// Implements IServerProcess. The methods index sParams directly, so bOpenServerProcess needs
    /// at least three fields and bProcessItem needs four; a shorter string makes the array access
    /// throw.
    /// </summary>
    public class ColDeliveriesProcess : IServerProcess
    {
        #region IServerProcess-Methoden

        // interface methods
        public bool bOpenServerProcess(ClientInfo oClientInfo, string sParams)
        {
            string[] sParamsArray;
            int lBatchID;
            int lOrderTypeOfDeliveries;
            bool bDeliveryPrintOnBatch;
            DateTime dtDeliveryDate;

            // Field layout: [0] batch ID, [1] order type for the new orders, [2] print-on-batch
            // flag.
            sParamsArray = StringFunctions.Split(sParams, ";");
            lBatchID = DataTypeFunctions.glCInt(sParamsArray[0]);
            lOrderTypeOfDeliveries = DataTypeFunctions.glCInt(sParamsArray[1]);
            bDeliveryPrintOnBatch = DataTypeFunctions.gbCBool(sParamsArray[2]);

            User.gbSetUserPreference(oClientInfo, "CollectiveDeliveryBatchOrderType", lOrderTypeOfDeliveries, false, false);
            // The flag is stored as "-1" or "0", the same -1-for-true convention the IncludePos
            // column uses.
            if (bDeliveryPrintOnBatch)
                User.gbSetUserPreference(oClientInfo, "CollectiveDeliveryBatchPrint", "-1", true, false);
            else
                User.gbSetUserPreference(oClientInfo, "CollectiveDeliveryBatchPrint", "0", true, false);

            // DateTime.MinValue is the fallback when no value is read, so a batch without a
            // DeliveryDate yields MinValue here.
            dtDeliveryDate = DataMethods.gdtGetDBValue(oClientInfo, "DeliveryDate", "tdCollectiveDeliveryBatches", "BatchID=" + lBatchID.ToString(), System.DateTime.MinValue, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // A DeliveryDate accepted by gbDate means bCloseServerProcess already completed this
            // batch, so opening it again fails with a translated error added to
            // oClientInfo.oErrors.
            if (DataTypeFunctions.gbDate(dtDeliveryDate))
            {
                oClientInfo.oErrors.bAdd(0, Dictionary.gsTranslate(oClientInfo, "Dieser Stapel wurde bereits verarbeitet."), "", PublicEnums.wfEnumErrorTypes.wfErrorTypeError);
                return false;
            }

            return true;
        }

        /// <summary>
        /// No per-batch setup is done here; it always reports success.
        /// </summary>
        public bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        /// <summary>
        /// No per-batch teardown is done here; it always reports success.
        /// </summary>
        public bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams)
        {
            return true;
        }

        public bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel)
        {
            int lBatchID;
            string[] sParamsArray;

            sParamsArray = StringFunctions.Split(sParams, ";");
            lBatchID = DataTypeFunctions.glCInt(sParamsArray[0]);

            // On cancel the DeliveryDate stays empty, so bOpenServerProcess will still accept this
            // batch later.
            if (!bCancel)
                DataMethods2.glDBUpdate(oClientInfo, "tdCollectiveDeliveryBatches", "DeliveryDate=" + DataTools.gsDateTime2Sql(System.DateTime.Now), "BatchID=" + lBatchID.ToString());

            DynamicObject oObj = new DynamicObject();
            oObj.set_Prop("BatchID", lBatchID);
            // The after-event is raised whether or not the run was cancelled, carrying only the
            // batch ID.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ColDeliveriesProcess", "CloseServerProcess", "", oObj);

            return true;
        }

        /// <param name="sItemList">Liste der zu verarbeitenden Datensätze</param>
        public bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList)
        {
            FastRecordset rs;
            FastString itemString = new();
            bool first = false;
            int lBatchID;
            string[] sParamsArray;

            sParamsArray = StringFunctions.Split(sParams, ";");
            lBatchID = DataTypeFunctions.glCInt(sParamsArray[0]);

            // Only batch positions flagged IncludePos=-1 are read, sorted by OrderID, so an order
            // whose positions are all excluded produces no item.
            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderID", "tdCollectiveDeliveryBatchPos", "BatchID=" + lBatchID.ToString() + " AND IncludePos=-1", "OrderID", "OrderID", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                // The first flag puts ";" only between values, so OrderIDs 5 and 7 give "5;7". No
                // rows give an empty list.
                if (first)
                    itemString.bAppend(";");
                else first = true;

                itemString.bAppend(rs[0].sValue);
                rs.MoveNext();
            }

            sItemList = itemString.sString;
            return true;
        }

        public bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID)
        {
            int lBatchID;
            int lOrderID;
            SalesOrder oNewOrder;
            string sError;
            bool bError;
            string sPositions;
            string sSQL;
            int lOrderType;
            int lReferencePosID;
            bool bPrintOnClosing;
            int lBatchPrintID = 0;
            bool bCreateOnlyFullPositions;

            SalesOrderPos oLastPos = null;

            string[] sParamsArray;

            // The same layout as in bOpenServerProcess, plus [3], which turns on the stock filter
            // further down.
            sParamsArray = StringFunctions.Split(sParams, ";");
            lBatchID = DataTypeFunctions.glCInt(sParamsArray[0]);
            lOrderType = DataTypeFunctions.glCInt(sParamsArray[1]);
            bPrintOnClosing = DataTypeFunctions.gbCBool(sParamsArray[2]);
            bCreateOnlyFullPositions = DataTypeFunctions.gbCBool(sParamsArray[3]);

            // Fetched before any work; mlGetBatchPrintID caches the ID, so every item of the batch
            // lands in one print batch.
            if (bPrintOnClosing)
                lBatchPrintID = mlGetBatchPrintID(oClientInfo, lBatchID);

            lOrderID = DataTypeFunctions.glCInt(sItemID);

            // Gives tokens "OrderPosID-MainVariantID", for example "12-0;15-3".
            sPositions = msGetOrderPositions(oClientInfo, lBatchID, lOrderID);

            DynamicObject oParamsEvent = new();

            oParamsEvent.set_Prop("SrcOrderID", lOrderID);
            oParamsEvent.set_Prop("OrderType", lOrderType);
            oParamsEvent.set_Prop("Pos", sPositions);

            // Handlers may replace the source order, the order type or the position list; the
            // values are read back from the event object just after.
            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ColDeliveryProcess", "ProcessItem", "", oParamsEvent);

            lOrderID = oParamsEvent.get_lProp("SrcOrderID", 0);
            lOrderType = oParamsEvent.get_lProp("OrderType", 0);
            sPositions = oParamsEvent.get_sProp("Pos", "");

            oNewOrder = SalesOrderMethods2.goCreateSalesOrder(oClientInfo, lOrderType, DataTypeFunctions.gsCStr(lOrderID), 0, false);    // Lieferung erstellen

            // When no order could be created the item still reports success, and no result row or
            // print job is written.
            if (oNewOrder == null)
                return true;

            bool bKeepAllNonProductPos = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveryKeepAllNonProductPos", false, 0, 0);

            // ReferencePosID links a new position to its source position. A zero value means the
            // position is kept as it stands, and a nonzero value means it must appear in
            // sPositions.
            foreach (SalesOrderPos loopPos in oNewOrder.Positions)
            {
                lReferencePosID = loopPos.oMember.get_lProp("ReferencePosID", 0);

                if (bKeepAllNonProductPos)
                {
                    // With ColDeliveryKeepAllNonProductPos set, positions that are neither product
                    // nor text are never dropped for a missing reference. A discount calculated on
                    // its reference position inherits the deleted state of the position just
                    // before it.
                    if (loopPos.oMember.get_lProp("PosType", 0) != (int)dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct &&
                        loopPos.oMember.get_lProp("PosType", 0) != (int)dorrador.BusinessTasks.Sales.Orders.PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeText)
                    {
                        if (loopPos.oMember.get_lProp("PosType", 0) == (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeDiscount &&
                            loopPos.oMember.get_lProp("DiscountCalcType", 0) == (int)PublicEnums.wfEnumSalesPosDiscountCalcType.wfSalesPosDiscountCalcTypeRefPos)
                        {
                            if (oLastPos is not null)
                            {
                                if (oLastPos.oMember.get_bProp("PosDeleted", false))
                                    loopPos.oMember.set_Prop("PosDeleted", -1);
                            }
                        }

                        lReferencePosID = 0;
                    }
                }

                // Positions flagged as set-part origin are always exempt from the reference check.
                if ((loopPos.oMember.get_lProp("PositionFlags", 0) & (int)PublicEnums.wfEnumPositionFlags.wfPositionFlagSetpartOrigin) != 0)
                    lReferencePosID = 0;

                if (lReferencePosID != 0)
                {
                    // For main-variant positions each variant is checked on its own. The loop runs
                    // backwards so that Remove(iN) does not shift variants not yet visited.
                    if (loopPos.oMember.get_bProp("HasMainVariants", false) && loopPos.Variants.Count() > 0)
                    {
                        decimal totalQuantity;
                        SalesOrderPosVar oVariant;

                        totalQuantity = 0;

                        for (var iN = loopPos.Variants.Count() - 1; iN >= 0; iN += -1)
                        {
                            oVariant = (SalesOrderPosVar)loopPos.Variants[iN];

                            // Wrapping both sides in ";" matches whole tokens only. Reference 12
                            // with variant 3 searches ";12-3;" in ";12-3;15-0;", so a token like
                            // "112-3" never matches.
                            if (StringFunctions.InStr(-1, ";" + sPositions + ";", ";" + lReferencePosID.ToString() + "-" + oVariant.oMember.get_sProp("VariantID", "") + ";", true) == 0)
                                loopPos.Variants.Remove(iN);
                            else
                                totalQuantity += oVariant.oMember.get_cProp("Quantity", 0);
                        }

                        // Quantity becomes the sum of the remaining variants only, for example 2 +
                        // 3 = 5 when two selected variants survive.
                        loopPos.oMember.set_Prop("Quantity", totalQuantity);
                        // BaseQuantity is recomputed from the new quantity, for example 5 × 2.5 =
                        // 12.5.
                        loopPos.oMember.set_Prop("BaseQuantity", loopPos.oMember.get_cProp("Quantity", 0) * loopPos.oMember.get_cProp("UnitConversion", 0));

                        // The prefix ";12-" checks whether any token for this source position was
                        // selected at all; if none was, the whole position is deleted.
                        if (StringFunctions.InStr(-1, ";" + sPositions + ";", ";" + lReferencePosID.ToString() + "-", true) == 0)
                            loopPos.oMember.set_Prop("PosDeleted", -1);
                    }
                    else
                    {
                        // A position without variants is kept when any token starts with its
                        // reference ID, for example ";15-" found in ";12-3;15-0;".
                        if (StringFunctions.InStr(-1, ";" + sPositions + ";", ";" + lReferencePosID.ToString() + "-", true) == 0)
                            loopPos.oMember.set_Prop("PosDeleted", -1);
                    }
                }

                // Remembered so that the discount rule above can follow the state of the preceding
                // position.
                oLastPos = loopPos;
            }

            if (bCreateOnlyFullPositions)
            {
                // ColDeliveriesKeep0Pos picks the filter method that keeps positions with zero
                // quantity instead of the plain part-quantity filter.
                bool bKeep0Pos = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveriesKeep0Pos", false, 0, 0);

                if (bKeep0Pos)
                {
                    SalesOrderTools.gbFilterPositionsByStock(oClientInfo, oNewOrder, SalesOrderTools.wfEnumPositionFilterMethod.wfPartQuantityKeep0);
                }
                else
                {
                    SalesOrderTools.gbFilterPositionsByStock(oClientInfo, oNewOrder, SalesOrderTools.wfEnumPositionFilterMethod.wfPartQuantity);
                }
            }

            DynamicObject oParamsEvent2 = new();
            oParamsEvent2.set_Prop("SalesOrder", oNewOrder);
            oParamsEvent2.set_Prop("BatchID", lBatchID);
            oParamsEvent2.set_Prop("OrderType", lOrderType);
            oParamsEvent2.set_Prop("SourceOrderID", lOrderID);
            oParamsEvent2.set_Prop("Params", sParams);

            // Handlers can still change the order, after the positions are settled and before it
            // is saved.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "ColDeliveryProcess", "OrderPositionSet", "", oParamsEvent2);


            // The order is saved first with true. If that returns 0, the order's Message is
            // captured and the order is saved again with false.
            lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oNewOrder, true);

            // Log der Auftragserstellung
            if (lOrderID == 0)
            {
                bError = false;
                // Literal "\n" sequences in the message become real line breaks for the stored
                // error text.
                sError = StringFunctions.Replace(oNewOrder.oMember.get_sProp("Message", ""), "\\n", StringFunctions.vbCrLf(), true);
                lOrderID = SalesOrderMethodsT.glSaveSalesOrder(oClientInfo, oNewOrder, false);
            }
            else
            {
                // bError ends up true only when the first save succeeded. That value is written to
                // OrderProcessed, while a retry-only save stores 0 with its message.
                bError = true;
                sError = "";
            }

            // No result row is written when both saves return 0.
            if (lOrderID != 0)
            {
                // The error text goes through gsStr2Sql; the other values are integers.
                sSQL = "INSERT INTO tdCollectiveDeliveryBatchResults (BatchID,OrderID,ErrorMessage,OrderProcessed) VALUES (" + lBatchID.ToString() + "," + lOrderID.ToString() + "," + DataTools.gsStr2Sql(sError) + "," + DataTypeFunctions.glCInt(bError).ToString() + ")";
                DataMethods2.glDBExecute(oClientInfo, sSQL);
            }

            // Printing needs both a print batch (print flag on) and a saved order.
            if (lBatchPrintID != 0 && lOrderID != 0)
            {
                mbCreatBatchPrint(oClientInfo, lOrderID, lBatchPrintID, oNewOrder.oMember.get_sProp("OrderTypeDesc", "") + " " + oNewOrder.oMember.get_sProp("OrderNumber", ""));
            }

            return true;
        }

        /// <summary>
        /// Builds the position list for one order from its included batch positions, as
        /// "OrderPosID-MainVariantID" tokens joined by ";". An order with no included rows gives an
        /// empty string.
        /// </summary>
        private static string msGetOrderPositions(ClientInfo oClientInfo, int lBatchID, int lOrderID)
        {
            FastRecordset rs;
            FastString positionsString = new();
            bool first = false;

            rs = DataMethods.gfrsGetFastRecordset(oClientInfo, "OrderPosID,MainVariantID", "tdCollectiveDeliveryBatchPos", "BatchID=" + lBatchID.ToString() + " AND OrderID=" + lOrderID.ToString() + " AND IncludePos=-1", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
            while (!rs.EOF)
            {
                if (first)
                    positionsString.bAppend(";");
                else first = true;

                positionsString.bAppend(rs[0].sValue + "-" + rs[1].sValue);
                rs.MoveNext();
            }

            return positionsString.sString;
        }

        /// <summary>
        /// Returns the print batch ID for a collective batch and creates it on first use. The ID is
        /// cached in a client value keyed by the batch ID, so later items reuse it.
        /// </summary>
        private static int mlGetBatchPrintID(ClientInfo oClientInfo, int lBatchID)
        {
            int lBatchPrintID;
            string sDesc;

            lBatchPrintID = ClientValues.glGetClientValue(oClientInfo, "ColDeliveryBatchPrintID" + lBatchID.ToString(), 0);

            if (lBatchPrintID != 0)
                return lBatchPrintID;

            // The default description is the translated caption plus the current short date and
            // time; the before-event may replace it.
            sDesc = Dictionary.gsTranslate(oClientInfo, "Lieferungen erstellen") + " " + System.DateTime.Now.ToShortDateString() + " " + System.DateTime.Now.ToShortTimeString();

            DynamicObject oParamsEvent = new();
            oParamsEvent.set_Prop("BatchID", lBatchID);
            oParamsEvent.set_Prop("Desc", sDesc);

            SysEvents.gbRaiseBeforeEventObject(oClientInfo, "ColDeliveriesProcess", "GetBatchPrint", "", oParamsEvent);

            sDesc = oParamsEvent.get_sProp("Desc", "");

            lBatchPrintID = ToolFunctions.glGetNewPrintBatchID(oClientInfo, sDesc, (int)ToolFunctions.wfEnumPrintOrderTypes.Sales, oClientInfo.oClientProperties.lDivisionNr);
            ClientValues.gbSetClientValue(oClientInfo, "ColDeliveryBatchPrintID" + lBatchID.ToString(), lBatchPrintID);
            // The final description is also stored, keyed by the new print batch ID.
            ClientValues.gbSetClientValue(oClientInfo, "ColDeliveryBatchPrintDesc" + lBatchPrintID.ToString(), sDesc);

            return lBatchPrintID;
        }

        /// <summary>
        /// Adds one print job per form that gsGetFormsToPrint returns for the saved order, all to
        /// the given print batch. It always returns true.
        /// </summary>
        private static bool mbCreatBatchPrint(ClientInfo oClientInfo, int lOrderID, int lBatchPrintID, string sDesc)
        {
            string sOrderID;
            string sBatchID;
            string sDataXML;
            int lReturn;

            XmlDocument oDoc = new();

            sOrderID = DataTypeFunctions.gsCStr(lOrderID);
            sBatchID = DataTypeFunctions.gsCStr(lBatchPrintID);

            bool bUseOptionalForms = GeneralProperties.gbGetGeneralProperty(oClientInfo, "ColDeliveriesWithOptionalForms", false, 0, 0);
            string sForms;

            sForms = ToolFunctions.gsGetFormsToPrint(oClientInfo, sOrderID, "Sales", bUseOptionalForms, ToolFunctions.wfEnumPrintFormTypes.DirectOrServer, true);

            string[] sFormIDArray;

            sFormIDArray = StringFunctions.Split(sForms, ";");
            // UBound gives the last index, so the loop bound is inclusive.
            var loopTo = BasicFunctions.UBound(sFormIDArray);

            for (int iFormIDArrayIndex = 0; iFormIDArrayIndex <= loopTo; iFormIDArrayIndex++)
            {
                // The batch description is escaped for the XML; the other values are numbers.
                sDataXML = string.Concat(new object[]
                {
                "<Call><Params>",
                "<OrderType>Sales</OrderType>",
                "<RecordID>" + sOrderID + "</RecordID>",
                "<BatchID>" + sBatchID + "</BatchID>",
                "<BatchDataDesc>" + XmlFunctions.gsXMLEncode(sDesc) + "</BatchDataDesc>",
                "<FormID>" + sFormIDArray[iFormIDArrayIndex] + "</FormID>",
                "</Params></Call>"
                });

                // The same XmlDocument is reloaded for each form before it is handed to
                // gnAddBatchData.
                oDoc.loadXML(sDataXML);
                lReturn = ToolFunctions.gnAddBatchData(oClientInfo, (int)ToolFunctions.wfEnumPrintOrderTypes.Sales, oDoc);
            }

            return true;
        }
        #endregion
    }
}
