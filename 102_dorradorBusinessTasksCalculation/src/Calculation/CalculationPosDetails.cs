/*
 * Holds one cost entry for a calculation object and cost type, optionally tied to a resource. The
 * constructors derive an internal entity name that sKey and the description lookups use. sDesc
 * builds display text from the cost type and entity descriptions and appends a component number
 * for work processes and products. It then raises the Calculation/DetailInfo after-event, which
 * lets handlers replace the text, and prefixes a translated category label when the raise returns
 * true.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;


namespace dorrador.BusinessTasks.Calculation.Calculation
{
	public class CalculationPosDetails
	{
		/// <summary>
		/// Mapped by the two-argument constructor; the resource constructor copies sEntityID
		/// unchanged.
		/// </summary>
		private string msEntity;
		public CalculationPosDetails(CalculationObject moObject, int mlCostTypeID)
		{
		    oMembers				= new DynamicObject();
		    oObject					= moObject;
		    lCostTypeID				= mlCostTypeID;
		    lRessourceID			= 0;
			// ComponentView and Products both become Products, and any other entity not listed,
			// such as WorkprocessResource, falls back to WorkProcesses.
			switch(oObject.sEntityID)
			{
				case "ComponentView":
				case "Products":
					msEntity			="Products";
					break;
				case "ProductionOrderPositions":
                    msEntity = "ProductionOrderPositions";
					break;
                case "PPSOrderPositions":
                    msEntity = "PPSOrderPositions";
                    break;
				default:
					msEntity			="WorkProcesses";
					break;
			}
		}

		public CalculationObject	oObject;
		public int				lCostTypeID;
		public int				lRessourceID;
		public DynamicObject	oMembers;

		//-----------------------------------------------------------------------------------
		public CalculationPosDetails(CalculationObject moObject, int mlCostTypeID, int mlRessourceID)
		{
		    oMembers				= new DynamicObject();
		    oObject					= moObject;
		    lCostTypeID				= mlCostTypeID;
		    lRessourceID			= mlRessourceID;
		    // No mapping happens here, so ComponentView stays ComponentView, unlike in the
		    // two-argument constructor.
		    msEntity				= oObject.sEntityID;
		}
		
		//------------------------------------------------------------------------------------
		public string sKey
		{
		    get
		    {
				// Unlike the collection key in CalculationPos, this key uses the mapped entity and
				// the reference key instead of the subtype. For example, Products, record 42,
				// reference 7, cost type 5 and resource 0 give Products_42_7_5_0.
				return(msEntity + "_" + oObject.sRecordID + "_" + oObject.sEntityReferenceKey + "_" + lCostTypeID.ToString() + "_" + lRessourceID.ToString());
		    }
		}
		//------------------------------------------------------------------------------------
		public string get_sDesc(ClientInfo oClientInfo)
		{
			// Accessor-style wrapper that only delegates to sDesc.
			return(sDesc(oClientInfo));
		}
		
		//-----------------------------------------------------------------------------------
		public string sDesc(ClientInfo oClientInfo)
		{
			string sInfo;
			string sDescEntityID2 = "";

			switch(oObject.sEntityID)
			{
				case "ProductionOrderProducts":
                    // Described through the product record, because msEntity falls back to
                    // WorkProcesses for this entity.
                    sInfo = Entities.gsGetEntityDesc(oClientInfo, "CostTypes", lCostTypeID) + " - " + Entities.gsGetEntityDesc(oClientInfo, "Products", oObject.sRecordID);
					break;
				case "ProductionOrderPositions":
                case "PPSOrderPositions":
                    // Positions are described by their reference key rather than by the record ID.
                    sInfo = Entities.gsGetEntityDesc(oClientInfo, "CostTypes", lCostTypeID) + " - " + Entities.gsGetEntityDesc(oClientInfo, msEntity, oObject.sEntityReferenceKey);
					break;
				case "WorkprocessResource":
				case "WorkprocessResourceTimes":
				case "WorkProcesses":
                    sInfo = Entities.gsGetEntityDesc(oClientInfo, "CostTypes", lCostTypeID) + " - " + Entities.gsGetEntityDesc(oClientInfo, msEntity, oObject.sRecordID);
					// Appends the number of the component whose position of type 3 references this
					// record. The record ID is converted to an integer before it is placed in the
					// filter text.
					sInfo += "(" + DataMethods.gsGetDBValue(oClientInfo, "c.ComponentNumber", "tdComponents c INNER JOIN tdComponentPos cp ON c.ComponentID=cp.ComponentID", "cp.ComponentPosTypeID=3 AND cp.ReferenceKeyID=" + DataTypeFunctions.glCInt(oObject.sRecordID).ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData)+")";
					break;
				case "Products":
                    sInfo = Entities.gsGetEntityDesc(oClientInfo, "CostTypes", lCostTypeID) + " - " + Entities.gsGetEntityDesc(oClientInfo, msEntity, oObject.sRecordID);
					// The component lookup runs only for a positive reference key and matches it
					// against the component position ID.
					if(DataTypeFunctions.glCInt(oObject.sEntityReferenceKey) > 0)
					{
                        sInfo += "(" + DataMethods.gsGetDBValue(oClientInfo, "c.ComponentNumber", "tdComponents c INNER JOIN tdComponentPos cp ON c.ComponentID=cp.ComponentID", "cp.ComponentPosID=" + DataTypeFunctions.glCInt(oObject.sEntityReferenceKey).ToString(), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData) + ")";
					}
					break;
				default:
                    sInfo = Entities.gsGetEntityDesc(oClientInfo, "CostTypes", lCostTypeID) + " - " + Entities.gsGetEntityDesc(oClientInfo, msEntity, oObject.sRecordID);
					break;
			}
			// Passes the draft text, the entity name and the object to event handlers, which may
			// overwrite Info.
			DynamicObject oParams = new DynamicObject();
			oParams.set_Prop("Info", sInfo);
			oParams.set_Prop("Entity", msEntity);
			oParams.set_Prop("CalculationObject", oObject);
			// Info is read back in both branches, so a handler's change applies either way. Only a
			// true result adds the category prefix.
			if(SysEvents.gbRaiseAfterEventObject(oClientInfo, "Calculation", "DetailInfo", "", oParams))
			{
                sInfo = oParams.get_sProp("Info");
				switch(oObject.sEntityID)
				{
					case "Products":
					case "ComponentView":
					case "ProductionOrderProducts":
                        sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "Artikel");
						break;
					case "WorkProcesses":
                        sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "Arbeitsgang");
						break;
					case "WorkprocessResource":
                        sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "Arbeitsgang Ressource");
						break;
					case "WorkprocessResourceTimes":
                        sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "Arbeitsgang Ressourcezeiten");
						break;
					case "WorkprocessTimes":
                        sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "Arbeitsgang Zeiten");
						break;
					case "ProductionOrderPositions":
                    case "PPSOrderPositions":
                        // For positions, the subtype string holds a cost record type number. A
                        // value that matches no case leaves the label empty.
                        int lEntitySubType = DataTypeFunctions.glCInt(oObject.sEntitySubType);
                        switch((FunctionsCosts.wfEnumCostRecordType)lEntitySubType)
						{
							case FunctionsCosts.wfEnumCostRecordType.wfProduct:
                                sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "Artikel");
								break;
							case FunctionsCosts.wfEnumCostRecordType.wfWorkprocessCost:
                                sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "AG Kosten");
								break;
							case FunctionsCosts.wfEnumCostRecordType.wfWorkprocessTime:
                                sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "AG Zeiten");
								break;
							case FunctionsCosts.wfEnumCostRecordType.wfWorkprocessRessourceCosts:
                                sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "AG Res. Kosten");
								break;
							case FunctionsCosts.wfEnumCostRecordType.wfWorkprocessRessourceTimes:
								sDescEntityID2 = Dictionary.gsTranslate(oClientInfo, "AG Res. Zeiten");
								break;
						} // Switch(lEntitySubType)

						break;
				}
				// With an empty label, for example an entity not listed above, the result starts
				// with " : " before the info.
				return(sDescEntityID2 + " : " + sInfo);
			}
			else	
				return(oParams.get_sProp("Info"));
		}
	}
}
