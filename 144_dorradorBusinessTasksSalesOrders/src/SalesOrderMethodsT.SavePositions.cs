/*
 * Validates and saves sales order positions. Three recursive checks decide whether a position's
 * product, and every product in its nested combinations, is locked by its product state for
 * offers, orders or deliveries. A before-event can override each check, and every refusal is
 * appended to the order's "Message" property. mbCheckOrderTypeDivision may refuse the order's
 * type/division pair or move the order to another division. mbSaveSalesOrderPos writes one
 * position: it assigns combination IDs; on final saves it posts state, stock and planning; then it
 * either deletes the position with its dependent rows or inserts/updates its row and saves its
 * children. mbSavePositionState keeps the State1..State10 counters and Completed flags of
 * tdSalesOrderMainPos in step with the position.
 */
using System;
using System.Data.SqlClient;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.General;
using dorrador.BusinessTasks.Stock.StockVariants;

namespace dorrador.BusinessTasks.Sales.Orders
{
    public partial class SalesOrderMethodsT
    {
	/// <summary>
	/// Returns false as soon as the product, or any product reached through colComb and its nested
	/// Combinations, has a state whose SalesOfferLock flag is set. A ProductID of 0 skips the state
	/// lookup but still walks the combinations. An empty colComb ends the recursion with true.
	/// </summary>
	private static bool mbCheckProductStateOffer(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lProductID, Collection colComb)
    {
        int lProductState = 0;

        // The order, position and product are handed to before-event handlers so they can take
        // over the check.
        DynamicObject oArgs = new DynamicObject();
        oArgs.set_Prop("Order", oSalesOrder);
        oArgs.set_Prop("Pos", oPos);
        oArgs.set_Prop("ProductID", lProductID);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "CheckProductStateOffer", "", oArgs);

        // A handler that sets Checked decides alone: its Message is appended and its Result
        // returned, with no lock lookup or recursion. Result defaults to false, so setting only
        // Checked blocks the position.
        if (oArgs.get_bProp("Checked", false))
        {
            oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + oArgs.get_sProp("Message", ""));
            return oArgs.get_bProp("Result", false);
        }

        // State 0 means "no state" and no lock applies; a ProductID of 0 also leaves the state at
        // 0.
        if (lProductID != 0)
            lProductState = ProductTools.glGetProductState(oClientInfo, lProductID);

        if (lProductState != 0)
        {
            bool bError = DataMethods.gbGetDBValue(oClientInfo, "SalesOfferLock", "tdProductStates", ("StateID=" + lProductState.ToString()), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bError)
            {
                // The reason text is taken from the first non-empty source in this order: the
                // product's own ProductStateText, then the state's SalesOfferLockDesc, then a
                // generic German sentence wrapped around the state's StateDesc.
                string sMessage = DataMethods.gsGetDBValue(oClientInfo, "ProductStateText", "tdProducts", ("ProductID=" + lProductID.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMessage.bIsNullOrEmpty()) sMessage = DataMethods.gsGetDBValue(oClientInfo, "SalesOfferLockDesc", "tdProductStates", ("StateID=" + lProductState.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMessage.bIsNullOrEmpty()) 
                {
                    sMessage = DataMethods.gsGetDBValue(oClientInfo, "StateDesc", "tdProductStates", ("StateID=" + lProductState.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sMessage = "Der Artikel hat den Status " + sMessage + " und ist für diese Belegart gesperrt.";
                }

                string sNotProcesed = Dictionary.gsTranslate(oClientInfo, "Die Position $1 kann nicht verarbeitet werden.");
                // "$1" in the translated header is replaced with the PosNumber; for PosNumber "3"
                // the header names position 3, followed by a line break and the product's entity
                // description. A translation must therefore keep "$1".
                sNotProcesed = StringFunctions.Replace(sNotProcesed, "$1", oPos.oMember.get_sProp("PosNumber", ""), true) + StringFunctions.vbCrLf() + Entities.gsGetEntityDesc(oClientInfo, "Products", lProductID);

                // The text is appended, not assigned, so refusals from several positions and
                // levels accumulate on the order.
                oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sNotProcesed + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, sMessage) + StringFunctions.vbCrLf());
                return false;
            }
        }

        // Each combination is checked with its own ProductID and its own Combinations, so the
        // whole tree is covered depth-first.
        foreach (SalesOrderPosComb oPosComb in colComb)
        {
            if (!mbCheckProductStateOffer(oClientInfo, oSalesOrder, oPos, oPosComb.oMember.get_lProp("ProductID", 0), oPosComb.Combinations)) return false;
        }
        return true;
    }

    /// <summary>
    /// Same flow as mbCheckProductStateOffer, but it raises "CheckProductStateOrder" and reads
    /// SalesOrderLock and SalesOrderLockDesc.
    /// </summary>
    private static bool mbCheckProductStateOrder(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lProductID, Collection colComb)
    {
        int lProductState = 0;

        DynamicObject oArgs = new DynamicObject();
        oArgs.set_Prop("Order", oSalesOrder);
        oArgs.set_Prop("Pos", oPos);
        oArgs.set_Prop("ProductID", lProductID);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "CheckProductStateOrder", "", oArgs);

        if (oArgs.get_bProp("Checked", false))
        {
            oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + oArgs.get_sProp("Message", ""));
            return oArgs.get_bProp("Result", false);
        }

