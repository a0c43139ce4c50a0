/*
 * Starts jobs through the running web application and checks their database effects.
 * SchemaColumnWebStartJobsTests saves product pages through BaseEditPage.gsSave and starts server
 * processes through msProcess; both return text of the form "OK;n" or "ERROR;message".
 * SchemaColumnMailJobsTests sends a newsletter to an SMTP listener on the loopback address, and
 * syncs mailboxes by raising the timer event against an EWS endpoint and a loopback IMAP server.
 * Each test inserts rows with fixed IDs, clears them before it starts, and clears them again in
 * finally. Some setups also write client values or mail folder properties that the started job
 * reads.
 */
using static TestSession;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using Microsoft.Exchange.WebServices.Data;
using Xunit;

// The jobs that the columns of parts 035-121 let work, each from its start on the web
// start's pages (BaseEditMain.aspx, ServerProcess.aspx) or the timer's event. IDs 54500-54999.
public class SchemaColumnWebStartJobsTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// xUnit's IClassFixture provides the web application instance to every test of the class
    /// through the constructor.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public SchemaColumnWebStartJobsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    /// <summary>
    /// The parameter XML is escaped with Uri.EscapeDataString because its brackets, slashes and
    /// spaces would otherwise break the query string. ClientID comes from TestSession.
    /// </summary>
    string msProcess(string sProcess, string sParams) =>
        moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=" + sProcess + "&Params=" + Uri.EscapeDataString(sParams));

    /// <summary>
    /// This delete covers the whole product ID range of the class and is reused by several cleanup
    /// lists.
    /// </summary>
    const string Products = "DELETE FROM tdProducts WHERE ProductID BETWEEN 54500 AND 54599";

    // 100 ProductMain (product page 0): new base decimals go to the bill positions of the product
    // whose type checks stock (a product position), not to a work process; a base unit change of a
    // product in a bill is refused and changes nothing.
    [Fact]
    public void ProductPageCarriesItsBaseDecimalsToTheBillPositions()
    {
        var oClientInfo = goSession();
        // Positions go before their component, and the component before the products it refers to.
        string[] asCleanUp = { "DELETE FROM tdComponentPos WHERE ComponentID=54501", "DELETE FROM tdComponents WHERE ComponentID=54501", Products };
        Exec(oClientInfo, asCleanUp);
        // Component 54501 belongs to product 54502. Its position 54501 has type 2 and its position
        // 54502 has type 3; both reference product 54501, whose base decimals the test changes.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, BaseDecimals) VALUES (54501, 'P54B-1', 'Welle', 'Stk', 0), (54502, 'P54B-2', 'Lager', 'Stk', 0)",
            "INSERT INTO tdComponents (ComponentID, ProductID, ComponentNumber) VALUES (54501, 54502, 'S54B-1')",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ComponentPosTypeID, ReferenceKeyID) VALUES (54501, 54501, 2, 54501), (54502, 54501, 3, 54501)");
        // The page XML is built twice, once for the old values and once for the new, so gsSave can
        // compare the two.
        string Page(string sUnit, int lDecimals) => "<DlgParams><txtProductNumber>P54B-1</txtProductNumber><txtName1>Welle</txtName1><cboBaseUnit>" + sUnit +
            "</cboBaseUnit><cboBaseDecimals>" + lDecimals + "</cboBaseDecimals></DlgParams>";
        try
        {
            // Raising the base decimals from 0 to 2 saves and returns the record ID. Only the
            // type-2 position takes the new value; the type-3 position keeps 0.
            Assert.Equal("OK;54501", BaseEditPage.gsSave(moApp, "BaseProducts", 0, "54501", Page("Stk", 0), Page("Stk", 2)));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdComponentPos", "ComponentPosID=54501"));
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdComponentPos", "ComponentPosID=54502"));
            // Changing the unit from Stk to kg while the product is in a bill is refused. The
            // position still shows 2 decimals, not 4, so no part of the refused save was written.
            Assert.StartsWith("ERROR;Die Basismengeneinheit", BaseEditPage.gsSave(moApp, "BaseProducts", 0, "54501", Page("Stk", 2), Page("kg", 4)));
            Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "BaseDecimals", "tdComponentPos", "ComponentPosID=54501"));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }

    // 100 ProductValuation (product page 1) under a change log with values for products (2000):
    // the change of the stock settings is logged with its fields (098's change log).
    [Fact]
    public void ProductValuationPageLogsItsChange()
    {
        var oClientInfo = goSession();
        // Log values go before their log rows, which are found by entity 2000 and record 54503.
        // The log setup for entity 2000 is removed as well, so it does not affect other tests.
        string[] asCleanUp = { "DELETE FROM tsChangeLogValues WHERE LogID IN (SELECT LogID FROM tsChangeLog WHERE EntityID=2000 AND RecordID=54503)",
            "DELETE FROM tsChangeLog WHERE EntityID=2000 AND RecordID=54503", "DELETE FROM tsChangeLogTables WHERE EntityID=2000",
            "DELETE FROM tdProductStockInfo WHERE ProductID=54503", "DELETE FROM tdProducts WHERE ProductID=54503" };
        Exec(oClientInfo, asCleanUp);
        // LogType 2 turns on logging with values for entity 2000. AllowNegative starts at 0 so the
        // save below is a real change.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, AllowNegative) VALUES (54503, 'P54B-3', 'Achse', 'Stk', 0)",
            "INSERT INTO tsChangeLogTables (EntityID, LogType) VALUES (2000, 2)");
        // The page carries its record ID in txtXmlMasterPageRecordID7. The purchase price uses a
        // decimal comma.
        string Page(int lAllowNegative) => "<DlgParams><txtXmlMasterPageRecordID7>54503</txtXmlMasterPageRecordID7><cboRevenueBase>5</cboRevenueBase>" +
            "<txtCalcPurchasePrice>7,5</txtCalcPurchasePrice><txtMainWarehouse>1</txtMainWarehouse><cboStockUnit>Stk</cboStockUnit><cboStockWithDrawalType>1</cboStockWithDrawalType>" +
            "<cboStockWithDrawalProcedure>0</cboStockWithDrawalProcedure><chkDivisionDependency>0</chkDivisionDependency><cboAllowNegative>" + lAllowNegative + "</cboAllowNegative></DlgParams>";
        try
        {
            // The page index 1 saves the stock settings. AllowNegative goes from 0 to -1, and the
            // log row with ChangeType 1 records the session's user and the new value.
            Assert.Equal("OK;54503", BaseEditPage.gsSave(moApp, "BaseProducts", 1, "54503", Page(0), Page(-1)));
            int lLogID = DataMethods.glGetDBValue(oClientInfo, "LogID", "tsChangeLog", "EntityID=2000 AND RecordID=54503 AND ChangeType=1");
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsChangeLog", "LogID=" + lLogID));
            Assert.Equal("-1", DataMethods.gsGetDBValue(oClientInfo, "ValueNew", "tsChangeLogValues", "LogID=" + lLogID + " AND FieldName='AllowNegative'"));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }

    // 102 ProductEKBatchCalc (server process) into price lists: a gross list takes the position
    // flagged PriceListPrice (cost 4 + 10 %), a net list the one flagged PriceListPriceNet (4); with
    // the scheme's sales unit flag a product priced per carton of 10 gets ten times; no scheme, no run.
    [Fact]
    public void PriceListCalculationTakesTheFlaggedPositions()
    {
        var oClientInfo = goSession();
        // Detail rows of the scheme go before the definition and the versions. Price entries go
        // before their lists.
        string[] asCleanUp = { "DELETE FROM tdPriceListProducts WHERE PriceListID IN (54511, 54512)", "DELETE FROM tdPriceLists WHERE PriceListID IN (54511, 54512)",
            "DELETE FROM tdCalculationDefinitionDetailDirectCost WHERE PosID=54511", "DELETE FROM tdCalculationDefinitionDetailIndirectCost WHERE PosID=54512",
            "DELETE FROM tdCalculationDefinitionDetailSum WHERE PosID=54513", "DELETE FROM tdCalculationDefinition WHERE SchemaID=54511",
            "DELETE FROM tdCalculationSchemeVersions WHERE SchemeID=54511", "DELETE FROM tdCostElementCostTypes WHERE CostElementID=54511",
            "DELETE FROM tdProductCostTypes WHERE CostTypeID=54511", "DELETE FROM tdCostTypes WHERE CostTypeID=54511",
            "DELETE FROM tdProductUnits WHERE ProductID=54512", "DELETE FROM tdProductStockInfo WHERE ProductID IN (54511, 54512)", Products };
        Exec(oClientInfo, asCleanUp);
        // Product 54511 has no price unit. Product 54512 is priced per Karton, and a Karton
        // converts to 10 of the base unit. Costs per unit are 4 and 6.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductGroup, ProductType, PriceBaseUnit) VALUES " +
                "(54511, 'P54B-11', 'Kupplung', 'Stk', 'Waren', 1, NULL), (54512, 'P54B-12', 'Dichtung', 'Stk', 'Waren', 1, 'Karton')",
            "INSERT INTO tdProductUnits (ProductID, Unit, UnitConversion, UnitDecimals) VALUES (54512, 'Karton', 10, 0)",
            "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (54511, 'Material 54b', -1)",
            "INSERT INTO tdProductCostTypes (ProductID, CostTypeID, CostValue) VALUES (54511, 54511, 4), (54512, 54511, 6)",
            "INSERT INTO tdCostElementCostTypes (CostElementID, CostTypeID) VALUES (54511, 54511)",
            "INSERT INTO tdCalculationSchemeVersions (SchemeID, VersionID, VersionDesc) VALUES (54511, 1, 'Standard')",
            "INSERT INTO tdCalculationDefinition (PosID, SchemaID, VersionID, PosIndex, PosType, PosDesc, OperatorType, PriceListPriceNet, PriceListPrice, UseSalesUnitAndPriceUnit) VALUES " +
                "(54511, 54511, 1, 1, 'DirectCost', 'Material', 1, -1, NULL, -1), (54512, 54511, 1, 2, 'IndirectCost', 'Gemeinkosten', 1, NULL, NULL, -1), " +
                "(54513, 54511, 1, 3, 'Sum', 'Listenpreis', 0, NULL, -1, -1)",
            "INSERT INTO tdCalculationDefinitionDetailDirectCost (PosID, CostElement) VALUES (54511, 54511)",
            "INSERT INTO tdCalculationDefinitionDetailIndirectCost (PosID, CostRate, RefPosID) VALUES (54512, 10, 54511)",
            "INSERT INTO tdCalculationDefinitionDetailSum (PosID, SumType) VALUES (54513, 1)",
            "INSERT INTO tdPriceLists (PriceListID, PriceListDesc, CurrUnit, PriceType) VALUES (54511, 'Brutto 54b', 'EUR', 1), (54512, 'Netto 54b', 'EUR', 0)");
        // Reads the price a run wrote for one list and product.
        decimal Price(int lList, int lProduct) => DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceListProducts", "PriceListID=" + lList + " AND ProductID=" + lProduct);
        try
        {
            // One run per list. "OK;2" means both products in the number range were calculated.
            foreach (int lList in new[] { 54511, 54512 })
                Assert.Equal("OK;2", msProcess("ProductEKBatchCalc", "<DlgParams><cboCalculationSchemeID>54511</cboCalculationSchemeID><cboVersionID>1</cboVersionID><txtPriceList>" +
                    lList + "</txtPriceList><txtProductFromExt>P54B-11</txtProductFromExt><txtProductToExt>P54B-12</txtProductToExt></DlgParams>"));
            // For 54511, the gross list gets 4 + 0.4 = 4.4 and the net list gets 4. For 54512, the
            // cost is 6 + 0.6 = 6.6 per piece, so a Karton of 10 gives 66 gross and 60 net.
            Assert.Equal(4.4m, Price(54511, 54511));
            Assert.Equal(66m, Price(54511, 54512));
            Assert.Equal(4m, Price(54512, 54511));
            Assert.Equal(60m, Price(54512, 54512));
            // Without cboCalculationSchemeID the process refuses to run.
            Assert.StartsWith("ERROR;Bitte wählen Sie das Kalkulationsschema aus.", msProcess("ProductEKBatchCalc", "<DlgParams><txtPriceList>54511</txtPriceList></DlgParams>"));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }

    // 117's PPSComponentUpdate (server process) exchanging a product in released bills as new
    // versions: 103 gives each a version of the version dimension (made on first use); the copies
    // hold the new product, the released originals the old; an exchange without its product is
    // refused.
    [Fact]
    public void BillUpdateMakesNewVersionsWithTheExchangedProduct()
    {
        var oClientInfo = goSession();
        // This records whether a version dimension type existed before the test. Finally removes
        // the version dimension only when this run created it.
        bool bVersionDimension = DataMethods.gbDBExists(oClientInfo, "DimensionTypeID", "tdDimensionTypes", "IsVersion=-1 AND DimensionTypeName='Version'");
        // Status 0 marks the new copies; the inserted originals have Status 1, released.
        string sCopies = "ComponentID IN (SELECT ComponentID FROM tdComponents WHERE ProductID IN (54521, 54524) AND Status=0)";
        // The copies' version values are deleted first, because their subquery reads tdComponents,
        // which the later statements empty. The wizard's stored pages are cleared as well.
        string[] asCleanUp = { "DELETE FROM tdDimensionValues WHERE ValueID IN (SELECT VersionID FROM tdComponents WHERE " + sCopies + ")",
            "DELETE FROM tdComponentPos WHERE ComponentID IN (SELECT ComponentID FROM tdComponents WHERE ProductID IN (54521, 54524))",
            "DELETE FROM tdComponents WHERE ProductID IN (54521, 54524)",
            "DELETE FROM tsClientValues WHERE ClientID='" + ClientID + "' AND ValueName LIKE 'Wizard_ComponentUpdateDatas_%'", Products };
        Exec(oClientInfo, asCleanUp);
        // Both released bills hold one position that references product 54522, the part to
        // exchange. Product 54523 is the replacement.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, Matchcode, BaseUnit) VALUES (54521, 'P54B-21', 'Pumpe A', 'Pumpe A', 'Stk'), " +
                "(54524, 'P54B-24', 'Pumpe B', 'Pumpe B', 'Stk'), (54522, 'P54B-22', 'Dichtung alt', 'Dichtung alt', 'Stk'), (54523, 'P54B-23', 'Dichtung neu', 'Dichtung neu', 'Stk')",
            "INSERT INTO tdComponents (ComponentID, DescriptionText, ComponentNumber, ProductID, VariantID, VersionID, Status) VALUES " +
                "(54521, 'Pumpe A', 'S54B-21', 54521, 0, 0, 1), (54522, 'Pumpe B', 'S54B-24', 54524, 0, 0, 1)",
            "INSERT INTO tdComponentPos (ComponentPosID, ComponentID, ParentID, PosIndex, ComponentPosTypeID, ReferenceKeyID, BaseQuantity, Quantity, BaseUnit, ComponentPosUnit) VALUES " +
                "(54521, 54521, 0, 1, 2, 54522, 1, 1, 'Stk', 'Stk'), (54522, 54522, 0, 1, 2, 54522, 2, 2, 'Stk', 'Stk')");
        // The process reads its settings from these per-client values, one per wizard page, rather
        // than from the request.
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_StartPage", "<DlgParams><txtProductIDFromExt>P54B-21</txtProductIDFromExt>" +
            "<txtProductIDToExt>P54B-24</txtProductIDToExt><chkReleasedVersion>-1</chkReleasedVersion></DlgParams>");
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_ActionPage", "<DlgParams><chkChangeProduct>-1</chkChangeProduct></DlgParams>");
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_RefreshComponentsPage", "<DlgParams><chkCreateNewComponentVersion>-1</chkCreateNewComponentVersion></DlgParams>");
        // The exchange page names only the outgoing product, which makes the configuration
        // incomplete.
        ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_ChangeProductPage", "<DlgParams><txtProductID_Out>54522</txtProductID_Out></DlgParams>");
        try
        {
            // The refused run creates no copies, so the two originals are still the only bills.
            Assert.StartsWith("ERROR;Für den Austausch der Artikel wurde eine unvollständige Konfiguration", msProcess("PPSComponentUpdate", ""));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdComponents", "ProductID IN (54521, 54524)"));
            ClientValues.gbSetClientValue(oClientInfo, "Wizard_ComponentUpdateDatas_ChangeProductPage", "<DlgParams><txtProductID_Out>54522</txtProductID_Out><txtProductID_In>54523</txtProductID_In></DlgParams>");
            // Once the incoming product is set, both bills get a copy. The copies reference 54523,
            // and the originals keep 54522.
            Assert.Equal("OK;2", msProcess("PPSComponentUpdate", ""));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdComponentPos", sCopies + " AND ReferenceKeyID=54523"));
            Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdComponentPos", "ComponentID IN (54521, 54522) AND ReferenceKeyID=54522"));
            // The copy's version value is followed through its dimension to the dimension type
            // flagged as version. The dimension must be described as Version-PPS.
            Assert.Equal("Version-PPS", DataMethods.gsGetDBValue(oClientInfo, "d.DimensionDesc", "tdComponents c INNER JOIN tdDimensionValues v ON c.VersionID=v.ValueID " +
                "INNER JOIN tdDimensions d ON v.DimensionID=d.DimensionID INNER JOIN tdDimensionTypes t ON d.DimensionType=t.DimensionTypeID", "t.IsVersion=-1 AND c.ProductID=54521 AND c.Status=0"));
        }
        finally
        {
            Exec(oClientInfo, asCleanUp);
            // The version dimension is removed only if it did not exist before the test, since
            // other data may use an existing one.
            if (!bVersionDimension)
                Exec(oClientInfo, "DELETE FROM tdDimensionValues WHERE DimensionID IN (SELECT DimensionID FROM tdDimensions WHERE DimensionName='Version' AND DimensionDesc='Version-PPS')",
                    "DELETE FROM tdDimensions WHERE DimensionName='Version' AND DimensionDesc='Version-PPS'", "DELETE FROM tdDimensionTypes WHERE IsVersion=-1 AND DimensionTypeName='Version'");
        }
    }

    // 120's proposal run (CreatePurchaseProposals) over all divisions: its batch says so; a product
    // with variants gets a proposal per variant below its reorder level, with the variant's quantity.
    [Fact]
    public void ProposalRunOverAllDivisionsProposesEachVariant()
    {
        var oClientInfo = goSession();
        string sProposals = "ProposalID IN (SELECT ProposalID FROM tdPurchaseProposals WHERE ProductID=54551)";
        // Batches are found through the proposals, so they are deleted first. The run's server
        // process lock is cleared as well, so a leftover lock cannot block the next start.
        string[] asCleanUp = { "DELETE FROM tdPurchaseProposalBatches WHERE BatchID IN (SELECT BatchID FROM tdPurchaseProposals WHERE ProductID=54551)",
            "DELETE FROM tdPurchaseProposalVariants WHERE " + sProposals, "DELETE FROM tdPurchaseProposals WHERE ProductID=54551",
            "DELETE FROM tdProductStockInfo WHERE ProductID=54551", "DELETE FROM tdProductSuppliers WHERE ProductID=54551", "DELETE FROM tdProductVariants WHERE ProductID=54551",
            "DELETE FROM tdProductDimensions WHERE ProductID=54551", "DELETE FROM tdDimensions WHERE DimensionID=54551", Products,
            "DELETE FROM tsClientSysLocks WHERE LockName='ServerProcess' AND LockObjectID='CreatePurchaseProposals'" };
        Exec(oClientInfo, asCleanUp);
        // The two variants have stock notification levels 10 and 5 and stocks of 4 and 1 in
        // division 0. Supplier 9661 is not created here and must already exist.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductType, PurchaseProposalType) VALUES (54551, 'P54B-51', 'Hemd', 'Stk', 0, 1)",
            "INSERT INTO tdDimensions (DimensionID, DimensionName, DimensionType, Mandetory) VALUES (54551, 'Größe 54b', 1, -1)",
            "INSERT INTO tdProductDimensions (ProductID, DimensionID) VALUES (54551, 54551)",
            "INSERT INTO tdProductVariants (VariantID, ProductID, VariantDesc, MainVariantID, StockNotification) VALUES (54551, 54551, 'M', 54551, 10), (54552, 54551, 'L', 54552, 5)",
            "INSERT INTO tdProductSuppliers (ProductID, SupplierID, Price) VALUES (54551, 9661, 12)",
            "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr, Stock) VALUES (54551, 54551, 0, 4), (54551, 54552, 0, 1)");
        try
        {
            // "OK;1" counts the single product in the range. chkAllDivisions -1 must be stored on
            // the batch as AllDivisions -1.
            Assert.Equal("OK;1", msProcess("CreatePurchaseProposals", "<DlgParams><txtDispositionTo>31.12.2036</txtDispositionTo><txtProductFromExt>P54B-51</txtProductFromExt>" +
                "<txtProductToExt>P54B-51</txtProductToExt><chkAllDivisions>-1</chkAllDivisions></DlgParams>"));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "b.AllDivisions", "tdPurchaseProposalBatches b INNER JOIN tdPurchaseProposals p ON b.BatchID=p.BatchID", "p.ProductID=54551"));
            // Each variant gets its shortfall: 10 - 4 = 6 for M and 5 - 1 = 4 for L.
            Assert.Equal(6m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdPurchaseProposalVariants", sProposals + " AND VariantID=54551"));
            Assert.Equal(4m, DataMethods.gcGetDBValue(oClientInfo, "Quantity", "tdPurchaseProposalVariants", sProposals + " AND VariantID=54552"));
        }
        finally { Exec(oClientInfo, asCleanUp); }
    }
}

