/*
 * Tests two features on rows in the 5700001 to 5700019 ID range, which mDropData removes before
 * and after each test. The payment test sets the DTAUS character-replacement properties for all
 * divisions and processes one batch. It then adds a row for the session's division and processes a
 * second batch, decoding each written file as code-page-1252 text. The other two tests check the
 * descriptions that the ratings report and Entities.gsGetEntityDesc return for records of several
 * entities, using a dictionary row for the English translation.
 */
using static TestSession;
using System;
using System.Text;
using dorrador.BusinessTasks.Accounting.PaymentProposal;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using PublicEnums = dorrador.Sys.Data.PublicEnums;

// 056's DTAUS file of a payment batch reads DTAUS_Replace_Chars and DTAUS_Replace_DescText
// at the division's level (the division's row, else the row for all divisions); 158's entity
// descriptions in the form the callers ask for, as the web-portal ratings report shows them.
[Collection("Accounting")]
public class SettingLevelsAndEntityDescsTests
{
    static void Exec(ClientInfo oClientInfo, string sSql) => DataMethods2.glDBExecute(oClientInfo, sSql);

    /// <summary>
    /// Deletes children before parents: batch positions before batches, open items and bank data
    /// before suppliers, and customers and suppliers before addresses. The dictionary terms are
    /// removed in a separate call.
    /// </summary>
    static void mDropData(ClientInfo oClientInfo)
    {
        foreach (string sSql in new[] {
            "DELETE FROM tdPaymentBatchPos WHERE BatchID BETWEEN 5700001 AND 5700009", "DELETE FROM tdPaymentBatches WHERE BatchID BETWEEN 5700001 AND 5700009",
            "DELETE FROM tdOpenItemsCredMain WHERE OpenItemID BETWEEN 5700001 AND 5700009", "DELETE FROM tdBankDataS WHERE BankDataID BETWEEN 5700001 AND 5700009",
            "DELETE FROM tdSuppliers WHERE SupplierID BETWEEN 5700001 AND 5700009", "DELETE FROM tdBankAccounts WHERE BankAccountID=5700001",
            "DELETE FROM tdGeneralProperties WHERE PropertyName IN ('DTAUS_Replace_Chars', 'DTAUS_Replace_DescText')",
            "DELETE FROM tdRatings WHERE RatingID BETWEEN 5700001 AND 5700009", "DELETE FROM tdProducts WHERE ProductID BETWEEN 5700001 AND 5700009",
            "DELETE FROM tdSupportCases WHERE CaseID BETWEEN 5700001 AND 5700009", "DELETE FROM tdWPTexts WHERE TextID BETWEEN 5700001 AND 5700009",
            "DELETE FROM tdSalesOrders WHERE OrderID BETWEEN 5700001 AND 5700009", "DELETE FROM tdCustomers WHERE CustomerID BETWEEN 5700001 AND 5700009",
            "DELETE FROM tdProductGroups WHERE ProductGroupName='PG57'", "DELETE FROM tdAddresses WHERE AddressID BETWEEN 5700001 AND 5700019" })
            Exec(oClientInfo, sSql);
        // tsDictionary is reached through the system data source rather than the client's, so it
        // needs its own execute call.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsDictionary WHERE Term IN ('Zubehör 57', 'Kunde 57')", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
    }

