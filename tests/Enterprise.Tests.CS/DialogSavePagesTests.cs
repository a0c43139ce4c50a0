/*
 * Drives the dialog save of BaseEditPage through a web app shared by the whole class and then
 * checks what the database holds. Each test first deletes rows left over from an earlier run and
 * inserts any fixed source rows it needs. It posts page values through gsSaved, which expects an
 * OK answer and returns the record ID, or through mRefused, which expects an ERROR answer with a
 * given text fragment. It then reads stored columns back through DataMethods and deletes what it
 * made. Text values carry a "35" marker so the LIKE patterns in cleanup match only the test's own
 * rows.
 */
using static TestSession;
using System;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// The dialog saves of 098 BaseUpdateData.gbBaseUpdate posted to web/BaseEditMain.aspx (web/ run by
// web/host, as AspSystemTests does, with the table definitions web/ie50 ships): each page on new
// records (the answer is the new ID) and once refused, the checks and copies its plug-ins add to the
// General save, all inside one transaction.
public class DialogSavePagesTests : IClassFixture<AspSystemTests.WebApp>
{
    /// <summary>
    /// The running web app that every save goes to; every test in the class shares this one
    /// instance.
    /// </summary>
    readonly AspSystemTests.WebApp moApp;

    /// <summary>
    /// xUnit builds the WebApp fixture once for the class, through IClassFixture, and passes the
    /// same object to each test instance it creates.
    /// </summary>
    public DialogSavePagesTests(AspSystemTests.WebApp oApp)
    {
        moApp = oApp;
    }

    // The page's answer to a save: OK;<record ID> or ERROR;<texts>.
    string msAnswer(string sEdit, string sValues, string sRecordID = "", string sOrig = "", string sCopySourceID = "", int lPage = 0)
    {
        // The page index moves ahead of the record ID here, so the order of gsSave's arguments is
        // not msAnswer's parameter order. Callers name lPage and sCopySourceID to avoid mixing
        // them up. The answer comes back unchanged, so callers check its OK or ERROR prefix
        // themselves.
        return BaseEditPage.gsSave(moApp, sEdit, lPage, sRecordID, sOrig, sValues, sCopySourceID);
    }

    // A save of the page's values (in DlgParams) that the page answers with the record's ID.
    string gsSaved(string sEdit, string sValues, string sRecordID = "", string sOrig = "", string sCopySourceID = "", int lPage = 0)
    {
        // Values are wrapped in a DlgParams element, and the original values are wrapped only when
        // any are given. An empty sOrig stays an empty string rather than becoming an empty
        // DlgParams element, and that is how a save is posted as a new record.
        string sAnswer = msAnswer(sEdit, "<DlgParams>" + sValues + "</DlgParams>", sRecordID, sOrig == "" ? "" : "<DlgParams>" + sOrig + "</DlgParams>", sCopySourceID, lPage);
        Assert.StartsWith("OK;", sAnswer);
        // Together with the StartsWith check above, this makes sure an ID follows the prefix, so a
        // bare OK answer fails here and not later in a query built from an empty ID.
        Assert.NotEqual("OK;", sAnswer);
        // Strips the three characters of "OK;". For example, the answer "OK;3500002" returns
        // "3500002". Callers paste that straight into WHERE clauses, so it must be the record's
        // key as the table stores it.
        return sAnswer.Substring(3);
    }

    void mRefused(string sMessage, string sEdit, string sValues, string sRecordID = "", string sOrig = "", int lPage = 0)
    {
        // Built the same way as in gsSaved, but always with no copy source, so a refusal is only
        // ever tested on a plain new or edited record.
        string sAnswer = msAnswer(sEdit, "<DlgParams>" + sValues + "</DlgParams>", sRecordID, sOrig == "" ? "" : "<DlgParams>" + sOrig + "</DlgParams>", "", lPage);
        Assert.StartsWith("ERROR;", sAnswer);
        // Only a fragment of the answer is matched, such as "Missing;" followed by a field name,
        // so the rest of the error text can change without breaking the tests.
        Assert.Contains(sMessage, sAnswer);
    }

    static int glCount(ClientInfo oClientInfo, string sTable, string sWhere)
    {
        // Passes COUNT(*) as the field expression of a plain value lookup, so the count comes back
        // as the looked-up value for the rows that sWhere selects.
        return DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", sTable, sWhere);
    }

    // An edit name no row names is refused; a plug-in that refuses after the General save (a
    // SmartReport copied from a report that does not exist) leaves no record and is named.
    [Fact]
    public void AnUnknownEditAndARefusedSaveLeaveNothing()
    {
        var oClientInfo = goSession();
        // The answer for an edit name that no row names carries that name in parentheses. The name
        // is made up so that it matches nothing.
        Assert.Contains("(NoSuchEdit35)", msAnswer("NoSuchEdit35", "<Values/>"));
        // ID 99999 is used as a report that does not exist. Copying from it makes the plug-in
        // refuse after the General save, and that exercises the undo of a save that had already
        // been written.
        string sAnswer = msAnswer("SmartReports", "<Values><txtReportDesc>Kopie 35</txtReportDesc></Values>", sCopySourceID: "99999");
        Assert.StartsWith("ERROR;", sAnswer);
        Assert.Contains("SmartReportNew", sAnswer);
        // No report with the posted description may remain, which shows that the General save's
        // insert was rolled back with the refusal.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "ReportID", "tdSmartReports", "ReportDesc='Kopie 35'"));
    }

    // Pages whose plug-ins act on an existing record only (or on nothing): General stores a new
    // record from the page's table definition, which names the field a record needs.
    [Theory]
    [InlineData("AssetAccrualVariants", 0, "tdAssetAccrualVariants", "AssetAccrualVariantID", "AssetAccrualVariantName", "<cboAccrualType>0</cboAccrualType>")]
    [InlineData("AssetBookingTypes", 0, "tdAssetBookingTypes", "TypeID", "TypeDesc", "<txtBookingText>Zugang</txtBookingText>")]
    [InlineData("TimeModelEntryReasons", 0, "tdTimeModelEntryReasons", "ReasonID", "ReasonDesc", "<chkAvailable>-1</chkAvailable>")]
    [InlineData("BaseProducts", 2, "tdProductVariants", "VariantID", "VariantDesc", "<txtProductID>9211</txtProductID>")]
    [InlineData("ThresholdPriceLists", 0, "tdThresholdPriceLists", "ThresholdID", "ThresholdDesc", "")]
    [InlineData("PublicAppointmentProposals", 0, "tdPublicAppointmentProposals", "AppointmentVariantID", "VariantDesc", "")]
    [InlineData("CostCenterAllocations", 0, "tdCostCenterAllocations", "AllocationID", "AllocationDesc", "")]
    [InlineData("CostObjectiveAllocations", 0, "tdCostObjectiveAllocations", "AllocationID", "AllocationDesc", "")]
    [InlineData("SCShops", 0, "tdSCShops", "ShopID", "ShopDesc", "<txtAPIURL>http://127.0.0.1:1/shop35</txtAPIURL>")]
    public void NewRecordsAreStoredAndOneWithoutItsRequiredFieldIsRefused(string sEdit, int lPage, string sTable, string sID, string sField, string sExtra)
    {
        var oClientInfo = goSession();
        // Called before the saves on the table whose IDs the page hands out, as in the other tests
        // that create new records.
        SaveTestIDs.mFromOwnRange(oClientInfo, sTable);
        // Clears the marker rows of an earlier, possibly failed run, because the count check
        // further down expects exactly two of them.
        DataMethods2.glDBDelete(oClientInfo, sTable, sField + " LIKE 'Satz 35%'");
        foreach (string sNo in new[] { "A", "B" })
        {
            // The required field is posted as txt plus the field name. For example, sField
            // "TypeDesc" gives "<txtTypeDesc>Satz 35 A</txtTypeDesc>". sExtra adds a value that
            // the page's other checks or its plug-ins seem to need. lPage selects page 2 for the
            // BaseProducts row.
            string sNew = gsSaved(sEdit, "<txt" + sField + ">Satz 35 " + sNo + "</txt" + sField + ">" + sExtra, lPage: lPage);
            // The returned ID is used unquoted in the WHERE clause, so each of these tables is
            // expected to have a numeric key.
            Assert.Equal("Satz 35 " + sNo, DataMethods.gsGetDBValue(oClientInfo, sField, sTable, sID + "=" + sNew));
        }
        // The required field is posted present but empty, which is not the same as leaving it out.
        // The answer must name the field after "Missing;".
        mRefused("Missing;" + sField, sEdit, "<txt" + sField + "></txt" + sField + ">" + sExtra, lPage: lPage);
        // Exactly the two saved records remain, so the refused save added no third row that
        // matches the marker.
        Assert.Equal(2, glCount(oClientInfo, sTable, sField + " LIKE 'Satz 35%'"));
        DataMethods2.glDBDelete(oClientInfo, sTable, sField + " LIKE 'Satz 35%'");
    }

    // 097 Calculation after the General save: a new calculation scheme gets its first version.
    [Fact]
    public void NewCalculationSchemeGetsItsFirstVersion()
    {
        var oClientInfo = goSession();
        foreach (string sNo in new[] { "A", "B" })
        {
            // Each loop pass makes a separate scheme, so the first-version rule is shown to hold
            // for more than one new record.
            string sScheme = gsSaved("CalculationSchemes", "<txtSchemeDesc>Schema 35 " + sNo + "</txtSchemeDesc>");
            Assert.Equal("Schema 35 " + sNo, DataMethods.gsGetDBValue(oClientInfo, "SchemeDesc", "tdCalculationSchemes", "SchemeID=" + sScheme));
            // The first version is expected under VersionID 0 of the new scheme, with the
            // description text shown here.
            Assert.Equal("Erstanlage", DataMethods.gsGetDBValue(oClientInfo, "VersionDesc", "tdCalculationSchemeVersions", "VersionID=0 AND SchemeID=" + sScheme));
        }
        mRefused("Missing;SchemeDesc", "CalculationSchemes", "<txtSchemeDesc></txtSchemeDesc>");
        // Versions are deleted first because their WHERE clause finds the schemes through a
        // subquery. Once the schemes are gone, that subquery would match nothing and the versions
        // would be left behind.
        DataMethods2.glDBDelete(oClientInfo, "tdCalculationSchemeVersions", "SchemeID IN (SELECT SchemeID FROM tdCalculationSchemes WHERE SchemeDesc LIKE 'Schema 35%')");
        DataMethods2.glDBDelete(oClientInfo, "tdCalculationSchemes", "SchemeDesc LIKE 'Schema 35%'");
    }

