/*
 * Sets up a customer and a sales order, signs the service in against a local DatevOnlineServer and
 * transfers the order's PDF twice with bOrderTransfer. It then checks that there is one stored
 * document with its metadata, file name and content, one transfer row, and a transfer date on the
 * order. A last transfer that asks for the order's attached documents fails, and its error is kept
 * both in the parameters and on the transfer row.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Accounting.DatevOnline;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 106's transfer of an order's PDF to the DATEV document store (bOrderTransfer), against
// the stand-in of the DATEV hosts (stubs/DatevOnline). Sales order 2900001 prints with form 6601.
public class DatevOrderTransferTests
{
    /// <summary>
    /// Shorthand that runs one SQL statement through DataMethods2.glDBExecute.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    [Fact]
    public void OrderPdfIsPutIntoTheClientsDocumentsOnce()
    {
        var oClientInfo = goSession();
        string sDivision = oClientInfo.oClientProperties.lDivisionNr.ToString();
        // Earlier transfer rows, the order and its customer are removed by their fixed ids, so the
        // single-row and single-document checks see only this run.
        Exec(oClientInfo, "DELETE FROM tsClientValues WHERE ValueName LIKE 'DATEVOnline%'");
        Exec(oClientInfo, "DELETE FROM tdDATEVOrderTransfer WHERE OrderID=2900001");
        Exec(oClientInfo, "DELETE FROM tdSalesOrders WHERE OrderID=2900001");
        Exec(oClientInfo, "DELETE FROM tdCustomers WHERE CustomerID=2900001");
        Exec(oClientInfo, "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, PrintVariants) VALUES (2900001, 'K-2900001', 11401, 6601)");
        // The booking date's year and month become the register in the stored metadata, and the
        // order number becomes the PDF's file name.
        Exec(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CustomerNumber, AddressID, CurrUnit, BookingDate) VALUES (2900001, '2900001', 2, 2900001, 'K-2900001', 11401, 'EUR', '2029-03-12')");
        Exec(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting IN ('Client','ClientSecret') AND DivisionNr=" + sDivision);
        // Only Client and ClientSecret are set, and the target client comes from the Client
        // parameter below.
        Exec(oClientInfo, "INSERT INTO tdTransferAccountingSettings (DivisionNr, Setting, SettingValue) VALUES (" + sDivision + ",'Client','app'),(" +
            sDivision + ",'ClientSecret','" + DatevService.gsEncryptPwd("secret") + "')");
        using (var oServer = new DatevOnlineServer.DatevOnlineServer())
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", oServer.BaseUrl);
            try
            {
                var oService = new DatevService(oClientInfo);
                Assert.True(oService.bGetToken("code-1", DatevService.MakeCodeVerifier(), "http://localhost"));
                // InvoiceLink 1 transfers the printed order, and 2, used at the end, asks for its
                // attached documents. Client names the target client, and DocumentType becomes the
                // folder in the metadata.
                var oParams = new DynamicObject();
                oParams.set_Prop("InvoiceLink", 1);
                oParams.set_Prop("Client", "455148-1");
                oParams.set_Prop("DocumentType", "Ausgangsrechnungen");
                // The second argument shows the parameters' ErrText in the failure message.
                Assert.True(oService.bOrderTransfer(2900001, wfOrderType.Sales, oParams), oParams.get_sProp("ErrText", ""));
                // A second transfer puts the same document again (its id stays on the order) and keeps one transfer row.
                Assert.True(oService.bOrderTransfer(2900001, wfOrderType.Sales, oParams), oParams.get_sProp("ErrText", ""));
                // DATEVInvoice holds the document's guid on the order, and together with the
                // client id it forms the key of the server's Documents entry.
                string sGuid = DataMethods.gsGetDBValue(oClientInfo, "DATEVInvoice", "tdSalesOrders", "OrderID=2900001");
                Assert.Single(oServer.Documents);
                var oDoc = oServer.Documents["455148-1/" + sGuid];
                // Item1 is the metadata JSON, Item2 the file name and Item3 the content, whose
                // length must equal the FileSize on the transfer row.
                Assert.Equal("{\"category\":\"dorrador\",\"folder\":\"Ausgangsrechnungen\",\"register\":\"2029/03\"}", oDoc.Item1);
                Assert.Equal("2900001.pdf", oDoc.Item2);
                Assert.StartsWith("%PDF", oDoc.Item3);
                Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdDATEVOrderTransfer", "OrderID=2900001");
                // 201 is the HTTP Created status.
                Assert.Equal(201, rs["Status"].lValue);
                Assert.Equal(oDoc.Item3.Length, rs["FileSize"].lValue);
                // Moving past the first row must reach EOF, because both transfers share one row.
                rs.MoveNext();
                Assert.True(rs.EOF);
                // DateTime.MinValue is the default for a missing value, so any later date shows
                // the transfer date was written.
                Assert.True(DataMethods.gdtGetDBValue(oClientInfo, "DATEVTransferDate", "tdSalesOrders", "OrderID=2900001", DateTime.MinValue) > DateTime.MinValue);

                // Attached documents asked for, but the order has none: no PDF, the failure stays on the transfer row.
                oParams.set_Prop("InvoiceLink", 2);
                // Without attached documents no PDF is built and the call returns false. The
                // server still holds only the earlier document.
                Assert.False(oService.bOrderTransfer(2900001, wfOrderType.Sales, oParams));
                Assert.Contains("Pdf Erzeugung (1)", oParams.get_sProp("ErrText", ""));
                Assert.Contains("Pdf Erzeugung (1)", DataMethods.gsGetDBValue(oClientInfo, "StatusDesc", "tdDATEVOrderTransfer", "OrderID=2900001"));
                Assert.Single(oServer.Documents);
            }
            finally
            {
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", "");
            }
        }
    }
}
