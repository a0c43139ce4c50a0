/*
 * Sets up a collection type and a payment condition that uses it, then saves a purchase order for
 * supplier 9455 carrying that condition. It then reads the payment text back by the saved order's
 * ID. The table rows and the Sales_PaymentText property are set before the payment is attached and
 * the order saved, and the property is cleared again right after the text is read.
 */
using static TestSession;
using dorrador.BusinessTasks.Purchase.Orders;
using dorrador.FrontendApp.AspPurchaseTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 067 PurchaseOrderInfo: the payment text of a saved purchase order of supplier 9455 with the
// payment condition 2800001 (collection type UE28 printing cash discounts: 2 % in 10 days, 30 days
// net), read back after the save.
public class PurchaseOrderInfoTests
{
    [Fact]
    public void SavedPurchaseOrderPrintsTheTextOfItsPaymentCondition()
    {
        var oClientInfo = goSession();
        // Deleting the condition and then its collection type first means the inserts below start
        // with no rows under these IDs, even after an earlier run stopped halfway.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdPaymentConditions WHERE ConditionID=2800001");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='UE28'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCollectionTypes (CollectionTypeID, CollectionTypeDesc, PrintCashDiscount) VALUES ('UE28', 'per Überweisung', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPaymentConditions (ConditionID, ConditionDesc, CollectionType, PaymentTarget, CashDiscountPercent1, CashDiscountDuration1) " +
            "VALUES (2800001, '2 % 10 Tage, 30 Tage netto', 'UE28', 30, 2, 10)");
        // This intro is what the payment text must begin with. It is cleared again right after
        // gsGetPaymentTextID, before any assertion can fail and leave it set.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Sales_PaymentText", "Zahlbar:");
        PurchaseOrder oOrder = PurchaseOrderMethods2.goCreatePurchaseOrder(oClientInfo, 1, "", 9455, false);
        Assert.NotNull(oOrder);
        var oPos = new PurchaseOrderPos();
        Assert.True(oPos.gbNew(oClientInfo, dorrador.BusinessTasks.Purchase.Orders.PublicEnums.wfEnumPurchasePosTypes.wfPurchasePosTypeArticle));
        Assert.True(PurchaseOrderPosMethods.gbSetProduct(oClientInfo, oOrder, oPos, 9471, true));
        oPos.oMember.set_Prop("Quantity", 4m);
        oOrder.Positions.bAdd(oPos);
        var oPayment = new PurchaseOrderPayment();
        // A condition that does not exist is not taken.
        Assert.False(oPayment.gbSetPaymentCondition(oClientInfo, 2899999));
        // The payment is attached only after the condition is found, and it must be on the order
        // before the save.
        Assert.True(oPayment.gbSetPaymentCondition(oClientInfo, 2800001));
        oOrder.Payments.bAdd(oPayment);
        // The true saves the order complete. A result of 0 or less fails the test, with the
        // order's Message property as the reason.
        int lOrderID = PurchaseOrderMethodsT.glSavePurchaseOrder(oClientInfo, oOrder, true);
        Assert.True(lOrderID > 0, oOrder.oMember.get_sProp("Message", ""));

        // The text is built from the saved order's ID, so it reflects what the save stored rather
        // than the order object in memory.
        string sText = PurchaseOrderInfo.gsGetPaymentTextID(oClientInfo, lOrderID);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Sales_PaymentText", "");
        // The intro with the collection type, 47,60 less 2 % within 10 days, 47,60 within 30 days.
        Assert.Contains("Zahlbar: per Überweisung", sText);
        Assert.Contains("2 % Skonto", sText);
        // 46,65 is 47,60 × 0,98 = 46,648, rounded to two places.
        Assert.Contains("46,65", sText);
        Assert.Contains("47,60", sText);
    }
}