    /// <summary>
    /// Processes the batch and fails with the session's error text if processing returns false. It
    /// then reads the produced file from OutputContent as bytes and decodes it with code page 1252.
    /// </summary>
    static string msRunBatch(ClientInfo oClientInfo, int lBatchID)
    {
        Assert.True(PaymentProposalProcess.gbProcessProposalBatch(oClientInfo, lBatchID, 5700001, 1, 0, DateTime.Today), oClientInfo.oErrors.sErrText());
        return Encoding.GetEncoding(1252).GetString((byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdPaymentBatches", "BatchID=" + lBatchID));
    }

    // Set for all divisions, the umlauts of the payee and of the purpose are spelled out; the
    // division's own row (third-party characters) goes before it.
    [Fact]
    public void PaymentFileConvertsNamesByTheDivisionsSettingElseThatOfAllDivisions()
    {
        var oClientInfo = goSession();
        // The session's division. The second property row is written for it, so that it takes
        // precedence over the all-divisions row.
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        mDropData(oClientInfo);
        try
        {
            // The supplier's name and account owner both contain umlauts, and both batches pay
            // through the same supplier bank data. The division's setting is therefore the only
            // difference between the two files.
            foreach (string sSql in new[] {
                "INSERT INTO tdBankAccounts (BankAccountID, BankAccountName, BankNumber, AccountNumber) VALUES (5700001, 'Hausbank 57', '37040044', '532013000')",
                "INSERT INTO tdAddresses (AddressID, Name1) VALUES (5700001, 'Müller Öl 57')",
                "INSERT INTO tdSuppliers (SupplierID, SupplierNumber, AddressID) VALUES (5700001, 'L-57-1', 5700001)",
                "INSERT INTO tdBankDataS (BankDataID, SupplierID, BankNumber, BankAccountNumber, BankAccountOwner) VALUES (5700001, 5700001, '12030000', '202051', 'Müller Öl 57')",
                "INSERT INTO tdOpenItemsCredMain (OpenItemID, SupplierID, OpenItemNr) VALUES (5700001, 5700001, 'ER-57-1'), (5700002, 5700001, 'ER-57-2')",
                "INSERT INTO tdPaymentBatches (BatchID, BatchNumber, DueDate) VALUES (5700001, 'B57A', '2031-03-02'), (5700002, 'B57B', '2031-03-02')",
                "INSERT INTO tdPaymentBatchPos (PosID, BatchID, OpenItemID, SupplierBankID, PaymentDesc, CurrUnit, PaymentAmount, ProcessFlag) VALUES " +
                "(5700001, 5700001, 5700001, 5700001, 'Rechnung Öl $1', 'EUR', 100.10, 1), (5700002, 5700002, 5700002, 5700001, 'Rechnung Öl $1', 'EUR', 20, 1)" })
                Exec(oClientInfo, sSql);
            // Written with division 0, the level that applies to all divisions.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DTAUS_Replace_Chars", -1, 0);
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DTAUS_Replace_DescText", -1, 0);
            // Batch 5700001 holds the 100.10 payment. Its purpose "Rechnung Öl $1" comes out in
            // upper case, with the open item number in place of $1.
            string sFile = msRunBatch(oClientInfo, 5700001);
            Assert.Contains("MUELLER OEL 57", sFile);
            Assert.Contains("RECHNUNG OEL ER-57-1", sFile);

            // Adds a row for the session's division with another value. The second batch then
            // shows that division's conversion (] and \ in place of Ü and Ö) instead of the
            // all-divisions spelling.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DTAUS_Replace_Chars", 2, lDivision);
            sFile = msRunBatch(oClientInfo, 5700002);
            Assert.Contains("M]LLER \\L 57", sFile);
            Assert.Contains("RECHNUNG \\L ER-57-2", sFile);
        }
        finally { mDropData(oClientInfo); }
    }

    // The ratings of all entities describe each rated record as a lookup does (number,
    // description); a text has no number field, a deleted product no description.
    [Fact]
    public void RatingsReportDescribesEachRatedRecordByNumberAndDescription()
    {
        var oClientInfo = goSession();
        mDropData(oClientInfo);
        try
        {
            foreach (string sSql in new[] {
                "INSERT INTO tdAddresses (AddressID, Name1, Matchcode) VALUES (5700011, 'Bewerter 57', 'BEWERTER57')",
                "INSERT INTO tdProducts (ProductID, ProductNumber, Matchcode) VALUES (5700001, 'P-57-1', 'SCHRAUBE 57')",
                "INSERT INTO tdSupportCases (CaseID, CaseNumber, CaseDesc) VALUES (5700001, 'SC-57-1', 'Drucker defekt 57')",
                "INSERT INTO tdWPTexts (TextID, TextDesc) VALUES (5700001, 'Willkommen 57')",
                "INSERT INTO tdRatings (RatingID, EntityID, RecordID, AddressID, Rating, RatingDate) VALUES (5700001, 2000, 5700001, 5700011, 4, '2038-05-03'), " +
                "(5700002, 7600, 5700001, 5700011, 2, '2038-05-04'), (5700003, 5700, 5700001, 5700011, 5, '2038-05-05'), (5700004, 2000, 5700099, 5700011, 1, '2038-05-06')" })
                Exec(oClientInfo, sSql);
            // Entity 0 requests ratings of every entity, and sorting by rating date returns the
            // four rows in insert order. Entity 2000 gives the product, 7600 the support case and
            // 5700 the text. The fourth rating points to product 5700099, which does not exist, so
            // its description is empty.
            var rs = ReportRowsTests.mrsRun(oClientInfo, "WPRatings", "<txtEntityID>0</txtEntityID><txtDateFrom>01.05.2038</txtDateFrom><txtDateTo>31.05.2038</txtDateTo><cboOrder>RatingDate</cboOrder>");
            Assert.Equal(new[] { "P-57-1, SCHRAUBE 57", "SC-57-1, Drucker defekt 57", "Willkommen 57", "" }, gasColumn(rs, "RecDesc"));
        }
        finally { mDropData(oClientInfo); }
    }

    // The forms: the description (also for 0, the list form and an enum of another part), the code,
    // number and description (a text key that is its own description once), the matchcode added,
    // the description in the client's language, the full form (tdCustomers holds no matchcode); an
    // unknown record gives "".
    [Fact]
    public void EntityDescriptionFormsGiveNumberDescriptionMatchcodeAndLanguage()
    {
        var oClientInfo = goSession();
        string sLanguage = oClientInfo.oClientProperties.sCurrentLanguage;
        mDropData(oClientInfo);
        try
        {
            foreach (string sSql in new[] {
                "INSERT INTO tdAddresses (AddressID, Name1, Matchcode) VALUES (5700012, 'Kunde 57 GmbH', 'Kunde 57')",
                "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (5700001, 'K-57-1', 5700012)",
                "INSERT INTO tdSalesOrders (OrderID, OrderNumber, CustomerID, Matchcode) VALUES (5700001, 'AU-57-1', 5700001, 'KUNDE57')",
                "INSERT INTO tdProductGroups (ProductGroupName) VALUES ('PG57')" })
                Exec(oClientInfo, sSql);
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsDictionary (Term, LanguageID, Category, Translation) VALUES ('Kunde 57', 'E', '', 'Customer 57')",
                PublicEnums.wfEnumDataSources.wfDataSourceSystem);

            // Every one of these type arguments, including null and 0, gives the address matchcode
            // "Kunde 57" rather than the address's Name1.
            foreach (object nType in new object[] { null, 0, wfEnumEntityDescType.EntityDesc, wfEnumEntityDescType.lngList, dorrador.Sys.Main.PublicEnums.wfEnumEntitySpecialViews.lDescription })
                Assert.Equal("Kunde 57", Entities.gsGetEntityDesc(oClientInfo, "Customers", 5700001, nType));
            Assert.Equal("K-57-1", Entities.gsGetEntityDesc(oClientInfo, "Customers", 5700001, dorrador.Sys.Main.PublicEnums.wfEnumEntityDescMode.Code));
            Assert.Equal("K-57-1, Kunde 57", Entities.gsGetEntityDesc(oClientInfo, 1100, 5700001, wfEnumEntityDescType.wfDescBoth));
            // Product groups are keyed by their name, and the name is returned once, not repeated
            // as both number and description.
            Assert.Equal("PG57", Entities.gsGetEntityDesc(oClientInfo, "ProductGroups", "PG57", 3));
            Assert.Equal("AU-57-1, KUNDE57", Entities.gsGetEntityDesc(oClientInfo, "SalesOrders", 5700001, 16));
            // Customer 5700002 does not exist, so even the form that combines number and
            // description returns an empty string.
            Assert.Equal("", Entities.gsGetEntityDesc(oClientInfo, "Customers", 5700002, wfEnumEntityDescType.wfDescBoth));

            // Switching the session language to E brings the dictionary row inserted above into
            // play; the original language is restored in finally.
            oClientInfo.oClientProperties.sCurrentLanguage = "E";
            Assert.Equal("Customer 57", Entities.gsGetEntityDesc(oClientInfo, "Customers", 5700001, Entities.PublicEnums.wfEnumEntityDescType.ClientLanguage));
            // Without a type the description stays untranslated; only the ClientLanguage and full
            // forms use the dictionary.
            Assert.Equal("Kunde 57", Entities.gsGetEntityDesc(oClientInfo, "Customers", 5700001));
            // The full form puts the customer number before the translated description.
            Assert.Equal("K-57-1, Customer 57", Entities.gsGetEntityDesc(oClientInfo, "Customers", 5700001, Entities.PublicEnums.wfEnumEntityDescType.wfDescFull));
        }
        finally
        {
            // Restores the session's language even when an assertion has failed.
            oClientInfo.oClientProperties.sCurrentLanguage = sLanguage;
            mDropData(oClientInfo);
        }
    }
}
