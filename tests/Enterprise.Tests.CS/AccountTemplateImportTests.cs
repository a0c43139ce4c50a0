/*
 * Imports one account template into the session's division, then imports it again, and checks the
 * rows written and what a second import does to an account that already exists. Before the first
 * import, the test deletes everything that template keys 2901 and 2902, tax key 29 and the padded
 * account numbers could have left behind. It then inserts template 2901's account, booking,
 * default and tax rows, so a rerun starts from the same state.
 */
using dorrador.BusinessTasks.Accounting.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;
using static TestSession;

// 058's chart-of-accounts import: a template's accounts (numbers padded to the length
// asked for), booking and tax accounts into the division, default accounts under division 0; an existing account is only
// changed when overwriting; a template without accounts is refused.
[Collection("Accounting")]
public class AccountTemplateImportTests
{
    [Fact]
    public void TemplateIsImportedIntoTheDivisionsAccounts()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // Template 2902's rows are deleted but none are inserted for it, so it is left without
        // accounts for the last assertion; template 2901's revenue account 2902 carries tax code
        // 29 and the tax row names 2902 as its impersonal account and 2901 as its tax account.
        foreach (string sSql in new[] {
            "DELETE FROM tdImpersonalAccounts WHERE AccountNumber IN ('290100','290200')", "DELETE FROM tdBookingAccounts WHERE AccountName='Bank29'",
            "DELETE FROM tdBookingDefaultAccounts WHERE TaxKey=29", "DELETE FROM tdTaxAccounts WHERE TaxKey=29",
            "DELETE FROM tsAccountTemplateAccounts WHERE TemplateID IN (2901,2902)", "DELETE FROM tsAccountTemplateBookingAccounts WHERE TemplateID=2901",
            "DELETE FROM tsAccountTemplateDefaultAccounts WHERE TemplateID=2901", "DELETE FROM tsAccountTemplateTaxAccounts WHERE TemplateID=2901",
            "INSERT INTO tsAccountTemplateAccounts (TemplateID, AccountNumber, AccountDesc, DatevAccount, AccountType, TaxCode, CurrUnit) VALUES " +
            "(2901, '2901', 'Bank 29', '2901', 1, NULL, 'EUR'), (2901, '2902', 'Erlöse 29', '2902', 3, 29, 'EUR')",
            "INSERT INTO tsAccountTemplateBookingAccounts (TemplateID, AccountName, AccountNumber) VALUES (2901, 'Bank29', '2901')",
            "INSERT INTO tsAccountTemplateDefaultAccounts (TemplateID, TaxKey, SalesRevenueAccount) VALUES (2901, 29, '2902')",
            "INSERT INTO tsAccountTemplateTaxAccounts (TemplateID, TaxKey, SalesTax, ImpersonalAccount, TaxAccount, AccountTemplate) VALUES (2901, 29, 1, '2902', '2901', 'SKR29')" })
            DataMethods2.glDBExecute(oClientInfo, sSql);

        // The last argument, 6, is the padded length: '2901' becomes '290100' and '2902' becomes
        // '290200', which are the numbers the lookups below search for; the error text is shown if
        // the import fails.
        Assert.True(AccountTemplates.gbImportAccountTemplate(oClientInfo, 2901, false, false, 6), oClientInfo.oErrors.sErrText());
        string sDivision = " AND DivisionNr=" + lDivision;
        int lBank = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber='290100'" + sDivision);
        int lRevenue = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", "AccountNumber='290200'" + sDivision);
        Assert.NotEqual(0, lBank);
        Assert.Equal(29, DataMethods.glGetDBValue(oClientInfo, "TaxCode", "tdImpersonalAccounts", "AccountID=" + lRevenue));
        // The booking account 'Bank29' must point to the ID of the padded account 290100, not hold
        // the template's number 2901.
        Assert.Equal(lBank, DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountID", "tdBookingAccounts", "AccountName='Bank29'" + sDivision));
        // The default account is looked up under division 0, not the session's division, and must
        // hold the ID of the imported revenue account.
        Assert.Equal(lRevenue, DataMethods.glGetDBValue(oClientInfo, "SalesRevenueAccount", "tdBookingDefaultAccounts", "TaxKey=29 AND DivisionNr=0"));
        Assert.Equal(lBank, DataMethods.glGetDBValue(oClientInfo, "TaxAccount", "tdTaxAccounts", "TaxKey=29 AND SalesTax=1" + sDivision));
        // After the import, the current account template read back is 2901.
        Assert.Equal(2901, AccountTemplates.glGetCurrentAccountTemplate(oClientInfo, false));

        // A second import keeps the existing account unless it overwrites.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tsAccountTemplateAccounts SET AccountDesc='Hausbank 29' WHERE TemplateID=2901 AND AccountNumber='2901'");
        // The third argument is false here, so the changed description 'Hausbank 29' must not
        // reach the account already imported.
        Assert.True(AccountTemplates.gbImportAccountTemplate(oClientInfo, 2901, false, false, 6));
        Assert.Equal("Bank 29", DataMethods.gsGetDBValue(oClientInfo, "AccountDesc", "tdImpersonalAccounts", "AccountID=" + lBank));
        Assert.True(AccountTemplates.gbImportAccountTemplate(oClientInfo, 2901, true, false, 6));
        Assert.Equal("Hausbank 29", DataMethods.gsGetDBValue(oClientInfo, "AccountDesc", "tdImpersonalAccounts", "AccountID=" + lBank));
        // Counting without a division filter shows that the three imports left a single row with
        // number 290100, not one row per import.
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdImpersonalAccounts", "AccountNumber='290100'"));

        Assert.False(AccountTemplates.gbImportAccountTemplate(oClientInfo, 2902, false, false, 6));
        Assert.Contains("Keine Konten", oClientInfo.oErrors.sErrText());
    }
}
