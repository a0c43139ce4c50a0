/*
 * Keeps one sales contact in step with a saved sales order, the same way the purchase order
 * handler does, with ReferenceType 'SalesOrders'. OnAfter runs only when sParams converts to true
 * and CRMOrderContactCreate is set. It updates the lowest contact referencing this order and
 * address, or creates one, fills it from the order and the general properties, and saves. OnBefore
 * and OnInfo do nothing.
 */
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;

namespace dorrador.BusinessTasks.CRM.Sales
{
	public class EventSalesOrderSave : ISysEvents2
	{
		public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			// The cast happens before the checks, so oParam has to be a SalesOrder even when the
			// handler is inactive.
			SalesOrder salesOrder = (SalesOrder)oParam;
			bool bActive = DataTypeFunctions.gbCBool(sParams);
			if (!bActive)
			{
				return;
			}
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "CRMOrderContactCreate", false, 0, 0))
			{
				return;
			}
			int lOrderID = salesOrder.lOrderID;
			string where = "AddressID=" + salesOrder.oMember.get_lProp("AddressID", 0) + " AND ReferenceType='SalesOrders' AND ReferenceID=" + lOrderID;
			// The lookup is keyed by address, reference type and order ID, so a contact created by
			// an earlier save of the order is found again instead of created twice.
			int lContactID = DataMethods.glGetDBValue(oClientInfo, "MIN(ContactID)", "tdSalesContacts", where, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			SalesContact salesContact;
			if (lContactID != 0)
			{
				salesContact = new SalesContact();
				if (!salesContact.gbLoad(oClientInfo, lContactID))
				{
					salesContact.gbNew(oClientInfo);
				}
				// An existing contact only gets the change stamp here; its address and reference
				// stay as loaded.
				salesContact.oMember.set_Prop("ChangeDate", DateTime.Now);
				salesContact.oMember.set_Prop("ChangeUser", oClientInfo.oClientProperties.sCurrentUser);
			}
			else
			{
				salesContact = new SalesContact();
				salesContact.gbNew(oClientInfo);
				salesContact.oMember.set_Prop("AddressID", salesOrder.oMember.get_lProp("AddressID", 0));
				salesContact.oMember.set_Prop("ReferenceID", salesOrder.lOrderID);
				salesContact.oMember.set_Prop("ReferenceType", "SalesOrders");
			}
			salesContact.oMember.set_Prop("ContactPartner", salesOrder.oMember.get_lProp("ContactID", 0));
			salesContact.oMember.set_Prop("ContactDate", salesOrder.oMember.get_dtProp("OrderDate", new DateTime(0L)));
			string sUserName = salesOrder.oMember.get_sProp("UserName", "");
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sUserName))
			{
				sUserName = oClientInfo.oClientProperties.sCurrentUser;
			}
			salesContact.oMember.set_Prop("UserName", sUserName);
			salesContact.oMember.set_Prop("ContactType", GeneralProperties.glGetGeneralProperty(oClientInfo, "CRMOrderContactType", null, 0, 0));
			salesContact.oMember.set_Prop("ContactTopic", GeneralProperties.glGetGeneralProperty(oClientInfo, "CRMOrderContactTopic", null, 0, 0));
			salesContact.oMember.set_Prop("ContactResult", GeneralProperties.glGetGeneralProperty(oClientInfo, "CRMOrderContactResult", null, 0, 0));
			string sContactText = GeneralProperties.gsGetGeneralProperty(oClientInfo, "CRMOrderContactText", null, 0, 0);
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sContactText))
			{
				// The default text puts the order type description before the order number.
				// Example: type "Offer" and number "1001" give "Offer 1001", and $3 takes the
				// reference text.
				sContactText = "$2 $1";
			}
			sContactText = StringFunctions.Replace(sContactText, "$1", salesOrder.oMember.get_sProp("OrderNumber", ""), true);
			sContactText = StringFunctions.Replace(sContactText, "$2", salesOrder.oMember.get_sProp("OrderTypeDesc", ""), true);
			sContactText = StringFunctions.Replace(sContactText, "$3", salesOrder.oMember.get_sProp("ReferenceText", ""), true);
			// The short description is capped at 100 characters; the full text goes to
			// ContactDescText.
			salesContact.oMember.set_Prop("ContactDesc", StringFunctions.Left(sContactText, 100));
			salesContact.oMember.set_Prop("ContactDescText", sContactText);
			salesContact.oMember.set_Prop("ProjectID", salesOrder.oMember.get_lProp("ProjectID", 0));
			// An exception from the save is caught and dropped, so the save event of the order
			// sees no error.
			try
			{
				salesContact.glSave(oClientInfo);
			}
			catch
			{
			}
		}

		public void OnBefore(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
		{
		}

		public void OnInfo(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
		{
		}
	}
}
