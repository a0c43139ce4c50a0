/*
 * Writes one task-action rule with given conditions for event 9101, raises the event with Amount
 * and Country values, and counts the open tasks it has created. Tasks are not deleted between
 * raises, so each count is cumulative within a test.
 */
using static TestSession;
using System.Data;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Tools;
using dorrador.Sys.Workflow;
using Xunit;

// 160 dorrador.Sys.Workflow: a workflow event runs each rule of the event whose conditions hold.
public class WorkflowTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    // One rule on event 9101 whose conditions are given as (ParamName, Operator, ParamValue, AndCondition).
    static ClientInfo goRule(params (string, int, string, int)[] aConditions)
    {
        // Clears the rule, its conditions, the event's parameters and earlier tasks with this
        // description, so counts start at zero.
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWorkflowRules WHERE RuleID=9101");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWorkflowRuleConditions WHERE RuleID=9101");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsWorkflowEventParams WHERE EventID=9101");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsTasks WHERE TaskDesc='Großauftrag prüfen'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsWorkflowEventParams (EventID, ParamName, ParamType) VALUES (9101, 'Amount', 2), (9101, 'Country', 0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRules (RuleID, EventID, DivisionNr, ActionType, ActionParams) VALUES (9101, 9101, 0, 1, '<Params><TaskDesc>Großauftrag prüfen</TaskDesc><UserName>ADM</UserName></Params>')");
        // Condition IDs follow argument order: 9101, 9102, and so on.
        for (int i = 0; i < aConditions.Length; i++)
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWorkflowRuleConditions (ConditionID, RuleID, ParamName, Operator, ParamValue, AndCondition) VALUES ("
                + (9101 + i) + ", 9101, '" + aConditions[i].Item1 + "', " + aConditions[i].Item2 + ", '" + aConditions[i].Item3 + "', " + aConditions[i].Item4 + ")");
        return oClientInfo;
    }

    /// <summary>
    /// Returns every open task with this description for ADM, not just the one this raise made.
    /// </summary>
    static int glRaise(ClientInfo oClientInfo, decimal cAmount, string sCountry)
    {
        var oDyn = new DynamicObject();
        oDyn.set_Prop("Amount", cAmount);
        oDyn.set_Prop("Country", sCountry);
        Assert.True(WorkflowEvents.gbRaiseWorkflowEvent(oClientInfo, 9101, oDyn));
        return DataMethods.glGetDBCount(oClientInfo, "tsTasks", "TaskDesc='Großauftrag prüfen' AND UserName='ADM' AND TaskDone=0");
    }

    [Fact]
    public void RuleWhoseConditionHoldsCreatesItsTask()
    {
        ClientInfo oClientInfo = goRule(("Amount", 3, "1000", 0));

        // 500 fails the condition and creates nothing; 1500 meets it, bringing the total to 1.
        Assert.Equal(0, glRaise(oClientInfo, 500m, "DE"));
        Assert.Equal(1, glRaise(oClientInfo, 1500m, "DE"));
    }

    [Fact]
    public void ConditionsCombineLeftToRight()
    {
        // Amount > 1000 OR Country = 'AT', AND Amount < 5000: (A OR B) AND C.
        ClientInfo oClientInfo = goRule(("Amount", 3, "1000", 0), ("Country", 0, "AT", 0), ("Amount", 1, "5000", 1));

        // 6000 and AT: (true OR true) AND false is false, so 0. Read as A OR (B AND C) it would be
        // true, so this case tells the two groupings apart. Then 200 and AT: (false OR true) AND
        // true gives the first task.
        Assert.Equal(0, glRaise(oClientInfo, 6000m, "AT"));
        Assert.Equal(1, glRaise(oClientInfo, 200m, "AT"));
    }
}
