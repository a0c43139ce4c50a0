/*
 * Serves the journal lines of impersonal accounts as a REST data source. Each line carries its
 * contra account, tax key, tax amount, and amounts in internal, booking and an alternative
 * currency. oGetRecordset builds the select list, joins and sort order, takes its WHERE text from
 * sGetClause and runs one paged query. It then walks every row to fill the alternative-currency
 * columns, which the SQL returns only as 0.0, and rewinds the recordset before returning it.
 * gsGetSummary and gsGetFieldSummary return German descriptions, and goGetConfigDataType ties the
 * source to the accounting connection settings.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Permissions;
using dorrador.Sys.Main;


namespace dorrador.BusinessTasks.Base.RestApi
{
    public class KontoblattSachkonten : IDataAccess
    {
        public KontoblattSachkonten()
        {
            this.sTypeName = "KontoblattSachkonten";
        }

        public override string gsGetSummary()
        {
            return "Fibu-Buchungen mit Sachkonten in interner Währung, Buchungswährung und alternativer Währung<br/>" + StringFunctions.vbCrLf() +
                    "Die Alternativwährung kann in der API-Verbindungsverwaltung festgelegt werden. Falls Buchungswährung abweichend ist, wird aus der internen Währung mit dem akt. Währungskurs umgerechnet.<br>Die Beträge in der Buchungswährung können von Buchung zu Buchung unterschiedlich sein und sollten daher nicht für Summenbildung etc. genutzt werden.";
        }

        /// <summary>
        /// Maps a result column name to its German description; any other name, such as
        /// Buchungsdatum or Belegnummer, gets an empty string.
        /// </summary>
        public override string gsGetFieldSummary(string sFieldName)
        {
            switch (sFieldName)
            {
                case "Vortrag":
                    return "Vortrag in interner Währung";
                case "VortragAlternativwaehrung":
                    return "Vortrag in der alternativen Währung";
                case "VortragBuchungswaehrung":
                    return "Vortrag in der Buchungswährung";
                case "Soll":
                    return "Soll-Wert in interner Währung";
                case "SollAlternativwaehrung":
                    return "Soll-Wert in der alternativen Währung";
                case "SollBuchungswaehrung":
                    return "Soll-Wert in der Buchungswährung";
                case "Haben":
                    return "Haben-Wert in interner Währung";
                case "HabenAlternativwaehrung":
                    return "Haben-Wert in der alternativen Währung";
                case "HabenBuchungswaehrung":
                    return "Haben-Wert in der Buchungswährung";
                case "Steuerbetrag":
                    return "Steuerbetrag in interner Währung";
                case "SteuerbetragAlternativwaehrung":
                    return "Steuerbetrag in der alternativen Währung";
                case "SteuerbetragBuchungswaehrung":
                    return "Steuerbetrag in der Buchungswährung";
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

        protected override Recordset oGetRecordset(ClientInfo oClientInfo, DynamicObject oConnectionConfig, QueryParams oQueryParams)
        {
            try
            {
                // A header-only request gets the always-false condition 1=2, so the query returns
                // the column layout with no rows and sGetClause is never called.
                string sClause = "";
                if (oQueryParams.bHeaderOnly)
                    sClause = "1=2";
                else
                    sClause = sGetClause(oClientInfo, oConnectionConfig);
                // Contra account number, name and kind come from a CASE on ContraAccountType: 1
                // reads the impersonal account, 2 the customer with its address matchcode, 3 the
                // supplier, and any other type yields NULL. Tax key and tax amounts take the
                // smallest value among split rows of the same session position and account whose
                // booking amount minus tax times (BookingSplitNet+1) equals the debit amount, or
                // the credit amount when debit is NULL. With no match they fall back to the bp
                // row. Example: with BookingSplitNet 0, a split of 119 with tax 19 matches a debit
                // of 100.
                string sSql = "j.PosID as PK_JournalPosID, j.AccountID as FK_SachkontoID, j.BookingDate as Buchungsdatum, j.SessionPosID as PK_SitzungPosID,bp2.SessionID as FK_SitzungID, j.DocumentNumber as Belegnummer," + StringFunctions.vbCrLf() +
                    " j.DocumentNumber2 as Belegnummer2, j.DocumentDate as Dokumentdatum, j.BookingText as Buchungstext," + StringFunctions.vbCrLf() +
                    "  j.ContraAccountID AS FK_GegenkontoID,j.CurrUnit as Buchungswaehrung,   " + StringFunctions.vbCrLf() +
                    " CASE j.ContraAccountType" +
                    "  WHEN 1 THEN i.AccountNumber" +
                    "  WHEN 2 THEN c.CustomerNumber" +
                    "  WHEN 3 THEN s.SupplierNumber" +
                    " END AS GegenkontoNummer," + StringFunctions.vbCrLf() +
                    " CASE j.ContraAccountType" +
                    "  WHEN 1 THEN i.AccountDesc" +
                    "  WHEN 2 THEN a1.Matchcode" +
                    "  WHEN 3 THEN a2.Matchcode" +
                    " END AS GegenkontoBezeichnung ," + StringFunctions.vbCrLf() +
                    " CASE j.ContraAccountType" +
                    "  WHEN 1 THEN 'ImpersonalAccounts'" +
                    "  WHEN 2 THEN 'Customers'" +
                    "  WHEN 3 THEN 'Suppliers'" +
                    " END AS Gegenkontoart , " + StringFunctions.vbCrLf() +
                    " j.BalanceCarryInternal as Vortrag, j.DebitAmountInternal as Soll, j.CreditAmountInternal as Haben, " + StringFunctions.vbCrLf() +
                    " j.BalanceCarry as VortragBuchungswaehrung, j.DebitAmount as SollBuchungswaehrung, j.CreditAmount as HabenBuchungswaehrung, " + StringFunctions.vbCrLf() +
                    " 0.0 as VortragAlternativwaehrung, 0.0 as SollAlternativwaehrung, 0.0 as HabenAlternativwaehrung, " + StringFunctions.vbCrLf() +
                    " ISNULL((SELECT MIN(TaxKey) FROM tdBookingSessionPosSplit bps " +
                    " WHERE j.SessionPosID=bps.SessionPosID AND bps.AccountID=j.AccountID AND (bps.BookingAmountInternal-(bps.TaxAmountInternal*(bp2.BookingSplitNet+1)))=ISNULL(j.DebitAmountInternal,j.CreditAmountInternal) ) , bp.TaxKey) as Steuerschluessel  ," + StringFunctions.vbCrLf() +
                    " ISNULL((SELECT MIN(TaxAmountInternal) FROM tdBookingSessionPosSplit bps " +
                    " WHERE j.SessionPosID=bps.SessionPosID AND bps.AccountID=j.AccountID  " +
                    " AND (bps.BookingAmountInternal-(bps.TaxAmountInternal*(bp2.BookingSplitNet+1)))=ISNULL(j.DebitAmountInternal,j.CreditAmountInternal) ) , bp.TaxAmountInternal) as Steuerbetrag , " + StringFunctions.vbCrLf() +
                    " ISNULL((SELECT MIN(TaxAmount) FROM tdBookingSessionPosSplit bps " +
                    " WHERE j.SessionPosID=bps.SessionPosID AND bps.AccountID=j.AccountID  " +
                    " AND (bps.BookingAmount-(bps.TaxAmount*(bp2.BookingSplitNet+1)))=ISNULL(j.DebitAmount,j.CreditAmount) ) , bp.TaxAmount) as SteuerbetragBuchungswaehrung,  " + StringFunctions.vbCrLf() +
                    " 0.0 as SteuerbetragAlternativwaehrung,'' as Alternativwaehrung  " + StringFunctions.vbCrLf();
                // Each contra-account join also tests ContraAccountType, so at most one of i, c
                // and s supplies values for a line. bp joins only when the session position's
                // TaxKey is not -1, so the fallback tax values exist only then. bp2 joins the same
                // position without that condition and supplies SessionID and BookingSplitNet.
                string sFrom = " tdBookingJournalPos j  WITH (NOLOCK) " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdImpersonalAccounts i  WITH (NOLOCK) on j.ContraAccountType=1 AND j.ContraAccountID=i.AccountID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdCustomers c  WITH (NOLOCK) on j.ContraAccountType=2 AND j.ContraAccountID=c.CustomerID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdSuppliers s  WITH (NOLOCK) on j.ContraAccountType=3 AND j.ContraAccountID=s.SupplierID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdAddresses a1  WITH (NOLOCK) ON c.AddressID=a1.AddressID LEFT JOIN tdAddresses a2 ON s.AddressID=a2.AddressID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdImpersonalAccounts accdesc  WITH (NOLOCK) ON j.AccountID=accdesc.AccountID " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdBookingSessionPos bp  WITH (NOLOCK) ON j.SessionPosID=bp.PosID AND bp.TaxKey<>-1 " + StringFunctions.vbCrLf() +
                    " LEFT JOIN tdBookingSessionPos bp2  WITH (NOLOCK) ON j.SessionPosID=bp2.PosID " + StringFunctions.vbCrLf();
                // PosID as the last key orders lines that share a booking date and session
                // position.
                string sOrderBy = " j.BookingDate, j.SessionPosID, j.PosID";
                // Internal currency of the client's current period; it is used only as the
                // fallback alternative currency.
                string sMCCurr = Currencies.gsCurrUnitInternal(oClientInfo,oClientInfo.oClientProperties.lCurrentPeriod);
                string sAltCurr = "";
                // Value3 of the connection settings holds the alternative currency code; with no
                // settings or an empty value, the internal currency takes its place.
                if (oConnectionConfig != null)
                    sAltCurr = oConnectionConfig.get_sProp("Value3", "");
                if (sAltCurr.bIsNullOrEmpty())
                    sAltCurr = sMCCurr;
                // The paged query is built from the select list, FROM text, WHERE text and sort
                // order, with oQueryParams passed on to gsCreatePagedSQL.
                Recordset rs = DataMethods.grsGetDBRecordsetDirect(oClientInfo, gsCreatePagedSQL(sSql, sFrom, sClause, "", sOrderBy, oQueryParams));
                double rate = 0;
                // One multiplier, taken at the client's booking date rather than each line's own
                // date, serves every row. A positive multiplier is inverted: 0.8 becomes 1.25, so
                // an internal Soll of 80 turns into 100.00. A multiplier of 0 or below is left
                // unchanged, and a 0 makes every converted amount 0.
                rate = Currencies.gdCurrConvertMultiplier(oClientInfo, oClientInfo.oClientProperties.dtBookingDate, sAltCurr);
                if (rate>0)
                    rate = 1/rate;
                // Fills the alternative-currency columns row by row, since the SQL returns them as
                // 0.0. Lines already booked in the alternative currency copy their
                // booking-currency amounts unchanged. All other lines convert the internal amounts
                // with the rate.
                while (!rs.EOF)
                {
                    // prüfen, ob Beträge schon in Altwährung sind
                    if (rs["Buchungswaehrung"].sValue == sAltCurr)
                    {
                        rs["VortragAlternativwaehrung"].Value = rs["VortragBuchungswaehrung"].cValue;
                        rs["SollAlternativwaehrung"].Value = rs["SollBuchungswaehrung"].cValue;
                        rs["HabenAlternativwaehrung"].Value = rs["HabenBuchungswaehrung"].cValue;
                        rs["SteuerbetragAlternativwaehrung"].Value = rs["SteuerbetragBuchungswaehrung"].cValue;
                        rs["Alternativwaehrung"].Value = sAltCurr;
                    } else
                    {
                        // Math.Round to two places rounds midpoints to even; for example, rate
                        // 1.25 times 33.33 gives 41.6625, which is stored as 41.66.
                        rs["VortragAlternativwaehrung"].Value = Math.Round( rate * rs["Vortrag"].dValue,2);
                        rs["SollAlternativwaehrung"].Value = Math.Round(rate * rs["Soll"].dValue,2);
                        rs["HabenAlternativwaehrung"].Value = Math.Round(rate * rs["Haben"].dValue,2);
                        rs["SteuerbetragAlternativwaehrung"].Value = Math.Round(rate * rs["Steuerbetrag"].dValue,2);
                        rs["Alternativwaehrung"].Value = sAltCurr;
                    }
                    rs.MoveNext();
                }
                // Rewinds so the caller reads from the first row after the conversion pass has
                // moved to the end.
                rs.MoveFirst();
                return rs;
            }
            catch (Exception ex)
            {
                // Any failure, whether in the query, the rate lookup or the conversion, is logged
                // under the API category, and the caller gets null instead of a recordset.
                oClientInfo.LogSysEvent("API", "KontoblattSachkonten oGetRecordset", ex);
                return null;
            }
        }

        /// <summary>
        /// Builds the WHERE text. No settings or inactive settings give 1=2 and thus no rows.
        /// Active settings restrict the query to AccountType 1 and to the booking periods that
        /// sGetPeriodClause derives from Value1. They also filter by division when DivisionID is
        /// above 0; for example, DivisionID 4 adds (j.DivisionNr=4).
        /// </summary>
        private string sGetClause(ClientInfo oClientInfo, DynamicObject oConnectionConfig)
        {
            string sClause = "";
            if (oConnectionConfig == null)
                sClause = "1=2";
            else
                if (oConnectionConfig.get_bProp("Active"))
                {
                    sClause = DataTools.gsClauseAnd(sClause, "j.AccountType = 1");
                    if (oConnectionConfig.get_lProp("DivisionID") > 0)
                        sClause = DataTools.gsClauseAnd(sClause, "(j.DivisionNr=" + oConnectionConfig.get_lProp("DivisionID").ToString() + ")");
                    sClause = DataTools.gsClauseAnd(sClause, DataAccessMethods.sGetPeriodClause(oClientInfo, oConnectionConfig.get_sProp("Value1"), "j.BookingPeriod"));
                }
                else
                    sClause = "1=2";
            return sClause;
        }

    }
}
