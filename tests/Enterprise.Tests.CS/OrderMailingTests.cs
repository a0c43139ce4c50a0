using static TestSession;
using dorrador.BusinessTasks.PrintServices.OrderMailing;
using Xunit;

// 114 BusinessTasks.PrintServices.OrderMailing: the receiver look-up the order mailing runs for a
// sales order (entity 3000) finds the e-mail address of the order's address (section 114).
public class OrderMailingTests
{
    [Fact]
    public void SalesOrderReceiverIsTheEMailOfTheOrderAddress()
    {
        var oClientInfo = goSession();
        Assert.Equal("einkauf@druckerei.example", OrderMailingMethods.gsGetOrderReceiverEMail(oClientInfo, 3000, 11401));
    }
}
