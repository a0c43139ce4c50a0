/*
 * Lists every accounting period from tdPeriods, ordered by period number, with its year,
 * description, start date and month taken straight from SQL. Quarter, short month name and
 * month-with-year come back from the query as placeholders and are filled in afterwards by walking
 * the recordset row by row. A header-only request gets the same columns with no rows.
 */
using System;
using System.Net.Http;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class DimPeriode:IDataAccess
    {
        public DimPeriode()
        {
            sTypeName = "DimPeriode";
            bPagingEnabled = false;
        }

        #region public
        public override string gsGetSummary()
        {
            return "enthält zu allen angelegten Geschäftsjahren alle Perioden einzeln aufgeführt / Bei Auswertungen nach Zeiten mit Perioden immer diese Tabelle verknüpfen und diese Werte einsetzen";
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
                string sTop = "";
                // TOP 0 keeps the column layout but returns no rows, which is all a header request
                // uses.
                if (oQueryParams.bHeaderOnly)
                    sTop = "Top 0";
                Recordset oRstd = DataMethods.grsGetDBRecordsetDirect(oClientInfo, "SELECT " + sTop + " Period as Periode,DATEPART(Year,StartDate) as Jahr,PeriodDesc as Periodenname, CAST(StartDate as Date) as Startdatum,  0 as Quartal,'' as Monatsname,'' as MonatMitJahr,DATEPART(MONTH,StartDate) as Monat FROM tdPeriods WITH (NOLOCK)  ORDER BY Period");
                if (!oQueryParams.bHeaderOnly) // im Header hole ich die Felddefinition. Damit nicht laden
                {
                    // Nachbearbeitung der Daten
                    while (!oRstd.EOF)
                    {
                        // Monatsname is written first because MonatMitJahr on the next line reads
                        // it back from the same row.
                        oRstd["Monatsname"].Value = gsGetMonthDesc(oClientInfo, true, oRstd["Startdatum"].dtValue);
                        oRstd["MonatMitJahr"].Value = oRstd["Monatsname"].sValue + " " + oRstd["Jahr"].lValue;
                        // The digits after the four-digit year give the period's number within the
                        // year. Dividing by three and rounding up yields the quarter, e.g. 2023011
                        // gives 11/3 = 3.67, rounded to 4.
                        oRstd["Quartal"].Value = DataTypeFunctions.glCInt(Math.Ceiling((double)DataTypeFunctions.glCInt(oRstd["Periode"].sValue.Substring(4)) / 3));
                        oRstd.MoveNext();
                    }
                }
                // The loop leaves the cursor at EOF, so it is rewound before the recordset is
                // returned.
                oRstd.MoveFirst();
                return oRstd;
            }
            catch (Exception ex)
            {
                oClientInfo.LogSysEvent("API","DimPeriode oGetRecordset", ex);
                return null;
            }
        }
        /// <summary>
        /// Same lookup as in DimDatum: the month of dtDate minus one indexes a semicolon list of
        /// German names, short or full depending on bShort. A date that fails gbDate yields "".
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
