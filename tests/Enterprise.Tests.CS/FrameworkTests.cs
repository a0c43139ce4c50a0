/*
 * Checks framework services against rows each test writes into the user, property, dictionary,
 * placeholder, permission, combo, dialog and document tables. Most tests work in the seeded
 * administrator session from goSession. The login test builds a client info by hand with
 * moLicensedClientInfo, logs in through Tools.gbLogin, and then opens the new session through the
 * client id the login set. The permission tests set rights through the administration calls, using
 * dialog XML built by moXml, and then check those rights from an employee session. Rows are
 * deleted before they are inserted, and some tests delete them again in finally.
 */
using System;
using System.IO;
using System.Linq;
using dorrador.FrontendSystem.AspTools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorraDor.FrontendSystem.Permission;
using Xunit;
using PublicEnums = dorrador.Sys.Data.PublicEnums;
using static TestSession;

// The framework: the login behind the licence, general properties, translations,
// placeholders, permissions and their report, built-in and user combos, and the framework tables
// (help texts, custom dialog parts, constants, field descriptions, document folders). Records of
// these tests are numbered 2400001 on, names carry "24".
public class FrameworkTests
{
    // The client info as License.gbCreateClientInfo and gbSetClientInfoDatabase leave it: the
    // three connections, status connected, data source type and version; no user, division or date.
    static ClientInfo moLicensedClientInfo()
    {
        // One connection string is used for all three connections.
        string c = "Provider=SQLOLEDB;Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise";
        return new ClientInfo { sClientInfo = string.Join("\t", c, c, c, "", "", "", "", "", "2", "0", "70", "", ""), sAppName = "" };
    }

    [Fact]
    public void LoginBehindTheLicenceChecksThePasswordAndSetsUserDivisionDateAndPeriod()
    {
        ClientInfo oAdmin = goSession();
        // User rows live in the global data source, so both statements name it.
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsUsers WHERE UserInitials='U24'", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsUsers (UserInitials, UserName, UserDesc, UserLanguage) VALUES ('U24', 'User 24', 'User 24', 'EN')", PublicEnums.wfEnumDataSources.wfDataSourceGlobal);
        // Sets the password that the logins below check.
        Assert.True(UserPwd.gbSetUserPwd(oAdmin, "U24", "geheim24", false));

        // Without a licence the login refuses at its first step.
        Assert.Null(Tools.goLoginUser("U24", "geheim24", "enterprise", "", 1, DateTime.Today, 0));

        string sErr = "";
        // A wrong password fails with exactly the message asserted next.
        Assert.False(Tools.gbLogin(moLicensedClientInfo(), "U24", "falsch", 0, DataTypeFunctionsNull, "", ref sErr));
        Assert.Equal("Benutzername oder Kennwort ist falsch.", sErr);
        sErr = "";
        // Empty user and password only have to fail with some message.
        Assert.False(Tools.gbLogin(moLicensedClientInfo(), "", "", 0, DataTypeFunctionsNull, "", ref sErr));
        Assert.NotEqual("", sErr);

        ClientInfo oLogin = moLicensedClientInfo();
        // The login sets oLogin.sClientID; goSession then opens the session this login created.
        Assert.True(Tools.gbLogin(oLogin, "U24", "geheim24", 0, DataTypeFunctionsNull, "", ref sErr));
        ClientInfo oSession = goSession(oLogin.sClientID);
        Assert.Equal("U24", oSession.oClientProperties.sCurrentUser);
        Assert.Equal("EN", oSession.oClientProperties.sCurrentLanguage);
        // Division 0 passed to the login ends up as division 1, and the DateTime.MinValue date
        // ends up as today.
        Assert.Equal(1, oSession.oClientProperties.lDivisionNr);
        Assert.Equal(DateTime.Today, oSession.oClientProperties.dtBookingDate);
        // The period is whatever Period.glDate2Period gives for today.
        Assert.Equal(Period.glDate2Period(oSession, DateTime.Today), oSession.oClientProperties.lCurrentPeriod);

