/*
 * Each test seeds rows under IDs from 54000 to 54499 and runs one job end to end. The job is a CMS
 * form post through the shared web app, a server process driven by mRun, an order print, a
 * SmartReport or a warehouse save. The test then reads what the job wrote. Each test deletes its
 * rows both before seeding and in a finally block, so a failed earlier run cannot leave a
 * duplicate key behind. The Remove strings are split on ';' and run one statement at a time
 * through Exec, so they must hold no semicolon inside a literal. Insert statements that do hold
 * one, such as the page size of the print form, are passed as separate arguments instead.
 */
using static TestSession;
using System;
using dorrador.FrontendSystem.AspReports;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Jobs of 028, 056, 066/069/072, 097 and 102 that work since the schema holds the columns
// their statements read and write. Records 54000-54499.
public class SchemaColumnJobsTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The web application fixture that xUnit creates once and passes to the test class; the CMS
    /// post and the warehouse save go through it.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    public SchemaColumnJobsTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    /// <summary>
    /// Runs the statements in the order given, so a deletion list must name dependent rows before
    /// the rows they refer to.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, params string[] asSql)
    {
        foreach (string sSql in asSql) DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>
    /// Drives a server process through its whole life: start it with the XML parameters, call
    /// gbProcessItems until it sets bEnd, then close it. Every step asserts success, and the
    /// session's error text is used as the message.
    /// </summary>
    static void mRun(ClientInfo oClientInfo, string sProcess, string sParams)
    {
        int lCount = 0, lItem = 0;
        bool bEnd = false;
        // Removes the process lock row for this process name first, so a lock left by a run that
        // broke off does not stop the start.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='" + sProcess + "'");
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, sProcess, sParams, ref lCount), oClientInfo.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oClientInfo, sProcess, ref bEnd, ref lItem), oClientInfo.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oClientInfo, sProcess, false));
    }

    // 028: the registration page of a site type with a lead description and source makes the
    // visitor's lead, created by the session's user.
    [Fact]
    public void CMSRegistrationMakesTheVisitorsLead()
    {
        var oClientInfo = goSession();
        // Leads and prospects are removed before the address they refer to, and the site-type rows
        // before the site type.
        const string Remove = "DELETE FROM tdLeads WHERE LeadSource=54001;DELETE FROM tdProspects WHERE AddressID IN (SELECT AddressID FROM tdAddresses WHERE Name1='Lead 54 AG');" +
            "DELETE FROM tdAddresses WHERE Name1='Lead 54 AG';DELETE FROM tdCMSSiteTypeCreateProspectFields WHERE SiteTypeID=54001;" +
            "DELETE FROM tdCMSSiteTypeCreateProspects WHERE SiteTypeID=54001;DELETE FROM tdCMSSites WHERE SiteID=54001;" +
            "DELETE FROM tdCMSLayouts WHERE LayoutID=54001;DELETE FROM tdCMSSiteTypes WHERE SiteTypeID=54001;DELETE FROM tdLeadSources WHERE SourceID=54001";
        Exec(oClientInfo, Remove.Split(';'));
        // Raises the lead counter in tsRecordIDs to at least 54000 and keeps any higher value,
        // through PostgreSQL's ON CONFLICT with GREATEST.
        Exec(oClientInfo, "INSERT INTO tsRecordIDs (TableName, MaxRecordID) VALUES ('tdLeads', 54000) ON CONFLICT (TableName) DO UPDATE SET MaxRecordID = GREATEST(tsRecordIDs.MaxRecordID, 54000)",
            "INSERT INTO tdLeadSources (SourceID, SourceDesc) VALUES (54001, 'Web 54')",
            "INSERT INTO tdCMSSiteTypes (SiteTypeID, SiteTypeDesc, SiteTypeClassID, AssemblyName, ClassName) VALUES (54001, 'Anfrage 54', 4, " +
            "'dorrador.BusinessTasks.CMS.CMSAddIn.CMSAddInProspects', 'dorrador.BusinessTasks.CMS.CMSAddIn.CMSAddInProspects.CreateProspects')",
            "INSERT INTO tdCMSLayouts (LayoutID, LayoutName, SiteTypeID, Design) VALUES (54001, 'Anfrage 54', 54001, '<DIV><INPUT NAME=\"txtProspectName1\"><INPUT NAME=\"txtProspectEMail\"></DIV>')",
            "INSERT INTO tdCMSSites (SiteID, SiteDesc, MainSiteGroupID, SiteTypeID, LayoutID) VALUES (54001, 'Anfrage 54', 1, 54001, 54001)",
            "INSERT INTO tdCMSSiteTypeCreateProspects (SiteTypeID, CreateProspect, ProspectGroup, ProspectSource, LeadDesc, LeadSource) VALUES (54001, -1, 'Web', 'CMS', 'Anfrage 54', 54001)",
            "INSERT INTO tdCMSSiteTypeCreateProspectFields (SiteTypeID, FieldName, Mandetory, FieldMessage) VALUES (54001, 'txtProspectName1', -1, 'Firma'), (54001, 'txtProspectEMail', -1, 'E-Mail')");
        try
        {
            // The body's FormSiteTypeClass4=54001 names the site type class 4 and the site type
            // seeded above. The two field names match the layout's inputs, which are both marked
            // mandatory. %40 is the encoded @ of the e-mail.
            moApp.sRequest("CMS/CMS.aspx?ClientID=" + ClientID + "&SiteID=54001&GroupID=1",
                "FormSiteTypeClass4=54001&cmdSaveProspect=OK&txtProspectName1=Lead+54+AG&txtProspectEMail=lead54%40example.org&txtCity=Basel", null,
                "application/x-www-form-urlencoded");
            // In form encoding "Lead+54+AG" arrives as "Lead 54 AG", the name the address is
            // looked up by; 0 means no address was made.
            int lAddressID = DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdAddresses", "Name1='Lead 54 AG'");
            Assert.NotEqual(0, lAddressID);
            // The lead is found by the seeded source, the description and the new address, and its
            // creator must be ADM.
            Assert.Equal("ADM", DataMethods.gsGetDBValue(oClientInfo, "CreationUser", "tdLeads", "LeadSource=54001 AND LeadDesc='Anfrage 54' AND AddressID=" + lAddressID));
        }
        finally
        {
            Exec(oClientInfo, Remove.Split(';'));
        }
    }

    // 056: the debit advice proposal's texts take the customer bank's comment for $6.
    [Fact]
    public void DebitAdviceTextTakesTheCustomerBanksComment()
    {
        var oClientInfo = goSession();
        // An ISO date is used for all SQL literals and dialog dates, so the open item falls due on
        // the day the proposal is run for.
        string sToday = DateTime.Today.ToString("yyyy-MM-dd");
        const string Remove = "DELETE FROM tdDebitAdviceBatchPos WHERE OpenItemID=54101;DELETE FROM tdOpenItemsDebtMain WHERE OpenItemID=54101;" +
            "DELETE FROM tdBankData WHERE BankDataID=54101;DELETE FROM tdCustomers WHERE CustomerID=54101;DELETE FROM tdAddresses WHERE AddressID=54101;" +
            "DELETE FROM tdCollectionTypes WHERE CollectionTypeID='LS54'";
        Exec(oClientInfo, Remove.Split(';'));
        // The collection type allows debit advice, and the bank row is the customer's default
        // collecting bank with a SEPA mandate dated today. The open item of 119 is due today in
        // the session's division.
        Exec(oClientInfo, "INSERT INTO tdCollectionTypes (CollectionTypeID, DebitAdviceAllowed) VALUES ('LS54', -1)",
            "INSERT INTO tdAddresses (AddressID, Name1) VALUES (54101, 'Kunde 54')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID) VALUES (54101, 'K-54101', 54101)",
            "INSERT INTO tdBankData (BankDataID, CustomerID, BankIBAN, BankBIC, SEPAMandat, SEPADate, BankCollection, DefaultBank, SEPASequenceType, BankAccountOwner, Comment) " +
            "VALUES (54101, 54101, 'DE02120300000000202051', 'BYLADEM1001', 'M-54', '" + sToday + "', -1, -1, 2, 'Kunde 54', 'Vertrag 54')",
            "INSERT INTO tdOpenItemsDebtMain (OpenItemID, OpenItemNr, CustomerID, AddressID, DivisionNr, CurrUnit, CollectionType, DueDate, SumInvoiced, SumInvoicedInternal) " +
            "VALUES (54101, 'RE-54101', 54101, 54101, " + oClientInfo.oClientProperties.lDivisionNr + ", 'EUR', 'LS54', '" + sToday + "', 119, 119)");
        // lBatchID is declared outside the try block so that the finally block can delete the
        // batch the run made.
        int lBatchID = 0;
        try
        {
            // The customer range runs from K-54101 to K-54101, so only the seeded customer is
            // taken. The description template holds $1 and $6.
            mRun(oClientInfo, "CreateDebitAdviceProposal", "<Params><txtCustomerFromExt>K-54101</txtCustomerFromExt><txtCustomerToExt>K-54101</txtCustomerToExt>" +
                "<txtDueDate>" + sToday + "</txtDueDate><txtBookingDate>" + sToday + "</txtBookingDate><txtDebitAdviceDesc>Rechnung $1 ($6)</txtDebitAdviceDesc>" +
                "<cboSEPASequenceType>2</cboSEPASequenceType></Params>");
            // The batch number is read from the position, since the process picks it.
            lBatchID = DataMethods.glGetDBValue(oClientInfo, "BatchID", "tdDebitAdviceBatchPos", "OpenItemID=54101");
            // $1 becomes the open item number RE-54101 and $6 the bank's comment "Vertrag 54".
            Assert.Equal("Rechnung RE-54101 (Vertrag 54)", DataMethods.gsGetDBValue(oClientInfo, "DebitAdviceDesc", "tdDebitAdviceBatchPos", "OpenItemID=54101"));
        }
        finally
        {
            // The first list removes the seeded rows; the second removes the positions and the
            // header of the batch the run made.
            Exec(oClientInfo, Remove.Split(';'));
            Exec(oClientInfo, "DELETE FROM tdDebitAdviceBatchPos WHERE BatchID=" + lBatchID, "DELETE FROM tdDebitAdviceBatches WHERE BatchID=" + lBatchID);
        }
    }

    // 102: the purchase price batch calculates a product with a scheme of its own by that scheme
    // (50 % overhead) where the dialog gives it precedence, the other by the dialog's (10 %).
    [Fact]
    public void PurchasePriceBatchTakesTheProductsOwnScheme()
    {
        var oClientInfo = goSession();
        const string Remove = "DELETE FROM tdCalculationDefinitionDetailDirectCost WHERE PosID IN (54201,54211);DELETE FROM tdCalculationDefinitionDetailIndirectCost WHERE PosID IN (54202,54212);" +
            "DELETE FROM tdCalculationDefinitionDetailSum WHERE PosID IN (54203,54213);DELETE FROM tdCalculationDefinition WHERE SchemaID IN (54201,54202);" +
            "DELETE FROM tdCalculationSchemeVersions WHERE SchemeID IN (54201,54202);DELETE FROM tdCostElementCostTypes WHERE CostElementID=54201;" +
            "DELETE FROM tdProductCostTypes WHERE ProductID IN (54201,54202);DELETE FROM tdCostTypes WHERE CostTypeID=54201;" +
            "DELETE FROM tdProductStockInfo WHERE ProductID IN (54201,54202);DELETE FROM tdProducts WHERE ProductID IN (54201,54202)";
        Exec(oClientInfo, Remove.Split(';'));
        // Product 54201 names scheme 54202 as its own, and 54202 names none (0). Both carry 10 of
        // the same per-unit cost type.
        Exec(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, Name1, BaseUnit, ProductGroup, ProductType, CalculationScheme) VALUES " +
            "(54201, 'P-54201', 'Blech 54 A', 'Stk', 'Waren', 1, 54202), (54202, 'P-54202', 'Blech 54 B', 'Stk', 'Waren', 1, 0)",
            "INSERT INTO tdProductStockInfo (ProductID, VariantID, DivisionNr) VALUES (54201, 0, " + oClientInfo.oClientProperties.lDivisionNr + "), (54202, 0, " + oClientInfo.oClientProperties.lDivisionNr + ")",
            "INSERT INTO tdCostTypes (CostTypeID, CostTypeDesc, IsCostPerUnit) VALUES (54201, 'Material 54', -1)",
            "INSERT INTO tdProductCostTypes (ProductID, CostTypeID, CostValue) VALUES (54201, 54201, 10), (54202, 54201, 10)",
            "INSERT INTO tdCostElementCostTypes (CostElementID, CostTypeID) VALUES (54201, 54201)",
            "INSERT INTO tdCalculationSchemeVersions (SchemeID, VersionID, VersionDesc) VALUES (54201, 1, 'Standard'), (54202, 1, 'Standard')",
            "INSERT INTO tdCalculationDefinition (PosID, SchemaID, VersionID, PosIndex, PosType, PosDesc, OperatorType, CalcEK1) VALUES " +
            "(54201, 54201, 1, 1, 'DirectCost', 'Material', 1, 0), (54202, 54201, 1, 2, 'IndirectCost', 'GK', 1, 0), (54203, 54201, 1, 3, 'Sum', 'EK', 0, -1), " +
            "(54211, 54202, 1, 1, 'DirectCost', 'Material', 1, 0), (54212, 54202, 1, 2, 'IndirectCost', 'GK', 1, 0), (54213, 54202, 1, 3, 'Sum', 'EK', 0, -1)",
            "INSERT INTO tdCalculationDefinitionDetailDirectCost (PosID, CostElement) VALUES (54201, 54201), (54211, 54201)",
            "INSERT INTO tdCalculationDefinitionDetailIndirectCost (PosID, CostRate, RefPosID) VALUES (54202, 10, 54201), (54212, 50, 54211)",
            "INSERT INTO tdCalculationDefinitionDetailSum (PosID, SumType) VALUES (54203, 1), (54213, 1)");
        try
        {
            // The dialog picks scheme 54201 version 1 and gives a product's own scheme precedence;
            // the product range covers both products.
            mRun(oClientInfo, "ProductEKBatchCalc", "<DlgParams><chkCalcEK>-1</chkCalcEK><chkProductSchemePrecedence>-1</chkProductSchemePrecedence>" +
                "<cboCalculationSchemeID>54201</cboCalculationSchemeID><cboVersionID>1</cboVersionID><txtProductFromExt>P-54201</txtProductFromExt><txtProductToExt>P-54202</txtProductToExt></DlgParams>");
            // Product 54201 uses its own scheme 54202: 10 + 50 % of 10 = 15.
            Assert.Equal(15m, DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=54201"));
            // Product 54202 has no scheme of its own and uses the dialog's 54201: 10 + 10 % of 10
            // = 11.
            Assert.Equal(11m, DataMethods.gcGetDBValue(oClientInfo, "CalcPurchasePrice", "tdProductStockInfo", "ProductID=54202"));
        }
        finally
        {
            Exec(oClientInfo, Remove.Split(';'));
        }
    }

    // Invoice 54301 (order type 54301, a financial type without valuta date) of user U54 for a customer
    // of taxation 1, with payment condition 54301 and a position of cable 2600011 in two variants,
    // the red one with the customer's own number.
    const string RemoveOrder = "DELETE FROM tdSalesOrderPosVariants WHERE OrderPosID=54301;DELETE FROM tdSalesOrderPos WHERE OrderID=54301;" +
        "DELETE FROM tdSalesOrderPayments WHERE OrderID=54301;DELETE FROM tdSalesOrderTaxes WHERE OrderID=54301;DELETE FROM tdSalesOrders WHERE OrderID=54301;" +
        "DELETE FROM tdSalesOrderTypes WHERE OrderType=54301;DELETE FROM tdPaymentConditions WHERE ConditionID=54301;" +
        "DELETE FROM tdProductCustomerVariants WHERE CustomerID=54301;DELETE FROM tdCustomers WHERE CustomerID=54301;DELETE FROM tdAddresses WHERE AddressID=54301;" +
        "DELETE FROM tdTaxBusinessPartners WHERE TaxID=1;UPDATE tdTaxKeys SET PrintText=NULL WHERE TaxKey=1;DELETE FROM tsUsers WHERE UserInitials='U54';" +
        "DELETE FROM tdPrintFormsMemberContent WHERE MemberID BETWEEN 5430101 AND 5430103;DELETE FROM tdPrintFormsSettings WHERE FormID=54301;" +
        "DELETE FROM tdPrintFormMembers WHERE MemberID BETWEEN 5430101 AND 5430103;DELETE FROM tdPrintForms WHERE FormID=54301;" +
        "DELETE FROM tdSmartReportFieldProperties WHERE FieldID BETWEEN 54301 AND 54303;DELETE FROM tdSmartReportFields WHERE FieldID BETWEEN 54301 AND 54303;" +
        "DELETE FROM tdSmartReportSections WHERE ReportID=54301;DELETE FROM tdSmartReportPageSettings WHERE ReportID=54301;DELETE FROM tdSmartReports WHERE ReportID=54301";

    /// <summary>
    /// Clears and then seeds the invoice shared by the two print tests. Its figures agree with each
    /// other: 4 units at 10 give a turnover of 40, split into variants of 3 and 1. Tax is 19 % of
    /// 40, which is 7.6, and the payment is 40 + 7.6 = 47.6.
    /// </summary>
    static void mSetInvoice(ClientInfo oClientInfo)
    {
        Exec(oClientInfo, RemoveOrder.Split(';'));
        // Tax key 1 is an existing row that only gets a print text here, and RemoveOrder sets that
        // text back to NULL. The user's phone, fax and title are what the print and report tests
        // look for.
        Exec(oClientInfo, "INSERT INTO tsUsers (UserInitials, UserName, UserDesc, UserTelephone, UserFax, UserAddrTitle) VALUES ('U54', 'U54', 'Benutzer 54', '+49 30 54000', '+49 30 54001', 'Dr.')",
            "UPDATE tdTaxKeys SET PrintText='Steuertext 54' WHERE TaxKey=1",
            "INSERT INTO tdTaxBusinessPartners (TaxID, TaxDesc, SalesTax, PrintText) VALUES (1, 'Inland', -1, 'Steuerpflichtig nach UStG 54')",
            "INSERT INTO tdAddresses (AddressID, Name1, Language) VALUES (54301, 'Kunde 54', 'D')",
            "INSERT INTO tdCustomers (CustomerID, CustomerNumber, AddressID, Taxation) VALUES (54301, 'K-54301', 54301, 1)",
            "INSERT INTO tdProductCustomerVariants (CustomerID, ProductID, VariantID, CustomerVariantDesc, CustomerPurchaseNumber) VALUES (54301, 2600011, 2600021, 'Kabel rot', 'KA-54-ROT')",
            "INSERT INTO tdPaymentConditions (ConditionID, ConditionDesc, PaymentTarget, PrintText) VALUES (54301, '14 Tage 54', 14, 'Zahlbar binnen 14 Tagen 54')",
            "INSERT INTO tdSalesOrderTypes (OrderType, TypeDesc, TypeInitials, Fincancials, DirectPayment, NoValutaDatePrint) VALUES (54301, 'Rechnung 54', 'R54', -1, 0, -1)",
            "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, CustomerNumber, AddressID, Name1, OrderDate, CurrUnit, Language, OrderState, UserName, Taxation, PaymentConditions) " +
            "VALUES (54301, 'R54-1', 54301, 54301, 'K-54301', 54301, 'Kunde 54', '2026-05-04', 'EUR', 'D', 1, 'U54', 1, 54301)",
            "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, ProductID, Quantity, PosIndex, PosType, ProductNumber, Name1, Unit, Price, Turnover, TaxKey, HasVariants) " +
            "VALUES (54301, 54301, 2600011, 4, 1, 1, 'P-26011', 'Kabel', 'Stk', 10, 40, 1, -1)",
            "INSERT INTO tdSalesOrderPosVariants (OrderPosID, VariantID, Quantity) VALUES (54301, 2600021, 3), (54301, 2600022, 1)",
            "INSERT INTO tdSalesOrderPayments (OrderID, PaymentID, ConditionID, PaymentCondition, PaymentTarget, IsDefault, PaymentAmount, PaymentSum) VALUES (54301, 1, 54301, 54301, 14, -1, 47.6, 47.6)",
            "INSERT INTO tdSalesOrderTaxes (OrderID, TaxKey, TaxRate, TaxBase, TaxValue) VALUES (54301, 1, 19, 40, 7.6)");
    }

    // 066's form codes (the user's phone and fax, the taxation's and the tax key's print texts) with
    // 072's payment print text and the variants' customer number.
    [Fact]
    public void InvoiceFormPrintsUserTaxPaymentAndCustomerVariantTexts()
    {
        var oClientInfo = goSession();
        mSetInvoice(oClientInfo);
        // The form has three parts: a header with the user's phone and fax, the taxation paragraph
        // and the payment info; a position part with name and variants; and a tax part with the
        // tax key's print text.
        Exec(oClientInfo, "INSERT INTO tdPrintForms (FormID, FormDesc, PageSize, Margins, Params) VALUES (54301, 'Rechnung 54', 'A4;21;29,7', '2;1,5;1;1;cm', '')",
            "INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc) VALUES (5430101, 4, 'Kopf'), (5430102, 99, 'Positionen'), (5430103, 100, 'Steuern')",
            "INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence) VALUES (54301, 5430101, 1), (54301, 5430102, 2), (54301, 5430103, 3)",
            "INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, ActionID, ActionText, Params) VALUES " +
            "(5430101, 1, 1, 101, 'Tel. $USERTELEPHONE$ Fax $USERFAX$', 'ColWidth:100;RowHeight:0,5;'), (5430101, 2, 1, 101, '$USTGPARAGRAPH$', 'ColWidth:100;RowHeight:0,5;'), " +
            "(5430101, 3, 1, 101, '$INFOPAYMENT$', 'ColWidth:100;RowHeight:0,5;'), (5430102, 1, 1, 101, '$NAME1$ $VARIANTS$', 'ColWidth:100;RowHeight:0,5;'), " +
            "(5430103, 1, 1, 101, '$TAXPRINTTEXT$', 'ColWidth:100;RowHeight:0,5;')");
        try
        {
            // The HTML of the order rendered with form 54301; its text comes from the string part
            // of the result.
            string sHtml = dorrador.FrontendApp.Print.DataFunctions.gfsGetOrderHTML(oClientInfo, 54301, 54301, "Sales", false, 100, 0, 0, 0, 0).sString;
            // Each assertion below matches one placeholder of the form to its seeded text.
            Assert.Contains("Tel. +49 30 54000 Fax +49 30 54001", sHtml);
            Assert.Contains("Steuerpflichtig nach UStG 54", sHtml);
            Assert.Contains("Steuertext 54", sHtml);
            Assert.Contains("Zahlbar binnen 14 Tagen 54", sHtml);
            // KA-54-ROT is the customer's own number for variant 2600021 of the product, so it can
            // only come through $VARIANTS$.
            Assert.Contains("KA-54-ROT", sHtml);
        }
        finally
        {
            Exec(oClientInfo, RemoveOrder.Split(';'));
        }
    }

    // 069's SmartReport fields of the same invoice: the user's title, the taxation's paragraph with
    // the tax key's text.
    [Fact]
    public void SmartReportFieldsGiveUserTitleAndTaxationText()
    {
        var oClientInfo = goSession();
        mSetInvoice(oClientInfo);
        // The report has a header section with two fields bound to cf_usertitle and
        // cf_ustgparagraph, and a section whose main data source is the sales order.
        Exec(oClientInfo, "INSERT INTO tdSmartReports (ReportID, ReportDesc, ReportWidth, ReportHeight, ReportName) VALUES (54301, 'Rechnung 54', 210, 297, 'Invoice54')",
            "INSERT INTO tdSmartReportPageSettings (ReportID, BorderRight, BorderLeft, BorderTop, BorderBottom, FontFamily, FontSize) VALUES (54301, 10, 10, 10, 10, 'Arial', '10pt')",
            "INSERT INTO tdSmartReportSections (SectionID, ReportID, SectionDesc, SectionHeight, PosIndex, SectionType, ParentSectionID, DataSource, IsMainDataSource, GUID) VALUES " +
            "(54301, 54301, 'Kopf', 20, 1, 1, 0, NULL, 0, 'sr-54301'), (54302, 54301, 'Auftrag', 0, 2, 5, 0, '4;SalesOrder', -1, 'sr-54302')",
            "INSERT INTO tdSmartReportFields (FieldID, SectionID, FieldType, FieldTop, FieldLeft, FieldWidth, FieldHeight, FieldDesc) VALUES " +
            "(54301, 54301, 2, 0, 0, 60, 6, 'Titel'), (54302, 54301, 2, 8, 0, 150, 6, 'UStG')",
            "INSERT INTO tdSmartReportFieldProperties (FieldID, PropertyName, PropertyValue) VALUES (54301, 'DataField', 'cf_usertitle'), (54302, 'DataField', 'cf_ustgparagraph')");
        try
        {
            var oReport = new SmartReport();
            Assert.True(oReport.bInitReport(oClientInfo, 54301, false));
            // Passes the order ID as a fixed parameter to all sections, so that the data source
            // loads order 54301 before the HTML is built.
            SmartReportFunctions.gbSetFixParamForAllSections(oClientInfo, oReport, "txtOrderID", "54301");
            string sHtml = oReport.gsGetHTML();
            // "Dr." is the UserAddrTitle of the order's user U54.
            Assert.Contains("Dr.", sHtml);
            // Both the taxation's paragraph and the tax key's text are expected from the single
            // cf_ustgparagraph field.
            Assert.Contains("Steuerpflichtig nach UStG 54", sHtml);
            Assert.Contains("Steuertext 54", sHtml);
        }
        finally
        {
            Exec(oClientInfo, RemoveOrder.Split(';'));
        }
    }

    // 097: a warehouse saved inactive makes its sub-warehouses inactive too (general property
    // SetSubWarehousesInActive); General stores its own flag.
    [Fact]
    public void InactiveWarehouseMakesItsSubWarehousesInactive()
    {
        var oClientInfo = goSession();
        const string Remove = "DELETE FROM tdWarehouses WHERE WarehouseID IN (54401,54402)";
        Exec(oClientInfo, Remove);
        // Warehouse 54402 has 54401 as both its parent and its main parent.
        Exec(oClientInfo, "INSERT INTO tdWarehouses (WarehouseID, WarehouseDesc, MainParentID, ParentID, WarehouseType) VALUES (54401, 'Halle 54', 0, 0, 1), (54402, 'Regal 54', 54401, 54401, 1)");
        // The property is set before the save and cleared in the finally block, so other tests do
        // not see it.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "SetSubWarehousesInActive", -1);
        try
        {
            // The two value sets differ only in chkInActive, which goes from 0 to -1. The save
            // must answer OK with the record ID.
            Assert.Equal("OK;54401", BaseEditPage.gsSave(moApp, "Warehouses", 0, "54401",
                "<Values><txtWarehouseDesc>Halle 54</txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType><chkInActive>0</chkInActive></Values>",
                "<Values><txtWarehouseDesc>Halle 54</txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType><chkInActive>-1</chkInActive></Values>"));
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "InActive", "tdWarehouses", "WarehouseID=54401"));
            // The sub-warehouse was never saved itself, so -1 here can only come from its parent's
            // save.
            Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "InActive", "tdWarehouses", "WarehouseID=54402"));
        }
        finally
        {
            Exec(oClientInfo, Remove);
            GeneralProperties.gbClearGeneralProperty(oClientInfo, "SetSubWarehousesInActive");
        }
    }
}
