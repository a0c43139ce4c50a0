using System;
using System.Collections.Generic;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.DataMethods;
using static dorrador.Sys.Data.DataMethods2;
using static dorrador.Sys.Data.DataTools;
using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.BooleanFunctions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.DynamicObject;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Main.SysEvents;
using static dorrador.Sys.Main.Currencies;
using dorrador.BusinessTasks.Purchase.Orders;
using static dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderMethodsT;
using static dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderMethods;
using static dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderTools;
using static dorrador.BusinessTasks.Purchase.Orders.PurchaseOrderPosMethods;

namespace dorrador.BusinessTasks.Purchase.Proposals
{
    /// <summary>
    /// Holds only static members; no state is shared between calls other than what is passed in.
    /// </summary>
    public class PurchaseOrders
    {

        /// <summary>
        /// Returns the reserved order batch ID when at least one order was saved, otherwise 0. It
        /// also returns 0 early on an empty batch list, a vetoing event, a failed order init or a
        /// product that cannot be set. Each order is committed in its own transaction by
        /// mbSaveOrder, so orders saved before an early return stay saved, while the order being
        /// built at that moment is not saved.
        /// </summary>
        public static int glCreatePurchaseOrders(ClientInfo oClientInfo, string sBatchIDs, string sClause, CreateOrderParams oParams)
        {
            bool bRefreshRecordset;
            string sTables;
            string sFilter;
            Recordset rs;
            int lLastVariantID;
            int lLastProductID;
            // Normalised delivery date of the pending position, compared with each following row
            // when aggregating daily or weekly.
            DateTime dtLastDeliveryDate = DataTypeFunctions.dtNull;
            int lOrderType;
            // Semicolon-separated IDs of the proposals consumed by the current order, for example
            // "12;15", handed to mbSaveOrder to mark them processed.
            string sLastProposalIDs;
            // The current order and the pending position; the position only joins the order when
            // it is flushed through mbAddPosition.
            PurchaseOrder oLastOrder = null;
            PurchaseOrderPos oLastPos = null;
            int lOrderBatchID;

            int lSupplierID;
            int lLastProjectID;
            int lNewProjectID;
            int lDecimals;
            bool bNewVariant;


            // Last position number used in the current order; cleared for each new order so
            // numbering starts again.
            string sPosNumber = "";
            // Counts orders that mbSaveOrder saved; decides whether a batch row is written and
            // which value is returned.
            int lCount = 0;

            string sDescription;
            string sBatchNumber;

            // SortDispo einlesen
            int lPurchaseOrderSortDispoCreation = GeneralProperties.glGetGeneralProperty(oClientInfo, "PurchaseOrderSortDispoCreation");


            sTables = "tdPurchaseProposals pp " +
                    " INNER JOIN tdPurchaseProposalBatches ppb ON pp.BatchID=ppb.BatchID ";
            // The products table is needed when the clause refers to product columns and whenever
            // sorting by p.ProductNumber is configured, because the sort order below uses alias p.
            if ((InStr(1, sClause, "ProductNumber", false) != 0) || (InStr(1, sClause, "ProductGroup", false) != 0) || (lPurchaseOrderSortDispoCreation == 1))
                sTables += " INNER JOIN tdProducts p ON pp.ProductID=p.ProductID ";
            // The suppliers table is joined only when the clause mentions SupplierNumber; other
            // clauses must not use alias s.
            if (InStr(1, sClause, "SupplierNumber", false) != 0)
                sTables += " INNER JOIN tdSuppliers s ON pp.SupplierID=s.SupplierID ";

            // Only rows with a real supplier and no ProcessDate are taken; mbSaveOrder sets
            // ProcessDate, so proposals already turned into orders are skipped on later runs.
            sFilter = "pp.SupplierID IS NOT NULL AND ProcessDate IS NULL AND pp.SupplierID<>0";

            // The caller's clause is appended as SQL text exactly as given.
            if (bIsNotNullOrEmpty(sClause))
                sFilter += " AND " + sClause;

            // With no batch IDs there is nothing to select, so nothing is created and 0 is
            // returned.
            if (bIsNullOrEmpty(sBatchIDs)) return 0;
            // A semicolon means several IDs: "3;7" becomes "pp.BatchID IN (3,7)" through
            // msGetIDList; a single ID passes through glCInt.
            if (InStr(1, sBatchIDs, ";", true) != 0)
                sFilter += " AND pp.BatchID IN (" + msGetIDList(sBatchIDs) + ") ";
            else
                sFilter += " AND pp.BatchID=" + glCInt(sBatchIDs).ToString();


            lOrderType = oParams.lOrderType;
            // An order type of 0 falls back to wfOrderTypeOrder.
            if (lOrderType == 0) lOrderType = (int)dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumOrderTypes.wfOrderTypeOrder;


            // The batch ID is reserved before any order is saved so that each saved order can be
            // linked to it in tdPurchaseProposalOrders; the batch header row itself is only
            // inserted at the end if lCount is above 0.
            lOrderBatchID = RecordID.glGetNextRecordID(oClientInfo, "tdPurchaseProposalOrders");

            lSupplierID = 0;
            sLastProposalIDs = "";
            lLastProjectID = 0;
            lLastProductID = 0;
            bRefreshRecordset = false;
            lLastVariantID = 0;

            Recordset rs2;
            PurchaseOrderPosRef oRef;
            DynamicObject oProps = new DynamicObject();

            string sFields;
            string sOrder;

            string sMessage = "";


            sFields = "pp.*, ppb.BatchType, ppb.ReferenceID";
            // Grouping below only compares each row with the previous one, so it depends on this
            // order: supplier, batch type and reference first (which decide the order), then
            // product and delivery date (which decide the position). Rows of one group that are
            // not adjacent would end up in separate orders or positions.
            sOrder = "pp.SupplierID,ppb.BatchType, ppb.ReferenceID,pp.ProductID,DeliveryDate";
            if (lPurchaseOrderSortDispoCreation == 1)
            {
                sOrder = "pp.SupplierID,ppb.BatchType, ppb.ReferenceID,p.ProductNumber,DeliveryDate";
            }

            // The query parts travel through oProps so the before-event handler can change any of
            // them; the possibly changed values are read back right after.
            oProps.set_Prop("Fields", sFields);
            oProps.set_Prop("Tables", sTables);
            oProps.set_Prop("Clause", sFilter);
            oProps.set_Prop("Order", sOrder);

            // A handler that refuses stops the run before any query is made, adding its message as
            // an error.
            if (!gbRaiseBeforeEventObject(oClientInfo, "CreatePurchaseOrders", "DataRecord", sBatchIDs, oProps, ref sMessage))
            {
                oClientInfo.oErrors.bAdd(sMessage);
                return 0;
            }

            sFields = oProps.get_sProp("Fields", "");
            sTables = oProps.get_sProp("Tables", "");
            sFilter = oProps.get_sProp("Clause", "");
            sOrder = oProps.get_sProp("Order", "");

            rs = grsGetDBRecordset(oClientInfo, sFields, sTables, sFilter, "", sOrder, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
            sMessage = "";

            // The after-event handler may replace the recordset; the replacement is read back
            // below, and if reading it raises wfSysException the recordset from the query is kept.
            oProps.set_Prop("Recordset", rs);

            if (!gbRaiseAfterEventObject(oClientInfo, "CreatePurchaseOrders", "DataRecord", sBatchIDs, oProps, ref sMessage))
            {
                oClientInfo.oErrors.bAdd(sMessage);
                return 0;
            }


            try
            {
                rs = (Recordset)oProps.get_vntProp("Recordset", null);
            }
            catch (wfSysException) { };

            while (!rs.EOF)
            {
                bRefreshRecordset = false;
                lNewProjectID = 0;
                bool bNewOrder = false;
                // Only for batch type 4 is the batch's ReferenceID taken as the project; rows from
                // other batch types count as project 0.
                if (rs.get_Item("BatchType").lValue == 4)
                    lNewProjectID = rs.get_Item("ReferenceID").lValue;



                // A new order starts when the supplier or the project differs from the previous
                // row, so rows (S1, P0), (S1, P0), (S2, P0) give two orders. The first row always
                // starts one because lSupplierID begins at 0 and the filter excludes supplier 0.
                bNewOrder = (rs.get_Item("SupplierID").lValue != lSupplierID) || (lNewProjectID != lLastProjectID);

                // A fresh property object per row carries the previous supplier and project plus
                // the proposed decision; a handler can override the decision by setting
                // ReturnNewOrder.
                oProps = new DynamicObject();
                oProps.set_Prop("Recordset", rs);
                oProps.set_Prop("SupplierID", lSupplierID);
                oProps.set_Prop("ProjectID", lLastProjectID);
                oProps.set_Prop("NewProjectID", lNewProjectID);
                oProps.set_Prop("NewOrder", bNewOrder);

                sMessage = "";
                if (!gbRaiseBeforeEventObject(oClientInfo, "CreatePurchaseOrders", "CreateNewOrder", "", oProps, ref sMessage))
                {
                    oClientInfo.oErrors.bAdd(sMessage);
                    return 0;
                }

                if (oProps.bPropExists("ReturnNewOrder")) bNewOrder = oProps.get_bProp("ReturnNewOrder", false);

                // Closing the previous order: the pending position is added first, minimum
                // quantities are corrected on all its positions, then it is saved. A failed save
                // is not counted but does not stop the loop.
                if (bNewOrder)
                {
                    if (oLastOrder != null)
                    {
                        if (oLastPos != null) mbAddPosition(oClientInfo, oLastOrder, oLastPos);
                        if (oParams.bShowMinQuantity) mCorrectMinQuantities(oClientInfo, oLastOrder);


                        if (mbSaveOrder(oClientInfo, oLastOrder, sLastProposalIDs, lOrderBatchID)) lCount++;
                    }

                    lLastProjectID = lNewProjectID;



                    lSupplierID = rs.get_Item("SupplierID").lValue;
                    // If the new order cannot be set up, the run ends with 0; orders saved earlier
                    // remain.
                    oLastOrder = moInitOrder(oClientInfo, lSupplierID, lLastProjectID, lOrderType);
                    if (oLastOrder == null) return 0;

                    sPosNumber = "";
                    sLastProposalIDs = "";
                    // A new order always forces a new position, and the previous pending position
                    // was already flushed above.
                    bRefreshRecordset = true;
                    if (oParams.bShowProcurementTime) oLastOrder.oMember.set_Prop("ShowDeliveryDate", -1);

                    oLastPos = null;
                }

                // A new position starts when the product changes. For the same product, aggregate
                // None always starts a new one, Daily and Weekly start one only when the
                // normalised delivery date differs, and any other aggregate value merges all rows
                // of that product regardless of date.
                if (lLastProductID != rs.get_Fields("ProductID").lValue)
                    bRefreshRecordset = true;
                else
                    if (oParams.lAggregate == PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateNone)
                    bRefreshRecordset = true;
                else
                    if (oParams.lAggregate == PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateDaily)
                {
                    if (dtLastDeliveryDate != mdtGetDeliveryDate(oClientInfo, oParams, rs.get_Fields("DeliveryDate").dtValue, rs.get_Fields("ProcurementTime").lValue))
                        bRefreshRecordset = true;
                }
                else
                    if (oParams.lAggregate == PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateWeekly)
                {
                    if (dtLastDeliveryDate != mdtGetDeliveryDate(oClientInfo, oParams, rs.get_Fields("DeliveryDate").dtValue, rs.get_Fields("ProcurementTime").lValue))
                        bRefreshRecordset = true;
                }


                // P2 Variante - beim Platform-Upgrade vergessen aufzunehmen
                // die Position kann aber trotzdem *nicht* mit andereen zusammengefasst werden 
                if (rs.get_Item("BlanketOrderProductPosID").lValue != 0) bRefreshRecordset = true;

                // A row tied to a blanket order position, or whose blanket order product differs
                // from the previous row's, is never merged into an existing position.
                if (lLastVariantID != rs.get_Item("BlanketOrderProductID").lValue) bRefreshRecordset = true;


                // Stored before the merge decision so that the next row compares against this row,
                // and copied onto the position below.
                lLastVariantID = rs.get_Item("BlanketOrderProductID").lValue;
                if (!bRefreshRecordset)
                {
                    // For products with variants that would otherwise merge: without
                    // bCombineVariants each row gets its own position; with it, rows are split
                    // when the product has VariantPrices, or when its product type is a resource
                    // list and OrderSplitComponentVariantPos is set. lLastProductID equals the
                    // current product here, since a product change would already have forced a new
                    // position.
                    if (rs.get_Fields("HasVariants").lValue != 0)
                    {
                        if (oParams.bCombineVariants)
                        {
                            bRefreshRecordset = gbGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lLastProductID, false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                            if (gbGetDBValue(oClientInfo, "pt.IsResourceList", "tdProductTypes pt INNER JOIN tdProducts p ON pt.ProductTypeID=p.ProductType", "p.ProductID=" + lLastProductID, false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "OrderSplitComponentVariantPos")) bRefreshRecordset = true;
                        }
                        else
                        {
                            bRefreshRecordset = true;
                        }
                    }
                }

                if (bRefreshRecordset)
                {
                    // The finished position is moved into the order before the new one replaces
                    // it.
                    if (oLastPos != null) mbAddPosition(oClientInfo, oLastOrder, oLastPos);


                    lLastProductID = rs.get_Fields("ProductID").lValue;
                    // The stored date is already normalised, which is what later rows are compared
                    // with.
                    dtLastDeliveryDate = mdtGetDeliveryDate(oClientInfo, oParams, rs.get_Fields("DeliveryDate").dtValue, rs.get_Fields("ProcurementTime").lValue);

                    oLastPos = new PurchaseOrderPos();
                    oLastPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle);

                    // Builds on the previous number of this order, or on the empty string for the
                    // first position.
                    sPosNumber = PurchaseOrderTools.gsGetNextPositionNumber(sPosNumber);
                    oLastPos.oMember.set_Prop("PosNumber", sPosNumber);

                    // A product that cannot be set aborts the whole run; the current order and its
                    // positions are not saved.
                    if (!gbSetProduct(oClientInfo, oLastOrder, oLastPos, lLastProductID, false))
                    {
                        oClientInfo.oErrors.bAdd(0, "Fehler beim Setzen des Artikels " + lLastProductID, "",
                            dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        return 0;
                    }
                    oLastPos.oMember.set_Prop("DeliveryDate", dtLastDeliveryDate);
                    // Both quantities start at 0 because each row adds its BaseQuantity below;
                    // Quantity is only derived from BaseQuantity in mbAddPosition.
                    oLastPos.oMember.set_Prop("BaseQuantity", 0);
                    oLastPos.oMember.set_Prop("Quantity", 0);

                    // The unit is applied through gbSetProductUnit and then Unit is also set
                    // directly from the proposal field.
                    gbSetProductUnit(oClientInfo, oLastOrder, oLastPos, rs.get_Fields("Unit").sValue);
                    oLastPos.oMember.set_Prop("Unit", rs.get_Fields("Unit").Value);
                    //Einkaufspreis
                    oLastPos.oMember.set_Prop("Price", gcCurrConvert(oClientInfo, rs.get_Fields("Price").cValue, oClientInfo.oClientProperties.dtBookingDate
                                                    , rs.get_Fields("CurrUnit").sValue, 0, oLastOrder.oMember.get_sProp("CurrUnit"), 0, false));
                    // rund auf Einkaufspreisgenauigkeit runden
                    lDecimals = oLastPos.oMember.get_lProp("PriceDecimals");
                    // The price, converted from the proposal currency into the order currency at
                    // the booking date, is rounded to the position's PriceDecimals with the
                    // wfRoundUp mode; fewer than 1 decimal is treated as 2.
                    if (lDecimals < 1) lDecimals = 2;
                    oLastPos.oMember.set_Prop("Price", gcRound(oLastPos.oMember.get_cProp("Price"), lDecimals, DataTypeFunctions.wfEnumRoundMode.wfRoundUp));

                    // Discount and price unit are taken from the first row of the position; later
                    // merged rows do not change them.
                    oLastPos.oMember.set_Prop("Discount", rs.get_Fields("Discount").cValue);
                    oLastPos.oMember.set_Prop("PriceUnit", rs.get_Fields("PriceUnit").cValue);


                    // hier alles übertragen was in den vorgangsposition fehlt
                    if (bIsNotNullOrEmpty(rs.get_Fields("ProductPurchaseNumber").sValue)) oLastPos.oMember.set_Prop("PurchaseNumber", rs.get_Fields("ProductPurchaseNumber").sValue);
                    // Purchase number, names and position text from the proposal replace what
                    // gbSetProduct filled in only when they are not empty.
                    if (bIsNotNullOrEmpty(rs.get_Fields("ProductPurchaseName1").sValue)) oLastPos.oMember.set_Prop("Name1", rs.get_Fields("ProductPurchaseName1").sValue);
                    if (bIsNotNullOrEmpty(rs.get_Fields("ProductPurchaseName2").sValue)) oLastPos.oMember.set_Prop("Name2", rs.get_Fields("ProductPurchaseName2").sValue);
                    if (bIsNotNullOrEmpty(rs.get_Fields("ProductPosText").sValue)) oLastPos.oMember.set_Prop("PosText", rs.get_Fields("ProductPosText").sValue);
                }

                // Every row, whether it started the position or was merged, adds its BaseQuantity:
                // two rows of 10 and 5 give 15. The blanket order fields are overwritten per row,
                // so the last merged row's values are kept for mbSaveOrder.
                oLastPos.oMember.set_Prop("BaseQuantity", oLastPos.oMember.get_cProp("BaseQuantity") + rs.get_Fields("BaseQuantity").cValue);
                oLastPos.oMember.set_Prop("tmpBlanketOrderProductID", lLastVariantID);
                oLastPos.oMember.set_Prop("tmpBlanketOrderProductPosID", rs.get_Item("BlanketOrderProductPosID").lValue);


                if (rs.get_Fields("HasVariants").lValue != 0)
                {
                    // Variant quantities of this proposal are summed into the position's variants
                    // by VariantID; bNewVariant is true here when a matching variant already
                    // exists. Example: variant 7 with 4 from one row and 3 from a merged row
                    // becomes one variant with 7.
                    rs2 = grsGetDBRecordset(oClientInfo, "VariantID,BaseQuantity", "tdPurchaseProposalVariants", "ProposalID=" + rs.get_Fields("ProposalID").lValue,
                                                        "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                    while (!rs2.EOF)
                    {
                        PurchaseOrderPosVar oVariant = null;
                        bNewVariant = false;
                        foreach (PurchaseOrderPosVar slVar in oLastPos.Variants)
                        {
                            if (slVar.oMember.get_lProp("VariantID") == rs2.get_Fields("VariantID").lValue)
                            {
                                bNewVariant = true;
                                oVariant = slVar;
                                break;
                            }
                        }

                        if (!bNewVariant)
                        {
                            oVariant = new PurchaseOrderPosVar();
                            oVariant.oMember.set_Prop("VariantID", rs2.get_Fields("VariantID").lValue);
                            oVariant.oMember.set_Prop("BaseQuantity", rs2.get_Fields("BaseQuantity").cValue);
                            oLastPos.Variants.Add(oVariant);
                        }
                        else
                            oVariant.oMember.set_Prop("BaseQuantity", oVariant.oMember.get_cProp("BaseQuantity") + rs2.get_Fields("BaseQuantity").cValue);

                        rs2.MoveNext();
                    }
                    rs2.Close();
                }

                // lRefCount counts only sales order position references (type 0) that are new to
                // this position in the current row; lOrderPosID keeps the last of them.
                int lRefCount = 0;
                int lOrderPosID = 0;
                rs2 = grsGetDBRecordset(oClientInfo, "ReferenceType,ReferenceID", "tdPurchaseProposalReferences", "ProposalID=" + rs.get_Fields("ProposalID").lValue,
                                                    "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                while (!rs2.EOF)
                {
                    bNewVariant = false;
                    foreach (PurchaseOrderPosRef slRef in oLastPos.PosReferences)
                    {
                        // A reference with the same type and ID already on the position is not
                        // added again.
                        if (slRef.lReferenceID == rs2.get_Fields("ReferenceID").lValue && slRef.lReferenceType == rs2.get_Fields("ReferenceType").lValue) bNewVariant = true;
                    }

                    if (!bNewVariant)
                    {
                        oRef = new PurchaseOrderPosRef();
                        oRef.lReferenceID = rs2.get_Fields("ReferenceID").lValue;
                        oRef.lReferenceType = rs2.get_Fields("ReferenceType").lValue;
                        oLastPos.PosReferences.Add(oRef);


                        if (oRef.lReferenceType == 0)      // 0 = Verkaufsauftragsposition
                        {
                            lRefCount += 1;
                            lOrderPosID = oRef.lReferenceID;
                        }
                    }


                    rs2.MoveNext();
                }
                rs2.Close();

                // wenn es nur auf einen Auftragsposition geht, Projekt dieses Auftragsposition ermitteln
                if (lRefCount == 1)
                {
                    // With exactly one new sales order position reference in this row, its sales
                    // order's project is copied to the position only when that sales position's
                    // BaseQuantity equals the position's summed BaseQuantity so far: 20 against 20
                    // sets the project, 20 against 15 does not. A later row that adds no new
                    // reference leaves an earlier ProjectID unchanged.
                    int lProjectID = 0;
                    // scl - Projekt aus Auftragsposition nur zuordnen wenn Menge 1:1 stimmt
                    decimal cOrderedQuantity = gcGetDBValue(oClientInfo, "BaseQuantity", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    if (cOrderedQuantity == oLastPos.oMember.get_cProp("BaseQuantity"))
                    {
                        int lOrderID = glGetDBValue(oClientInfo, "OrderID", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                        lProjectID = glGetDBValue(oClientInfo, "ProjectID", "tdSalesOrders", "OrderID=" + lOrderID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                    }
                    if (lProjectID != 0)
                    {
                        oLastPos.oMember.set_Prop("ProjectID", lProjectID);
                    }
                }


                // Every consumed proposal is recorded, so after rows 12 and 15 the list reads
                // "12;15".
                if (bIsNotNullOrEmpty(sLastProposalIDs)) sLastProposalIDs += ";";
                sLastProposalIDs += rs.get_Fields("ProposalID").lValue.ToString();

                rs.MoveNext();
            }
            rs.Close();

            // The loop only flushes at a group boundary, so the last order and its pending
            // position are added, corrected and saved here.
            if (oLastOrder != null)
            {
                if (oLastPos != null) mbAddPosition(oClientInfo, oLastOrder, oLastPos);
                if (oParams.bShowMinQuantity) mCorrectMinQuantities(oClientInfo, oLastOrder);

                if (mbSaveOrder(oClientInfo, oLastOrder, sLastProposalIDs, lOrderBatchID)) lCount++;
            }

            if (lCount > 0)
            {


                // The highest BatchDesc of this user on the booking date is looked up; max
                // compares the descriptions as text.
                sBatchNumber = gsGetDBValue(oClientInfo, "max(BatchDesc)", "tdPurchaseProposalOrderBatches", "UserName = " + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) +
                                                    " AND CreationDate = " + gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);

                // The running number is the last three characters plus one: a description ending
                // in "004" gives "005", and no earlier batch gives "001".
                if (bIsNullOrEmpty(sBatchNumber))
                    sBatchNumber = "001";
                else
                    sBatchNumber = Format(Val(Right(sBatchNumber, 3)) + 1, "000");

                // The description joins the user description cut to 31 characters, the booking
                // date and the running number with " - ".
                sDescription = Left(User.gsGetUserDesc(oClientInfo), 31) + " - " +
                            oClientInfo.oClientProperties.dtBookingDate.ToShortDateString() + " - " +
                            sBatchNumber;


                // The batch header uses the ID reserved at the start, so it matches the
                // OrderBatchID written for each saved order.
                sFilter = "INSERT INTO tdPurchaseProposalOrderBatches" +
                         "(OrderBatchID,CreationDate,UserName,BatchDesc)" +
                         "VALUES (" + lOrderBatchID + "," +
                         gsDate2Sql(oClientInfo.oClientProperties.dtBookingDate) + "," +
                         dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," +
                         gsStr2Sql(sDescription) + ")";

                glDBExecute(oClientInfo, sFilter);
                return lOrderBatchID;
            }
            else
                return 0;
        }


        /// <summary>
        /// Turns "5;9" into "5,9" for an SQL IN list; every segment, including empty ones from a
        /// trailing semicolon, is passed through glCInt so only integers reach the SQL text.
        /// </summary>
        private static string msGetIDList(string sIDs)
        {
            List<string> lstIDs = new List<string>();
            foreach (string sID in sIDs.Split(';'))
                lstIDs.Add(glCInt(sID).ToString());
            return string.Join(",", lstIDs);
        }


        /// <summary>
        /// Builds and saves an empty order header for one supplier and project and returns it, or
        /// null on any failure. A failed supplier adds an error naming the supplier ID; a failed
        /// gbNew or order type returns null without adding one here.
        /// </summary>
        private static PurchaseOrder moInitOrder(ClientInfo oClientInfo, int lSupplierID, int lProjectID, int lOrderType)
        {
            int lDefaultWarehouse;
            string sMessage = "";

            PurchaseOrder oOrder = new PurchaseOrder();
            if (!oOrder.gbNew(oClientInfo))
                return null;

            if (!oOrder.gbInitOrderType(oClientInfo, lOrderType))
                return null;

            if (!gbSetSupplier(oClientInfo, oOrder, lSupplierID))
            {
                oClientInfo.oErrors.bAdd(0, "Lieferant " + lSupplierID + " konnte nicht gesetzt werden", "",
                                        dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                return null;
            }

            // A project sets ProjectID on the order and, when the project has one, its
            // DefaultWarehouse.
            if (lProjectID != 0)
            {
                oOrder.oMember.set_Prop("ProjectID", lProjectID);
                lDefaultWarehouse = glGetDBValue(oClientInfo, "DefaultWarehouse", "tdProjects", "ProjectID=" + lProjectID, 0);
                if (lDefaultWarehouse != 0)
                    oOrder.oMember.set_Prop("DefaultWarehouse", lDefaultWarehouse);
            }


            sMessage = "";

            DynamicObject oProps = new DynamicObject();
            oProps.set_Prop("SupplierID", lSupplierID);
            oProps.set_Prop("ProjectID", lProjectID);
            oProps.set_Prop("OrderType", lOrderType);
            oProps.set_Prop("Order", oOrder);

            // The after-event handler receives the prepared order and may change it or veto it; a
            // veto returns null with its message as an error.
            if (!gbRaiseAfterEventObject(oClientInfo, "CreatePurchaseOrders", "InitOrder", "", oProps, ref sMessage))
            {
                oClientInfo.oErrors.bAdd(sMessage);
                return null;
            }

            // The header is saved before any positions are added; the returned ID is not checked
            // here.
            glSavePurchaseOrder(oClientInfo, oOrder);

            return oOrder;
        }


        /// <summary>
        /// Saves one finished order and records its links, returning true only when the transaction
        /// commits. It returns false when the order is null, a handler cancels, the transaction
        /// cannot begin or the save yields no order ID; any exception rolls back and is rethrown as
        /// wfAppException.
        /// </summary>
        private static bool mbSaveOrder(ClientInfo oClientInfo, PurchaseOrder oOrder, string sProposalIDs, int lOrderBatchID)
        {
            try
            {
                int lOrderID;
                string sMessage;

                if (oOrder == null) return false;

                DynamicObject oProps = new DynamicObject();

                oProps.set_Prop("Order", oOrder);
                oProps.set_Prop("OrderBatchID", lOrderBatchID);
                oProps.set_Prop("ProposalIDs", sProposalIDs);

                // This before event signals cancellation through the Cancel property, not through
                // its return value.
                gbRaiseBeforeEventObject(oClientInfo, "PurchaseProposals", "SaveOrder", "", oProps);
                if (oProps.get_bProp("Cancel", false)) return false; // Cancel true

                // Everything from here to the commit runs in one transaction, so a failed save
                // also undoes the processed marks and links below.
                if (!oClientInfo.oDataConn.gbBeginTrans(oClientInfo)) return false;

                // Vorgang neu berechnen
                gbRecalcOrder(oClientInfo, oOrder);

                // Prüfung, ob noch benötigte Felder qm_Einkauf.wfs fehlen
                decimal cOrderAmount = 0;
                string sMinOrderComments = "";
                // gbComplete starts from the supplier minimum order value check and can only turn
                // false afterwards. An order saved as not complete also gets temporary dispo
                // planning entries after the save.
                bool gbComplete = gbCheckSupplierMinOrderValue(oClientInfo, oOrder, ref cOrderAmount, ref sMinOrderComments);


                // When Purchase_DontCheckMandatoryFieldsAuto is set the mandatory field checks are
                // skipped and the order is flagged; gbComplete then reflects only the minimum
                // order value check.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_DontCheckMandatoryFieldsAuto"))
                {
                    oOrder.oMember.set_Prop("DontCheckMandatoryFields", true);
                }
                else
                {
                    if (gbComplete && GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_MandatoryFieldReferenceText"))
                    {
                        if (bIsNullOrEmpty(oOrder.oMember.get_sProp("ReferenceText"))) gbComplete = false;
                    }

                    if (gbComplete && GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_MandatoryFieldReferenceSign"))
                    {
                        if (bIsNullOrEmpty(oOrder.oMember.get_sProp("ReferenceSign"))) gbComplete = false;
                    }

                    if (gbComplete && GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_MandatoryFieldReferenceOrderNumber"))
                    {
                        if (bIsNullOrEmpty(oOrder.oMember.get_sProp("ReferenceOrderNumber"))) gbComplete = false;
                    }

                    if (gbComplete && GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_MandatoryFieldSupplierDateText"))
                    {
                        // For SupplierDate the value must be a valid date rather than a non-empty
                        // text.
                        if (!gbDate(oOrder.oMember.get_dtProp("SupplierDate"))) gbComplete = false;
                    }

                    if (gbComplete && GeneralProperties.gbGetGeneralProperty(oClientInfo, "Purchase_MandatoryFieldShipmentCondition"))
                    {
                        if (bIsNullOrEmpty(oOrder.oMember.get_sProp("ShipmentCondition"))) gbComplete = false;
                    }
                }

                string sNewPosText = "";
                // The text template is only used when both general properties are set and the
                // template is not empty.
                if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "BlanketPurchaseOrderShowProposalReference"))
                {
                    sNewPosText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "BlanketPurchaseOrderProposalReferenceText");
                }


                if (bIsNotNullOrEmpty(sNewPosText))
                {
                    int lBlanketOrderID;
                    int lProductPosID;
                    int lBlanketOrderProductID;
                    DateTime dtRefDate;

                    // alle Positionstexte Anpassen
                    foreach (PurchaseOrderPos slPos in oOrder.Positions)
                    {
                        // Only positions created from a blanket order product get the template
                        // text.
                        if (slPos.oMember.get_lProp("tmpBlanketOrderProductID") != 0)
                        {
                            // Rahmabestellposition komplett nicht mehr vorhanden -> bestimme uns neue Position versuchen
                            lBlanketOrderProductID = slPos.oMember.get_lProp("tmpBlanketOrderProductID");

                            lProductPosID = slPos.oMember.get_lProp("tmpBlanketOrderProductPosID");
                            // A stored blanket position ID is dropped when it now belongs to a
                            // different blanket order product.
                            if (lProductPosID != 0)
                            {
                                int lTemp = glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProductPos", "ProductPosID=" + lProductPosID, 0);
                                if (lBlanketOrderProductID != lTemp) lProductPosID = 0;
                            }

                            lBlanketOrderID = glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID, 0);


                            // Without a blanket order for the product the position text is left as
                            // it is.
                            if (lBlanketOrderID != 0)
                            {
                                string sReplace = sNewPosText;
                                string sReplaceValue;

                                // $1 = Rahmenbestellnummer
                                if (InStr(-1, sReplace, "$1", true) > 0)
                                {
                                    sReplaceValue = gsGetDBValue(oClientInfo, "BlanketOrderNumber", "tdBlanketPurchaseOrders", "BlanketOrderID=" + lBlanketOrderID, "");
                                    sReplace = Replace(sReplace, "$1", sReplaceValue, true);
                                }

                                // $2 = Bestelldatum von
                                if (InStr(-1, sReplace, "$2", true) > 0)
                                {
                                    // A missing date comes back as new DateTime(0); when gbDate
                                    // rejects it the placeholder is replaced by an empty string.
                                    dtRefDate = gdtGetDBValue(oClientInfo, "OrderDateFrom", "tdBlanketPurchaseOrders", "BlanketOrderID=" + lBlanketOrderID, new DateTime(0));
                                    if (gbDate(dtRefDate)) sReplaceValue = dtRefDate.ToShortDateString(); else sReplaceValue = "";
                                    sReplace = Replace(sReplace, "$2", sReplaceValue, true);
                                }

                                // $3 = Bestelldatum bis
                                if (InStr(-1, sReplace, "$3", true) > 0)
                                {
                                    dtRefDate = gdtGetDBValue(oClientInfo, "OrderDateTo", "tdBlanketPurchaseOrders", "BlanketOrderID=" + lBlanketOrderID, new DateTime(0));
                                    if (gbDate(dtRefDate)) sReplaceValue = dtRefDate.ToShortDateString(); else sReplaceValue = "";
                                    sReplace = Replace(sReplace, "$3", sReplaceValue, true);
                                }

                                // The filled template is put in front of any existing position
                                // text, separated by two line breaks only when that text is not
                                // empty.
                                if (bIsNotNullOrEmpty(slPos.oMember.get_sProp("PosText"))) sReplace += "<br><br>";

                                slPos.oMember.set_Prop("PosText", sReplace + slPos.oMember.get_sProp("PosText"));
                            }
                        }
                    }
                }


                if (gbComplete)
                {
                    // When an approval applies and differs from the order's current one, the
                    // approval level is reset to 0. If a next approval level exists, the order is
                    // saved as not complete.
                    int lApprovalID = PurchaseOrderApprovals.glGetApprovalID(oClientInfo, oOrder);
                    if (lApprovalID != 0)
                    {
                        if (oOrder.oMember.get_lProp("ApprovalID") != lApprovalID)
                        {
                            oOrder.oMember.set_Prop("ApprovalID", lApprovalID);
                            oOrder.oMember.set_Prop("ApprovalLevelID", 0);
                        }

                        lApprovalID = PurchaseOrderApprovals.glGetNextLevelID(oClientInfo, oOrder);
                        if (lApprovalID != 0)
                        {
                            gbComplete = false;
                        }
                    }
                }

                // A result of 0 adds an error with the supplier number and the order's message and
                // rolls everything back.
                lOrderID = glSavePurchaseOrder(oClientInfo, oOrder, gbComplete);

                if (lOrderID == 0)
                {
                    oClientInfo.oErrors.bAdd(0, oOrder.oMember.get_sProp("SupplierNumber") + ": " + oOrder.oMember.get_sProp("Message"), "",
                        dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                    oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                    return false;
                }


                if (!gbComplete) gbAddTempDispoProductPlanning(oClientInfo, oOrder);

                // Marks all consumed proposals processed with the current time; "12;15" becomes
                // "12,15" for the IN list. This is what keeps them out of later runs.
                glDBUpdate(oClientInfo, "tdPurchaseProposals", "ProcessDate=" + gsDateTime2Sql(DateTime.Now), "ProposalID IN (" + Replace(sProposalIDs, ";", ",", true) + ")");

                // One link row per distinct proposal batch in this order, tying batch, order and
                // order batch together.
                sMessage = "INSERT INTO tdPurchaseProposalOrders " +
                    "(BatchID,OrderID,CreationDate,UserName,OrderBatchID)  SELECT DISTINCT BatchID," + lOrderID + "," +
                    gsDateTime2Sql(DateTime.Now) + "," + dorrador.Sys.Data.Extensions.gs2Sql(oClientInfo.oClientProperties.sCurrentUser) + "," + lOrderBatchID +
                    " FROM tdPurchaseProposals  WHERE ProposalID IN (" + Replace(sProposalIDs, ";", ",", true) + ")";
                glDBExecute(oClientInfo, sMessage);

                // A batch is marked Completed (-1) once it has no unprocessed proposals left; run
                // inside the transaction, it sees the ProcessDate just set.
                sMessage = "UPDATE tdPurchaseProposalBatches SET Completed=" + -1 + " " +
                                " FROM tdPurchaseProposalBatches pb INNER JOIN tdPurchaseProposalOrders po " +
                                    "   ON pb.BatchID=po.BatchID WHERE po.OrderBatchID = " + lOrderBatchID +
                                    "  AND NOT EXISTS (SELECT ProposalID FROM tdPurchaseProposals WHERE BatchID=po.BatchID and ProcessDate IS NULL)";
                glDBExecute(oClientInfo, sMessage);


                // For positions from blanket order products, the matching blanket order position
                // is linked to the saved order position. The stored position ID is used if it
                // still belongs to the same blanket product; otherwise an unlinked main position
                // with the same product, blanket order and delivery date is searched; if none
                // exists a new one is inserted with the position's BaseQuantity. MainPosID and
                // OrderPosID are read from the position after the save.
                foreach (PurchaseOrderPos slPos in oOrder.Positions)
                {
                    int lProductPosID;
                    int lBlanketOrderID;
                    int lBlanketOrderProductID;

                    if (slPos.oMember.get_lProp("tmpBlanketOrderProductID") != 0)
                    {
                        // Rahmabestellposition komplett nicht mehr vorhanden
                        lBlanketOrderProductID = slPos.oMember.get_lProp("tmpBlanketOrderProductID");

                        lProductPosID = slPos.oMember.get_lProp("tmpBlanketOrderProductPosID");
                        if (lProductPosID != 0)
                        {
                            int lTemp = glGetDBValue(oClientInfo, "BlanketOrderProductID", "tdBlanketPurchaseOrderProductPos", "ProductPosID=" + lProductPosID, 0);
                            if (lBlanketOrderProductID != lTemp) lProductPosID = 0;
                        }

                        lBlanketOrderID = glGetDBValue(oClientInfo, "BlanketOrderID", "tdBlanketPurchaseOrderProducts", "BlanketOrderProductID=" + lBlanketOrderProductID, 0);


                        if (lBlanketOrderID != 0)
                        {
                            if (lProductPosID == 0)
                            {
                                // Position suchen
                                string sClause;
                                sClause = "BlanketOrderProductID=" + lBlanketOrderProductID;
                                sClause = gsClauseAnd(sClause, "BlanketOrderID=" + lBlanketOrderID);
                                sClause = gsClauseAnd(sClause, "DeliveryDate=" + dorrador.Sys.Data.Extensions.gs2Sql(slPos.oMember.get_dtProp("DeliveryDate")));
                                sClause = gsClauseAnd(sClause, "MainPosID IS NULL");
                                sClause = gsClauseAnd(sClause, "PurchaseOrderPosIDOrder IS NULL");

                                lProductPosID = glGetDBValue(oClientInfo, "ProductPosID", "tdBlanketPurchaseOrderProductPos", sClause, 0);
                            }


                            if (lProductPosID != 0)
                            {
                                sMessage = "MainPosID=" + slPos.oMember.get_lProp("MainPosID") +
                                    ", PurchaseOrderPosIDOrder=" + slPos.oMember.get_lProp("OrderPosID");
                                glDBUpdate(oClientInfo, "tdBlanketPurchaseOrderProductPos", sMessage, "ProductPosID=" + lProductPosID);
                            }
                            else
                            {
                                lProductPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBlanketPurchaseOrderProductPos");

                                sMessage = "INSERT INTO tdBlanketPurchaseOrderProductPos" +
                                    "(ProductPosID, BlanketOrderProductID, BlanketOrderID, Quantity, DeliveryDate, " +
                                    " MainPosID, PurchaseOrderPosIDOrder)" +
                                    "VALUES (" + lProductPosID + "," + lBlanketOrderProductID + "," + lBlanketOrderID + "," + Str(slPos.oMember.get_cProp("BaseQuantity")) + ", " +
                                    gsDate2Sql(slPos.oMember.get_dtProp("DeliveryDate")) + ", " + slPos.oMember.get_lProp("MainPosID") + ", " +
                                    slPos.oMember.get_lProp("OrderPosID") + ")";
                                glDBExecute(oClientInfo, sMessage);
                            }
                        }
                    }
                }

                // The result of the after event is not evaluated.
                gbRaiseAfterEventObject(oClientInfo, "PurchaseProposals", "SaveOrder", "", oProps);

                // The commit result is the method's result, so a failed commit reports the order
                // as not saved.
                return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
            }
            catch
            {
                // Any exception rolls back an open transaction and is replaced by a
                // wfAppException, so the caller does not receive the original exception.
                if (oClientInfo.oDataConn.get_gbInTrans(oClientInfo)) oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
                throw new wfAppException("Error in mbSaveOrder");
            }

        }


        /// <summary>
        /// Normalises a proposal delivery date so rows can be compared. Dates before the booking
        /// date move up to it; with bShowProcurementTime the date is at least booking date plus
        /// procurement days, so with booking on the 10th, delivery on the 8th and 5 days
        /// procurement the result is the 15th.
        /// </summary>
        private static DateTime mdtGetDeliveryDate(ClientInfo oClientInfo, CreateOrderParams oParams, DateTime dtDeliveryDate, int lProcurementTime)
        {
            DateTime dtRet = dtDeliveryDate;
            int lChange;

            // Tramintage
            if (dtRet < oClientInfo.oClientProperties.dtBookingDate) dtRet = oClientInfo.oClientProperties.dtBookingDate;

            if (oParams.bShowProcurementTime)
            {
                if (dtRet < DataTypeFunctions.DateAdd("d", lProcurementTime, oClientInfo.oClientProperties.dtBookingDate))
                    dtRet = DataTypeFunctions.DateAdd("d", lProcurementTime, oClientInfo.oClientProperties.dtBookingDate);
            }

            // nächster Wochentag
            if (oParams.lAggregate == PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateWeekly)
            {
                // For weekly aggregation the date moves forward to the configured weekday, never
                // backwards: target 5 with WeekDay 3 adds 2 days, target 2 with WeekDay 6 adds -4
                // + 7 = 3 days, and the same weekday adds 0. All dates of one week thus become
                // equal and merge.
                lChange = (int)oParams.lAggregateWeekday;
                lChange -= DataTypeFunctions.WeekDay(dtRet);
                if (lChange < 0) lChange += 7;
                dtRet = DataTypeFunctions.DateAdd("d", lChange, dtRet);
            }

            return dtRet;
        }

        /// <summary>
        /// Converts the summed base quantity into the order unit, rounds it to QuantityDecimals
        /// with business rounding and writes it back as Quantity and BaseQuantity before adding the
        /// position to the order. Example: BaseQuantity 25, conversion 12, 0 decimals gives 2.0833,
        /// rounded to 2, so Quantity 2 and BaseQuantity 24. Always returns true.
        /// </summary>
        private static bool mbAddPosition(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos)
        {
            // bei Verkauf werden Variantenpositionen gesplittet... 
            // die Gesamtmenge der Varianten ist die Menge auf der Hauptposition - deshalb müssen wir jetzt die Basismengen
            // zusammenrechnen - damit sdie Gesamtmenge stimmt.
            decimal cBaseQuantity = 0;
            decimal cUnitConversion = oPos.oMember.get_cProp("UnitConversion");
            // A missing or zero conversion factor is treated as 1, which also avoids dividing by
            // zero.
            if (cUnitConversion == 0) cUnitConversion = 1;


            // jeweils von Basismenge in Bestelleinheit umrechnen "... / Umrechnungsfaktor" - dann Rundung - dann wieder zurückrechnen
            cBaseQuantity = oPos.oMember.get_cProp("BaseQuantity") / cUnitConversion;
            cBaseQuantity = gcRound(cBaseQuantity, oPos.oMember.get_lProp("QuantityDecimals"), DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);
            oPos.oMember.set_Prop("Quantity", cBaseQuantity);
            oPos.oMember.set_Prop("BaseQuantity", cBaseQuantity * cUnitConversion);

            // Each variant is rounded separately with the position's decimals, so the rounded
            // variant quantities need not add up to the rounded position quantity.
            foreach (PurchaseOrderPosVar oV in oPos.Variants)
            {
                cBaseQuantity = oV.oMember.get_cProp("BaseQuantity") / cUnitConversion;
                cBaseQuantity = gcRound(cBaseQuantity, oPos.oMember.get_lProp("QuantityDecimals"), DataTypeFunctions.wfEnumRoundMode.wfRoundModeBusiness);

                oV.oMember.set_Prop("Quantity", cBaseQuantity);
                oV.oMember.set_Prop("BaseQuantity", cBaseQuantity * cUnitConversion);
            }


            oOrder.Positions.bAdd(oPos);

            return true;
        }

        /// <summary>
        /// Applies gCorrectPosMinQuantities to every position already in the order; it must run
        /// after the last position was added through mbAddPosition.
        /// </summary>
        private static void mCorrectMinQuantities(ClientInfo oClientInfo, PurchaseOrder oOrder)
        {
            foreach (PurchaseOrderPos slPos in oOrder.Positions)
            {
                gCorrectPosMinQuantities(oClientInfo, oOrder, slPos);
            }
        }

        /// <summary>
        /// Raises Quantity of a single product position to the supplier's minimum order quantity
        /// and then up to a whole multiple of the bundle quantity, both converted from the
        /// supplier's PurchaseUnit into the position unit. Example: quantity 23, minimum 50, bundle
        /// 10 gives 50; quantity 23, no minimum, bundle 10 gives Fix(2.3) = 2 bundles = 20, which
        /// is below 23, so 30. Only Quantity changes, not BaseQuantity, and quantities are never
        /// lowered.
        /// </summary>
        public static void gCorrectPosMinQuantities(ClientInfo oClientInfo, PurchaseOrder oOrder, PurchaseOrderPos oPos)
        {
            decimal cQuantity, cMinQuantity, cBundleQuantity;
            string sUnit = "", sOrderUnit;

            int lSupplierID = oOrder.oMember.get_lProp("SupplierID");

            //only for singlepositions
            if (oPos.oMember.get_lProp("ProductID") != 0 && oPos.Variants.Count() == 0)
            {
                cQuantity = oPos.oMember.get_cProp("Quantity");

                //Mindestbestellmenge lesen
                cMinQuantity = gcGetDBValue(oClientInfo, "MinQuantity", "tdProductSuppliers", "ProductID=" + oPos.oMember.get_lProp("ProductID") + " AND SupplierID=" + lSupplierID, 0);

                // A minimum of 0 or less means no minimum for this product and supplier.
                if (cMinQuantity > 0)
                {
                    sUnit = gsGetDBValue(oClientInfo, "PurchaseUnit", "tdProductSuppliers", "ProductID=" + oPos.oMember.get_lProp("ProductID") + " AND SupplierID=" + lSupplierID, "");
                    sOrderUnit = oPos.oMember.get_sProp("Unit");
                    dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, cMinQuantity, sUnit, oPos.oMember.get_lProp("ProductID"), ref cMinQuantity, "", sOrderUnit);
                    if (cMinQuantity > cQuantity)
                    {
                        oPos.oMember.set_Prop("Quantity", cMinQuantity);
                        cQuantity = cMinQuantity;
                    }
                }

                //Packeinheit lesen
                cBundleQuantity = gcGetDBValue(oClientInfo, "BundleQuantity", "tdProductSuppliers", "ProductID=" + oPos.oMember.get_lProp("ProductID") + " AND SupplierID=" + lSupplierID, 0);
                if (cBundleQuantity > 0)
                {
                    decimal lBundles;
                    decimal cNewQuantity = 0;

                    // PurchaseUnit is read only if the minimum quantity branch did not already
                    // load it.
                    if (bIsNullOrEmpty(sUnit))
                        sUnit = gsGetDBValue(oClientInfo, "PurchaseUnit", "tdProductSuppliers", "ProductID=" + oPos.oMember.get_lProp("ProductID") + " AND SupplierID=" + lSupplierID, "");
                    sOrderUnit = oPos.oMember.get_sProp("Unit");
                    dorrador.BusinessTasks.Base.ProductUnits.ProductUnit.gbConvertUnitToUnit(oClientInfo, cBundleQuantity, sUnit, oPos.oMember.get_lProp("ProductID"), ref cBundleQuantity, "", sOrderUnit);

                    // Es dürfen keine Nachkommastellen bei den Einheiten entstehen. Die Einheiten werden im Vorgang nicht gerundet.
                    if (cBundleQuantity > 0)
                    {
                        // Fix cuts the bundle count down to a whole number, and one more bundle is
                        // added when the result falls short of the quantity.
                        lBundles = glCInt(Fix(cQuantity / cBundleQuantity));
                        cNewQuantity = cBundleQuantity * lBundles;
                        if (cNewQuantity < cQuantity) cNewQuantity += cBundleQuantity;
                    }

                    // cNewQuantity stays 0 when the converted bundle size is not positive, so the
                    // quantity is then left unchanged.
                    if (cNewQuantity > cQuantity) oPos.oMember.set_Prop("Quantity", cNewQuantity);
                }
            }
        }


    }
}
