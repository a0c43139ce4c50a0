/*
 * Recalculates a representative's commission factor from the turnover on that representative's
 * commission rows within a period chosen by the commission group. The group's calculation type
 * selects a date window from the client's booking date and current period. The weighted internal
 * turnover inside that window is summed, and the factor of the highest group threshold not above
 * that sum is written to the representative. gbRecalcCommissionFactorGroup repeats this for every
 * representative of one group.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

using static dorrador.Sys.Data.Extensions;
using static dorrador.Sys.Tools.StringFunctions;
using static dorrador.Sys.Tools.DataTypeFunctions;
using static dorrador.Sys.Data.PublicEnums;
namespace dorrador.BusinessTasks.Sales.OrderComm
{
	public class CommissionFactors
	{
		/// <summary>
		/// Returns true even when nothing is recalculated: a representative without a commission
		/// group, or in a group with calculation type 0, keeps the existing factor.
		/// </summary>
		public static bool gbRecalcCommissionFactor(ClientInfo oClientInfo, int lRepresentative, string sCommissionGroup = "")
		{
			int lCalctype = 0;
			DateTime dtStart = DateTime.MinValue;
			DateTime dtEnd = DateTime.MinValue;
			int lLastPeriod = 0;
             int lThisPeriod = 0;
             string sPeriod;
			DateTime dtToday = default(DateTime);

			if (sCommissionGroup.bIsNullOrEmpty())
				sCommissionGroup = DataMethods.gsGetDBValue(oClientInfo, "CommissionGroup", "tdRepresentatives", "RepresentativeID=" + lRepresentative.ToString(), "", wfEnumDataSources.wfDataSourceData);
			if (sCommissionGroup.bIsNullOrEmpty())
				return true;
			lCalctype = DataMethods.glGetDBValue(oClientInfo, "CommissionFactorCalcType", "tdCommissionGroups", "CommissionGroupName=" + DataTools.gsStr2Sql(sCommissionGroup), 0, wfEnumDataSources.wfDataSourceData);
			if (lCalctype == 0)
				return true;
			dtToday = oClientInfo.oClientProperties.dtBookingDate;
			sPeriod = DataTypeFunctions.gsCStr(oClientInfo.oClientProperties.lCurrentPeriod);
            // The first four characters of the current period are taken as the fiscal year number,
            // and appending "001" later forms that year's first period; period Y005 gives Y and
            // then Y001.
            lThisPeriod = DataTypeFunctions.glCInt(StringFunctions.Left(sPeriod, 4));

            switch (lCalctype)
            {
                case 1:
                    //aktuelles Geschäftsjahr kumulativ
                    dtStart = DataTypeFunctions.dtNull;
                    dtEnd = dtToday;
                    break;
                case 2:
                    //Geschäftsjahr letztem Jahr á la Vorjahr
                    //dtstart ist der 1. Tag des letzen Jahres im aktuelllen Geschäftsjahr
                    dtStart = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(lThisPeriod.ToString() + "001"), true);
                    dtEnd = dtToday;
                    break;
                case 3:
                    //Geschäftsjahr letztem Jahr
                    lLastPeriod = DataTypeFunctions.glCInt((lThisPeriod - 1).ToString() + "001");
                    dtStart = Period.gdtPeriod2Date(oClientInfo, lLastPeriod, true);
                    lThisPeriod = DataTypeFunctions.glCInt(lThisPeriod.ToString() + "001");
                    //Das Datum des vorlangen Ende
                    dtEnd = Period.gdtPeriod2Date(oClientInfo, lThisPeriod, true).AddDays(-1);
                    break;
                case 4:
                    //Quartal
                    dtStart = Period.gdtPeriod2Date(oClientInfo, DataTypeFunctions.glCInt(lThisPeriod.ToString() + "001"), true);
                    // The loop steps from the fiscal year start in three-month blocks while the
                    // next block still starts before the booking date, so it lands on the current
                    // quarter's start: with the fiscal year starting in month 1, a booking in
                    // month 5 gives month 4.
                    for (; dtStart.AddMonths(3) < dtToday; dtStart = dtStart.AddMonths(3)) ;
                    dtEnd = dtToday;
                    break;
                case 5:
                    //Letztem Quartal
                    lLastPeriod = DataTypeFunctions.glCInt((lThisPeriod - 1).ToString() + "001");

                    // Starting from the previous fiscal year lets the same loop reach the current
                    // quarter's start. The day before it becomes the end, and the start moves back
                    // three months, so a booking in month 5 covers months 1 to 3.
                    dtStart = Period.gdtPeriod2Date(oClientInfo, lLastPeriod, true);
                    for (; dtStart.AddMonths(3) < dtToday; dtStart = dtStart.AddMonths(3)) ;
                    dtEnd = dtStart.AddDays(-1);
                    dtStart = dtStart.AddMonths(-3);
                    break;
                case 6:
                    //aktueller Monat
                    dtStart = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtToday), DataTypeFunctions.Month(dtToday), 1);
                    dtEnd = dtToday;
                    break;
                case 7:
                    //letzter Monat
                    dtStart = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtToday.AddMonths(-1)), DataTypeFunctions.Month(dtToday.AddMonths(-1)), 1);
                    // Type 7 ends on the day before the first of the current month.
                    dtEnd = DataTypeFunctions.DateSerial(DataTypeFunctions.Year(dtToday), DataTypeFunctions.Month(dtToday), 1).AddDays(-1);
                    break;
            }

            //Summiere Netto-Umsätze mit Buchungstyp
            decimal cTurnover;
            // Each position's internal turnover is multiplied by its order type's CommissionType,
            // so that value sets how much, and with what sign, an order type counts.
            string sSql = "SELECT SUM(op.InternalTurnover * ot.CommissionType) AS SumTurnover " +
                        " FROM tdSalesOrderPosCommissions opc " +
                        " INNER JOIN tdSalesOrderPos op ON opc.OrderPosID=op.OrderPosID " +
                        " INNER JOIN tdSalesOrders o ON opc.OrderID=o.OrderID " +
                        " INNER JOIN tdSalesOrderTypes ot ON o.OrderType=ot.OrderType " +
                        " WHERE opc.Representative=" + lRepresentative.ToString();
            // Each bound filters only when gbDate accepts it. Calculation types not handled above
            // leave both bounds at their initial values.
            if (DataTypeFunctions.gbDate(dtStart))
                sSql = sSql + " AND o.BookingDate>=" + DataTools.gsDate2Sql(dtStart);
            if (DataTypeFunctions.gbDate(dtEnd))
                sSql = sSql + " AND o.BookingDate<=" + DataTools.gsDate2Sql(dtEnd);

            Recordset rsTurn = DataMethods.grsGetDBRecordsetDirect(oClientInfo, sSql);
            // When no row comes back, the turnover is 0.
            if (rsTurn.EOF)
                cTurnover = 0;
            else
                cTurnover = rsTurn.get_Item(0).cValue;
            rsTurn.Close();

            decimal cNew;
            // The ORDER BY is appended to the condition so that the first matching row is the
            // highest threshold at or below the turnover. With thresholds 0, 10000 and 50000 and a
            // turnover of 30000, the 10000 row is picked. When no threshold lies at or below the
            // turnover, the factor becomes 0.
            cNew = DataMethods.gcGetDBValue(oClientInfo, "CommissionFactor", "tdCommissionFactors", "CommissionGroup=" + DataTools.gsStr2Sql(sCommissionGroup) +
                                                                     " AND Turnover<=" + Str(cTurnover) + " ORDER BY Turnover DESC", 0, wfEnumDataSources.wfDataSourceData);
            DataMethods2.glDBUpdate(oClientInfo, "tdRepresentatives", "CommissionFactor=" + Str(cNew), "RepresentativeID=" + lRepresentative.ToString());

            return true;

        }
        /// <summary>
        /// Passing the group name along skips the group lookup for each representative. The results
        /// of the single recalculations are ignored, and true is returned.
        /// </summary>
        public static bool gbRecalcCommissionFactorGroup(ClientInfo oClientInfo, string sCommissionGroup)
        {
            Recordset oRsRep = null;
            oRsRep = DataMethods.grsGetDBRecordset(oClientInfo, "RepresentativeID", "tdRepresentatives", "CommissionGroup=" + DataTools.gsStr2Sql(sCommissionGroup), "", "", wfEnumDataSources.wfDataSourceData);
            while (!(oRsRep.EOF))
            {
                gbRecalcCommissionFactor(oClientInfo, oRsRep.get_Item(0).lValue, sCommissionGroup);
                oRsRep.MoveNext();
            }
            oRsRep.Close();
            return true;
        }
    }


}