    // 094 ImpersonalAccounts: checked before the General save (number given and free, a
    // sub-account has a main account), after it an account without direct posting is marked so.
    [Fact]
    public void ImpersonalAccountSaveChecksNumberAndSubAccountAroundTheSave()
    {
        var oClientInfo = goSession();
        // Prepares the account table's IDs before any new account is saved.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdImpersonalAccounts");
        // The account settings are zeroed before the saves. The length check is zeroed twice, once
        // without and once with the session's division number, so neither stored value applies to
        // the five-digit test numbers.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_AccountDivisions", 0);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", 0);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", 0, oClientInfo.oClientProperties.lDivisionNr);
        // Removes test accounts from an earlier run, because a number that still exists would make
        // the first save fail as a duplicate.
        DataMethods2.glDBDelete(oClientInfo, "tdImpersonalAccounts", "AccountNumber IN ('35001', '35002')");
        string sFirst = gsSaved("ImpersonalAccounts", "<txtAccountNumber>35001</txtAccountNumber><txtAccountDesc>Kasse 35</txtAccountDesc><chkDirectPosting>-1</chkDirectPosting>");
        string sSecond = gsSaved("ImpersonalAccounts", "<txtAccountNumber>35002</txtAccountNumber><txtAccountDesc>Bank 35</txtAccountDesc>");
        // The first account was posted with direct posting ticked, and -1 is the stored true
        // value.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "DirectPosting", "tdImpersonalAccounts", "AccountID=" + sFirst));
        // The second account was posted without the direct-posting box. The extra argument 9 is
        // unlike the expected 0, so the check does not rest on a fallback that happens to equal 0.
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DirectPosting", "tdImpersonalAccounts", "AccountID=" + sSecond, 9));
        Assert.Equal("Bank 35", DataMethods.gsGetDBValue(oClientInfo, "AccountDesc", "tdImpersonalAccounts", "AccountID=" + sSecond));
        // Reuses the number of the first account, which must be refused before any save.
        mRefused("existiert bereits", "ImpersonalAccounts", "<txtAccountNumber>35001</txtAccountNumber>");
        // No account number is posted at all, so this refusal comes from the number check and not
        // from a duplicate.
        mRefused("Kontonummer", "ImpersonalAccounts", "<txtAccountDesc>ohne Nummer</txtAccountDesc>");
        // Marked as a sub-account but posted with no main account, which is refused with a text
        // that names the main account.
        mRefused("Hauptkonto", "ImpersonalAccounts", "<txtAccountNumber>35003</txtAccountNumber><chkIsSubAccount>-1</chkIsSubAccount>");
        DataMethods2.glDBDelete(oClientInfo, "tdImpersonalAccounts", "AccountNumber IN ('35001', '35002')");
    }

    // 098 Divisions: the General save of the division (its number from the page), then its
    // address as general properties of that division.
    [Fact]
    public void DivisionSaveKeepsTheDivisionsAddressAsItsProperties()
    {
        var oClientInfo = goSession();
        // Division IDs 3501 and 3502 are fixed, not handed out, so leftover rows are removed
        // before the saves insert them again.
        DataMethods2.glDBDelete(oClientInfo, "tdDivisions", "DivisionID IN (3501, 3502)");
        foreach (string sID in new[] { "3501", "3502" })
            Assert.Equal(sID, gsSaved("Divisions", "<txtDivisionID>" + sID + "</txtDivisionID><txtMenuText>Werk " + sID + "</txtMenuText>" +
                "<txtDatabaseDesc>Werk " + sID + " GmbH</txtDatabaseDesc><txtStreet>Weg 1</txtStreet><cboCountry>DE</cboCountry><txtPostalCode>5000" + sID.Substring(3) + "</txtPostalCode>" +
                "<txtCity>Köln</txtCity><txtEMail>w@example.org</txtEMail><txtAddressLine></txtAddressLine><txtPhoneNr></txtPhoneNr><txtFaxNr></txtFaxNr>"));
        Assert.Equal("Werk 3501", DataMethods.gsGetDBValue(oClientInfo, "MenuText", "tdDivisions", "DivisionID=3501"));
        // Address values land as general properties of the division's number, not in tdDivisions.
        Assert.Equal("Werk 3501 GmbH", GeneralProperties.gsGetGeneralProperty(oClientInfo, "DatabaseDesc", "", 3501));
        // Division 3502 got "5000" + "2", so reading its PostalCode property shows the value went
        // to the matching division and not to the other one.
        Assert.Equal("50002", GeneralProperties.gsGetGeneralProperty(oClientInfo, "PostalCode", "", 3502));
        // A division posted without its number is refused, even though a menu text and a
        // description are given.
        mRefused("Missing;DivisionID", "Divisions", "<txtMenuText>ohne Nummer</txtMenuText><txtDatabaseDesc>x</txtDatabaseDesc>");
        // The properties are removed by division number before the divisions themselves, because
        // they belong to those numbers.
        DataMethods2.glDBDelete(oClientInfo, "tdGeneralProperties", "DivisionNr IN (3501, 3502)");
        DataMethods2.glDBDelete(oClientInfo, "tdDivisions", "DivisionID IN (3501, 3502)");
    }