        if (lProductID != 0)
            lProductState = ProductTools.glGetProductState(oClientInfo, lProductID);

        if (lProductState != 0)
        {
            bool bError = DataMethods.gbGetDBValue(oClientInfo, "SalesOrderLock", "tdProductStates", ("StateID=" + lProductState.ToString()), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bError)
            {
                string sMessage = DataMethods.gsGetDBValue(oClientInfo, "ProductStateText", "tdProducts", ("ProductID=" + lProductID.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMessage.bIsNullOrEmpty()) sMessage = DataMethods.gsGetDBValue(oClientInfo, "SalesOrderLockDesc", "tdProductStates", ("StateID=" + lProductState.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMessage.bIsNullOrEmpty()) 
                {
                    sMessage = DataMethods.gsGetDBValue(oClientInfo, "StateDesc", "tdProductStates", ("StateID=" + lProductState.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sMessage = "Der Artikel hat den Status " + sMessage + " und ist für diese Belegart gesperrt.";
                }

                string sNotProcesed = Dictionary.gsTranslate(oClientInfo, "Die Position $1 kann nicht verarbeitet werden.");
                sNotProcesed = StringFunctions.Replace(sNotProcesed, "$1", oPos.oMember.get_sProp("PosNumber", ""), true) + StringFunctions.vbCrLf() + Entities.gsGetEntityDesc(oClientInfo, "Products", lProductID);

                oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sNotProcesed + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, sMessage) + StringFunctions.vbCrLf());
                return false;
            }
        }

        foreach (SalesOrderPosComb oPosComb in colComb)
        {
            if (!mbCheckProductStateOrder(oClientInfo, oSalesOrder, oPos, oPosComb.oMember.get_lProp("ProductID", 0), oPosComb.Combinations)) return false;
        }
        return true;
    }

    /// <summary>
    /// Same flow as mbCheckProductStateOffer, but it raises "CheckProductStateDelivery" and reads
    /// SalesDeliveryLock and SalesDeliveryLockDesc.
    /// </summary>
    private static bool mbCheckProductStateDelivery(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oPos, int lProductID, Collection colComb)
    {
        int lProductState = 0;

        DynamicObject oArgs = new DynamicObject();
        oArgs.set_Prop("Order", oSalesOrder);
        oArgs.set_Prop("Pos", oPos);
        oArgs.set_Prop("ProductID", lProductID);
        SysEvents.gbRaiseBeforeEventObject(oClientInfo, "SalesOrder", "CheckProductStateDelivery", "", oArgs);

        if (oArgs.get_bProp("Checked", false))
        {
            oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + oArgs.get_sProp("Message", ""));
            return oArgs.get_bProp("Result", false);
        }

        if (lProductID != 0)
            lProductState = ProductTools.glGetProductState(oClientInfo, lProductID);

        if (lProductState != 0)
        {
            bool bError = DataMethods.gbGetDBValue(oClientInfo, "SalesDeliveryLock", "tdProductStates", ("StateID=" + lProductState.ToString()), false, PublicEnums.wfEnumDataSources.wfDataSourceData);
            if (bError)
            {
                string sMessage = DataMethods.gsGetDBValue(oClientInfo, "ProductStateText", "tdProducts", ("ProductID=" + lProductID.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMessage.bIsNullOrEmpty()) sMessage = DataMethods.gsGetDBValue(oClientInfo, "SalesDeliveryLockDesc", "tdProductStates", ("StateID=" + lProductState.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (sMessage.bIsNullOrEmpty()) 
                {
                    sMessage = DataMethods.gsGetDBValue(oClientInfo, "StateDesc", "tdProductStates", ("StateID=" + lProductState.ToString()), "", PublicEnums.wfEnumDataSources.wfDataSourceData);
                    sMessage = "Der Artikel hat den Status " + sMessage + " und ist für diese Belegart gesperrt.";
                }

                string sNotProcesed = Dictionary.gsTranslate(oClientInfo, "Die Position $1 kann nicht verarbeitet werden.");
                sNotProcesed = StringFunctions.Replace(sNotProcesed, "$1", oPos.oMember.get_sProp("PosNumber", ""), true) + StringFunctions.vbCrLf() + Entities.gsGetEntityDesc(oClientInfo, "Products", lProductID);

                oSalesOrder.oMember.set_Prop("Message", oSalesOrder.oMember.get_sProp("Message", "") + sNotProcesed + StringFunctions.vbCrLf() + Dictionary.gsTranslate(oClientInfo, sMessage) + StringFunctions.vbCrLf());
                return false;
            }
        }

        foreach (SalesOrderPosComb oPosComb in colComb)
        {
            if (!mbCheckProductStateDelivery(oClientInfo, oSalesOrder, oPos, oPosComb.oMember.get_lProp("ProductID", 0), oPosComb.Combinations)) return false;
        }
        return true;
    }

		/// <summary>
		/// Looks up the rule for the order's DivisionNr and OrderType. With no rule the order is
		/// allowed. With a rule that is not forbidden, the order is allowed and moved to
		/// TargetDivision if one is set and OrderState is 0. With a forbidden rule, the order is
		/// allowed only if it can be moved, and is then moved. Example: division 1, type 5, rule
		/// forbidden with target 2: OrderState 0 sets DivisionNr to 2 and returns true, while
		/// OrderState 1 returns false.
		/// </summary>
		private static bool mbCheckOrderTypeDivision(ClientInfo oClientInfo, SalesOrder oSalesOrder)
		{
			string sFilter = ("DivisionNr=" + oSalesOrder.oMember.get_lProp("DivisionNr", 0).ToString() +
			                  " AND OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0).ToString());
			FastRecordset frsResult = DataMethods.gfrsGetFastRecordset(oClientInfo, "IsForbidden,TargetDivision", "tdSalesOrderTypeDivisions", sFilter, "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);

			if (frsResult.EOF) return true;
		
			// Index 0 is IsForbidden and index 1 is TargetDivision, following the column list
			// passed above.
			if (!frsResult[0].bValue)
			{
				if (frsResult[1].lValue == 0) return true;
				// Only orders whose OrderState is still 0 are moved; otherwise the division stays
				// unchanged and the result is still true.
				if (oSalesOrder.oMember.get_lProp("OrderState", 0) == 0) oSalesOrder.oMember.set_Prop("DivisionNr", frsResult[1].lValue);
				return true;
			}

			if (frsResult[1].lValue == 0) return false;
			if (oSalesOrder.oMember.get_lProp("OrderState", 0) != 0) return false;
			oSalesOrder.oMember.set_Prop("DivisionNr", frsResult[1].lValue);
			return true;
		}

		/// <summary>
		/// Collects one "PosNumber - ProductNumber" line for each combination whose split does not
		/// add up to its BaseQuantityS. Variant mismatches go into sPosVar and serial-number
		/// mismatches into sPosSer; both are passed by ref and only ever appended to. Example:
		/// BaseQuantityS 5 with variant quantities 2 and 2 gives 4, so a line is added. Nested
		/// combinations are visited only when CombinationsMark is 1.
		/// </summary>
		private static void mValidateOrderCombinationVariants(SalesOrderPos oPos, Collection colComb, bool bStock, ref string sPosVar, ref string sPosSer)
		{
			foreach (SalesOrderPosComb oNextComb in colComb)
			{
				// With bStock set, HasVariants and HasSerialNumbers are checked; otherwise only
				// HasMainVariants and variant quantities are.
				if (bStock)
				{
					if (oNextComb.oMember.get_lProp("HasVariants", 0) != 0)
					{
						Decimal cTotalQuantity = 0;
						foreach (SalesOrderPosCombVar oVariant in oNextComb.Variants)
							cTotalQuantity += oVariant.oMember.get_cProp("BaseQuantity", 0);

						if (cTotalQuantity != oNextComb.oMember.get_cProp("BaseQuantityS", 0))
							sPosVar = sPosVar + oPos.oMember.get_sProp("PosNumber", "") + " - " + oNextComb.oMember.get_sProp("ProductNumber", "") + StringFunctions.vbCrLf();
					}

					if (oNextComb.oMember.get_lProp("HasSerialNumbers", 0) != 0)
					{
						Decimal cTotalQuantity = 0;
						// The serial count is the number of serial numbers over all variants of
						// the combination, compared with the same BaseQuantityS.
						foreach (SalesOrderPosCombVar oVariant in oNextComb.Variants)
							cTotalQuantity += oVariant.SerialNumbers.Count();

						if (cTotalQuantity != oNextComb.oMember.get_cProp("BaseQuantityS", 0))
							sPosSer = sPosSer + oPos.oMember.get_sProp("PosNumber", "") + " - " + oNextComb.oMember.get_sProp("ProductNumber", "") + StringFunctions.vbCrLf();
					}

				}
				else
				{
					if (oNextComb.oMember.get_lProp("HasMainVariants", 0) != 0)
					{
						Decimal cTotalQuantity = 0;
						foreach (SalesOrderPosCombVar oVariant in oNextComb.Variants)
							cTotalQuantity += oVariant.oMember.get_cProp("BaseQuantity", 0);

						if (cTotalQuantity != oNextComb.oMember.get_cProp("BaseQuantityS", 0))
							sPosVar = sPosVar + oPos.oMember.get_sProp("PosNumber", "") + " - " + oNextComb.oMember.get_sProp("ProductNumber", "") + StringFunctions.vbCrLf();
					}
				}

				// The recursion keeps the same bStock and the same ref strings, so nested
				// mismatches land in the caller's lists.
				if (oNextComb.oMember.get_lProp("CombinationsMark", 0) == 1)
					mValidateOrderCombinationVariants(oPos, oNextComb.Combinations, bStock, ref sPosVar, ref sPosSer);
			}

		}

		/// <summary>
		/// Saves one position. Combination IDs are set first. On final saves, state, stock and
		/// planning are posted. Then the position is either deleted, or inserted/updated followed
		/// by attributes, combinations, variants and commissions. It returns false only when saving
		/// stock fails. Exceptions are logged and rethrown.
		/// </summary>
		private static bool mbSaveSalesOrderPos(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, bool bFinal, SalesOrderType oType)
		{

			try
			{
				int lOrderID = oSalesOrder.oMember.get_lProp("OrderID", 0);
				int lOrderPosID = oSalesPos.oMember.get_lProp("OrderPosID", 0);

				// The ID held on the position drives this existence test, the combination IDs and
				// every delete below. No row means an insert.
				bool bInsert = !DataMethods.gbDBExists(oClientInfo, "OrderPosID", "tdSalesOrderPos", ("OrderPosID=" + lOrderPosID.ToString()), PublicEnums.wfEnumDataSources.wfDataSourceData);
				// A position deleted before it was ever stored has nothing to remove. It returns
				// here and is not removed from oSalesOrder.Positions.
				if (bInsert && oSalesPos.oMember.get_lProp("PosDeleted", 0) != 0)  
				{
					return true;
				}

				bool bDoCombinations = oSalesPos.oMember.get_lProp("CombinationsMark", 0) == 1;
				if (bDoCombinations) mbSetPosCombinationIDs(oClientInfo, oSalesOrder, lOrderPosID, oSalesPos.Combinations, 0);

				// Final saves post the position: mbSavePositionState runs first, so its counter
				// changes are already written if stock fails on the next line. MainPosQuantity is
				// then set to BaseQuantity, so the next final save posts only the difference.
				// Example: the first final save posts 10; after the quantity changes to 12, the
				// next one posts 2.
				if (bFinal)
				{
					mbSavePositionState(oClientInfo, oSalesOrder, oSalesPos, oType);
					if (!mbSavePositionStock(oClientInfo, oSalesOrder, oSalesPos, oType)) return false;
					mbSavePositionPlanning(oClientInfo, oSalesOrder, oSalesPos, oType);
					oSalesPos.oMember.set_Prop("MainPosQuantity", oSalesPos.oMember.get_cProp("BaseQuantity", 0));
					if (bDoCombinations) mbSetPosCombinationMainQuantity(oClientInfo, oSalesOrder, oSalesPos.Combinations);
				}

				string sSql;
				// The delete path runs for deleted positions on final saves, or when nothing has
				// been posted yet (MainPosQuantity 0). Otherwise a deleted position falls through
				// and its row is still written.
				if (oSalesPos.oMember.get_lProp("PosDeleted", 0) != 0 && (bFinal || oSalesPos.oMember.get_cProp("MainPosQuantity", 0) == 0))
				{
					// Types that post to State1 only also drop the position's stock reservation,
					// if one is linked and can be loaded.
					if (oType.lStateOutput == 1 && oSalesPos.oMember.get_lProp("ReservationPosID", 0) != 0)
					{
						dorrador.BusinessTasks.Stock.StockReservation.ReservationPosition oReserv = new Stock.StockReservation.ReservationPosition();
						if (oReserv.bLoad(oClientInfo, oSalesPos.oMember.get_lProp("ReservationPosID", 0))) oReserv.bDelete(oClientInfo);
					}

					// Dependent rows are deleted before the tdSalesOrderPos row. Blanket order
					// lines pointing at this position as order or delivery get their link set to
					// NULL.
					if (!bInsert)
					{
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCommissions", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombSerialNumbers", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombVariants", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosCombinations", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosSerialNumbers", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosVariants", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdAttributeValues", "EntityID=3100 AND RecordID=" + lOrderPosID.ToString());
						DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPos", "OrderPosID=" + lOrderPosID.ToString());
						DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "SalesOrderPosIDOrder=NULL", "SalesOrderPosIDOrder=" + lOrderPosID.ToString());
						DataMethods2.glDBUpdate(oClientInfo, "tdBlanketOrderProductPos", "SalesOrderPosIDDelivery=NULL", "SalesOrderPosIDDelivery=" + lOrderPosID.ToString());
					}
					// The position is removed from memory by PosIndex, and the remaining positions
					// are renumbered from 0. Example: indexes 0, 1, 2 minus 1 become 0, 1.
					oSalesOrder.Positions.bRemove(oSalesPos.oMember.get_lProp("PosIndex", 0));
					int lIndex = 0;
					foreach (SalesOrderPos oPos in oSalesOrder.Positions)
					{
						oPos.oMember.set_Prop("PosIndex", lIndex);
						lIndex++;
					}
					return true;
				}

				if (bInsert)
				{
					sSql = "DivisionNr,OrderID";
					string sSqlValues = oSalesOrder.oMember.get_lProp("DivisionNr", 0).ToString() + "," + lOrderID.ToString();

					// The filter "1=2" yields no rows; the recordset is used only for column
					// information such as the PosNumber size, to which PosNumber is cut.
					Recordset rstPos = DataMethods.grsGetDBRecordsetCache(oClientInfo, "*", "tdSalesOrderPos", "1=2", "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					oSalesPos.oMember.set_Prop("PosNumber", StringFunctions.Left(oSalesPos.oMember.get_sProp("PosNumber", ""), rstPos["PosNumber"].Size));
					// DivisionNr and OrderID are taken from the order, and the same two column
					// names are passed to both expression builders.
					DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oSalesPos.oMember, rstPos, "DivisionNr,OrderID", ref sSql, ref sSqlValues);
					rstPos.Close();

					string sExpr = "INSERT INTO tdSalesOrderPos(" + sSql + ") VALUES(" + sSqlValues + ")";
					DataMethods2.glDBExecute(oClientInfo, sExpr);

				} 
				else
				{
					string sSqlValues = "";

					// The existing row is loaded for the update builder. If the builder yields no
					// assignments, no UPDATE is issued.
					Recordset rstPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdSalesOrderPos", "OrderPosID=" + lOrderPosID.ToString(), "", "", PublicEnums.wfEnumDataSources.wfDataSourceData);
					oSalesPos.oMember.set_Prop("PosNumber", StringFunctions.Left(oSalesPos.oMember.get_sProp("PosNumber", ""), rstPos["PosNumber"].Size));
					DynamicObjectTools.gbBuildUpdateExpression(oClientInfo, oSalesPos.oMember, rstPos, "DivisionNr,OrderID", ref sSqlValues);
					rstPos.Close();

					if (sSqlValues.bIsNotNullOrEmpty()) DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderPos", sSqlValues, "OrderPosID=" + lOrderPosID.ToString());
				}

				// Child data is saved only after the position row exists. Variants are saved when
				// either variants or serial numbers are flagged.
				mbSaveAttributes(oClientInfo, oSalesOrder, oSalesPos);

				if (bDoCombinations) mbSavePosCombinations(oClientInfo, oSalesOrder, oSalesPos, 0, oSalesPos.Combinations);

				if (oSalesPos.oMember.get_lProp("HasVariants", 0) != 0 || oSalesPos.oMember.get_lProp("HasSerialNumbers", 0) != 0)
					mbSavePosVariants(oClientInfo, oSalesOrder, oSalesPos);

				mbSavePosCommissions(oClientInfo, oSalesOrder, oSalesPos);

				return true;

			}

			catch (Exception x)
			{
				// The exception is logged and rethrown, so the caller still sees the failure.
				oClientInfo.LogSysEvent("Error in mbSaveSalesOrderPos: " + x.Message);
				throw (x);
			}
		}

		/// <summary>
		/// Only product and calc-item positions are handled. With lStateOutput 0, only the
		/// Completed flags of an existing main position are set. Otherwise each bit i of
		/// |lStateOutput| selects the State(i+1) counter, and the sign gives the direction. Each
		/// selected counter gets sign × (BaseQuantity − MainPosQuantity), or sign ×
		/// −MainPosQuantity for deleted positions, which reverses what was posted. Example:
		/// lStateOutput −3, BaseQuantity 10, MainPosQuantity 4: State1 and State2 each get −6.
		/// </summary>
		private static bool mbSavePositionState(ClientInfo oClientInfo, SalesOrder oSalesOrder, SalesOrderPos oSalesPos, SalesOrderType oType)
		{
			int lMainPosID;
			string sSql = "";
			string sUpdate = "";
			string sInsert = "";
			decimal[] colStates = new decimal[11];

			try
			{
				if (oSalesPos.oMember.get_lProp("PosType", 0) != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeProduct && oSalesPos.oMember.get_lProp("PosType", 0) != (int)PublicEnums.wfEnumSalesPosTypes.wfSalesPosTypeCalcItem) { return true; }

				bool bDeleted = (oSalesPos.oMember.get_bProp("PosDeleted", false));
				lMainPosID = oSalesPos.oMember.get_lProp("MainPosID", 0);

				if (oType.lStateOutput == 0)
				{
					if (lMainPosID != 0 && !bDeleted)
					{
						if (oSalesPos.oMember.get_bProp("PosCompleted", false) || oSalesOrder.oMember.get_bProp("OrderCompleted", false))
						{
							sSql = "UPDATE tdSalesOrderMainPos SET " + 
						 				" Completed1 = -1 , " +
						 				" Completed2 = -1 " +
						 				" WHERE MainPositionID= " + lMainPosID.ToString();
							DataMethods2.glDBExecute(oClientInfo, sSql);
						}
						else if (oSalesPos.oMember.get_bProp("PosCompleted1", false) || oSalesOrder.oMember.get_bProp("OrderCompleted1", false))
						{
							sSql = "UPDATE tdSalesOrderMainPos SET " + 
						 				" Completed1 = -1 " +
						 				" WHERE MainPositionID= " + lMainPosID.ToString();
							DataMethods2.glDBExecute(oClientInfo, sSql);
						}
					}
					return true;
				}

				// Bits 0 to 9 map to State1 to State10; counters whose bit is clear stay 0 and are
				// skipped below.
				for (int i = 0; i <= 9; i++)
				{
					if ((System.Math.Abs(oType.lStateOutput) & DataTypeFunctions.glCInt(System.Math.Pow(2, i))) != 0)
					{
						if (bDeleted)
							colStates[i] = System.Math.Sign(oType.lStateOutput) * -oSalesPos.oMember.get_cProp("MainPosQuantity", 0);
						else
							colStates[i] = System.Math.Sign(oType.lStateOutput) * (oSalesPos.oMember.get_cProp("BaseQuantity", 0) - oSalesPos.oMember.get_cProp("MainPosQuantity", 0));
					}
				}

				// A new main position gets the next record ID, stored back on the position so
				// later saves take the update branch. Only non-zero counters appear in the column
				// list; sSql is reused here as the value list.
				if (lMainPosID == 0)
				{
					lMainPosID = RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderMainPos");
					oSalesPos.oMember.set_Prop("MainPosID", lMainPosID);
					for (int i = 0; i <= 9; i++)
					{
						if (colStates[i] != 0)
						{
							sInsert = sInsert + ",State" + (i + 1).ToString();
							sSql = sSql + "," + DataTypeFunctions.Str(colStates[i]);
						}
					}

					sInsert = "INSERT INTO tdSalesOrderMainPos(MainPositionID,InitialOrderID,ProductID" + sInsert +  ") " +
								           "VALUES(" + 
								           lMainPosID.ToString() + "," +
								           oSalesOrder.lOrderID.ToString() + "," +
								           oSalesPos.oMember.get_lProp("ProductID", 0).ToString() + sSql + ")";
				}
				else
				{
					// Existing counters are increased in place, for example "State2 = State2+-6".
					// With no non-zero deltas, sInsert stays empty, nothing runs and bResult is
					// true.
					for (int i = 0; i <= 9; i++)
					{
						if (colStates[i] != 0)
						{
							if (sUpdate.bIsNotNullOrEmpty()) sUpdate = sUpdate + ", ";
							sUpdate = sUpdate + "State" + (i + 1).ToString() + " = State" + (i + 1).ToString() + "+" + DataTypeFunctions.Str(colStates[i]);
						}
					}
					if (sUpdate.bIsNotNullOrEmpty()) sInsert = "UPDATE tdSalesOrderMainPos SET " + sUpdate + " WHERE MainPositionID=" + lMainPosID.ToString();
				}

				bool bResult;
				if (sInsert.bIsNotNullOrEmpty()) bResult = (DataMethods2.glDBExecute(oClientInfo, sInsert)) != 0;
				else bResult = true;

				// Explicit completion marks both flags. Otherwise the flags are recomputed from
				// the counters. Example: State1 10, State2 10, State3 4 gives Completed1 −1 and
				// Completed2 0.
				if (!bDeleted && (oSalesPos.oMember.get_bProp("PosCompleted", false) || oSalesOrder.oMember.get_bProp("OrderCompleted", false)))
				{
					sSql = "UPDATE tdSalesOrderMainPos SET " + 
								" Completed1 = -1 , " +
								" Completed2 = -1 " +
								" WHERE MainPositionID= " + lMainPosID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);
				}
				else
				{
					sSql = "UPDATE tdSalesOrderMainPos SET " +
									" Completed1 = CASE WHEN State1 <= State2 THEN -1 ELSE 0 END , " +
									" Completed2 = CASE WHEN State2 = State3 THEN -1 ELSE 0 END" +
									" WHERE MainPositionID= " + lMainPosID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);

					// This option clears Completed1 for a negative State1 with a larger State2.
					// Example: State1 −5, State2 0 was marked complete by the CASE and is cleared
					// again.
					if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOrderTransformNegativeOrders", false))
					{
						sSql = "UPDATE tdSalesOrderMainPos SET " + 
								" Completed1 = 0 " +
								" WHERE MainPositionID= " + lMainPosID.ToString() +
								"   AND State1<0 AND State2>State1";
							DataMethods2.glDBExecute(oClientInfo, sSql);
					}

					// This option marks Completed1 when State1 is 0 and State2 equals a negative
					// State3. Example: 0, −3, −3 is not caught by the CASE, since 0 <= −3 is
					// false.
					if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Sales_SetCompletedOnNullOrder", false))
					{
						sSql = "UPDATE tdSalesOrderMainPos SET " + 
								" Completed1 = -1 " +
								" WHERE State1=0 AND State2=State3 AND State2<0" +
								" AND MainPositionID= " + lMainPosID.ToString();
							DataMethods2.glDBExecute(oClientInfo, sSql);
					}

					// Explicit PosCompleted1 or OrderCompleted1 runs last, so it wins over the
					// recomputed and option-based values.
					if (!bDeleted && (oSalesPos.oMember.get_bProp("PosCompleted1", false) || oSalesOrder.oMember.get_bProp("OrderCompleted1", false)))
					{
						sSql = "UPDATE tdSalesOrderMainPos SET " + 
									" Completed1 = -1 " +
									" WHERE MainPositionID= " + lMainPosID.ToString();
						DataMethods2.glDBExecute(oClientInfo, sSql);
					}
				}

				// The supplier-delivery mark is only ever set here, never cleared, whatever branch
				// ran above.
				if (oSalesPos.oMember.get_bProp("IsSupplierDelivery", false))
				{
					sSql = "UPDATE tdSalesOrderMainPos SET " + 
							" IsSupplierDelivery = -1 " +
							" WHERE MainPositionID= " + lMainPosID.ToString();
					DataMethods2.glDBExecute(oClientInfo, sSql);
				}

				return bResult;

			}
			catch (Exception x)
			{
				// The exception is logged and rethrown.
				oClientInfo.LogSysEvent("Error in mbSaveSalesOrderPos: " + x.Message);
				throw (x);
			}
		}
	}
}
