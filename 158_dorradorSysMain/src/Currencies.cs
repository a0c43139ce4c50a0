using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Currencies (tdCurrencies: CurrUnit, CurrDesc, CurrSign, CurrDecimals, CashRounding, EMU) and
    /// their rates per financial period (tdCurrencyRates: CurrUnit, FinancialPeriod, CurrRate,
    /// CurrRateDirection). A rate tells how many units of the internal currency one unit of the
    /// currency is worth; with CurrRateDirection -1 it is stored the other way round.
    /// The internal currency is the general property "InternalCurrUnit".
    /// </summary>
    public class Currencies
    {
        public static string gsCurrUnitInternal(ClientInfo oClientInfo, int lPeriod = 0)
        {
            return GeneralProperties.gsGetGeneralPropertyCache(oClientInfo, "InternalCurrUnit", "EUR");
        }

        public static bool gbCurrUnitInternal(ClientInfo oClientInfo, int lPeriod, string sCurrUnit)
        {
            return string.IsNullOrEmpty(sCurrUnit) || sCurrUnit == gsCurrUnitInternal(oClientInfo, lPeriod);
        }

        public static bool gbCurrUnitEMU(ClientInfo oClientInfo, int lPeriod, string sCurrUnit)
        {
            return DataMethods.gbGetDBValuePQ(oClientInfo, "EMU", "tdCurrencies", "CurrUnit=@CurrUnit", new QueryParams("CurrUnit", sCurrUnit ?? ""), false);
        }

        /// <summary>
        /// Whether amounts in the currency need a rate, i.e. it is not the internal currency.
        /// </summary>
        public static bool gbRateNeeded(ClientInfo oClientInfo, string sCurrUnit, int lPeriod)
        {
            return !gbCurrUnitInternal(oClientInfo, lPeriod, sCurrUnit);
        }

        /// <summary>
        /// Value of one unit of sCurrUnit in the internal currency in the period (1 for the
        /// internal currency, 0 without a rate); bStored gives the rate as stored.
        /// </summary>
        public static double gdCurrRate(ClientInfo oClientInfo, int lPeriod, string sCurrUnit, bool bStored = false)
        {
            if (gbCurrUnitInternal(oClientInfo, lPeriod, sCurrUnit)) return 1;
            QueryParams oParams = new QueryParams("CurrUnit", sCurrUnit);
            oParams.AddParam("Period", lPeriod);
            Recordset rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, "CurrRate,CurrRateDirection", "tdCurrencyRates",
                "CurrUnit=@CurrUnit AND FinancialPeriod=@Period", oParams);
            if (rs.EOF) return 0;
            double dRate = rs["CurrRate"].dValue;
            if (bStored || rs["CurrRateDirection"].lValue == 0 || dRate == 0) return dRate;
            return 1 / dRate;
        }

        public static double gdCurrRate(ClientInfo oClientInfo, DateTime dtDate, string sCurrUnit, bool bStored = false)
        {
            return gdCurrRate(oClientInfo, Period.glDate2Period(oClientInfo, dtDate), sCurrUnit, bStored);
        }

        /// <summary>
        /// The rate two amounts of one posting show: internal value per currency value; the
        /// period's rate when the currency value is 0.
        /// </summary>
        public static double gdCalcCurrRate(ClientInfo oClientInfo, DateTime dtDate, string sCurrUnit, decimal cValue, decimal cValueInternal)
        {
            if (cValue == 0) return gdCurrRate(oClientInfo, dtDate, sCurrUnit);
            return (double)(cValueInternal / cValue);
        }

        /// <summary>
        /// The factor that turns an amount in sCurrFrom into sCurrTo (default: the internal
        /// currency). A rate passed as non-zero is used instead of the period's rate.
        /// </summary>
        public static double gdCurrConvertMultiplier(ClientInfo oClientInfo, int lPeriod, string sCurrFrom, double dRateFrom = 0, string sCurrTo = "", double dRateTo = 0)
        {
            if (string.IsNullOrEmpty(sCurrTo)) sCurrTo = gsCurrUnitInternal(oClientInfo, lPeriod);
            if (sCurrFrom == sCurrTo) return 1;
            if (dRateFrom == 0) dRateFrom = gdCurrRate(oClientInfo, lPeriod, sCurrFrom);
            if (dRateTo == 0) dRateTo = gdCurrRate(oClientInfo, lPeriod, sCurrTo);
            if (dRateTo == 0) return 0;
            return dRateFrom / dRateTo;
        }

        public static double gdCurrConvertMultiplier(ClientInfo oClientInfo, DateTime dtDate, string sCurrFrom, double dRateFrom = 0, string sCurrTo = "", double dRateTo = 0)
        {
            return gdCurrConvertMultiplier(oClientInfo, Period.glDate2Period(oClientInfo, dtDate), sCurrFrom, dRateFrom, sCurrTo, dRateTo);
        }

        /// <summary>
        /// Converts an amount from sCurrFrom into sCurrTo (default: the internal currency) at the
        /// rates of the date's period, rounded to the decimals of sCurrTo unless bRound is false.
        /// </summary>
        public static decimal gcCurrConvert(ClientInfo oClientInfo, decimal cValue, DateTime dtDate, string sCurrFrom, double dRateFrom = 0, string sCurrTo = "", double dRateTo = 0, bool bRound = true)
        {
            int lPeriod = Period.glDate2Period(oClientInfo, dtDate);
            if (string.IsNullOrEmpty(sCurrTo)) sCurrTo = gsCurrUnitInternal(oClientInfo, lPeriod);
            decimal cResult = cValue * (decimal)gdCurrConvertMultiplier(oClientInfo, lPeriod, sCurrFrom, dRateFrom, sCurrTo, dRateTo);
            return bRound ? gcCurrRound(oClientInfo, cResult, sCurrTo) : cResult;
        }

        private static int mlDecimals(ClientInfo oClientInfo, string sCurrUnit)
        {
            if (string.IsNullOrEmpty(sCurrUnit)) sCurrUnit = gsCurrUnitInternal(oClientInfo);
            return DataMethods.glGetDBValueCachePQ(oClientInfo, "CurrDecimals", "tdCurrencies", "CurrUnit=@CurrUnit", new QueryParams("CurrUnit", sCurrUnit), 2);
        }

        public static decimal gcCurrRound(ClientInfo oClientInfo, decimal cValue, string sCurrUnit = "")
        {
            return Math.Round(cValue, mlDecimals(oClientInfo, sCurrUnit), MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// Rounds to the smallest coin of the currency (CashRounding, e.g. 0.05); to its decimals
        /// where no coin step is set.
        /// </summary>
        public static decimal gcCurrRoundCash(ClientInfo oClientInfo, decimal cValue, string sCurrUnit)
        {
            if (string.IsNullOrEmpty(sCurrUnit)) sCurrUnit = gsCurrUnitInternal(oClientInfo);
            decimal cStep = DataMethods.gcGetDBValueCachePQ(oClientInfo, "CashRounding", "tdCurrencies", "CurrUnit=@CurrUnit", new QueryParams("CurrUnit", sCurrUnit), 0);
            if (cStep <= 0) return gcCurrRound(oClientInfo, cValue, sCurrUnit);
            return Math.Round(cValue / cStep, MidpointRounding.AwayFromZero) * cStep;
        }

        /// <summary>
        /// The amount as text with thousands separators and lDecimals decimals (-1: those of the
        /// currency), without the currency.
        /// </summary>
        public static string gsCurrFormat(ClientInfo oClientInfo, decimal cValue, string sCurrUnit, int lDecimals = -1)
        {
            if (lDecimals < 0) lDecimals = mlDecimals(oClientInfo, sCurrUnit);
            return cValue.ToString("N" + lDecimals);
        }

        public static string gsGetCurrSign(ClientInfo oClientInfo, string sCurrUnit)
        {
            string sSign = DataMethods.gsGetDBValueCachePQ(oClientInfo, "CurrSign", "tdCurrencies", "CurrUnit=@CurrUnit", new QueryParams("CurrUnit", sCurrUnit ?? ""), "");
            return string.IsNullOrEmpty(sSign) ? sCurrUnit : sSign;
        }

        /// <summary>
        /// "1 USD = 0.9200 EUR" for a currency other than the internal one (dRate: that rate
        /// instead of the period's); "" for the internal currency.
        /// </summary>
        public static string gsCurrRateInfo(ClientInfo oClientInfo, int lPeriod, string sCurrUnit, double dRate = 0)
        {
            if (gbCurrUnitInternal(oClientInfo, lPeriod, sCurrUnit)) return "";
            if (dRate == 0) dRate = gdCurrRate(oClientInfo, lPeriod, sCurrUnit);
            return "1 " + sCurrUnit + " = " + dRate.ToString("0.0000") + " " + gsCurrUnitInternal(oClientInfo, lPeriod);
        }
    }
}
