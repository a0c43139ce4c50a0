Imports System.Text
Imports Xunit
Imports dorrador.Sys.Data
Imports dorrador.FrontendApp.Print

' 066 FrontendApp.Print on the database that db/setup.sh prepares (its section in db/schema.sql),
' from the session a successful login leaves: sales order 6601 printed with the designed form 6601
' (a header section with the order number, the position table with the product name).
Public Class PrintTests

    ''' <summary>
    ''' Prints sales orders and reports through the print module from the admin session. The tests
    ''' render order HTML, build a PDF, save custom reports, add a report to a print output and
    ''' evaluate the |IF| condition syntax. Several tests insert their own form, form member, member
    ''' content and settings under fixed IDs, run the print, and clean up in Finally. For these
    ''' tests, the same DELETE script also runs before the inserts, so a run that stopped midway
    ''' does not block the next one. The seeded order and form 6601 are shared; the one test that
    ''' changes their settings sets the column back to NULL afterwards.
    ''' </summary>
    Private Const sClientID As String = "wf00000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub DesignedOrderDocumentPrintsToHtmlAndPdf()
        Dim oClientInfo = goSession(sClientID)

        Dim sHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, 6601, 6601, "Sales", False, 100, 0, 0, 0, 0).sString
        Assert.Contains("AB-6601", sHTML)
        Assert.Contains("Druckwalze", sHTML)

        ' The PDF is checked only by its first four bytes. If the builder returns Nothing, the
        ' session's error text becomes the failure message.
        Dim oPDF = ToolFunctions.goGetSalesOrderPDF(oClientInfo, 6601, 6601, 0)
        Assert.True(oPDF IsNot Nothing, oClientInfo.oErrors.sErrText())
        Assert.Equal("%PDF", Encoding.ASCII.GetString(oPDF.oPDFStream(), 0, 4))
    End Sub

    ' A position row with $MOVENEXT$ on an order whose last position is deleted: the print ends
    ' and shows the live position.
    <Fact>
    Public Sub MoveNextOntoADeletedLastPositionEndsThePrint()
        Dim oClientInfo = goSession(sClientID)
        ' One script clears every table the test fills, and it is used both before the inserts and
        ' in Finally.
        Dim sClean = "DELETE FROM tdPrintFormsMemberContent WHERE MemberID=6601902;DELETE FROM tdPrintFormsSettings WHERE FormID=6601902;" &
            "DELETE FROM tdPrintFormMembers WHERE MemberID=6601902;DELETE FROM tdPrintForms WHERE FormID=6601902;" &
            "DELETE FROM tdSalesOrderPos WHERE OrderID=6601902;DELETE FROM tdSalesOrders WHERE OrderID=6601902"
        DataMethods2.glDBExecute(oClientInfo, sClean)
        Try
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrders (OrderID, OrderNumber, OrderType, CustomerID, Name1, OrderDate, CurrUnit, Language, OrderState) " &
                "VALUES (6601902, 'AB-6601902', 2, 9470, 'Druckerei Beispiel', '2026-05-04', 'EUR', 'D', 1)")
            ' PosIndex 1 is live (PosDeleted 0) and named Druckwalze; PosIndex 2 is marked deleted
            ' (-1) and has a different name.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdSalesOrderPos (OrderPosID, OrderID, ProductID, Quantity, PosIndex, PosType, ProductNumber, Name1, Unit, Price, Turnover, TaxKey, PosDeleted) " &
                "VALUES (66019021, 6601902, 9471, 2, 1, 1, 'P-9471', 'Druckwalze', 'Stk', 10, 20, 1, 0), (66019022, 6601902, 9471, 1, 2, 1, 'P-9471', 'Walze alt', 'Stk', 10, 10, 1, -1)")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintForms (FormID, FormDesc, PageSize, Margins, Params) VALUES (6601902, 'Paare', 'A4;21;29,7', '2;1,5;1;1;cm', '')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc) VALUES (6601902, 99, 'Positionen')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence) VALUES (6601902, 6601902, 1)")
            ' Row 1 is a fixed caption. Row 2 prints NAME1 and then $MOVENEXT$ steps on through
            ' the positions.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, ActionID, ActionText, Params) VALUES " &
                "(6601902, 1, 1, 0, 'Bezeichnung', 'ColWidth:100;RowHeight:0,5;'), (6601902, 2, 1, 101, '$NAME1$$MOVENEXT$', 'ColWidth:100;RowHeight:0,5;')")

            Dim sHTML As String = Nothing
            ' The print runs on a background thread, so a print that never ends fails the Join
            ' after 60 seconds instead of hanging the run. IsBackground lets the process exit
            ' while that thread is still running.
            Dim oThread As New Threading.Thread(Sub() sHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, 6601902, 6601902, "Sales", False, 100, 0, 0, 0, 0).sString)
            oThread.IsBackground = True
            oThread.Start()
            Assert.True(oThread.Join(TimeSpan.FromSeconds(60)), "print did not end")
            Assert.Contains("Druckwalze", sHTML)
        Finally
            DataMethods2.glDBExecute(oClientInfo, sClean)
        End Try
    End Sub

    ' RefNumberSize 27 without a RefNrFormat: the reference number has 26 digits and its check
    ' digit, as with a format.
    <Fact>
    Public Sub ReferenceNumberOfSize27WithoutFormatHas27Digits()
        Dim oClientInfo = goSession(sClientID)
        Dim sClean = "DELETE FROM tdPrintFormsMemberContent WHERE MemberID=6601904;DELETE FROM tdPrintFormsSettings WHERE FormID=6601904;" &
            "DELETE FROM tdPrintFormMembers WHERE MemberID=6601904;DELETE FROM tdPrintForms WHERE FormID=6601904;" &
            "DELETE FROM tdGeneralProperties WHERE PropertyName IN ('RefNumberSize', 'RefNrFormat')"
        DataMethods2.glDBExecute(oClientInfo, sClean)
        Try
            ' Both properties are stored for division 0 and fiscal year 0; the format is stored
            ' empty rather than left out.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdGeneralProperties (PropertyName, DivisionNr, FiscalYear, PropertyValue) VALUES ('RefNumberSize', 0, 0, '27'), ('RefNrFormat', 0, 0, '')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintForms (FormID, FormDesc, PageSize, Margins, Params) VALUES (6601904, 'ESR', 'A4;21;29,7', '2;1,5;1;1;cm', '')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintFormMembers (MemberID, MemberTypeID, MemberDesc) VALUES (6601904, 4, 'Kopf')")
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintFormsSettings (FormID, MemberID, Sequence) VALUES (6601904, 6601904, 1)")
            ' REF and END frame the placeholder so that the regex below captures exactly what it
            ' produced.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPrintFormsMemberContent (MemberID, Row, Col, ActionID, ActionText, Params) VALUES " &
                "(6601904, 1, 1, 101, 'REF$CUSTOMREFERENCENUMBERNOTRIM$END', 'ColWidth:100;RowHeight:1;')")

            ' The first ID selects order 6601 and the second selects the form 6601904 inserted
            ' above.
            Dim sHTML = DataFunctions.gfsGetOrderHTML(oClientInfo, 6601, 6601904, "Sales", False, 100, 0, 0, 0, 0).sString
            Dim oMatch = Text.RegularExpressions.Regex.Match(sHTML, "REF([0-9 ]+)END")
            Assert.True(oMatch.Success, sHTML)
            ' Spaces only group the digits. Worked example: 22 leading zeros, then 6601, then one
            ' check digit, gives 22 + 4 + 1 = 27 digits.
            Assert.Matches("^0+6601[0-9]$", oMatch.Groups(1).Value.Replace(" ", ""))
            Assert.Equal(27, oMatch.Groups(1).Value.Replace(" ", "").Length)
        Finally
            DataMethods2.glDBExecute(oClientInfo, sClean)
        End Try
    End Sub

    ' Saving an existing custom report writes the changed description.
    <Fact>
    Public Sub SavingAnExistingCustomReportChangesItsDescription()
        Dim oClientInfo = goSession(sClientID)
        DataMethods2.glDBDelete(oClientInfo, "tdCustomReports", "ReportID=6601903")
        Try
            ' The report starts with the description Alt, and the dialog XML posts the same ID
            ' with the description Neu.
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, ReportingPage, FormID) VALUES (6601903, 'Alt', 1, 'Leadlists', 6601)")
            Dim oXML As New dorrador.Sys.Xml.XmlDocument
            oXML.loadXML("<Dlg><txtCurrReportID>6601903</txtCurrReportID><cboForm>6601</cboForm><txtReportDesc>Neu</txtReportDesc>" &
                "<txtDataSourceType>1</txtDataSourceType><cboBusinessData>Leadlists</cboBusinessData><cboDataView></cboDataView></Dlg>")
            ' Saving an existing report returns that report's own ID.
            Assert.Equal(6601903, CustomReporting.glReportSave(oClientInfo, oXML))
            Assert.Equal("Neu", DataMethods.gsGetDBValue(oClientInfo, "ReportDesc", "tdCustomReports", "ReportID=6601903"))
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdCustomReports", "ReportID=6601903")
        End Try
    End Sub

    ' A report added by its ID to a new print output takes its form from the custom report.
    <Fact>
    Public Sub ReportAddedByIdToANewPrintOutputTakesItsForm()
        Dim oClientInfo = goSession(sClientID)
        DataMethods2.glDBDelete(oClientInfo, "tdCustomReports", "ReportID=6601904")
        Try
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdCustomReports (ReportID, ReportDesc, DataSourceType, ReportingPage, FormID) VALUES (6601904, 'Bericht', 1, 'Leadlists', 6601)")
            Dim oOutput As New PrintOutput
            ' bAdd is given only the report ID, so the print item's form has to come from the
            ' report's FormID, which is 6601.
            Assert.True(oOutput.bAdd(oClientInfo, 6601904))
            Assert.Equal(6601, CType(oOutput.oItem(0), Print).lFormID)
        Finally
            DataMethods2.glDBDelete(oClientInfo, "tdCustomReports", "ReportID=6601904")
        End Try
    End Sub

    ' A section whose page list (tdPrintFormsSettings.PageDisplayParams) names its page among
    ' others is printed on that page.
    <Fact>
    Public Sub SectionListedAmongOtherPagesIsPrinted()
        Dim oClientInfo = goSession(sClientID)
        ' '12;1' names page 12 and then page 1; the section must still print, as shown by the
        ' order number appearing in the HTML.
        dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPrintFormsSettings", "PageDisplayParams='12;1'", "FormID=6601 AND MemberID=660101")
        Try
            Assert.Contains("AB-6601", DataFunctions.gfsGetOrderHTML(oClientInfo, 6601, 6601, "Sales", False, 100, 0, 0, 0, 0).sString)
        Finally
            dorrador.Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdPrintFormsSettings", "PageDisplayParams=NULL", "FormID=6601 AND MemberID=660101")
        End Try
    End Sub

    ' A cell with a condition block and a later block with an ELSE: each block takes its own branch.
    <Fact>
    Public Sub ConditionBlockLeavesTheElseOfTheNextBlock()
        ' The first block is true and gives A, the second is false and gives its ELSE text C, and
        ' the space between them is kept, which makes 'A C'.
        Assert.Equal("A C", ToolFunctions.gsCheckConditions(goSession(sClientID), "|IF|1=1|THEN|A|END| |IF|1=2|THEN|B|ELSE|C|END|"))
    End Sub

    ' A greater-or-equal condition compares both numbers.
    <Fact>
    Public Sub GreaterOrEqualConditionComparesBothNumbers()
        ' 2>=3 is false, so the ELSE text is returned.
        Assert.Equal("nein", ToolFunctions.gsCheckConditions(goSession(sClientID), "|IF|2>=3|THEN|ja|ELSE|nein|END|"))
    End Sub

End Class
