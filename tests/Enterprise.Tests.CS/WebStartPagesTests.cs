/*
 * Drives the start pages over HTTP through the fixture's sRequest, either as plain GETs or as
 * url-encoded form posts, and checks both the text each page answers and the database rows the job
 * leaves. Most tests first delete rows in their own key range (names starting with 25-, IDs from
 * 2500001) so a rerun after a failed run starts clean, then seed what they need. Answers mostly
 * start with OK; or ERROR;, and most tests also send one unknown or invalid request to check the
 * refusal. The vCard test restores the staged import rows it replaces, since another test reads
 * them.
 */
using static TestSession;
using System;
using System.Text;
using dorrador.Sys.Data;
using dorrador.Sys.Document;
using Xunit;

// The pages of web/ that start the jobs whose screens are missing, over HTTP with the seeded
// session (web/ run by web/host, as AspSystemTests does): a dialog save through its
// tsBaseEditUpdates rows, a report by its tsReportingPage name, a SmartReport by its ID (HTML,
// PDF, Excel), a server process by its tsServerProcesses name, 087's vCard import of a stored file.
public class WebStartPagesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// Content type sent with the posted bodies, which are built as name=value pairs joined by
    /// &amp; with escaped values.
    /// </summary>
    const string Form = "application/x-www-form-urlencoded";
    readonly AspSystemTests.WebApp moApp;

    public WebStartPagesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Builds the escaped XML values document the edit page reads for a product group; e.g.
    /// sGroup("25-Gruppe", "25/1") wraps txtProductGroupName 25-Gruppe and txtProductGroupTree 25/1
    /// in a Values element, and Uri.EscapeDataString keeps the angle brackets and slashes intact
    /// inside the form body.
    /// </summary>
    static string sGroup(string sName, string sTree)
    {
        return Uri.EscapeDataString("<Values><txtProductGroupName>" + sName + "</txtProductGroupName><txtProductGroupTree>" + sTree + "</txtProductGroupTree></Values>");
    }

    [Fact]
    public void ProductGroupIsSavedThroughBaseEditMainAndAnEmptyNameIsRefused()
    {
        var oClientInfo = goSession();
        // The LIKE pattern covers every group name this test writes, so a row left by an earlier
        // run cannot turn the insert into a duplicate.
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupName LIKE '25-%'");
        string sPage = "BaseEditMain.aspx?ClientID=" + ClientID + "&EditName=ProductGroups";

        // New values without a RecordID insert a group; the answer echoes OK; followed by the
        // record's key, which is the group name.
        Assert.Contains("<p id=\"Answer\">OK;25-Gruppe</p>", moApp.sRequest(sPage, "XmlNewValues=" + sGroup("25-Gruppe", "25/1"), null, Form));
        // With RecordID and the original values the same row is updated, changing its tree from
        // 25/1 to 25/2, which the next line reads back.
        Assert.Contains("<p id=\"Answer\">OK;25-Gruppe</p>", moApp.sRequest(sPage, "RecordID=25-Gruppe&XmlOrigValues=" + sGroup("25-Gruppe", "25/1")
            + "&XmlNewValues=" + sGroup("25-Gruppe", "25/2"), null, Form));
        Assert.Equal("25/2", DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='25-Gruppe'"));

        // An empty name is refused with the missing field named in the answer, and the check that
        // follows proves no row with tree 25/3 was written.
        Assert.Contains("ERROR;Fehler beim Speichern (tdProductGroups): Missing;ProductGroupName", moApp.sRequest(sPage, "XmlNewValues=" + sGroup("", "25/3"), null, Form));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ProductGroupName", "tdProductGroups", "ProductGroupTree='25/3'"));
    }

    [Fact]
    public void CustomerListIsShownByItsReportName()
    {
        var oClientInfo = goSession();
        // Customers are deleted before the addresses they refer to, and the addresses are inserted
        // before the customers.
        DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID BETWEEN 2500001 AND 2500002");
        DataMethods2.glDBDelete(oClientInfo, "tdAddresses", "AddressID BETWEEN 2500001 AND 2500002");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, City) VALUES (2500001, 'Erster', 'Erster 25 GmbH', 'Ulm'), (2500002, 'Zweiter', 'Zweiter 25 KG', 'Hof')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, CustomerNumber, InActive) VALUES (2500001, 2500001, 'K-25001', 0), (2500002, 2500002, 'K-25002', 0)");

        // The dialog parameters bound the customer number range to the two seeded numbers, K-25001
        // to K-25002; the XML is escaped into the Params query value.
        string sPage = moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=CustomersList&Params="
            + Uri.EscapeDataString("<DlgParams><txtCustomerFromExt>K-25001</txtCustomerFromExt><txtCustomerToExt>K-25002</txtCustomerToExt></DlgParams>"));
        Assert.Contains("<h1>Kundenliste</h1>", sPage);
        Assert.Contains("<tr><th>KundenNr.</th><th>Kurzbezeichnung</th>", sPage);
        Assert.Contains("<tr><td>K-25001</td><td>Erster</td><td></td><td>Erster 25 GmbH</td>", sPage);
        // The list is ordered by customer number, so K-25001 comes before K-25002.
        Assert.True(sPage.IndexOf("<td>K-25001</td>") < sPage.IndexOf("<td>K-25002</td>"));
        // K-12211 sorts outside the requested range, so its absence shows the range filter
        // applies.
        Assert.DoesNotContain("K-12211", sPage);

        // An unknown report name is answered with ERROR; and a message instead of a page.
        Assert.Contains("ERROR;Der Bericht existiert nicht", moApp.sRequest("ReportingPage.aspx?ClientID=" + ClientID + "&Report=Report25None"));
    }

    [Fact]
    public void SmartReportIsPrintedAsHtmlPdfAndExcel()
    {
        // One print page serves all three formats, chosen by the Output parameter; without it the
        // answer is HTML.
        string sPage = "system/reports/Main/ReportPrint.aspx?ClientID=" + ClientID + "&SmartReportID=9001";
        string sHtml = moApp.sRequest(sPage);
        Assert.Contains(">Leadliste</div>", sHtml);
        Assert.Contains("L-0002", sHtml);
        // The PDF answer is read as text, so only its %PDF signature is checked.
        Assert.StartsWith("%PDF", moApp.sRequest(sPage + "&Output=PDF"));
        string sExcel = moApp.sRequest(sPage + "&Output=Excel");
        // Excel output is a bare table with border=1 and no html element around it, still listing
        // the report's rows.
        Assert.StartsWith("<table border=1><tr>", sExcel);
        Assert.Contains("L-0001", sExcel);
        Assert.DoesNotContain("<html>", sExcel);
    }

    [Fact]
    public void StockCheckProcessRunsByItsNameAndRebuildsTheStock()
    {
        var oClientInfo = goSession();
        // Warehouse journal rows go before the main journal rows they point to, and the StockCheck
        // process lock is cleared so a lock left by an earlier run cannot block this one.
        DataMethods2.glDBDelete(oClientInfo, "tdStockJournalWarehouse", "JournalMainID BETWEEN 2500001 AND 2500002");
        DataMethods2.glDBDelete(oClientInfo, "tdStockJournalMain", "JournalMainID BETWEEN 2500001 AND 2500002");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID=2500001");
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='StockCheck'");
        // One product gets a main journal entry adding 10 and one removing 4, mirrored in the
        // warehouse journal for warehouse 9521; rebuilding from these entries gives 10 - 4 = 6 on
        // both the main and the warehouse stock row.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, BaseUnit, StockWithDrawalProcedure) VALUES (2500001, 'P-25001', 'Stk', 1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalMain (JournalMainID, PosID, StockMainID, ProductID, QuantityAdded, QuantityRemoved, Unit, MovementDate) VALUES " +
            "(2500001, 2500001, 2500001, 2500001, 10, 0, 'Stk', CURRENT_DATE), (2500002, 2500002, 2500001, 2500001, 0, 4, 'Stk', CURRENT_DATE)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdStockJournalWarehouse (JournalWarehouseID, JournalMainID, StockWarehouseID, QuantityAdded, QuantityRemoved, Unit, WarehouseID) VALUES " +
            "(2500001, 2500001, 2500001, 10, 0, 'Stk', 9521), (2500002, 2500002, 2500001, 0, 4, 'Stk', 9521)");
        // The process answers OK; followed by the count of all products, so the count is read
        // after the seeded product is inserted.
        int lProducts = DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProducts", "");

        Assert.Equal("OK;" + lProducts, moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=StockCheck"));
        Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdStockMain", "StockMainID=2500001"));
        Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "WarehouseQuantity", "tdStockWarehouses", "StockWarehouseID=2500001"));

        // An unknown process name is refused with an ERROR; answer.
        Assert.StartsWith("ERROR;", moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=Process25None"));
    }

    [Fact]
    public void VCardFileIsImportedIntoTheStagedAddresses()
    {
        var oClientInfo = goSession();
        // Two cards in vCard 2.1 form: the first with organisation, work address, phone and
        // e-mail, the second with only a last and first name, so both the full and the minimal
        // mapping are checked.
        string sCards = "BEGIN:VCARD\r\nVERSION:2.1\r\nN:Berg;Anna;;Dr.\r\nORG:Berg 25 GmbH\r\nADR;WORK:;;Hauptstr. 1;Ulm;;89073;Deutschland\r\nTEL;WORK;VOICE:0731 1\r\nEMAIL;INTERNET:anna@berg25.example\r\nEND:VCARD\r\n" +
            "BEGIN:VCARD\r\nVERSION:2.1\r\nN:Tal;Tom\r\nEND:VCARD\r\n";
        // The bytes are stored first and the document is then registered pointing at them;
        // lDocType starts at 0 and goes by ref, so glAddDocument may change it.
        int lPrivID = DocStorage.glStoreBinary(oClientInfo, Encoding.UTF8.GetBytes(sCards), "vcard25");
        int lDocType = 0;
        int lDocID = DocDocumentsT.glAddDocument(oClientInfo, "import/vcard25.vcf", "vCard 25", "text/plain", ref lDocType, 0, 0, lPrivateDocID: lPrivID);
        try
        {
            // Encoding=UTF8 matches how the stored bytes were written; the answer counts the two
            // cards read.
            Assert.Equal("OK;2 Datensätze eingelesen", moApp.sRequest("wfBaseVCardImportProcess.aspx?ClientID=" + ClientID + "&DocumentID=" + lDocID + "&Encoding=UTF8"));
            string sClause = "ImportUserInitials='ADM' AND Name1='Berg 25 GmbH'";
            // The matchcode joins the organisation and the city from the ADR line with a comma.
            Assert.Equal("Berg 25 GmbH, Ulm", DataMethods.gsGetDBValue(oClientInfo, "Matchcode", "tsTempAddressImport", sClause));
            // The country name in the ADR line is stored as the code DE.
            Assert.Equal("DE", DataMethods.gsGetDBValue(oClientInfo, "Country", "tsTempAddressImport", sClause));
            Assert.Equal("anna@berg25.example", DataMethods.gsGetDBValue(oClientInfo, "EMail", "tsTempAddressImport", sClause));
            // A card without ORG gets Name1 from its N field as last name, comma, first name.
            Assert.Equal("Tal, Tom", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tsTempAddressImport", "ImportUserInitials='ADM' AND LastName='Tal'"));

            // An unknown document ID is answered with a read error text that has no ERROR; prefix.
            Assert.Equal("Fehler beim Lesen der Daten", moApp.sRequest("wfBaseVCardImportProcess.aspx?ClientID=" + ClientID + "&DocumentID=25999999&Encoding=UTF8"));
        }
        finally
        {
            // The import replaces the user's staged addresses: the schema's rows, which the direct
            // import's test reads, are put back.
            DataMethods2.glDBDelete(oClientInfo, "tsTempAddressImport", "ImportUserInitials='ADM'");
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsTempAddressImport (ImportPosID, ImportUserInitials, Name1, PostalCode, City, FirstName, LastName) VALUES " +
                "(8701, 'ADM', 'Import Neu GmbH', '10115', 'Berlin', 'Eva', 'Neu'), (8702, 'ADM', 'Müller GmbH', NULL, 'München', '', '')");
        }
    }
}
