/*
 * Before a sales order is saved, posts each position's coupon effect to the coupon number ledger.
 * The sign of the order type's "Fincancials" value sets the direction, and 0 skips the order. A
 * position that sells a coupon (CouponNumberIDSales) posts an added value. A position that redeems
 * a coupon (CouponNumberID) is first checked against the available balance and then posts a used
 * value. Deleted positions post zero, which removes their row.
 */
using System;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Sales.Coupons
{
    using Extensions = Sys.Data.Extensions;


    public class EventSalesOrderSave : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            SalesOrder
                oSalesOrder = (SalesOrder)oParam;
            if (oSalesOrder == null)
                return;

            int lCouponType = DataMethods.glGetDBValue(oClientInfo, "Fincancials", "tdSalesOrderTypes", "OrderType=" + oSalesOrder.oMember.get_lProp("OrderType", 0));
            if (lCouponType == 0)
                return;

            // A positive type value counts as a sales order and a negative one as the opposite
            // direction; 0 has already returned.
            bool bSalesOrder = lCouponType > 0;

            foreach (SalesOrderPos oSalesOrderPos in oSalesOrder.Positions)
            {
                // A new position gets its ID only after this event (144 SalesOrderMethodsT); its
                // coupon rows are keyed by it, so it is drawn here (the save keeps it).
                if (oSalesOrderPos.oMember.get_lProp("OrderPosID", 0) == 0 && (oSalesOrderPos.oMember.get_lProp("CouponNumberIDSales", 0) != 0 || oSalesOrderPos.oMember.get_lProp("CouponNumberID", 0) != 0))
                    oSalesOrderPos.oMember.set_Prop("OrderPosID", RecordID.glGetNextRecordID(oClientInfo, "tdSalesOrderPos"));
                int lCouponNumberIDSales = oSalesOrderPos.oMember.get_lProp("CouponNumberIDSales", 0);
                if (lCouponNumberIDSales != 0)
                {
                    // The default amount is in order currency, for example PriceS 90 plus
                    // DiscountS 10 gives 100.
                    decimal cValue = oSalesOrderPos.oMember.get_cProp("PriceS", 0) + oSalesOrderPos.oMember.get_cProp("DiscountS", 0);
                    string sCurrUnit = oSalesOrder.oMember.get_sProp("CurrUnit");
                    double dCurrRate = oSalesOrder.oMember.get_dProp("CurrRate");

                    int lCouponID = DataMethods.glGetDBValue(oClientInfo, "CouponID", "tdCouponNumbers", "NumberID=" + lCouponNumberIDSales);
                    // A number with no coupon gets no sales posting.
                    if (lCouponID != 0)
                    {
                        FastRecordset rDBData = DataMethods.gfrsGetFastRecordset(oClientInfo, "CouponValueFromSalesPos,CouponValue,CurrUnit", "tdCoupons", "CouponID=" + lCouponID, "", "");
                        if (!rDBData.EOF)
                        {
                            // When the coupon does not take its value from the sales position, its
                            // fixed CouponValue and currency replace the position's amount, and
                            // the rate is passed as 0. For example, a position of 45 posts the
                            // coupon's value of 50.
                            if (!rDBData[0].bValue)
                            {
                                cValue = rDBData[1].cValue;
                                sCurrUnit = rDBData[2].sValue;
                                dCurrRate = 0;
                            }
                        }

                        // A zero amount together with zero used makes glAddCouponNumberDetailRow
                        // delete the position's row.
                        if (oSalesOrderPos.oMember.get_bProp("PosDeleted", false))
                            cValue = 0;

                        // In a sales order the added value is stored negated, so 100 is posted as
                        // -100.
                        if (bSalesOrder)
                            cValue = -cValue;
                        CouponNumberMethods.glAddCouponNumberDetailRow(oClientInfo, lCouponNumberIDSales, 0, oSalesOrderPos.oMember.get_lProp("OrderPosID", 0), oSalesOrder.oMember.get_dtProp("OrderDate"), cValue, 0, sCurrUnit, dCurrRate);
                    }
                }

                int lCouponNumberID = oSalesOrderPos.oMember.get_lProp("CouponNumberID", 0);
                if (lCouponNumberID != 0)
                {
                    decimal cValue = oSalesOrderPos.oMember.get_cProp("PriceS", 0) + oSalesOrderPos.oMember.get_cProp("DiscountS", 0);
                    if (oSalesOrderPos.oMember.get_bProp("PosDeleted", false))
                        cValue = 0;
                    // The sign here is the reverse of the sales case: a redemption of 30 stays 30
                    // in a sales order and becomes -30 otherwise.
                    if (!bSalesOrder)
                        cValue = -cValue;

                    // Prüfen, ob Einlöse-Betrag größer als der verfügbare Betrag ist
                    decimal cAvailableValue;
                    cAvailableValue = 0;
                    string sCurrUnitOut = "";
                    // The position's own ID, main position and reference position are passed along
                    // with the amount in order currency. On failure the event stops at this
                    // position. Rows already posted for earlier positions in this loop remain
                    // written, and later positions are not posted.
                    if (!CouponMethods.gbCheckCouponPrice(oClientInfo, lCouponNumberID, oSalesOrderPos.oMember.get_lProp("OrderPosID", 0), cValue, oSalesOrder.oMember.get_sProp("CurrUnit"), oSalesOrder.oMember.get_dProp("CurrRate"), ref cAvailableValue, ref sCurrUnitOut, oSalesOrderPos.oMember.get_lProp("MainPosID", 0), oSalesOrderPos.oMember.get_lProp("ReferencePosID", 0)))
                    {
                        bError = true;
                        // The placeholders are $1 for the position number, $2 for the available
                        // amount with two decimals, and $3 for the currency that the check
                        // returns.
                        sMsg = Dictionary.gsTranslate(oClientInfo, "Pos $1: Der noch verfügbare Gutscheinbetrag von $2 $3 wurde überschritten.");
                        sMsg = StringFunctions.Replace(sMsg, "$1", oSalesOrderPos.oMember.get_sProp("PosNumber", ""), true);
                        sMsg = StringFunctions.Replace(sMsg, "$2", StringFunctions.Format(cAvailableValue, "#,##0.00"), true);
                        sMsg = StringFunctions.Replace(sMsg, "$3", sCurrUnitOut, true);
                        return;
                    }

                    // The used value is posted in order currency at the order's rate and replaces
                    // any earlier row for this position.
                    CouponNumberMethods.glAddCouponNumberDetailRow(oClientInfo, lCouponNumberID, 0, oSalesOrderPos.oMember.get_lProp("OrderPosID", 0), oSalesOrder.oMember.get_dtProp("OrderDate"), 0, cValue, oSalesOrder.oMember.get_sProp("CurrUnit"), oSalesOrder.oMember.get_dProp("CurrRate"));
                }
            }
        }
        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
        }
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {

        }
    }
}
