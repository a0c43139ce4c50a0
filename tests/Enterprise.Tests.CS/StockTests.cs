using static TestSession;
using System.Data;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Stock.StockSerialNumbers;
using dorrador.BusinessTasks.Stock.StockValuation;
using Xunit;

// The stock parts 154 (serial numbers) and 155 (valuation) on the database that db/setup.sh
// prepares (rows of their sections in db/schema.sql), from the session that a successful login
// leaves.
public class StockTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    [Fact]
    public void SerialNumbersAreCreatedFromTheFirstByTheDimensionsMask()
    {
        var oClientInfo = goSession();
        Assert.True(new SerialNumbers().bDeleteUnUsed(oClientInfo, 9541));

        string sGroups = new SerialNumbers().sCreateNewNumbers(oClientInfo,
            "<SerialNumbers><SerialNumber><Dim_3>SN-0099</Dim_3></SerialNumber></SerialNumbers>", 9541, 0, 3);

        Assert.Equal(3, sGroups.Split(';').Length);
        var rs = DataMethods.grsGetDBRecordset(oClientInfo, "SerialNumber", "tdSerialNumbers", "ProductID=9541", "", "SerialNumber");
        Assert.Equal("SN-0099", rs["SerialNumber"].sValue); rs.MoveNext();
        Assert.Equal("SN-0100", rs["SerialNumber"].sValue); rs.MoveNext();
        Assert.Equal("SN-0101", rs["SerialNumber"].sValue);
    }

    [Fact]
    public void AnExistingSerialNumberKeepsItsIdentGroup()
    {
        var oClientInfo = goSession();
        new SerialNumbers().bDeleteUnUsed(oClientInfo, 9541);
        string sFirst = new SerialNumbers().sCreateNewNumbers(oClientInfo, "<SerialNumbers><SerialNumber><Dim_3>SN-0500</Dim_3></SerialNumber></SerialNumbers>", 9541, 0);
        // Found again: its group is used, and no second row is written.
        string sAgain = new SerialNumbers().sCreateNewNumbers(oClientInfo, "<SerialNumbers><SerialNumber><Dim_3>SN-0500</Dim_3></SerialNumber></SerialNumbers>", 9541, 0);
        Assert.Equal(sFirst, sAgain);
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdSerialNumbers", "ProductID=9541 AND SerialNumber='SN-0500'"));
    }

    [Fact]
    public void ValuationPriceIsReadPerDivisionOnlyWhenTheProductDependsOnDivisions()
    {
        var oClientInfo = goSession();
        Assert.Equal(11m, Valuation.gcGetProductValuationPrice(oClientInfo, 9551, 0, 1));
        // Without variant prices a variant reads the product's row.
        Assert.Equal(10m, Valuation.gcGetProductValuationPrice(oClientInfo, 9551, 5, 0));
        // Without division dependency every division reads row 0.
        Assert.Equal(21m, Valuation.gcGetProductValuationPrice(oClientInfo, 9552, 7, 1));
        Assert.Equal(0m, Valuation.gcGetProductValuationPrice(oClientInfo, 0, 0, 0));
    }
}