// Mail jobs: a newsletter's coupon numbers (104) and the timer's sync of a whole
// mailbox, which takes a folder only when it is marked for synchronising (035 EWS, 110 IMAP).
[Collection("Mail")]
public class SchemaColumnMailJobsTests : IClassFixture<AspSystemTests.WebApp>
{
    readonly AspSystemTests.WebApp moApp;

    public SchemaColumnMailJobsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    static void Exec(ClientInfo oClientInfo, params string[] asSQL)
    {
        foreach (string sSQL in asSQL) DataMethods2.glDBExecute(oClientInfo, sSQL);
    }

    /// <summary>
    /// Mail contents are deleted first because they are found through the folder's mail infos.
    /// </summary>
    static void mRemoveFolder(ClientInfo oClientInfo, int lFolderID) =>
        Exec(oClientInfo, "DELETE FROM tdMailContents WHERE MailID IN (SELECT MailID FROM tdMailInfos WHERE FolderID=" + lFolderID + ")",
            "DELETE FROM tdMailInfos WHERE FolderID=" + lFolderID, "DELETE FROM tdMailFolderProperties WHERE MailFolderID=" + lFolderID,
            "DELETE FROM tdMailFolders WHERE MailFolderID=" + lFolderID);

    /// <summary>
    /// The folder is recreated from scratch, owned by ADM. asProperties holds name and value pairs,
    /// e.g. "SMTPPort", "25" sets one property.
    /// </summary>
    static void mFolder(ClientInfo oClientInfo, int lFolderID, string sType, int lSynchronize, params string[] asProperties)
    {
        mRemoveFolder(oClientInfo, lFolderID);
        Exec(oClientInfo, "INSERT INTO tdMailFolders(MailFolderID,MailFolderName,MailFolderType,Owner,ParentFolderID,Synchronize) VALUES (" + lFolderID + ",'F" + lFolderID + "','" + sType + "','ADM',0," + lSynchronize + ")");
        for (int i = 0; i < asProperties.Length; i += 2) FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, asProperties[i], asProperties[i + 1]);
    }

    // One tick of the timer service's mail sync; the folder's mails when its sync has ended.
    static int mlTimerSync(ClientInfo oClientInfo, int lFolderID)
    {
        // Writes a start time into the session cache for TimerService before the timer event is
        // raised.
        oClientInfo.oSessionCache.gbSetValue("TimerService", "Time", "Start", DateTime.Now.ToString());
        string sMsg = "";
        // The timer's before event starts the sync; sMsg receives any message.
        Assert.True(SysEvents.gbRaiseBeforeEvent(oClientInfo, "TimerService", "Timer", "<Params><DBName>enterprise</DBName></Params>", ref sMsg));
        Thread.Sleep(500);
        // Polls for up to 100 × 100 ms while SyncFolderInProgress is set; the sleeps around it
        // give the sync time to start and to finish writing.
        for (int i = 0; i < 100 && FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "SyncFolderInProgress"); i++) Thread.Sleep(100);
        Thread.Sleep(500);
        return DataMethods.glGetDBCount(oClientInfo, "tdMailInfos", "FolderID=" + lFolderID);
    }

    // 104 SendNewsletter (server process) of a newsletter with a coupon: each recipient's mail
    // carries a number of its own, which keeps its recipient; a coupon whose running number
    // outgrows its format stops the emission.
    [Fact]
    public void NewsletterGivesEachRecipientItsCouponNumber()
    {
        var oClientInfo = goSession();
        var colSent = new ConcurrentQueue<string>();
        // Port 0 lets the system pick a free port, which the outgoing folder reads back from
        // LocalEndpoint.
        var oSmtp = new TcpListener(IPAddress.Loopback, 0);
        oSmtp.Start();
        // Each message text msReceiveOne returns is queued. Any exception ends the loop silently.
        System.Threading.Tasks.Task.Run(() => { try { while (true) colSent.Enqueue(msReceiveOne(oSmtp)); } catch { } });
        string[] asCleanUp = { "DELETE FROM tdNewsletterJournal WHERE EmissionID IN (54531, 54532)", "DELETE FROM tdNewsletterEmissions WHERE EmissionID IN (54531, 54532)",
            "DELETE FROM tdNewsletter WHERE NewsletterID IN (54531, 54532)", "DELETE FROM tdCouponNumbers WHERE CouponID IN (54531, 54532)",
            "DELETE FROM tdCoupons WHERE CouponID IN (54531, 54532)", "DELETE FROM tdSalesContacts WHERE AddressID BETWEEN 54531 AND 54533",
            "DELETE FROM tdAddresses WHERE AddressID BETWEEN 54531 AND 54533" };
        Exec(oClientInfo, asCleanUp);
        mFolder(oClientInfo, 54531, "mfOutgoing", 0, "EMail", "news54b@127.0.0.1", "SMTPServer", "127.0.0.1", "SMTPPort", ((IPEndPoint)oSmtp.LocalEndpoint).Port.ToString());
        Exec(oClientInfo, "INSERT INTO tdAddresses (AddressID, Matchcode, Name1, EMail) VALUES (54531,'Berg 54b','Berg GmbH','berg54b@127.0.0.1'), " +
                "(54532,'Tal 54b','Tal KG','tal54b@127.0.0.1'), (54533,'Hof 54b','Hof OHG','hof54b@127.0.0.1')",
            "INSERT INTO tdCoupons (CouponID, NumberFormat, StartNumber, CouponValue) VALUES (54531, 'GS54-####', 1, 10), (54532, 'GS54X-##', 100, 10)",
            "INSERT INTO tdNewsletter (NewsletterID, NewsletterName, CouponID) VALUES (54531, 'Neues 54b', 54531), (54532, 'Aktion 54b', 54532)",
            "INSERT INTO tdNewsletterEmissions (EmissionID, NewsletterID, EMailSubject, SenderEMail, NewsletterText) VALUES " +
                "(54531, 54531, 'Neues 54b', 'news54b@127.0.0.1', '<p>Ihr Gutschein: $Gutscheinnummer$</p>'), (54532, 54532, 'Aktion 54b', 'news54b@127.0.0.1', '<p>$Gutscheinnummer$</p>')",
            "INSERT INTO tdNewsletterJournal (EmissionID, AddressID, ContactID, EMail) VALUES (54531,54531,0,'berg54b@127.0.0.1'), (54531,54532,0,'tal54b@127.0.0.1'), " +
                "(54532,54533,0,'hof54b@127.0.0.1')");
        string msSend(int lEmission) => moApp.sRequest("ServerProcess.aspx?ClientID=" + ClientID + "&Process=SendNewsletter&Params=" +
            Uri.EscapeDataString("<Params><Emission>" + lEmission + "</Emission></Params>"));
        try
        {
            // Two journal rows belong to emission 54531, so two mails are sent. The loop then
            // waits up to 10 s for both to arrive.
            Assert.Equal("OK;2", msSend(54531));
            for (int i = 0; i < 100 && colSent.Count < 2; i++) Thread.Sleep(100);
            foreach (string sAddress in new[] { "54531", "54532" })
            {
                string sNumber = DataMethods.gsGetDBValue(oClientInfo, "CouponNumber", "tdCouponNumbers", "CouponID=54531 AND SendAddressID=" + sAddress);
                Assert.StartsWith("GS54-000", sNumber);
                // The mail body is base64-encoded UTF-8, so the expected HTML is encoded the same
                // way. Exactly one received mail may carry each recipient's number.
                Assert.Single(colSent, s => s.Contains(Convert.ToBase64String(Encoding.UTF8.GetBytes("<p>Ihr Gutschein: " + sNumber + "</p>"))));
            }
            Assert.StartsWith("ERROR;Die laufende Nummer überschreitet die Format-Angabe.", msSend(54532));
            // The failed emission leaves its recipient unsent, with SendState 0.
            Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "SendState", "tdNewsletterJournal", "EmissionID=54532"));
        }
        finally
        {
            // Stopping the listener lets the receiving task end before the rows are removed.
            oSmtp.Stop();
            Exec(oClientInfo, asCleanUp);
            mRemoveFolder(oClientInfo, 54531);
        }
    }

    // 035's EWS sync by the timer, for a folder whose whole mailbox is synchronised: the folder
    // itself only when it is marked (Synchronize).
    [Fact]
    public void TimerSyncsAWholeExchangeMailboxOnlyIntoAMarkedFolder()
    {
        var oClientInfo = goSession();
        const int FolderID = 54541;
        var oService = new ExchangeService(ExchangeVersion.Exchange2013) { Url = new Uri("https://127.0.0.1/EWS/Exchange.asmx"), Credentials = new NetworkCredential("ews54b", "geheim54") };
        // The inbox is emptied with a hard delete so the sync count is exactly the one message
        // saved next.
        foreach (EmailMessage o in oService.FindItems(WellKnownFolderName.Inbox, null, new ItemView(100))) o.Delete(DeleteMode.HardDelete);
        string sMime = "From: Lieferant <lief54b@example.org>\r\nTo: ews54b@example.org\r\nSubject: Angebot 54b\r\nMessage-ID: <" + Guid.NewGuid().ToString("N") +
            "@example.org>\r\nMIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nText 54b\r\n";
        new EmailMessage(oService) { Subject = "Angebot 54b", MimeContent = new MimeContent("utf-8", Encoding.UTF8.GetBytes(sMime)) }.Save(WellKnownFolderName.Inbox);
        // The folder starts with Synchronize 0 but has whole-mailbox sync and auto sync on. The
        // first tick must therefore import nothing.
        mFolder(oClientInfo, FolderID, "mfEWS", 0, "Server", "https://127.0.0.1/EWS/Exchange.asmx", "User", "ews54b", "Password", "geheim54", "EwsFolderId", "Inbox",
            "SynchronEntireMailbox", "-1", "AutoSynchron", "-1");
        try
        {
            Assert.Equal(0, mlTimerSync(oClientInfo, FolderID));
            Exec(oClientInfo, "UPDATE tdMailFolders SET Synchronize=-1 WHERE MailFolderID=" + FolderID);
            // After Synchronize is set to -1, the next tick imports the one message.
            Assert.Equal(1, mlTimerSync(oClientInfo, FolderID));
            Assert.Equal("Angebot 54b", DataMethods.gsGetDBValue(oClientInfo, "Subject", "tdMailInfos", "FolderID=" + FolderID));
        }
        finally { mRemoveFolder(oClientInfo, FolderID); }
    }

    // 110's IMAP sync by the timer, likewise (the IMAP listener of ImapMailTests).
    [Fact]
    public void TimerSyncsAWholeImapMailboxOnlyIntoAMarkedFolder()
    {
        var oClientInfo = goSession();
        const int FolderID = 54561;
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        var colMessages = new List<string> { "From: Lieferant <lief54b@example.org>\r\nTo: imap54b@example.org\r\nSubject: Lieferschein 54b\r\nMessage-ID: <" +
            Guid.NewGuid().ToString("N") + "@example.org>\r\nMIME-Version: 1.0\r\nContent-Type: text/plain; charset=utf-8\r\n\r\nPost per IMAP\r\n" };
        // IsBackground keeps this serving thread from holding the test process open after the
        // tests end.
        new Thread(() => ImapMailTests.mServe(oListener, colMessages, "geheim54")) { IsBackground = true }.Start();
        mFolder(oClientInfo, FolderID, "mfIMAP", 0, "Server", "127.0.0.1", "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString(), "User", "imap54b",
            "Password", "geheim54", "ImapFolderName", "INBOX", "SynchronEntireMailbox", "-1", "AutoSynchron", "-1");
        try
        {
            Assert.Equal(0, mlTimerSync(oClientInfo, FolderID));
            Exec(oClientInfo, "UPDATE tdMailFolders SET Synchronize=-1 WHERE MailFolderID=" + FolderID);
            Assert.Equal(1, mlTimerSync(oClientInfo, FolderID));
            Assert.Equal("Lieferschein 54b", DataMethods.gsGetDBValue(oClientInfo, "Subject", "tdMailInfos", "FolderID=" + FolderID));
        }
        finally
        {
            // The folder rows are removed before the listener is stopped.
            mRemoveFolder(oClientInfo, FolderID);
            oListener.Stop();
        }
    }
}