    // 098 UserLanguage: a language saved without an internal number gets the next one.
    [Fact]
    public void UserLanguageSaveNumbersANewLanguage()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdUserLanguages", "LanguageID IN ('x35a', 'x35b')");
        // For this page the language ID the page posts is the answer, not a number the save hands
        // out.
        Assert.Equal("x35a", gsSaved("UserLanguages", "<txtLanguageID>x35a</txtLanguageID><txtLanguageDesc>Sprache A</txtLanguageDesc>"));
        // An internal ID posted as 0 counts as none given, so it is expected to be replaced, just
        // as when the element is left out.
        gsSaved("UserLanguages", "<txtLanguageID>x35b</txtLanguageID><txtLanguageDesc>Sprache B</txtLanguageDesc><txtLanguageInternalID>0</txtLanguageInternalID>");
        int lA = DataMethods.glGetDBValue(oClientInfo, "LanguageInternalID", "tdUserLanguages", "LanguageID='x35a'");
        // The first language had no internal ID posted, so a non-zero value shows one was
        // assigned.
        Assert.NotEqual(0, lA);
        // The two new languages must get different internal numbers. This catches a save that
        // reuses one fixed value.
        Assert.NotEqual(lA, DataMethods.glGetDBValue(oClientInfo, "LanguageInternalID", "tdUserLanguages", "LanguageID='x35b'"));
        mRefused("Missing;LanguageID", "UserLanguages", "<txtLanguageDesc>ohne Kennung</txtLanguageDesc>");
        DataMethods2.glDBDelete(oClientInfo, "tdUserLanguages", "LanguageID IN ('x35a', 'x35b')");
    }

    // 099 SalesContacts, TargetGroups (their own saves, by the definitions their backslash paths
    // name, the values of a new record checked against the empty set), MailTemplates (the texts
    // per language after the General save of the template).
    [Fact]
    public void MarketingSavesWriteContactsTargetGroupsAndTemplateTexts()
    {
        var oClientInfo = goSession();
        // Prepares IDs for all three tables that get new records in the loop below.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSalesContacts", "tdMarketingTargetGroups", "tdMailTemplates");
        foreach (string sNo in new[] { "A", "B" })
        {
            // This page posts some values as bare column names, ContactDesc and AddressID, without
            // the txt prefix. Date and time come in two separate fields.
            string sContact = gsSaved("SalesContacts", "<ContactDesc>Besuch 35 " + sNo + "</ContactDesc><AddressID>12211</AddressID>" +
                "<txtContactDate>2025-02-03</txtContactDate><txtContactDateTime>10:30</txtContactDateTime>");
            // The date field and the time field are expected to be stored together as one DateTime
            // in ContactDate.
            Assert.Equal(new DateTime(2025, 2, 3, 10, 30, 0), DataMethods.gdtGetDBValue(oClientInfo, "ContactDate", "tdSalesContacts", "ContactID=" + sContact));
            Assert.Equal(12211, DataMethods.glGetDBValue(oClientInfo, "AddressID", "tdSalesContacts", "ContactID=" + sContact));
            // TargetGroups values sit one level deeper, inside txtXmlMasterPage1 with a DlgParams
            // of their own, and the page's save reads them from there.
            string sGroup = gsSaved("TargetGroups", "<txtXmlMasterPage1><DlgParams><TargetGroupDesc>Gruppe 35 " + sNo + "</TargetGroupDesc></DlgParams></txtXmlMasterPage1>");
            Assert.Equal("Gruppe 35 " + sNo, DataMethods.gsGetDBValue(oClientInfo, "TargetGroupDesc", "tdMarketingTargetGroups", "TargetGroupID=" + sGroup));
            // The template body is HTML with its angle brackets escaped, so the DIV stays text
            // inside the XML value. Each language is posted with a body element and a subject
            // element, and both English elements are empty.
            string sTemplate = gsSaved("MailTemplates", "<txtMailTemplateName>Vorlage 35 " + sNo + "</txtMailTemplateName><txtMailTemplateFrom>info@example.org</txtMailTemplateFrom><txtXmlMasterPage3><Param>" +
                "<DE>&lt;DIV&gt;Hallo " + sNo + "&lt;/DIV&gt;</DE><MailTemplateSubjectDE>Angebot " + sNo + "</MailTemplateSubjectDE><EN></EN><MailTemplateSubjectEN></MailTemplateSubjectEN></Param></txtXmlMasterPage3>");
            Assert.Equal("Angebot " + sNo, DataMethods.gsGetDBValue(oClientInfo, "MailTemplateSubject", "tdMailTemplateTexts", "MailTemplateID=" + sTemplate + " AND TemplateLanguage='DE'"));
            // Only containment is checked, because the stored body may be a decoded or wrapped
            // form of the posted text.
            Assert.Contains("Hallo " + sNo, DataMethods.gsGetDBValue(oClientInfo, "TemplateText", "tdMailTemplateTexts", "MailTemplateID=" + sTemplate + " AND TemplateLanguage='DE'"));
            // The English body and subject were posted empty, so no English text row is written at
            // all.
            Assert.False(DataMethods.gbDBExists(oClientInfo, "MailTemplateID", "tdMailTemplateTexts", "MailTemplateID=" + sTemplate + " AND TemplateLanguage='EN'"));
        }
        mRefused("Missing;ContactDesc", "SalesContacts", "<AddressID>12211</AddressID>");
        // The group's description is missing from the nested page values, and only a filter is
        // given. The refusal still names the field inside the nested values.
        mRefused("Missing;TargetGroupDesc", "TargetGroups", "<txtXmlMasterPage1><DlgParams><TargetGroupFilter>x</TargetGroupFilter></DlgParams></txtXmlMasterPage1>");
        mRefused("Missing;MailTemplateName", "MailTemplates", "<txtMailTemplateFrom>info@example.org</txtMailTemplateFrom>");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesContacts", "ContactDesc LIKE 'Besuch 35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdMarketingTargetGroups", "TargetGroupDesc LIKE 'Gruppe 35%'");
        // Template texts go before templates because the subquery finds them by template name. The
        // other two tables are matched by marker text directly.
        DataMethods2.glDBDelete(oClientInfo, "tdMailTemplateTexts", "MailTemplateID IN (SELECT MailTemplateID FROM tdMailTemplates WHERE MailTemplateName LIKE 'Vorlage 35%')");
        DataMethods2.glDBDelete(oClientInfo, "tdMailTemplates", "MailTemplateName LIKE 'Vorlage 35%'");
    }

    // 096: the checks of a depreciation variant (ranges, interval of a pool, the linear variant a
    // degressive one changes to) and of a system booking type run before the General save, which
    // a refusal leaves undone.
    [Fact]
    public void AssetVariantAndBookingTypeSavesRefuseWhatTheirChecksForbid()
    {
        var oClientInfo = goSession();
        // The three fixed variant IDs are cleared first because they are inserted directly below
        // and would clash with leftovers.
        DataMethods2.glDBDelete(oClientInfo, "tdAssetAccrualVariants", "AssetAccrualVariantID BETWEEN 3500001 AND 3500003");
        // Variant 3500001 is the linear variant that the others name. The other two start with
        // type 0 and interval 0 so they can be edited.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAssetAccrualVariants (AssetAccrualVariantID, AssetAccrualVariantName, AccrualType, BookingInterval) VALUES " +
            "(3500001, 'Linear 35', 0, 12), (3500002, 'Variante 35 A', 0, 0), (3500003, 'Variante 35 B', 0, 0)");
        // Both are existing records, so the posted ID comes back as the answer. The originals hold
        // type 0 and interval 0, so the plug-in sees type, interval and range all changing in one
        // save.
        foreach (string sID in new[] { "3500002", "3500003" })
            Assert.Equal(sID, gsSaved("AssetAccrualVariants", "<txtValidFromDate>01.01.2025</txtValidFromDate><txtValidToDate>31.12.2025</txtValidToDate>" +
                "<txtValidFromAmount>100</txtValidFromAmount><txtValidToAmount>1000</txtValidToAmount><cboAccrualType>3</cboAccrualType><cboBookingInterval>12</cboBookingInterval>" +
                "<txtLinearVariantName>Linear 35</txtLinearVariantName>", sID, "<cboAccrualType>0</cboAccrualType><cboBookingInterval>0</cboBookingInterval>"));
        Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "AccrualType", "tdAssetAccrualVariants", "AssetAccrualVariantID=3500002"));
        // The ValidToAmount of 1000 posted for the second variant is stored as a decimal. The
        // extra 0m is unlike the expected 1000.
        Assert.Equal(1000m, DataMethods.gcGetDBValue(oClientInfo, "ValidToAmount", "tdAssetAccrualVariants", "AssetAccrualVariantID=3500003", 0m));
        // The stored range, used as the original values of the refused edits below.
        string sOrig = "<txtValidFromDate>01.01.2025</txtValidFromDate><txtValidToDate>31.12.2025</txtValidToDate>";
        // The valid-to date lies before the valid-from date.
        mRefused("Abschreibungsvariante", "AssetAccrualVariants", "<txtValidFromDate>01.01.2025</txtValidFromDate><txtValidToDate>31.12.2024</txtValidToDate>", "3500002", sOrig);
        // After the refusal, ValidToDate still holds the value from the earlier successful save,
        // which shows that nothing was written.
        Assert.Equal(new DateTime(2025, 12, 31), DataMethods.gdtGetDBValue(oClientInfo, "ValidToDate", "tdAssetAccrualVariants", "AssetAccrualVariantID=3500002"));
        // The upper amount of 10 is below the lower amount of 100.
        mRefused("Abschreibungsvariante", "AssetAccrualVariants", "<txtValidFromAmount>100</txtValidFromAmount><txtValidToAmount>10</txtValidToAmount>", "3500002", sOrig);
        // Type 1 with booking interval 1 is a combination the variant check refuses.
        mRefused("Abschreibungsvariante", "AssetAccrualVariants", "<cboAccrualType>1</cboAccrualType><cboBookingInterval>1</cboBookingInterval>", "3500002", sOrig);
        // Type 3 again names the linear variant, but with interval 1. The refusal text points at
        // the linear variant.
        mRefused("Linear", "AssetAccrualVariants", "<cboAccrualType>3</cboAccrualType><cboBookingInterval>1</cboBookingInterval><txtLinearVariantName>Linear 35</txtLinearVariantName>", "3500002", sOrig);
        DataMethods2.glDBDelete(oClientInfo, "tdAssetAccrualVariants", "AssetAccrualVariantID BETWEEN 3500001 AND 3500003");

        DataMethods2.glDBDelete(oClientInfo, "tdAssetBookingTypes", "TypeID IN (3500001, 3500002)");
        // Two booking types with the same texts, one marked as a system type (IsSystem -1) and one
        // not, so the same change can be compared on both.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAssetBookingTypes (TypeID, TypeDesc, BookingText, IsSystem) VALUES (3500001, 'Zugang', 'Zugang', -1), (3500002, 'Zugang', 'Zugang', 0)");
        // Originals of the system type, including its system flag. The page gets the flag from
        // these originals, since the new values below do not carry it.
        string sSystem = "<txtIsSystem>-1</txtIsSystem><txtTypeDesc>Zugang</txtTypeDesc><txtBookingText>Zugang</txtBookingText>";
        gsSaved("AssetBookingTypes", "<txtTypeDesc>Zugang</txtTypeDesc><txtBookingText>Zugang</txtBookingText><txtBookingTemplate>AfA</txtBookingTemplate>", "3500001", sSystem);
        Assert.Equal("AfA", DataMethods.gsGetDBValue(oClientInfo, "BookingTemplate", "tdAssetBookingTypes", "TypeID=3500001"));
        // Renaming the system type is refused.
        mRefused("Buchungstyp", "AssetBookingTypes", "<txtTypeDesc>Abgang</txtTypeDesc><txtBookingText>Zugang</txtBookingText>", "3500001", sSystem);
        // The same rename on the type that is not a system type goes through, so the refusal above
        // comes from the system flag alone.
        gsSaved("AssetBookingTypes", "<txtTypeDesc>Abgang</txtTypeDesc><txtBookingText>Zugang</txtBookingText>", "3500002", "<txtTypeDesc>Zugang</txtTypeDesc><txtBookingText>Zugang</txtBookingText>");
        Assert.Equal("Zugang", DataMethods.gsGetDBValue(oClientInfo, "TypeDesc", "tdAssetBookingTypes", "TypeID=3500001"));
        Assert.Equal("Abgang", DataMethods.gsGetDBValue(oClientInfo, "TypeDesc", "tdAssetBookingTypes", "TypeID=3500002"));
        DataMethods2.glDBDelete(oClientInfo, "tdAssetBookingTypes", "TypeID IN (3500001, 3500002)");
    }

    // 096: a zero upper price limit of a depreciation variant means no limit, so a lower limit
    // above zero is saved with it.
    [Fact]
    public void AssetVariantSaveTakesAnOpenUpperPriceLimit()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdAssetAccrualVariants", "AssetAccrualVariantID=3500004");
        // A fresh variant with type 0 and interval 0, so only the amount range changes in the save
        // below.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAssetAccrualVariants (AssetAccrualVariantID, AssetAccrualVariantName, AccrualType, BookingInterval) VALUES (3500004, 'Variante 35 C', 0, 0)");
        // A lower limit of 500 with an upper limit of 0 is accepted. If 0 were compared as a real
        // limit, 500 > 0 would be refused.
        Assert.Equal("3500004", gsSaved("AssetAccrualVariants", "<txtValidFromAmount>500</txtValidFromAmount><txtValidToAmount>0</txtValidToAmount>", "3500004",
            "<txtValidFromAmount>0</txtValidFromAmount><txtValidToAmount>0</txtValidToAmount>"));
        Assert.Equal(500m, DataMethods.gcGetDBValue(oClientInfo, "ValidFromAmount", "tdAssetAccrualVariants", "AssetAccrualVariantID=3500004", 0m));
        DataMethods2.glDBDelete(oClientInfo, "tdAssetAccrualVariants", "AssetAccrualVariantID=3500004");
    }

    // 096 Assets: accounts and purchase date checked on every save, the unique number by the
    // definition on a new asset and by the plug-in on an edit, before the General save.
    [Fact]
    public void AssetSaveChecksAccountsDatesAndTheUniqueNumber()
    {
        var oClientInfo = goSession();
        // Prepares asset IDs before new assets are saved.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdAssets");
        DataMethods2.glDBDelete(oClientInfo, "tdAssets", "AssetNumber LIKE 'AN35-%'");
        // The three account IDs that every accepted asset save posts. The refusals below leave one
        // of them out or change other fields.
        const string Accounts = "<txtAssetAccountID>1</txtAssetAccountID><txtAccrualAccountID>2</txtAccrualAccountID><txtRetirementAccountID>3</txtRetirementAccountID>";
        string sFirst = gsSaved("Assets", Accounts + "<txtAssetNumber>AN35-1</txtAssetNumber><txtPurchaseDate>01.03.2024</txtPurchaseDate><txtPurchasePrice>1200</txtPurchasePrice>");
        string sSecond = gsSaved("Assets", Accounts + "<txtAssetNumber>AN35-2</txtAssetNumber><txtPurchaseDate>02.03.2024</txtPurchaseDate>");
        // The purchase price of 1200 was posted only on the first asset.
        Assert.Equal(1200m, DataMethods.gcGetDBValue(oClientInfo, "PurchasePrice", "tdAssets", "AssetID=" + sFirst, 0m));
        Assert.Equal(new DateTime(2024, 3, 2), DataMethods.gdtGetDBValue(oClientInfo, "PurchaseDate", "tdAssets", "AssetID=" + sSecond));

        // The asset account is left out and only the accrual account is posted, so the save is
        // refused with a text naming the asset account.
        mRefused("Anlagenkonto", "Assets", "<txtAccrualAccountID>2</txtAccrualAccountID><txtAssetNumber>AN35-3</txtAssetNumber><txtPurchaseDate>01.03.2024</txtPurchaseDate>");
        // The retirement date lies before the purchase date.
        mRefused("Abgangsdatum", "Assets", Accounts + "<txtAssetNumber>AN35-3</txtAssetNumber><txtPurchaseDate>01.03.2024</txtPurchaseDate><txtRetirementDate>01.02.2024</txtRetirementDate>");
        // A new asset reusing AN35-2 is refused by the table definition, and the answer contains
        // the duplicate number.
        mRefused("AN35-2", "Assets", Accounts + "<txtAssetNumber>AN35-2</txtAssetNumber><txtPurchaseDate>01.03.2024</txtPurchaseDate>");
        // Editing the first asset to take AN35-2 is refused by the plug-in, with its own text.
        // This is the edit path, since the record ID and the original number are given.
        mRefused("Anlagennummer ist bereits vergeben", "Assets", Accounts + "<txtAssetNumber>AN35-2</txtAssetNumber><txtPurchaseDate>01.03.2024</txtPurchaseDate>",
            sFirst, "<txtAssetNumber>AN35-1</txtAssetNumber>");
        // Still the two saved assets, so none of the four refused saves left a row behind.
        Assert.Equal(2, glCount(oClientInfo, "tdAssets", "AssetNumber LIKE 'AN35-%'"));
        DataMethods2.glDBDelete(oClientInfo, "tdAssets", "AssetNumber LIKE 'AN35-%'");
    }

    // 101 PriceLists, DiscountLists, DiscountMatrixMain after the General save of the list: a
    // list based on itself through another is refused and its save undone, as is an action list
    // that a customer uses.
    [Theory]
    [InlineData("PriceLists", "PriceListDesc", "BasePriceList", "PriceListType", "PriceListID")]
    [InlineData("DiscountLists", "DiscountListDesc", "BaseDiscountList", "DiscountListType", "DiscountListID")]
    [InlineData("DiscountMatrixMain", "MatrixDesc", "BaseDiscountMatrix", "DiscountMatrixType", "")]
    public void PriceAndDiscountListSavesRefuseARingOfBasesAndAUsedActionList(string sEdit, string sDesc, string sBase, string sType, string sCustomerField)
    {
        var oClientInfo = goSession();
        // The table is "td" plus the edit name. For example, "PriceLists" gives "tdPriceLists".
        string sTable = "td" + sEdit;
        SaveTestIDs.mFromOwnRange(oClientInfo, sTable);
        // Builds one page field from a column name. For example, Field("PriceListDesc", "Liste 35
        // A") gives "<txtPriceListDesc>Liste 35 A</txtPriceListDesc>".
        string Field(string sName, string sValue) => "<txt" + sName + ">" + sValue + "</txt" + sName + ">";
        string sA = gsSaved(sEdit, Field(sDesc, "Liste 35 A"));
        string sB = gsSaved(sEdit, Field(sDesc, "Liste 35 B") + Field(sBase, sA));
        Assert.Equal(sA, DataMethods.gsGetDBValue(oClientInfo, sBase, sTable, sDesc + "='Liste 35 B'"));
        // List A is edited to be based on B while B is based on A, which closes a ring. The posted
        // rename to "Liste 35 A2" must not survive.
        mRefused("Ringverkettung", sEdit, Field(sDesc, "Liste 35 A2") + Field(sBase, sB), sA, Field(sDesc, "Liste 35 A"));
        // Still one list named "Liste 35 A", so the General save of the rename was undone along
        // with the refusal.
        Assert.Equal(1, glCount(oClientInfo, sTable, sDesc + "='Liste 35 A'"));
        mRefused("Missing;" + sDesc, sEdit, Field(sBase, sA));
        // The matrix row passes an empty customer field, so the used-action-list check is only run
        // for price lists and discount lists.
        if (sCustomerField != "")
        {
            DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID=3500001");
            // A customer that points at list B through the list's customer column. The value sB is
            // pasted in unquoted, as a number.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomers (CustomerID, AddressID, " + sCustomerField + ") VALUES (3500001, 12211, " + sB + ")");
            // Setting B's type to 1 while a customer uses it is refused with a text naming the
            // customer master.
            mRefused("Kundenstamm", sEdit, Field(sDesc, "Liste 35 B") + Field(sType, "1"), sB, Field(sDesc, "Liste 35 B"));
            // The customer row is removed at once, before the lists, so it does not outlive the
            // list it points to.
            DataMethods2.glDBDelete(oClientInfo, "tdCustomers", "CustomerID=3500001");
        }
        DataMethods2.glDBDelete(oClientInfo, sTable, sDesc + " LIKE 'Liste 35%'");
    }

    // 101 PriceGroupsCustomers, PriceGroupsProducts, DeliveryExports: a copied group or export
    // format (its name the record's ID) takes its source's matrix rows or columns.
    [Fact]
    public void CopiedPriceGroupsAndExportFormatsTakeTheRowsOfTheirSource()
    {
        var oClientInfo = goSession();
        // Prepares IDs of both matrix tables before the copies add rows to them.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdPriceMatrix", "tdDiscountMatrix");
        // Source rows for product group A35-0 and customer group K35-0: price 10 at quantity 0 and
        // price 9 at quantity 50. The copied groups are expected to repeat them.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPriceMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Price) VALUES " +
            "(3500001, 'A35-0', 'K35-0', 0, 10), (3500002, 'A35-0', 'K35-0', 50, 9)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDiscountMatrix (MatrixID, PriceGroupProduct, PriceGroupCustomer, Quantity, Discount, MainMatrixID) VALUES (3500001, 'A35-0', 'K35-0', 0, 3, 0)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDeliveryExportColumns (FormatName, PosIndex, ColName) VALUES ('F35-0', 1, 'OrderNumber'), ('F35-0', 2, 'ProductNumber')");
        foreach (string sNo in new[] { "1", "2" })
        {
            // The group name is the record ID, so the posted name comes back as the answer.
            Assert.Equal("A35-" + sNo, gsSaved("PriceGroupsProducts", "<txtPriceGroupName>A35-" + sNo + "</txtPriceGroupName><txtPriceGroupDesc>Artikel " + sNo + "</txtPriceGroupDesc>", sCopySourceID: "A35-0"));
            // A copied product group takes both price rows of A35-0, still paired with customer
            // group K35-0.
            Assert.Equal(2, glCount(oClientInfo, "tdPriceMatrix", "PriceGroupProduct='A35-" + sNo + "' AND PriceGroupCustomer='K35-0'"));
            Assert.Equal("K35-" + sNo, gsSaved("PriceGroupsCustomers", "<txtPriceGroupName>K35-" + sNo + "</txtPriceGroupName>", sCopySourceID: "K35-0"));
            // A copied customer group takes the rows of K35-0. For example, the row at quantity 50
            // keeps price 9.
            Assert.Equal(9m, DataMethods.gcGetDBValue(oClientInfo, "Price", "tdPriceMatrix", "PriceGroupCustomer='K35-" + sNo + "' AND Quantity=50", 0m));
            // The discount row of K35-0 is copied too, with its discount of 3.
            Assert.Equal(3m, DataMethods.gcGetDBValue(oClientInfo, "Discount", "tdDiscountMatrix", "PriceGroupCustomer='K35-" + sNo + "'", 0m));
            Assert.Equal("F35-" + sNo, gsSaved("DeliveryExports", "<txtFormatName>F35-" + sNo + "</txtFormatName><txtFormatDesc>Export " + sNo + "</txtFormatDesc>", sCopySourceID: "F35-0"));
            Assert.Equal("ProductNumber", DataMethods.gsGetDBValue(oClientInfo, "ColName", "tdDeliveryExportColumns", "FormatName='F35-" + sNo + "' AND PosIndex=2"));
        }
        Assert.Equal("Artikel 2", DataMethods.gsGetDBValue(oClientInfo, "PriceGroupDesc", "tdPriceGroupsProducts", "PriceGroupName='A35-2'"));
        mRefused("Missing;PriceGroupName", "PriceGroupsCustomers", "<txtPriceGroupDesc>ohne Namen</txtPriceGroupDesc>");
        mRefused("Missing;PriceGroupName", "PriceGroupsProducts", "<txtPriceGroupDesc>ohne Namen</txtPriceGroupDesc>");
        mRefused("Missing;FormatName", "DeliveryExports", "<txtFormatDesc>ohne Namen</txtFormatDesc>");
        // Every price row made here has a customer group starting K35, including the copies of
        // product groups, which keep K35-0. So this one pattern removes the source rows and all
        // the copies.
        DataMethods2.glDBDelete(oClientInfo, "tdPriceMatrix", "PriceGroupCustomer LIKE 'K35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDiscountMatrix", "PriceGroupCustomer LIKE 'K35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdPriceGroupsProducts", "PriceGroupName LIKE 'A35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdPriceGroupsCustomers", "PriceGroupName LIKE 'K35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDeliveryExportColumns", "FormatName LIKE 'F35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDeliveryExports", "FormatName LIKE 'F35%'");
    }

    // 097 Warehouses after the General save: a new warehouse belongs to the session's division
    // and is locked as its type says; without a type the save is refused.
    [Fact]
    public void WarehouseSaveGivesTheDivisionAndTheLockOfItsType()
    {
        var oClientInfo = goSession();
        // Prepares IDs for warehouses and lock records before the saves create them.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdWarehouses", "tdStockLockInfo");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseTypes", "WarehouseTypeID=3500001");
        // A warehouse type of its own with a movement exclusion, so that a warehouse of this type
        // should get a lock.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWarehouseTypes (WarehouseTypeID, WarehouseTypeDesc, MovementExclusion) VALUES (3500001, 'Sperrlager 35', 'Stock')");
        string sFree = gsSaved("Warehouses", "<txtWarehouseDesc>Lager 35 A</txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType>");
        string sLocked = gsSaved("Warehouses", "<txtWarehouseDesc>Lager 35 B</txtWarehouseDesc><cboWarehouseType>3500001</cboWarehouseType>");
        Assert.Equal(3500001, DataMethods.glGetDBValue(oClientInfo, "WarehouseType", "tdWarehouses", "WarehouseID=" + sLocked));
        // The new warehouse is linked to the session's division in a separate table, not in a
        // column of the warehouse.
        Assert.True(DataMethods.gbDBExists(oClientInfo, "WarehouseID", "tdWarehouseDivisions", "WarehouseID=" + sFree + " AND DivisionID=" + oClientInfo.oClientProperties.lDivisionNr));
        // The lock of the locked warehouse is found through its warehouse link and kept for the
        // checks and the cleanup below.
        string sLock = DataMethods.gsGetDBValue(oClientInfo, "StockLockID", "tdStockLockWarehouse", "WarehouseID=" + sLocked);
        Assert.Equal("Stock", DataMethods.gsGetDBValue(oClientInfo, "MovementExclusion", "tdStockLockInfo", "StockLockID=" + sLock));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "StockLockID", "tdStockLockWarehouse", "WarehouseID=" + sFree));
        mRefused("Warehouses", "Warehouses", "<txtWarehouseDesc>Lager 35 A2</txtWarehouseDesc>", sFree, "<txtWarehouseDesc>Lager 35 A</txtWarehouseDesc>");
        Assert.Equal("Lager 35 A", DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + sFree));
        mRefused("Missing;WarehouseDesc", "Warehouses", "<cboWarehouseType>1</cboWarehouseType>");
        // The lock ID from above is cleared from all four lock tables, because the save may have
        // written rows under it in any of them.
        foreach (string sTable in new[] { "tdStockLockWarehouse", "tdStockLockProduct", "tdStockLockProductGroup", "tdStockLockInfo" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "StockLockID=" + sLock);
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDivisions", "WarehouseID IN (" + sFree + "," + sLocked + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "WarehouseID IN (" + sFree + "," + sLocked + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdWarehouseTypes", "WarehouseTypeID=3500001");
    }

    // A saved record's required field (the table definition's REQUIRED with its MESSAGE)
    // cannot be cleared: a warehouse's description posted empty and a calculation scheme's left out
    // of the new values are refused with Missing;<field>, and the stored values stay.
    [Fact]
    public void ClearingARequiredFieldOfASavedRecordIsRefused()
    {
        var oClientInfo = goSession();
        // Prepares IDs for both tables before the two records are saved.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdWarehouses", "tdCalculationSchemes");
        string sWarehouse = gsSaved("Warehouses", "<txtWarehouseDesc>Lager 60</txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType>");
        string sScheme = gsSaved("CalculationSchemes", "<txtSchemeDesc>Schema 60</txtSchemeDesc>");
        // The cleanup in finally runs even when an assertion fails, so no record named "Lager 60"
        // or "Schema 60" is left for the next run.
        try
        {
            // An edit that posts the description as an empty element is refused, even though the
            // record already holds a description.
            mRefused("Missing;WarehouseDesc", "Warehouses", "<txtWarehouseDesc></txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType>", sWarehouse,
                "<txtWarehouseDesc>Lager 60</txtWarehouseDesc><cboWarehouseType>1</cboWarehouseType>");
            // An empty value string still becomes an empty DlgParams element. The description is
            // simply missing from the new values while the originals hold it, and that is refused
            // too.
            mRefused("Missing;SchemeDesc", "CalculationSchemes", "", sScheme, "<txtSchemeDesc>Schema 60</txtSchemeDesc>");
            Assert.Equal("Lager 60", DataMethods.gsGetDBValue(oClientInfo, "WarehouseDesc", "tdWarehouses", "WarehouseID=" + sWarehouse));
            Assert.Equal("Schema 60", DataMethods.gsGetDBValue(oClientInfo, "SchemeDesc", "tdCalculationSchemes", "SchemeID=" + sScheme));
        }
        finally
        {
            DataMethods2.glDBDelete(oClientInfo, "tdWarehouseDivisions", "WarehouseID=" + sWarehouse);
            DataMethods2.glDBDelete(oClientInfo, "tdWarehouses", "WarehouseID=" + sWarehouse);
            // Versions go before schemes because the new scheme got its first version when it was
            // saved.
            DataMethods2.glDBDelete(oClientInfo, "tdCalculationSchemeVersions", "SchemeID=" + sScheme);
            DataMethods2.glDBDelete(oClientInfo, "tdCalculationSchemes", "SchemeID=" + sScheme);
        }
    }

    // 097 WPProductCatalogs after the General save: a direct name once only (the save undone); a
    // copied catalog takes the products of its source.
    [Fact]
    public void ProductCatalogSaveKeepsDirectNamesUniqueAndCopiesTheProducts()
    {
        var oClientInfo = goSession();
        // Prepares catalog IDs before the two catalogs are saved.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProductCatalogs");
        string sA = gsSaved("WPProductCatalogs", "<txtCatalogName>Katalog 35 A</txtCatalogName><txtDirectCallName>katalog-35-a</txtDirectCallName>");
        // Two products are put into catalog A so that the copy has rows to take.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductCatalogProducts (CatalogID, ProductID, ProductSortOrder) VALUES (" + sA + ", 9211, 1), (" + sA + ", 9212, 2)");
        string sB = gsSaved("WPProductCatalogs", "<txtCatalogName>Katalog 35 B</txtCatalogName><txtDirectCallName>katalog-35-b</txtDirectCallName>", sCopySourceID: sA);
        Assert.Equal("katalog-35-b", DataMethods.gsGetDBValue(oClientInfo, "DirectCallName", "tdProductCatalogs", "CatalogID=" + sB));
        // Catalog B was saved as a copy of A and holds both of A's products.
        Assert.Equal(2, glCount(oClientInfo, "tdProductCatalogProducts", "CatalogID=" + sB));
        mRefused("Direktname", "WPProductCatalogs", "<txtCatalogName>Katalog 35 B</txtCatalogName><txtDirectCallName>katalog-35-a</txtDirectCallName>", sB,
            "<txtCatalogName>Katalog 35 B</txtCatalogName><txtDirectCallName>katalog-35-b</txtDirectCallName>");
        Assert.Equal("katalog-35-b", DataMethods.gsGetDBValue(oClientInfo, "DirectCallName", "tdProductCatalogs", "CatalogID=" + sB));
        mRefused("Missing;CatalogName", "WPProductCatalogs", "<txtDirectCallName>katalog-35-c</txtDirectCallName>");
        DataMethods2.glDBDelete(oClientInfo, "tdProductCatalogProducts", "CatalogID IN (" + sA + "," + sB + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdProductCatalogs", "CatalogID IN (" + sA + "," + sB + ")");
    }

    // 097 WebShopProductCatalogs (through 014's special-detail save): the General save stores a
    // new catalog, whose detail page is then cached per shop language; a shop language dropped
    // loses its row.
    [Fact]
    public void SavedShopCatalogGetsOneCachedDetailPerShopLanguage()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProductCatalogs");
        // Shop 1 is left with the one language D, so each catalog should get exactly one cached
        // detail row.
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopLanguages", "WebShopID=1");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebshopLanguages(WebShopID,ShopLanguage) VALUES (1,'D')");
        foreach (string sNo in new[] { "A", "B" })
        {
            string sCatalog = gsSaved("WebShopProductCatalogs", "<txtCatalogName>Shopkatalog 35 " + sNo + "</txtCatalogName>");
            Assert.Equal("Shopkatalog 35 " + sNo, DataMethods.gsGetDBValue(oClientInfo, "CatalogName", "tdProductCatalogs", "CatalogID=" + sCatalog));
            // Only a marker within the cached HTML is checked, not the whole page.
            Assert.Contains("clsTDDetailProductDetail", DataMethods.gsGetDBValue(oClientInfo, "HTMLDetailProductDetailCache", "tdWebshopLanguagesCatalogs", "ShopLanguage='D' AND CatalogID=" + sCatalog));
        }
        string sEdited = DataMethods.gsGetDBValue(oClientInfo, "CatalogID", "tdProductCatalogs", "CatalogName='Shopkatalog 35 A'");
        // Adds a row for language E, which shop 1 no longer has, to the edited catalog. Saving the
        // catalog is expected to drop it.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWebshopLanguagesCatalogs(WebShopID,ShopLanguage,CatalogID) VALUES (1,'E'," + sEdited + ")");
        gsSaved("WebShopProductCatalogs", "<txtCatalogName>Shopkatalog 35 A</txtCatalogName>", sEdited, "<txtCatalogName>Shopkatalog 35 A</txtCatalogName>");
        // The language read back for the edited catalog is D, the shop's only language.
        Assert.Equal("D", DataMethods.gsGetDBValue(oClientInfo, "ShopLanguage", "tdWebshopLanguagesCatalogs", "CatalogID=" + sEdited));
        mRefused("Missing;CatalogName", "WebShopProductCatalogs", "<txtCatalogDesc>ohne Namen</txtCatalogDesc>");
        // Cached rows go before catalogs because the subquery finds them by catalog name.
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopLanguagesCatalogs", "CatalogID IN (SELECT CatalogID FROM tdProductCatalogs WHERE CatalogName LIKE 'Shopkatalog 35%')");
        DataMethods2.glDBDelete(oClientInfo, "tdProductCatalogs", "CatalogName LIKE 'Shopkatalog 35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdWebshopLanguages", "WebShopID=1");
    }

    // 097 Dimensions, OrderTexts, KnowledgeBaseEntry after the General save: a copied dimension
    // takes its source's values (a serial-number dimension none, but its format), a copied text its
    // languages, a knowledge base entry the question and reply of its pages.
    [Fact]
    public void CopiedDimensionsAndTextsTakeTheirSourcesRowsAndEntriesTheirMemos()
    {
        var oClientInfo = goSession();
        // Prepares IDs for the four tables that get new rows in this test.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdDimensions", "tdDimensionValues", "tdOrderTexts", "tdKnowledgeBase");
        DataMethods2.glDBDelete(oClientInfo, "tdDimensionTypes", "DimensionTypeID=3500001");
        // A dimension type marked as a serial number (IsSerialNumber -1), used further down to
        // show that such a copy takes no values.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDimensionTypes (DimensionTypeID, DimensionTypeDesc, IsSerialNumber) VALUES (3500001, 'Seriennummer 35', -1)");
        foreach (string sNo in new[] { "1", "2" })
        {
            // Dimension 1 is the copy source and is expected to have two values, the second one
            // "blau". Both saves copy from it, so each copy gets its own two rows.
            string sDimension = gsSaved("Dimensions", "<txtDimensionName>Dim 35 " + sNo + "</txtDimensionName><cboDimensionType>1</cboDimensionType>", sCopySourceID: "1");
            Assert.Equal(2, glCount(oClientInfo, "tdDimensionValues", "DimensionID=" + sDimension));
            Assert.Equal("blau", DataMethods.gsGetDBValue(oClientInfo, "ValueDesc", "tdDimensionValues", "DimensionID=" + sDimension + " AND OrderIndex=2"));

            string sSource = gsSaved("OrderTexts", "<txtTextDesc>Text 35 " + sNo + "</txtTextDesc>");
            // An English text is added to the source only after it was saved, so the copy below
            // can only get it by copying.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdOrderTextLanguages (TextID, Language, TextContent) VALUES (" + sSource + ", 'EN', 'Thank you')");
            string sCopy = gsSaved("OrderTexts", "<txtTextDesc>Text 35 " + sNo + " Kopie</txtTextDesc>", sCopySourceID: sSource);
            Assert.Equal("Thank you", DataMethods.gsGetDBValue(oClientInfo, "TextContent", "tdOrderTextLanguages", "TextID=" + sCopy + " AND Language='EN'"));

            // The question and the reply are posted on pages 2 and 3, each inside a nested
            // DlgParams, and end up in the entry's own columns.
            string sEntry = gsSaved("KnowledgeBase", "<txtEntryDesc>Frage 35 " + sNo + "</txtEntryDesc>" +
                "<txtXmlMasterPage2><DlgParams><Text>Wie? " + sNo + "</Text></DlgParams></txtXmlMasterPage2><txtXmlMasterPage3><DlgParams><Text>So. " + sNo + "</Text></DlgParams></txtXmlMasterPage3>");
            Assert.Equal("Wie? " + sNo, DataMethods.gsGetDBValue(oClientInfo, "EntryQuestion", "tdKnowledgeBase", "KnowledgeBaseID=" + sEntry));
            Assert.Equal("So. " + sNo, DataMethods.gsGetDBValue(oClientInfo, "EntryReply", "tdKnowledgeBase", "KnowledgeBaseID=" + sEntry));
        }
        // Copying the same source with the serial-number type gives no values at all.
        string sSerial = gsSaved("Dimensions", "<txtDimensionName>Dim 35 S</txtDimensionName><cboDimensionType>3500001</cboDimensionType>", sCopySourceID: "1");
        Assert.Equal(0, glCount(oClientInfo, "tdDimensionValues", "DimensionID=" + sSerial));
        // The serial dimension's format is expected to be fifty tildes.
        Assert.Equal(new string('~', 50), DataMethods.gsGetDBValue(oClientInfo, "DimensionFormat", "tdDimensions", "DimensionID=" + sSerial));
        mRefused("Missing;DimensionName", "Dimensions", "<cboDimensionType>1</cboDimensionType>");
        mRefused("Missing;TextDesc", "OrderTexts", "<cboDivisionNr>1</cboDivisionNr>");
        mRefused("Missing;EntryDesc", "KnowledgeBase", "<txtEntryDesc></txtEntryDesc>");
        // Dimension values, then texts' languages, are removed before their parents, because the
        // subqueries find them by their parents' marker names.
        DataMethods2.glDBDelete(oClientInfo, "tdDimensionValues", "DimensionID IN (SELECT DimensionID FROM tdDimensions WHERE DimensionName LIKE 'Dim 35%')");
        DataMethods2.glDBDelete(oClientInfo, "tdDimensions", "DimensionName LIKE 'Dim 35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdDimensionTypes", "DimensionTypeID=3500001");
        DataMethods2.glDBDelete(oClientInfo, "tdOrderTextLanguages", "TextID IN (SELECT TextID FROM tdOrderTexts WHERE TextDesc LIKE 'Text 35%')");
        DataMethods2.glDBDelete(oClientInfo, "tdOrderTexts", "TextDesc LIKE 'Text 35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdKnowledgeBase", "EntryDesc LIKE 'Frage 35%'");
    }

    // 094 CostCenterAllocations, CostObjectiveAllocations after the General save: a copied
    // allocation takes the lines of its source.
    [Theory]
    [InlineData("CostCenterAllocations")]
    [InlineData("CostObjectiveAllocations")]
    public void CopiedAllocationTakesTheLinesOfItsSource(string sEdit)
    {
        var oClientInfo = goSession();
        // The position table comes from the edit name minus its trailing s. For example,
        // "CostCenterAllocations" gives "tdCostCenterAllocationPos".
        string sPos = "td" + sEdit.TrimEnd('s') + "Pos";
        SaveTestIDs.mFromOwnRange(oClientInfo, "td" + sEdit, sPos);
        DataMethods2.glDBDelete(oClientInfo, sPos, "AllocationID=3500001");
        // Two lines of source allocation 3500001 with values 60 and 40. Only the lines are
        // inserted, because the copy reads them by the source ID.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO " + sPos + " (PosID, AllocationID, CostID, PosValue) VALUES (3500001, 3500001, 11, 60), (3500002, 3500001, 12, 40)");
        string sCopy = gsSaved(sEdit, "<txtAllocationDesc>Umlage 35</txtAllocationDesc>", sCopySourceID: "3500001");
        // The copy's line for cost 12 keeps the value 40 of the matching source line.
        Assert.Equal(40m, DataMethods.gcGetDBValue(oClientInfo, "PosValue", sPos, "AllocationID=" + sCopy + " AND CostID=12", 0m));
        Assert.Equal(2, glCount(oClientInfo, sPos, "AllocationID=" + sCopy));
        // Removes the fixed source lines and the copy's lines in one call.
        DataMethods2.glDBDelete(oClientInfo, sPos, "AllocationID IN (3500001, " + sCopy + ")");
        DataMethods2.glDBDelete(oClientInfo, "td" + sEdit, "AllocationID=" + sCopy);
    }

    // 101 LinkedContract after the General save: a contract linked to itself is refused and the
    // edit undone, a copied one takes the orders of its source; 097 DataViewTables: a data view
    // saved under a new name (General) takes the fields of the view it was made from.
    [Fact]
    public void CopiedContractsAndDataViewsTakeTheirSourcesRows()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSalesOrderContracts", "tdSalesOrderContractOrders");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderContractOrders", "ContractID=3500001");
        // One order row of source contract 3500001, with order type 2 and print quantity 3. Only
        // the order row is inserted, since the copy is looked up by the source ID.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderContractOrders (ContractOrderID, ContractID, OrderType, PrintQuantity) VALUES (3500001, 3500001, 2, 3)");
        foreach (string sNo in new[] { "1", "2" })
        {
            string sNew = gsSaved("SalesOrderContracts", "<txtCustomerID>12211</txtCustomerID><txtContractNumber>V35-" + sNo + "</txtContractNumber><txtContractDesc>Wartung</txtContractDesc>", sCopySourceID: "3500001");
            Assert.Equal("V35-" + sNo, DataMethods.gsGetDBValue(oClientInfo, "ContractNumber", "tdSalesOrderContracts", "ContractID=" + sNew));
            // Each copy gets the source's order row, still with print quantity 3.
            Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "PrintQuantity", "tdSalesOrderContractOrders", "ContractID=" + sNew + " AND OrderType=2"));
        }
        // The first contract is found again by its number, because the loop kept only the last ID.
        string sFirst = DataMethods.gsGetDBValue(oClientInfo, "ContractID", "tdSalesOrderContracts", "ContractNumber='V35-1'");
        mRefused("mit sich selbst", "SalesOrderContracts", "<txtCustomerID>12211</txtCustomerID><txtContractDesc>Wartung neu</txtContractDesc><txtLinkedContractID>" + sFirst + "</txtLinkedContractID>",
            sFirst, "<txtCustomerID>12211</txtCustomerID><txtContractDesc>Wartung</txtContractDesc>");
        Assert.Equal("Wartung", DataMethods.gsGetDBValue(oClientInfo, "ContractDesc", "tdSalesOrderContracts", "ContractID=" + sFirst));
        mRefused("Missing;CustomerID", "SalesOrderContracts", "<txtContractNumber>V35-3</txtContractNumber>");
        // The OR also removes the source order row, which belongs to no contract with a V35
        // number.
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderContractOrders", "ContractID IN (SELECT ContractID FROM tdSalesOrderContracts WHERE ContractNumber LIKE 'V35-%') OR ContractID=3500001");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderContracts", "ContractNumber LIKE 'V35-%'");

        foreach (string sName in new[] { "CurrentMonth35a", "CurrentMonth35b" })
        {
            // A view saved under a new name with CurrentMonth as the view it comes from. Its field
            // definitions are expected to be copied from CurrentMonth.
            Assert.Equal(sName, gsSaved("DataViewTables", "<txtDataViewName>" + sName + "</txtDataViewName><txtTableName>tsDataViewTemp</txtTableName>" +
                "<txtPrimaryKeyName>TempID</txtPrimaryKeyName><txtOrigDataViewName>CurrentMonth</txtOrigDataViewName>"));
            Assert.Equal("Tag im Monat", DataMethods.gsGetDBValue(oClientInfo, "FieldDesc", "tsDataViewFields", "DataViewName='" + sName + "' AND FieldName='ViewOrder'"));
            Assert.Equal("TempID", DataMethods.gsGetDBValue(oClientInfo, "PrimaryKeyName", "tsDataViewTables", "DataViewName='" + sName + "'"));
            // Each view's rows are removed inside the loop, so the second save starts with nothing
            // left from the first.
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewFields", "DataViewName='" + sName + "'");
            DataMethods2.glDBDelete(oClientInfo, "tsDataViewTables", "DataViewName='" + sName + "'");
        }
        mRefused("Missing;DataViewName", "DataViewTables", "<txtTableName>tsDataViewTemp</txtTableName>");
    }

    // 097 SCProductProfiles after the General save: a copied shop product profile takes the field
    // assignments and properties of its source.
    [Fact]
    public void CopiedShopProductProfilesTakeTheirSourcesAssignmentsAndProperties()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSCProductProfiles", "tdSCProductProfileFieldAssignments");
        string sSource = gsSaved("SCProductProfiles", "<txtProfileDesc>Profil 35 Quelle</txtProfileDesc><cboShopID>947</cboShopID>");
        Assert.Equal(947, DataMethods.glGetDBValue(oClientInfo, "ShopID", "tdSCProductProfiles", "ProductProfileID=" + sSource));
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCProductProfileFieldAssignments (ProductProfileFieldAssignmentID, ProductProfileID, FieldID, MaxFieldLength, ShopFieldName) " +
            "VALUES (3500001, " + sSource + ", 5, 80, 'name')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCProductProfileProperties (ProductProfileID, PropertyName, PropertyValue) VALUES (" + sSource + ", 'Tax', '19')");
        foreach (string sNo in new[] { "1", "2" })
        {
            string sCopy = gsSaved("SCProductProfiles", "<txtProfileDesc>Profil 35 " + sNo + "</txtProfileDesc>", sCopySourceID: sSource);
            Assert.Equal(80, DataMethods.glGetDBValue(oClientInfo, "MaxFieldLength", "tdSCProductProfileFieldAssignments", "ProductProfileID=" + sCopy + " AND ShopFieldName='name'"));
            Assert.Equal("19", DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdSCProductProfileProperties", "ProductProfileID=" + sCopy + " AND PropertyName='Tax'"));
        }
        mRefused("Missing;ProfileDesc", "SCProductProfiles", "<cboShopID>947</cboShopID>");
        const string Profiles = "ProductProfileID IN (SELECT ProductProfileID FROM tdSCProductProfiles WHERE ProfileDesc LIKE 'Profil 35%')";
        DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfileFieldAssignments", Profiles);
        DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfileProperties", Profiles);
        DataMethods2.glDBDelete(oClientInfo, "tdSCProductProfiles", "ProfileDesc LIKE 'Profil 35%'");
    }

    // 097 MailFolder after the General save: a folder takes its owner (none given: left unset);
    // a folder given to another owner leaves the old owner's folder tree with its sub-folders,
    // which are marked as removed by hand.
    [Fact]
    public void MailFolderSaveSetsTheOwnerAndTakesTheFolderOutOfTheOldOwnersTree()
    {
        var oClientInfo = goSession();
        // Prepares folder IDs before the two folders are saved.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdMailFolders");
        string sFirst = gsSaved("MailFolders", "<txtMailFolderName>Postfach 35 A</txtMailFolderName><cboOwner>U35A</cboOwner>");
        string sSecond = gsSaved("MailFolders", "<txtMailFolderName>Postfach 35 B</txtMailFolderName><cboOwner></cboOwner>");
        Assert.Equal("U35A", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + sFirst));
        // An empty owner is stored as no owner, read back as an empty string.
        Assert.Equal("", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + sSecond));
        Assert.Equal("Postfach 35 B", DataMethods.gsGetDBValue(oClientInfo, "MailFolderName", "tdMailFolders", "MailFolderID=" + sSecond));

        // Folder trees: the first folder at the top of U35A's tree, the second folder beneath it
        // in U35A's tree ('0001.0001.'), and the second folder also in U35C's tree.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolderTrees (MailFolderID, Owner, FolderTree) VALUES (" + sFirst + ", 'U35A', '0001.'), (" +
            sSecond + ", 'U35A', '0001.0001.'), (" + sSecond + ", 'U35C', '0001.')");
        // The first folder is given from owner U35A to U35B, using the originals that hold U35A.
        gsSaved("MailFolders", "<txtMailFolderName>Postfach 35 A</txtMailFolderName><cboOwner>U35B</cboOwner>", sFirst, "<txtMailFolderName>Postfach 35 A</txtMailFolderName><cboOwner>U35A</cboOwner>");
        Assert.Equal("U35B", DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + sFirst));
        // No U35A rows remain, so the first folder and its sub-folder, the second folder, both
        // left U35A's tree.
        Assert.Equal(0, glCount(oClientInfo, "tdMailFolderTrees", "Owner='U35A'"));
        // The second folder's row in U35C's tree stays, so only the old owner's tree was touched.
        Assert.Equal(1, glCount(oClientInfo, "tdMailFolderTrees", "Owner='U35C'"));
        // The sub-folder that left the old tree is marked with RemoveManuell -1.
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "RemoveManuell", "tdMailFolders", "MailFolderID=" + sSecond));
        mRefused("Missing;MailFolderName", "MailFolders", "<cboOwner>U35A</cboOwner>");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderTrees", "Owner LIKE 'U35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID IN (" + sFirst + "," + sSecond + ")");
    }

    // 097 WPTexts after the General save: a copied web portal text takes its source's contents,
    // documents, catalogs and attribute values; a new text without a source gets none.
    [Fact]
    public void WebPortalTextCopyTakesTheSourcesContentsDocumentsAndCatalogs()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdWPTexts");
        // The source text is inserted directly under a fixed ID, with two contents (DE and EN),
        // one document and one catalog.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTexts (TextID, TextDesc) VALUES (3500101, 'Text 35 Quelle')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTextContents (TextID, LanguageID, TextHeader, TextLong) VALUES (3500101, 'DE', 'Willkommen', 'Langer Text'), (3500101, 'EN', 'Welcome', 'Long text')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTextDocuments (TextID, DocumentID, PosIndex, ShowImage) VALUES (3500101, 3500199, 2, -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPTextCatalogTexts (TextID, CatalogName) VALUES (3500101, 'Katalog 35')");

        string sPlain = gsSaved("WPTexts", "<txtTextDesc>Text 35 neu</txtTextDesc>");
        string sCopy = gsSaved("WPTexts", "<txtTextDesc>Text 35 Kopie</txtTextDesc>", sCopySourceID: "3500101");
        Assert.Equal("Text 35 Kopie", DataMethods.gsGetDBValue(oClientInfo, "TextDesc", "tdWPTexts", "TextID=" + sCopy));
        Assert.Equal("Welcome", DataMethods.gsGetDBValue(oClientInfo, "TextHeader", "tdWPTextContents", "TextID=" + sCopy + " AND LanguageID='EN'"));
        Assert.Equal(2, glCount(oClientInfo, "tdWPTextContents", "TextID=" + sCopy));
        // The copied document row keeps the source's position index of 2.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "PosIndex", "tdWPTextDocuments", "TextID=" + sCopy + " AND DocumentID=3500199"));
        Assert.Equal("Katalog 35", DataMethods.gsGetDBValue(oClientInfo, "CatalogName", "tdWPTextCatalogTexts", "TextID=" + sCopy));
        // A text saved without a copy source gets no contents.
        Assert.Equal(0, glCount(oClientInfo, "tdWPTextContents", "TextID=" + sPlain));
        mRefused("Missing;TextDesc", "WPTexts", "<txtTextDesc></txtTextDesc>");
        // Covers the fixed source, the plain text and the copy in every table, and tdWPTexts comes
        // last.
        foreach (string sTable in new[] { "tdWPTextContents", "tdWPTextDocuments", "tdWPTextCatalogTexts", "tdWPTexts" })
            DataMethods2.glDBDelete(oClientInfo, sTable, "TextID IN (3500101, " + sPlain + ", " + sCopy + ")");
    }

    // 097 SCShops after the General save: a shop saved as the copy of another takes the source's
    // mapping rows, each with the new shop and a key of its own.
    [Fact]
    public void ShopConnectorCopyTakesTheSourceShopsMappings()
    {
        var oClientInfo = goSession();
        // The thirteen mapping tables a shop copy is expected to fill. The same array drives the
        // ID setup, the count check and the cleanup, so a table added here is handled in all three
        // places.
        string[] sTables = { "tdSCShopProperties", "tdSCDimensions", "tdSCProductGroups", "tdSCShopPriceGroupsCustomers", "tdSCShopOrderStates", "tdSCShopUnits",
            "tdSCShopCountries", "tdSCShopLanguages", "tdSCShopPaymentConditions", "tdSCShopShipmentConditions", "tdSCShopTaxProducts", "tdSCShopCurrencies", "tdSCAddressTitles" };
        SaveTestIDs.mFromOwnRange(oClientInfo, sTables);
        // Shops get their IDs prepared separately from the mapping tables, but the same way.
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSCShops");
        // Every source row belongs to shop 3500201, which is never inserted into tdSCShops; the
        // copy reads the rows by that ID. The properties table gets two rows and each other table
        // one.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopProperties (ShopID, PropertyName, PropertyValue) VALUES (3500201, 'APIURL', 'http://shop35'), (3500201, 'Timeout', '30')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCDimensions (ShopDimensionID, DimensionID, ShopID, ShopValue, ShopValueCode) VALUES (3500201, 4, 3500201, 'Farbe', 'color')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCProductGroups (ProductGroupName, ShopID, ShopAttributeSetID) VALUES ('Schrauben', 3500201, 7)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopPriceGroupsCustomers (ShopPriceGroupsCustomersID, ShopID, PriceGroupName, ShopValue) VALUES (3500201, 3500201, 'Händler', 'B2B')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopOrderStates (ShopOrderStateID, OrderStateID, ShopID, ShopValue) VALUES (3500201, 3, 3500201, 'shipped')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopUnits (ShopUnitID, ShopID, UnitName, ShopValue) VALUES (3500201, 3500201, 'Stk', 'pcs')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopCountries (ShopCountryID, ShopID, CountryID, ShopValue, B2CTemplateCustomerID, B2BTemplateCustomerID) VALUES (3500201, 3500201, 'DE', 'de', 11, 12)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopLanguages (ShopLanguageID, ShopID, LanguageID, ShopValue, ShopDefaultLanguage) VALUES (3500201, 3500201, 'DE', 'de_DE', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopPaymentConditions (ShopPaymentConditionID, ShopID, PaymentConditionID, ShopValue, CondIsPayed) VALUES (3500201, 3500201, 5, 'paypal', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopShipmentConditions (ShopShipmentConditionID, ShopID, ShipmentCondName, ShopValue) VALUES (3500201, 3500201, 'DHL', 'dhl')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopTaxProducts (ShopTaxProductID, ShopID, TaxID, ShopValue) VALUES (3500201, 3500201, 1, '19')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCShopCurrencies (ShopCurrencyID, ShopID, CurrUnit, ShopValue, ShopDefaultCurrency) VALUES (3500201, 3500201, 'EUR', 'eur', -1)");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSCAddressTitles (ConnectorAddressTitleID, AddressTitleID, ShopID, ShopValue) VALUES (3500201, 2, 3500201, 'Mrs')");

        string sCopy = gsSaved("SCShops", "<txtShopDesc>Shop 35 Kopie</txtShopDesc>", sCopySourceID: "3500201");
        // Each mapping table must hold as many rows for the copy as for the source. For example,
        // tdSCShopProperties must hold two.
        foreach (string sTable in sTables)
            Assert.Equal(glCount(oClientInfo, sTable, "ShopID=3500201"), glCount(oClientInfo, sTable, "ShopID=" + sCopy));
        Assert.Equal("Shop 35 Kopie", DataMethods.gsGetDBValue(oClientInfo, "ShopDesc", "tdSCShops", "ShopID=" + sCopy));
        Assert.Equal("30", DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdSCShopProperties", "ShopID=" + sCopy + " AND PropertyName='Timeout'"));
        // The copied unit row gets a key of its own instead of repeating the source's 3500201.
        Assert.NotEqual(3500201, DataMethods.glGetDBValue(oClientInfo, "ShopUnitID", "tdSCShopUnits", "ShopID=" + sCopy));
        // Columns beyond the shop and the key are kept. For example, the B2B template customer 12
        // is copied.
        Assert.Equal(12, DataMethods.glGetDBValue(oClientInfo, "B2BTemplateCustomerID", "tdSCShopCountries", "ShopID=" + sCopy));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "CondIsPayed", "tdSCShopPaymentConditions", "ShopID=" + sCopy));
        Assert.Equal("Mrs", DataMethods.gsGetDBValue(oClientInfo, "ShopValue", "tdSCAddressTitles", "ShopID=" + sCopy + " AND AddressTitleID=2"));
        foreach (string sTable in sTables)
            DataMethods2.glDBDelete(oClientInfo, sTable, "ShopID IN (3500201, " + sCopy + ")");
        DataMethods2.glDBDelete(oClientInfo, "tdSCShops", "ShopID=" + sCopy);
    }

    // 097 PublicAppointmentProposals: saving an existing variant drops the portal's stored proposal
    // pages and values of that variant (names with "_" as such), no other's.
    [Fact]
    public void AppointmentProposalSaveDropsTheStoredPagesOfItsVariant()
    {
        var oClientInfo = goSession();
        // Variant 1200077 is fixed and inserted directly, so leftovers are cleared first.
        DataMethods2.glDBDelete(oClientInfo, "tdPublicAppointmentProposals", "AppointmentVariantID=1200077");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPublicAppointmentProposals (AppointmentVariantID, VariantDesc) VALUES (1200077, 'Termin 35')");
        DataMethods2.glDBDelete(oClientInfo, "tsClientValues", "ClientID='H35'");
        // Six stored page values. Only Values_3_1200077_9 and Number_3_1200077 name variant
        // 1200077 exactly. The others differ by a digit (12000770, 12000771) or by an X in place
        // of an underscore, so they check that the underscores are matched literally and not as
        // wildcards.
        foreach (string sName in new[] { "Values_3_1200077_9", "Number_3_1200077", "Values_3_12000770_9", "Number_3_12000771", "NumberX3_1200077", "Values_3_1200077X9" })
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsClientValues (ClientID, ValueName, ClientValue) VALUES ('H35', 'WebPortalParams_PublicProposalPage" + sName + "', '1')");
        gsSaved("PublicAppointmentProposals", "<txtVariantDesc>Termin 35 neu</txtVariantDesc>", "1200077", "<txtVariantDesc>Termin 35</txtVariantDesc>");
        Assert.Equal("Termin 35 neu", DataMethods.gsGetDBValue(oClientInfo, "VariantDesc", "tdPublicAppointmentProposals", "AppointmentVariantID=1200077"));
        // Four of the six values remain, which means exactly the two exact names were dropped.
        Assert.Equal(4, glCount(oClientInfo, "tsClientValues", "ClientID='H35'"));
        Assert.Equal(0, glCount(oClientInfo, "tsClientValues", "ClientID='H35' AND ValueName IN ('WebPortalParams_PublicProposalPageValues_3_1200077_9', 'WebPortalParams_PublicProposalPageNumber_3_1200077')"));
        DataMethods2.glDBDelete(oClientInfo, "tsClientValues", "ClientID='H35'");
        DataMethods2.glDBDelete(oClientInfo, "tdPublicAppointmentProposals", "AppointmentVariantID=1200077");
    }

    // 019 Attributes: the list values are checked before the General save of the attribute (its
    // name the record's ID).
    [Fact]
    public void AttributeSaveRefusesAListEntryLongerThanTheField()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdAttributes", "AttributeName LIKE 'Attr35%'");
        // A format template: {0} is the name suffix and {1} the second list entry. The field
        // length is 3 and the list is "ab;" plus that entry.
        string sValues = "<txtAttributeName>Attr35{0}</txtAttributeName><txtAttributeDesc>Form</txtAttributeDesc><cboAttributeType>5</cboAttributeType><txtFieldLength>3</txtFieldLength><DlgListValue>ab;{1}</DlgListValue>";
        // "abc" fits the field length of 3, so the attribute is saved under its name.
        Assert.Equal("Attr35A", gsSaved("Attributes", string.Format(sValues, "A", "abc")));
        // Type 1 with no list and no length is accepted too.
        Assert.Equal("Attr35B", gsSaved("Attributes", "<txtAttributeName>Attr35B</txtAttributeName><cboAttributeType>1</cboAttributeType>"));
        Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "FieldLength", "tdAttributes", "AttributeName='Attr35A'"));
        // The entry "abcd" is one character longer than the field, and the refusal names the
        // entry.
        mRefused("abcd", "Attributes", string.Format(sValues, "C", "abcd"));
        // A field length of 300 is refused with a text naming the field length.
        mRefused("Feldlänge", "Attributes", "<txtAttributeName>Attr35C</txtAttributeName><cboAttributeType>5</cboAttributeType><txtFieldLength>300</txtFieldLength>");
        mRefused("Missing;AttributeName", "Attributes", "<cboAttributeType>1</cboAttributeType>");
        // Still the two saved attributes, so none of the three refused saves left a row.
        Assert.Equal(2, glCount(oClientInfo, "tdAttributes", "AttributeName LIKE 'Attr35%'"));
        DataMethods2.glDBDelete(oClientInfo, "tdAttributes", "AttributeName LIKE 'Attr35%'");
    }

    // 021 TimeModelEntryReasons after the General save: a changed availability of a reason goes
    // to the time-model entries of that reason.
    [Fact]
    public void EntryReasonPassesAChangedAvailabilityToItsTimeModelEntries()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntryReasons", "ReasonID IN (3599, 3598)");
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntries", "TimeModelEntryID BETWEEN 3500001 AND 3500003");
        // Two reasons, both unavailable, so a change on one of them can be told apart from the
        // other.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntryReasons (ReasonID, ReasonDesc, Available) VALUES (3599, 'Urlaub 35', 0), (3598, 'Krank 35', 0)");
        // Entries 3500001 and 3500002 belong to reason 3599 and entry 3500003 to reason 3598, all
        // unavailable.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTimeModelEntries(TimeModelEntryID,ReasonID,Available) VALUES (3500001,3599,0),(3500002,3599,0),(3500003,3598,0)");
        // Only the availability of reason 3599 changes, from 0 to -1.
        gsSaved("TimeModelEntryReasons", "<txtReasonDesc>Urlaub 35</txtReasonDesc><chkAvailable>-1</chkAvailable>", "3599", "<txtReasonDesc>Urlaub 35</txtReasonDesc><chkAvailable>0</chkAvailable>");
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Available", "tdTimeModelEntryReasons", "ReasonID=3599"));
        // Both entries of reason 3599 became available.
        Assert.Equal(2, glCount(oClientInfo, "tdTimeModelEntries", "Available=-1 AND TimeModelEntryID BETWEEN 3500001 AND 3500003"));
        // The entry of reason 3598 stays 0. The extra argument 1 is unlike the expected 0.
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "Available", "tdTimeModelEntries", "TimeModelEntryID=3500003", 1));
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntries", "TimeModelEntryID BETWEEN 3500001 AND 3500003");
        DataMethods2.glDBDelete(oClientInfo, "tdTimeModelEntryReasons", "ReasonID IN (3599, 3598)");
    }

    // 022 Users: page 0 makes a new user (initials, hashed password, standard group; a taken name
    // refused), page 1 of that user (its ID) stores the ticked edition bits; page 1 without a user
    // is refused by name.
    [Fact]
    public void NewUserGetsInitialsAHashedPasswordTheStandardGroupAndItsEditions()
    {
        var oClientInfo = goSession();
        // Clears every BA0 user first, so the first new user is expected to get BA001.
        mDeleteUsers(oClientInfo);
        // The initials serve as the record ID. Both names are expected to get the BA prefix,
        // numbered in save order as BA001 and BA002.
        Assert.Equal("BA001", gsSaved("Users", "<txtUserName>Bäcker Walter</txtUserName><txtUserDesc>Walter B.</txtUserDesc><txtUserEMail>w@example.org</txtUserEMail>"));
        Assert.Equal("BA002", gsSaved("Users", "<txtUserName>Bauer Anna</txtUserName>"));
        // Only the length of the stored password is checked, not its value.
        Assert.Equal(44, DataMethods.gsGetDBValue(oClientInfo, "UserPwd", "tsUsers", "UserInitials='BA001'").Length);
        Assert.Equal("w@example.org", DataMethods.gsGetDBValue(oClientInfo, "UserEMail", "tsUsers", "UserInitials='BA001'"));
        // The new user is linked to the database named 'enterprise'.
        Assert.True(DataMethods.gbDBExists(oClientInfo, "UserID", "tsUserDatabases", "UserID='BA001' AND DatabaseName='enterprise'"));
        // The user description is stored as UserName in the database users table.
        Assert.Equal("Walter B.", DataMethods.gsGetDBValue(oClientInfo, "UserName", "tsDatabaseUsers", "UserInitials='BA001'"));
        // The second user, saved with a name only, still joins group AL001.
        Assert.True(DataMethods.gbDBExists(oClientInfo, "MemberName", "tsUserGroupMembers", "MemberName='BA002' AND UserGroup='AL001'"));
        // The first user's name again, as a new record, is refused as already taken.
        mRefused("existiert bereits", "Users", "<txtUserName>Bäcker Walter</txtUserName>");
        // No user name is posted, only a description.
        mRefused("Benutzernamen", "Users", "<txtUserDesc>ohne Namen</txtUserDesc>");

        // Wraps edition bits in page 3's values, between an empty Edt010 element and Edt0202 set
        // to 0, the shape the edition page posts.
        string Editions(string sBits) => "<txtXmlMasterPage3><DlgParams><Edt010/>" + sBits + "<Edt0202>0</Edt0202></DlgParams></txtXmlMasterPage3>";
        // Page 1 saves of an existing user return that user's initials.
        Assert.Equal("BA001", gsSaved("Users", Editions("<Edt0101>-1</Edt0101><Edt0104>-1</Edt0104>"), "BA001", lPage: 1));
        Assert.Equal("BA002", gsSaved("Users", Editions("<Edt0102>-1</Edt0102>"), "BA002", lPage: 1));
        Assert.Equal("0105,0200", DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsUserEditions", "UserName='BA001'"));
        Assert.Equal("0102,0200", DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsUserEditions", "UserName='BA002'"));
        // Page 1 with no user ID is refused with a text naming UserEditions.
        mRefused("UserEditions", "Users", Editions("<Edt0101>-1</Edt0101>"), lPage: 1);
        mDeleteUsers(oClientInfo);
    }

    // 022 Users page 1: the last edition is stored even when its number stands inside an earlier
    // entry (edition 103 after edition 010 with the bits 1 and 2, stored as "0103").
    [Fact]
    public void LastEditionIsStoredWhenAnEarlierEntryHoldsItsDigits()
    {
        var oClientInfo = goSession();
        mDeleteUsers(oClientInfo);
        Assert.Equal("BA001", gsSaved("Users", "<txtUserName>Baum Otto</txtUserName>"));
        // A page 1 save with two blocks, 010 and 103, checked against the stored string below.
        Assert.Equal("BA001", gsSaved("Users", "<txtXmlMasterPage3><DlgParams><Edt010/><Edt0101>-1</Edt0101><Edt0102>-1</Edt0102><Edt103/><Edt1031>-1</Edt1031></DlgParams></txtXmlMasterPage3>", "BA001", lPage: 1));
        Assert.Equal("0103,1031", DataMethods.gsGetDBValue(oClientInfo, "Edition", "tsUserEditions", "UserName='BA001'"));
        mDeleteUsers(oClientInfo);
    }

    /// <summary>
    /// Removes every user row whose key starts with BA0 from the five user tables. It runs both
    /// before and after each user test.
    /// </summary>
    static void mDeleteUsers(ClientInfo oClientInfo)
    {
        foreach (string sTable in new[] { "tsUsers", "tsDatabaseUsers" }) DataMethods2.glDBDelete(oClientInfo, sTable, "UserInitials LIKE 'BA0%'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserDatabases", "UserID LIKE 'BA0%'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserGroupMembers", "MemberName LIKE 'BA0%'");
        DataMethods2.glDBDelete(oClientInfo, "tsUserEditions", "UserName LIKE 'BA0%'");
    }

    // 097 Countries, 101 SalesAlternativePosTypes after the General save: a new default country
    // or default position type (the new record, by the ID the save gave it) resets the others.
    [Fact]
    public void NewDefaultCountryAndDefaultPosTypeResetTheOthers()
    {
        var oClientInfo = goSession();
        // Keeps the current default countries so they can be restored, since saving a new default
        // resets the others.
        string sDefaults = DataMethods.gsGetDBValue(oClientInfo, "STRING_AGG(CountryID, ',')", "tdCountries", "Webshopdefault<>0");
        DataMethods2.glDBDelete(oClientInfo, "tdCountries", "CountryID IN ('Q1','Q2')");
        Assert.Equal("Q1", gsSaved("Countries", "<txtCountryID>Q1</txtCountryID><txtCountryDesc>Erstland</txtCountryDesc><chkWebshopdefault>-1</chkWebshopdefault>"));
        Assert.Equal("Q2", gsSaved("Countries", "<txtCountryID>Q2</txtCountryID><txtCountryDesc>Zweitland</txtCountryDesc><chkWebshopdefault>-1</chkWebshopdefault>"));
        // Q1 lost its default once Q2 was saved as the default. The extra argument 1 is unlike the
        // expected 0.
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "Webshopdefault", "tdCountries", "CountryID='Q1'", 1));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "Webshopdefault", "tdCountries", "CountryID='Q2'", 0));
        Assert.Equal("Zweitland", DataMethods.gsGetDBValue(oClientInfo, "CountryDesc", "tdCountries", "CountryID='Q2'"));
        mRefused("Missing;CountryID", "Countries", "<txtCountryDesc>ohne Kennung</txtCountryDesc>");
        DataMethods2.glDBDelete(oClientInfo, "tdCountries", "CountryID IN ('Q1','Q2')");
        // Restores the old defaults. The kept list is quoted per item. For example, "X,Y" becomes
        // IN ('X','Y').
        if (sDefaults != "") DataMethods2.glDBUpdate(oClientInfo, "tdCountries", "Webshopdefault=-1", "CountryID IN ('" + sDefaults.Replace(",", "','") + "')");

        SaveTestIDs.mFromOwnRange(oClientInfo, "tdSalesOrderPosAlternativeTypes");
        // The position types are numeric, so the kept list is cast to text for STRING_AGG and
        // restored below without quotes.
        string sDefaultTypes = DataMethods.gsGetDBValue(oClientInfo, "STRING_AGG(CAST(TypeID AS varchar), ',')", "tdSalesOrderPosAlternativeTypes", "DefaultType<>0");
        string sA = gsSaved("SalesAlternativePosTypes", "<txtTypeDesc>Alternative 35 A</txtTypeDesc><chkDefaultType>-1</chkDefaultType>");
        string sB = gsSaved("SalesAlternativePosTypes", "<txtTypeDesc>Alternative 35 B</txtTypeDesc><chkDefaultType>-1</chkDefaultType>");
        // Type A lost its default once type B was saved as the default.
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DefaultType", "tdSalesOrderPosAlternativeTypes", "TypeID=" + sA, 1));
        Assert.Equal(-1, DataMethods.glGetDBValue(oClientInfo, "DefaultType", "tdSalesOrderPosAlternativeTypes", "TypeID=" + sB, 0));
        mRefused("Missing;TypeDesc", "SalesAlternativePosTypes", "<chkDefaultType>-1</chkDefaultType>");
        DataMethods2.glDBDelete(oClientInfo, "tdSalesOrderPosAlternativeTypes", "TypeID IN (" + sA + "," + sB + ")");
        if (sDefaultTypes != "") DataMethods2.glDBUpdate(oClientInfo, "tdSalesOrderPosAlternativeTypes", "DefaultType=-1", "TypeID IN (" + sDefaultTypes + ")");
    }

    // 097 ProductGroups after the General save: a copied product group takes its source's
    // attributes.
    [Fact]
    public void CopiedProductGroupTakesTheAttributesOfItsSource()
    {
        var oClientInfo = goSession();
        // Source group WG35A is inserted directly, with two attributes for the copy to take.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductGroups (ProductGroupName) VALUES ('WG35A')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProductGroupAttributes (ProductGroup, AttributeName) VALUES ('WG35A', 'Farbe'), ('WG35A', 'Länge')");
        // The group name is the record ID, so the posted name comes back. The tree value comes
        // from the page, not from the source.
        Assert.Equal("WG35B", gsSaved("ProductGroups", "<txtProductGroupName>WG35B</txtProductGroupName><txtProductGroupTree>35/B</txtProductGroupTree>", sCopySourceID: "WG35A"));
        Assert.Equal(2, glCount(oClientInfo, "tdProductGroupAttributes", "ProductGroup='WG35B'"));
        Assert.Equal("35/B", DataMethods.gsGetDBValue(oClientInfo, "ProductGroupTree", "tdProductGroups", "ProductGroupName='WG35B'"));
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroupAttributes", "ProductGroup LIKE 'WG35%'");
        DataMethods2.glDBDelete(oClientInfo, "tdProductGroups", "ProductGroupName LIKE 'WG35%'");
    }

    // 100 ProductVariants (BaseProducts page 2) before the General save of the variant: with
    // CheckEAN, a variant's EAN number may not be one a product holds (the save undone); a new
    // variant's own number passes the check.
    [Fact]
    public void VariantPageRefusesAnEANNumberAProductHolds()
    {
        var oClientInfo = goSession();
        SaveTestIDs.mFromOwnRange(oClientInfo, "tdProductVariants");
        // Keeps the current CheckEAN value so it can be restored after the test turns it on.
        int lCheckEAN = GeneralProperties.glGetGeneralProperty(oClientInfo, "CheckEAN");
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", -1);
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID=3500001");
        // A product holding the EAN that the variants below try to take.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdProducts (ProductID, ProductNumber, EANNumber) VALUES (3500001, 'P35-E', '4000000035001')");
        const string Variant = "<txtProductID>9561</txtProductID><txtVariantDesc>rot/M 35</txtVariantDesc><txtEANNumber>{0}</txtEANNumber>";
        // A new variant on page 2 with an EAN that no product holds is saved.
        string sVariant = gsSaved("BaseProducts", string.Format(Variant, "4000000035009"), lPage: 2);
        Assert.Equal("4000000035009", DataMethods.gsGetDBValue(oClientInfo, "EANNumber", "tdProductVariants", "VariantID=" + sVariant));
        mRefused("4000000035001", "BaseProducts", string.Format(Variant, "4000000035001"), sVariant, string.Format(Variant, "4000000035009"), 2);
        Assert.Equal("4000000035009", DataMethods.gsGetDBValue(oClientInfo, "EANNumber", "tdProductVariants", "VariantID=" + sVariant));
        // A new variant with the product's EAN is refused as well.
        mRefused("4000000035001", "BaseProducts", string.Format(Variant, "4000000035001"), lPage: 2);
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "CheckEAN", lCheckEAN);
        DataMethods2.glDBDelete(oClientInfo, "tdProductVariants", "VariantDesc='rot/M 35'");
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductID=3500001");
    }
}
