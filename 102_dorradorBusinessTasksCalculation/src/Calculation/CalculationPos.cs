/*
 * Groups a position's dynamic members with a keyed collection of CalculationPosDetails, returning
 * an existing detail or creating and storing one on first request. Keys join entity ID, subtype,
 * record ID, cost type and resource ID with underscores, and the resource segment is 0 when no
 * resource is given.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Manufacturing.ProductionOrders;

namespace dorrador.BusinessTasks.Calculation.Calculation
{
	public class CalculationPos	{
		public DynamicObject	oMembers;
		public Collection		oDetails;
		public CalculationPos()
		{
			oMembers	= new DynamicObject();
			oDetails	= new Collection();
		}

		//-----------------------------------------------------------------------------------
		public CalculationPosDetails oDetail(CalculationObject oObject, int lCostTypeID)
		{
		    try
		    {
				// Any exception from the lookup or the cast goes to the catch, which creates the
				// detail under this same key. For example, entity Products, subtype 1, record 42
				// and cost type 5 give the key Products_1_42_5_0.
				return ((CalculationPosDetails)(oDetails[oObject.sEntityID + "_" + oObject.sEntitySubType + "_" + oObject.sRecordID + "_" + lCostTypeID.ToString() + "_0"]));
			}
			catch(Exception)
			{
			    CalculationPosDetails o		= new CalculationPosDetails(oObject, lCostTypeID);
			    oDetails.Add(o, oObject.sEntityID + "_" + oObject.sEntitySubType + "_" + oObject.sRecordID + "_" + lCostTypeID.ToString() + "_0");
			    return o;
			}
		}

		//-----------------------------------------------------------------------------------
		public CalculationPosDetails oDetail(CalculationObject oObject, int lCostTypeID, int lRessourceID)
		{
		    try
		    {
				// Uses the same key scheme with the resource ID as the last segment, so resource 0
				// shares its key with the two-argument overload.
				return ((CalculationPosDetails)(oDetails[oObject.sEntityID + "_" + oObject.sEntitySubType + "_" + oObject.sRecordID + "_" + lCostTypeID.ToString() + "_" + lRessourceID.ToString()]));
			}
			catch(Exception)
			{
			    // The created detail carries the resource, matching the key.
			    CalculationPosDetails o		= new CalculationPosDetails(oObject, lCostTypeID, lRessourceID);
			    oDetails.Add(o, oObject.sEntityID + "_" + oObject.sEntitySubType + "_" + oObject.sRecordID + "_" + lCostTypeID.ToString() + "_" + lRessourceID.ToString());
			    return o;
			}
		}

	}
}
