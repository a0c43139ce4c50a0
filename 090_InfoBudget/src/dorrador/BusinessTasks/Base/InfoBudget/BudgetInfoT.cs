/*
 * Stores a sales budget entered per period for one entity record. The values arrive as XML child
 * elements, and the period is read from each element's name after the first character. Amounts are
 * converted from sCurrUnit into the internal currency at the booking date, while quantities are
 * kept as given. Each value updates its row, or is inserted when the update does not touch exactly
 * one row and the value is not zero. The writes share one transaction: a failed insert or an
 * exception rolls back, otherwise the commit result is returned.
 */
using System;
using System.Runtime.InteropServices;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.InfoBudget
{
    [ComVisible(true), Guid("48B4B8A1-BC08-4998-848A-17840BE861C8")]
	public class BudgetInfoT
	{
		#region Public and Friend Methods
		public static bool gbUpdateTurnoverBudget(ClientInfo oClientInfo, string sEntity, string sRecordID, int lYear, int lBudget, string sCurrUnit, string sValues)
		{
			try
			{
				// Missing entity or record, or record "0", returns false before the transaction.
				if (sEntity.bIsNullOrEmpty() || sRecordID.bIsNullOrEmpty() || sRecordID == "0") return false;

				string vsBudgetTable, vsField, vsEntityClause;
				string vsSQL;
				int lPeriod, lPosPeriod, lDivisionNr;
				DateTime dtBookingDate;
				decimal cVal;
			
				lPeriod = oClientInfo.oClientProperties.lCurrentPeriod;
				dtBookingDate = oClientInfo.oClientProperties.dtBookingDate;
				lDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
				if (lYear == 0) lYear = DataTypeFunctions.glCInt(lPeriod / 1000d);
				if (lBudget == 0) lBudget = 1;
			
				// Only this table is written; the statistics tables are not touched.
				vsBudgetTable = "tdBudgetSales" + sEntity;
			
				// Each clause is Column=value, so the insert can split it at the first "="; unlike
				// the report, product groups carry no CombinationsMark filter here.
				switch (sEntity)
				{
					case "Customers":
						vsEntityClause = "CustomerID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "Products":
						vsEntityClause = "ProductID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "ProductGroups":
						vsEntityClause = "ProductGroup=" + sRecordID.gs2Sql();
						break;
					case "CustomerGroups":
						vsEntityClause = "CustomerGroup=" + sRecordID.gs2Sql();
						break;
					case "Representatives":
						vsEntityClause = "RepresentativeID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "RepresentativeGroups":
						vsEntityClause = "RepresentativeGroup=" + sRecordID.gs2Sql();
						break;
					case "Divisions":
						vsEntityClause = "DivisionNr=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "SalesDistricts":
						vsEntityClause = "SalesDistrictID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget10_BudgetInfo: illegal Entity");
						return false;
				}

				// The field names already include the Budget suffix, because they are used
				// directly in UPDATE and INSERT.
				switch (lBudget)
				{
					case 1:
						vsField = "TurnoverBudget";
						break;
					case 2:
						vsField = "QuantityBudget";
						break;
					case 3:
						vsField = "RevenueBudget";
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget10_BudgetInfo: illegal BudgetType");
						return false;
				}

				XmlDocument oXmlValues = new XmlDocument();
				// Parse errors return false before any transaction begins.
				if (!oXmlValues.loadXML(sValues))
				{
					oClientInfo.LogSysEvent("BudgetInfoT: error parsing Values: " + oXmlValues.parseError.reason);
					return false;
				}

				// From here on, each exit rolls back or commits.
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			
				foreach (XmlNode xNode in oXmlValues.documentElement.childNodes())
				{
					// Mid from position 2 skips the first character of the element name, e.g.
					// X2024005 gives 2024005.
					lPosPeriod = DataTypeFunctions.glCInt(StringFunctions.Mid(xNode.nodeName, 2));
					// Text that is not numeric counts as 0.
					if (DataTypeFunctions.IsNumeric(xNode.text)) cVal = DataTypeFunctions.gcCCur(xNode.text); else cVal = 0M;
					// Converts from sCurrUnit into the internal currency using the booking date;
					// quantities (lBudget 2) are not converted.
					if (cVal != 0 && lBudget != 2) cVal = Currencies.gcCurrConvert(oClientInfo, cVal, dtBookingDate, sCurrUnit, 0, "", 0, true);
				
					// Rows are keyed by the entity, the period and, except for Divisions, the
					// client's division.
					vsSQL = vsEntityClause + " AND SalesPeriod=" + lPosPeriod;
					if (sEntity != "Divisions") vsSQL += " AND DivisionNr=" + lDivisionNr;
				
					// An existing row is overwritten even with 0, so clearing a value keeps its
					// row.
					if (DataMethods2.glDBUpdate(oClientInfo, vsBudgetTable, vsField + " = " + DataTypeFunctions.Str(cVal), vsSQL) != 1)
					{
						if (cVal != 0)
						{
							//insert
							if (sEntity != "Divisions") vsSQL = "INSERT INTO " + vsBudgetTable + "(" + StringFunctions.Left(vsEntityClause, StringFunctions.InStr(1, vsEntityClause, "=", true) - 1) + ",DivisionNr,SalesPeriod," + vsField + ")" + "VALUES (" + StringFunctions.Mid(vsEntityClause, StringFunctions.InStr(1, vsEntityClause, "=", true) + 1) + "," + lDivisionNr + "," + lPosPeriod + "," + DataTypeFunctions.Str(cVal) + ")";
							else vsSQL = "INSERT INTO " + vsBudgetTable + "(DivisionNr,SalesPeriod," + vsField + ")" + "VALUES (" + DataTypeFunctions.glCInt(sRecordID) + "," + lPosPeriod + "," + DataTypeFunctions.Str(cVal) + ")";
						
							// One failed insert undoes every write made so far in this call.
							if (DataMethods2.glDBExecute(oClientInfo, vsSQL) != 1)
							{
								oClientInfo.LogSysEvent("BudgetInfoT: error inserting Value");
								oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
								return false;
							}
						}
					}
				}

				return oClientInfo.oDataConn.gbCommitTrans(oClientInfo);
			}
			catch (Exception e)
			{
				// Rolls back the open transaction, logs, and passes the exception on.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				oClientInfo.LogSysEvent("Error in gbUpdateTurnoverBudget(Purchase): " + e.Message);
				throw e;
			}
		}
		#endregion
	}
}
