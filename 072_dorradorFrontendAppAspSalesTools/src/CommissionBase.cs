/*
 * Recalculates commission factors after base-data edits. When a representative's commission group
 * changes, that representative's factor is recalculated and a reload is requested. When an
 * existing group's factor calculation type changes, the whole group is recalculated. True is
 * returned for these two edit names, false for any other.
 */
using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.BusinessTasks.Sales.OrderComm;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class CommissionBase : IBaseUpdate
	{
		public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
		{
			if (oUpdate.sEditName == "BaseRepresentatives")
			{
				int lRepID;
				// A newly created representative has no sRecordID yet, so the new record ID is
				// used instead.
				if (oUpdate.sRecordID.bIsNullOrEmpty())
					lRepID = oUpdate.sNewRecordID.glCInt();
				else
					lRepID = oUpdate.sRecordID.glCInt();

				string sOldID = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboCommissionGroup", "");
				string sNewID = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboCommissionGroup", "");

				if (sOldID != sNewID)
				{
					CommissionFactors.gbRecalcCommissionFactor(oClientInfo, lRepID, sNewID);
					oUpdate.bReload = true;
				}

				return true;

			}
			else if (oUpdate.sEditName == "BaseCommissionGroups")
			{

				// A new group has no members, so nothing is recalculated.
				if (oUpdate.sRecordID.bIsNullOrEmpty())
					return true; //nix passiert

				string sOldDynamic = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboCommissionFactorCalcType", "");
				string sNewDynamic = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboCommissionFactorCalcType", "");

				if (sOldDynamic != sNewDynamic)
				{
					CommissionFactors.gbRecalcCommissionFactorGroup(oClientInfo, oUpdate.sRecordID);
				}

				return true;


			}
			else
				return false;
		}

	}
}
