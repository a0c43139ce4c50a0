/*
 * Stores one customer's discount and price list for each product group in tdProductGroupCustomers
 * from posted XML rows, inside one transaction whose commit result is returned. Rows without a
 * product group name are skipped.
 */
using dorrador.Sys.Tools;

using dorrador.Sys.Data;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class CustomerProductGrp
	{
		/// <summary>
		/// This overload reads rows 0 through 9.
		/// </summary>
		public static bool gbUpdateCustomerProductGroups(dorrador.Sys.Data.ClientInfo oClientInfo, int lCustomerID, string sXmlValues)
		{
			return gbUpdateCustomerProductGroups(oClientInfo, lCustomerID, sXmlValues, 9);
		}

		/// <summary>
		/// lRecordCount is the last row index and is inclusive, so a value of 4 reads _R0 to _R4.
		/// </summary>
		public static bool gbUpdateCustomerProductGroups(dorrador.Sys.Data.ClientInfo oClientInfo, int lCustomerID, string sXmlValues, int lRecordCount)
		{
			bool UpdateCustomerProductGroupsRet = default;
			string sqlStr = "", sName = "", sDiscount = "";
			int r = default, lPriceListID = default;
			Sys.Xml.XmlDocument xmlDoc = default;
			Sys.Xml.XmlNode xmlNodeAct = default;
			if (lCustomerID == 0)
				return UpdateCustomerProductGroupsRet;
			xmlDoc = new Sys.Xml.XmlDocument();
			if (!xmlDoc.loadXML(sXmlValues))
			{
				oClientInfo.LogSysEvent("UpdateCustomerProductGroups: error parsing Values: " + xmlDoc.parseError.reason);
				return UpdateCustomerProductGroupsRet;
			}

			//** Daten speichern
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			xmlNodeAct = xmlDoc.documentElement;
			for (r = 0; r <= lRecordCount; r++)
			{
				sName = "";
				sDiscount = "";
				lPriceListID = 0;
				try
				{
					sName = xmlNodeAct.selectSingleNode("txtProductGroupName_R" + r).text;
				}
				catch
				{
				}
				try
				{
					sDiscount = xmlNodeAct.selectSingleNode("txtDiscount_R" + r).text;
				}
				catch
				{
				}
				try
				{
					lPriceListID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(xmlNodeAct.selectSingleNode("txtPriceListID_R" + r).text);
				}
				catch
				{
				}
				if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sName))
				{
					// The entry is deleted only when the discount is empty and the price list is
					// 0. Either one alone keeps the entry.
					if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDiscount) & lPriceListID == 0)
					{
						//** bei leerer Rabattangabe die Datenzeile löschen
						DataMethods2.glDBDelete(oClientInfo, "tdProductGroupCustomers", "CustomerID=" + lCustomerID + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sName));
					}
					else
					{
						// An empty discount is written as the SQL literal NULL, otherwise the
						// parsed decimal goes through gs2Sql. Example: no discount with price list
						// 7 stores Discount NULL and PriceListID 7.
						if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sDiscount))
							sDiscount = "NULL";
						else
							sDiscount = dorrador.Sys.Data.Extensions.gs2Sql(DataTypeFunctions.gcCCur(sDiscount));
						// The existence check decides between update and insert. PriceListID is
						// written even when it is 0.
						if (DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdProductGroupCustomers", "CustomerID=" + lCustomerID + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sName), PublicEnums.wfEnumDataSources.wfDataSourceData))
						{
							DataMethods2.glDBUpdate(oClientInfo, "tdProductGroupCustomers", "Discount=" + sDiscount + ", PriceListID=" + lPriceListID, "CustomerID=" + lCustomerID + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sName));
						}
						else
						{
							sqlStr = "INSERT INTO tdProductGroupCustomers(CustomerID,ProductGroup,Discount,PriceListID) VALUES(" + lCustomerID + "," + dorrador.Sys.Data.Extensions.gs2Sql(sName) + "," + sDiscount + "," + lPriceListID + ")";
							DataMethods2.glDBExecute(oClientInfo, sqlStr);
						}
					}
				}
			}
			return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
		}
	}
}
