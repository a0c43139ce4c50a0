 
/*
 * Saves the representatives assigned to one customer per product group in
 * tdCustomerRepresentatives from ten posted XML rows. Each row holds the current and the
 * originally shown product group and representative ID. A changed row deletes the old pairing and
 * adds the new one, all in one transaction whose commit result is returned.
 */
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class CustomerRepres
	{
		DataMethods moDataInt = default;

		DataMethods2 moData2Int = default;

		public static bool gbUpdateCustomerRepresentatives(dorrador.Sys.Data.ClientInfo oClientInfo, int lCustomerID, string sXmlValues)
		{
			bool UpdateCustomerRepresentativesRet = default;
			string sqlStr = "", sName = "", sNameOrig = "";
			int r = default, lRepresentativeID = default, lRepresentativeIDOrig = default;
			Sys.Xml.XmlDocument xmlDoc = default;
			Sys.Xml.XmlNode xmlNodeAct = default;

			// Customer ID 0 returns false before any parsing or transaction.
			if (lCustomerID == 0)
				return UpdateCustomerRepresentativesRet;
			xmlDoc = new Sys.Xml.XmlDocument();
			if (!xmlDoc.loadXML(sXmlValues))
			{
				oClientInfo.LogSysEvent("UpdateCustomerRepresentatives: error parsing Values: " + xmlDoc.parseError.reason);
				return UpdateCustomerRepresentativesRet;
			}

			//** Daten speichern
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			xmlNodeAct = xmlDoc.documentElement;
			for (r = 0; r <= 9; r++)
			{
				sName = "";
				sNameOrig = "";
				lRepresentativeID = 0;
				lRepresentativeIDOrig = 0;
				try
				{
					sName = xmlNodeAct.selectSingleNode("cboProductGroup_R" + r).text;
				}
				catch
				{
				}
				try
				{
					sNameOrig = xmlNodeAct.selectSingleNode("txtProductGroupOrig_R" + r).text;
				}
				catch
				{
				}
				try
				{
					lRepresentativeID = dorrador.Sys.Tools.DataTypeFunctions.glCInt(xmlNodeAct.selectSingleNode("txtRepresentativeID_R" + r).text);
				}
				catch
				{
				}
				try
				{
					lRepresentativeIDOrig = dorrador.Sys.Tools.DataTypeFunctions.glCInt(xmlNodeAct.selectSingleNode("txtRepresentativeIDOrig_R" + r).text);
				}
				catch
				{
				}
				// Unchanged rows are skipped, and the comparison uses the raw names, before an
				// empty name becomes "*". The old pairing is deleted only when both its name and
				// its ID were set.
				if (sName != sNameOrig | lRepresentativeID != lRepresentativeIDOrig)
				{
					//** alte Datenzeile löschen
					if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sNameOrig) && lRepresentativeIDOrig != 0)
						DataMethods2.glDBDelete(oClientInfo, "tdCustomerRepresentatives", "CustomerID=" + lCustomerID + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sNameOrig) + " AND RepresentativeID=" + lRepresentativeIDOrig);
					//** neue Datenzeile erfassen
					if (lRepresentativeID != 0)
					{
						// Example: original (P, 5) and current (empty, 5) delete the P pairing and
						// add one for "*" with representative 5.
						if (dorrador.Sys.Data.Extensions.bIsNullOrEmpty(sName))
							sName = "*";
						// The existence check keeps a pairing from being inserted twice. A
						// representative ID of 0 adds nothing, so clearing the ID only removes the
						// old pairing.
						if (!DataMethods.gbDBExists(oClientInfo, "CustomerID", "tdCustomerRepresentatives", "CustomerID=" + lCustomerID + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sName) + " AND RepresentativeID=" + lRepresentativeID, PublicEnums.wfEnumDataSources.wfDataSourceData))
						{
							sqlStr = "INSERT INTO tdCustomerRepresentatives(CustomerID,ProductGroup,RepresentativeID) " + "VALUES(" + lCustomerID + "," + dorrador.Sys.Data.Extensions.gs2Sql(sName) + "," + lRepresentativeID + ")";
							DataMethods2.glDBExecute(oClientInfo, sqlStr);
						}
					}
				}
			}
			return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
		}
	}

}
