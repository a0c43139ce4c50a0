/*
 * Groups variant quantities of sales order positions by the main variant that glGetMainVariantID
 * reads from tdProductVariants. The planning methods fill a new collection of DynamicObjects with
 * VariantID and Quantity. They sum the position's own variants, stored rows of sibling positions
 * under the same main position, or a combination's variants, and they report whether any nonzero
 * quantity with a nonzero main variant turned up. gbSetVariantOpenQuantity instead nets quantities
 * of other positions through the order type's state flags. It then replaces the position's variant
 * list and converts the base quantities back into the position's unit.
 */
using System;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.Orders {

	public class SalesOrderPosVarTools {
		/// <summary>
		/// Returns true as soon as one variant of the position resolves to a nonzero main variant.
		/// A position without variants gives false.
		/// </summary>
		public static bool gbCheckPlanningVariants(ClientInfo oClientInfo, SalesOrder oOrder,SalesOrderPos oPos){
			foreach(SalesOrderPosVar oVar in oPos.Variants){
				if (glGetMainVariantID(oClientInfo,oPos.oMember.get_lProp("ProductID"),oVar.oMember.get_lProp("VariantID"))!=0){
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// oCol is always replaced by a new collection holding one entry per main variant. The
		/// return value is true if any own variant or database row added a nonzero quantity under a
		/// nonzero main variant.
		/// </summary>
		public static bool gbGetPlanningVariants(ClientInfo oClientInfo, SalesOrder oOrder,SalesOrderPos oPos,SalesOrderType oType,ref Collection oCol,decimal cMaxQuantity=-1){
			int lMainPosID;
			string sSQL,sWhere;
			Recordset oRst;
			bool bPlanningQty=false;
			bool bExist;
			decimal cQuantity;
			int lVariantID,lProductID;
			DynamicObject oCheck=null;

			oCol=new Collection();

			lMainPosID=oPos.oMember.get_lProp("MainPosID");
			lProductID=oPos.oMember.get_lProp("ProductID");

			foreach(SalesOrderPosVar oVar in oPos.Variants){
				// The own BaseQuantity is signed by the order type's PlanningOperation:
				// BaseQuantity 5 with PlanningOperation -1 gives -5, and PlanningOperation 0 makes
				// every own variant contribute nothing.
				cQuantity=oVar.oMember.get_cProp("BaseQuantity")*oType.lPlanningOperation;
				lVariantID=SalesOrderPosVarTools.glGetMainVariantID(oClientInfo,lProductID,oVar.oMember.get_lProp("VariantID"));

				if (cQuantity!=0 && lVariantID!=0){
					bPlanningQty=true;

					bExist=false;
					// A linear search merges variants that share a main variant: two variants that
					// both map to main variant 7, with 3 and 4, give one entry with Quantity 7.
					foreach(DynamicObject oItem in oCol){
						if (oItem.get_lProp("VariantID")==lVariantID){
							bExist=true;
							oCheck=oItem;
							break;
						}
					}
					if (bExist==false){
						oCheck=new DynamicObject();
						oCheck.set_Prop("VariantID",lVariantID);
						oCheck.set_Prop("Quantity",cQuantity);
						oCol.Add(oCheck);
					}
					else{
						oCheck.set_Prop("Quantity",oCheck.get_cProp("Quantity")+cQuantity);
					}

					// For a deleted position the entry just touched is reset to 0 on each pass.
					// This drops the position's own share but keeps the entry in oCol, so the
					// database rows below still add onto it.
					if (oPos.oMember.get_lProp("PosDeleted")!=0){
						oCheck.set_Prop("Quantity",0);
					}
				}
			}

			// Reads other non-deleted positions under the same main position whose order type has
			// a nonzero PlanningOperation. The current OrderPosID is excluded, so its in-memory
			// values above are used instead of its stored ones. The NOLOCK hints read without
			// taking shared locks.
			sSQL=	@"tdSalesOrderPos sp WITH (NOLOCK) " +
						@" INNER JOIN tdSalesOrderMainPos mp WITH (NOLOCK) ON sp.MainPosID=mp.MainPositionID " +
						@" INNER JOIN tdSalesOrders so WITH (NOLOCK) ON sp.OrderID=so.OrderID " +
						@" INNER JOIN tdSalesOrderTypes ot WITH (NOLOCK) ON so.OrderType=ot.OrderType" +
						@" INNER JOIN tdSalesOrderPosVariants spv WITH (NOLOCK) ON sp.OrderPosID=spv.OrderPosID";

			sWhere=	"sp.MainPosID=" + lMainPosID.ToString() + " AND mp.MainPositionID=" + lMainPosID.ToString() +
						" AND ot.PlanningOperation<>0 " +
						" AND sp.PosDeleted=0" +
						" AND sp.OrderPosID<>" + oPos.oMember.get_lProp("OrderPosID");

			oRst=DataMethods.grsGetDBRecordset(oClientInfo,"spv.VariantID,spv.BaseQuantity,ot.PlanningOperation",sSQL,sWhere);

			while(oRst.EOF==false){
				// Each stored row is signed by the PlanningOperation of its own order type, not by
				// oType.
				cQuantity=oRst.get_Fields("BaseQuantity").cValue*oRst.get_Fields("PlanningOperation").lValue;
				lVariantID=SalesOrderPosVarTools.glGetMainVariantID(oClientInfo,lProductID,oRst.get_Fields("VariantID").lValue);

				if (cQuantity!=0 && lVariantID!=0){
					bPlanningQty=true;

					bExist=false;
					foreach(DynamicObject oItem in oCol){
						if (oItem.get_lProp("VariantID")==lVariantID){
							bExist=true;
							oCheck=oItem;
							break;
						}
					}
					if (bExist==false){
						oCheck=new DynamicObject();
						oCheck.set_Prop("VariantID",lVariantID);
						oCheck.set_Prop("Quantity",cQuantity);
						oCol.Add(oCheck);
					}
					else{
						oCheck.set_Prop("Quantity",oCheck.get_cProp("Quantity")+cQuantity);
					}
				}

				oRst.MoveNext();
			}
			oRst.Close();

			// A positive cMaxQuantity is spent on the positive entries in collection order, and
			// negative entries stay as they are. With a cap of 10 and entries 4, 8, 3: the 4 stays
			// and leaves 6, the 8 is cut to 6 and leaves 0, and the 3 is then set to 0. The
			// default of -1 applies no cap.
			if (cMaxQuantity>0){
				foreach(DynamicObject oItem in oCol){
					cQuantity=oItem.get_cProp("Quantity");
					if (cQuantity>0){
						if (cQuantity>cMaxQuantity){
							oItem.set_Prop("Quantity",cMaxQuantity);
							cMaxQuantity=0;
						}
						else{
							cMaxQuantity-=cQuantity;
						}
					}
				}
			}
			return bPlanningQty;
		}

		/// <summary>
		/// Combination counterpart of gbCheckPlanningVariants: true at the first variant of oComb
		/// that resolves to a nonzero main variant.
		/// </summary>
		public static bool gbCheckPlanningVariantsComb(ClientInfo oClientInfo, SalesOrderPosComb oComb){
			foreach(SalesOrderPosCombVar oVar in oComb.Variants){
				if (glGetMainVariantID(oClientInfo,oComb.oMember.get_lProp("ProductID"),oVar.oMember.get_lProp("VariantID"))!=0){
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Groups only the combination's in-memory variants by main variant, with no database read.
		/// It uses the raw BaseQuantity, with no planning-operation sign.
		/// </summary>
		public static bool gbGetPlanningVariantsComb(ClientInfo oClientInfo, SalesOrderPosComb oComb,ref Collection oCol,decimal cMaxQuantity=-1){
			bool bPlanningQty=false;
			bool bExist;
			decimal cQuantity;
			int lVariantID,lProductID;
			DynamicObject oCheck=null;

			oCol=new Collection();

			lProductID=oComb.oMember.get_lProp("ProductID");

			foreach(SalesOrderPosCombVar oVar in oComb.Variants){
				cQuantity=oVar.oMember.get_cProp("BaseQuantity");
				lVariantID=SalesOrderPosVarTools.glGetMainVariantID(oClientInfo,lProductID,oVar.oMember.get_lProp("VariantID"));

				if (cQuantity!=0 && lVariantID!=0){
					bPlanningQty=true;

					bExist=false;
					foreach(DynamicObject oItem in oCol){
						if (oItem.get_lProp("VariantID")==lVariantID){
							bExist=true;
							oCheck=oItem;
							break;
						}
					}
					if (bExist==false){
						oCheck=new DynamicObject();
						oCheck.set_Prop("VariantID",lVariantID);
						oCheck.set_Prop("Quantity",cQuantity);
						oCol.Add(oCheck);
					}
					else{
						oCheck.set_Prop("Quantity",oCheck.get_cProp("Quantity")+cQuantity);
					}
				}
			}
			return bPlanningQty;
		}

		/// <summary>
		/// Groups the stored tdSalesOrderPosCombVariants rows of one combination by main variant
		/// for the given product. It uses the unsigned BaseQuantity, with the same zero filters as
		/// the other planning methods.
		/// </summary>
		public static bool gbGetPlanningVariantsCombInitial(ClientInfo oClientInfo,int lProductID, int lOrderPosCombID,ref Collection oCol,decimal cMaxQuantity=-1){

			bool bPlanningQty=false;
			bool bExist;
			decimal cQuantity;
			int lVariantID;
			DynamicObject oCheck=null;

			oCol=new Collection();

			Recordset oRst=DataMethods.grsGetDBRecordset(oClientInfo,"*","tdSalesOrderPosCombVariants","OrderPosCombID=" + lOrderPosCombID.ToString());

			while(oRst.EOF==false){
				cQuantity=oRst.get_Fields("BaseQuantity").cValue;
				lVariantID=SalesOrderPosVarTools.glGetMainVariantID(oClientInfo,lProductID,oRst.get_Fields("VariantID").lValue);

				if (cQuantity!=0 && lVariantID!=0){
					bPlanningQty=true;

					bExist=false;
					foreach(DynamicObject oItem in oCol){
						if (oItem.get_lProp("VariantID")==lVariantID){
							bExist=true;
							oCheck=oItem;
							break;
						}
					}
					if (bExist==false){
						oCheck=new DynamicObject();
						oCheck.set_Prop("VariantID",lVariantID);
						oCheck.set_Prop("Quantity",cQuantity);
						oCol.Add(oCheck);
					}
					else{
						oCheck.set_Prop("Quantity",oCheck.get_cProp("Quantity")+cQuantity);
					}
				}

				oRst.MoveNext();
			}
			return bPlanningQty;
		}

		/// <summary>
		/// Applies gbSetVariantOpenQuantity to each position with PosType 1 that has variants. It
		/// returns false at the first failure, and positions of other types are left alone.
		/// </summary>
		public static bool gbSetVariantOpenQuantityAll(ClientInfo oClientInfo,SalesOrder oOrder,SalesOrderType oType){
			foreach(SalesOrderPos oPos in oOrder.Positions){
				if (oPos.oMember.get_lProp("PosType")==1 && oPos.Variants.Count()>0){
					if (gbSetVariantOpenQuantity(oClientInfo,oOrder,oPos,oType)==false){
						return false;
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Leaves the variants as they are when their BaseQuantity sum already equals the
		/// position's BaseQuantity. A single variant takes the position's Quantity and BaseQuantity
		/// directly. In every other case the variants are rebuilt from the quantities open on other
		/// positions of the same main position.
		/// </summary>
		public static bool gbSetVariantOpenQuantity(ClientInfo oClientInfo,SalesOrder oOrder,SalesOrderPos oPos,SalesOrderType oType){
			int lMainPosID;
			string sSQL,sWhere;
			Recordset oRst;
			bool bExist;
			decimal cQuantity=0;
			int lVariantID,lProductID;
			DynamicObject oCheck=null;
			Collection oColVariants;

			foreach(SalesOrderPosVar oVar in oPos.Variants){
				cQuantity+=oVar.oMember.get_cProp("BaseQuantity");
			}

			if (cQuantity==oPos.oMember.get_cProp("BaseQuantity")){
				return true;
			}

			if (oPos.Variants.Count()==1){
				SalesOrderPosVar oVar=(SalesOrderPosVar)oPos.Variants[0];
				oVar.oMember.set_Prop("Quantity",oPos.oMember.get_cProp("Quantity"));
				oVar.oMember.set_Prop("BaseQuantity",oPos.oMember.get_cProp("BaseQuantity"));
				return true;
			}

			// Seeds one entry per distinct main variant without a Quantity. VariantID2 keeps the
			// first own variant ID that mapped to that main variant.
			oColVariants=new Collection();
			lMainPosID=oPos.oMember.get_lProp("MainPosID");
			lProductID=oPos.oMember.get_lProp("ProductID");

			foreach(SalesOrderPosVar oVar in oPos.Variants){
				lVariantID=SalesOrderPosVarTools.glGetMainVariantID(oClientInfo,lProductID,oVar.oMember.get_lProp("VariantID"));

				bExist=false;
				foreach(DynamicObject oItem in oColVariants){
					if (oItem.get_lProp("VariantID")==lVariantID){
						bExist=true;
						oCheck=oItem;
						break;
					}
				}
				if (bExist==false){
					oCheck=new DynamicObject();
					oCheck.set_Prop("VariantID",lVariantID);
					oCheck.set_Prop("VariantID2",oVar.oMember.get_lProp("VariantID"));
					oColVariants.Add(oCheck);
				}
			}

			sSQL=	@"tdSalesOrderPos sp WITH (NOLOCK) " +
						@" INNER JOIN tdSalesOrderMainPos mp WITH (NOLOCK) ON sp.MainPosID=mp.MainPositionID " +
						@" INNER JOIN tdSalesOrders so WITH (NOLOCK) ON sp.OrderID=so.OrderID " +
						@" INNER JOIN tdSalesOrderTypes ot WITH (NOLOCK) ON so.OrderType=ot.OrderType" +
						@" INNER JOIN tdSalesOrderPosVariants spv WITH (NOLOCK) ON sp.OrderPosID=spv.OrderPosID";

			sWhere=	"sp.MainPosID=" + lMainPosID.ToString() + " AND mp.MainPositionID=" + lMainPosID.ToString() +
						" AND ot.StateOutput<>0 " +
						" AND sp.PosDeleted=0" +
						" AND sp.OrderPosID<>" + oPos.oMember.get_lProp("OrderPosID");

			oRst=DataMethods.grsGetDBRecordset(oClientInfo,"spv.VariantID,spv.BaseQuantity,ot.StateOutput",sSQL,sWhere);

			// A row whose StateOutput equals this type's StateInput adds its BaseQuantity, and a
			// row whose StateOutput shares a bit with this type's StateOutput subtracts it. With
			// StateInput 2 and StateOutput 4, a row with StateOutput 2 and quantity 10 gives +10.
			// A row with StateOutput 6 and quantity 3 gives -3, since 6 AND 4 is nonzero and 6 is
			// not 2.
			while(oRst.EOF==false){
				cQuantity=0;
				if (oType.lStateInput==oRst.get_Fields("StateOutput").lValue) cQuantity=oRst.get_Fields("BaseQuantity").cValue;
				if ((oType.lStateOutput&oRst.get_Fields("StateOutput").lValue)!=0) cQuantity-=oRst.get_Fields("BaseQuantity").cValue;

				lVariantID=SalesOrderPosVarTools.glGetMainVariantID(oClientInfo,lProductID,oRst.get_Fields("VariantID").lValue);

				// Unlike the planning methods, main variant 0 is not filtered out here, so such
				// rows are grouped under 0.
				if (cQuantity!=0){
					bExist=false;
					foreach(DynamicObject oItem in oColVariants){
						if (oItem.get_lProp("VariantID")==lVariantID){
							bExist=true;
							oCheck=oItem;
							break;
						}
					}
					if (bExist==false){
						oCheck=new DynamicObject();
						oCheck.set_Prop("VariantID",lVariantID);
						oCheck.set_Prop("VariantID2",oRst.get_Fields("VariantID").lValue);
						oCheck.set_Prop("Quantity",cQuantity);
						oColVariants.Add(oCheck);
					}
					else{
						oCheck.set_Prop("Quantity",oCheck.get_cProp("Quantity")+cQuantity);
					}
				}

				oRst.MoveNext();
			}
			oRst.Close();

			// The old variants are dropped. One new variant per entry with a nonzero net quantity
			// is added, carrying VariantID2 (an original variant ID, not the main one) and the net
			// amount as BaseQuantity.
			oPos.gClearVariants();

			foreach(DynamicObject oItem in oColVariants){
				if (oItem.get_cProp("Quantity")!=0){
					SalesOrderPosVar oVar=new SalesOrderPosVar();
					oVar.oMember.set_Prop("VariantID",oItem.get_lProp("VariantID2"));
					oVar.oMember.set_Prop("BaseQuantity",oItem.get_cProp("Quantity"));

					oPos.Variants.Add(oVar);
				}
			}

			// Quantity is recomputed in the position's unit and rounded by gcRound to
			// QuantityDecimals. BaseQuantity is then rebuilt from the rounded value, so it can
			// shift by the rounding amount.
			decimal cUnitConversion=oPos.oMember.get_cProp("UnitConversion");
			int lDec=oPos.oMember.get_lProp("QuantityDecimals");
			foreach(SalesOrderPosVar oVar in oPos.Variants){
				cQuantity=oVar.oMember.get_cProp("BaseQuantity")/cUnitConversion;
				cQuantity=DataTypeFunctions.gcRound(cQuantity,lDec,DataTypeFunctions.wfEnumRoundMode.wfRoundQuantity);
				oVar.oMember.set_Prop("Quantity",cQuantity);
				oVar.oMember.set_Prop("BaseQuantity",cQuantity*cUnitConversion);
			}

			return true;
		}

		/// <summary>
		/// VariantID 0 or -1 returns 0 without a query. Any other ID returns the MainVariantID
		/// stored for that product and variant pair in tdProductVariants.
		/// </summary>
		public static int glGetMainVariantID(ClientInfo oClientInfo,int lProductID,int lVariantID){
			if (lVariantID==0) return 0;
			if (lVariantID==-1) return 0;
			return DataMethods.glGetDBValue(oClientInfo,"MainVariantID","tdProductVariants","ProductID=" + lProductID.ToString() + " AND VariantID=" + lVariantID.ToString());
		}
	}
}
