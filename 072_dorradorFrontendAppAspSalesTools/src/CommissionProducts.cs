/*
 * Saves per-product commission rates for one commission group and customer group from ten posted
 * XML rows, _R0 to _R9, inside one transaction whose commit result is returned. Each row carries
 * the current product ID and the one originally shown, so a changed or cleared product removes the
 * old row before the new one is written.
 */
using dorrador.Sys.Tools;
 
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class CommissionProducts
	{
		public static bool gbUpdateCommissionProducts(dorrador.Sys.Data.ClientInfo oClientInfo, string sCommissionGroup, string sCustomerGroup, string sXmlValues)
		{
			bool bSuccess = false;
			Sys.Xml.XmlDocument xmlDoc = default;
			Sys.Xml.XmlNode xmlNodeAct = default;
			int r = default, lProductID = default, lProductIDOrig = default;
			decimal currRate = default;
			currRate = 0;
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sCommissionGroup))
				return bSuccess;
			// An empty customer group is stored as "*", and the delete, update and insert below
			// all use that key.
			if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sCustomerGroup))
				sCustomerGroup = "*";
			xmlDoc = new Sys.Xml.XmlDocument();
			if (!xmlDoc.loadXML(sXmlValues))
			{
				oClientInfo.LogSysEvent("UpdateCommissionProducts: error parsing Values: " + xmlDoc.parseError.reason);
				return bSuccess;
			}
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			xmlNodeAct = xmlDoc.documentElement;
			for (r = 0; r <= 9; r++)
			{
				lProductID = 0;
				lProductIDOrig = 0;
				try
				{
					// The ID stays 0 if reading the node throws, and 0 means the row has no
					// product.
					lProductID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(xmlNodeAct.selectSingleNode("txtProductID_R" + r).text);
				}
				catch
				{
				}
				try
				{
					lProductIDOrig = dorrador.Sys.Tools.DataTypeFunctions.glCInt(xmlNodeAct.selectSingleNode("txtProductIDOrig_R" + r).text);
				}
				catch
				{
				}
				//** alte Datenzeile löschen
				if (lProductIDOrig != 0 & lProductIDOrig != lProductID)
				{
					// Example: original 12 and current 15 delete the row for 12 before 15 is
					// written. Original 12 and current 0 only delete.
					DataMethods2.glDBDelete(oClientInfo, "tdCommissionProducts", "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) + " AND ProductID=" + lProductIDOrig + " AND CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup));
				}
				//** neue Datenzeile erfassen
				if (lProductID != 0)
				{
					var sValue = "";
					try
					{
						sValue = xmlNodeAct.selectSingleNode("txtCommissionRate_R" + r).text;
					}
					catch
					{
					}
					// An empty rate deletes the product's row. Otherwise the rate is updated, and
					// inserted when no row matched. A non-numeric rate becomes 0.
					currRate = 0;
					if (DataTypeFunctions.IsNumeric(sValue))
						currRate = DataTypeFunctions.gcCCur(sValue);
					if (Sys.Data.Extensions.bIsNullOrEmpty(sValue))
						DataMethods2.glDBDelete(oClientInfo, "tdCommissionProducts", "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) + " AND ProductID=" + lProductID + " AND CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup));
					else if (DataMethods2.glDBUpdate(oClientInfo, "tdCommissionProducts", "CommissionRate=" + DataTypeFunctions.Str(currRate), "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) + " AND ProductID=" + lProductID + " AND CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup)) == 0)
						DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCommissionProducts (CommissionGroup, ProductID, CustomerGroup, CommissionRate) " + "VALUES (" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup) + ", " + lProductID + ", " + dorrador.Sys.Data.Extensions.gs2Sql(sCustomerGroup) + ", " + DataTypeFunctions.Str(currRate) + ")");
				}
			}
			return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
		}
	}
}
