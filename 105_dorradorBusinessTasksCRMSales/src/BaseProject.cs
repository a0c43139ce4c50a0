/*
 * Does follow-up work when a project record is updated, in a fixed order. Three option-gated steps
 * first fill the project's attribute row and order positions. Attributes come from the customer's
 * address when the customer changes, and attributes and order positions come from the project a
 * copy was made from. Only a project flagged IsCompleted in the database goes further: event
 * handlers may adjust the completion settings, and the remaining values complete the project's
 * open opportunities and its open offers. Every path returns true.
 */
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.CRM.Sales
{
	public class BaseProject : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
	{
		/// <summary>
		/// When the customer ID differs between the original and new XML values, attribute values
		/// of the new customer's address are copied to the project. The self join on
		/// tdAttributeTargets takes only attributes targeted at both entity 1000 and entity 6100.
		/// Values live in one Attr_&lt;name&gt; column per attribute, in the row keyed by entity
		/// and record ID.
		/// </summary>
		private void mHandleProjectAttributes(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate, int lProjectID)
		{
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "CopyAddressAttributesToProject", false, 0, 0))
			{
				int lOrigCustomerID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "//txtCustomerID", ""));
				int lCustomerID = DataTypeFunctions.glCInt(XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "//txtCustomerID", ""));
				// Example: an original customer 12 and a new customer 15 run the copy, while an
				// unchanged customer 15 skips it.
				if (lCustomerID != lOrigCustomerID)
				{
					int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdCustomers", "CustomerID=" + lCustomerID, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					if (lAddressID != 0)
					{
						Recordset rsAttributes = DataMethods.grsGetDBRecordset(oClientInfo, "AttributeName", "tdAttributes", "AttributeName IN (SELECT at1.AttributeName FROM tdAttributeTargets at1 INNER JOIN tdAttributeTargets at2 ON at1.AttributeName=at2.AttributeName AND at1.AttributeEntity=1000 AND at2.AttributeEntity=6100)", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						while (!rsAttributes.EOF)
						{
							string sValue = DataMethods.gsGetDBValue(oClientInfo, "Attr_" + rsAttributes.get_Item("AttributeName").sValue, "tdAttributeValues", "EntityID=1000 AND RecordID=" + lAddressID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
							if (!string.IsNullOrEmpty(sValue))
							{
								// The project's value row is created on the first non-empty value,
								// so the update below has a row to change.
								if (!DataMethods.gbDBExists(oClientInfo, "*", "tdAttributeValues", "EntityID=6100 AND RecordID=" + lProjectID, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
								{
									dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAttributeValues(EntityID,RecordID)" + "VALUES(6100," + lProjectID + ")");
								}
							}
							// The update runs for every attribute, also for empty values, but it
							// only changes something once the project row exists.
							dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", "Attr_" + rsAttributes.get_Item("AttributeName").sValue + "=" + dorrador.Sys.Data.Extensions.gs2Sql(sValue), "EntityID=6100 AND RecordID=" + lProjectID);
							rsAttributes.MoveNext();
						}
					}
				}
			}
		}

		/// <summary>
		/// Copies every attribute targeted at entity 6100 from the copy source project to this
		/// project, with the same create-then-update steps as the address step. It does nothing
		/// unless the option is set and sCopySourceID gives a nonzero ID.
		/// </summary>
		private void mCopyProjectAttributes(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate, int lProjectID)
		{
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Projects_CopyAttributes", false, 0, 0))
			{
				int lSourceProjectID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
				if (lSourceProjectID != 0)
				{
					Recordset rsAttributes = DataMethods.grsGetDBRecordset(oClientInfo, "AttributeName", "tdAttributes", "AttributeName IN (SELECT AttributeName FROM tdAttributeTargets WHERE AttributeEntity=6100)", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!rsAttributes.EOF)
					{
						string sValue = DataMethods.gsGetDBValue(oClientInfo, "Attr_" + rsAttributes.get_Item("AttributeName").sValue, "tdAttributeValues", "EntityID=6100 AND RecordID=" + lSourceProjectID, "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
						if (!string.IsNullOrEmpty(sValue))
						{
							if (!DataMethods.gbDBExists(oClientInfo, "*", "tdAttributeValues", "EntityID=6100 AND RecordID=" + lProjectID, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
							{
								dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAttributeValues(EntityID,RecordID)" + "VALUES(6100," + lProjectID + ")");
							}
						}
						dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdAttributeValues", "Attr_" + rsAttributes.get_Item("AttributeName").sValue + "=" + dorrador.Sys.Data.Extensions.gs2Sql(sValue), "EntityID=6100 AND RecordID=" + lProjectID);
						rsAttributes.MoveNext();
					}
				}
			}
		}

		/// <summary>
		/// Duplicates each order position of the copy source project for this project. Each copy
		/// starts from the source row's fields, gets its own new ProjectOrderPosID and points to
		/// the new project. IsCalculated and OrderID are reset to 0, so the copy is tied to no
		/// order. gbBuildInsertExpression then turns the object into the column and value lists of
		/// the insert.
		/// </summary>
		private void mCopyProjectOrderPos(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate, int lProjectID)
		{
			if (GeneralProperties.gbGetGeneralProperty(oClientInfo, "Projects_CopyProjectOrderPos", false, 0, 0))
			{
				int lSourceProjectID = DataTypeFunctions.glCInt(oUpdate.sCopySourceID);
				if (lSourceProjectID != 0)
				{
					Recordset rsOrderPos = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdProjectOrderPos", "ProjectID= " + lSourceProjectID, "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
					while (!rsOrderPos.EOF)
					{
						DynamicObject oOrderPos = new DynamicObject();
						DynamicObjectTools.gbInit(oOrderPos, rsOrderPos);
						oOrderPos.set_Prop("ProjectOrderPosID", RecordID.glGetNextRecordID(oClientInfo, "tdProjectOrderPos"));
						oOrderPos.set_Prop("ProjectID", lProjectID);
						oOrderPos.set_Prop("IsCalculated", 0);
						oOrderPos.set_Prop("OrderID", 0);
						string sColumns = "";
						string sValues = "";
						DynamicObjectTools.gbBuildInsertExpression(oClientInfo, oOrderPos, rsOrderPos, "", ref sColumns, ref sValues);
						string sSql = "INSERT INTO tdProjectOrderPos(" + sColumns + ") VALUES (" + sValues + ")";
						dorrador.Sys.Data.DataMethods2.glDBExecute(oClientInfo, sSql);
						rsOrderPos.MoveNext();
					}
				}
			}
		}

		bool dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate.gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
		{
			int lProjectID = DataTypeFunctions.glCInt(oUpdate.sRecordID);
			if (lProjectID == 0)
			{
				lProjectID = DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
			}
			// The address step runs before the copy step, so when both apply, the copied source
			// values are written last and win for the attributes both steps cover.
			this.mHandleProjectAttributes(oClientInfo, oUpdate, lProjectID);
			this.mCopyProjectAttributes(oClientInfo, oUpdate, lProjectID);
			this.mCopyProjectOrderPos(oClientInfo, oUpdate, lProjectID);
			// The completed flag is read from the stored project row, not from the update XML.
			bool isCompleted = DataMethods.gbGetDBValue(oClientInfo, "IsCompleted", "tdProjects", "ProjectID=" + lProjectID, false, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			if (!isCompleted)
			{
				return true;
			}
			// lSetOppCompleted is the value written into Completed of the opportunities, and 0
			// leaves them alone. Both settings go to the HandleCompleted before-event, whose
			// handlers may change them or clear ProjectCompleted, and the values are read back
			// afterwards.
			int lSetOppCompleted = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOppsOnProject", null, 0, 0);
			bool bSetOfferCompleted = GeneralProperties.gbGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOffersOnProject", false, 0, 0);
			DynamicObject oParams = new DynamicObject();
			oParams.set_Prop("RecordID", lProjectID);
			oParams.set_Prop("ProjectCompleted", isCompleted);
			oParams.set_Prop("SetOppCompleted", lSetOppCompleted);
			oParams.set_Prop("SetOfferCompleted", bSetOfferCompleted);
			SysEvents.gbRaiseBeforeEventObject(oClientInfo, "CRMSalesProjectsUpdate", "HandleCompleted", "", oParams);
			isCompleted = oParams.get_bProp("ProjectCompleted", false);
			lSetOppCompleted = oParams.get_lProp("SetOppCompleted", 0);
			bool bCompleteOffers = oParams.get_bProp("SetOfferCompleted", false);
			// Nothing is left to complete once the handlers have cleared the completed flag or both options.
			if (!isCompleted || (lSetOppCompleted == 0 && !bCompleteOffers))
			{
				return true;
			}
			if (lSetOppCompleted != 0)
			{
				// Only open opportunities change: first those linked to the project, then those
				// without a project whose order belongs to the project. Example: with a setting of
				// 2, an open opportunity gets Completed=2 and one already completed keeps its
				// value.
				string where = "ProjectID=" + lProjectID + " AND Completed=0";
				dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", "Completed=" + lSetOppCompleted, where);
				where = "Completed=0 AND ISNULL(ProjectID,0)=0 AND " + " EXISTS(SELECT * FROM tdSalesOrders WHERE tdSalesOrders.ProjectID=" + lProjectID + " AND tdSalesOpportunities.OrderID=tdSalesOrders.OrderID)";
				dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", "Completed=" + lSetOppCompleted, where);
			}
			if (bCompleteOffers)
			{
				// lSetOppCompleted is reused here for the per-order opportunity setting, which replaces the
				// project-level value.
				lSetOppCompleted = GeneralProperties.glGetGeneralProperty(oClientInfo, "SalesOpportunitiesCompleteOppOnOrder", null, 0, 0);
				// Only offer order types whose StateOutput and PlanningOperation are 0 are
				// selected; column 0 of each row is the OrderID.
				FastRecordset frsOffers = DataMethods.gfrsGetFastRecordset(oClientInfo, "so.OrderID", "tdSalesOrders so  INNER JOIN tdSalesOrderTypes sot ON so.OrderType=sot.OrderType", "so.ProjectID=" + lProjectID + " AND sot.IsOffer=-1 AND " + "sot.StateOutput=0 AND sot.PlanningOperation=0", "", "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
				while (!frsOffers.EOF)
				{
					dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrders", "OrderCompleted=-1", "OrderID=" + frsOffers[0].lValue);
					// Opportunities already completed by the project step no longer have
					// Completed=0, so this per-order value only reaches those still open.
					if (lSetOppCompleted != 0)
					{
						string whereOrder = "OrderID=" + frsOffers[0].lValue + " AND Completed=0";
						dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdSalesOpportunities", "Completed=" + lSetOppCompleted, whereOrder);
					}
					frsOffers.MoveNext();
				}
			}
			return true;
		}
	}
}