        // A booking date and language given win; the period is the one holding the date.
        oLogin = moLicensedClientInfo();
        // Division 3, booking date 17 May 2024 and language FR are passed in instead of the
        // defaults.
        Assert.True(Tools.gbLogin(oLogin, "U24", "geheim24", 3, new DateTime(2024, 5, 17), "FR", ref sErr));
        oSession = goSession(oLogin.sClientID);
        Assert.Equal(3, oSession.oClientProperties.lDivisionNr);
        Assert.Equal("FR", oSession.oClientProperties.sCurrentLanguage);
        // 17 May 2024 lies in period 2024005: year times 1000 plus month.
        Assert.Equal(2024005, oSession.oClientProperties.lCurrentPeriod);
        // $Year$ follows the booking date given, not today's year.
        Assert.Equal("2024", dorrador.FrontendSystem.AspDialog.DialogTools.gsGetDialogDefaultValue(oSession, "$Year$", ""));

        // The seeded session stands as such a login leaves it: 060's date and year defaults are set.
        Assert.Equal(DateTime.Today.Year.ToString(), dorrador.FrontendSystem.AspDialog.DialogTools.gsGetDialogDefaultValue(oAdmin, "$Year$", ""));
        Assert.NotEqual("", dorrador.FrontendSystem.AspDialog.DialogTools.gsGetDialogDefaultValue(oAdmin, "$Date$", ""));
    }

    /// <summary>
    /// DateTime.MinValue is passed as the booking date when none is given, and the login then takes
    /// today.
    /// </summary>
    static readonly DateTime DataTypeFunctionsNull = DateTime.MinValue;

    [Fact]
    public void GeneralPropertyFallsBackToAllDivisionsThenToTheDefault()
    {
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName LIKE 'P24%'");
        // Division 0 holds the value for all divisions.
        Assert.True(GeneralProperties.gbSetGeneralProperty(oClientInfo, "P24All", "alle", 0, 0));
        Assert.True(GeneralProperties.gbSetGeneralProperty(oClientInfo, "P24All", "drei", 3, 0));
        // Division 3 has a row of its own, which comes first.
        Assert.Equal("drei", GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "P24All", "x", 3));
        // Division 4 has no row of its own and takes the all-divisions row.
        Assert.Equal("alle", GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "P24All", "x", 4));
        // A property without any row gives the default x.
        Assert.Equal("x", GeneralProperties.gsGetGeneralPropertyDefault(oClientInfo, "P24None", "x", 4));
    }

    [Fact]
    public void TranslationOfTheCategoryIsTakenBeforeTheGeneralOne()
    {
        ClientInfo oClientInfo = goSession();
        // Dictionary rows live in the system data source, so both statements name it.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsDictionary WHERE Term='Begriff 24'", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsDictionary (Term, LanguageID, Category, Translation) VALUES "
            + "('Begriff 24', 'EN', 'Sales24', 'sales term'), ('Begriff 24', 'EN', '', 'term'), ('Begriff 24', 'EN', 'Alpha24', 'alpha term')", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        // Each category with its own row gets that row's translation.
        Assert.Equal("sales term", Dictionary.gsTranslate(oClientInfo, "Begriff 24", "EN", "Sales24"));
        Assert.Equal("alpha term", Dictionary.gsTranslate(oClientInfo, "Begriff 24", "EN", "Alpha24"));
        // The unknown category Other24 falls back to the row with the empty category.
        Assert.Equal("term", Dictionary.gsTranslate(oClientInfo, "Begriff 24", "EN", "Other24"));
    }

    [Fact]
    public void PlaceholderIsFilledFromItsRow()
    {
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsPlaceholders WHERE PlaceholderName LIKE 'P24%'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID=2400001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdAddresses (AddressID, Name1) VALUES (2400001, 'Muster 24 GmbH')");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsPlaceholders (PlaceholderName, PlaceholderDesc, PlaceholderType, PlaceholderField, PlaceholderTable, PlaceholderRelTyp) VALUES "
            + "('P24Name', 'Firma24', 1, 'Name1', 'tdAddresses', -1), ('P24Module', 'Modul24', 1, 'Name1', 'tdAddresses', -1)");
        // Both placeholders read Name1 of tdAddresses. They differ only in the partner and module
        // ids set here, so P24Module is the one left unreplaced.
        DataMethods2.glDBExecute(oClientInfo, "UPDATE tsPlaceholders SET PartnerID='X24', ModuleID='M24' WHERE PlaceholderName='P24Module'");
        try
        {
            // A placeholder of a module that is not available stays in the text.
            Assert.Equal("An Muster 24 GmbH, $Modul24$", PlaceHolders.gsReplacePlaceholders(oClientInfo, 2400001, 0, "An $Firma24$, $Modul24$"));
        }
        finally
        {
            DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsPlaceholders WHERE PlaceholderName LIKE 'P24%'");
        }
    }

    /// <summary>
    /// Wraps the dialog fields in the Call/Params/DlgParams envelope that the permission
    /// administration calls are given.
    /// </summary>
    static dorrador.Sys.Xml.XmlDocument moXml(string sParams)
    {
        var oXml = new dorrador.Sys.Xml.XmlDocument();
        oXml.loadXML("<Call><Params><DlgParams>" + sParams + "</DlgParams></Params></Call>");
        return oXml;
    }

    // A task right and a division set to FORBIDDEN through 008's administration deny the employee;
    // the administrator keeps both, and a right not set stays allowed.
    [Fact]
    public void ForbiddenRightDeniesTheUserButNotTheAdministrator()
    {
        ClientInfo oAdmin = goSession();
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecTaskPermissionUsers WHERE PermissionName LIKE 'Task24%'");
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecDivisionPermissionUsers WHERE DivisionNr=24");
        // EMP is first added to the task right for division 0, and the right is then saved as
        // FORBIDDEN.
        DataPermissions.gnAddTaskPermUser(oAdmin, moXml("<cboUser>EMP</cboUser><PermissionName>Task24Export</PermissionName><cboDivision>0</cboDivision>"));
        Assert.True(DataPermissions.gbSaveTaskPermConfig(oAdmin, moXml("<Right>FORBIDDEN</Right><UserName>EMP</UserName><PermissionName>Task24Export</PermissionName><DivisionNr>0</DivisionNr>")));
        // A division right carries the division number 24 as its PermissionName.
        Assert.True(DataPermissions.gbAddDivPermUser(oAdmin, moXml("<cboUser>EMP</cboUser><PermissionName>24</PermissionName>")));
        Assert.True(DataPermissions.gbSaveDivPermConfig(oAdmin, moXml("<Right>FORBIDDEN</Right><UserName>EMP</UserName><PermissionName>24</PermissionName><DivisionNr>24</DivisionNr>")));

        // Opens the employee session by its fixed client id.
        ClientInfo oEmployee = goSession("wf00000000-0000-0000-0000-000000000009");
        Assert.False(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oEmployee, "Task24Export"));
        // Task24Import has no row, so it stays allowed.
        Assert.True(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oEmployee, "Task24Import"));
        Assert.Equal(dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionDenied,
            dorrador.Sys.Permissions.Permissions.gnCheckCommonPermissions(oEmployee, "", 24));
        // Fresh administrator sessions still pass both checks.
        Assert.True(dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(goSession(), "Task24Export"));
        Assert.Equal(dorrador.Sys.Permissions.Permissions.wfEnumPermissions.wfPermissionAllowed,
            dorrador.Sys.Permissions.Permissions.gnCheckCommonPermissions(goSession(), "", 24));
    }

    // 008's report of a user's rights runs as server process UserPermissions from its row.
    [Fact]
    public void UserPermissionReportListsTheRightsOfTheUser()
    {
        ClientInfo oAdmin = goSession();
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecYearPermissionUsers WHERE UserName='U24R'");
        DataMethods2.glDBExecute(oAdmin, "DELETE FROM tsSecTaskPermissionUsers WHERE UserName='U24R'");
        // U24R gets a year row for 2024, which the report lists as permission 2024.
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsSecYearPermissionUsers (FinancialYear, UserName, UserType, UserRight) VALUES (2024, 'U24R', 0, 3)");
        // A task is listed under its name once it has been checked (tsSecTaskPermissions).
        dorrador.Sys.Permissions.Permissions.gbCheckTaskPermission(oAdmin, "Task24Report");
        DataPermissions.gnAddTaskPermUser(oAdmin, moXml("<cboUser>U24R</cboUser><PermissionName>Task24Report</PermissionName><cboDivision>0</cboDivision>"));
        Assert.True(DataPermissions.gbSaveTaskPermConfig(oAdmin, moXml("<Right>FORBIDDEN</Right><UserName>U24R</UserName><PermissionName>Task24Report</PermissionName><DivisionNr>0</DivisionNr>")));

        int lCount = 0, lItem = 0;
        bool bEnd = false;
        // The parameters are separated by semicolons, with the reported user first.
        Assert.True(ServerProcess.gbStartServerProcess(oAdmin, "UserPermissions", "U24R;;0;0", ref lCount), oAdmin.oErrors.sErrText());
        while (!bEnd) Assert.True(ServerProcess.gbProcessItems(oAdmin, "UserPermissions", ref bEnd, ref lItem), oAdmin.oErrors.sErrText());
        Assert.True(ServerProcess.gbCloseServerProcess(oAdmin, "UserPermissions", false));

        // ReportingUser ADM is the administrator who runs the report. Sorting by PermType puts
        // Task before Year.
        Recordset rs = DataMethods.grsGetDBRecordset(oAdmin, "PermType,PermissionName", "tsTempUserPermissions", "ReportingUser='ADM' AND UserInitials='U24R'", "", "PermType");
        Assert.Equal(new[] { "Task", "Year" }, gasColumn(rs, "PermType"));
        rs.MoveFirst();
        // PermissionName is read again from the first row, in the same PermType order.
        Assert.Equal(new[] { "Task24Report", "2024" }, gasColumn(rs, "PermissionName"));
    }

    // A user's own ReadOnly row for a year is not lifted by a group's Allowed row.
    [Fact]
    public void UsersReadOnlyYearIsNotLiftedByAGroupsAllowed()
    {
        ClientInfo oAdmin = goSession();
        // The clean-up list runs before the inserts and again in finally.
        string[] asCleanUp = { "DELETE FROM tsSecYearPermissionUsers WHERE UserName IN ('U24Y','G24Y')", "DELETE FROM tsUserGroupMembers WHERE UserGroup='G24Y'",
            "DELETE FROM tsUserGroups WHERE UserGroupInitials='G24Y'" };
        foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oAdmin, sSQL);
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsUserGroups (UserGroupInitials, UserGroupName) VALUES ('G24Y', 'Gruppe 24')");
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsUserGroupMembers (UserGroup, MemberName, MemberType) VALUES ('G24Y', 'U24Y', 0)");
        // For 2024, U24Y has its own row with right 3 and the group G24Y a row with right 1. For
        // 2025, only the group's row exists.
        DataMethods2.glDBExecute(oAdmin, "INSERT INTO tsSecYearPermissionUsers (FinancialYear, UserName, UserType, UserRight) VALUES (2024, 'U24Y', 0, 3), (2024, 'G24Y', -1, 1), (2025, 'G24Y', -1, 1)");
        try
        {
            // The user's own 2024 row decides, even though the group allows writing.
            Assert.False(dorrador.Sys.Permissions.Permissions.gbCheckYearPermissionWrite(goSession(), 2024, "U24Y"));
            // For 2025 the group's row is the only one, and it allows writing.
            Assert.True(dorrador.Sys.Permissions.Permissions.gbCheckYearPermissionWrite(goSession(), 2025, "U24Y"));
        }
        finally
        {
            foreach (string sSQL in asCleanUp) DataMethods2.glDBExecute(oAdmin, sSQL);
        }
    }

    [Fact]
    public void BuiltInComboListAndUserCombosComeFromTheirRows()
    {
        ClientInfo oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsDataCombo WHERE DataComboName LIKE 'Combo24%'");
        // $Users names a built-in list, while $NoSuchList24 names none.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsDataCombo (DataComboName, SourceQuery) VALUES ('Combo24Users', '$Users'), ('Combo24None', '$NoSuchList24')");
        string sHtml = AspCombo.gsWriteDataCombo(oClientInfo, "cbo24", "Combo24Users");
        // The users list yields the administrator ADM as an option value.
        Assert.Contains("VALUE=\"ADM\"", sHtml);
        Assert.Contains("Administrator", sHtml);
        // An unknown built-in list gives a combo without any options.
        Assert.DoesNotContain("<OPTION", AspCombo.gsWriteDataCombo(oClientInfo, "cbo24", "Combo24None"));

        // Every user combo's row reaches its class.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "BusinessComponent,BusinessTaskFullName", "tsUserCombo", "BusinessComponent='dorrador.FrontendApp.AspUserCombo.AspUserComboGeneral'");
        int lRows = 0;
        for (; !rs.EOF; rs.MoveNext(), lRows++)
            Assert.IsAssignableFrom<IAspUserCombo>(dorrador.Sys.Tools.BasicFunctions.CreateObject(rs[0].sValue, rs[1].sValue));
        // The count pins the number of AspUserComboGeneral rows at 20.
        Assert.Equal(20, lRows);
        string sDescriptions = "", sValues = "";
        // SQLTables returns table names, with descriptions and values each as one
        // semicolon-separated string.
        Assert.True(AspCombo.gbGetUserComboValues(oClientInfo, "SQLTables", "", ref sDescriptions, ref sValues));
        Assert.Contains("tsUsers", sValues.Split(';'));
        Assert.Contains("tsUserCombo", sDescriptions.Split(';'));
    }

    [Fact]
    public void FrameworkTablesServeHelpTextsDialogPartsConstantsAndFolders()
    {
        ClientInfo oClientInfo = goSession();
        // 062: a new help text goes behind the topic's texts of its language.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdHelpTexts WHERE TopicID=2400001");
        // Both texts belong to topic 2400001 in language D, so the second one follows the first.
        int lFirst = dorrador.FrontendApp.AspHelpTools.HelpTools.glCreateNewText(oClientInfo, 2400001, "D", "Einleitung 24");
        int lSecond = dorrador.FrontendApp.AspHelpTools.HelpTools.glCreateNewText(oClientInfo, 2400001, "D", "Ablauf 24");
        Assert.NotEqual(0, lFirst);
        // The second text of the topic gets ShowIndex 2.
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "ShowIndex", "tdHelpTexts", "TextID=" + lSecond));

        // 060: a custom part of tsXmlDialogs is merged into the dialog template of its path.
        string sDir = Path.Combine(Path.GetTempPath(), "dlg24");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "Dialog24.xml"), "<wfDialogPage><ROW><FIELD Name=\"Name\"/></ROW></wfDialogPage>");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsXmlDialogs WHERE DialogPath='/Dialog24.xml'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsXmlDialogs (DialogPath, DialogIndex, ActionType, ActionSource) VALUES ('/Dialog24.xml', 1, 2, '<ROW><FIELD Name=\"Extra\"/></ROW>')");
        // sAppPath points at the temp folder, so the stored DialogPath /Dialog24.xml meets the
        // file written there.
        oClientInfo.sAppPath = sDir;
        var oDialog = new dorrador.FrontendSystem.AspDialog.XmlDialog();
        Assert.True(oDialog.bInit(oClientInfo, Path.Combine(sDir, "Dialog24.xml")));
        // One row from the file plus one from the custom part makes two.
        Assert.Equal(2, oDialog.Rows.Count);

        // 158: a constant and a field description.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsSysConstants WHERE ConstantName='Const24'", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsSysConstants (ConstantName, ConstantValue) VALUES ('Const24', 'a;b')", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        // The constant comes back as stored, semicolon included.
        Assert.Equal("a;b", GeneralProperties.gvntGetSysConstant(oClientInfo, "Const24", null));
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsDBFieldDescriptions WHERE TableName='tdTable24'", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tsDBFieldDescriptions (TableName, FieldName, FieldDesc) VALUES ('tdTable24', 'Field24', 'Feld 24')", PublicEnums.wfEnumDataSources.wfDataSourceSystem);
        // The description is looked up by field, language D and table.
        Assert.Equal("Feld 24", Dictionary.gsGetDBFieldDescription(oClientInfo, "Field24", "D", "tdTable24"));

        // 009: the owner of a personal folder may use it; a document's user is taken off it.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocumentGroupsPersonal WHERE GroupID=2400001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDocumentGroupsPersonal (GroupID, UserInitials) VALUES (2400001, 'ADM')");
        // The folder's owner is ADM, the user of this session.
        Assert.True(dorrador.Sys.Document.DocPermissions.gbCheckFolderPermission(oClientInfo, 2400001));
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDocumentPermissionUsers WHERE DocumentID=2400001");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdDocumentPermissionUsers (DocumentID, UserName) VALUES (2400001, 'EMP'), (2400001, 'ADM')");
        // The document id is passed as a string.
        Assert.True(dorrador.Sys.Document.DocPermissions.gbDelPermUser(oClientInfo, "EMP", "2400001"));
        // Only ADM's row remains for the document.
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdDocumentPermissionUsers", "DocumentID=2400001"));
    }
}
