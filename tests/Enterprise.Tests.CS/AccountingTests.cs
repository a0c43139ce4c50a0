/*
 * Exercises accounting functions against the prepared database; most tests first delete and then
 * reinsert their own fixed-ID rows (5301, 5302, 5701, 5702, the 2026 periods) so that a rerun
 * starts from the same state. The cost tests store a KKS40 text as a document, read it into
 * BookingPos records, book these into cost sessions and run the undo server process item by item.
 * The balance and SEPA tests pass their parameters in a DynamicObject; the SEPA batch test raises
 * the ProcessProposalBatch before-event and parses the pain.001 XML stored on the batch row. The
 * Konfipay and PayPal tests start the nested Listener on a free loopback port, point a user
 * preference at it, check both the client's results and the requests the listener logged, and
 * remove the preference afterwards.
 */
using static TestSession;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using dorrador.BusinessTasks.Accounting.Balance;
using dorrador.BusinessTasks.Accounting.Cost;
using dorrador.BusinessTasks.Accounting.Konfipay;
using dorrador.BusinessTasks.Accounting.PaymentSEPA;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Document;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using Xunit;

// Accounting on the database that db/setup.sh prepares: 053 cost bookings from a KKS40
// document and their undo process, 086 balance date ranges, 057 the SEPA file written by the
// payment proposal's batch event, 109 the Konfipay and PayPal clients against a listener on
// 127.0.0.1 that the user preferences name.
[Collection("Accounting")]
public class AccountingTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    /// <summary>
    /// HouseIBAN passes the IBAN check; the same IBAN with a last digit of 1 fails it and serves as
    /// the wrong house IBAN in the stopped-batch test.
    /// </summary>
    const string HouseIBAN = "DE89370400440532013000";
    const string SupplierIBAN = "DE02120300000000202051";

    static void Exec(ClientInfo oClientInfo, string sSql)
    {
        DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    /// <summary>Monthly periods 2026001..2026012, lLocked locked.</summary>
    static void mSetPeriods(ClientInfo oClientInfo, int lLocked = 0)
    {
        // Period m is numbered 2026000 + m and runs from the first to the last day of that month;
        // for example, m = 4 gives 2026004, from 2026-04-01 to 2026-04-30
        // (AddMonths(1).AddDays(-1)). Only the period equal to lLocked gets PeriodLocked -1; with
        // the default 0, no period matches, so none is locked.
        Exec(oClientInfo, "DELETE FROM tdPeriods WHERE Period BETWEEN 2026001 AND 2026012");
        for (int m = 1; m <= 12; m++)
        {
            var dtStart = new DateTime(2026, m, 1);
            Exec(oClientInfo, string.Format("INSERT INTO tdPeriods(Period,StartDate,EndDate,PeriodLocked) VALUES ({0},'{1:yyyy-MM-dd}','{2:yyyy-MM-dd}',{3})",
                2026000 + m, dtStart, dtStart.AddMonths(1).AddDays(-1), 2026000 + m == lLocked ? -1 : 0));
        }
    }

    // ---- 053 Cost ----------------------------------------------------------------------------

    static string msKKS40(string sCostCenter, string sAccount, string sDate, string sAmount, string sCurr = "EUR")
    {
        // Quote-separated record: the values stand at the odd indexes 1, 3 ... 21.
        string[] asValues = { "KKS40", sCostCenter, "", sAccount, "R-100", sDate, "Miete", "Lager", sAmount, sCurr, "01" };
        // Each value is wrapped in quotes and followed by a semicolon, for example
        // "KKS40";"100";"";"4210";… with 11 values in all.
        var sb = new StringBuilder();
        foreach (string s in asValues)
            sb.Append("\"").Append(s).Append("\";");
        return sb.ToString();
    }

    static void mSetCostData(ClientInfo oClientInfo)
    {
        // Positions are deleted before their sessions because they are selected through the
        // sessions' 'AccTest' descriptions. The number format gives cost centres the prefix KS, so
        // the number '100' in a file can resolve to 'KS100' (ID 5301); April 2026 is locked for
        // the locked-period test.
        Exec(oClientInfo, "DELETE FROM tdCostBookingSessionPos WHERE SessionID IN (SELECT SessionID FROM tdCostBookingSessions WHERE SessionDesc LIKE 'AccTest%')");
        Exec(oClientInfo, "DELETE FROM tdCostBookingSessions WHERE SessionDesc LIKE 'AccTest%'");
        Exec(oClientInfo, "DELETE FROM tdCostCenter WHERE CostCenterID IN (5301,5302)");
        Exec(oClientInfo, "DELETE FROM tdImpersonalAccounts WHERE AccountID=5301");
        Exec(oClientInfo, "DELETE FROM tdBaseNumberFormats WHERE EntityName='CostCenter'");
        Exec(oClientInfo, "INSERT INTO tdCostCenter(CostCenterID,CostCenterNumber) VALUES (5301,'KS100'),(5302,'900')");
        Exec(oClientInfo, "INSERT INTO tdImpersonalAccounts(AccountID,AccountNumber,AccountDesc) VALUES (5301,'4210','Miete')");
        Exec(oClientInfo, "INSERT INTO tdBaseNumberFormats(EntityName,NumberPrefix) VALUES ('CostCenter','KS')");
        mSetPeriods(oClientInfo, 2026004);
    }

    [Fact]
    public void CostImportFromDocumentBooksPositionsAndTheUndoProcessTakesThemBack()
    {
        var oClientInfo = goSession();
        mSetCostData(oClientInfo);
        // Two KKS40 records around a line that is not a record, with dates in two spellings:
        // 150226 for 15.02.2026 and 03.03.26 for 3 March. The read must yield exactly the two
        // records.
        string sFile = msKKS40("100", "4210", "150226", "1234.50") + "\r\n" + "no record\r\n" + msKKS40("777", "9999", "03.03.26", "10.00");
        // The bytes are stored first, then a document of type KKS40 is added that refers to them
        // through lPrivateDocID; lDocID is then replaced by the document's own ID, which
        // gbReadFile reads.
        int lDocID = DocStorage.glStoreBinary(oClientInfo, Encoding.Default.GetBytes(sFile), "kks40.txt");
        int lDocType = 0;
        lDocID = DocDocumentsT.glAddDocument(oClientInfo, "import/kks40.txt", "KKS40", "text/plain", ref lDocType, 0, 0, lPrivateDocID: lDocID);

        List<BookingPos> oList = Import.gbReadFile(oClientInfo, lDocID);
        Assert.Equal(2, oList.Count);

        // "100" is found under the prefix KS; the second line names no known cost centre or account.
        int lSessionID = 0;
        // lSessionID starts at 0 and receives the session that is created; its description appends
        // period 2026002, the period of the record's February date.
        int lPosID = oList[0].glCreateCostCenterSessionPos(oClientInfo, 5302, "AccTest", ref lSessionID);
        Assert.True(lPosID > 0);
        Assert.Equal("AccTest (2026002 KSt.)", DataMethods.gsGetDBValue(oClientInfo, "SessionDesc", "tdCostBookingSessions", "SessionID=" + lSessionID));
        // Both checks expect 5301, but from different tables: cost centre KS100 has ID 5301
        // (DebitCost) and account 4210 has ID 5301 too (ImpersonalAccountId).
        Assert.Equal(5301, DataMethods.glGetDBValue(oClientInfo, "DebitCost", "tdCostBookingSessionPos", "PosID=" + lPosID));
        Assert.Equal(5301, DataMethods.glGetDBValue(oClientInfo, "ImpersonalAccountId", "tdCostBookingSessionPos", "PosID=" + lPosID));
        Assert.Equal(1234.50m, DataMethods.gcGetDBValue(oClientInfo, "BookingAmount", "tdCostBookingSessionPos", "PosID=" + lPosID));

        int lSession2 = 0;
        // The March record gets a session other than the February one; its position is still
        // written, with DebitCost 0 and the unknown cost centre and account noted in its memo.
        int lPos2 = oList[1].glCreateCostCenterSessionPos(oClientInfo, 5302, "AccTest", ref lSession2);
        Assert.NotEqual(lSessionID, lSession2);
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "DebitCost", "tdCostBookingSessionPos", "PosID=" + lPos2));
        string sMemo = DataMethods.gsGetDBValue(oClientInfo, "BookingMemo", "tdCostBookingSessionPos", "PosID=" + lPos2);
        Assert.Contains("Kostenstelle '777' nicht erkannt", sMemo);
        Assert.Contains("Sachkonto Nummer '9999' nicht erkannt", sMemo);

        // Processed positions of the session are set back by the server process its row names.
        Exec(oClientInfo, "UPDATE tdCostBookingSessionPos SET PosState=1 WHERE PosID=" + lPosID);
        Exec(oClientInfo, "INSERT INTO tdBookingJournalCostAcc(CostSessionPosID,DebitAmountInternal) VALUES (" + lPosID + ",1234.5)");
        // Deleting the lock row clears a 'ServerProcess' lock left by an earlier run, which could
        // otherwise keep the process from starting.
        DataMethods2.glDBDelete(oClientInfo, "tsClientSysLocks", "LockName='ServerProcess' AND LockObjectID='AccountingCostUndoProcessSession'");
        int lCount = 0;
        // lCount receives the number of items to process, here the one session.
        Assert.True(ServerProcess.gbStartServerProcess(oClientInfo, "AccountingCostUndoProcessSession", lSessionID.ToString(), ref lCount));
        Assert.Equal(1, lCount);
        bool bEnd = false;
        int lItem = 0;
        // gbProcessItems is called until it sets bEnd, and each call must succeed; lItem carries
        // the position between calls.
        while (!bEnd)
            Assert.True(ServerProcess.gbProcessItems(oClientInfo, "AccountingCostUndoProcessSession", ref bEnd, ref lItem));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "PosState", "tdCostBookingSessionPos", "PosID=" + lPosID));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "CostSessionPosID", "tdBookingJournalCostAcc", "CostSessionPosID=" + lPosID));
        Assert.Equal(1, ClientValues.glGetClientValue(oClientInfo, "AccountingCostUndoProcessSessionOK"));
    }

    [Fact]
    public void CostPositionInLockedPeriodIsRefused()
    {
        var oClientInfo = goSession();
        mSetCostData(oClientInfo);
        // The date 100426 is 10 April 2026, in period 2026004, which mSetCostData locks; the cost
        // centre is given as 'KS100' with its prefix.
        int lDocID = DocStorage.glStoreBinary(oClientInfo, Encoding.Default.GetBytes(msKKS40("KS100", "4210", "100426", "5.00")), "k.txt");
        int lDocType = 0;
        lDocID = DocDocumentsT.glAddDocument(oClientInfo, "import/k.txt", "KKS40", "text/plain", ref lDocType, 0, 0, lPrivateDocID: lDocID);
        List<BookingPos> oList = Import.gbReadFile(oClientInfo, lDocID);

        int lSessionID = 0;
        // The errors are cleared so that the Contains check below sees only this call's messages.
        oClientInfo.oErrors.bClear();
        // A refused position returns 0, the message shows the period as '04/2026', and no session
        // is left behind.
        Assert.Equal(0, oList[0].glCreateCostCenterSessionPos(oClientInfo, 5302, "AccTest", ref lSessionID));
        Assert.Contains("Die Buchungsperiode '04/2026' ist gesperrt.", oClientInfo.oErrors.sErrText());
        Assert.False(DataMethods.gbDBExists(oClientInfo, "SessionID", "tdCostBookingSessions", "SessionDesc LIKE 'AccTest%'"));
    }

    // ---- 086 Balance --------------------------------------------------------------------------

    [Fact]
    public void BalanceQuarterIsClippedToTheRequestedPeriods()
    {
        var oClientInfo = goSession();
        // No period is locked for the balance test.
        mSetPeriods(oClientInfo);
        var oParams = new DynamicObject();
        oParams.set_Prop("ShowDetailValues", 2);
        oParams.set_Prop("ValueFrom", 2026002);
        oParams.set_Prop("ValueTo", 2026005);
        DateTime dtStart = DateTime.MinValue, dtEnd = DateTime.MinValue;

        // With the range 2026002..2026005, column "1" is cut to February–March (2026-02-01 to
        // 2026-03-31) and column "2" to April–May (2026-04-01 to 2026-05-31), so neither starts
        // before the first requested period or ends after the last.
        Assert.True(BalancePositionFunctions.gbGetDateInfo(oClientInfo, oParams, "1", "Value", ref dtStart, ref dtEnd));
        Assert.Equal(new DateTime(2026, 2, 1), dtStart);
        Assert.Equal(new DateTime(2026, 3, 31), dtEnd);
        Assert.True(BalancePositionFunctions.gbGetDateInfo(oClientInfo, oParams, "2", "Value", ref dtStart, ref dtEnd));
        Assert.Equal(new DateTime(2026, 4, 1), dtStart);
        Assert.Equal(new DateTime(2026, 5, 31), dtEnd);
    }

    // ---- 057 PaymentSEPA ----------------------------------------------------------------------

    static DynamicObject moSetPaymentBatch(ClientInfo oClientInfo, string sHouseIBAN, string sCurr = "EUR")
    {
        // The house bank's name contains umlauts and an ampersand, which the file must write as
        // 'Mueller + Soehne GmbH'. The first position is in sCurr, with the placeholder $1 in its
        // description, and the second is 20.00 EUR with an empty description; the sum in EUR is
        // 100.10 + 20.00 = 120.10.
        Exec(oClientInfo, "DELETE FROM tdBankAccounts WHERE BankAccountID=5701");
        Exec(oClientInfo, "DELETE FROM tdPaymentBatches WHERE BatchID=5701");
        Exec(oClientInfo, "DELETE FROM tdPaymentBatchPos WHERE BatchID=5701");
        Exec(oClientInfo, "DELETE FROM tdOpenItemsCredMain WHERE OpenItemID IN (5701,5702)");
        Exec(oClientInfo, "DELETE FROM tdSuppliers WHERE SupplierID=5701");
        Exec(oClientInfo, "DELETE FROM tdAddresses WHERE AddressID=5701");
        Exec(oClientInfo, "DELETE FROM tdBankDataS WHERE BankDataID=5701");
        Exec(oClientInfo, "INSERT INTO tdBankAccounts(BankAccountID,BankAccountName,IBAN,BIC) VALUES (5701,'Müller & Söhne GmbH','" + sHouseIBAN + "','COBADEFFXXX')");
        Exec(oClientInfo, "INSERT INTO tdPaymentBatches(BatchID,BatchNumber,DueDate) VALUES (5701,'B 57','2026-03-02')");
        Exec(oClientInfo, "INSERT INTO tdAddresses(AddressID,Name1) VALUES (5701,'Lieferant Eins')");
        Exec(oClientInfo, "INSERT INTO tdSuppliers(SupplierID,SupplierNumber,AddressID) VALUES (5701,'70001',5701)");
        Exec(oClientInfo, "INSERT INTO tdBankDataS(BankDataID,SupplierID,BankIBAN,BankBIC) VALUES (5701,5701,'" + SupplierIBAN + "','BYLADEM1001')");
        Exec(oClientInfo, "INSERT INTO tdOpenItemsCredMain(OpenItemID,SupplierID,OpenItemNr) VALUES (5701,5701,'ER-1'),(5702,5701,'ER-2')");
        Exec(oClientInfo, "INSERT INTO tdPaymentBatchPos(PosID,BatchID,OpenItemID,SupplierBankID,PaymentDesc,CurrUnit,PaymentAmount) VALUES " +
            "(5701,5701,5701,5701,'Rechnung $1','" + sCurr + "',100.10),(5702,5701,5702,5701,'','EUR',20.00)");
        var oParams = new DynamicObject();
        oParams.set_Prop("OutputType", 2);
        oParams.set_Prop("BatchID", 5701);
        oParams.set_Prop("BankAccountID", 5701);
        oParams.set_Prop("BookingDate", new DateTime(2026, 3, 1));
        return oParams;
    }

    [Fact]
    public void PaymentBatchEventWritesTheSEPACreditTransferFile()
    {
        var oClientInfo = goSession();
        // The before-event writes the file name, the XML content and the report data to the batch
        // row, which is where the assertions read them from.
        var oParams = moSetPaymentBatch(oClientInfo, HouseIBAN);
        string sErr = "";
        Assert.True(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentProposal", "ProcessProposalBatch", "", oParams, ref sErr), oClientInfo.oErrors.sErrText());

        // The file name is 'SEPA' plus the batch number without its space: 'B 57' gives
        // 'SEPAB57.xml'.
        Assert.Equal("SEPAB57.xml", DataMethods.gsGetDBValue(oClientInfo, "OutputFileName", "tdPaymentBatches", "BatchID=5701"));
        byte[] abContent = (byte[])DataMethods.gvntGetDBValue(oClientInfo, "OutputContent", "tdPaymentBatches", "BatchID=5701");
        var oXml = new System.Xml.XmlDocument();
        oXml.LoadXml(Encoding.UTF8.GetString(abContent));
        var ns = new System.Xml.XmlNamespaceManager(oXml.NameTable);
        ns.AddNamespace("p", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03");
        Assert.Equal("2", oXml.SelectSingleNode("//p:GrpHdr/p:NbOfTxs", ns).InnerText);
        Assert.Equal("120.10", oXml.SelectSingleNode("//p:GrpHdr/p:CtrlSum", ns).InnerText);
        Assert.Equal("Mueller + Soehne GmbH", oXml.SelectSingleNode("//p:Dbtr/p:Nm", ns).InnerText);
        Assert.Equal(HouseIBAN, oXml.SelectSingleNode("//p:DbtrAcct/p:Id/p:IBAN", ns).InnerText);
        // The requested execution date is the batch's DueDate, 2026-03-02, not the BookingDate
        // parameter, 2026-03-01.
        Assert.Equal("2026-03-02", oXml.SelectSingleNode("//p:ReqdExctnDt", ns).InnerText);
        var oTx = oXml.SelectNodes("//p:CdtTrfTxInf", ns);
        Assert.Equal(2, oTx.Count);
        // The end-to-end ID is the open item number, and the $1 in the description 'Rechnung $1'
        // is replaced by it.
        Assert.Equal("ER-1", oTx[0].SelectSingleNode("p:PmtId/p:EndToEndId", ns).InnerText);
        Assert.Equal("100.10", oTx[0].SelectSingleNode("p:Amt/p:InstdAmt", ns).InnerText);
        Assert.Equal("Rechnung ER-1", oTx[0].SelectSingleNode("p:RmtInf/p:Ustrd", ns).InnerText);
        Assert.Equal("Lieferant Eins", oTx[0].SelectSingleNode("p:Cdtr/p:Nm", ns).InnerText);
        Assert.Equal(SupplierIBAN, oTx[1].SelectSingleNode("p:CdtrAcct/p:Id/p:IBAN", ns).InnerText);
        // The cover slip data holds the sum in cents.
        string sReport = DataMethods.gsGetDBValue(oClientInfo, "OutputReportData", "tdPaymentBatches", "BatchID=5701");
        // 120.10 EUR written in cents gives "12010".
        Assert.Equal("12010", dorrador.Sys.Xml.XmlFunctions.gsGetXMLText(sReport, "SumEUR", ""));
    }

    [Fact]
    public void PaymentBatchWithWrongHouseIBANOrForeignCurrencyIsStopped()
    {
        var oClientInfo = goSession();
        // A house IBAN that fails the check stops the event, with an error text and the parameter
        // Error set to true.
        var oParams = moSetPaymentBatch(oClientInfo, "DE89370400440532013001");
        string sErr = "";
        Assert.False(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentProposal", "ProcessProposalBatch", "", oParams, ref sErr));
        Assert.Contains("IBAN der Hausbank", oClientInfo.oErrors.sErrText());
        Assert.True(oParams.get_bProp("Error", false));

        oClientInfo = goSession();
        // A single USD position stops the whole batch, and no output file name is stored on it.
        oParams = moSetPaymentBatch(oClientInfo, HouseIBAN, "USD");
        Assert.False(SysEvents.gbRaiseBeforeEventObject(oClientInfo, "PaymentProposal", "ProcessProposalBatch", "", oParams, ref sErr));
        Assert.Contains("nur Euro-Beträge", oClientInfo.oErrors.sErrText());
        Assert.Null(DataMethods.gvntGetDBValue(oClientInfo, "OutputFileName", "tdPaymentBatches", "BatchID=5701", null) as string);
    }

    [Fact]
    public void DirectDebitFileGroupsBySequenceTypeAndRefusesAdviceWithoutMandate()
    {
        var oClientInfo = goSession();
        var oAdvices = new SEPAAdvices(oClientInfo, 0);
        oAdvices.setAdviceSender("Haus", HouseIBAN, "COBADEFFXXX", "DE98ZZZ09999999999");
        // The two advices differ in their name, amount, mandate and eighth argument (1 and 2), and
        // the file holds both a FRST and an RCUR sequence type.
        oAdvices.addAdvice("Kunde A", SupplierIBAN, "", new[] { "RE 1" }, 10m, "M-1", new DateTime(2025, 1, 1), 1, "RE1");
        oAdvices.addAdvice("Kunde B", SupplierIBAN, "", new[] { "RE 2" }, 5.5m, "M-2", new DateTime(2025, 1, 1), 2, "RE2");
        oAdvices.setAdviceType((int)2);
        Assert.True(oAdvices.isValid(), oAdvices.getErrorText());
        string sXml = oAdvices.getSEPAContent();
        Assert.Contains("<SeqTp>FRST</SeqTp>", sXml);
        Assert.Contains("<SeqTp>RCUR</SeqTp>", sXml);
        Assert.Contains("<Cd>COR1</Cd>", sXml);
        Assert.Contains("<Id>DE98ZZZ09999999999</Id>", sXml);
        // 10.00 + 5.50 = 15.50, returned in cents as "1550".
        Assert.Equal("1550", oAdvices.getSumAmounts());

        // An advice without a mandate ID or signing date makes the set invalid, with 'Mandat' in
        // the error text; the exchange count stays at 2.
        oAdvices.addAdvice("Kunde C", SupplierIBAN, "", new[] { "RE 3" }, 1m, "", DateTime.MinValue, 2, "RE3");
        Assert.False(oAdvices.isValid());
        Assert.Contains("Mandat", oAdvices.getErrorText());
        Assert.Equal(2, oAdvices.getExchangeCount());
    }

    [Fact]
    public void IBANAndBICChecks()
    {
        // Spaces between the IBAN groups are accepted; changing the last digit breaks the check
        // digits, and an empty string fails. A BIC of 8 or 11 characters passes, while 7
        // characters fail.
        Assert.True(SEPATools.gbCheckIBAN("DE89 3704 0044 0532 0130 00"));
        Assert.False(SEPATools.gbCheckIBAN("DE89370400440532013001"));
        Assert.False(SEPATools.gbCheckIBAN(""));
        Assert.True(SEPATools.gbCheckBIC("COBADEFF"));
        Assert.True(SEPATools.gbCheckBIC("COBADEFFXXX"));
        Assert.False(SEPATools.gbCheckBIC("COBADEF"));
    }

    // ---- 109 Konfipay / PayPal ----------------------------------------------------------------

    /// <summary>A listener on 127.0.0.1 that keeps what is sent and answers through fnAnswer.</summary>
    sealed class Listener : IDisposable
    {
        public readonly string sBase;
        public readonly List<string> asRequests = new List<string>();
        readonly HttpListener moListener = new HttpListener();
        readonly Func<HttpListenerRequest, string, Tuple<int, string>> mfnAnswer;

        public Listener(Func<HttpListenerRequest, string, Tuple<int, string>> fnAnswer)
        {
            // Binding to port 0 lets the system choose a free port, which is read and released and
            // then used as the HttpListener prefix.
            var oSocket = new TcpListener(IPAddress.Loopback, 0);
            oSocket.Start();
            int lPort = ((IPEndPoint)oSocket.LocalEndpoint).Port;
            oSocket.Stop();
            sBase = "http://127.0.0.1:" + lPort + "/";
            mfnAnswer = fnAnswer;
            moListener.Prefixes.Add(sBase);
            moListener.Start();
            // A background thread does not keep the test process alive if Dispose is never
            // reached.
            new Thread(mServe) { IsBackground = true }.Start();
        }

        void mServe()
        {
            while (moListener.IsListening)
            {
                HttpListenerContext oContext;
                // After Stop, GetContext throws, and the thread returns.
                try { oContext = moListener.GetContext(); } catch { return; }
                string sBody = new StreamReader(oContext.Request.InputStream).ReadToEnd();
                // Each entry is the method, path with query, Authorization header and body,
                // separated by spaces. The lock guards the list, which this thread fills while the
                // test reads it.
                lock (asRequests)
                    asRequests.Add(oContext.Request.HttpMethod + " " + oContext.Request.Url.PathAndQuery + " " + oContext.Request.Headers["Authorization"] + " " + sBody);
                // Requests are answered one at a time on this one thread, with the status and body
                // that the callback returns.
                var oAnswer = mfnAnswer(oContext.Request, sBody);
                oContext.Response.StatusCode = oAnswer.Item1;
                byte[] ab = Encoding.UTF8.GetBytes(oAnswer.Item2);
                oContext.Response.OutputStream.Write(ab, 0, ab.Length);
                oContext.Response.Close();
            }
        }

        public void Dispose() { moListener.Stop(); }
    }

    static void mSetPreference(ClientInfo oClientInfo, string sPref, string sValue)
    {
        // Every row of the preference is deleted, for all users; a non-null value is then inserted
        // for UserName '*', and null only removes the preference.
        Exec(oClientInfo, "DELETE FROM tsUserPreferences WHERE Preference='" + sPref + "'");
        if (sValue != null)
            Exec(oClientInfo, "INSERT INTO tsUserPreferences(Preference,UserName,PrefValue) VALUES ('" + sPref + "','*','" + sValue + "')");
    }

    [Fact]
    public void KonfipayClientLogsInListsStatementsAndSendsPayments()
    {
        var oClientInfo = goSession();
        var asPayments = new List<string>();
        // The fake Konfipay server issues token T-1 only when the body holds the password 'geheim'
        // and refuses other calls without 'Bearer T-1'. It numbers payments P1, P2 … and lists one
        // camt file per payment received so far, echoing the IBAN from the query.
        using (var oServer = new Listener((oRequest, sBody) =>
        {
            string sPath = oRequest.Url.AbsolutePath;
            if (sPath.EndsWith("/Login/Token"))
                return sBody.Contains("<Password>geheim</Password>")
                    ? Tuple.Create(200, "<Token><access_token>T-1</access_token></Token>")
                    : Tuple.Create(401, "<ErrorResponse><ErrorResponseItems><ErrorResponseItem><ErrorMessage>Login failed</ErrorMessage></ErrorResponseItem></ErrorResponseItems></ErrorResponse>");
            if (oRequest.Headers["Authorization"] != "Bearer T-1")
                return Tuple.Create(401, "");
            if (sPath.EndsWith("/Payment"))
            {
                asPayments.Add(sBody);
                return Tuple.Create(201, "<PaymentResponse><Id>P" + asPayments.Count + "</Id></PaymentResponse>");
            }
            if (sPath.EndsWith("/Camt"))
            {
                var sb = new StringBuilder("<CamtIndex>");
                for (int i = 0; i < asPayments.Count; i++)
                    sb.Append("<File><Cid>C" + (i + 1) + "</Cid><IBAN>" + oRequest.QueryString["IBAN"] + "</IBAN><Timestamp>2026-03-02T10:00:00</Timestamp></File>");
                return Tuple.Create(200, sb.Append("</CamtIndex>").ToString());
            }
            return Tuple.Create(404, "");
        }))
        {
            mSetPreference(oClientInfo, "BaseKonfipay_URL", oServer.sBase + "api/");
            // Without a version preference, the client's requests use v2.6, as the logged request
            // below shows.
            mSetPreference(oClientInfo, "BaseKonfipay_version", null);
            var oService = new KonfipayWebService(oClientInfo, "K-1", "user@example.org", "geheim");
            int lStatus = 0;
            oService.GetToken(ref lStatus);
            Assert.Equal(200, lStatus);

            var oDoc = oService.Payment(ref lStatus, "<Document>pain</Document>");
            Assert.Equal(201, lStatus);
            Assert.Equal("P1", oDoc.documentElement.selectSingleNode("Id").text);
            Assert.Equal("<Document>pain</Document>", asPayments[0]);

            var oParams = new DynamicObject();
            oParams.set_Prop("IBAN", HouseIBAN);
            List<CamtFile> oFiles = oService.GetCamtFiles(ref lStatus, oParams);
            // Exactly one file is listed because one payment was sent before.
            Assert.Single(oFiles);
            Assert.Equal("C1", oFiles[0].Cid);
            Assert.Equal(HouseIBAN, oFiles[0].IBAN);
            // Request 2 is the third logged request: the token, then the payment, then this camt
            // list with Format=53.
            Assert.Contains("GET /api/v2.6/Camt?Format=53&IBAN=" + HouseIBAN + " Bearer T-1", oServer.asRequests[2]);

            // A wrong password: no token, the server's message in the errors, later calls refused.
            oClientInfo.oErrors.bClear();
            // With 'falsch' the token call gets 401; the server's ErrorMessage is added to the
            // errors, and a later call returns null with status 401.
            var oWrong = new KonfipayWebService(oClientInfo, "K-1", "user@example.org", "falsch");
            oWrong.GetToken(ref lStatus);
            Assert.Equal(401, lStatus);
            Assert.Contains("Login failed", oClientInfo.oErrors.sErrText());
            Assert.Null(oWrong.GetCamtFiles(ref lStatus, oParams));
            Assert.Equal(401, lStatus);
        }
        // The URL preference is removed after the listener is stopped, so later tests do not reach
        // the closed port.
        mSetPreference(oClientInfo, "BaseKonfipay_URL", null);
    }

    [Fact]
    public void PayPalReaderGetsATokenAndReadsAllPages()
    {
        var oClientInfo = goSession();
        // The fake PayPal server issues PP-1 only for Basic credentials of 'id:secret' together
        // with the body grant_type=client_credentials. Every page answers total_pages 2 with one
        // transaction named after the page number.
        using (var oServer = new Listener((oRequest, sBody) =>
        {
            if (oRequest.Url.AbsolutePath == "/v1/oauth2/token")
                return oRequest.Headers["Authorization"] == "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes("id:secret")) && sBody == "grant_type=client_credentials"
                    ? Tuple.Create(200, "{\"token_type\":\"Bearer\",\"access_token\":\"PP-1\"}") : Tuple.Create(401, "{\"message\":\"bad client\"}");
            if (oRequest.Headers["Authorization"] != "Bearer PP-1")
                return Tuple.Create(401, "{\"message\":\"no token\"}");
            string sPage = oRequest.QueryString["page"];
            return Tuple.Create(200, "{\"total_pages\":2,\"transaction_details\":[{\"transaction_info\":{\"transaction_id\":\"TX" + sPage +
                "\",\"transaction_amount\":{\"currency_code\":\"EUR\",\"value\":\"12.50\"}},\"payer_info\":{\"email_address\":\"k" + sPage + "@example.org\"}}]}");
        }))
        {
            mSetPreference(oClientInfo, "BasePayPal_URL", oServer.sBase);
            // The constructor already fetches the token; with the secret 'wrong' the 401 answer
            // makes it throw WebException.
            var oService = new PayPalService(oClientInfo, "id", "secret", false);
            var oParams = new DynamicObject();
            oParams.set_Prop("Startdate", new DateTime(2026, 3, 1));
            oParams.set_Prop("Enddate", new DateTime(2026, 3, 31));
            List<TransactionInfo> oList = oService.GetAllTransactions(oParams);
            Assert.Equal(2, oList.Count);
            Assert.Equal("TX1", oList[0].sTransactionId);
            Assert.Equal("k2@example.org", oList[1].sPayerEmailAddress);
            Assert.Equal(12.50m, oList[1].cAmount);
            // The logged requests are the token, page 1 and page 2; the third of these asks for
            // page 2 with a page size of 25.
            Assert.Contains("page_size=25&page=2", oServer.asRequests[2]);

            Assert.Throws<WebException>(() => new PayPalService(oClientInfo, "id", "wrong", false));
        }
        mSetPreference(oClientInfo, "BasePayPal_URL", null);
    }
}
