using static TestSession;
using dorrador.BusinessTasks.Sales.OrderTools.ZUGFeRD1;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 066 print of an invoice (order type 4, AddZugferd) with the general property ZUGFeRD_Embedding:
// the PDF embeds the CII XML that 145's ZUGFeRDExport gives (066 calls it by name),
// and that XML reads back as the invoice.
[Collection("SalesData")]
public class ZugferdInvoicePrintTests
{
    [Fact]
    public void PrintedInvoiceEmbedsItsCIIXml()
    {
        var oClientInfo = goSession();
        SalesDocumentChainTests.gSetUpData(oClientInfo);
        int lInvoiceID = SalesDocumentChainTests.glSaveOrder(oClientInfo, 4, 2800002, 2, 5);
        string sNumber = DataMethods.gsGetDBValue(oClientInfo, "OrderNumber", "tdSalesOrders", "OrderID=" + lInvoiceID);

        string sXml = ZUGFeRDExport.gsGetZUGFeRDContent(oClientInfo, lInvoiceID, ZUGFeRDEnums.wfOrderType.Sales, 0);
        var oRead = new Document(sXml, System.Text.Encoding.UTF8);
        Assert.Equal(sNumber, oRead.GetInvoiceNumber());
        Assert.Equal(321.2m, oRead.GrandTotalAmount);
        // A purchase order is no sales invoice: no content.
        Assert.Equal("", ZUGFeRDExport.gsGetZUGFeRDContent(oClientInfo, lInvoiceID, ZUGFeRDEnums.wfOrderType.Purchase, 0));

        GeneralProperties.gbSetGeneralProperty(oClientInfo, "ZUGFeRD_Embedding", -1);
        try
        {
            var oPDF = dorrador.FrontendApp.Print.ToolFunctions.goGetSalesOrderPDF(oClientInfo, lInvoiceID, 6601, 0);
            Assert.True(oPDF != null, oClientInfo.oErrors.sErrText());
            string sPDF = System.Text.Encoding.ASCII.GetString(oPDF.oPDFStream());
            // ZUGFeRD 1.0 content goes by its own name, not by factur-x's.
            Assert.Contains("ZUGFeRD-invoice.xml", sPDF);
            Assert.DoesNotContain("factur-x.xml", sPDF);
            Assert.Contains("/EmbeddedFile", sPDF);
        }
        finally { GeneralProperties.gbSetGeneralProperty(oClientInfo, "ZUGFeRD_Embedding", 0); }
    }
}
