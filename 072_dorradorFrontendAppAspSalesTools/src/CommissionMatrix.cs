/*
 * Saves three kinds of commission settings for one commission group from an XML string of posted
 * form fields, each method reading ten rows whose element names end in _R0 to _R9. Each method
 * follows the same path: it rejects an empty key, parses the XML or logs the parse error and
 * returns false, opens a transaction, writes each usable row, and returns the commit result. The
 * matrix method updates or inserts single cells, while the scale and factor methods first delete
 * the group's stored rows and rebuild them from the posted rows.
 */
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.FrontendApp.AspSalesTools
{
	public class CommissionMatrix
	{
		/// <summary>
		/// Writes rates to tdCommissions keyed by customer group, product group and commission
		/// group. bFixGroupCustomer decides which group sFixGroup fixes, and each row supplies the
		/// other one.
		/// </summary>
		public static bool gbUpdateCommissionMatrix(dorrador.Sys.Data.ClientInfo oClientInfo, string sCommissionGroup, string sFixGroup, bool bFixGroupCustomer, string sXmlValues)
		{
			bool UpdateCommissionMatrixRet = default;
			Sys.Xml.XmlDocument xmlDoc = default;
			Sys.Xml.XmlNode xmlNodeAct = default;
			int r = default;
			string sPargrp = default, sChildgrp = default, sValue = default;
			decimal currRate = default;
			currRate = 0;
			if (Sys.Data.Extensions.bIsNullOrEmpty(sFixGroup) || Sys.Data.Extensions.bIsNullOrEmpty(sCommissionGroup))
				return false;
			xmlDoc = new Sys.Xml.XmlDocument();
			if (!xmlDoc.loadXML(sXmlValues))
			{
				oClientInfo.LogSysEvent("UpdateCommissionMatrix: error parsing Values: " + xmlDoc.parseError.reason);
				return UpdateCommissionMatrixRet;
			}
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			xmlNodeAct = xmlDoc.documentElement;
			for (r = 0; r <= 9; r++)
			{
				sPargrp = "";
				sChildgrp = "";
				if (bFixGroupCustomer)
				{
					sPargrp = sFixGroup;
					// If reading the node throws, for example when the row has no such element,
					// the catch keeps the empty default, and the row is skipped below.
					try
					{
						sChildgrp = xmlNodeAct.selectSingleNode("txtProductGroupName_R" + r).text;
					}
					catch
					{
					}
				}
				else
				{
					sChildgrp = sFixGroup;
					try
					{
						sPargrp = xmlNodeAct.selectSingleNode("txtCustomerGroupName_R" + r).text;
					}
					catch
					{
					}
				}
				// A row is written only when both groups are set, so a row without a group name
				// leaves tdCommissions untouched.
				if (Sys.Data.Extensions.bIsNotNullOrEmpty(sChildgrp) & Sys.Data.Extensions.bIsNotNullOrEmpty(sPargrp))
				{
					sValue = "";
					try
					{
						sValue = xmlNodeAct.selectSingleNode("txtCommissionRate_R" + r).text;
					}
					catch
					{
					}
					// A non-numeric rate that is not empty is stored as 0 rather than skipped,
					// since only an empty string leads to the delete.
					currRate = 0;
					if (DataTypeFunctions.IsNumeric(sValue))
						currRate = DataTypeFunctions.gcCCur(sValue);
					// An empty rate deletes the cell. Otherwise an update is tried, and when it
					// touches 0 rows the cell is inserted. Example: fixed customer group A and row
					// 3 with product group P and rate 5 update the A/P cell of this commission
					// group to 5, or insert it if none exists.
					if (Sys.Data.Extensions.bIsNullOrEmpty(sValue))
						DataMethods2.glDBDelete(oClientInfo, "tdCommissions", "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sPargrp) + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sChildgrp) + " AND CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup));
					else if (DataMethods2.glDBUpdate(oClientInfo, "tdCommissions", "CommissionRate=" + DataTypeFunctions.Str(currRate), "CustomerGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sPargrp) + " AND ProductGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sChildgrp) + " AND CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup)) == 0)
						DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCommissions (CommissionGroup, ProductGroup, CustomerGroup, CommissionRate) " + "VALUES (" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup) + ", " + dorrador.Sys.Data.Extensions.gs2Sql(sChildgrp) + ", " + dorrador.Sys.Data.Extensions.gs2Sql(sPargrp) + ", " + DataTypeFunctions.Str(currRate) + ")");
				}
			}
			// The results of the single deletes, updates and inserts are not checked, so the
			// commit result alone decides the return value.
			return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
		}

		/// <summary>
		/// Replaces the group's discount scale in tdCommissionGroupRates. All stored steps are
		/// deleted first, so a step missing from the posted rows is gone after the commit.
		/// </summary>
		public static bool gbUpdateCommissionScale(dorrador.Sys.Data.ClientInfo oClientInfo, string sCommissionGroup, string sXmlValues)
		{
			bool UpdateCommissionMatrixRet = default;
			Sys.Xml.XmlDocument xmlDoc = default;
			Sys.Xml.XmlNode xmlNodeAct = default;
			int r = default;
			if (Sys.Data.Extensions.bIsNullOrEmpty(sCommissionGroup))
				return false;
			xmlDoc = new Sys.Xml.XmlDocument();
			if (!xmlDoc.loadXML(sXmlValues))
			{
				oClientInfo.LogSysEvent("UpdateCommissionScale: error parsing Values: " + xmlDoc.parseError.reason);
				return UpdateCommissionMatrixRet;
			}
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			xmlNodeAct = xmlDoc.documentElement;
			DataMethods2.glDBDelete(oClientInfo, "tdCommissionGroupRates", "CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup));
			for (r = 0; r <= 9; r++)
			{
				var sValue = "";
				try
				{
					sValue = xmlNodeAct.selectSingleNode("txtCommissionRate_R" + r).text;
				}
				catch
				{
				}
				string sDiscount = "";
				try
				{
					sDiscount = xmlNodeAct.selectSingleNode("txtDiscount_R" + r).text;
				}
				catch
				{
				}
				decimal decValue = default, decDiscount = default;
				// A step is inserted only when both discount and rate are present. A non-numeric
				// value in either one is stored as 0.
				if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sDiscount) && dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sValue))
				{
					decValue = 0;
					decDiscount = 0;
					if (DataTypeFunctions.IsNumeric(sValue))
						decValue = DataTypeFunctions.gcCCur(sValue);
					if (DataTypeFunctions.IsNumeric(sDiscount))
						decDiscount = DataTypeFunctions.gcCCur(sDiscount);
					// glGetNextRecordID is called once for each inserted row to get its RateID.
					DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCommissionGroupRates(RateID,CommissionGroup,Discount,CommissionRate) " + "VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdCommissionGroupRates") + "," + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup) + "," + DataTypeFunctions.Str(decDiscount) + "," + DataTypeFunctions.Str(decValue) + ")");
				}
			}
			return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
		}

		/// <summary>
		/// Replaces the group's turnover factors in tdCommissionFactors the same way: it deletes
		/// all of them, then inserts each row that has both turnover and factor, with a new
		/// FactorID.
		/// </summary>
		public static bool gbUpdateCommissionFactors(dorrador.Sys.Data.ClientInfo oClientInfo, string sCommissionGroup, string sXmlValues)
		{
			bool UpdateCommissionMatrixRet = default;
			Sys.Xml.XmlDocument xmlDoc = default;
			Sys.Xml.XmlNode xmlNodeAct = default;
			int r = default;
			if (Sys.Data.Extensions.bIsNullOrEmpty(sCommissionGroup))
				return false;
			xmlDoc = new Sys.Xml.XmlDocument();
			if (!xmlDoc.loadXML(sXmlValues))
			{
				oClientInfo.LogSysEvent("UpdateCommissionFactors: error parsing Values: " + xmlDoc.parseError.reason);
				return UpdateCommissionMatrixRet;
			}
			oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			xmlNodeAct = xmlDoc.documentElement;
			DataMethods2.glDBDelete(oClientInfo, "tdCommissionFactors", "CommissionGroup=" + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup));
			for (r = 0; r <= 9; r++)
			{
				var sValue = "";
				try
				{
					sValue = xmlNodeAct.selectSingleNode("txtCommissionFactor_R" + r).text;
				}
				catch
				{
				}
				string sTurnover = "";
				try
				{
					sTurnover = xmlNodeAct.selectSingleNode("txtTurnover_R" + r).text;
				}
				catch
				{
				}
				decimal decValue = default, decTurnover = default;
				if (dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sTurnover) && dorrador.Sys.Data.Extensions.bIsNotNullOrEmpty(sValue))
				{
					decValue = 0;
					decTurnover = 0;
					if (DataTypeFunctions.IsNumeric(sValue))
						decValue = DataTypeFunctions.gcCCur(sValue) / 100;
					if (DataTypeFunctions.IsNumeric(sTurnover))
						decTurnover = DataTypeFunctions.gcCCur(sTurnover);
					DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCommissionFactors(FactorID,CommissionGroup,Turnover,CommissionFactor) " + "VALUES (" + RecordID.glGetNextRecordID(oClientInfo, "tdCommissionFactors") + "," + dorrador.Sys.Data.Extensions.gs2Sql(sCommissionGroup) + "," + DataTypeFunctions.Str(decTurnover) + "," + DataTypeFunctions.Str(decValue) + ")");
				}
			}
			// The factor group is recalculated only after a successful commit. The recalculation's
			// own result is ignored.
			bool bSuccess = oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
			if (bSuccess)
				dorrador.BusinessTasks.Sales.OrderComm.CommissionFactors.gbRecalcCommissionFactorGroup(oClientInfo, sCommissionGroup);
			return bSuccess;
		}

	}
}
