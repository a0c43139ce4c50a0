/*
 * Builds a date dimension with one row per calendar day. Each row carries period, year, quarter,
 * month name, month-with-year, month number, week and day. A TOP 0 query over tdPeriods only
 * supplies the column layout, and the rows are then generated in memory. First comes a year of
 * days before the earliest period start, walked backwards, and then every day from that start to
 * the end of the month of the latest start. The month-name lookup is a static helper; any failure
 * is logged and null is returned.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.RestApi
{
    using PublicEnums = dorrador.Sys.Data.PublicEnums;
    public class DimDatum:IDataAccess
    {
        public DimDatum()
        {
            sTypeName = "DimDatum";
            bPagingEnabled = false;
        }

        #region public
        public override string gsGetSummary()
        {
            return "enthält zu allen angelegten Geschäftsjahren alle Tage einzeln aufgeführt / Bei Auswertungen nach Zeiten immer diese Tabelle verknüpfen und diese Werte einsetzen";
        }
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Allways;
        }
        #endregion

        #region private
        protected override dorrador.Sys.Data.Recordset oGetRecordset(dorrador.Sys.Data.ClientInfo oClientInfo, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            try
            {
                // The TOP 0 query returns no rows. Its typed placeholder expressions (a date cast,
                // integer zeros and empty strings) only fix the column names and types that AddNew
                // fills below, so a header-only caller gets this empty recordset back.
                Recordset oRstd = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT TOP 0 CAST(StartDate as Date) AS Datum, 0 AS Periode, 0 AS Jahr, 0 as Quartal, '' AS Monatsname,'' AS MonatMitJahr, 0 AS Monat, 0 as Woche,0 as Tag FROM tdPeriods WITH (NOLOCK) ");
                if (!oQueryParams.bHeaderOnly) // im Header hole ich die Felddefinition. Damit nicht laden
                {
                    // Daten einfügen
                    DateTime OldestDate = DataMethods.gdtGetDBValue(oClientInfo, "MIN(StartDate)", "tdPeriods", "", new DateTime(),PublicEnums.wfEnumDataSources.wfDataSourceData);                                                                                                                                                                                 
                    // iLowestPeriod is the starting point for the backward loop, which counts down
                    // from it one month at a time.
                    int iLowestPeriod = DataMethods.glGetDBValue(oClientInfo, "MIN(Period)", "tdPeriods", "", 0, PublicEnums.wfEnumDataSources.wfDataSourceData);
                    // Worked example: if the latest StartDate is 2024-12-01, adding a month and
                    // subtracting a day gives 2024-12-31, the last day the forward loop emits.
                    DateTime NewestDate = DataMethods.gdtGetDBValue(oClientInfo, "MAX(StartDate)", "tdPeriods", "", new DateTime(), PublicEnums.wfEnumDataSources.wfDataSourceData).AddMonths(1).AddDays(-1);//Ende des aktuellen Monats der letzten Periode
                    int iMonth = 0;
                    int iPeriod = iLowestPeriod;
                    string sMonthName="";
                    // rückwärts
                    for (DateTime dt = OldestDate.AddDays(-1); dt > OldestDate.AddYears(-1); dt = dt.AddDays(-1))
                    {
                        oRstd.AddNew();
                        oRstd["Datum"].Value = dt;
                        // iMonth starts at 0, so the first day always enters this branch and steps
                        // iPeriod down once. After that, period, month and name are only
                        // recomputed when the month changes, not for every day.
                        if (iMonth != dt.Month)
                        {
                            // nächsten Monat
                            if (DataTypeFunctions.glCInt(iPeriod.ToString().Substring(4,3)) == 1)
                                iPeriod = DataTypeFunctions.glCInt((DataTypeFunctions.glCInt(iPeriod.ToString().Substring(0,4))-1).ToString() + "012");
                            else
                                iPeriod--;
                            iMonth = dt.Month;
                            sMonthName = gsGetMonthDesc(oClientInfo,true, dt);
                        }
                        oRstd["Periode"].Value = iPeriod;
                        oRstd["Jahr"].Value = dt.Year;
                        // The quarter is the period suffix divided by three and rounded up, e.g.
                        // suffix 005 gives 5/3 = 1.67, rounded to 2.
                        oRstd["Quartal"].Value = DataTypeFunctions.glCInt(Math.Ceiling((double)DataTypeFunctions.glCInt(Convert.ToString(iPeriod).Substring(4)) / 3));//1=1/2=1/3=1/4=2/5=2/6=2/7=3/8=3/9=3/10=4/11=4/12=4
                        oRstd["Monatsname"].Value = sMonthName;
                        oRstd["MonatMitJahr"].Value = sMonthName + " " + dt.Year;
                        oRstd["Monat"].Value = iMonth;
                        oRstd["Woche"].Value = DataTypeFunctions.glDateToWeek(dt);
                        oRstd["Tag"].Value = dt.Day;
                    }

                    // Resetting month and period makes the forward loop's first day look up its
                    // period afresh instead of carrying over the backward values.
                    iMonth = 0;
                    iPeriod = 0;
                    sMonthName="";
                    // vorwärts
                    for (DateTime dt = OldestDate; dt <= NewestDate; dt = dt.AddDays(1))
                    {
                        oRstd.AddNew();
                        oRstd["Datum"].Value = dt;
                        if (iMonth != dt.Month)
                        {
                            // Unlike the backward walk, which counts down, the forward walk asks
                            // Period.glDate2Period for the period of each new month.
                            iPeriod = Period.glDate2Period(oClientInfo, dt);
                            iMonth = dt.Month;
                            sMonthName = gsGetMonthDesc(oClientInfo,true, dt);
                        }
                        oRstd["Periode"].Value = iPeriod;
                        oRstd["Jahr"].Value = dt.Year;
                        oRstd["Quartal"].Value = DataTypeFunctions.glCInt(Math.Ceiling((double)DataTypeFunctions.glCInt(Convert.ToString(iPeriod).Substring(4)) / 3));
                        oRstd["Monatsname"].Value = sMonthName;
                        oRstd["MonatMitJahr"].Value = sMonthName + " " + dt.Year;
                        oRstd["Monat"].Value = iMonth;
                        oRstd["Woche"].Value = DataTypeFunctions.glDateToWeek(dt);
                        oRstd["Tag"].Value = dt.Day;
                    }
                }
                // After the inserts the cursor is moved back to the first row so callers read from
                // the start.
                oRstd.MoveFirst();
                return oRstd;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API","DimDatum oGetRecordset", ex);
                // Any exception is logged under the "API" category and null is returned, so
                // callers must handle a null recordset.
                return null;
            }
        }
        /// <summary>
        /// Returns the German month name for dtDate, short when bShort is true. It splits the
        /// semicolon list and takes the entry at month minus one, e.g. March with bShort gives
        /// "Mär". If gbDate rejects the date, iMonth stays 0 and "" is returned.
        /// </summary>
        public static string gsGetMonthDesc(ClientInfo oClientinfo, bool bShort, DateTime dtDate)
        {
            string sMonths = "";
            int iMonth = 0;
            if (bShort)
                sMonths = "Jan;Feb;Mär;Apr;Mai;Jun;Jul;Aug;Sep;Okt;Nov;Dez";
            else
                sMonths = "Januar;Februar;März;April;Mai;Juni;Juli;August;September;Oktober;November;Dezember";
            if (DataTypeFunctions.gbDate(dtDate))
                iMonth = DataTypeFunctions.Month(dtDate);
            if (iMonth != 0)
                return StringFunctions.Split(sMonths, ";")[iMonth - 1];
            return "";
        }
        #endregion
    }
}
