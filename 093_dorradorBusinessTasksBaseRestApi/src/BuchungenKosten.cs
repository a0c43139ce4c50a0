/*
 * Serves cost-accounting bookings from tdBookingJournalCostAcc as an IDataAccess source, with
 * German summaries describing the entity and its currency fields. oGetRecordset builds a WHERE
 * clause from the connection config and fetches one page through gsCreatePagedSQL. It then walks
 * every row to fill the alternative-currency amounts and currency code, and rewinds the recordset
 * before returning it. Rows booked in the alternative currency copy their booking-currency
 * amounts. Other rows convert their internal amounts with an inverted exchange multiplier, rounded
 * to two places. Any exception is logged and gives null.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using System.Web.Http.OData.Query;

namespace dorrador.BusinessTasks.Base.RestApi
{
    public class BuchungenKosten : IDataAccess
    {

        public BuchungenKosten()
        {
            // oCreateEDMByDataAccess may overwrite sTypeName with the type part it parses from the
            // controller class name.
            sTypeName = "BuchungenKosten";
        }

        public override string gsGetSummary()
        {
            return "Kostenbuchungen mit definierten Filtern in interner Währung, Buchungswährung und alternativer Währung<br/>" + StringFunctions.vbCrLf() +
                "Die Alternativwährung kann in der API-Verbindungsverwaltung festgelegt werden. Falls Buchungswährung abweichend ist, wird aus der internen Währung mit dem akt. Währungskurs umgerechnet." +
                "<br>Die Beträge in der Buchungswährung können von Buchung zu Buchung unterschiedlich sein und sollten daher nicht für Summenbildung etc. genutzt werden.";
        }

        /// <summary>
        /// Fields not listed here, such as the FK_ keys, Buchungsdatum and Buchungsperiode, get an
        /// empty summary.
        /// </summary>
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "SaldoVortrag":
                    return "Vortrag in interner Währung";
                case "SaldoVortragAlternativwaehrung":
                    return "Vortrag in der alternativen Währung";
                case "SaldoVortragBuchungswaehrung":
                    return "Vortrag in der Buchungswährung";
                case"SaldoSoll":
                    return "Soll-Wert in interner Währung";
                case "SaldoSollAlternativwaehrung":
                    return "Soll-Wert in der alternativen Währung";
                case "SaldoSollBuchungswaehrung":
                    return "Soll-Wert in der Buchungswährung";                
                case"SaldoHaben":
                    return "Haben-Wert in interner Währung";
                case "SaldoHabenAlternativwaehrung":
                    return "Haben-Wert in der alternativen Währung";
                case "SaldoHabenBuchungswaehrung":
                    return "Haben-Wert in der Buchungswährung";
                case "Alternativwaehrung":
                    return "gewählte Alternativwährung";
                case "Buchungswaehrung":
                    return "Währung in welcher die Buchung erfasst wurde(ACHTUNG bei Summenbildung)";
                default:
                    return "";
            }
        }
        public override DataAccessMethods.wfEnumConnectionDataTypes goGetConfigDataType()
        {
            return DataAccessMethods.wfEnumConnectionDataTypes.Accounting;
        }

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig,QueryParams oQueryParams)
        {
            try
            {
                string sClause = "";
                // "1=2" matches no row, so a header-only request still returns the column layout
                // but no data.
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);

                // The three alternative-currency amounts and Alternativwaehrung are selected as
                // the constants 0.0 and '' so those columns exist in the recordset; the loop below
                // overwrites them row by row.
                string sColumns =  " JournalPosID as FK_JournalPosID, DivisionNr as FK_BetriebsstaetteID, ImpersonalAccountID as FK_SachkontoID, CostCenter as FK_KostenstelleID,  " + StringFunctions.vbCrLf() +
                                   " CostObjective as FK_KostentraegerID, ProjectID as FK_ProjektID,CurrUnit as Buchungswaehrung,  " + StringFunctions.vbCrLf() +
                                   "  DebitAmountInternal as SaldoSoll, CreditAmountInternal as SaldoHaben, BalanceCarryInternal as SaldoVortrag,   " + StringFunctions.vbCrLf() +
                                   "  DebitAmount as SaldoSollBuchungswaehrung, CreditAmount as SaldoHabenBuchungswaehrung, BalanceCarry as SaldoVortragBuchungswaehrung,   " + StringFunctions.vbCrLf() +
                                   "  0.0 as SaldoSollAlternativwaehrung, 0.0 as SaldoHabenAlternativwaehrung, 0.0 as SaldoVortragAlternativwaehrung,   " + StringFunctions.vbCrLf() +
                                   " BookingDate as Buchungsdatum, BookingPeriod as Buchungsperiode,'' as Alternativwaehrung,SessionPosID as FK_SitzungPosID "+StringFunctions.vbCrLf();

                // The NOLOCK table hint makes SQL Server read without taking shared locks.
                string sTables = " tdBookingJournalCostAcc  WITH (NOLOCK) "+StringFunctions.vbCrLf();

                string sOrderBy = " PosID ";

                string sCurr = dorrador.Sys.Main.Currencies.gsCurrUnitInternal(oClientInfo, oClientInfo.oClientProperties.lCurrentPeriod);

                // Value3 of the connection config holds the alternative currency. A missing config
                // or an empty value falls back to the internal currency of the current period.
                string sAltCurr = "";
                if (oConnectionConfig != null)
                    sAltCurr = oConnectionConfig.get_sProp("Value3", "");
                if (sAltCurr.bIsNullOrEmpty())
                    sAltCurr = sCurr;

                Recordset rsData =DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sColumns, sTables, sClause, "", sOrderBy, oQueryParams));
                double dConvert = 0;
                // The multiplier for sAltCurr at the client's booking date is inverted only when
                // positive. For example, 1.25 becomes 0.8, so an internal SaldoSoll of 100 gives
                // 80.00. A result of 0 stays 0, which makes every converted amount 0.
                dConvert = dorrador.Sys.Main.Currencies.gdCurrConvertMultiplier(oClientInfo, oClientInfo.oClientProperties.dtBookingDate, sAltCurr, 0.0, "", 0.0);
                if (dConvert > 0)
                    dConvert = 1.0 / dConvert;
                while (!rsData.EOF)
                {
                    // The comparison is an exact, case-sensitive string match. Only matching rows
                    // take the booking-currency values unchanged, because those are already in the
                    // alternative currency.
                    if (rsData["Buchungswaehrung"].sValue == sAltCurr)
                    {
                        rsData["SaldoVortragAlternativwaehrung"].Value = rsData["SaldoVortragBuchungswaehrung"].cValue;
                        rsData["SaldoSollAlternativwaehrung"].Value = rsData["SaldoSollBuchungswaehrung"].cValue;
                        rsData["SaldoHabenAlternativwaehrung"].Value = rsData["SaldoHabenBuchungswaehrung"].cValue;
                        rsData["Alternativwaehrung"].Value =sAltCurr;
                    }
                    else
                    {
                        // Non-matching rows convert the internal-currency amounts, not the
                        // booking-currency ones, so this works whatever currency the row was
                        // booked in.
                        rsData["SaldoVortragAlternativwaehrung"].Value =Math.Round(dConvert * rsData["SaldoVortrag"].dValue , 2 );
                        rsData["SaldoSollAlternativwaehrung"].Value =  Math.Round(dConvert * rsData["SaldoSoll"].dValue, 2);
                        rsData["SaldoHabenAlternativwaehrung"].Value = Math.Round(dConvert * rsData["SaldoHaben"].dValue, 2);
                        rsData["Alternativwaehrung"].Value = sAltCurr;
                    }
                    rsData.MoveNext();
                }
                // The loop leaves the cursor at EOF, so the recordset is rewound before callers
                // read it.
                rsData.MoveFirst();
                return rsData;
            }
            catch (Exception e)
            {
                // Errors are logged under "API" and turned into a null result instead of
                // propagating.
                oClientInfo.LogSysEvent("API", "BuchungenKosten oGetRecordset", e);
                return null;
            }
        }
        /// <summary>
        /// A null or inactive config gives "1=2", so no rows are returned. An active config filters
        /// by DivisionNr only when DivisionID is above 0. It always adds a BookingPeriod range from
        /// the Value1 year filter, with year 0 so the current date decides it. For example,
        /// DivisionID 3 and "CurrentYear" in year Y give (DivisionNr=3) combined with
        /// BookingPeriod&gt;=Y001.
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sWhere = "";
            if (oConnectionConfig == null)
                sWhere = "1=2";
            else if (oConnectionConfig.get_bProp("Active", false))
            {
                
                if (oConnectionConfig.get_lProp("DivisionID", 0) > 0)
                    sWhere = DataTools.gsClauseAnd(sWhere, "(DivisionNr=" + oConnectionConfig.get_lProp("DivisionID", 0) + ")");
                sWhere = DataTools.gsClauseAnd(sWhere, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1", ""), "BookingPeriod", 0));
            }
            else
                sWhere = "1=2";
            return sWhere;
        }
    }
}
