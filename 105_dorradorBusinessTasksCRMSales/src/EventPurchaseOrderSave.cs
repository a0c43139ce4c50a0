/*
 * Keeps one sales contact in step with a saved purchase order. OnAfter runs only when sParams
 * converts to true and CRMOrderContactCreate is set. It reuses the lowest contact already
 * referencing the order for the same address, or starts a new one carrying the address and order
 * reference. It then fills partner, date, user, type, topic, result, text and project from the
 * order and the general properties, and saves. OnBefore and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using dorrador.BusinessTasks.Purchase.Orders;

namespace dorrador.BusinessTasks.CRM.Sales
{
	public class EventPurchaseOrderSave : ISysEvents2
	{
		public void OnAfter(dorrador.Sys.Data.ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
		{
			PurchaseOrder purchaseOrder = (PurchaseOrder)oParam;
			bool bActive = DataTypeFunctions.gbCBool(sParams);
			if (!bActive)
			{
				return;
			}
			if (!GeneralProperties.gbGetGeneralProperty(oClientInfo, "CRMOrderContactCreate", false, 0, 0))
			{
				return;
			}
			int lOrderID = purchaseOrder.lOrderID;
			string where = "AddressID=" + purchaseOrder.oMember.get_lProp("AddressID", 0) + " AND ReferenceType='PurchaseOrders' AND ReferenceID=" + lOrderID;
			// MIN picks the lowest ContactID when several contacts reference the order, and 0
			// means none exists.
			int lContactID = DataMethods.glGetDBValue(oClientInfo, "MIN(ContactID)", "tdSalesContacts", where, 0, dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
			SalesContact salesContact;
			if (lContactID != 0)
			{
				salesContact = new SalesContact();
				if (!salesContact.gbLoad(oClientInfo, lContactID))
				{
					// If the found contact does not load, a new contact is started here without
					// the address and reference values that the other branch sets.
					salesContact.gbNew(oClientInfo);
				}
				salesContact.oMember.set_Prop("ChangeDate", DateTime.Now);
				salesContact.oMember.set_Prop("ChangeUser", oClientInfo.oClientProperties.sCurrentUser);
			}
			else
			{
				salesContact = new SalesContact();
				salesContact.gbNew(oClientInfo);
				salesContact.oMember.set_Prop("AddressID", purchaseOrder.oMember.get_lProp("AddressID", 0));
				salesContact.oMember.set_Prop("ReferenceID", purchaseOrder.lOrderID);
				salesContact.oMember.set_Prop("ReferenceType", "PurchaseOrders");
			}
			salesContact.oMember.set_Prop("ContactPartner", purchaseOrder.oMember.get_lProp("ContactID", 0));
			// An order without an OrderDate gives new DateTime(0L), the same value as
			// DateTime.MinValue.
			salesContact.oMember.set_Prop("ContactDate", purchaseOrder.oMember.get_dtProp("OrderDate", new DateTime(0L)));
			string sUserName = purchaseOrder.oMember.get_sProp("UserName", "");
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
				// $1 stands for the order number, $2 for the order type description and $3 for the
				// reference text. Example: with the default "$2 $1", type "Order" and number
				// "4711" give "Order 4711".
				sContactText = "$2 $1";
			}
			sContactText = StringFunctions.Replace(sContactText, "$1", purchaseOrder.oMember.get_sProp("OrderNumber", ""), true);
			sContactText = StringFunctions.Replace(sContactText, "$2", purchaseOrder.oMember.get_sProp("OrderTypeDesc", ""), true);
			sContactText = StringFunctions.Replace(sContactText, "$3", purchaseOrder.oMember.get_sProp("ReferenceText", ""), true);
			// ContactDesc keeps only the first 100 characters, while ContactDescText holds the
			// full text.
			salesContact.oMember.set_Prop("ContactDesc", StringFunctions.Left(sContactText, 100));
			salesContact.oMember.set_Prop("ContactDescText", sContactText);
			salesContact.oMember.set_Prop("ProjectID", purchaseOrder.oMember.get_lProp("ProjectID", 0));
			// Any exception from the save ends the handler without reaching the event caller.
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
