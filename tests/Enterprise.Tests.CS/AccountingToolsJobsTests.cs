/*
 * Runs the periodic booking job, the GDPdU export and the Elster VAT return against rows the tests
 * insert themselves, then reads back what each job wrote to the database, the zip archive or the
 * XML. Each setup helper first deletes the rows in its own ID range and then inserts them again,
 * so a test can run again on a database left by an earlier run. Every test gets its session from
 * goSession and checks results through DataMethods queries. Around the export and XML calls the
 * thread culture is switched to de-DE and restored in a finally block, because the expected number
 * and date formats depend on it.
 */
using static TestSession;
using System;
using dorrador.BusinessTasks.Accounting.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// 058's periodic bookings, GDPdU export and Elster transfer on data of their own
// (records from 2900000 up, periods of 2029).
[Collection("Accounting")]
public class AccountingToolsJobsTests
{
    /// <summary>
    /// Runs a statement through glDBExecute and reads no result; every setup and cleanup step in
    /// the class goes through it.
    /// </summary>
    static void Exec(ClientInfo oClientInfo, string sSql)
    {
        DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    // ---- periodic bookings ---------------------------------------------------------------------

    /// <summary>Group G29: rent monthly from 01/2029, insurance quarterly from 01/2029, a yearly fee from 02/2029.</summary>
    static void mSetPeriodicBookings(ClientInfo oClientInfo)
    {
        // The division comes from the session, so the setting and the three templates carry the
        // session's division.
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // Removal goes from the sessions down to the templates: the first three deletes find their
        // rows through the links in tdPeriodicBookingJournal, so those links must stay until those
        // deletes have run.
        Exec(oClientInfo, "DELETE FROM tdBookingSessions WHERE SessionID IN (SELECT p.SessionID FROM tdBookingSessionPos p INNER JOIN tdPeriodicBookingJournal j ON j.SessionPosID=p.PosID WHERE j.PosID BETWEEN 2900001 AND 2900003)");
        Exec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE SessionPosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003)");
        Exec(oClientInfo, "DELETE FROM tdBookingSessionPos WHERE PosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003)");
        Exec(oClientInfo, "DELETE FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003");
        Exec(oClientInfo, "DELETE FROM tdPeriodicBookingPos WHERE PosID BETWEEN 2900001 AND 2900003");
        // Deleting the setting before inserting it keeps a rerun from adding a second row for the
        // division.
        Exec(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDPeriodicBooking' AND DivisionNr=" + lDivision);
        Exec(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (" + lDivision + ",'BookingJournalIDPeriodicBooking','29')");
        // Three templates in group G29, each debiting an expense account against 1200: amounts
        // 800, 150 and 99, start periods 2029001, 2029001 and 2029002, interval types 0, 2 and 4.
        Exec(oClientInfo, "INSERT INTO tdPeriodicBookingPos(PosID,PeriodicBookingDesc,PeriodicBookingGroup,DivisionNr,StartPeriod,IntervalType,DocumentNumber," +
            "DebitAccountType,DebitAccount,CreditAccountType,CreditAccount,BookingAmount,CurrUnit,BookingText) VALUES " +
            "(2900001,'Miete','G29'," + lDivision + ",2029001,0,'MI29',1,4210,1,1200,800,'EUR','Miete')," +
            "(2900002,'Versicherung','G29'," + lDivision + ",2029001,2,'VE29',1,4360,1,1200,150,'EUR','Versicherung')," +
            "(2900003,'Beitrag','G29'," + lDivision + ",2029002,4,'BE29',1,4380,1,1200,99,'EUR','Beitrag')");
    }

    [Fact]
    public void PeriodicBookingsArePostedOncePerDuePeriod()
    {
        var oClientInfo = goSession();
        mSetPeriodicBookings(oClientInfo);
        // Period 2029004 with a booking date inside it; the third case below shows that a date
        // outside the period is checked.
        var oParams = new PeriodicBookingParams { lBookingPeriod = 2029004, sBookingGroup = "G29", dtBookingDate = new DateTime(2029, 4, 1) };
        // The error text is the assertion message, so a failed run shows its reason.
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams), oClientInfo.oErrors.sErrText());
        // After a successful run the error text must also be empty.
        Assert.Equal("", oClientInfo.oErrors.sErrText());
        // April: the monthly and the quarterly template are due, the yearly one (February) is not.
        Assert.Equal("MI29.1;Miete 04 2029;800;1|VE29.1;Versicherung 04 2029;150;1", msPostings(oClientInfo));
        // The rent is checked in the ledger too: 800 debited on account 4210 under MI29.1, the
        // template's document number with the suffix .1.
        Assert.Equal(800m, DataMethods.gcGetDBValue(oClientInfo, "SUM(DebitAmountInternal)", "tdBookingJournalPos", "AccountID=4210 AND DocumentNumber='MI29.1'", 0m));
        // A second run of the same period posts nothing more; May takes the monthly one only.
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams));
        oParams = new PeriodicBookingParams { lBookingPeriod = 2029005, sBookingGroup = "G29", dtBookingDate = new DateTime(2029, 5, 2) };
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams), oClientInfo.oErrors.sErrText());
        // Document numbers count up per template, so May's rent becomes MI29.2, and msPostings
        // sorts the rows by document number.
        Assert.Equal("MI29.1;Miete 04 2029;800;1|MI29.2;Miete 05 2029;800;1|VE29.1;Versicherung 04 2029;150;1", msPostings(oClientInfo));

        // A booking date outside the period is refused.
        oParams = new PeriodicBookingParams { lBookingPeriod = 2029006, sBookingGroup = "G29", dtBookingDate = new DateTime(2029, 7, 1) };
        // Period 2029006 with a booking date in the following month makes the run fail.
        Assert.False(PeriodicBooking.bProcess(oClientInfo, oParams));
        // The refusal is recognised by its German error text.
        Assert.Contains("außerhalb der angegebenen Periode", oClientInfo.oErrors.sErrText());
        // Three journal links remain, April's two and May's one, so the refused run wrote nothing.
        Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdPeriodicBookingJournal", "PosID BETWEEN 2900001 AND 2900003"));
    }

    [Fact]
    public void PeriodicBookingWithEndPeriodZeroIsPostedInABatchRun()
    {
        var oClientInfo = goSession();
        // The period is derived from today's date, so the template is due in the run below
        // whatever day the test runs.
        int lPeriod = Period.glDate2Period(oClientInfo, DateTime.Today);
        try
        {
            // The monthly rent runs from today's period with EndPeriod 0, that is without an end.
            mSetPeriodicBookings(oClientInfo);
            // Only the rent template is changed, and EndPeriod 0 is the case under test.
            Exec(oClientInfo, "UPDATE tdPeriodicBookingPos SET StartPeriod=" + lPeriod + ", EndPeriod=0 WHERE PosID=2900001");
            var oParams = new PeriodicBookingParams { lBookingPeriod = lPeriod, sBookingGroup = "G29", dtBookingDate = DateTime.Today };
            Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams), oClientInfo.oErrors.sErrText());
            // Exactly one journal link for the rent in this period shows it was posted once.
            Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdPeriodicBookingJournal", "PosID=2900001 AND Period=" + lPeriod));
        }
        finally
        {
            // The finally block deletes the same rows as the start of mSetPeriodicBookings but
            // inserts nothing, so templates starting in today's period do not stay behind after
            // the test, even if an assertion fails.
            Exec(oClientInfo, "DELETE FROM tdBookingSessions WHERE SessionID IN (SELECT p.SessionID FROM tdBookingSessionPos p INNER JOIN tdPeriodicBookingJournal j ON j.SessionPosID=p.PosID WHERE j.PosID BETWEEN 2900001 AND 2900003)");
            Exec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE SessionPosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003)");
            Exec(oClientInfo, "DELETE FROM tdBookingSessionPos WHERE PosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003)");
            Exec(oClientInfo, "DELETE FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003");
            Exec(oClientInfo, "DELETE FROM tdPeriodicBookingPos WHERE PosID BETWEEN 2900001 AND 2900003");
            Exec(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDPeriodicBooking' AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr);
        }
    }

    /// <summary>
    /// Builds one comparable string from all session positions linked to the three templates.
    /// Within a row the fields are joined by ';' (document number, text, amount, state), rows are
    /// joined by '|' and ordered by document number, and the result is empty when nothing was
    /// posted.
    /// </summary>
    static string msPostings(ClientInfo oClientInfo)
    {
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "p.DocumentNumber,p.BookingText,p.BookingAmount,p.PosState",
            "tdBookingSessionPos p INNER JOIN tdPeriodicBookingJournal j ON j.SessionPosID=p.PosID", "j.PosID BETWEEN 2900001 AND 2900003", "", "p.DocumentNumber");
        var a = new System.Collections.Generic.List<string>();
        for (; !rs.EOF; rs.MoveNext())
            a.Add(rs["DocumentNumber"].sValue + ";" + rs["BookingText"].sValue + ";" + rs["BookingAmount"].sValue + ";" + rs["PosState"].sValue);
        return string.Join("|", a);
    }
    // ---- GDPdU export --------------------------------------------------------------------------

    /// <summary>Export group 29: the ledger journal (rows GD29-*) with four columns; journal rows in 03, 04 and 07/2029.</summary>
    static void mSetGDPdU(ClientInfo oClientInfo, string sDesc)
    {
        // Rows are removed children first: the columns of export table 2900001, the table, the
        // stored export named 'GDPdU 29', the three journal rows and the twelve periods.
        Exec(oClientInfo, "DELETE FROM tdGDPdUExportColumn WHERE GDPdUExportTableID=2900001");
        Exec(oClientInfo, "DELETE FROM tdGDPdUExportTable WHERE GDPdUExportTableID=2900001");
        // Deleting the stored export lets later assertions tell a fresh archive, or its absence,
        // apart from one left by an earlier run.
        Exec(oClientInfo, "DELETE FROM tdGDPdUExport WHERE Name='GDPdU 29'");
        Exec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE PosID BETWEEN 2900001 AND 2900003");
        Exec(oClientInfo, "DELETE FROM tdPeriods WHERE Period BETWEEN 2029001 AND 2029012");
        // One period per month from 2029001 to 2029012. EndDate is the first of the next month
        // less one day, so February's end needs no special case.
        for (int m = 1; m <= 12; m++)
            Exec(oClientInfo, string.Format("INSERT INTO tdPeriods(Period,StartDate,EndDate) VALUES ({0},'{1:yyyy-MM-dd}','{2:yyyy-MM-dd}')",
                2029000 + m, new DateTime(2029, m, 1), new DateTime(2029, m, 1).AddMonths(1).AddDays(-1)));
        // Rows in periods 2029003, 2029004 and 2029007; the first has three decimals and double
        // quotes in its text, which the export test uses to check rounding and quote handling.
        Exec(oClientInfo, "INSERT INTO tdBookingJournalPos(PosID,AccountType,AccountID,DivisionNr,BookingDate,BookingPeriod,DebitAmountInternal,BookingText,DocumentNumber) VALUES " +
            "(2900001,1,4210,1,'2029-03-01',2029003,800.456,'Miete \"März\"','GD29-1'),(2900002,1,4360,1,'2029-04-15',2029004,150,'Versicherung','GD29-2')," +
            "(2900003,1,4210,1,'2029-07-01',2029007,800,'Miete Juli','GD29-3')");
        // A null sDesc is written as SQL NULL, which the second half of the export test uses to
        // trigger the configuration error. The filter picks rows by the GD29 prefix, with its
        // quotes doubled inside the literal.
        Exec(oClientInfo, "INSERT INTO tdGDPdUExportTable(GDPdUExportTableID,GDPdUExportGroupID,Enabled,ExportName,ExportDesc,DBTableName,DBTableIndexColumn,ExportFileName,PeriodColumn,DivisionColumn,SQLFilter) VALUES " +
            "(2900001,29,1,'Buchungsjournal'," + (sDesc == null ? "NULL" : "'" + sDesc + "'") + ",'tdBookingJournalPos','PosID','journal','BookingPeriod','DivisionNr','SELECT PosID FROM tdBookingJournalPos WHERE DocumentNumber LIKE ''GD29%''')");
        // Five columns with the last one disabled; BookingDate has no export name and appears in
        // the CSV header under its column name.
        Exec(oClientInfo, "INSERT INTO tdGDPdUExportColumn(GDPdUExportColumnID,GDPdUExportTableID,Enabled,Name,NameExport,Description) VALUES " +
            "(2900001,2900001,1,'PosID','Nr','Buchungsnummer'),(2900002,2900001,1,'BookingDate',NULL,'Datum'),(2900003,2900001,1,'DebitAmountInternal','Soll','Soll')," +
            "(2900004,2900001,1,'BookingText','Text','Text'),(2900005,2900001,0,'AccountID','Konto','Konto')");
    }

    /// <summary>
    /// Export parameters for group 29 from sFrom through 2029006 in division 1, with decimals set
    /// to 2. Each call gets a new GUID-named temp folder, while the DTD goes to one fixed temp
    /// folder.
    /// </summary>
    static GDPdUExport.GDPdUExportParams moGDPdUParams(string sFrom)
    {
        string sDTDPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gdpdu29dtd") + System.IO.Path.DirectorySeparatorChar;
        System.IO.Directory.CreateDirectory(sDTDPath);
        // The DTD is rewritten on every call under the file name that the archive and index.xml
        // are expected to carry.
        System.IO.File.WriteAllText(sDTDPath + "gdpdu-01-08-2002.dtd", "<!ELEMENT DataSet (Version, DataSupplier?, Media+)>");
        return new GDPdUExport.GDPdUExportParams
        {
            sPathTEMP = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "gdpdu29_" + Guid.NewGuid().ToString("N")) + System.IO.Path.DirectorySeparatorChar,
            sDTDPath = sDTDPath, sDTDPath_HTTP = "http://127.0.0.1/dtd/", sZIPName = "gdpdu29.zip", sExportName = "GDPdU 29", sExportVersion = "1.0",
            sPeriodFrom = sFrom, sPeriodTo = "2029006", sExportGroups = "29, x", lDevisionNr = 1, bContainsHeader = true, lValueDecimals = 2
        };
    }

    [Fact]
    public void GDPdUExportZipsTheJournalOfThePeriodsWithItsIndex()
    {
        var oClientInfo = goSession();
        mSetGDPdU(oClientInfo, "Journal der Buchungen");
        var oParams = moGDPdUParams("2029001");
        // The culture is set to de-DE for the export call only, because the expected CSV uses
        // comma decimals and dd.MM.yyyy dates; finally restores it even if the export throws.
        var oCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try { Assert.True(GDPdUExport.bCreateExport(oClientInfo, ref oParams), oClientInfo.oErrors.sErrText()); }
        finally { System.Threading.Thread.CurrentThread.CurrentCulture = oCulture; }
        // The temp folder must be gone after the export.
        Assert.False(System.IO.Directory.Exists(oParams.sPathTEMP));
        // The archive is read back as bytes from the stored export row, and its length must equal
        // lZIPSize, which the export returned through the ref parameters.
        byte[] abZip = (byte[])DataMethods.gvntGetDBValue(oClientInfo, "ExportFile", "tdGDPdUExport", "Name='GDPdU 29'");
        Assert.Equal(oParams.lZIPSize, abZip.Length);
        var oFiles = new System.Collections.Generic.Dictionary<string, string>();
        // Entries are read into a dictionary keyed by file name, and the next check demands
        // exactly these three.
        using (var oZip = new System.IO.Compression.ZipArchive(new System.IO.MemoryStream(abZip)))
            foreach (var e in oZip.Entries) oFiles[e.Name] = new System.IO.StreamReader(e.Open()).ReadToEnd();
        Assert.Equal(new[] { "gdpdu-01-08-2002.dtd", "index.xml", "journal.csv" }, new System.Collections.Generic.SortedSet<string>(oFiles.Keys));
        // 03 and 04/2029 of the filtered rows, the disabled column left out, amounts rounded, quotes turned.
        Assert.Equal("Nr;BookingDate;Soll;Text\n2900001;01.03.2029;800,46;\"Miete 'März'\";\n2900002;15.04.2029;150;\"Versicherung\";\n", oFiles["journal.csv"].Replace("\r", ""));
        // In the CSV above, 800.456 becomes 800,46 with two decimals while 150 keeps no decimals,
        // and GD29-3 in 2029007 lies after sPeriodTo 2029006.
        var oIndex = new System.Xml.XmlDocument();
        oIndex.LoadXml(oFiles["index.xml"]);
        // The index points to the DTD by its bare file name.
        Assert.Equal("gdpdu-01-08-2002.dtd", oIndex.DocumentType.SystemId);
        // The range ends on the EndDate inserted for 2029006, written in German format.
        Assert.Equal("30.06.2029", oIndex.SelectSingleNode("//Table/Validity/Range/To").InnerText);
        // The index column PosID is the primary key, under its export name Nr.
        Assert.Equal("Nr", oIndex.SelectSingleNode("//VariablePrimaryKey/Name").InnerText);
        // The other columns follow in order with their Description values, and the disabled
        // AccountID is absent.
        Assert.Equal("Datum|Soll|Text", string.Join("|", System.Linq.Enumerable.Select(System.Linq.Enumerable.Cast<System.Xml.XmlNode>(oIndex.SelectNodes("//VariableColumn/Description")), n => n.InnerText)));
        // The first numeric column's accuracy of 2 matches lValueDecimals.
        Assert.Equal("2", oIndex.SelectSingleNode("//VariableColumn/Numeric/Accuracy").InnerText);

        // A table without a description is a configuration fault: no archive is stored.
        mSetGDPdU(oClientInfo, null);
        // New parameters give the second run its own temp folder.
        oParams = moGDPdUParams("2029001");
        Assert.False(GDPdUExport.bCreateExport(oClientInfo, ref oParams));
        Assert.Contains("Konfiguration fehlerhaft: tsEntities.ItemDescription", oClientInfo.oErrors.sErrText());
        // No row named 'GDPdU 29' exists, because mSetGDPdU deleted the earlier one and the failed
        // run stored none.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "GDPdUExportID", "tdGDPdUExport", "Name='GDPdU 29'"));
    }
    // ---- Elster --------------------------------------------------------------------------------

    /// <summary>VAT return list 2900001 (March 2029): turnover 1000 (Kz81), output tax 190, input tax 50 (Kz66); the sender's settings.</summary>
    static void mSetVATList(ClientInfo oClientInfo, string sVATID)
    {
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        // Positions, list, log rows and position definitions are cleared first, so the log check
        // below reads only this test's row.
        Exec(oClientInfo, "DELETE FROM tdVATDeclarationListPos WHERE ListID=2900001");
        Exec(oClientInfo, "DELETE FROM tdVATDeclarationList WHERE ListID=2900001");
        Exec(oClientInfo, "DELETE FROM tdElsterLog WHERE VATListID=2900001");
        Exec(oClientInfo, "DELETE FROM tdVATDeclarationPos WHERE PosNr BETWEEN 2900001 AND 2900003");
        // Three definitions: Kz81 with no decimals and IsTaxPos 0, an unnamed one with two
        // decimals, and Kz66 with two decimals and ElsterVSt -1.
        Exec(oClientInfo, "INSERT INTO tdVATDeclarationPos(PosNr,Elster,ElsterDecimals,IsTaxPos,ElsterVSt) VALUES (2900001,'Kz81',0,0,0),(2900002,NULL,2,-1,0),(2900003,'Kz66',2,-1,-1)");
        Exec(oClientInfo, "INSERT INTO tdVATDeclarationList(ListID,ListYear,ListMonth) VALUES (2900001,2029,3)");
        // Amounts 1000, 190 and 50 go to those three positions in list 2900001 for year 2029,
        // month 3.
        Exec(oClientInfo, "INSERT INTO tdVATDeclarationListPos(ListID,VATPosNr,Amount) VALUES (2900001,2900001,1000),(2900001,2900002,190),(2900001,2900003,50)");
        // This property is set without a division, whereas the sender settings below are stored
        // for the session's division.
        GeneralProperties.gbSetGeneralProperty(oClientInfo, "VATDeclaration_AllDivisions", 0);
        // Each pair becomes the setting VATDeclaration_ plus its key; only VATID varies between
        // calls, giving one matching and one mismatching tax number.
        foreach (var a in new[] { new[] { "Name", "Muster 29" }, new[] { "Name2", "GmbH" }, new[] { "Street", "Hauptstraße" }, new[] { "Number", "29" },
            new[] { "PostalCode", "12345" }, new[] { "City", "Köln" }, new[] { "PhoneNr", "0221 29" }, new[] { "EMail", "ust29@example.org" },
            new[] { "VATID", sVATID }, new[] { "FinanceOfficeNumber", "5117" }, new[] { "TName", "Erika" }, new[] { "TName2", "Muster" },
            new[] { "JobDescription", "Buchhaltung" }, new[] { "TClientName", "Muster 29 GmbH" } })
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "VATDeclaration_" + a[0], a[1], lDivision);
    }

    [Fact]
    public void ElsterVATReturnHoldsTheListsFiguresAndLogsTheReply()
    {
        var oClientInfo = goSession();
        mSetVATList(oClientInfo, "5117012345678");
        // RecordID selects list 2900001, and Kz10 is given as -1.
        var oParams = new DynamicObject();
        oParams.set_Prop("RecordID", 2900001);
        oParams.set_Prop("Kz10", "-1");
        string sXml;
        var oCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try { sXml = ElsterTransfer.gsGetOnlyDataExportXML(oClientInfo, oParams); }
        finally { System.Threading.Thread.CurrentThread.CurrentCulture = oCulture; }
        Assert.Equal("", oClientInfo.oErrors.sErrText());
        var oXml = new System.Xml.XmlDocument();
        oXml.LoadXml(sXml);
        // The return has a default namespace, so every XPath step needs the e prefix: the lambda
        // adds it to the first step, callers add it to later ones, and a missing node yields null.
        var ns = new System.Xml.XmlNamespaceManager(oXml.NameTable);
        ns.AddNamespace("e", "http://finkonsens.de/elster/elsteranmeldung/ustva/v2029");
        Func<string, string> sNode = sPath => oXml.SelectSingleNode("//e:" + sPath, ns)?.InnerText;
        Assert.Equal("Muster 29 GmbH", sNode("DatenLieferant/e:Name"));
        // Month 3 is written with two digits.
        Assert.Equal("03", sNode("Zeitraum"));
        Assert.Equal("5117012345678", sNode("Steuernummer"));
        // Kz10 given as -1 is written as 1.
        Assert.Equal("1", sNode("Kz10"));
        Assert.Null(sNode("Kz22"));
        // Kz09 joins fields with '*': an ELSTER_HERSTELLER_ID value, the two contact names joined
        // by a space, the job description, the phone number, an empty field and the client name.
        Assert.Equal("ELSTER_HERSTELLER_ID*Erika Muster*Buchhaltung*0221 29**Muster 29 GmbH", sNode("Kz09"));
        // Turnover without decimals, input tax with two; the payable tax is output less input tax.
        Assert.Equal("1000", sNode("Kz81"));
        Assert.Equal("50.00", sNode("Kz66"));
        // 140.00 is 190 less 50: the unnamed tax position less the Kz66 input tax, written with
        // two decimals.
        Assert.Equal("140.00", sNode("Kz83"));

        // The authority's reply is logged with the list.
        var oReply = new dorrador.Sys.Xml.XmlDocument();
        // A reply with a transfer ticket, a return code and a text, which gbWriteElsterLog stores
        // against list 2900001.
        oReply.loadXML("<Antwort><Elster><TransferHeader><TransferTicket>T-29</TransferTicket><RC><Rueckgabe><Code>610301202</Code>" +
            "<Text>Steuernummer unbekannt</Text></Rueckgabe></RC></TransferHeader></Elster></Antwort>");
        Assert.True(ElsterTransfer.gbWriteElsterLog(oClientInfo, 2900001, oReply));
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdElsterLog", "VATListID=2900001");
        Assert.Equal("T-29", rs["Ticket"].sValue);
        Assert.Equal("610301202", rs["ErrorCode"].sValue);
        Assert.Equal("Steuernummer unbekannt", rs["ErrorText"].sValue);
        // LogText holds the reply XML itself.
        Assert.Contains("<TransferTicket>T-29</TransferTicket>", rs["LogText"].sValue);

        // A tax number that does not begin with the finance office's number gives no return.
        oClientInfo = goSession();
        // 9198012345678 does not begin with the office number 5117, unlike 5117012345678 above.
        mSetVATList(oClientInfo, "9198012345678");
        // The same parameters now yield an empty string instead of XML, and the reason is in the
        // error text.
        Assert.Equal("", ElsterTransfer.gsGetOnlyDataExportXML(oClientInfo, oParams));
        Assert.Contains("die Finanzamtsnummer enthalten", oClientInfo.oErrors.sErrText());
    }
}
