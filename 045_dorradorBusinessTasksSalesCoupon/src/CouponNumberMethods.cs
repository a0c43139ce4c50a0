/*
 * Keeps a coupon number's ledger rows in tdCouponNumberDetails and its stored totals on
 * tdCouponNumbers in step, and works out the balance still available. glAddCouponNumberDetailRow
 * finds one ledger row by number, source type and source reference, then inserts, overwrites or
 * deletes it and calls gbRecalcCouponNumber. gbRecalcCouponNumber sums the internal-currency
 * columns, converts them to the coupon's currency and writes them to the number.
 * gcGetCurrentCouponNumberValue only reads: it takes the ledger balance, subtracts amounts tied up
 * in shopping-cart orders and in other open main positions, and converts the result to the coupon
 * currency.
 */
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Coupons
{
    using Extensions = Sys.Data.Extensions;
    using PublicEnums = Sys.Data.PublicEnums;


    public class CouponNumberMethods
    {
        /// <summary>
        /// Returns the PosID that was written, or 0 when the row was deleted or never existed. A
        /// second call with the same number, source type and reference overwrites the amounts
        /// rather than adding to them. For example, posting 50 and then 30 for the same position
        /// leaves 30.
        /// </summary>
        public static int glAddCouponNumberDetailRow(ClientInfo oClientInfo, int lCouponNumberID, int lSourceType, int lSourceReference, DateTime dtPosDate, decimal cAddedValue, decimal cUsedValue, string sCurrUnit, double dCurrRate)
        {
            string
                sTableDetails = "tdCouponNumberDetails",
                sClause;
            QueryParams oParams = new QueryParams();

            oParams.AddParam("NumberID", lCouponNumberID);
            oParams.AddParam("SourceType", lSourceType);
            oParams.AddParam("SourceReference", lSourceReference);
            sClause = "NumberID=@NumberID AND SourceType=@SourceType AND SourceReference=@SourceReference";
            // With a default of 0, a lookup that finds no row yields 0, and later steps read 0 as
            // "no row yet".
            int lPosID = DataMethods.glGetDBValuePQ(oClientInfo, "PosID", sTableDetails, sClause, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData);

            // When both amounts are zero the row should not exist. If a row exists it is deleted
            // and the totals are recalculated so they drop its amounts; if none exists there is
            // nothing to do.
            if (cAddedValue == 0 && cUsedValue == 0)
            {
                if (lPosID == 0)
                    return 0;
                // Löschen des Datensatzes
                oParams.AddParam("PosID", lPosID);
                sClause = "PosID=@PosID";
                DataMethods2.glDBDeletePQ(oClientInfo, sTableDetails, sClause, oParams);
                gbRecalcCouponNumber(oClientInfo, lCouponNumberID);
                // Rückgabe
                return 0;
            }

            string sSql = "";
            if (lPosID == 0)
            {
                // A new row is inserted with zero amounts, so the single update below fills in the
                // amounts for both new and existing rows.
                lPosID = RecordID.glGetNextRecordID(oClientInfo, sTableDetails);
                sSql = "INSERT INTO " + sTableDetails + "(PosID, NumberID, PosDate, SourceType, SourceReference, CurrUnit, AddedValue, UsedValue,  AddedValueInternal, UsedValueInternal)  VALUES(" + lPosID + "," + lCouponNumberID + "," + dtPosDate.gs2Sql() + "," + lSourceType + "," + lSourceReference + ", " + sCurrUnit.gs2Sql() + ",0,0,0,0)";
                DataMethods2.glDBExecute(oClientInfo, sSql);
            }

            // The Internal columns are what the totals and the balance sum. Converting each row at
            // its posting date with the given rate lets rows entered in different currencies add
            // up.
            decimal
                cAddedValueInternal = Currencies.gcCurrConvert(oClientInfo, cAddedValue, dtPosDate, sCurrUnit, dCurrRate),
                cUsedValueInternal = Currencies.gcCurrConvert(oClientInfo, cUsedValue, dtPosDate, sCurrUnit, dCurrRate);

            oParams.AddParam("PosID", lPosID);
            sClause = "PosID=@PosID";
            sSql = "PosDate=" + dtPosDate.gs2Sql() + ",CurrUnit=" + sCurrUnit.gs2Sql() + ",AddedValue=" + cAddedValue.gs2Sql() + ",UsedValue=" + cUsedValue.gs2Sql() + ",AddedValueInternal=" + cAddedValueInternal.gs2Sql() + ",UsedValueInternal=" + cUsedValueInternal.gs2Sql();
            DataMethods2.glDBUpdatePQ(oClientInfo, sTableDetails, sSql, sClause, oParams);

            // Every change is followed by a recalculation, so the number's stored sums always
            // match its ledger rows.
            gbRecalcCouponNumber(oClientInfo, lCouponNumberID);
            return lPosID;
        }
        /// <summary>
        /// The sums default to 0 when the number has no rows. The current value is formed in
        /// internal currency before conversion, for example added 100 and used 30 give 70, and all
        /// three figures are then converted. Always returns true.
        /// </summary>
        public static bool gbRecalcCouponNumber(ClientInfo oClientInfo, int lCouponNumberID)
        {
            string
                sTableDetails = "tdCouponNumberDetails",
                sClause;
            QueryParams oParams = new QueryParams();

            oParams.AddParam("NumberID", lCouponNumberID);
            sClause = "NumberID=@NumberID";
            decimal
                cAddedValue = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(AddedValueInternal)", sTableDetails, sClause, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData),
                cUsedValue = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(UsedValueInternal)", sTableDetails, sClause, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData),
                cCurrentValue = cAddedValue - cUsedValue;
            string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo);
            int lCouponID = CouponMethods.glGetCouponID(oClientInfo, lCouponNumberID);
            string sCurrUnitCoupon = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdCoupons", "CouponID=" + lCouponID);
            // Conversion runs from the internal unit to the coupon's own unit at the client's
            // booking date, not at each row's date.
            cAddedValue = Currencies.gcCurrConvert(oClientInfo, cAddedValue, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, 0, sCurrUnitCoupon);
            cUsedValue = Currencies.gcCurrConvert(oClientInfo, cUsedValue, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, 0, sCurrUnitCoupon);
            cCurrentValue = Currencies.gcCurrConvert(oClientInfo, cCurrentValue, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, 0, sCurrUnitCoupon);
            string sSql = "SumAddedValue=" + cAddedValue.gs2Sql() + ",SumUsedValue=" + cUsedValue.gs2Sql() + ",SumCurrentValue=" + cCurrentValue.gs2Sql();
            // The clause and parameters from the sums are reused, so the update targets the
            // tdCouponNumbers row with this NumberID.
            DataMethods2.glDBUpdatePQ(oClientInfo, "tdCouponNumbers", sSql, sClause, oParams);
            return true;
        }

        /// <summary>
        /// Passes 0 for both the main position and the reference position.
        /// </summary>
        public static decimal gcGetCurrentCouponNumberValue(ClientInfo oClientInfo, int lCouponNumberID, int lExcludeSalesPos)
        {
            return gcGetCurrentCouponNumberValue(oClientInfo, lCouponNumberID, lExcludeSalesPos, 0, 0);
        }
        public static decimal gcGetCurrentCouponNumberValue(ClientInfo oClientInfo, int lCouponNumberID, int lExcludeSalesPos, int lMainPosID)
        {
            return gcGetCurrentCouponNumberValue(oClientInfo, lCouponNumberID, lExcludeSalesPos, lMainPosID, 0);
        }
        /// <summary>
        /// When lExcludeSalesPos is set, that sales position's own ledger row is left out, so a
        /// position that is saved again is not held against its earlier amount. For example, with
        /// 100 added and 40 used, of which 25 came from position 7, excluding 7 gives 85 before the
        /// further deductions.
        /// </summary>
        public static decimal gcGetCurrentCouponNumberValue(ClientInfo oClientInfo, int lCouponNumberID, int lExcludeSalesPos, int lMainPosID, int lReferencePosID)
        {
            // Summe der Gutscheinnummerpositionen (Zugang/Abgang) bestimmen
            string
                sTableDetails = "tdCouponNumberDetails",
                sClause;
            QueryParams oParams = new QueryParams();

            oParams.AddParam("NumberID", lCouponNumberID);
            sClause = "NumberID=@NumberID";
            if (lExcludeSalesPos > 0)
            {
                // Only rows of source type 0 with that reference are dropped; rows of any other
                // source type stay, even with the same reference.
                sClause = sClause.gsClauseAnd("(SourceType<>0 OR SourceReference<>@ExcludeSalesPosID)");
                oParams.AddParam("ExcludeSalesPosID", lExcludeSalesPos);
            }
            decimal
                cAddedValue = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(AddedValueInternal)", sTableDetails, sClause, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData),
                cUsedValue = DataMethods.gcGetDBValuePQ(oClientInfo, "SUM(UsedValueInternal)", sTableDetails, sClause, oParams, 0, PublicEnums.wfEnumDataSources.wfDataSourceData),
                cCurrentValue = cAddedValue - cUsedValue;

            // Summe der in Warenkörben eingelösten Gutscheinbeträge bestimmen (nicht neu berechnen!)
            // Gutscheine aus sich überschneidenen Anzahlungs-Aufträgen sollen nicht doppelt gezählt werden
            cUsedValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(SOP.PriceS)", "tdSalesOrderPos SOP INNER JOIN tdSalesOrders SO ON SO.OrderID = SOP.OrderID  INNER JOIN tdWPShoppingCarts SC ON SC.OrderID=SO.OrderID ", " SOP.CouponNumberID = " + lCouponNumberID + " AND SOP.OrderPosID <> " + lExcludeSalesPos + " AND SOP.OrderPosID <> " + lReferencePosID + " AND NOT EXISTS (SELECT SOP2.OrderPosID FROM tdSalesOrderPos SOP2  WHERE SOP.OrderPosID=SOP2.ReferencePosID AND SOP.OrderID=SO.OrderID)");
            // The absolute value is subtracted, so a negative PriceS sum still reduces the
            // balance. For example, -20 takes off 20.
            cCurrentValue -= Math.Abs(cUsedValue);

            //  Abgezogene Beträge von anderen offenen Hauptpositionen bestimmen
            //Wenn Beispielsweise ein Gutschein bei zwei Aufträgen im Warenkorb gleichzeitig eingelöst wird
            //wird dieser Betrag abgezogen
            cUsedValue = DataMethods.gcGetDBValue(oClientInfo, "SUM(SOP.PriceS)", "tdSalesOrderPos SOP INNER JOIN tdSalesOrderMainPos SOMP ON SOMP.InitialOrderID = SOP.OrderID and SOMP.MainPositionID = SOP.MainPosID", "SOP.MainPosID <> " + lMainPosID + " AND SOP.CouponNumberID = " + lCouponNumberID + " AND (SOMP.State1 > SOMP.State2 OR SOMP.State2 > SOMP.State3) AND (SOMP.Completed1 = 0 OR SOMP.Completed2 = 0)");
            // Only main positions other than lMainPosID are counted, and only those still open by
            // the state and completion tests, so the caller's own main position is not deducted
            // twice.
            cCurrentValue -= Math.Abs(cUsedValue);

            // Umrechnung in die Gutscheinwährung
            string sCurrUnit = Currencies.gsCurrUnitInternal(oClientInfo);
            int lCouponID = CouponMethods.glGetCouponID(oClientInfo, lCouponNumberID);
            string sCurrUnitCoupon = DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdCoupons", "CouponID=" + lCouponID);
            // The result is in the coupon's currency at the booking date, matching the unit of the
            // stored totals.
            cCurrentValue = Currencies.gcCurrConvert(oClientInfo, cCurrentValue, oClientInfo.oClientProperties.dtBookingDate, sCurrUnit, 0, sCurrUnitCoupon);

            return cCurrentValue;
        }
    }
}
