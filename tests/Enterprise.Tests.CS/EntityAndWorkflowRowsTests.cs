using static TestSession;
using dorrador.BusinessTasks.Sales.Orders;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The rows that the jobs of a sales order read, on the document chain's customer and products: the
// opportunity entity (105's offer delete) and the workflow event parameters (160's rules on event
// 100, the saved order).
[Collection("SalesData")]
public class EntityAndWorkflowRowsTests
{
    // With SalesOpportunitiesDeleteOppsOnOffers, deleting an offer deletes its opportunities
    // (105 EventSalesOrderDelete, through the SalesOpportunities entity); an order is no offer.
    [Fact]
    public void OfferDeleteTakesItsOpportunitiesAndAnOrdersStay()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOpportunities", "OpportunityID BETWEEN 3607101 AND 3607103");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesOpportunitiesDeleteOppsOnOffers", -1);
        int lOffer = SalesDocumentChainTests.glSaveOrder(oClientInfo, 1, 2800001, 1);
        int lOrder = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800001, 1);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOpportunities (OpportunityID, OpportunityDesc, OrderID) VALUES " +
            "(3607101, 'Chance 36 A', " + lOffer + "), (3607102, 'Chance 36 B', " + lOffer + "), (3607103, 'Chance 36 C', " + lOrder + ")");
        try
        {
            Assert.True(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lOffer), oClientInfo.oErrors.sErrText());
            Assert.False(DataMethods.gbDBExists(oClientInfo, "OpportunityID", "tdSalesOpportunities", "OpportunityID IN (3607101, 3607102)"));

            Assert.True(SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lOrder), oClientInfo.oErrors.sErrText());
            Assert.True(DataMethods.gbDBExists(oClientInfo, "OpportunityID", "tdSalesOpportunities", "OpportunityID=3607103"));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdSalesOpportunities", "OpportunityID BETWEEN 3607101 AND 3607103");
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "SalesOpportunitiesDeleteOppsOnOffers", 0);
        }
    }

    // A rule "OrderSum > 100" on the saved order's event compares the amount as a number: an order
    // of 90 (one product of 100 less the customer's 10 %) does not fire it ("90,0000" would, as
    // text), one of 180 does.
    [Fact]
    public void OrderSumRuleComparesTheAmountAsANumber()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        string sTask = "TaskDesc='Auftrag 36 über 100'";
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWorkflowRules WHERE RuleID=3608001; DELETE FROM tdWorkflowRuleConditions WHERE RuleID=3608001; DELETE FROM tsTasks WHERE " + sTask);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRules (RuleID, EventID, DivisionNr, ActionType, ActionParams) VALUES " +
            "(3608001, 100, 0, 1, '<Params><TaskDesc>Auftrag 36 über 100</TaskDesc><UserName>ADM</UserName></Params>')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRuleConditions (ConditionID, RuleID, ParamName, Operator, ParamValue) VALUES (3608001, 3608001, 'OrderSum', 3, '100')");
        int lSmall = 0, lLarge = 0;
        try
        {
            lSmall = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800002, 1);
            Assert.Equal(90m, DataMethods.gcGetDBValue(oClientInfo, "OrderSum", "tdSalesOrders", "OrderID=" + lSmall));
            Assert.Equal(0, DataMethods.glGetDBCount(oClientInfo, "tsTasks", sTask));

            lLarge = SalesDocumentChainTests.glSaveOrder(oClientInfo, 2, 2800002, 2);
            Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tsTasks", sTask));
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWorkflowRules WHERE RuleID=3608001; DELETE FROM tdWorkflowRuleConditions WHERE RuleID=3608001; DELETE FROM tsTasks WHERE " + sTask);
            foreach (int lID in new[] { lSmall, lLarge }) if (lID != 0) SalesOrderMethodsT.gbDeleteSalesOrder(oClientInfo, lID);
        }
    }
}
