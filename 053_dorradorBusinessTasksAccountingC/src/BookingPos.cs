/*
 * Turns one parsed import record into a cost booking position and saves it under a booking session
 * that is found or created per period and cost type. Import.gbReadFile calls gbInit with a line
 * split on double quotes, and gbInit fills the private fields. A public create method then calls
 * mlCreateSessionPos, which gets the session through mlGetSessionId and mbCheckBookingPeriod,
 * looks up the debit cost center or cost objective and the account, and saves a
 * CostBookingSessionPos. Lookups that fail do not stop the save: they leave an id of 0 and add a
 * memo line. An invalid date, a bad period or a failed session insert returns 0 and saves no
 * position.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using static dorrador.Sys.Data.PublicEnums;
using System.Globalization;
using System.Text;

namespace dorrador.BusinessTasks.Accounting.Cost
{
    #region ENUMS
    /// <summary>
    /// The values are implicit, so CostCenter is 0, CostObjective 1 and Project 2. These numbers
    /// are stored as CostType and are part of the session lookup.
    /// </summary>
    public enum wfCostType
    {
        CostCenter,
        CostObjective,
        Project
    }
    #endregion ENUMS

    public class BookingPos
    {
        private string id;
        private string costCenter;
        private string costObjective;
        private string account;
        private string orderNumber;
        /// <summary>
        /// This stays DateTime.MinValue when neither date format matches, and mlCreateSessionPos
        /// treats that as an invalid date.
        /// </summary>
        private DateTime bookingDate;
        private string bookingText1;
        private string bookingText2;
        /// <summary>
        /// This stays 0 when parsing fails. mlCreateSessionPos also sets it to 0 when the currency
        /// does not match the internal one, so a later create call on the same object books 0 as
        /// well.
        /// </summary>
        private decimal amount;
        private string currUnit;
        private string accountingArea;

        #region CLOSED PUBLIC METHODS
        public BookingPos()
        {
        }

        internal bool gbInit(string[] asData)
        {
            // A record needs at least 22 parts and the literal "KKS40" in part 1. When a line
            // starts with a quoted field, splitting on quotes puts the quoted values at odd
            // indices, which is why only indices 1 to 21 in steps of two are read.
            if (asData.Length < 22 || asData[1] != "KKS40") return false;

            id = asData[1];
            // Only the three numbers that are used for database lookups are trimmed; the other
            // values are kept as read.
            costCenter = asData[3].Trim();
            costObjective = asData[5].Trim();
            account = asData[7].Trim();
            orderNumber = asData[9];
            string[] sDateFormat = { "ddMMyy", "dd.MM.yy" };
            // The result of TryParseExact is ignored, so the record is still accepted when the
            // date does not parse.
            DateTime.TryParseExact(asData[11], sDateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out bookingDate);
            bookingText1 = asData[13];
            bookingText2 = asData[15];
            // NumberStyles.Number with the invariant culture reads "1,234.50" as 1234.50. When
            // parsing fails, amount stays 0 and the record is still accepted.
            decimal.TryParse(asData[17], NumberStyles.Number, CultureInfo.InvariantCulture, out amount);
            currUnit = asData[19];
            accountingArea = asData[21];
            return true;
        }

        /// <summary>
        /// The given id becomes CreditCost, and the debit side comes from the record's cost center.
        /// lSessionID receives the session that was used.
        /// </summary>
        public int glCreateCostCenterSessionPos(ClientInfo oClientInfo, int lCreditCostCenterId, string sSessionDesc, ref int lSessionID)
        {
            return mlCreateSessionPos(oClientInfo, wfCostType.CostCenter, lCreditCostCenterId, sSessionDesc, ref lSessionID);
        }

        /// <summary>
        /// This works like the cost center variant but resolves the record's cost objective as the
        /// debit side.
        /// </summary>
        public int glCreateCostObjectiveSessionPos(ClientInfo oClientInfo, int lCreditCostObjectiveId, string sSessionDesc, ref int lSessionID)
        {
            return mlCreateSessionPos(oClientInfo, wfCostType.CostObjective, lCreditCostObjectiveId, sSessionDesc, ref lSessionID);
        }
        #endregion CLOSED PUBLIC METHODS

        #region CLOSED PRIVATE METHODS
        /// <summary>
        /// Returns the new PosID, or 0 when nothing was saved.
        /// </summary>
        private int mlCreateSessionPos(ClientInfo oClientInfo, wfCostType lCostType,
            int lCreditCost, string sSessionDesc, ref int lSessionID)
        {
            // This returns before lSessionID is assigned, so the caller's value is left unchanged.
            if (lCreditCost == 0) return 0;

            // MinValue is what a failed parse in gbInit leaves behind.
            if (bookingDate == DateTime.MinValue)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Ungültiges Buchungsdatum angegeben."));
                return 0;
            }

            int lBookingPeriod = 0;
            // This also fills lBookingPeriod, which the internal currency lookup below needs.
            lSessionID = mlGetSessionId(oClientInfo, sSessionDesc, bookingDate, ref lBookingPeriod, (int)lCostType);
            // mlGetSessionId has already reported a bad period; a failed session insert returns 0
            // here without a message.
            if (lSessionID == 0) return 0;

            StringBuilder sbMemo = new StringBuilder();
            int lDebitCost = 0;
            switch (lCostType)
            {
                case wfCostType.CostCenter:
                    if (!string.IsNullOrEmpty(costCenter))
                    {
                        // gs2Sql is applied to the number before it is concatenated into the
                        // condition.
                        lDebitCost = DataMethods.glGetDBValue(oClientInfo, "CostCenterID", "tdCostCenter", "CostCenterNumber=" + costCenter.gs2Sql());
                        if (lDebitCost == 0)
                        {
                            // If the plain number is not found, the lookup is tried once more with
                            // the configured prefix in front. This is skipped when there is no
                            // prefix or when the number already starts with it, ignoring case. For
                            // example, prefix "KS" and number "100" are retried as "KS100".
                            string sPrefix = DataMethods.gsGetDBValue(oClientInfo, "NumberPrefix", "tdBaseNumberFormats", "EntityName='CostCenter'");
                            if (!string.IsNullOrEmpty(sPrefix)
                                && !costCenter.StartsWith(sPrefix, StringComparison.CurrentCultureIgnoreCase))
                            {
                                lDebitCost = DataMethods.glGetDBValue(oClientInfo, "CostCenterID", "tdCostCenter", "CostCenterNumber=" + (sPrefix + costCenter).gs2Sql());
                            }
                        }
                    }

                    // An empty or unknown cost center does not stop the booking: DebitCost stays 0
                    // and the memo records it.
                    if (lDebitCost == 0)
                    sbMemo.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kostenstelle '" + costCenter + "' nicht erkannt"));
                    break;
                // Every cost type other than CostCenter, including Project, takes the cost
                // objective path with the same prefix retry.
                default:
                    if (!string.IsNullOrEmpty(costObjective))
                    {
                        lDebitCost = DataMethods.glGetDBValue(oClientInfo, "CostObjectiveID", "tdCostObjectives", "CostObjectiveNumber=" + costObjective.gs2Sql());
                        if (lDebitCost == 0)
                        {
                            string sPrefix = DataMethods.gsGetDBValue(oClientInfo, "NumberPrefix", "tdBaseNumberFormats", "EntityName='CostObjectives'");
                            if (!string.IsNullOrEmpty(sPrefix)
                                && !costObjective.StartsWith(sPrefix, StringComparison.CurrentCultureIgnoreCase))
                            {
                                lDebitCost = DataMethods.glGetDBValue(oClientInfo, "CostObjectiveID", "tdCostObjectives", "CostObjectiveNumber=" + (sPrefix + costObjective).gs2Sql());
                            }
                        }
                    }

                    if (lDebitCost == 0)
                        sbMemo.AppendLine(Dictionary.gsTranslate(oClientInfo, "Kostenträger '" + costObjective + "' nicht erkannt"));
                    break;
            }

            int lAccountId = 0;
            // The account has no prefix retry. An empty or unknown number leaves
            // ImpersonalAccountId at 0 and adds a memo line.
            if (!string.IsNullOrEmpty(account))
                lAccountId = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber=" + account.gs2Sql());
            if (lAccountId == 0)
                sbMemo.AppendLine(Dictionary.gsTranslate(oClientInfo, "Sachkonto Nummer '" + account + "' nicht erkannt"));

            CostBookingSessionPos oPos = new CostBookingSessionPos();  
            oPos.bInit();
            // The internal currency depends on the booking period. A mismatch, compared ignoring
            // case, sets the amount to 0, but the position is still saved with a memo line.
            string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo, lBookingPeriod);
            if (!string.Equals(sCurrUnit, currUnit, StringComparison.CurrentCultureIgnoreCase))
            {
                amount = 0;
                sbMemo.AppendLine(Dictionary.gsTranslate(oClientInfo, "Die Währung '" + currUnit + "' ist nicht zulässig."));
            }

            oPos.oMember.set_Prop("CostType", (int)lCostType);
            oPos.oMember.set_Prop("SessionID", lSessionID);
            oPos.oMember.set_Prop("UserName", oClientInfo.oClientProperties.sCurrentUser);
            oPos.oMember.set_Prop("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
            oPos.oMember.set_Prop("BookingDate", bookingDate);
            oPos.oMember.set_Prop("BookingPeriod", lBookingPeriod);
            oPos.oMember.set_Prop("DocumentNumber", orderNumber);
            // The two texts are joined with one space even when either of them is empty.
            oPos.oMember.set_Prop("BookingText", bookingText1 +" "+ bookingText2);
            oPos.oMember.set_Prop("BookingAmount", amount);
            oPos.oMember.set_Prop("ImpersonalAccountId", lAccountId);
            // The memo holds one line per unresolved item and is empty when everything was
            // resolved.
            oPos.oMember.set_Prop("BookingMemo", sbMemo.ToString());
            oPos.oMember.set_Prop("CreditCost", lCreditCost);
            oPos.oMember.set_Prop("DebitCost", lDebitCost);
            oPos.bSave(oClientInfo, true, false);
            // The PosID is read back after the save and becomes the return value.
            return oPos.oMember.get_lProp("PosID");
        }

	    /// <summary>
	    /// Positions with the same description, period and cost type share one session. For
	    /// example, "Import" in period 7 for cost centers becomes "Import (7 KSt.)".
	    /// </summary>
	    private static int mlGetSessionId(ClientInfo oClientInfo, string sSessionDesc, DateTime dtBookingDate,
            ref int lBookingPeriod, int lCostType)
        {
            // A period of 0 means the date maps to no period, and mbCheckBookingPeriod rejects it.
            lBookingPeriod = Period.glDate2Period(oClientInfo, dtBookingDate);
            if (!mbCheckBookingPeriod(oClientInfo, lBookingPeriod))
                return 0;

            sSessionDesc = sSessionDesc + " (" + lBookingPeriod;
            if (lCostType == (int)wfCostType.CostObjective)
            {
                sSessionDesc = sSessionDesc + " KTr.)";
            }
            else
            {
                sSessionDesc = sSessionDesc + " KSt.)";
            }

            string sWhere = "BookingPeriod=" + lBookingPeriod +
                " AND CostType=" + lCostType +
                " AND SessionDesc=" + sSessionDesc.gs2Sql();

            int lSessionID = DataMethods.glGetDBValue(oClientInfo, "SessionID", "tdCostBookingSessions", sWhere);
            // A session is created only when none matches; if bInsert fails, 0 is returned.
            if (lSessionID == 0)
            {
                CostBookingSession oSession = new CostBookingSession(oClientInfo, sSessionDesc, lCostType);
                oSession.oMember.set_Prop("BookingDate", dtBookingDate);
                oSession.oMember.set_Prop("BookingPeriod", lBookingPeriod);
                if (oSession.bInsert(oClientInfo))
                    lSessionID = oSession.oMember.get_lProp("SessionID");
            }

            return lSessionID;
        }

        /// <summary>
        /// Returns true only for a non-zero period that is neither locked nor closed, and each
        /// failure adds one translated error. The locked check runs first, so a period that is both
        /// locked and closed is reported only as locked.
        /// </summary>
        private static bool mbCheckBookingPeriod(ClientInfo oClientInfo, int lBookingPeriod)
        {
            if (lBookingPeriod != 0)
            {
                if (Period.gbPeriodLocked(oClientInfo, lBookingPeriod))
                {
                    oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode '{0}' ist gesperrt."), Period.gsGetPeriodCaption(oClientInfo, lBookingPeriod)));
                    return false;
                }
                else if (Period.gbPeriodClosed(oClientInfo, lBookingPeriod))
                {
                    oClientInfo.oErrors.bAdd(string.Format(Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode '{0}' ist bereits abgeschlossen."), Period.gsGetPeriodCaption(oClientInfo, lBookingPeriod)));
                    return false;
                }
            }
            else
            {
                // lBookingPeriod is always 0 in this branch, so the message shows 0.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Die Buchungsperiode " + lBookingPeriod + " existiert nicht. Bitte legen Sie zunächst die entsprechenden Buchungsperioden an."));
                return false;
            }

            return true;
        }
        #endregion CLOSED PRIVATE METHODS
    }
}
