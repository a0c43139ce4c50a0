/*
 * Stores a purchase budget entered per period for one entity record. The values come as an XML
 * document, and each child element's name carries the period after its first character. Every
 * value is converted from sCurrUnit into the internal currency at the booking date, except
 * quantities. Each row is written with an update, or inserted when the update touches a row count
 * other than one and the value is not zero. All writes run in one transaction: a failed insert or
 * any exception rolls back, and success returns the commit result.
 */
using System;
using System.Runtime.InteropServices;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys;

namespace dorrador.BusinessTasks.Base.InfoBudget
{
    [ComVisible(true), Guid("F7A4006B-3B15-4EE5-BE0E-7913E44B3A24")]
	public class BudgetInfoPurchaseT
	{
		#region Public and Friend Methods
		public static bool gbUpdateTurnoverBudget(ClientInfo oClientInfo, string sEntity, string sRecordID, int lYear, int lBudget, string sCurrUnit, string sValues)
		{
			try
			{
				// Missing entity or record, or record "0", returns false before any transaction
				// starts.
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
			
				vsBudgetTable = "tdBudgetPurchase" + sEntity;

				// The clause has the form Column=value, and the insert below splits it at the
				// first "=".
				switch (sEntity)
				{
					case "Suppliers":
						vsEntityClause = "SupplierID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "Products":
						vsEntityClause = "ProductID=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					case "ProductGroups":
						vsEntityClause = "ProductGroup=" + sRecordID.gs2Sql();
						break;
					case "SupplierGroups":
						vsEntityClause = "SupplierGroup=" + sRecordID.gs2Sql();
						break;
					case "Divisions":
						vsEntityClause = "DivisionNr=" + DataTypeFunctions.glCInt(sRecordID);
						break;
					default:
						oClientInfo.LogSysEvent("wfBaseInfoBudget_BudgetInfoPurchase: illegal Entity");
						return false;
				}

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
						oClientInfo.LogSysEvent("wfBaseInfoBudget_BudgetInfoPurchase: illegal BudgetType");
						return false;
				}

				// Parse failures are logged with the parser's reason and return false; nothing has
				// been written yet.
				XmlDocument oXmlValues = new XmlDocument();
				if (!oXmlValues.loadXML(sValues))
				{
					oClientInfo.LogSysEvent("BudgetInfoT: error parsing Values: " + oXmlValues.parseError.reason);
					return false;
				}

				// Every return after this point either rolls back or commits.
				oClientInfo.oDataConn.gbBeginTrans(oClientInfo);
			
				foreach (XmlNode xNode in oXmlValues.documentElement.childNodes())
				{
					// Mid from position 2 drops the first character of the node name, e.g.
					// X2024003 gives period 2024003.
					lPosPeriod = DataTypeFunctions.glCInt(StringFunctions.Mid(xNode.nodeName, 2));
					// Non-numeric text is stored as 0.
					if (DataTypeFunctions.IsNumeric(xNode.text)) cVal = DataTypeFunctions.gcCCur(xNode.text); else cVal = 0M;
					// Entered values arrive in sCurrUnit and are converted to the internal
					// currency at the booking date before storing; quantities (lBudget 2) are not
					// converted.
					if (cVal != 0 && lBudget != 2) cVal = Currencies.gcCurrConvert(oClientInfo, cVal, dtBookingDate, sCurrUnit, 0, "", 0, true);
				
					vsSQL = vsEntityClause + " AND PurchasePeriod=" + lPosPeriod;
					if (sEntity != "Divisions") vsSQL += " AND DivisionNr=" + lDivisionNr;
				
					// A zero value with an existing row updates it to 0; a zero value with no row
					// inserts nothing.
					if (DataMethods2.glDBUpdate(oClientInfo, vsBudgetTable, vsField + " = " + DataTypeFunctions.Str(cVal), vsSQL) != 1)
					{
						if (cVal != 0)
						{
							//insert
							if (sEntity != "Divisions") vsSQL = "INSERT INTO " + vsBudgetTable + "(" + StringFunctions.Left(vsEntityClause, StringFunctions.InStr(1, vsEntityClause, "=", true) - 1) + ",DivisionNr,PurchasePeriod," + vsField + ")" + "VALUES (" + StringFunctions.Mid(vsEntityClause, StringFunctions.InStr(1, vsEntityClause, "=", true) + 1) + "," + lDivisionNr + "," + lPosPeriod + "," + DataTypeFunctions.Str(cVal) + ")";
							else vsSQL = "INSERT INTO " + vsBudgetTable + "(DivisionNr,PurchasePeriod," + vsField + ")" + "VALUES (" + DataTypeFunctions.glCInt(sRecordID) + "," + lPosPeriod + "," + DataTypeFunctions.Str(cVal) + ")";
						
							// Stops at the first failed insert, so earlier writes in the loop are
							// rolled back too.
							if (DataMethods2.glDBExecute(oClientInfo, vsSQL) != 1)
							{
								oClientInfo.LogSysEvent("BudgetInfoPurchaseT: error inserting Value");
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
				// Rolls back before logging and passing the exception on.
				oClientInfo.oDataConn.gbRollbackTrans(oClientInfo);
				oClientInfo.LogSysEvent("Error in gbUpdateTurnoverBudget(Purchase): " + e.Message);
				throw e;
			}
		}
		#endregion
	}
}
