/*
 * Renders report pages through the test web application and checks which columns appear in the
 * returned HTML. Each test runs its cleanup statements before seeding and again in a finally
 * block, so rows left by an aborted run cannot disturb the inserts and a failed assertion leaves
 * nothing behind. Data is seeded under the session from goSession(), then msReport opens the
 * session of the requesting client before each page request. The assertions match literal HTML
 * fragments, so they depend on the exact markup and German headings the page renders.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using dorraDor.FrontendSystem.Permission;
using Xunit;

// Over HTTP: a report's column styles under the names its code gives them
// (108 wfEnumStyles), as the report page (web/ReportingPage.aspx) shows them: a column of the hidden
// style is left out. 136's customer turnover keeps its profit columns from a user without the task
// permission SalesRevenue (the employee's seeded session), and shows them to the administrator;
// its customer's product groups hide the quantity column while single quantities are off.
public class ReportStylesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// Client whose session is the employee's; msReport uses it to render the same report as that
    /// user rather than as the administrator of ClientID.
    /// </summary>
    const string EmployeeID = "wf00000000-0000-0000-0000-000000000009";
    readonly AspSystemTests.WebApp moApp;

    public ReportStylesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// The session is opened before the request, so the page is rendered with that client's
    /// permissions. sParams is wrapped in DlgParams and escaped because it is XML inside a query
    /// string: "&lt;a&gt;1&lt;/a&gt;" is sent as
    /// %3CDlgParams%3E%3Ca%3E1%3C%2Fa%3E%3C%2FDlgParams%3E.
    /// </summary>
    string msReport(string sClientID, string sReport, string sParams)
    {
        goSession(sClientID);
        return moApp.sRequest("ReportingPage.aspx?ClientID=" + sClientID + "&Report=" + sReport + "&Params=" + Uri.EscapeDataString("<DlgParams>" + sParams + "</DlgParams>"));
    }

    /// <summary>
    /// Builds the Call/Params/DlgParams envelope that the permission functions read their dialog
    /// fields from, so they can be called directly without a page request.
    /// </summary>
    static dorrador.Sys.Xml.XmlDocument moXml(string sParams)
    {
        var oXml = new dorrador.Sys.Xml.XmlDocument();
        oXml.loadXML("<Call><Params><DlgParams>" + sParams + "</DlgParams></Params></Call>");
        return oXml;
    }

    [Fact]
    public void ProfitColumnsAreHiddenFromAUserWithoutSalesRevenue()
    {
        var oAdmin = goSession();
        // Cleanup removes only the two seeded customers of period 2017007 and EMP's SalesRevenue
        // entry.
        string[] asCleanUp = { "DELETE FROM tdStatSalesCustomers WHERE SalesPeriod=2017007 AND CustomerID IN (12211, 12212)",
            "DELETE FROM tsSecTaskPermissionUsers WHERE PermissionName='SalesRevenue' AND UserName='EMP'" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oAdmin, s);
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tdStatSalesCustomers (CustomerID, DivisionNr, SalesPeriod, Turnover, Quantity, Revenue) VALUES (12211, 1, 2017007, 100, 2, 40), (12212, 1, 2017007, 200, 5, 50)");
        // EMP is first added to SalesRevenue and then saved as FORBIDDEN for division 0. The
        // employee's request then lacks the permission, while the administrator's request keeps
        // it.
        DataPermissions.gnAddTaskPermUser(oAdmin, moXml("<cboUser>EMP</cboUser><PermissionName>SalesRevenue</PermissionName><cboDivision>0</cboDivision>"));
        Assert.True(DataPermissions.gbSaveTaskPermConfig(oAdmin, moXml("<Right>FORBIDDEN</Right><UserName>EMP</UserName><PermissionName>SalesRevenue</PermissionName><DivisionNr>0</DivisionNr>")));
        try
        {
            string sParams = "<cboCompareValues>0</cboCompareValues><cboPeriodFrom>2017007</cboPeriodFrom><cboPeriodTo>2017007</cboPeriodTo><cboCurrency>EUR</cboCurrency><chkAllDivisions>-1</chkAllDivisions>";
            string sAdmin = msReport(ClientID, "TurnoverCustomers", sParams), sEmployee = msReport(EmployeeID, "TurnoverCustomers", sParams);
            Assert.Contains("<th>Umsatz</th><th>Roherlös</th><th>Roherlös %</th></tr>", sAdmin);
            // Customer 12211's turnover of 100 is followed directly by its revenue of 40, so the
            // profit column is filled for the administrator.
            Assert.Contains("<td>100</td><td>40</td>", sAdmin);
            Assert.DoesNotContain("Roherlös", sEmployee);
            // Without the profit columns, turnover is the last cell, so each row closes right
            // after 100 and 200.
            Assert.Contains("<td>100</td></tr>", sEmployee);
            Assert.Contains("<td>200</td></tr>", sEmployee);
        }
        finally { foreach (string s in asCleanUp) DataMethods2.glDBExecute(oAdmin, s); }
    }

    [Fact]
    public void QuantityColumnIsHiddenWhileSingleQuantitiesAreOff()
    {
        var oClientInfo = goSession();
        // Deleting SingleQuantities in cleanup means the first request runs with the property
        // absent.
        string[] asCleanUp = { "DELETE FROM tdStatSalesDetail WHERE StatID BETWEEN 5700001 AND 5700002", "DELETE FROM tdProductGroups WHERE ProductGroupName IN ('PG57A', 'PG57B')",
            "DELETE FROM tdGeneralProperties WHERE PropertyName='SingleQuantities'" };
        foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductGroups (ProductGroupName, ProductGroupDesc) VALUES ('PG57A', 'Gruppe A 57'), ('PG57B', 'Gruppe B 57')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStatSalesDetail (StatID, SalesPeriod, CustomerID, ProductGroup, DivisionNr, Quantity, Turnover, Revenue) VALUES " +
            "(5700001, 2017007, 12211, 'PG57A', 1, 3, 90, 30), (5700002, 2017007, 12211, 'PG57B', 1, 4, 60, 15)");
        try
        {
            string sParams = "<cboPeriodFrom>2017007</cboPeriodFrom><cboPeriodTo>2017007</cboPeriodTo><cboCurrency>EUR</cboCurrency><chkAllDivisions>-1</chkAllDivisions>";
            string sPage = msReport(ClientID, "TurnoverCustProdGr", sParams);
            Assert.DoesNotContain("<th>Menge</th>", sPage);
            // PG57A's quantity of 3 is missing: the row goes from the description straight to
            // turnover 90 and revenue 30.
            Assert.Contains("<tr><td>PG57A</td><td>Gruppe A 57</td><td>90</td><td>30</td></tr>", sPage);

            // Setting the property to '1' switches single quantities on for the next request;
            // cleanup deletes it again.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdGeneralProperties (PropertyName, PropertyValue) VALUES ('SingleQuantities', '1')");
            sPage = msReport(ClientID, "TurnoverCustProdGr", sParams);
            Assert.Contains("<th>Menge</th>", sPage);
            // The quantity 4 now sits between the description and turnover 60.
            Assert.Contains("<tr><td>PG57B</td><td>Gruppe B 57</td><td>4</td><td>60</td><td>15</td></tr>", sPage);
        }
        finally { foreach (string s in asCleanUp) DataMethods2.glDBExecute(oClientInfo, s); }
    }
}
