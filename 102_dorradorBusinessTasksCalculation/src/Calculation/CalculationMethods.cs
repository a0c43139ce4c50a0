/*
 * Builds cost calculation input by appending CalculationObject entries to the oObjects list of a
 * CalculationDefinition, and copies and deletes calculation scheme versions stored in
 * tdCalculationDefinition and its three detail tables. Products add one entry each. Components are
 * walked recursively through their positions, nested positions, sub-components, work processes and
 * work process resources, and each level multiplies the quantity it was given by the position's
 * own quantity. Production orders and PPS orders add one entry per cost row. gbCopyScheme inserts
 * each version row and then calls gbCopySchemeContent. The copy methods first insert every
 * position with a new PosID and only then remap indirect-cost RefPosID values, because the remap
 * looks positions up in the target version.
 */
using System;
using System.Collections.Generic;
using dorrador;
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Manufacturing.Components;
using dorrador.BusinessTasks.Manufacturing.Workprocesses;
using dorrador.BusinessTasks.Stock.StockVariants;

namespace dorrador.BusinessTasks.Calculation.Calculation
{	
	/// <summary>
	/// Stateless holder of static methods; the only state the calls share is the
	/// CalculationDefinition passed in, whose oObjects list grows in the order the items are
	/// visited.
	/// </summary>
	public class CalculationMethods
	{
		/// <summary>
		/// Passes variant 0, so the product is added without a variant.
		/// </summary>
		public static bool gbInitProduct(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lProductID)
		{
			return (gbInitProduct(oClientInfo, oCalculationDefinition, lProductID, 0));
		}
		/// <summary>
		/// Always adds exactly one object with base quantity 1 and returns true. A nonzero variant
		/// is kept only when the product's VariantPrices flag is set; otherwise it is reset to 0
		/// before anything else happens.
		/// </summary>
		public static bool gbInitProduct(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lProductID, Int32 lVariantID)
		{
			CalculationObject oObject = new CalculationObject();
			//Pr체fen ob die Variante 체berhaupt relevant ist, ansonsten wird die Hauptvariante verwendet
			if (lVariantID != 0)
			{
				// Reads the product's VariantPrices flag, falling back to false when no value is
				// found.
				bool bResult = DataMethods.gbGetDBValue(oClientInfo, "VariantPrices", "tdProducts", "ProductID=" + lProductID.ToString(), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				if (!bResult) 
					lVariantID = 0;
			}
			// Runs only when the variant survived the VariantPrices check, and replaces it with
			// the ID that StockVariant.glGetMainVariantID returns for this product.
			if (lVariantID != 0)
				lVariantID = StockVariant.glGetMainVariantID(oClientInfo, lProductID, lVariantID);

			// The record ID is the product ID as a string, for example product 42 becomes "42".
			oObject.sRecordID = DataTypeFunctions.gsCStr(lProductID);
			oObject.sEntityID = "Products";
			oObject.lVariantID = lVariantID;
			oObject.cBaseQuantity = 1;
			oCalculationDefinition.oObjects.Add(oObject);
			return true;
		}
		/// <summary>
		/// Expands one unit of the component without dissolving sub-components.
		/// </summary>
		public static bool gbInitComponent(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lComponentID)
		{
			return gbInitComponent(oClientInfo, oCalculationDefinition, lComponentID, 1, false);
		}
		/// <summary>
		/// Recursive expansion of a component's positions into calculation objects, each scaled by
		/// cCalcQuantity. With bDissolve set, sub-components are expanded through their own
		/// positions instead of being added as single product entries. It returns false when the
		/// component or a work process fails to load, when a product variant cannot be resolved, or
		/// when an event handler says so. Objects added before such a failure stay in the list.
		/// </summary>
		public static bool gbInitComponent(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lComponentID, decimal cCalcQuantity, bool bDissolve)
		{
			ComponentPos oPos;
			Component oSubComponent;
			CalculationObject oObject;
			WorkProcess oWorkProcess;
			// Kept because lComponentID may be swapped for another revision below, while the
			// session-cache key at 81 must still use the ID the caller asked for.
			int lOrigComponentID = lComponentID;
			// Null means the product's PPSVariantMatching flag has not been read yet; the two
			// branches below read it from different queries.
			bool? bVariantProductID = null;

			//Pr체fung, ob es eine g체ltige Revision dieses Assemblies gibt
			if (!DataMethods.gbDBExists(oClientInfo, "1", "tdComponents", "Status=1 AND ComponentID=" + lComponentID.ToString(), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
			{
				//Prz체fung, ob Varianten beachtet werden sollen
				bVariantProductID = (DataMethods.gbGetDBValue(oClientInfo, "PPSVariantMatching", "tdComponents c INNER JOIN tdProducts p ON p.ProductID=c.ProductID", "c.ComponentID=" + lComponentID.ToString(), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData));
				// This block runs only when the requested component has no row with Status=1. The
				// variant flag has then already been read through the component-to-product join,
				// so 75 will not query it again.
				if (bVariantProductID.Value)
				{
					// Looks for a component with Status=1 that belongs to the same product; 0
					// means none exists, and then the requested ID is loaded unchanged.
					int lActComponentID = DataMethods.glGetDBValue(oClientInfo, "ComponentID", "tdComponents", "Status=1 AND ProductID IN (select ProductID from tdComponents where ComponentID=" + lComponentID.ToString() + ")", 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lActComponentID != 0)
					{
						lComponentID = lActComponentID;
					}
				} 
			}
			Component oComponent = new Component();
			// A load failure is logged with the ID and ends the call before any object is added.
			if (!oComponent.gbLoad(oClientInfo, lComponentID, true))
			{
				oClientInfo.LogSysEvent("Kalkulation Fehler bei oComponent.gbLoad - " + lComponentID.ToString());
				return false;
			}
			// Reached without a value only when the requested component already had Status=1, so
			// the flag is taken from the loaded component's product.
			if (! bVariantProductID.HasValue)
			{
				bVariantProductID = DataMethods.gbGetDBValue(oClientInfo, "PPSVariantMatching", "tdProducts", "ProductID=" + oComponent.oMember.get_lProp("ProductID", 0).ToString(), false, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			}
			if (bVariantProductID.Value)
			{
				// A variant stored in the session cache under "ComponentVariantID_" plus the
				// original component ID overrides the component's own VariantID. The default is
				// the component's current VariantID, so a missing cache entry leaves the stored
				// variant as it is.
				Int32 lVariantID = oClientInfo.oSessionCache.glGetValue("wfCalucation", "Integer", "ComponentVariantID_" + lOrigComponentID.ToString(), oComponent.oMember.get_lProp("VariantID", 0));
				if (lVariantID != 0)
				{
					oComponent.oMember.set_Prop("VariantID", lVariantID);
				}
			}
			// Before-event hook. Handlers receive the definition, the resolved component ID, the
			// loaded component, the quantity under the property name "CalcQantity" as spelled
			// here, and the dissolve flag. If a handler sets Return to true, its Result is
			// returned and no positions are expanded.
			DynamicObject oObjectSource = new DynamicObject();
			oObjectSource.set_Prop("CalculationDefinition", oCalculationDefinition);
			oObjectSource.set_Prop("ComponentID", lComponentID);
			oObjectSource.set_Prop("Component", oComponent);
			oObjectSource.set_Prop("CalcQantity", cCalcQuantity);
			oObjectSource.set_Prop("Dissolve", bDissolve);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CalculationMethods", "gbInitComponent", "", oObjectSource);
			if (oObjectSource.get_bProp("Return", false))
			{
				return oObjectSource.get_bProp("Result", false);
			}

			// Positions mixes Component and ComponentPos objects. They are told apart by runtime
			// type name, and every element not named "Component" is cast to ComponentPos.
			foreach (object oBase in oComponent.Positions)
			{
				if (oBase.GetType().Name == "Component")
				{
					oSubComponent = (Component)oBase;
					QueryParams oParams = new QueryParams();
					oParams.AddParamInt("ProductID", oSubComponent.oMember.get_lProp("ProductID", 0));
					// Per-product flag read with a parameterised query; 0 when the product has no
					// value.
					int lSubAssemblyKz = DataMethods.glGetDBValuePQ(oClientInfo, "NoPPSSubOrderCreating", "tdProducts", "ProductID=@ProductID", oParams, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// A sub-component is added as one product entry when dissolving is off, or
					// when its product's NoPPSSubOrderCreating value is -1; otherwise it is
					// expanded recursively. The `|` operator evaluates both operands, but the
					// query result is already computed on the line before.
					if (!bDissolve | lSubAssemblyKz == -1)
					{
						Int32 lProductID = oSubComponent.oMember.get_lProp("ProductID", 0);
						oObject = new CalculationObject();
						oObject.sRecordID = DataTypeFunctions.gsCStr(lProductID);
						oObject.sEntityID = "Products";
						// Quantity scales by the sub-component's RefPosBaseQuantity, for example
						// cCalcQuantity 2 and RefPosBaseQuantity 3 give base quantity 6 and parent
						// quantity 2.
						oObject.cBaseQuantity = cCalcQuantity * oSubComponent.oMember.get_cProp("RefPosBaseQuantity", 0);
						oObject.cParentQuantity = cCalcQuantity;
						oCalculationDefinition.oObjects.Add(oObject);
					}
					else
					{
						Int32 lComponentID_tmp = oSubComponent.oMember.get_lProp("ComponentID", 0);
						// The nested call receives the scaled quantity. Its return value is not
						// evaluated, so the loop goes on with the next position whatever the
						// nested expansion returns.
						gbInitComponent(oClientInfo, oCalculationDefinition, lComponentID_tmp, cCalcQuantity * oSubComponent.oMember.get_cProp("RefPosBaseQuantity", 0), bDissolve);
					}
				}
				else
				{
					oPos = (ComponentPos)oBase;
					// Positions of type 1 add no object here, but their nested positions are still
					// walked at 238.
					if (oPos.oMember.get_lProp("ComponentPosTypeID", 0) != 1)
					{
						oObject = new CalculationObject();
						// The entity name comes from tdComponentPosTypes for this position type,
						// and is an empty string when no row matches.
						oObject.sEntityID = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tdComponentPosTypes", "ComponentPosTypeID=" + oPos.oMember.get_sProp("ComponentPosTypeID", ""), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0);
						oObject.sRecordID = oPos.oMember.get_sProp("ReferenceKeyID", "");
						oObject.cParentQuantity = cCalcQuantity * 1;
						// the key must be the ComponentPosID because of the case of one product can bee more than ones in the component
						oObject.sEntityReferenceKey = oPos.oMember.get_sProp("ComponentPosID", "");
						// Starts from the variant stored on the position; it may be replaced below
						// for product positions.
						oObject.lVariantID = oPos.oMember.get_lProp("ReferenceKeyVariantID", 0);
						//Pr체fung ob variante gepflegt ist, wenn nicht Variante aus der Komponente nutzen
						if (oObject.sEntityID == "Products" && bVariantProductID.Value)
						{
							//Pr체fen ob die PositionsID eine Variante hat
							if (DataMethods.gbDBExists(oClientInfo, "*", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID", "d.Mandetory=-1 AND pd.ProductID=" + oPos.oMember.get_sProp("ReferenceKeyID", ""), Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
							{
								// Runs only for product positions when variant matching is on and
								// the product has dimensions with Mandetory=-1. The variant is
								// rebuilt from the component's variant and the position's own
								// variant as fallback. A result of zero or less records a
								// translated error and aborts. mlGetVariantID can also throw,
								// which is not caught here.
								Int32 lStand = mlGetVariantID(oClientInfo, oComponent.oMember.get_lProp("VariantID", 0), oPos.oMember.get_lProp("ReferenceKeyID", 0), oPos.oMember.get_lProp("ReferenceKeyVariantID", 0));
								if (lStand <= 0)
								{
									oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Artikelvariante konnte nicht bestimmt werden"));
									return false;
								}

								// Writes the resolved variant back onto the in-memory position as
								// well as onto the calculation object.
								oPos.oMember.set_Prop("ReferenceKeyVariantID", lStand);
								oObject.lVariantID = lStand;
							}
						}
						oCalculationDefinition.oObjects.Add(oObject);

						// For type 3 the position's ReferenceKeyID is loaded as a WorkProcess, and
						// the process and its resources add further objects after the position's
						// own entry.
						if (oPos.oMember.get_lProp("ComponentPosTypeID", 0) == 3)
						{
							oWorkProcess = new WorkProcess();
							if (!oWorkProcess.gbLoad(oClientInfo, oPos.oMember.get_lProp("ReferenceKeyID", 0)))
							{

								oClientInfo.LogSysEvent("Kalkulation Fehler bei oWorkProcess.gbLoad - " + oPos.oMember.get_lProp("ReferenceKeyID", 0).ToString());
								// Aborts the whole expansion; objects already added stay in the
								// definition.
								return false;

							}
							// The process time entry uses the position's quantity; its record is
							// the work process ID and its key is the process's ResourceID.
							oObject = new CalculationObject();
							oObject.sEntityID = "WorkprocessTimes";
							oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0);
							oObject.cParentQuantity = cCalcQuantity * 1;
							oObject.sRecordID = oWorkProcess.oMember.get_sProp("WorkProcessID", "");
							oObject.sEntityReferenceKey = oWorkProcess.oMember.get_sProp("ResourceID", "");
							oCalculationDefinition.oObjects.Add(oObject);
							// Each resource can add two objects. The first scales by the
							// resource's own Quantity, for example cCalcQuantity 2 and Quantity
							// 1.5 give 3. The second, a times entry, scales by the position's
							// BaseQuantity instead, for example 2 × 4 gives 8. In both chains a
							// positive ResourceID wins over the group, and the group over the
							// catalog. A resource with none of the three above zero adds nothing.
							foreach (WorkProcessRes oResource in oWorkProcess.WorkprocessResources)
							{
								if (oResource.lResourceID > 0)
								{
									oObject = new CalculationObject();
									oObject.sEntityID = "WorkprocessResource";
									oObject.cBaseQuantity = cCalcQuantity * oResource.oMember.get_cProp("Quantity", (decimal)0.0);
									oObject.cParentQuantity = cCalcQuantity * 1;
									oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
									oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceID", "");
									oCalculationDefinition.oObjects.Add(oObject);
								}
								else if (oResource.lResourceGroupID > 0)
								{
									oObject = new CalculationObject();
									oObject.sEntityID = "WorkprocessResourceGroup";
									oObject.cBaseQuantity = cCalcQuantity * oResource.oMember.get_cProp("Quantity", (decimal)0.0);
									oObject.cParentQuantity = cCalcQuantity * 1;
									oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
									oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceGroupID", "");
									oCalculationDefinition.oObjects.Add(oObject);
								}
								else if (oResource.lResourceCatalogID > 0)
								{
									oObject = new CalculationObject();
									// The entity name is "WorkprocessResourcCatalog" exactly as
									// written, unlike the "Catalog" spelling in the times entry at
									// 228; anything that matches on sEntityID has to use these
									// strings unchanged.
									oObject.sEntityID = "WorkprocessResourcCatalog";
									oObject.cBaseQuantity = cCalcQuantity * oResource.oMember.get_cProp("Quantity", (decimal)0.0);
									oObject.cParentQuantity = cCalcQuantity * 1;
									oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
									oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceCatalogID", "");
									oCalculationDefinition.oObjects.Add(oObject);
								}

								// Same precedence as the chain above, but these entries carry the
								// position's BaseQuantity rather than the resource quantity.
								if (oResource.lResourceID > 0)
								{
									oObject = new CalculationObject();
									oObject.sEntityID = "WorkprocessResourceTimes";
									oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", (decimal)0.0);
									oObject.cParentQuantity = cCalcQuantity * 1;
									oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
									oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceID", "");
									oCalculationDefinition.oObjects.Add(oObject);
								}
								else if (oResource.lResourceGroupID > 0)
								{
									oObject = new CalculationObject();
									oObject.sEntityID = "WorkprocessResourceGroupTimes";
									oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", (decimal)0.0);
									oObject.cParentQuantity = cCalcQuantity * 1;
									oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
									oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceGroupID", "");
									oCalculationDefinition.oObjects.Add(oObject);
								}
								else if (oResource.lResourceCatalogID > 0)
								{
									oObject = new CalculationObject();
									oObject.sEntityID = "WorkprocessResourceCatalogTimes";
									oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", (decimal)0.0);
									oObject.cParentQuantity = cCalcQuantity * 1;
									oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
									oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceCatalogID", "");
									oCalculationDefinition.oObjects.Add(oObject);
								}
							}
						}
					}
					// Nested positions are walked for every ComponentPos, type 1 included, with
					// the quantity multiplied by this position's BaseQuantity. The helper's return
					// value is not evaluated.
					mbInitComponentPos(oClientInfo, oCalculationDefinition, oPos, cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", (decimal)0.0), bDissolve);
				}
			} // for each
			// Reached once every element of Positions has been processed.
			return true;
		}

		/// <summary>
		/// Walks the nested positions of one position, where cCalcQuantity already includes the
		/// parent's BaseQuantity. For example, top quantity 2 times position BaseQuantity 3 arrives
		/// as 6, and a child with BaseQuantity 0.5 gets base quantity 3. Unlike gbInitComponent,
		/// there is no NoPPSSubOrderCreating check and no variant resolution. Every work process
		/// resource adds both of its entries keyed by ResourceID, and both use the position
		/// quantity.
		/// </summary>
		private static bool mbInitComponentPos(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, ComponentPos oMainPos, decimal cCalcQuantity, bool bDissolve)
		{
			ComponentPos oPos;
			Component oSubComponent;
			CalculationObject oObject;
			WorkProcess oWorkProcess;
			int lProdID, lCompID;
			foreach (object oBase in oMainPos.Positions)
			{
				if (oBase.GetType().Name == "Component")
				{
					oSubComponent = (Component)oBase;
					// Sub-components are expanded only when bDissolve is set; otherwise they
					// become product entries scaled by RefPosBaseQuantity.
					if (!bDissolve)
					{
						lProdID = oSubComponent.oMember.get_lProp("ProductID", 0);
						oObject = new CalculationObject();
						oObject.sRecordID = DataTypeFunctions.gsCStr(lProdID);
						oObject.sEntityID = "Products";
						oObject.cBaseQuantity = cCalcQuantity * oSubComponent.oMember.get_cProp("RefPosBaseQuantity", 0);
						oObject.cParentQuantity = cCalcQuantity;
						oCalculationDefinition.oObjects.Add(oObject);
					}
					else
					{
						lCompID = oSubComponent.oMember.get_lProp("ComponentID", 0);
						// Re-enters gbInitComponent, so dissolved sub-components of nested
						// positions get the full revision, variant and event handling.
						gbInitComponent(oClientInfo, oCalculationDefinition, lCompID, cCalcQuantity * oSubComponent.oMember.get_cProp("RefPosBaseQuantity", 0), bDissolve);
					}
				}
				else
				{
					oPos = (ComponentPos)oBase;
					if (oPos.oMember.get_lProp("ComponentPosTypeID", 0) != 1)
					{ // 1=Kopf
						oObject = new CalculationObject();
						oObject.sEntityID = DataMethods.gsGetDBValue(oClientInfo, "EntityName", "tdComponentPosTypes", "ComponentPosTypeID=" + oPos.oMember.get_sProp("ComponentPosTypeID", ""), "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0);
						oObject.cParentQuantity = cCalcQuantity;
						oObject.sRecordID = oPos.oMember.get_sProp("ReferenceKeyID", "");
						// the key must be the ComponentPosID because of the case of one product can bee more than ones in the component
						oObject.sEntityReferenceKey = oPos.oMember.get_sProp("ComponentPosID", "");
						// No variant is set on these entries, so lVariantID keeps whatever default
						// CalculationObject gives it.
						oCalculationDefinition.oObjects.Add(oObject);
						if (oPos.oMember.get_lProp("ComponentPosTypeID", 0) == 3)
						{
							oWorkProcess = new WorkProcess();
							if (!oWorkProcess.gbLoad(oClientInfo, oPos.oMember.get_lProp("ReferenceKeyID", 0)))
							{
								oClientInfo.LogSysEvent("Kalkulation Fehler bei oWorkProcess.gbLoad - " + oPos.oMember.get_lProp("ReferenceKeyID", 0).ToString());
								// Returns false to gbInitComponent, which does not evaluate it.
								return false;
							}
							oObject = new CalculationObject();
							oObject.sEntityID = "WorkprocessTimes";
							oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0);
							oObject.cParentQuantity = cCalcQuantity;
							oObject.sRecordID = oWorkProcess.oMember.get_sProp("WorkProcessID", "");
							oObject.sEntityReferenceKey = oWorkProcess.oMember.get_sProp("ResourceID", "");
							oCalculationDefinition.oObjects.Add(oObject);
							foreach (WorkProcessRes oResource in oWorkProcess.WorkprocessResources)
							{
								// No group or catalog distinction here: each resource yields a
								// resource entry and a times entry, both keyed by its ResourceID.
								oObject = new CalculationObject();
								oObject.sEntityID = "WorkprocessResource";
								oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0);
								oObject.cParentQuantity = cCalcQuantity;
								oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
								oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceID", "");
								oCalculationDefinition.oObjects.Add(oObject);
								oObject = new CalculationObject();
								oObject.sEntityID = "WorkprocessResourceTimes";
								oObject.cBaseQuantity = cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0);
								oObject.cParentQuantity = cCalcQuantity;
								oObject.sRecordID = oResource.oMember.get_sProp("WorkProcessID", "");
								oObject.sEntityReferenceKey = oResource.oMember.get_sProp("ResourceID", "");
								oCalculationDefinition.oObjects.Add(oObject);
							}
						}

					}
					// Recursion depth follows the nesting of positions, and the quantity is
					// multiplied again at each level.
					mbInitComponentPos(oClientInfo, oCalculationDefinition, oPos, cCalcQuantity * oPos.oMember.get_cProp("BaseQuantity", 0), bDissolve);
				}
			} // for each
			return true;
		}
		/// <summary>
		/// Adds one entry per distinct pair of ProductionOrderPosID and RecordTypeID among cost
		/// rows with ProductionOrderPosStateID 0, so a position with two record types yields two
		/// entries. The lPPSOrderID argument is used as the ProductionOrderID. Quantities are fixed
		/// at 1 and the method always returns true.
		/// </summary>
		public static bool gbInitProductionOrder(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lPPSOrderID)
		{
			CalculationObject oObject;
			string sJoin;
			string sFilter;
			string sGroup;
			Recordset rsProductionOrderCost;

			sJoin = "tdProductionOrderCosts";
			sFilter = "tdProductionOrderCosts.ProductionOrderID=" + lPPSOrderID.ToString() + " AND tdProductionOrderCosts.ProductionOrderPosStateID=0";
			sGroup = "tdProductionOrderCosts.ProductionOrderPosID";
			// Grouping by both columns removes duplicate cost rows. No sort order is passed, so
			// the order of the entries is whatever the query returns.
			rsProductionOrderCost = DataMethods.grsGetDBRecordset(oClientInfo, "tdProductionOrderCosts.ProductionOrderPosID,RecordTypeID", sJoin, sFilter, sGroup+",RecordTypeID", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsProductionOrderCost.EOF)
			{
				oObject = new CalculationObject();
				oObject.sEntityID = "ProductionOrderPositions";
				// The record type travels as a string in sEntitySubType; the position ID fills
				// both sRecordID and sEntityReferenceKey.
				oObject.sEntitySubType = rsProductionOrderCost["RecordTypeID"].sValue;
				oObject.cBaseQuantity = 1;
				oObject.cParentQuantity = 1;
				oObject.sRecordID = rsProductionOrderCost["ProductionOrderPosID"].sValue;
				oObject.sEntityReferenceKey = rsProductionOrderCost["ProductionOrderPosID"].sValue;
				oCalculationDefinition.oObjects.Add(oObject);
				rsProductionOrderCost.MoveNext();
			}
			return true;
		}
		/// <summary>
		/// Leaves sub-orders unexpanded.
		/// </summary>
		public static bool gbInitPPSOrder(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lPPSOrderID)
		{
			return gbInitPPSOrder(oClientInfo, oCalculationDefinition, lPPSOrderID, false);
		}
		/// <summary>
		/// Adds one entry per distinct pair of PPSOrderPosID and RecordTypeID from
		/// tdPPSOrderCalculation, each with quantity 1.
		/// </summary>
		public static bool gbInitPPSOrder(ClientInfo oClientInfo, CalculationDefinition oCalculationDefinition, Int32 lPPSOrderID, bool bWithPPSSubOrders)
		{
			CalculationObject oObject;
			string sJoin, sFilter, sGroup;
			Recordset rsPPSOrderCost;

			sJoin = "tdPPSOrderCalculation";
			sFilter = "PPSOrderID=" + lPPSOrderID.ToString();
			sGroup = "PPSOrderPosID";
			rsPPSOrderCost = DataMethods.grsGetDBRecordset(oClientInfo, "PPSOrderPosID,RecordTypeID", sJoin, sFilter, sGroup+",RecordTypeID", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsPPSOrderCost.EOF)
			{
				// With bWithPPSSubOrders set, a type-6 row whose position has a PPSSubOrderID
				// above zero is replaced by that sub-order's own entries. Without a sub-order it
				// is added like any other row.
				if (bWithPPSSubOrders && rsPPSOrderCost["RecordTypeID"].lValue == 6)
				{
					Int32 lPPSSubOrderID = DataMethods.glGetDBValue(oClientInfo, "PPSSubOrderID", "tdPPSOrderPositions", "PPSOrderPosID=" + rsPPSOrderCost["PPSOrderPosid"].lValue.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lPPSSubOrderID > 0)
					{
						// The nested call uses the three-argument overload, so type-6 rows of the
						// sub-order are added as plain positions and not expanded further. A
						// failure from the sub-order stops the whole call.
						if (!gbInitPPSOrder(oClientInfo, oCalculationDefinition, lPPSSubOrderID))
							return false;
					}
					else
					{
						oObject = new CalculationObject();
						oObject.sEntityID = "PPSOrderPositions";
						oObject.sEntitySubType = rsPPSOrderCost["RecordTypeID"].sValue;
						oObject.cBaseQuantity = 1;
						oObject.cParentQuantity = 1;
						oObject.sRecordID = rsPPSOrderCost["PPSOrderPosID"].sValue;
						oObject.sEntityReferenceKey = rsPPSOrderCost["PPSOrderPosID"].sValue;
						oCalculationDefinition.oObjects.Add(oObject);
					}
				}
				else
				{
					oObject = new CalculationObject();
					oObject.sEntityID = "PPSOrderPositions";
					oObject.sEntitySubType = rsPPSOrderCost["RecordTypeID"].sValue;
					oObject.cBaseQuantity = 1;
					oObject.cParentQuantity = 1;
					oObject.sRecordID = rsPPSOrderCost["PPSOrderPosID"].sValue;
					oObject.sEntityReferenceKey = rsPPSOrderCost["PPSOrderPosID"].sValue;
					oCalculationDefinition.oObjects.Add(oObject);
				}
				rsPPSOrderCost.MoveNext();
			}
			return true;
		}
		/// <summary>
		/// Copies every position of one scheme version into another version of the same scheme.
		/// Each position gets a new PosID, and its direct-cost, indirect-cost and summary detail
		/// rows are copied under that new PosID. Afterwards, indirect-cost references are remapped
		/// onto the copied positions. Returns true whenever it completes.
		/// </summary>
		public static bool gbCopyPosition(ClientInfo oClientInfo, Int32 lSchemeID, Int32 lSourceVersionID, Int32 lTargetVersionID)
		{
			Recordset rsPositionIDs = DataMethods.grsGetDBRecordset(oClientInfo, "PosID", "tdCalculationDefinition", "SchemaID=" + lSchemeID.ToString() + " AND VersionID=" + lSourceVersionID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			XmlDocument oXMLDoc = new XmlDocument();
			XmlNode oRecordset;
			while (!rsPositionIDs.EOF)
			{
				// A fresh PosID is drawn for each source position before any of its rows are
				// inserted.
				Int32 lNewPosID = RecordID.glGetNextRecordID(oClientInfo, "tdCalculationDefinition");

				Recordset rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinition", "SchemaID=" + lSchemeID.ToString() + " AND VersionID=" + lSourceVersionID.ToString() + " AND PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				// Each recordset is serialised to XML and reloaded into the shared document, and
				// loadXML replaces the previous content. gbInsertFromXML inserts the RECORDSET
				// node with the listed columns overridden by the comma-separated values, here the
				// target version and the new PosID.
				string sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinition", oRecordset, "VersionID,PosID", DataTypeFunctions.gsCStr(lTargetVersionID) + "," + lNewPosID.ToString());

				// Direct Cost
				rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailDirectCost", "PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				// Detail rows are read by the old PosID and inserted with only PosID overridden.
				sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinitionDetailDirectCost", oRecordset, "PosID", DataTypeFunctions.gsCStr(lNewPosID));

				// Indirect Cost
				rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailIndirectCost", "PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinitionDetailIndirectCost", oRecordset, "PosID", DataTypeFunctions.gsCStr(lNewPosID));

				// Summary
				rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailSum", "PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinitionDetailSum", oRecordset, "PosID", DataTypeFunctions.gsCStr(lNewPosID));
				// Moves to the next source position; each position is copied completely before the
				// next one starts.
				rsPositionIDs.MoveNext();
			}

			//Update RefPosID
			Recordset rsIndCostRefPos = DataMethods.grsGetDBRecordset(oClientInfo, "tdCalculationDefinition.PosID,refposid", "tdCalculationDefinitionDetailIndirectCost  inner join tdCalculationDefinition  on tdCalculationDefinition.posid = tdCalculationDefinitionDetailIndirectCost.posid", "refposid <> 0  and schemaid=" + lSchemeID.ToString() + " and Versionid=" + lTargetVersionID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// The copied RefPosID values still hold source-version PosIDs. Each one is mapped
			// through PosIndex: the source position's PosIndex is read, then the target position
			// with the same PosIndex is found. For example, refposid 120 with PosIndex 5 maps to
			// whichever target position has PosIndex 5, say 310. glGetDBValue yields 0 when no row
			// matches.
			int lNewRefPosID, lOldRefPosID;
			while (!rsIndCostRefPos.EOF)
			{
				if (rsIndCostRefPos["refposid"].lValue != 0)
				{
					lOldRefPosID = DataMethods.glGetDBValue(oClientInfo, "PosIndex", "tdCalculationDefinition", "PosID=" + rsIndCostRefPos["refposid"].lValue.ToString() + " AND Schemaid=" + lSchemeID.ToString() + " AND VersionID=" + lSourceVersionID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					lNewRefPosID = DataMethods.glGetDBValue(oClientInfo, "PosiD", "tdCalculationDefinition", "PosIndex=" + lOldRefPosID.ToString() + " AND Schemaid=" + lSchemeID.ToString() + " AND VersionID=" + lTargetVersionID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					// The update is filtered only by PosID, so every indirect-cost row of that
					// position receives the same RefPosID.
					DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinitionDetailIndirectCost", "RefPosID=" + lNewRefPosID.ToString(), "PosID=" + rsIndCostRefPos["PosID"].lValue.ToString());
				}
				rsIndCostRefPos.MoveNext();
			}
			return true;
		}
		/// <summary>
		/// Inserts one version row, with the description passed through DataTools.gsStr2Sql. Any
		/// exception from the execute call returns false.
		/// </summary>
		public static bool gbInsertCalculationSchemeVersion(ClientInfo oClientInfo, Int32 lSchemeID, Int32 lVersionID, string sVersionDesc)
		{
			try
			{
				DataMethods2.glDBExecute(oClientInfo, "INSERT tdCalculationSchemeVersions(SchemeID " +
					", VersionID " +
					", VersionDesc " +
					")  " +
					"VALUES(" + lSchemeID.ToString() +
					", " + lVersionID.ToString() +
					", " + DataTools.gsStr2Sql(sVersionDesc) + ")");
			}
			catch (Exception)
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// For each version of the source scheme, a new version ID is allocated within the target
		/// scheme, the version row is inserted, and its content is copied. The first failed content
		/// copy or any exception returns false, and versions copied before that remain in place.
		/// </summary>
		public static bool gbCopyScheme(ClientInfo oClientInfo, Int32 lSourceSchemeID, Int32 lTargetSchemeID)
		{
			try
			{
				FastRecordset frsVersion = DataMethods.gfrsGetFastRecordset(oClientInfo, "VersionID, VersionDesc", "tdCalculationSchemeVersions", "SchemeID=" + lSourceSchemeID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!frsVersion.EOF)
				{
					Int32 lSourceVersionID = frsVersion[0].lValue;
					// Version IDs are numbered per target scheme by glGetNextRecordIndexID, not
					// taken over from the source.
					Int32 lNewVersionID = RecordID.glGetNextRecordIndexID(oClientInfo, "tdCalculationSchemeVersions", lTargetSchemeID);
					// Its boolean result is not evaluated; the content copy runs regardless.
					gbInsertCalculationSchemeVersion(oClientInfo, lTargetSchemeID, lNewVersionID, frsVersion[1].sValue);
					if (!gbCopySchemeContent(oClientInfo, lSourceSchemeID, lSourceVersionID, lTargetSchemeID, lNewVersionID))
					{
						return false;
					}
					frsVersion.MoveNext();
				}
				
			}
			catch (Exception)
			{
				return false;
			}
			return true;
		}
		/// <summary>
		/// Same copy as gbCopyPosition but across schemes. SchemaID is changed by text replacement
		/// in the serialised XML, for example source 4 and target 9 turn
		/// "&lt;SchemaID&gt;4&lt;/SchemaID&gt;" into "&lt;SchemaID&gt;9&lt;/SchemaID&gt;". The
		/// replacement only takes effect where the XML contains exactly that element text.
		/// </summary>
		public static bool gbCopySchemeContent(ClientInfo oClientInfo, Int32 lSourceSchemeID, Int32 lSourceVersionID, Int32 lTargetSchemeID, Int32 lTargetVersionID)
		{
			Recordset rsPositionIDs;

			// Built once and reused for the positions and all three detail tables.
			string strSourceSchemeID = "<SchemaID>"+lSourceSchemeID.ToString()+"</SchemaID>";

			string strTargetSchemeID = "<SchemaID>" + lTargetSchemeID.ToString() + "</SchemaID>";

			rsPositionIDs = DataMethods.grsGetDBRecordset(oClientInfo, "PosID", "tdCalculationDefinition", "SchemaID=" + lSourceSchemeID.ToString() + " AND VersionID=" + lSourceVersionID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			XmlDocument oXMLDoc = new XmlDocument();
			XmlNode oRecordset;
			while (!rsPositionIDs.EOF)
			{
				Int32 lNewPosID = RecordID.glGetNextRecordID(oClientInfo, "tdCalculationDefinition");

				Recordset rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinition", "SchemaID=" + lSourceSchemeID.ToString() + " AND VersionID=" + lSourceVersionID.ToString() + " AND PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				string sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				// The replacement runs before loadXML, so the inserted rows already carry the
				// target scheme.
				sXMLString = sXMLString.Replace(strSourceSchemeID,strTargetSchemeID);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinition", oRecordset, "VersionID,PosID", DataTypeFunctions.gsCStr(lTargetVersionID) + "," + lNewPosID.ToString());

				// Direct Cost
				rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailDirectCost", "PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				sXMLString = sXMLString.Replace(strSourceSchemeID, strTargetSchemeID);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinitionDetailDirectCost", oRecordset, "PosID", DataTypeFunctions.gsCStr(lNewPosID));

				// Indirect Cost
				rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailIndirectCost", "PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				sXMLString = sXMLString.Replace(strSourceSchemeID, strTargetSchemeID);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinitionDetailIndirectCost", oRecordset, "PosID", DataTypeFunctions.gsCStr(lNewPosID));

				// Summary
				rsDetail = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdCalculationDefinitionDetailSum", "PosID=" + rsPositionIDs["PosID"].lValue.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				sXMLString = DataTools.gsRecordset2XmlCData(rsDetail, true);
				sXMLString = sXMLString.Replace(strSourceSchemeID, strTargetSchemeID);
				oXMLDoc.loadXML(sXMLString);
				oRecordset = oXMLDoc.selectSingleNode("//RECORDSET");
				DataTools.gbInsertFromXML(oClientInfo, "tdCalculationDefinitionDetailSum", oRecordset, "PosID", DataTypeFunctions.gsCStr(lNewPosID));
				rsPositionIDs.MoveNext();
			}

			//Update RefPosID
			Recordset rsIndCostRefPos = DataMethods.grsGetDBRecordset(oClientInfo, "tdCalculationDefinition.PosID,refposid", "tdCalculationDefinitionDetailIndirectCost  inner join tdCalculationDefinition  on tdCalculationDefinition.posid = tdCalculationDefinitionDetailIndirectCost.posid", "refposid <> 0  and schemaid=" + lTargetSchemeID.ToString() + " and Versionid=" + lTargetVersionID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			// Same PosIndex remap as in gbCopyPosition. Old references are resolved in the source
			// scheme and version, and new ones in the target scheme and version.
			int lNewRefPosID, lOldRefPosID;
			while (!rsIndCostRefPos.EOF)
			{
				if (rsIndCostRefPos["refposid"].lValue != 0)
				{
					lOldRefPosID = DataMethods.glGetDBValue(oClientInfo, "PosIndex", "tdCalculationDefinition", "PosID=" + rsIndCostRefPos["refposid"].lValue.ToString() + " AND Schemaid=" + lSourceSchemeID.ToString() + " AND VersionID=" + lSourceVersionID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					lNewRefPosID = DataMethods.glGetDBValue(oClientInfo, "PosiD", "tdCalculationDefinition", "PosIndex=" + lOldRefPosID.ToString() + " AND Schemaid=" + lTargetSchemeID.ToString() + " AND VersionID=" + lTargetVersionID.ToString(), 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					DataMethods2.glDBUpdate(oClientInfo, "tdCalculationDefinitionDetailIndirectCost", "RefPosID=" + lNewRefPosID.ToString(), "PosID=" + rsIndCostRefPos["PosID"].lValue.ToString());
				}
				rsIndCostRefPos.MoveNext();
			}
			return true;
		}
		/// <summary>
		/// Deletes the detail rows of every position of the version first, then the positions
		/// themselves, then the version row. Returns true whenever it completes.
		/// </summary>
		public static bool gbDeleteVersion(ClientInfo oClientInfo, Int32 lSchemeID, Int32 lVersionID)
		{
			Recordset rsPositionIDs = DataMethods.grsGetDBRecordset(oClientInfo, "PosID", "tdCalculationDefinition", "SchemaID=" + lSchemeID.ToString() + " AND VersionID=" + lVersionID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			while (!rsPositionIDs.EOF)
			{
				// Detail tables are keyed only by PosID, so they must be cleared while the
				// position list can still be read from tdCalculationDefinition.
				Int32 lPosID = rsPositionIDs["PosID"].lValue;

				// Direct Cost
				DataMethods2.glDBDelete(oClientInfo, "tdCalculationDefinitionDetailDirectCost", "PosID=" + lPosID.ToString());

				// Indirect Cost
				DataMethods2.glDBDelete(oClientInfo, "tdCalculationDefinitionDetailIndirectCost", "PosID=" + lPosID.ToString());

				// Summary
				DataMethods2.glDBDelete(oClientInfo, "tdCalculationDefinitionDetailSum", "PosID=" + lPosID.ToString());

				rsPositionIDs.MoveNext();

			}
			// The positions are removed only after all of their detail rows are gone.
			DataMethods2.glDBDelete(oClientInfo, "tdCalculationDefinition", "SchemaID=" + lSchemeID.ToString() + " AND VersionID=" + lVersionID.ToString());

			// The version row goes last, after everything that belongs to it.
			DataMethods2.glDBDelete(oClientInfo, "tdCalculationSchemeVersions", "SchemeID=" + lSchemeID.ToString() + " AND VersionID=" + lVersionID.ToString());
			return true;
		}

		//Varianten
		private static Int32 mlGetVariantID(ClientInfo oClientInfo, Int32 lComponentVariantID, Int32 lProductID, Int32 lStandardVariantID)
		{
			// Builds a variant key for the product from its dimensions with Mandetory=-1. For each
			// such dimension, the value is taken from the component's variant combination, or else
			// from the position's standard variant. A dimension found in neither throws
			// wfSysException. Pieces look like "DimensionID-DimensionValueID" and are joined with
			// "_". For example, dimension 3 from the component with value 12, and dimension 7 from
			// the standard variant with value 40, give "3-12_7-40".
			Recordset rsComponentVariant, rsProductDimensions, rsProductStdVariant;
			rsComponentVariant = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionCombinations", "VariantID=" + lComponentVariantID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			rsProductDimensions = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProductDimensions pd INNER JOIN tdDimensions d ON pd.DimensionID=d.DimensionID", "d.Mandetory=-1 AND pd.ProductID=" + lProductID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			rsProductStdVariant = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDimensionCombinations", "VariantID=" + lStandardVariantID.ToString(), "", "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			string sVariantKey = "";

			// Dimensions are taken in the order the query returns them; no sort is given, and that
			// order decides the order of the key pieces.
			while (!rsProductDimensions.EOF)
			{
				// The inner scan leaves the component recordset at EOF, so it is rewound for every
				// product dimension.
				rsComponentVariant.MoveFirst();
				string sDimVal = "";
				while (!rsComponentVariant.EOF)
				{
					if (rsComponentVariant["DimensionID"].lValue == rsProductDimensions["DimensionID"].lValue)
					{
						sDimVal = rsComponentVariant["DimensionID"].lValue.ToString() + "-" + rsComponentVariant["DimensionValueID"].lValue.ToString();
						break;
					}
					rsComponentVariant.MoveNext();
				}
				// Falls back to the position's standard variant only when the component's variant
				// has no value for this dimension.
				if (String.IsNullOrEmpty(sDimVal))
				{
					rsProductStdVariant.MoveFirst();
					while (!rsProductStdVariant.EOF)
					{
						if (rsProductStdVariant["DimensionID"].lValue == rsProductDimensions["DimensionID"].lValue)
						{
							sDimVal = rsProductStdVariant["DimensionID"].lValue.ToString() + "-" + rsProductStdVariant["DimensionValueID"].lValue.ToString();
							break;
						}
						rsProductStdVariant.MoveNext();
					}
				}
				// Every mandatory dimension must resolve, otherwise the whole lookup throws
				// instead of returning a partial key.
				if (String.IsNullOrEmpty(sDimVal))
					throw new wfSysException(Dictionary.gsTranslate(oClientInfo, "Es konnte keine Korrekte Dimensionswertzuordnung bestimmt werden."));

				// The first piece starts the key, and later pieces are appended after an
				// underscore.
				if (String.IsNullOrEmpty(sVariantKey)) sVariantKey = sDimVal;
				else sVariantKey = sVariantKey + "_" + sDimVal;
				rsProductDimensions.MoveNext();
			}
			// StockVariant.glSetVariantID turns the key into a variant ID; gbInitComponent treats
			// a result of zero or less as failure.
			return StockVariant.glSetVariantID(oClientInfo, lProductID, sVariantKey);
		}
	}

}
