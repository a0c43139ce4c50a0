/*
 * Checks that the SOAP API's order, condition, response and product types survive an XmlSerializer
 * round trip. Xml serializes an object to a string and RoundTrip feeds that string straight back
 * into a serializer of the same type. The tests compare the restored values and the Specified
 * flags, which decide whether an element is written at all. The last test reads the store's own
 * XML through sXml.
 */
using System.IO;
using System.Xml.Serialization;
using dorrador.BusinessTasks.Base.SoapAPI.DataTypes;
using Xunit;

// 018 dorrador.BusinessTasks.Base.SoapAPI.DataTypes: the SOAP API's records, conditions and
// responses keep their values in the DynamicObject store and travel as XmlSerializer XML.
public class SoapApiTests
{
    /// <summary>
    /// The serializer is built for the static type T, not the runtime type, so a derived object is
    /// written as T.
    /// </summary>
    static string Xml<T>(T o)
    {
        var w = new StringWriter();
        new XmlSerializer(typeof(T)).Serialize(w, o);
        return w.ToString();
    }

    static T RoundTrip<T>(T o)
    {
        return (T)new XmlSerializer(typeof(T)).Deserialize(new StringReader(Xml(o)));
    }

    [Fact]
    public void SalesOrdersResponseRoundTripsWithItsPositions()
    {
        // ContactID is assigned 0 on purpose: the test expects the assignment itself, not a
        // non-zero value, to mark the field for sending.
        var oOrder = new Order { OrderNumber = "SO-1", ContactID = 0 };
        oOrder.DeliveryAddress.Name1 = "Miller Ltd";
        oOrder.OrderPositions.Add(new OrderPosition("P-100", 2.5m, 10m));
        oOrder.OrderPositions.Add(new OrderPosition("P-200", 1m, 3.75m));
        var oResponse = new ResponseSalesOrders { Orders = new System.Collections.Generic.List<Order> { oOrder } };

        var oOrderBack = RoundTrip(oResponse).Orders[0];

        Assert.Equal("SO-1", oOrderBack.OrderNumber);
        Assert.Equal("Miller Ltd", oOrderBack.DeliveryAddress.Name1);
        Assert.Equal(new[] { "P-100", "P-200" }, oOrderBack.OrderPositions.ConvertAll(p => p.ProductNumber));
        Assert.Equal(2.5m, oOrderBack.OrderPositions[0].Quantity);
        // A value once assigned is sent, even 0; one never assigned is left out.
        Assert.True(oOrderBack.ContactIDSpecified);
        Assert.False(oOrderBack.PaymentAddressSpecified);
        // The raw XML is checked too, so the element is absent, not just flagged false after
        // reading.
        Assert.DoesNotContain("<PaymentAddress", Xml(oResponse));
    }

    [Fact]
    public void ConditionSendsOnlyTheFiltersFlaggedAsGiven()
    {
        // OrderID is flagged by hand while CustomerID is only assigned. After the trip 42 comes
        // back as 0 and unflagged, so an unflagged condition value does not travel.
        var oCondition = new SalesOrderCondition { OrderID = 0, OrderIDSpecified = true, CustomerID = 42 };

        var oBack = RoundTrip(oCondition);

        Assert.True(oBack.OrderIDSpecified);
        Assert.False(oBack.CustomerIDSpecified);
        Assert.Equal(0, oBack.CustomerID);
    }

    [Fact]
    public void ErrorResponseTravelsWithCodeAndMessage()
    {
        var oResponse = new ResponseSalesOrders();
        // A fresh response starts as OK; SetError switches the code to ERROR and fills ErrCode and
        // ErrMsg.
        Assert.Equal("OK", oResponse.ResponseCode);
        oResponse.SetError("404", "Order not found");

        var oBack = RoundTrip(oResponse);

        Assert.Equal("ERROR", oBack.ResponseCode);
        Assert.Equal("404", oBack.ErrCode);
        Assert.Equal("Order not found", oBack.ErrMsg);
    }

    [Fact]
    public void ProductCarriesItsWebshopDocuments()
    {
        var oProduct = new Product { ProductNumber = "P-100" };
        oProduct.WebshopProductDocuments.Add(new WebshopProductDocument { DocumentID = 7, DocumentDesc = "Front view", PosID = 1, Master = true });

        var oDocument = RoundTrip(oProduct).WebshopProductDocuments[0];

        Assert.Equal(7, oDocument.DocumentID);
        Assert.Equal("Front view", oDocument.DocumentDesc);
        Assert.True(oDocument.Master);
        // Detail was never set and comes back false.
        Assert.False(oDocument.Detail);
    }

    [Fact]
    public void StoreXmlListsTheValuesSet()
    {
        var oPosition = new OrderPosition { ProductNumber = "P-100", PosIndex = 3 };

        // Splitting on both CR and LF with empty entries removed makes the check independent of
        // the line-ending style; it expects each element on its own line.
        Assert.Equal(new[] { "<Values>", "<ProductNumber>P-100</ProductNumber>", "<PosIndex>3</PosIndex>", "</Values>" },
                     oPosition.sXml().Split(new[] { '\r', '\n' }, System.StringSplitOptions.RemoveEmptyEntries));
    }
}
