/*
 * Applies product discounts from a base update by parsing its new XML values. It skips the update
 * unless a txtXmlMasterPage5 node is present and the master page record ID matches the update's
 * record. It then passes the values to the discount list update.
 */
using dorrador.Sys.Data;

using dorrador.BusinessTasks.Base;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.Products
{
	public class ProductDiscounts: IBaseUpdate
	{
		#region IBaseUpdate-Members

		public   bool   gbBaseUpdate( ClientInfo oClientInfo, BaseUpdateInfo oUpdate )
		{
			string sID;
			bool bRetVal;
			string sXmlMasterPageRecordID5 = "";
			XmlDocument oXmlDoc = new XmlDocument();
			if ( !  oXmlDoc.loadXML( oUpdate.sXmlNewValues ) )
			{
				oClientInfo.LogSysEvent("UpdateProductDiscounts: error parsing Values: " + oXmlDoc.parseError.reason);
				return false;
			}
			if ( oXmlDoc.documentElement == null )
			{
				oClientInfo.LogSysEvent("UpdateProductDiscounts: error parsing Values 1: " + oXmlDoc.parseError.reason);
				return false;
			}
			XmlNode oMasterPage5 = oXmlDoc.documentElement.selectSingleNode("//txtXmlMasterPage5");
			if ( oMasterPage5 == null ) return true;
			try
			{
				// If the node is missing, .text throws, and the empty catch leaves the ID empty.
				sXmlMasterPageRecordID5 = oXmlDoc.documentElement.selectSingleNode("//txtXmlMasterPageRecordID5").text;
			} catch {
			}
			// The comparison is skipped only when both IDs are empty; "12" against "" counts as a
			// mismatch.
			if  ( sXmlMasterPageRecordID5.bIsNotNullOrEmpty() || oUpdate.sRecordID.bIsNotNullOrEmpty() )
			{
				if ( sXmlMasterPageRecordID5 != oUpdate.sRecordID )
				{
					// andere Detailtabelle
					return true;
				}
			}
            sID = oUpdate.sRecordID;
            // The record ID is empty for an insert, so the new record ID is used instead.
            if ( sID.bIsNullOrEmpty() ) sID = oUpdate.sNewRecordID;
            bRetVal = dorrador.FrontendApp.AspSalesTools.DiscountListDiscT.gbUpdateProductDiscounts(oClientInfo, sID.glCInt(), oUpdate.sXmlNewValues);
			if  ( ! bRetVal ) return false;
			oUpdate.bReload = true;
			return true;
		}

		#endregion
	}
}
