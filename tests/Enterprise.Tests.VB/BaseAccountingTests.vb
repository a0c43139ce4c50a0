Imports System.Data
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.Sys.DataConnection
Imports dorrador.BusinessTasks.Base.BaseAccounting

' 015 dorrador.BusinessTasks.Base.BaseAccounting: the dialog saves of currency rates, tax matrix,
' product tax codes, EU thresholds and transfer settings, on the database that db/setup.sh
' prepares, from the session that db/schema.sql holds as a successful login leaves it.
Public Class BaseAccountingTests

    ''' <summary>
    ''' Session ID handed to goSession by every test here, so all of them work on the same logged-in
    ''' client and its data.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    ' The rows of a table as "a,b;a,b", in the given order.
    Private Shared Function gsRows(oClientInfo As ClientInfo, sFields As String, sTable As String, sClause As String, oParams As QueryParams, sOrder As String) As String
        ' The rows come back sorted by sOrder, so the joined string is stable and two calls with
        ' the same data compare equal.
        Dim rs = DataMethods.grsGetDBRecordsetPQ(oClientInfo, sFields, sTable, sClause, oParams, "", sOrder)
        Dim asRows As New List(Of String)
        Do While Not rs.EOF
            Dim asValues As New List(Of String)
            ' sFields is split on commas only, so it must list plain column names with no spaces,
            ' in the order the values should appear in each row.
            For Each sField In sFields.Split(","c)
                asValues.Add(rs(sField).sValue)
            Next
            ' Under de-DE a decimal such as 1.25 reads "1,25", so a row like 2024001 / 1.25 / 0
            ' joins to "2024001,1,25,0": compare whole strings and never split them back.
            asRows.Add(String.Join(",", asValues))
            rs.MoveNext()
        Loop
        ' An empty result gives "", since joining no rows yields nothing.
        Return String.Join(";", asRows)
    End Function

    <Fact>
    Public Sub CurrencyRatesAreInsertedThenUpdated()
        Dim oClientInfo = goSession(sClientID)
        Dim oParams As New QueryParams("CurrUnit", "TST")
        ' Clears the test currency first, so a rerun starts from no rows instead of updating the
        ' last run's.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdCurrencyRates WHERE CurrUnit=@CurrUnit", oParams)

        Assert.True(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "TST", "<Rates><P2024001>1,5</P2024001><P2024002>n/a</P2024002></Rates>"))
        ' Only period 2024001 is named here, so its rate goes from 1,5 to 1,25, while 2024002 from
        ' the first call stays as it was.
        Assert.True(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "TST", "<Rates><P2024001>1,25</P2024001></Rates>"))

        ' Non-numeric text is stored as rate 0.
        Assert.Equal("2024001,1,25,0;2024002,0,0", gsRows(oClientInfo, "FinancialPeriod,CurrRate,CurrRateDirection", "tdCurrencyRates", "CurrUnit=@CurrUnit", oParams, "FinancialPeriod"))
    End Sub

    <Fact>
    Public Sub SwitchTurnsTheYearToReciprocalsAndNewRowsFollowItsDirection()
        Dim oClientInfo = goSession(sClientID)
        Dim oParams As New QueryParams("CurrUnit", "SWT")
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdCurrencyRates WHERE CurrUnit=@CurrUnit", oParams)

        ' Plain save: 2023012 gets rate 8 and 2024001 rate 4, both with direction 0.
        Assert.True(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "SWT", "<Rates><P2023012>8</P2023012><P2024001>4</P2024001></Rates>"))
        ' With the switch flag the year 2024 is turned: 4 becomes 1/4 = 0,25, and the new value 2
        ' is stored as 1/2 = 0,5, each with direction -1; 2023012 keeps 8 because it lies in
        ' another year.
        Assert.True(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "SWT", "<Rates><P2024002>2</P2024002></Rates>", True))
        ' No switch flag, yet 2024003 gets direction -1 from its year and keeps the value 5 as
        ' given, without taking its reciprocal.
        Assert.True(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "SWT", "<Rates><P2024003>5</P2024003></Rates>"))

        ' Only the year of the switch changes; a later row of that year takes its direction.
        Assert.Equal("2023012,8,0;2024001,0,25,-1;2024002,0,5,-1;2024003,5,-1",
                     gsRows(oClientInfo, "FinancialPeriod,CurrRate,CurrRateDirection", "tdCurrencyRates", "CurrUnit=@CurrUnit", oParams, "FinancialPeriod"))
    End Sub

    <Fact>
    Public Sub CurrencyRatesRefuseAnEmptyCurrencyOrUnparsableXml()
        Dim oClientInfo = goSession(sClientID)
        Assert.False(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "", "<Rates><P2024001>1</P2024001></Rates>"))
        ' Truncated XML cannot be parsed, so the save fails; the next line checks that it left no
        ' row for "BAD".
        Assert.False(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "BAD", "<Rates><P2024001>"))
        Assert.False(DataMethods.gbDBExistsPQ(oClientInfo, "CurrUnit", "tdCurrencyRates", "CurrUnit=@CurrUnit", New QueryParams("CurrUnit", "BAD")))
        ' An XML without values saves nothing and succeeds.
        Assert.True(CurrRatesT.gbUpdateCurrencyRates(oClientInfo, "BAD", "<Rates/>"))
    End Sub

    <Fact>
    Public Sub TaxMatrixIsRebuiltForOneSide()
        Dim oClientInfo = goSession(sClientID)
        Dim oParams As New QueryParams()
        ' Node names read cboTax<1 or 2>_<product>_<partner>: this false-side save gives pair 9/9
        ' tax group 7, which shows up with SalesTax 0.
        Assert.True(TaxMatrixT.gbUpdateTaxMatrix(oClientInfo, False, "<Dlg><cboTax1_9_9>7</cboTax1_9_9></Dlg>"))
        ' The true side gets SalesTax -1: pair 1/2 has group 3 and threshold 4 from cboTax2, pair
        ' 1/3 has group 5, and pair 2/2 has value 0.
        Assert.True(TaxMatrixT.gbUpdateTaxMatrix(oClientInfo, True, "<Dlg><cboTax1_1_2>3</cboTax1_1_2><cboTax2_1_2>4</cboTax2_1_2><cboTax1_1_3>5</cboTax1_1_3><cboTax1_2_2>0</cboTax1_2_2></Dlg>"))

        ' Without a cboTax2 node the threshold equals the tax group; zero values leave no row.
        Assert.Equal("1,2,-1,3,4;1,3,-1,5,5;9,9,0,7,7", gsRows(oClientInfo, "TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold", "tdTaxMatrix", "", oParams, "TaxProduct,TaxBusinessPartner"))

        ' A pair missing from the next save of the same side is dropped; the other side stays.
        Assert.True(TaxMatrixT.gbUpdateTaxMatrix(oClientInfo, True, "<Dlg><cboTax1_1_3>6</cboTax1_1_3></Dlg>"))
        Assert.Equal("1,3,-1,6,6;9,9,0,7,7", gsRows(oClientInfo, "TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold", "tdTaxMatrix", "", oParams, "TaxProduct,TaxBusinessPartner"))

        ' A node whose product is no number throws, and the whole save is rolled back.
        Assert.ThrowsAny(Of Exception)(Function() TaxMatrixT.gbUpdateTaxMatrix(oClientInfo, True, "<Dlg><cboTax1_x_2>3</cboTax1_x_2></Dlg>"))
        Assert.Equal("1,3,-1,6,6;9,9,0,7,7", gsRows(oClientInfo, "TaxProduct,TaxBusinessPartner,SalesTax,TaxGroup,TaxGroupThreshold", "tdTaxMatrix", "", oParams, "TaxProduct,TaxBusinessPartner"))

        ' The schema's rows of both sides, which the saves replaced, are saved back for the other tests.
        Assert.True(TaxMatrixT.gbUpdateTaxMatrix(oClientInfo, True, "<Dlg><cboTax1_1_1>1</cboTax1_1_1></Dlg>"))
        Assert.True(TaxMatrixT.gbUpdateTaxMatrix(oClientInfo, False, "<Dlg><cboTax1_1_1>2</cboTax1_1_1></Dlg>"))
    End Sub

    <Fact>
    Public Sub ProductTaxCodesAreReplacedPerCountry()
        Dim oClientInfo = goSession(sClientID)
        ' ProductID 7 stands for any existing product, and the same parameter filters the check
        ' below.
        Dim oParams As New QueryParams("ProductID", 7)
        Assert.True(TaxProductsT.gbUpdateTaxProducts(oClientInfo, 7, "<Dlg><cboTax_FR>2</cboTax_FR></Dlg>"))
        ' This save replaces the product's whole set: FR from the first save is gone, AT with 0
        ' leaves no row, and txtOther is ignored because it lacks the cboTax_ prefix.
        Assert.True(TaxProductsT.gbUpdateTaxProducts(oClientInfo, 7, "<Dlg><cboTax_DE>1</cboTax_DE><cboTax_AT>0</cboTax_AT><txtOther>3</txtOther></Dlg>"))
        Assert.Equal("DE,1", gsRows(oClientInfo, "EUCountry,TaxID", "tdProductTaxes", "ProductID=@ProductID", oParams, "EUCountry"))

        ' Product 0 is refused, so the save returns False.
        Assert.False(TaxProductsT.gbUpdateTaxProducts(oClientInfo, 0, "<Dlg><cboTax_DE>1</cboTax_DE></Dlg>"))
    End Sub

    <Fact>
    Public Sub ThresholdsKeepOnlyTheCheckedCountriesOfTheYear()
        Dim oClientInfo = goSession(sClientID)
        Dim oParams As New QueryParams("TaxYear", 2024)
        Assert.True(TaxThresholdsT.gbUpdateThresholds(oClientInfo, 2024, "<Dlg><chkThreshold_IT>-1</chkThreshold_IT></Dlg>"))
        ' Same replacement within year 2024: IT from the first save goes, NL unchecked (0) leaves
        ' no row, and only FR with -1 is kept.
        Assert.True(TaxThresholdsT.gbUpdateThresholds(oClientInfo, 2024, "<Dlg><chkThreshold_FR>-1</chkThreshold_FR><chkThreshold_NL>0</chkThreshold_NL></Dlg>"))
        Assert.Equal("FR,-1", gsRows(oClientInfo, "EUCountry,ThresholdExeeded", "tdTaxEUThresholds", "TaxYear=@TaxYear", oParams, "EUCountry"))

        ' The save for 1949 returns False.
        Assert.False(TaxThresholdsT.gbUpdateThresholds(oClientInfo, 1949, "<Dlg><chkThreshold_FR>-1</chkThreshold_FR></Dlg>"))
    End Sub

    ''' <summary>
    ''' Parses dialog XML for TransferSettings and asserts that the load worked, so a malformed test
    ''' string fails here rather than inside the save.
    ''' </summary>
    Private Shared Function goDialog(sXml As String) As dorrador.Sys.Xml.XmlDocument
        Dim oXml As New dorrador.Sys.Xml.XmlDocument
        Assert.True(oXml.loadXML(sXml))
        Return oXml
    End Function

    <Fact>
    Public Sub TransferSettingsAreSavedAndReadPerDivision()
        Dim oClientInfo = goSession(sClientID)
        Dim oApps As New QueryParams()
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingSettings", oApps)
        ' Removes ERP division properties left by any earlier run, so the check at the end of this
        ' test sees only what this save wrote.
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName LIKE 'ERP%'", oApps)

        Assert.True(TransferSettings.gbSaveSettings(oClientInfo, goDialog("<Call><Params><DlgParams><cboApplication>2</cboApplication><txtUser>bob</txtUser></DlgParams></Params></Call>")))
        ' The second save overwrites User rather than adding a row, and the apostrophe must
        ' survive both the SQL write and the XML read.
        Assert.True(TransferSettings.gbSaveSettings(oClientInfo, goDialog("<Call><Params><DlgParams><cboApplication>2</cboApplication><txtUser>o'neil</txtUser></DlgParams></Params></Call>")))

        Assert.Equal("o'neil", TransferSettings.gsGetSetting(oClientInfo, "User"))
        Assert.Contains("<User>o&apos;neil</User>", TransferSettings.gsGetSettings(oClientInfo))
        ' Each setting is stored under division 1 of this session, as one row per name: the
        ' cbo/txt prefix is dropped.
        Assert.Equal("1,Application,2;1,User,o'neil", gsRows(oClientInfo, "DivisionNr,Setting,SettingValue", "tdTransferAccountingSettings", "", oApps, "Setting"))
        ' For application 2 no ERP property is written.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "PropertyValue", "tdGeneralProperties", "PropertyName LIKE 'ERP%'"))
    End Sub

    <Fact>
    Public Sub NetAccountingAppAlsoGetsTheSettingsAsDivisionProperties()
        Dim oClientInfo = goSession(sClientID)
        Dim oApps As New QueryParams("AppID", 3)
        oApps.AddParamString("Component", "Net")
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdTransferAccountingApps WHERE AppID=@AppID", oApps)
        ' Registers application 3 with component "Net"; the delete above keeps a rerun from
        ' inserting a second row.
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdTransferAccountingApps(AppID,AppComponent) VALUES (@AppID,@Component)", oApps)
        DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tdGeneralProperties WHERE PropertyName LIKE 'ERP%'", oApps)

        ' txtUser, txtPassword and txtMandant end up as ERPUID, ERPPWD and ERPMandant in division
        ' 1's properties.
        Assert.True(TransferSettings.gbSaveSettings(oClientInfo, goDialog("<Call><Params><DlgParams><cboApplication>3</cboApplication><txtUser>bob</txtUser><txtPassword>pw</txtPassword><txtMandant>12</txtMandant></DlgParams></Params></Call>")))

        ' The application itself is named "OfficeLine" there; User and Password get their own names.
        Assert.Equal("ERPApplication,OfficeLine;ERPMandant,12;ERPPWD,pw;ERPUID,bob",
                     gsRows(oClientInfo, "PropertyName,PropertyValue", "tdGeneralProperties", "PropertyName LIKE 'ERP%' AND DivisionNr=1", oApps, "PropertyName"))
        ' The settings table still keeps the application's number 3; only the division properties
        ' carry the name.
        Assert.Equal("3", TransferSettings.gsGetSetting(oClientInfo, "Application"))
    End Sub

End Class
