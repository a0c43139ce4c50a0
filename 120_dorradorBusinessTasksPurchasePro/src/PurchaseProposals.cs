/*
 * Builds purchase and production proposals for every active, non-combination product whose
 * proposal-type field is above zero and whose state has no purchase-order lock.
 * gbCreatePurchaseProposals selects those products, opens one proposal batch and hands each
 * product to mbProposeProduct, which decides whether to work per variant and calls
 * mbProposeProductVariant once per product or variant. That method gathers reorder levels,
 * adjusted stock, quantities already proposed and planned demand, then computes quantities by
 * proposal type and aggregation mode. It writes them through mlAddProposalItem, which routes each
 * item to the purchase batch, to PPS or production proposals, or to basic production orders. The
 * counters in ProposalParams are added to by ref throughout the run, and many steps raise
 * before/after events whose DynamicObject can override values or take over a step.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.BusinessTasks.Stock.StockVariants;
using dorrador.BusinessTasks.Stock.StockMain;
using dorrador.BusinessTasks.PPS.PPSOrders;
using dorrador.BusinessTasks.Manufacturing.ProductionProposals;
using wfEnumDataSources=dorrador.Sys.Data.PublicEnums.wfEnumDataSources;
using wfEnumErrorTypes=dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes;
namespace dorrador.BusinessTasks.Purchase.Proposals
{
	/// <summary>
	/// Stateless container of static methods; all run state travels in ClientInfo, ProposalParams
	/// and the batch ID passed down the call chain.
	/// </summary>
	public class PurchaseProposals
{
	/// <summary>
	/// Entry point for one proposal run. Returns true when there is nothing to propose or the run
	/// completes, and false only when no batch can be created. The batch used is left in
	/// oParams.lProposalBatch, or 0 when the run wrote no purchase items.
	/// </summary>
	public static bool gbCreatePurchaseProposals(ClientInfo oClientInfo, string sProductClause, ProposalParams oParams)
	{
		// The counters start at zero because mlAddProposalItem and the blanket-order step add to
		// them by ref for each item written in this run, and lProducts decides at the end whether
		// the batch is kept.
		oParams.lProducts=0;
		oParams.lComponents=0;
		oParams.lProposalBatch=0;

		// An aggregation of None is treated as daily, so type-2 products go through the daily
		// branch of mbProposeProductVariant instead of reaching none of the type-2 branches.
		if(oParams.lAggregate==PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateNone)
			oParams.lAggregate=PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateDaily;

		// Without a valid end date the horizon becomes the booking date plus five years.
		// mcGetHistoric and mcGetTurnoverPlanningQuantity shorten any horizon three or more years
		// ahead to the procurement time, so this default reaches them as a short window.
		if(!DataTypeFunctions.gbDate(oParams.dtProposalTo))
			oParams.dtProposalTo=DataTypeFunctions.DateAdd("yyyy",5,oClientInfo.oClientProperties.dtBookingDate);

		string sField="PurchaseProposalType";
		DynamicObject oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("FieldProposalType",sField);
		oDynEvent.set_Prop("Params",oParams);
		oDynEvent.set_Prop("ProductClause",sProductClause);
		// A GetPurchaseProposalType handler can swap the product column that must be positive and
		// rewrite the caller's product filter; if the event returns false the defaults stay.
		if(SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","GetPurchaseProposalType","",oDynEvent))
		{
			sField=oDynEvent.get_sProp("FieldProposalType","");
			sProductClause=oDynEvent.get_sProp("ProductClause","");
		}

		// Example: with a product clause of "A=1 OR B=2" the text becomes "PurchaseProposalType>0
		// AND (A=1 OR B=2) AND ...", so the parentheses keep the caller's OR from escaping the
		// other conditions.
		string sClause=sField+">0";
		if(sProductClause.bIsNotNullOrEmpty())
			sClause+=" AND ("+sProductClause+")";
		sClause+=" AND tdProductTypes.IsCombination=0";
		sClause+=" AND tdProducts.InActive=0";
		// tdProductStates is LEFT JOINed, so a product with no state row has a NULL lock and still
		// passes this condition.
		sClause=DataTools.gsClauseAnd(sClause,"(tdProductStates.PurchaseOrderLock IS NULL OR tdProductStates.PurchaseOrderLock=0)");
		Recordset rsProducts=DataMethods.grsGetDBRecordset(oClientInfo,"ProductID","tdProducts  INNER JOIN tdProductTypes  ON tdProducts.ProductType=tdProductTypes.ProductTypeID LEFT JOIN tdProductStates ON tdProducts.ProductState=tdProductStates.StateID",sClause);
		// No candidates means success with no batch created, and lProposalBatch stays 0 from the
		// reset above.
		if(rsProducts.EOF)
			return true;

		// Dispoposten anlegen
		int lBatchID;
		// A project run creates its batch with kind 4 and the project ID; other runs use kind 1
		// and no project.
		if(oParams.lProjectID!=0)
			lBatchID=ProposalBatches.glCreateProposalBatch(oClientInfo,4,oParams.lProjectID);
		else
			lBatchID=ProposalBatches.glCreateProposalBatch(oClientInfo,1,0);
		if(lBatchID==0)
		{
			oClientInfo.oErrors.bAdd(0,"Fehler beim Erzeugen des Dispostapels","",wfEnumErrorTypes.wfErrorTypeError);
			return false;
		}

		// The result of mbProposeProduct is ignored here; whether anything was written shows only
		// in the counters.
		while(!rsProducts.EOF)
		{
			mbProposeProduct(oClientInfo,oParams,rsProducts.get_Fields("ProductID").lValue,lBatchID);
			rsProducts.MoveNext();
		}
		rsProducts.Close();

		// Only lProducts is checked, so a batch that received nothing but manufacturing items
		// counted in lComponents is still deleted. Example: one basic production order gives
		// lComponents=1, lProducts=0, and the batch is removed.
		if(oParams.lProducts==0 && lBatchID!=0)
		{
			ProposalBatches.gbDeleteProposalBatch(oClientInfo,lBatchID);
			lBatchID=0;
		}
		oParams.lProposalBatch=lBatchID;
		return true;
	}

	/// <summary>
	/// Decides whether a product is proposed as a whole (variant 0) or per variant. Returns true
	/// when at least one mbProposeProductVariant call returned true.
	/// </summary>
	internal static bool mbProposeProduct(ClientInfo oClientInfo, ProposalParams oParams, int lProductID, int lBatchID)
	{
		// The product counts as having variants when one of its dimensions is flagged with
		// Mandetory=-1; a ProposeVariants handler can overrule this either way.
		bool bVariants=DataMethods.gbDBExists(oClientInfo,"Mandetory","tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID","ProductID="+lProductID.ToString()+" AND Mandetory=-1",wfEnumDataSources.wfDataSourceData);
		DynamicObject oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("Variants",bVariants);
		if(SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","ProposeVariants","",oDynEvent))
			bVariants=oDynEvent.get_bProp("Variants",false);

		if(!bVariants)
		{
			return mbProposeProductVariant(oClientInfo,oParams,lProductID,0,lBatchID);
		}

		// The same GetPurchaseProposalType event as in gbCreatePurchaseProposals is raised again,
		// so a handler that changes the column there changes it here too for each product.
		string sField="PurchaseProposalType";
		oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("FieldProposalType",sField);
		if(SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","GetPurchaseProposalType","",oDynEvent))
			sField=oDynEvent.get_sProp("FieldProposalType","");

		int lPurchaseProposalType=DataMethods.glGetDBValue(oClientInfo,sField,"tdProducts","ProductID="+lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);
		bool bExtra=false;
		// Types 3 and 4, or a product-level or variant-0 notification level, set bExtra: then
		// every main variant is proposed regardless of its own level, and the planning-based pass
		// below is skipped.
		if(lPurchaseProposalType==3 || lPurchaseProposalType==4)
			bExtra=true;
		else if(0!=DataMethods.gcGetDBValue(oClientInfo,"StockNotification","tdProducts","ProductID="+lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData))
			bExtra=true;
		else if(0!=DataMethods.gcGetDBValue(oClientInfo,"StockNotification","tdProductStockNotifications","VariantID=0 AND ProductID="+lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData))
			bExtra=true;
		// Limits the variant list to variants that have no main variant or are their own main
		// variant; variants that point to another main variant are not proposed on their own.
		string sReleasesStockClauseLeft="(MainVariantID=0 Or MainVariantID IS NULL OR MainVariantID=VariantID)";

		Recordset rsVariants;
		if(bExtra)
		{
			rsVariants=DataMethods.grsGetDBRecordset(oClientInfo,"VariantID","tdProductVariants","ProductID="+lProductID.ToString()+" AND "+sReleasesStockClauseLeft,"","",wfEnumDataSources.wfDataSourceData);
		}
		else
		{
			// Without bExtra, only main variants with a positive level on the variant row or in
			// tdProductStockNotifications are taken in this first pass.
			rsVariants=DataMethods.grsGetDBRecordset(oClientInfo,"VariantID","tdProductVariants","ProductID="+lProductID.ToString()+" AND "+sReleasesStockClauseLeft+" AND (StockNotification>0 OR EXISTS(SELECT *  FROM tdProductStockNotifications sn WHERE sn.ProductID="+lProductID.ToString()+" AND sn.VariantID=tdProductVariants.VariantID AND sn.StockNotification>0))","","",wfEnumDataSources.wfDataSourceData);
		}
		bool bResult;
		bool bVariantCount=false;
		while(!rsVariants.EOF)
		{
			bResult=mbProposeProductVariant(oClientInfo,oParams,lProductID,rsVariants.get_Fields("VariantID").lValue,lBatchID);
			if(bResult)
				bVariantCount=true;
			rsVariants.MoveNext();
		}
		rsVariants.Close();

		// For bExtra products the first pass already covered all main variants, so the result is
		// returned here.
		if(bExtra)
			return bVariantCount;

		// Abnehmer
		rsVariants=DataMethods.grsGetDBRecordset(oClientInfo,"DISTINCT(VariantID)","tdProductPlanning","ProductID="+lProductID.ToString(),"","",wfEnumDataSources.wfDataSourceData);
		while(!rsVariants.EOF)
		{
			bResult=mbProposeProductVariant(oClientInfo,oParams,lProductID,rsVariants.get_Fields("VariantID").lValue,lBatchID);
			if(bResult)
				bVariantCount=true;
			rsVariants.MoveNext();
		}
		rsVariants.Close();

		return bVariantCount;
	}

	/// <summary>
	/// Core calculation for one product or variant within a batch. Returns true when at least one
	/// item or blanket-order release was written, or when a handler-supplied result says so. A
	/// project run with a proposal type other than 2 returns true without writing anything.
	/// </summary>
	private static bool mbProposeProductVariant(ClientInfo oClientInfo, ProposalParams oParams, int lProductID, int lVariantID, int lBatchID)
	{
		int lProposalID=0;
		string sWhere;
		// bIsComponent chooses manufacturing instead of purchasing for the whole calculation,
		// including which open quantities count as already proposed.
		bool bIsComponent=mbRessourceList(oClientInfo,lProductID);
		int lDefaultWarehouse=0;
		// -1 marks "no supplier chosen"; mbExternalProduction then uses the product's main
		// supplier, and mlAddProposalItem receives -1 unchanged.
		int lSupplierID=-1;
		bool bChanged=false;

		DynamicObject oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("Params",oParams);
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("VariantID",lVariantID);
		oDynEvent.set_Prop("BatchID",lBatchID);
		// A ProposeProduct handler that sets DoPropose takes over completely: its Quantity,
		// DeliveryDate and SupplierID are used, and a zero quantity means nothing is written and
		// false is returned.
		SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","ProposeProduct","",oDynEvent);
		if(oDynEvent.get_bProp("DoPropose",false))
		{
			decimal cQuantity=oDynEvent.get_cProp("Quantity", 0);
			if(cQuantity!= 0)
				lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cQuantity,oDynEvent.get_dtProp("DeliveryDate",new DateTime(0)),oDynEvent.get_lProp("SupplierID",0),lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
			return lProposalID!=0;
		}
		// Only a positive supplier from the handler replaces the -1 marker.
		if(oDynEvent.get_lProp("SupplierID",0)>0)
			lSupplierID=oDynEvent.get_lProp("SupplierID",0);

		// Without a product row nothing can be calculated, so false is returned before any further
		// queries.
		Recordset rsProductInfo=DataMethods.grsGetDBRecordset(oClientInfo,"PurchaseProposalType,Stock,StockNotification,StockNotificationMax,ProcurementTime,ProposalFactor,BaseDecimals,ProductType","tdProducts","ProductID="+lProductID.ToString());
		if(rsProductInfo.EOF)
			return false;

		int lProposalType=rsProductInfo.get_Fields("PurchaseProposalType").lValue;
		int lProcurementTime=rsProductInfo.get_Fields("ProcurementTime").lValue;

		decimal cProposalFactor=rsProductInfo.get_Fields("ProposalFactor").cValue;
		// A factor of 0 becomes 1 so the formulas below do not zero out the reorder level. A value
		// a ProposeDetails handler sets later is used as it is, including 0.
		if(cProposalFactor== 0)
			cProposalFactor=1;
		int lBaseDecimals=rsProductInfo.get_Fields("BaseDecimals").lValue;

		int lProductType=rsProductInfo.get_Item("ProductType").lValue;

		oDynEvent.set_Prop("ProcurementTime",lProcurementTime);
		oDynEvent.set_Prop("ProposalFactor",cProposalFactor);
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("ProposalType",lProposalType);
		// When the ProposeDetails before event returns true, all three values are read back, and
		// any property the handler removed becomes 0.
		if(SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","ProposeDetails","",oDynEvent))
		{
			lProcurementTime=oDynEvent.get_lProp("ProcurementTime",0);
			cProposalFactor=oDynEvent.get_cProp("ProposalFactor", 0);
			lProposalType=oDynEvent.get_lProp("ProposalType",0);
		}

		// Chooses the formula family used in every branch below: for 0 and 2 the factor scales the
		// reorder level (and, for 0, also the demand), while any other value scales the shortfall
		// after stock.
		int lProposalFactorCalcMethod=GeneralProperties.glGetGeneralProperty(oClientInfo,"ProposalFactorCalcMethod",null,0,0);

		// For an all-divisions run, division 0 is used, which skips the division-specific
		// notification rows and is passed to the stock queries as DivisionNr=0.
		int lDivisionNr;
		if(oParams.bAllDivisions)
			lDivisionNr=0;
		else
			lDivisionNr=oClientInfo.oClientProperties.lDivisionNr;
		bool bNoStockNotification=false;

		// Meldebestände
		decimal cStockNotification= 0;
		// Levels are looked up in this order: division row for the product or variant, then the
		// variant row (variants only), then the product row, each used only while the value is
		// still 0. Example: division row 0, variant row 20, product 50 gives 20.
		decimal cStockNotificationMax= 0;
		if(lVariantID==0)
		{
			if(!oParams.bAllDivisions)
			{
				cStockNotification=DataMethods.gcGetDBValue(oClientInfo,"StockNotification","tdProductStockNotifications","ProductID="+lProductID.ToString()+" AND VariantID=0 AND DivisionNr="+lDivisionNr.ToString(),0,wfEnumDataSources.wfDataSourceData);
				cStockNotificationMax=DataMethods.gcGetDBValue(oClientInfo,"StockNotificationMax","tdProductStockNotifications","ProductID="+lProductID.ToString()+" AND VariantID=0 AND DivisionNr="+lDivisionNr.ToString(),0,wfEnumDataSources.wfDataSourceData);
				bNoStockNotification=DataMethods.gbGetDBValue(oClientInfo,"NoStockNotification","tdProductStockNotifications","ProductID="+lProductID.ToString()+" AND VariantID=0 AND DivisionNr="+lDivisionNr.ToString(),false,wfEnumDataSources.wfDataSourceData);
			}
		}
		else
		{
			// When StockVariant.gbGetVariantStatus returns false for the variant, no proposal is
			// made for it.
			if(!StockVariant.gbGetVariantStatus(oClientInfo,lProductID,lVariantID,new DateTime(0)))
				return false;
			if(!oParams.bAllDivisions)
			{
				cStockNotification=DataMethods.gcGetDBValue(oClientInfo,"StockNotification","tdProductStockNotifications","ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND DivisionNr="+lDivisionNr.ToString(),0,wfEnumDataSources.wfDataSourceData);
				cStockNotificationMax=DataMethods.gcGetDBValue(oClientInfo,"StockNotificationMax","tdProductStockNotifications","ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND DivisionNr="+lDivisionNr.ToString(),0,wfEnumDataSources.wfDataSourceData);
				bNoStockNotification=DataMethods.gbGetDBValue(oClientInfo,"NoStockNotification","tdProductStockNotifications","ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND DivisionNr="+lDivisionNr.ToString(),false,wfEnumDataSources.wfDataSourceData);
			}
			if(cStockNotification== 0)
				cStockNotification=DataMethods.glGetDBValue(oClientInfo,"StockNotification","tdProductVariants","ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString(),0,wfEnumDataSources.wfDataSourceData);
			if(cStockNotificationMax== 0)
				cStockNotificationMax=DataMethods.glGetDBValue(oClientInfo,"StockNotificationMax","tdProductVariants","ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString(),0,wfEnumDataSources.wfDataSourceData);
		}
		if(cStockNotification== 0)
			cStockNotification=rsProductInfo.get_Fields("StockNotification").cValue;
		if(cStockNotificationMax== 0)
			cStockNotificationMax=rsProductInfo.get_Fields("StockNotificationMax").cValue;
		// When a maximum is set it is raised to at least the minimum. Example: minimum 30, maximum
		// 20 becomes maximum 30; a maximum of 0 means no maximum.
		if(cStockNotificationMax> 0 && cStockNotification>cStockNotificationMax)
			cStockNotificationMax=cStockNotification;

		// NoStockNotification clears only the minimum, after the maximum was aligned, so a maximum
		// set earlier still applies.
		if(bNoStockNotification)
			cStockNotification= 0;
		rsProductInfo.Close();

		// Unless the general property allows it, product types whose IsStock is false lose both
		// levels, so they are proposed only from demand.
		if(cStockNotification> 0 || cStockNotificationMax> 0)
		{
			if(!GeneralProperties.gbGetGeneralProperty(oClientInfo,"AllowStockNotificationOnNonStockProducts",false,0,0))
			{
				string sIsStock=DataMethods.gsGetDBValueCache(oClientInfo,"IsStock","tdProductTypes","ProductTypeID="+lProductType.ToString(),"",wfEnumDataSources.wfDataSourceData);
				bool bIsStock=DataTypeFunctions.gbCBool(sIsStock);
				if(!bIsStock)
				{
					cStockNotification= 0;
					cStockNotificationMax= 0;
				}
			}
		}

		// Base stock comes from tdProductStockInfo for the product, variant and division; a
		// missing row gives 0.
		decimal cStock=DataMethods.gcGetDBValue(oClientInfo,"Stock","tdProductStockInfo","ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND DivisionNr="+lDivisionNr.ToString(),0,wfEnumDataSources.wfDataSourceData);
		if(lVariantID!=0)
		{
			// For a variant that other variants name as their main variant, the stock is replaced
			// by StockProductInfo.gcGetWarehouseStock with warehouse 0.
			if(DataMethods.gbDBExists(oClientInfo,"VariantID","tdProductVariants","MainVariantID<>VariantID AND MainVariantID="+lVariantID.ToString(),wfEnumDataSources.wfDataSourceData))
				cStock=StockProductInfo.gcGetWarehouseStock(oClientInfo,lProductID,lVariantID,0,0,true);
		}

		// Project runs only handle type 2. They take the project's default warehouse and clear the
		// minimum, so only project demand drives the quantity.
		if(oParams.lProjectID!=0)
		{
			if(lProposalType!=2)
				return true;
			lDefaultWarehouse=DataMethods.glGetDBValue(oClientInfo,"DefaultWarehouse","tdProjects","ProjectID="+oParams.lProjectID.ToString(),0,wfEnumDataSources.wfDataSourceData);
			cStockNotification= 0;
		}

		// With a default warehouse, stock is that warehouse's stock alone, and the adjustments
		// below are skipped.
		if(lDefaultWarehouse!=0)
			cStock=StockProductInfo.gcGetWarehouseStock(oClientInfo,lProductID,lVariantID,lDefaultWarehouse,0,true);
		else
		{
			// Without one, stock not available for planning is removed and external planning stock
			// is added. Manual planning (type 5) dated after the horizon is then removed, capped
			// at the external amount. Example: 100-10+30 with 40 manual capped to 30 gives 90.
			cStock-=StockProductInfo.gcGetWarehouseStockNoDispo(oClientInfo,lProductID,lVariantID,lDivisionNr,true);
			decimal cExternalDispo=StockProductInfo.gcGetWarehouseStockExternalDispo(oClientInfo,lProductID,lVariantID,lDivisionNr,true);
			cStock+=cExternalDispo;
			if(oParams.dtProposalTo!=DataTypeFunctions.dtNull)
			{
				decimal cExternalManual=DataMethods.glGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning","PlanningType=5 AND ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND DeliveryDate>"+oParams.dtProposalTo.gs2Sql(),0,wfEnumDataSources.wfDataSourceData);
				if(cExternalManual>cExternalDispo)
					cExternalManual=cExternalDispo;
				cStock-=cExternalManual;
			}
		}
		DynamicObject oDynStock=new DynamicObject();
		oDynStock.set_Prop("ProposalParams",oParams);
		oDynStock.set_Prop("ProductID",lProductID);
		oDynStock.set_Prop("VariantID",lVariantID);
		oDynStock.set_Prop("BatchID",lBatchID);
		oDynStock.set_Prop("Stock",cStock);
		// A CalcStock handler can replace the stock figure, which is read back whether or not the
		// event reports success.
		SysEvents.gbRaiseAfterEventObject(oClientInfo,"PurchaseProposals","CalcStock","",oDynStock);
		cStock=oDynStock.get_cProp("Stock", 0);

		// Vorschlagsbedarf
		decimal cProposed= 0;
		string sField;
		string sFrom;
		string sClause;
		if(bIsComponent)
		{
			oDynEvent=new DynamicObject();
			oDynEvent.set_Prop("Params",oParams);
			oDynEvent.set_Prop("ProductID",lProductID);
			oDynEvent.set_Prop("VariantID",lVariantID);
			oDynEvent.set_Prop("BatchID",lBatchID);
			oDynEvent.set_Prop("Stock",cStock);
			oDynEvent.set_Prop("ProcurementTime",lProcurementTime);
			oDynEvent.set_Prop("ProposalFactor",cProposalFactor);
			oDynEvent.set_Prop("ProductID",lProductID);
			oDynEvent.set_Prop("ProposalType",lProposalType);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","ProposeComponent","",oDynEvent);
			// NoDefaultValues lets a ProposeComponent handler supply the open quantity itself;
			// otherwise the source follows the same routing as mlAddProposalItem.
			if(oDynEvent.get_bProp("NoDefaultValues",false))
				cProposed=oDynEvent.get_cProp("Proposed", 0);
			else if(mbPPS(oClientInfo))
			{
				if(PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo))
					cProposed=PPSProposalFunctions.gcGetOpenPPSProposalQuantity(oClientInfo,lProductID,lVariantID,lDivisionNr);
				else
					cProposed=Functions.gcGetOpenProductionProposalQuantity(oClientInfo,lProductID,lVariantID);
			}
			else if(mbExternalProduction(oClientInfo,lProductID,lSupplierID))
			{
				if(lVariantID==0)
				{
					sField="SUM(BaseQuantity)";
					sFrom="tdPurchaseProposals PP";
					sClause="ProductID="+lProductID.ToString()+" AND ProcessDate Is Null";
				}
				else
				{
					sField="SUM(PV.BaseQuantity)";
					sFrom="tdPurchaseProposals PP  INNER JOIN tdPurchaseProposalVariants PV ON PP.ProposalID=PV.ProposalID";
					sClause="ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND ProcessDate Is Null";
				}
				// Division filtering needs the batch table, since the division is stored on the
				// batch and not on the proposal.
				if(lDivisionNr!=0)
				{
					sFrom+=" INNER JOIN tdPurchaseProposalBatches PB ON PP.BatchID=PB.BatchID ";
					sClause+=" AND PB.DivisionNr="+lDivisionNr.ToString();
				}
				cProposed=DataMethods.gcGetDBValue(oClientInfo,sField,sFrom,sClause,0,wfEnumDataSources.wfDataSourceData);
			}
			else
				cProposed=BasicProductionMethods.gcGetBaseQuantityOpen(oClientInfo,lProductID,lVariantID,lDivisionNr);
		}
		else
		{
			if(lVariantID==0)
			{
				sField="SUM(BaseQuantity)";
				sFrom="tdPurchaseProposals PP";
				sClause="ProductID="+lProductID.ToString()+" AND ProcessDate Is Null";
			}
			else
			{
				sField="SUM(PV.BaseQuantity)";
				sFrom="tdPurchaseProposals PP  INNER JOIN tdPurchaseProposalVariants PV ON PP.ProposalID=PV.ProposalID";
				sClause="ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString()+" AND ProcessDate Is Null";
			}
			if(lDivisionNr!=0)
			{
				sFrom+=" INNER JOIN tdPurchaseProposalBatches PB ON PP.BatchID=PB.BatchID ";
				sClause+=" AND PB.DivisionNr="+lDivisionNr.ToString();
			}
			cProposed=DataMethods.gcGetDBValue(oClientInfo,sField,sFrom,sClause,0,wfEnumDataSources.wfDataSourceData);
		}

		// sClauseProj is the base filter for every tdProductPlanning sum below; sClauseNoProject
		// is reused later as a scratch clause.
		string sClauseNoProject="ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString();
		string sClauseProj=sClauseNoProject;
		if(oParams.lProjectID!=0)
			sClauseProj+=" AND ProjectID="+oParams.lProjectID.ToString();
		if(!oParams.bAllDivisions)
			sClauseProj+=" AND DivisionNr="+lDivisionNr.ToString();
		// Blanket-order releases are written before and apart from the calculated quantity; they
		// set bChanged even if no calculated item follows.
		if(GeneralProperties.gbGetGeneralProperty(oClientInfo,"BlanketPurchaseOrderAutoPropose",false,0,0))
		{
			if(mbWriteBlanketPurchaseOrderAutoPropose(oClientInfo,lProductID,lVariantID,sClauseProj,oParams.dtProposalTo,lBatchID,ref oParams.lProducts))
				bChanged=true;
		}

		oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("ProposalParams",oParams);
		oDynEvent.set_Prop("ProcurementTime",lProcurementTime);
		oDynEvent.set_Prop("ProposalFactor",cProposalFactor);
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("VariantID",lVariantID);
		oDynEvent.set_Prop("ProposalType",lProposalType);
		oDynEvent.set_Prop("ProposalTo",oParams.dtProposalTo);
		oDynEvent.set_Prop("DefaultWarehouse",lDefaultWarehouse);
		oDynEvent.set_Prop("Stock",cStock);
		oDynEvent.set_Prop("StockNotification",cStockNotification);
		oDynEvent.set_Prop("StockNotificationMax",cStockNotificationMax);
		oDynEvent.set_Prop("ClauseProj",sClauseProj);
		// The ProposeDetails after event can override every input, including the planning filter;
		// values a handler removes become 0 or an empty clause.
		if(SysEvents.gbRaiseAfterEventObject(oClientInfo,"PurchaseProposals","ProposeDetails","",oDynEvent))
		{
			lProcurementTime=oDynEvent.get_lProp("ProcurementTime",0);
			cProposalFactor=oDynEvent.get_cProp("ProposalFactor", 0);
			lProposalType=oDynEvent.get_lProp("ProposalType",0);
			lDefaultWarehouse=oDynEvent.get_lProp("DefaultWarehouse",0);
			cStock=oDynEvent.get_cProp("Stock", 0);
			cStockNotification=oDynEvent.get_cProp("StockNotification", 0);
			cStockNotificationMax=oDynEvent.get_cProp("StockNotificationMax", 0);
			sClauseProj=oDynEvent.get_sProp("ClauseProj","");
		}

		// A project run stops with false when the project has no planning row with a nonzero
		// quantity for this product or variant.
		if(oParams.lProjectID!=0)
		{
			sClauseNoProject=sClauseProj+" AND Quantity<>0 ";
			if(!DataMethods.gbDBExists(oClientInfo,"PlanningID","tdProductPlanning",sClauseNoProject,wfEnumDataSources.wfDataSourceData))
				return false;
		}

		// sWhere collects planning IDs not yet linked to any item; they are carried forward and
		// attached to the next item that is written.
		sWhere="";

		// Bedarfsartikel (tagesgenau)
		if(lProposalType==1)
		{
			// Type 1: the window ends at booking date plus procurement time, or at the proposal
			// end date when that is later.
			DateTime dtDateTo=DataTypeFunctions.DateAdd("d",lProcurementTime,oClientInfo.oClientProperties.dtBookingDate);
			if(oParams.dtProposalTo>dtDateTo)
				dtDateTo=oParams.dtProposalTo;
			// The negated type-1 planning sum up to the window end is subtracted below. For
			// components the type-6 sum replaces the type-1 sum instead of being added to it.
			decimal cBlanketPurchaseOrderConfirmed=-DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND PlanningType=1  AND DeliveryDate<="+DataTools.gsDate2Sql(dtDateTo),0,wfEnumDataSources.wfDataSourceData);
			if(bIsComponent)
				cBlanketPurchaseOrderConfirmed=-DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND PlanningType=6  AND DeliveryDate<="+DataTools.gsDate2Sql(dtDateTo),0,wfEnumDataSources.wfDataSourceData);

			decimal cProposal;
			// Example with level 50, factor 2, stock 20, proposed 10, confirmed 0: methods 0 and 2
			// give 50*2-20-10=70, and other values give (50-20)*2-10=50.
			if(lProposalFactorCalcMethod==0)
				cProposal=cStockNotification*cProposalFactor-cStock-cProposed-cBlanketPurchaseOrderConfirmed;
			else if(lProposalFactorCalcMethod==2)
				cProposal=cStockNotification*cProposalFactor-cStock-cProposed-cBlanketPurchaseOrderConfirmed;
			else
				cProposal=(cStockNotification-cStock)*cProposalFactor-cProposed-cBlanketPurchaseOrderConfirmed;

			// Rounding up to the product's base decimals means any positive fraction still yields
			// an item; 0.2 with 0 decimals becomes 1.
			cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

			if(cProposal> 0)
			{
				// The maximum applies only after the minimum has triggered; the item then fills up
				// to the maximum. Example: maximum 100, stock 20, proposed 10 gives 70 instead of
				// 20.
				if(cStockNotificationMax> 0)
				{
					if(lProposalFactorCalcMethod==0)
						cProposal=cStockNotificationMax*cProposalFactor-cStock-cProposed-cBlanketPurchaseOrderConfirmed;
					else if(lProposalFactorCalcMethod==2)
						cProposal=cStockNotificationMax*cProposalFactor-cStock-cProposed-cBlanketPurchaseOrderConfirmed;
					else
						cProposal=(cStockNotificationMax-cStock)*cProposalFactor-cProposed-cBlanketPurchaseOrderConfirmed;

					cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
				}

				lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,oClientInfo.oClientProperties.dtBookingDate,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
				if(lProposalID!=0)
					bChanged=true;
			}
			return bChanged;
		}
		else if(lProposalType==2 && oParams.lAggregate==PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateCompletely)
		{
			// Bedarfsartikel (Dispo-plan)
			DateTime dtDate=DataTypeFunctions.DateAdd("d",oParams.lSecureDays,oClientInfo.oClientProperties.dtBookingDate);

			// Type 2 with complete aggregation. All planning quantities up to booking date plus
			// safety days are added to the level to give the near-term quantity. Example: level
			// 10, planning 30, stock 25, proposed 0, factor 1 gives 15.
			decimal cRelease=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND DeliveryDate<="+DataTools.gsDate2Sql(dtDate),0,wfEnumDataSources.wfDataSourceData);

			decimal cProposalSecure;
			if(lProposalFactorCalcMethod==0)
				cProposalSecure=(cStockNotification+cRelease)*cProposalFactor-cStock-cProposed;
			else if(lProposalFactorCalcMethod==2)
				cProposalSecure=cStockNotification*cProposalFactor+cRelease-cStock-cProposed;
			else
				cProposalSecure=(cStockNotification+cRelease-cStock)*cProposalFactor-cProposed;

			cProposalSecure=DataTypeFunctions.gcRound(cProposalSecure,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

			// The second total covers planning up to the proposal end date plus procurement time
			// and safety days, and it sets the quantity of the single item.
			DateTime dtDateEnd=DataTypeFunctions.DateAdd("d",lProcurementTime+oParams.lSecureDays,oParams.dtProposalTo);

			cRelease=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND DeliveryDate<="+DataTools.gsDate2Sql(dtDateEnd),0,wfEnumDataSources.wfDataSourceData);

			decimal cProposal;
			if(lProposalFactorCalcMethod==0)
				cProposal=(cStockNotification+cRelease)*cProposalFactor-cStock-cProposed;
			else if(lProposalFactorCalcMethod==2)
				cProposal=cStockNotification*cProposalFactor+cRelease-cStock-cProposed;
			else
				cProposal=(cStockNotification+cRelease-cStock)*cProposalFactor-cProposed;

			cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

			// When both totals are positive, one item on the booking date covers the whole
			// horizon; the maximum, if set, is added on top of the planned demand.
			if((cProposalSecure> 0) && (cProposal> 0))
			{
				if(cStockNotificationMax> 0)
				{
					if(lProposalFactorCalcMethod==0)
						cProposal=(cStockNotificationMax+cRelease)*cProposalFactor-cStock-cProposed;
					else if(lProposalFactorCalcMethod==2)
						cProposal=cStockNotificationMax*cProposalFactor+cRelease-cStock-cProposed;
					else
						cProposal=(cStockNotificationMax+cRelease-cStock)*cProposalFactor-cProposed;

					cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
				}

				lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,oClientInfo.oClientProperties.dtBookingDate,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
				if(lProposalID!=0)
					bChanged=true;
			}
			else if(cProposal> 0)
			{
				// When only the horizon total is positive, the per-day planning sums after the
				// safety date are walked in date order to find the first day on which the running
				// total turns positive.
				Recordset rsRelease=DataMethods.grsGetDBRecordset(oClientInfo,"DeliveryDate,SUM(Quantity) AS SumQuantity","tdProductPlanning",sClauseProj+" AND DeliveryDate>"+DataTools.gsDate2Sql(dtDate)+" AND DeliveryDate<="+DataTools.gsDate2Sql(dtDateEnd),"DeliveryDate","DeliveryDate",wfEnumDataSources.wfDataSourceData);
				while(!rsRelease.EOF)
				{
					// Example: a near-term total of -5 with daily sums 3 and 4 at factor 1 gives
					// -2, then 2, so the item is dated safety days before the second date.
					cProposalSecure+=rsRelease.get_Fields("SumQuantity").cValue*cProposalFactor;
					cProposalSecure=DataTypeFunctions.gcRound(cProposalSecure,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

					if(cProposalSecure> 0)
					{
						DateTime dtPropose=DataTypeFunctions.DateAdd("d",(-oParams.lSecureDays),rsRelease.get_Fields("DeliveryDate").dtValue);
						// The maximum formula uses cRelease, which at this point holds the
						// whole-horizon total, so the item quantity does not depend on which day
						// triggered it.
						if(cStockNotificationMax> 0)
						{
							if(lProposalFactorCalcMethod==0)
								cProposal=(cStockNotificationMax+cRelease)*cProposalFactor-cStock-cProposed;
							else if(lProposalFactorCalcMethod==2)
								cProposal=cStockNotificationMax*cProposalFactor+cRelease-cStock-cProposed;
							else
								cProposal=(cStockNotificationMax+cRelease-cStock)*cProposalFactor-cProposed;
							cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
						}

						// Exactly one item is written in this walk, with the horizon quantity; the
						// break ends the loop at the trigger day.
						lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,dtPropose,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
						if(lProposalID!=0)
							bChanged=true;
						break;
					}
					rsRelease.MoveNext();
				}
				rsRelease.Close();
			}

			// All positive planning rows from any date up to the horizon end are linked to the
			// single item; when no item was written, no links are stored.
			if(lProposalID!=0)
			{
				mbAddProposalReferences(oClientInfo,lProductID,lVariantID,lProposalID,"",DataTypeFunctions.dtNull,dtDateEnd,bIsComponent,oParams.lProjectID,lSupplierID);
			}
			return bChanged;
		}
		else if(lProposalType==2 && oParams.lAggregate==PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateDaily)
		{
			// Bedarfsartikel (Tagesplan)
			DateTime dtDate=DataTypeFunctions.DateAdd("d",oParams.lSecureDays,oClientInfo.oClientProperties.dtBookingDate);
			// Type 2 with daily aggregation. The first item covers all planning up to booking date
			// plus safety days and is dated on the booking date.
			decimal cRelease=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND DeliveryDate<="+DataTools.gsDate2Sql(dtDate),0,wfEnumDataSources.wfDataSourceData);

			decimal cProposal;
			if(lProposalFactorCalcMethod==0)
				cProposal=(cStockNotification+cRelease)*cProposalFactor-cStock-cProposed;
			else if(lProposalFactorCalcMethod==2)
				cProposal=cStockNotification*cProposalFactor+cRelease-cStock-cProposed;
			else
				cProposal=(cStockNotification+cRelease-cStock)*cProposalFactor-cProposed;
			cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

			if(cProposal> 0)
			{
				if(cStockNotificationMax> 0)
				{
					if(lProposalFactorCalcMethod==0)
						cProposal=(cStockNotificationMax+cRelease)*cProposalFactor-cStock-cProposed;
					else if(lProposalFactorCalcMethod==2)
						cProposal=cStockNotificationMax*cProposalFactor+cRelease-cStock-cProposed;
					else
						cProposal=(cStockNotificationMax+cRelease-cStock)*cProposalFactor-cProposed;
					cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
				}

				lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,oClientInfo.oClientProperties.dtBookingDate,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
				if(lProposalID!=0)
				{
					bChanged=true;
					// The quantity actually stored, which can be larger after the minimum order
					// quantity, is subtracted, and any surplus carries forward as a negative
					// balance. Example: need 7, stored 10 gives -3, so a later day needing 2 gives
					// -1 and writes nothing.
					cProposal-=mcGetProposed(oClientInfo,lProposalID,bIsComponent);
				}
			}

			// When an item was written, the planning rows up to the safety date and any pending
			// IDs are linked to it; otherwise the IDs wait in sWhere for the next item.
			if(lProposalID!=0)
			{
				mbAddProposalReferences(oClientInfo,lProductID,lVariantID,lProposalID,sWhere,DataTypeFunctions.dtNull,dtDate,bIsComponent,oParams.lProjectID,lSupplierID);
				sWhere="";
			}
			else
				sWhere=msGetProposalReferences(oClientInfo,lProductID,lVariantID,sWhere,DataTypeFunctions.dtNull,dtDate,oParams.lProjectID);

			// Later days run up to the proposal end date plus procurement time and safety days,
			// one planning sum per delivery date.
			DateTime dtDateEnd=DataTypeFunctions.DateAdd("d",lProcurementTime+oParams.lSecureDays,oParams.dtProposalTo);
			Recordset rsRelease=DataMethods.grsGetDBRecordset(oClientInfo,"DeliveryDate,SUM(Quantity) AS SumQuantity","tdProductPlanning",sClauseProj+" AND DeliveryDate>"+DataTools.gsDate2Sql(dtDate)+" AND DeliveryDate<="+DataTools.gsDate2Sql(dtDateEnd),"DeliveryDate","DeliveryDate",wfEnumDataSources.wfDataSourceData);
			while(!rsRelease.EOF)
			{
				cProposal+=rsRelease.get_Fields("SumQuantity").cValue*cProposalFactor;
				cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

				// Each day with a positive balance gets its own item, dated safety days before
				// that delivery date.
				if(cProposal> 0)
				{
					DateTime dtPropose=DataTypeFunctions.DateAdd("d",(-oParams.lSecureDays),rsRelease.get_Fields("DeliveryDate").dtValue);
					lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,dtPropose,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
					if(lProposalID!=0)
					{
						bChanged=true;
						cProposal-=mcGetProposed(oClientInfo,lProposalID,bIsComponent);
					}
				}

				// lProposalID is not reset per day, so once an item exists, days that need no new
				// item link their planning rows to the most recent item.
				if(lProposalID!=0)
				{
					mbAddProposalReferences(oClientInfo,lProductID,lVariantID,lProposalID,sWhere,rsRelease.get_Fields("DeliveryDate").dtValue,rsRelease.get_Fields("DeliveryDate").dtValue,bIsComponent,oParams.lProjectID,lSupplierID);
					sWhere="";
				}
				else
					sWhere=msGetProposalReferences(oClientInfo,lProductID,lVariantID,sWhere,rsRelease.get_Fields("DeliveryDate").dtValue,rsRelease.get_Fields("DeliveryDate").dtValue,oParams.lProjectID);
				rsRelease.MoveNext();
			}
			rsRelease.Close();
			return bChanged;
		}
		else if(lProposalType==2 && oParams.lAggregate==PublicEnums.wfEnumPurchaseProposalAggregates.wfPurchaseProposalAggregateWeekly)
		{
			// Bedarfsartikel (Wochenplan)
			int lDays=(int) oParams.lAggregateWeekday-DataTypeFunctions.WeekDay(oClientInfo.oClientProperties.dtBookingDate);
			if(lDays<0)
				lDays+=7;
			DateTime dtDate=DataTypeFunctions.DateAdd("d",lDays,oClientInfo.oClientProperties.dtBookingDate);
			dtDate=DataTypeFunctions.DateAdd("d",oParams.lSecureDays,dtDate);
			// Unlike the daily branch, this sum uses a strict "<", so planning on the bucket
			// boundary itself falls into the first weekly bucket of the loop below.
			decimal cRelease=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND DeliveryDate<"+DataTools.gsDate2Sql(dtDate),0,wfEnumDataSources.wfDataSourceData);

			decimal cProposal;
			if(lProposalFactorCalcMethod==0)
				cProposal=(cStockNotification+cRelease)*cProposalFactor-cStock-cProposed;
			else if(lProposalFactorCalcMethod==2)
				cProposal=cStockNotification*cProposalFactor+cRelease-cStock-cProposed;
			else
				cProposal=(cStockNotification+cRelease-cStock)*cProposalFactor-cProposed;
			cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

			if(cProposal> 0)
			{
				if(cStockNotificationMax> 0)
				{
					if(lProposalFactorCalcMethod==0)
						cProposal=(cStockNotificationMax+cRelease)*cProposalFactor-cStock-cProposed;
					else if(lProposalFactorCalcMethod==2)
						cProposal=cStockNotificationMax*cProposalFactor+cRelease-cStock-cProposed;
					else
						cProposal=(cStockNotificationMax+cRelease-cStock)*cProposalFactor-cProposed;
					cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
				}
				lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,oClientInfo.oClientProperties.dtBookingDate,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
				if(lProposalID!=0)
				{
					bChanged=true;
					cProposal-=mcGetProposed(oClientInfo,lProposalID,bIsComponent);
				}
			}

			if(lProposalID!=0)
			{
				// The first item's links run through the day before the boundary, matching the
				// strict "<" used for its quantity.
				mbAddProposalReferences(oClientInfo,lProductID,lVariantID,lProposalID,sWhere,DataTypeFunctions.dtNull,DataTypeFunctions.DateAdd("d",-1,dtDate),bIsComponent,oParams.lProjectID,lSupplierID);
				sWhere="";
			}
			else
				sWhere=msGetProposalReferences(oClientInfo,lProductID,lVariantID,sWhere,DataTypeFunctions.dtNull,DataTypeFunctions.DateAdd("d",-1,dtDate),oParams.lProjectID);

			// The weekly loop ends at the last planning date, or at the proposal end date when
			// that comes first, never earlier than one day past the first boundary, plus
			// procurement time and safety days.
			DateTime dtMaxDelivery=DataMethods.gdtGetDBValue(oClientInfo,"MAX(DeliveryDate)","tdProductPlanning",sClauseProj,new DateTime(0),wfEnumDataSources.wfDataSourceData);
			DateTime dtDateEnd;
			if(DataTypeFunctions.gbDate(dtMaxDelivery))
			{
				if(dtMaxDelivery<oParams.dtProposalTo)
				{
					dtDateEnd=dtMaxDelivery;
					if(dtDateEnd<=dtDate)
						dtDateEnd=DataTypeFunctions.DateAdd("d",1,dtDate);
				}
				else
				{
					dtDateEnd=oParams.dtProposalTo;
				}
			}
			else
			{
				dtDateEnd=DataTypeFunctions.DateAdd("d",1,dtDate);
			}
			dtDateEnd=DataTypeFunctions.DateAdd("d",lProcurementTime+oParams.lSecureDays,dtDateEnd);
			// Each pass covers the seven days from dtDate up to but not including dtDate+7, and
			// adds that week's planning times the factor to the running balance.
			for(;dtDate<dtDateEnd;dtDate=DataTypeFunctions.DateAdd("d",7,dtDate))
			{
				decimal cWeekRelease=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND DeliveryDate>="+DataTools.gsDate2Sql(dtDate)+" AND DeliveryDate<"+DataTools.gsDate2Sql(DataTypeFunctions.DateAdd("d",7,dtDate)),0,wfEnumDataSources.wfDataSourceData);

				cProposal+=cWeekRelease*cProposalFactor;
				cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

				// Unlike the daily branch, the ID is reset each week, so a week that writes
				// nothing passes its planning IDs on to the next written item instead of linking
				// them to an earlier one.
				lProposalID=0;
				if(cProposal> 0)
				{
					DateTime dtPropose=DataTypeFunctions.DateAdd("d",(-oParams.lSecureDays),dtDate);
					lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,dtPropose,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
					if(lProposalID!=0)
					{
						bChanged=true;
						cProposal-=mcGetProposed(oClientInfo,lProposalID,bIsComponent);
					}
				}

				if(lProposalID!=0)
				{
					// Links use dtDate through dtDate+6 inclusive, the same days the weekly sum
					// covered.
					mbAddProposalReferences(oClientInfo,lProductID,lVariantID,lProposalID,sWhere,dtDate,DataTypeFunctions.DateAdd("d",6,dtDate),bIsComponent,oParams.lProjectID,lSupplierID);
					sWhere="";
				}
				else
					sWhere=msGetProposalReferences(oClientInfo,lProductID,lVariantID,sWhere,dtDate,DataTypeFunctions.DateAdd("d",6,dtDate),oParams.lProjectID);
			}
			return bChanged;
		}
		else if(lProposalType==3 || lProposalType==4 || lProposalType==5)
		{
			// Dispo-Planung GS oder GE oder ET
			DateTime dtDate=DataTypeFunctions.DateAdd("d",lProcurementTime,oClientInfo.oClientProperties.dtBookingDate);
			if(oParams.dtProposalTo>dtDate)
				dtDate=oParams.dtProposalTo;
			// cRelease is the negated type-1 sum. For components, negative type-6 rows add their
			// size, because subtracting a negative sum adds to cRelease. Example: type-6 sum -8
			// raises cRelease by 8.
			decimal cRelease=-DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND PlanningType=1  AND DeliveryDate<="+DataTools.gsDate2Sql(dtDate),0,wfEnumDataSources.wfDataSourceData);
			if(bIsComponent)
				cRelease-=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND PlanningType=6 AND Quantity<0 AND DeliveryDate<="+DataTools.gsDate2Sql(dtDate),0,wfEnumDataSources.wfDataSourceData);

			DateTime dtSecure=DataTypeFunctions.DateAdd("d",oParams.lSecureDays,dtDate);
			decimal cReleaseMax=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdProductPlanning",sClauseProj+" AND DeliveryDate<="+DataTools.gsDate2Sql(dtSecure),0,wfEnumDataSources.wfDataSourceData);

			decimal cUsage;
			// Type 5 takes usage from sales budgets; types 3 and 4 take it from history, with type
			// 4 weighting recent periods more heavily.
			if(lProposalType==5)
				cUsage=mcGetTurnoverPlanningQuantity(oClientInfo,lProductID,lVariantID,lDivisionNr,lProcurementTime,dtSecure);
			else
				cUsage=mcGetHistoric(oClientInfo,lProductID,lVariantID,lProposalType==4,lDivisionNr,dtSecure,lProcurementTime);

			// When planned demand up to the safety date exceeds the forecast, the demand replaces
			// the usage and cRelease is zeroed. Example: usage 40 with planning 60 gives usage 60
			// and cRelease 0.
			if(cUsage<cReleaseMax)
			{
				cUsage=cReleaseMax;
				cRelease= 0;
			}

			decimal cProposal;
			if(lProposalFactorCalcMethod==0)
				cProposal=(cStockNotification+cUsage)*cProposalFactor-cStock-cProposed-cRelease;
			else if(lProposalFactorCalcMethod==2)
				cProposal=cStockNotification*cProposalFactor+cUsage-cStock-cProposed-cRelease;
			else
				cProposal=(cStockNotification+cUsage-cStock)*cProposalFactor-cProposed-cRelease;
			cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);

			if(cProposal> 0)
			{
				// Unlike the type-2 branches, the maximum applies only when it exceeds the
				// computed quantity, and the recomputed quantity leaves out the usage term.
				if(cStockNotificationMax>cProposal)
				{
					if(lProposalFactorCalcMethod==0)
						cProposal=cStockNotificationMax*cProposalFactor-cStock-cProposed-cRelease;
					else if(lProposalFactorCalcMethod==2)
						cProposal=cStockNotificationMax*cProposalFactor-cStock-cProposed-cRelease;
					else
						cProposal=(cStockNotificationMax-cStock)*cProposalFactor-cProposed-cRelease;
					cProposal=DataTypeFunctions.gcRound(cProposal,lBaseDecimals,DataTypeFunctions.wfEnumRoundMode.wfRoundUp);
				}

				lProposalID=mlAddProposalItem(oClientInfo,lBatchID,lProductID,cProposal,oClientInfo.oClientProperties.dtBookingDate,lSupplierID,lVariantID,ref oParams.lProducts,ref oParams.lComponents,bIsComponent);
				if(lProposalID!=0)
					bChanged=true;
			}
			return bChanged;
		}
		else
		{
			// Any other proposal type is passed to a ProposeProductVariantUserMethod handler with
			// the ProposeDetails object. Its Result counts only when ReturnResult is set, and
			// otherwise bChanged reflects only blanket releases.
			SysEvents.gbRaiseAfterEventObject(oClientInfo,"PurchaseProposals","ProposeProductVariantUserMethod","",oDynEvent);
			if(oDynEvent.get_bProp("ReturnResult",false))
				bChanged=oDynEvent.get_bProp("Result",false);
			return bChanged;
		}
	}

	/// <summary>
	/// Appends to sReferences the IDs of positive planning rows of types 0, 2 and 6 for the product
	/// or variant, separated by semicolons. A date that DataTypeFunctions.gbDate rejects drops that
	/// bound. Example: "12;15" plus rows 20 and 22 gives "12;15;20;22".
	/// </summary>
	public static string msGetProposalReferences(ClientInfo oClientInfo, int lProductID, int lVariantID, string sReferences, DateTime dtDateFrom, DateTime dtDateTo, int lProjectID)
	{
		string sWhere="PlanningType IN (0,2,6) AND Quantity>0";
		sWhere+=" AND ProductID="+lProductID.ToString()+" AND VariantID="+lVariantID.ToString();
		if(DataTypeFunctions.gbDate(dtDateFrom))
			sWhere+=" AND DeliveryDate>="+DataTools.gsDate2Sql(dtDateFrom);
		if(DataTypeFunctions.gbDate(dtDateTo))
			sWhere+=" AND DeliveryDate<="+DataTools.gsDate2Sql(dtDateTo);
		if(lProjectID!=0)
			sWhere=sWhere.gsClauseAnd("ProjectID="+lProjectID.ToString());

		Recordset rsReferences=DataMethods.grsGetDBRecordset(oClientInfo,"PlanningID","tdProductPlanning",sWhere,"","",wfEnumDataSources.wfDataSourceData);
		while(!rsReferences.EOF)
		{
			if(sReferences.bIsNotNullOrEmpty())
				sReferences+=";";
			sReferences+=rsReferences.get_Fields("PlanningID").lValue.ToString();
			rsReferences.MoveNext();
		}
		rsReferences.Close();
		return sReferences;
	}

	/// <summary>
	/// Overload without a supplier; it passes 0, not the -1 marker, so mbExternalProduction checks
	/// supplier 0 instead of the main supplier.
	/// </summary>
	public static bool mbAddProposalReferences(ClientInfo oClientInfo, int lProductID, int lVariantID, int lProposalID, string sReferences, DateTime dtDateFrom, DateTime dtDateTo, bool bComponent, int lProjectID)
	{
		return mbAddProposalReferences(oClientInfo,lProductID,lVariantID,lProposalID,sReferences,dtDateFrom,dtDateTo,bComponent,lProjectID,0);
	}

	/// <summary>
	/// Links planning rows to a written proposal or order. Returns false for proposal 0, true when
	/// nothing is left to link, and otherwise the result of the write.
	/// </summary>
	public static bool mbAddProposalReferences(ClientInfo oClientInfo, int lProductID, int lVariantID, int lProposalID, string sReferences, DateTime dtDateFrom, DateTime dtDateTo, bool bComponent, int lProjectID, int lSupplierID)
	{
		bool bDone=false;
		if(lProposalID==0)
			return bDone;

		// The date window's matching IDs are added to the pending IDs, so one call links both the
		// carried-forward rows and the current window.
		string sSQL=msGetProposalReferences(oClientInfo,lProductID,lVariantID,sReferences,dtDateFrom,dtDateTo,lProjectID);
		if(sSQL.bIsNullOrEmpty())
		{
			bDone=true;
			return bDone;
		}

		if(bComponent)
		{
			if(mbPPS(oClientInfo))
			{
				// With the PPS edition, rows whose sales order position already has a PPS order or
				// production order are dropped; when none remain, true is returned without
				// writing.
				sSQL=msFilterProposalReferences(oClientInfo,lProductID,lVariantID,sSQL);
				if(sSQL.bIsNullOrEmpty())
					return true;

				if(PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo))
					bDone=PPSProposalFunctions.gbInsertReferences(oClientInfo,lProposalID,sSQL);
				else
				{
					// Semicolons become commas for the IN list, and GROUP BY stores one reference
					// per planning type and order position even when several planning rows share
					// them.
					string sInsert="INSERT INTO tdProductionProposalReferences(ProposalID,ReferenceType,ReferenceID)  SELECT "+lProposalID.ToString()+",PlanningType,OrderPosID  FROM tdProductPlanning  WHERE PlanningID IN ("+StringFunctions.Replace(sSQL,";",",",true)+") GROUP BY PlanningType, OrderPosID";
					bDone=DataMethods2.glDBExecute(oClientInfo,sInsert)!=0;
				}
			}
			else if(mbExternalProduction(oClientInfo,lProductID,lSupplierID))
			{
				string sInsert="INSERT INTO tdPurchaseProposalReferences(ProposalID,ReferenceType,ReferenceID)  SELECT "+lProposalID.ToString()+",PlanningType,OrderPosID  FROM tdProductPlanning  WHERE PlanningID IN ("+StringFunctions.Replace(sSQL,";",",",true)+") GROUP BY PlanningType, OrderPosID";
				bDone=DataMethods2.glDBExecute(oClientInfo,sInsert)!=0;
			}
			else
			{
				// Basic production orders have no reference table, so the sales orders behind the
				// type-0 rows are appended as text lines to the order's memo, after a blank line
				// when a memo already exists.
				string sMemo=DataMethods.gsGetDBValue(oClientInfo,"MemoText","tdBasicProductionOrders","OrderID="+lProposalID.ToString(),"",wfEnumDataSources.wfDataSourceData);
				if(sMemo.bIsNotNullOrEmpty())
					sMemo+=StringFunctions.vbCrLf()+StringFunctions.vbCrLf();

				FastString sfMemo=new FastString();
				sfMemo.bAppend(sMemo);

				Recordset rsWriteMemo=DataMethods.grsGetDBRecordset(oClientInfo,"so.OrderNumber, so.Matchcode, sop.Quantity, sop.Unit, sop.ReferenceNumber","tdProductPlanning pp  INNER JOIN tdSalesOrderPos sop ON sop.OrderPosID=pp.OrderPosID  INNER JOIN tdSalesOrders so ON so.OrderID=sop.OrderID","pp.PlanningType=0 AND PlanningID IN ("+StringFunctions.Replace(sSQL,";",",",true)+")","","so.OrderNumber",wfEnumDataSources.wfDataSourceData);
				// When no linked row is a type-0 sales order row, there is nothing to write and
				// true is returned.
				if(rsWriteMemo.EOF)
					return true;

				while(!rsWriteMemo.EOF)
				{
					sfMemo.bAppend(rsWriteMemo.get_Item("OrderNumber").sValue+" "+rsWriteMemo.get_Item("Matchcode").sValue+" "+rsWriteMemo.get_Item("Quantity").sValue+" "+rsWriteMemo.get_Item("Unit").sValue);

					string sReferenceNumber=rsWriteMemo.get_Item("ReferenceNumber").sValue;
					if(sReferenceNumber.bIsNotNullOrEmpty())
					{
						// The translated label's $1 placeholder is replaced by the customer's
						// reference number; positions without one get no label.
						sfMemo.bAppend(" "+StringFunctions.Replace(Dictionary.gsTranslate(oClientInfo,"Bestellnr: $1"),"$1",sReferenceNumber,true));
					}
					sfMemo.bAppend(StringFunctions.vbCrLf());
					rsWriteMemo.MoveNext();
				}
				bDone=DataMethods2.gbUpdateMemo(oClientInfo,"tdBasicProductionOrders","MemoText",sfMemo.sString,"OrderID="+lProposalID.ToString());
			}
		}
		else
		{
			string sInsert="INSERT INTO tdPurchaseProposalReferences(ProposalID,ReferenceType,ReferenceID)  SELECT "+lProposalID.ToString()+",PlanningType,OrderPosID  FROM tdProductPlanning  WHERE PlanningID IN ("+StringFunctions.Replace(sSQL,";",",",true)+") GROUP BY PlanningType, OrderPosID";
			bDone=DataMethods2.glDBExecute(oClientInfo,sInsert)!=0;
		}
		return bDone;
	}

	/// <summary>
	/// Removes IDs whose planning row's sales order position already has a PPS order, or a
	/// production order when PPS orders are off. Example: "5;7" with an order behind 7 returns "5".
	/// An empty input is returned unchanged.
	/// </summary>
	private static string msFilterProposalReferences(ClientInfo oClientInfo, int lProductID, int lVariantID, string sIDs)
	{
		if(sIDs.bIsNotNullOrEmpty())
		{
			string[] alIDs=StringFunctions.Split(sIDs,";");
			string sNewIDs="";
			foreach(string sID in alIDs)
			{
				if(PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo))
				{
					if(!DataMethods.gbDBExists(oClientInfo,"SalesOrderPosID","tdPPSOrders INNER JOIN tdProductPlanning pp ON tdPPSOrders.SalesOrderPosID=pp.OrderPosID","PlanningID="+DataTypeFunctions.glCInt(sID).ToString(),wfEnumDataSources.wfDataSourceData))
					{
						if(sNewIDs.bIsNotNullOrEmpty())
							sNewIDs+=";";
						sNewIDs+=sID;
					}
				}
				else
				{
					if(!DataMethods.gbDBExists(oClientInfo,"SalesOrderPosID","tdProductionOrders po INNER JOIN tdProductPlanning pp ON po.SalesOrderPosID=pp.OrderPosID","PlanningID="+DataTypeFunctions.glCInt(sID).ToString(),wfEnumDataSources.wfDataSourceData))
					{
						if(sNewIDs.bIsNotNullOrEmpty())
							sNewIDs+=";";
						sNewIDs+=sID;
					}
				}
			}
			return sNewIDs;
		}
		else
			return sIDs;
	}

	/// <summary>
	/// Writes one item and returns its ID, or 0 when nothing was written. The quantity is raised to
	/// the product's ProposalQuantity when that is larger. Example: 7 with ProposalQuantity 10
	/// writes 10.
	/// </summary>
	public static int mlAddProposalItem(ClientInfo oClientInfo, int lBatchID, int lProductID, decimal cQuantity, DateTime dtDeliveryDate, int lSupplierID, int lVariantID, ref int lProducts, ref int lComponents, bool bIsComponent)
	{
		int lProposalID;
		decimal cProposalQuantity=DataMethods.gcGetDBValue(oClientInfo,"ProposalQuantity","tdProducts","ProductID="+lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);

		DynamicObject oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("VariantID",lVariantID);
		oDynEvent.set_Prop("BatchID",lBatchID);
		oDynEvent.set_Prop("Quantity",cQuantity);
		oDynEvent.set_Prop("ProposalQuantity",cProposalQuantity);
		oDynEvent.set_Prop("DeliveryDate",dtDeliveryDate);
		// A GetProposalQuantity handler can change both the quantity and the minimum before the
		// comparison below.
		if(SysEvents.gbRaiseAfterEventObject(oClientInfo,"PurchaseProposals","GetProposalQuantity","",oDynEvent))
		{
			cQuantity=oDynEvent.get_cProp("Quantity", 0);
			cProposalQuantity=oDynEvent.get_cProp("ProposalQuantity", 0);
		}
		if(cProposalQuantity>cQuantity)
			cQuantity=cProposalQuantity;

		oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("Quantity",cQuantity);
		oDynEvent.set_Prop("BatchID",lBatchID);
		oDynEvent.set_Prop("DeliveryDate",dtDeliveryDate);
		oDynEvent.set_Prop("SupplierID",lSupplierID);
		oDynEvent.set_Prop("VariantID",lVariantID);
		oDynEvent.set_Prop("IsComponent",bIsComponent);
		// An AddProposalItem handler that sets Done writes the item itself and reports how many
		// products and components to add to the counters.
		SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","AddProposalItem","",oDynEvent);
		if(oDynEvent.get_bProp("Done",false))
		{
			lProposalID=oDynEvent.get_lProp("ProposalID",0);
			lProducts=lProducts+oDynEvent.get_lProp("Products",0);
			lComponents=lComponents+oDynEvent.get_lProp("Components",0);
			return lProposalID;
		}

		// Components go to PPS proposals, production proposals, the purchase batch for external
		// production, or basic production orders; only the batch path counts toward lProducts.
		if(bIsComponent)
		{
			// Fertigung
			if(mbPPS(oClientInfo))
			{
				// PPS
				if(PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo))
				{
					DynamicObject oDynProposal=new DynamicObject();
					oDynProposal.set_Prop("ProposalDate",dtDeliveryDate);
					lProposalID=PPSProposalFunctions.glCreatePPSProposal(oClientInfo,lProductID,lVariantID,cQuantity,"",oDynProposal);
				}
				else
				{
					// normale Produktion
					lProposalID=Functions.glCreateNewProposal(oClientInfo,lProductID,lVariantID,cQuantity,"");
				}
				if(lProposalID!=0)
					lComponents=lComponents+1;
			}
			else if(mbExternalProduction(oClientInfo,lProductID,lSupplierID))
			{
				// Fremdfertigung 
				lProposalID=ProposalBatches.glAddProposalItem(oClientInfo,lBatchID,lProductID,cQuantity,dtDeliveryDate,lSupplierID,lVariantID);
				if(lProposalID!=0)
					lProducts=lProducts+1;
			}
			else
			{
				// Hauseigene Fertigung => Auftrag schreiben
				lProposalID=BasicProductionMethods.glCreateBasicProductionOrder(oClientInfo,lProductID,lVariantID,cQuantity,"",dtDeliveryDate);
				if(lProposalID!=0)
					lComponents=lComponents+1;
			}
		}
		else
		{
			// Einkauf 
			lProposalID=ProposalBatches.glAddProposalItem(oClientInfo,lBatchID,lProductID,cQuantity,dtDeliveryDate,lSupplierID,lVariantID);
			if(lProposalID!=0)
				lProducts=lProducts+1;
		}
		return lProposalID;
	}

	/// <summary>
	/// Returns true when the product should be manufactured. ProposeAsProduct forces purchasing;
	/// otherwise the answer is IsResourceList of the product's type, and a missing type gives
	/// false.
	/// </summary>
	private static bool mbRessourceList(ClientInfo oClientInfo, int lProductID)
	{
		bool bProposeAsProduct=DataMethods.gbGetDBValue(oClientInfo,"ProposeAsProduct","tdProducts","ProductID="+lProductID.ToString(),false,wfEnumDataSources.wfDataSourceData);
		if(bProposeAsProduct)
			return false;

		int lProductType=DataMethods.glGetDBValue(oClientInfo,"ProductType","tdProducts","ProductID="+lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);
		bool bResult=DataMethods.glGetDBValue(oClientInfo,"IsResourceList","tdProductTypes","ProductTypeID="+lProductType.ToString(),0,wfEnumDataSources.wfDataSourceData)!=0;
		return bResult;
	}

	/// <summary>
	/// Reads the ExternalProduction flag for the product and supplier pair, looking up the main
	/// supplier when -1 is passed; with no matching supplier row the result is false.
	/// </summary>
	private static bool mbExternalProduction(ClientInfo oClientInfo, int lProductID, int lSupplierID)
	{
		if(lSupplierID==-1)
			lSupplierID=DataMethods.glGetDBValue(oClientInfo,"MainSupplier","tdProducts","ProductID="+lProductID.ToString(),0,wfEnumDataSources.wfDataSourceData);
		return DataMethods.gbGetDBValue(oClientInfo,"ExternalProduction","tdProductSuppliers","ProductID="+lProductID.ToString()+" AND SupplierID="+lSupplierID.ToString(),false,wfEnumDataSources.wfDataSourceData);
	}

	/// <summary>
	/// Forecasts usage from past periods. It averages per-period quantities over up to
	/// ProductDispoHistoryPeriod periods (12 when unset) before the current one, then scales by the
	/// months to dtDateTo.
	/// </summary>
	private static decimal mcGetHistoric(ClientInfo oClientInfo, int lProductID, int lVariantID, bool bWeighted, int lDivisionNr, DateTime dtDateTo, int lProcurementTime)
	{
		int lPeriodEnd=oClientInfo.oClientProperties.lCurrentPeriod;
		int lPeriodStart;

		int lHistoricMonths=GeneralProperties.glGetGeneralProperty(oClientInfo,"ProductDispoHistoryPeriod",null,0,0);
		if(lHistoricMonths==0)
			lHistoricMonths=12;

		// Stock-journal history is used only when the property is on and the product's type is a
		// stock type; otherwise sales statistics are used.
		bool bDispoOnStock=GeneralProperties.gbGetGeneralProperty(oClientInfo,"PurchaseOrdersMain_HistoricDispoOnStock",false,0,0);
		if(bDispoOnStock)
		{
			bool bIsStock=DataMethods.gbGetDBValue(oClientInfo,"pt.IsStock","tdProducts p  INNER JOIN tdProductTypes pt ON p.ProductType=pt.ProductTypeID","p.ProductID="+lProductID.ToString(),false,wfEnumDataSources.wfDataSourceData);
			if(!bIsStock)
				bDispoOnStock=false;
		}

		int lPeriodCount=0;
		decimal cSumQuantity= 0;
		for(int lOffsetIndex=lHistoricMonths;lOffsetIndex>=1;lOffsetIndex+=-1)
		{
			// Each pass steps back one period: the day before the current period's start gives the
			// previous period. When that lands on the same period, no earlier period exists, and
			// the average so far is returned.
			lPeriodStart=Period.glDate2Period(oClientInfo,Period.gdtPeriod2Date(oClientInfo,lPeriodEnd,true).AddDays(-1));
			if(lPeriodEnd==lPeriodStart)
			{
				if(lPeriodCount==0)
					return 0;
				else
					return cSumQuantity/lPeriodCount;
			}
			lPeriodEnd=lPeriodStart;

			decimal cQuantity=mcGetHistoricValue(oClientInfo,bDispoOnStock,lProductID,lVariantID,lDivisionNr,lPeriodEnd);
			if(bWeighted)
			{
				// Weighted mode gives the most recent period the highest weight. Example with 3
				// periods: 30, 20, 10 from newest to oldest gives (90+40+10)/6 ≈ 23.33.
				cSumQuantity+=(cQuantity*lOffsetIndex);
				lPeriodCount+=lOffsetIndex;
			}
			else
			{
				cSumQuantity+=cQuantity;
				lPeriodCount+=1;
			}
		}
		if(lPeriodCount==0)
			return 0;
		cSumQuantity/=lPeriodCount;

		// Jahre von Dispo-Periode
		if(dtDateTo.Year>=oClientInfo.oClientProperties.dtBookingDate.Year+3)
		{
			dtDateTo=oClientInfo.oClientProperties.dtBookingDate.AddDays(lProcurementTime);
		}
		DateTime dtBookingDate=oClientInfo.oClientProperties.dtBookingDate;
		// Counts whole months from the booking date. Example: booking 15 March, end 10 June gives
		// 3, then 2 because 10<=15, so the average is multiplied by 3. Zero or negative months
		// keep a single period's average.
		int lMonths=(dtDateTo.Year-dtBookingDate.Year)*12;
		lMonths+=dtDateTo.Month-dtBookingDate.Month;
		if(dtDateTo.Day<=dtBookingDate.Day)
			lMonths--;
		if(lMonths>0)
			cSumQuantity*=(lMonths+1);

		return cSumQuantity;
	}

	/// <summary>
	/// Returns one period's quantity: stock removals of the listed movement types between the
	/// period's first day and the day after its last day, or sales statistics for the period.
	/// Variants read warehouse or variant rows.
	/// </summary>
	private static decimal mcGetHistoricValue(ClientInfo oClientInfo, bool bUseStock, int lProductID, int lVariantID, int lDivisionNr, int lPeriod)
	{
		string sWhere;

		decimal cHistoricQuantity;
		if(bUseStock)
		{
			System.DateTime dtPeriodDate1=Period.gdtPeriod2Date(oClientInfo,lPeriod,true);
			System.DateTime dtPeriodDate2=Period.gdtPeriod2Date(oClientInfo,lPeriod,false).AddDays(1);
			if(lVariantID==0)
			{
				sWhere="m.ProductID="+lProductID.ToString()+" AND m.MovementDate>="+DataTools.gsDate2Sql(dtPeriodDate1)+" AND m.MovementDate<"+DataTools.gsDate2Sql(dtPeriodDate2)+" AND (sp.MovementType IN (1,13,18) OR (sp.MovementType=16 AND sp.ReferenceEntity='BasicProductionOrders'))";
				if(lDivisionNr!=0)
					sWhere=DataTools.gsClauseAnd(sWhere,"m.DivisionNr="+lDivisionNr.ToString());
				cHistoricQuantity=DataMethods.gcGetDBValue(oClientInfo,"SUM(m.QuantityRemoved)","tdStockJournalMain m  INNER JOIN tdStockSessionPos sp on m.PosID=sp.PosID",sWhere,0,wfEnumDataSources.wfDataSourceData);
			}
			else
			{
				sWhere="m.ProductID="+lProductID.ToString()+" AND m.MovementDate>="+DataTools.gsDate2Sql(dtPeriodDate1)+" AND m.MovementDate<"+DataTools.gsDate2Sql(dtPeriodDate2)+" AND w.VariantID="+lVariantID.ToString()+" AND (sp.MovementType IN (1,13,18) OR (sp.MovementType=16 AND sp.ReferenceEntity='BasicProductionOrders'))";
				if(lDivisionNr!=0)
					sWhere=DataTools.gsClauseAnd(sWhere,"m.DivisionNr="+lDivisionNr.ToString());
				cHistoricQuantity=DataMethods.gcGetDBValue(oClientInfo,"SUM(w.QuantityRemoved)","tdStockJournalMain m  INNER JOIN tdStockJournalWarehouse w ON m.JournalMainID=w.JournalMainID  INNER JOIN tdStockSessionPos sp on m.PosID=sp.PosID",sWhere,0,wfEnumDataSources.wfDataSourceData);
			}
		}
		else
		{
			if(lVariantID==0)
			{
				sWhere="SalesPeriod="+lPeriod.ToString()+" AND ProductID="+lProductID.ToString()+" AND (CombinationsMark=0 OR CombinationsMark=2)";
				if(lDivisionNr!=0)
					sWhere=DataTools.gsClauseAnd(sWhere,"DivisionNr="+lDivisionNr.ToString());
				cHistoricQuantity=DataMethods.gcGetDBValue(oClientInfo,"SUM(Quantity)","tdStatSalesProducts",sWhere,0,wfEnumDataSources.wfDataSourceData);
			}
			else
			{
				sWhere="s.SalesPeriod="+lPeriod.ToString()+" AND s.ProductID="+lProductID.ToString()+" AND (s.CombinationsMark=0 OR s.CombinationsMark=2) AND v.VariantID="+lVariantID.ToString();
				if(lDivisionNr!=0)
					sWhere=DataTools.gsClauseAnd(sWhere,"s.DivisionNr="+lDivisionNr.ToString());
				cHistoricQuantity=DataMethods.gcGetDBValue(oClientInfo,"SUM(v.BaseQuantity)","tdStatSalesDetail s  inner join tdSalesOrderPosVariants v on s.OrderPosID=v.OrderPosID",sWhere,0,wfEnumDataSources.wfDataSourceData);
			}
		}
		return cHistoricQuantity;
	}

	/// <summary>
	/// Sums budgeted sales from the current period to the period of dtDateTo. A
	/// GetTurnoverPlanningQuantity before handler can return its own figure with Return, and the
	/// after handler can adjust the sum.
	/// </summary>
	private static decimal mcGetTurnoverPlanningQuantity(ClientInfo oClientInfo, int lProductID, int lVariantID, int lDivisionNr, int lProcurementTime, DateTime dtDateTo)
	{
		decimal cQuantity;
		DynamicObject oDynEvent=new DynamicObject();
		oDynEvent.set_Prop("ProductID",lProductID);
		oDynEvent.set_Prop("VariantID",lVariantID);
		oDynEvent.set_Prop("DivisionNr",lDivisionNr);
		oDynEvent.set_Prop("ProcurementTime",lProcurementTime);
		oDynEvent.set_Prop("DateTo",dtDateTo);
		SysEvents.gbRaiseBeforeEventObject(oClientInfo,"PurchaseProposals","GetTurnoverPlanningQuantity","",oDynEvent);
		if(oDynEvent.get_bProp("Return",false))
		{
			return oDynEvent.get_cProp("Quantity", 0);
		}

		int lPeriodStart=oClientInfo.oClientProperties.lCurrentPeriod;
		int lPeriodEnd;

		// As in mcGetHistoric, a horizon three or more years ahead is shortened to booking date
		// plus procurement time.
		if(dtDateTo.Year>=oClientInfo.oClientProperties.dtBookingDate.Year+3)
			lPeriodEnd=Period.glDate2Period(oClientInfo,oClientInfo.oClientProperties.dtBookingDate.AddDays(lProcurementTime));
		else
			lPeriodEnd=Period.glDate2Period(oClientInfo,dtDateTo);

		string sWhere="ProductID="+lProductID.ToString()+" AND SalesPeriod>="+lPeriodStart.ToString()+" AND SalesPeriod<="+lPeriodEnd.ToString();
		// Only a positive division filters the budget; 0 from an all-divisions run sums every
		// division.
		if(lDivisionNr>0)
			sWhere=sWhere.gsClauseAnd("DivisionNr="+lDivisionNr.ToString());
		cQuantity=DataMethods.gcGetDBValue(oClientInfo,"SUM(QuantityBudget)","tdBudgetSalesProducts",sWhere,0,wfEnumDataSources.wfDataSourceData);

		oDynEvent.set_Prop("PeriodStart",lPeriodStart);
		oDynEvent.set_Prop("PeriodEnd",lPeriodEnd);
		oDynEvent.set_Prop("Quantity",cQuantity);
		SysEvents.gbRaiseAfterEventObject(oClientInfo,"PurchaseProposals","GetTurnoverPlanningQuantity","",oDynEvent);
		cQuantity=oDynEvent.get_cProp("Quantity", 0);

		return cQuantity;
	}

	/// <summary>
	/// Reads the stored base quantity of a written item so the daily and weekly branches can
	/// subtract what was actually proposed, choosing the table by the same edition and PPS checks
	/// as mlAddProposalItem.
	/// </summary>
	public static decimal mcGetProposed(ClientInfo oClientInfo, int lProposalID, bool bComponent)
	{
		if(bComponent)
		{
			if(mbPPS(oClientInfo))
			{
				if(PPSOrderFunctions.gbGetUsePPSOrders(oClientInfo))
					return DataMethods.gcGetDBValue(oClientInfo,"BaseQuantity","tdPPSProposals","PPSProposalID="+lProposalID.ToString(),0,wfEnumDataSources.wfDataSourceData);
				else
					return DataMethods.gcGetDBValue(oClientInfo,"Quantity","tdProductionProposals","ProposalID="+lProposalID.ToString(),0,wfEnumDataSources.wfDataSourceData);
			}
			else
				return DataMethods.gcGetDBValue(oClientInfo,"BaseQuantity","tdBasicProductionOrders","OrderID="+lProposalID.ToString(),0,wfEnumDataSources.wfDataSourceData);
		}
		else
			return DataMethods.gcGetDBValue(oClientInfo,"BaseQuantity","tdPurchaseProposals","ProposalID="+lProposalID.ToString(),0,wfEnumDataSources.wfDataSourceData);
	}

	/// <summary>
	/// True when the database has the PPS edition; this switches components to PPS or production
	/// proposals throughout.
	/// </summary>
	private static bool mbPPS(ClientInfo oClientInfo)
	{
		return Editions.gbCheckDBEditions(oClientInfo,"PPS");
	}

	/// <summary>
	/// Writes a purchase item for each blanket-order release (planning type 8) due by the proposal
	/// end date, or by the booking date when there is no valid end date. Releases are taken in
	/// delivery-date order, and a release is skipped when an unprocessed proposal exists for the
	/// same blanket product and date.
	/// </summary>
	private static bool mbWriteBlanketPurchaseOrderAutoPropose(ClientInfo oClientInfo, int lProductID, int lVariantID, string sClauseProj, DateTime dtProposalTo, int lBatchID, ref int lProducts)
	{
		Recordset rsReleases;
		string sClause=sClauseProj.gsClauseAnd("PlanningType=8");
		if(DataTypeFunctions.gbDate(dtProposalTo))
			sClause=sClause.gsClauseAnd("DeliveryDate<="+dtProposalTo.gs2Sql());
		else
			sClause=sClause.gsClauseAnd("DeliveryDate<="+oClientInfo.oClientProperties.dtBookingDate.gs2Sql());
		rsReleases=DataMethods.grsGetDBRecordset(oClientInfo,"OrderPosID, DeliveryDate, Quantity","tdProductPlanning",sClause,"","DeliveryDate",wfEnumDataSources.wfDataSourceData);

		bool bChanged=false;
		while(!rsReleases.EOF)
		{
			int lProposalID;
			bool bExists=false;
			int lBlanketOrderProductID=DataMethods.glGetDBValue(oClientInfo,"BlanketOrderProductID","tdBlanketPurchaseOrderProductPos","ProductPosID="+rsReleases.get_Item("OrderPosID").lValue.ToString(),0,wfEnumDataSources.wfDataSourceData);
			if(lBlanketOrderProductID!=0)
				bExists=DataMethods.gbDBExists(oClientInfo,"ProposalID","tdPurchaseProposals","BlanketOrderProductID="+lBlanketOrderProductID.ToString()+" AND DeliveryDate="+rsReleases.get_Item("DeliveryDate").dtValue.gs2Sql()+" AND ProcessDate IS NULL",wfEnumDataSources.wfDataSourceData);
			if(!bExists)
			{
				int lSupplierID=DataMethods.glGetDBValue(oClientInfo,"SupplierID","tdBlanketPurchaseOrderProductPos bopp  INNER JOIN tdBlanketPurchaseOrders bo ON bopp.BlanketOrderID=bo.BlanketOrderID","bopp.ProductPosID="+rsReleases.get_Item("OrderPosID").lValue.ToString(),0,wfEnumDataSources.wfDataSourceData);

				// Release quantities are negated before writing, and the supplier comes from the
				// blanket order, not from the product.
				lProposalID=ProposalBatches.glAddProposalItem(oClientInfo,lBatchID,lProductID,-rsReleases.get_Item("Quantity").cValue,rsReleases.get_Item("DeliveryDate").dtValue,lSupplierID,lVariantID);
				// The new proposal stores the blanket position ID, which links the item back to
				// its release position.
				if(lProposalID>0)
					DataMethods2.glDBUpdate(oClientInfo,"tdPurchaseProposals","BlanketOrderProductPosID="+rsReleases.get_Item("OrderPosID").lValue.ToString(),"ProposalID="+lProposalID.ToString());
				lProducts=lProducts+1;

				bChanged=true;
			}
			rsReleases.MoveNext();
		}
		return bChanged;
	}

}
}
