/*
 * Reads payment-run settings for the current division from tdPaymentDebtBaseData, where each
 * setting is a text value stored under a name. A single private lookup fetches the raw value, and
 * each public method parses it and falls back to a default when the text is missing or not
 * numeric. The get_ methods only forward to their counterparts, and each call runs a fresh
 * database query with no caching.
 */
using System;
using dorrador.Sys;

using dorrador.Sys.Main;
using dorrador.Sys.Data;

using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Accounting;

namespace dorrador.BusinessTasks.Accounting.PaymentProposal
{
	public class PaymentDebtBaseData
	{

		/// <summary>
		/// Each get_ method forwards to the method of the same name without the prefix.
		/// </summary>
		public static PublicEnums.wfEnumCashDiscountDeductions get_oCashDiscountDeduction(ClientInfo oClientInfo)
		{
			return oCashDiscountDeduction(oClientInfo);
		}

		public static PublicEnums.wfEnumCashDiscountDeductions oCashDiscountDeduction(ClientInfo oClientInfo)
		{
			string sValue; 
			sValue = msGetBaseData(oClientInfo, "CashDiscountDeduction");
			// The value must be numeric and a defined enum member; anything else, including an
			// empty setting, gives OnDueDate.
			if (DataTypeFunctions.IsNumeric(sValue) && Enum.IsDefined(typeof(PublicEnums.wfEnumCashDiscountDeductions), DataTypeFunctions.glCInt(sValue))) return (PublicEnums.wfEnumCashDiscountDeductions)DataTypeFunctions.glCInt(sValue);
			return PublicEnums.wfEnumCashDiscountDeductions.OnDueDate;
		}

		public static int get_lPreliminaryLeadTime(ClientInfo oClientInfo)
		{
			return lPreliminaryLeadTime(oClientInfo);
		}

		public static int lPreliminaryLeadTime(ClientInfo oClientInfo)
		{
			string sValue;
			sValue = msGetBaseData(oClientInfo, "PreliminaryLeadTime");
			if (DataTypeFunctions.IsNumeric(sValue))  return DataTypeFunctions.glCInt(sValue);
			return 0;
		}

		public static bool get_bCollectionTypeCheck(ClientInfo oClientInfo)
		{
			return bCollectionTypeCheck(oClientInfo);
		}

		public static bool bCollectionTypeCheck(ClientInfo oClientInfo)
		{
			string sValue;
			sValue = msGetBaseData(oClientInfo, "CollectionTypeCheck");
			if (DataTypeFunctions.IsNumeric(sValue))  return DataTypeFunctions.gbCBool(sValue);
			return false;
		}

		public static int get_lOutputType(ClientInfo oClientInfo)
		{
			return lOutputType(oClientInfo);
		}

		/// <summary>
		/// Any value below 1, including missing or non-numeric text, becomes 2.
		/// </summary>
		public static int lOutputType(ClientInfo oClientInfo)
		{
			int lValue;
			lValue = DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "OutputType"));
			if (lValue<1) lValue = 2;
			return lValue;
		}
		
		/// <summary>
		/// The lookup is scoped to the caller's division; the name is quoted through gsStr2Sql
		/// before it goes into the filter.
		/// </summary>
		private static string msGetBaseData(ClientInfo oClientInfo, string sBaseDataName)
		{
			return DataMethods.gsGetDBValue(oClientInfo, "BaseDataValue", "tdPaymentDebtBaseData", "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr + " AND BaseDataName=" + DataTools.gsStr2Sql(sBaseDataName), "", dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData); 
				
		}

		public static int lBookingNumberType(ClientInfo oClientInfo)
		{
			return DataTypeFunctions.glCInt(msGetBaseData(oClientInfo, "BookingNumberType"));
		}

		public static string sBookingText(ClientInfo oClientInfo)
		{
			return msGetBaseData(oClientInfo, "BookingText");
		}
		
		public static string sPaymentDebtDesc(ClientInfo oClientInfo)
		{
			return msGetBaseData(oClientInfo, "PaymentDebtDesc");
		}

		/// <summary>
		/// Defaults to 1 when the setting is missing or not numeric.
		/// </summary>
		public static int lPaymentInterval(ClientInfo oClientInfo)
		{
			string sValue;
			sValue = msGetBaseData(oClientInfo, "PaymentInterval");
			if (DataTypeFunctions.IsNumeric(sValue))  return DataTypeFunctions.glCInt(sValue);
			return 1;
		}

	}
}
