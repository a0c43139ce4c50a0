/*
 * Tests an IMAP folder sync against a one-connection responder running on a pool thread of this
 * process. Because ImapTools.gbStartSyncFolderMails returns before the mails are stored, the tests
 * poll the database for the fetched mail and for the lock flag. Other tests check the error rows
 * of the settings check and import CSV files as products through a saved template. This class has
 * its own goSession and ClientID instead of the ones from TestSession.
 */
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Email;
using Xunit;

// 110 IMAP provider: a folder of type mfIMAP is synced through the framework's call
// (ImapTools.gbStartSyncFolderMails names the provider by tsMailFolderTypes) against a small IMAP
// responder on 127.0.0.1 that holds one message in INBOX; the folder-settings check's error path.
public class ConnectorsImportTests
{
    /// <summary>
    /// The client ID whose session every test in this class loads.
    /// </summary>
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";

    /// <summary>
    /// Before loading the client's session, its tsClients row is given LastAccess = GETDATE()
    /// through a parameter, and the connection is disposed at the end of the using block.
    /// </summary>
    static ClientInfo goSession()
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = ClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        return ClientLogin.goGetClientInfo(ClientID, "");
    }

    /// <summary>
    /// Lines end in CRLF as IMAP and mail headers require. Since the text is ASCII, its character
    /// count equals its byte count, which the {n} literal in the FETCH answer relies on. The sync
    /// test waits for the subject "Order 4711".
    /// </summary>
    const string Message = "From: shop@example.org\r\nTo: adm@example.org\r\nSubject: Order 4711\r\nMessage-ID: <imap4711@example.org>\r\n" +
        "Date: Mon, 14 Dec 2026 10:00:00 +0000\r\nContent-Type: text/plain\r\n\r\nThanks for your order.\r\n";

    // One IMAP session: LOGIN, LIST, SELECT INBOX (one message, UID 7), UID SEARCH, UID FETCH, LOGOUT.
    static void mServeImap(TcpListener oListener)
    {
        // Exactly one connection is accepted and served until LOGOUT or until the client closes
        // the stream, when ReadLine returns null. The 10 s ReceiveTimeout makes a stalled read
        // throw instead of hanging, which bounds the task the test waits on.
        using (TcpClient oClient = oListener.AcceptTcpClient())
        {
            oClient.ReceiveTimeout = 10000;
            var oIn = new StreamReader(oClient.GetStream(), Encoding.ASCII);
            // AutoFlush sends each reply at once so the client is never left waiting on buffered
            // output, and NewLine is CRLF because IMAP lines end that way.
            var oOut = new StreamWriter(oClient.GetStream(), Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            oOut.WriteLine("* OK [CAPABILITY IMAP4rev1] ready");
            for (string sLine; (sLine = oIn.ReadLine()) != null;)
            {
                // Each line is split into at most three parts: tag, command and rest. For example
                // "a5 UID FETCH 7 (BODY[])" gives tag a5, command UID and rest "FETCH 7 (BODY[])".
                // The next line then turns this into the command "UID FETCH" with the rest "7
                // (BODY[])".
                string[] a = sLine.Split(new[] { ' ' }, 3);
                string sTag = a[0], sCmd = (a.Length > 1 ? a[1] : "").ToUpperInvariant(), sArgs = a.Length > 2 ? a[2] : "";
                if (sCmd == "UID") { string[] b = sArgs.Split(new[] { ' ' }, 2); sCmd = "UID " + b[0].ToUpperInvariant(); sArgs = b.Length > 1 ? b[1] : ""; }
                if (sCmd == "CAPABILITY") oOut.WriteLine("* CAPABILITY IMAP4rev1");
                else if (sCmd == "LIST") oOut.WriteLine(sArgs.EndsWith("\"\"") ? "* LIST (\\Noselect) \"/\" \"\"" : "* LIST () \"/\" INBOX");
                else if (sCmd == "SELECT" || sCmd == "EXAMINE" || sCmd == "STATUS")
                {
                    // These commands report one message with UIDVALIDITY 1 and UIDNEXT 8, so the
                    // single message's UID 7 lies below the next UID. The branch writes its own
                    // tagged OK and uses continue to skip the generic one.
                    oOut.WriteLine("* 1 EXISTS");
                    oOut.WriteLine("* OK [UIDVALIDITY 1] ok");
                    oOut.WriteLine("* OK [UIDNEXT 8] ok");
                    if (sCmd == "STATUS") oOut.WriteLine("* STATUS INBOX (MESSAGES 1)");
                    oOut.WriteLine(sTag + " OK [READ-WRITE] done");
                    continue;
                }
                else if (sCmd == "UID SEARCH") oOut.WriteLine("* SEARCH 7");
                else if (sCmd == "UID FETCH")
                {
                    // The literal count is the message length, followed by the message text and
                    // the closing parenthesis of the FETCH item.
                    oOut.Write("* 1 FETCH (UID 7 BODY[] {" + Message.Length + "}\r\n" + Message + ")\r\n");
                }
                else if (sCmd == "LOGOUT") { oOut.WriteLine("* BYE"); oOut.WriteLine(sTag + " OK done"); break; }
                // Every other command, known or not, ends with a tagged OK, so the client always
                // gets a completion. LOGOUT breaks out before this line, so its OK is not sent
                // twice.
                oOut.WriteLine(sTag + " OK done");
            }
        }
    }

    [Fact]
    public void ImapFolderSyncFetchesTheServersMailIntoTheFolder()
    {
        var oClientInfo = goSession();
        // Port 0 lets the system choose a free port. The chosen port is read from LocalEndpoint
        // and stored as the folder's Port property.
        var oListener = new TcpListener(IPAddress.Loopback, 0);
        oListener.Start();
        try
        {
            // AcceptTcpClient blocks, so the responder runs on a pool thread while the test goes
            // on to set up the folder and start the sync.
            Task oServer = Task.Run(() => mServeImap(oListener));
            int lFolderID = 97110;
            // Mails, properties and the folder are removed in that order before the folder is
            // inserted again with type mfIMAP.
            DataMethods2.glDBDelete(oClientInfo, "tdMailInfos", "FolderID=" + lFolderID);
            DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=" + lFolderID);
            DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=" + lFolderID);
            DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders (MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (" + lFolderID + ",'IMAP','mfIMAP','ADM')");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "Server", "127.0.0.1");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "Port", ((IPEndPoint)oListener.LocalEndpoint).Port.ToString());
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "User", "adm");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "Password", "secret");
            FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "ImapFolderName", "INBOX");

            Assert.True(ImapTools.gbStartSyncFolderMails(oClientInfo, lFolderID, false, false, false));
            // The responder task must finish within 15 s, which happens on LOGOUT or when the
            // connection ends.
            Assert.True(oServer.Wait(15000));
            string sSubject = "";
            // The check polls up to 50 × 200 ms = 10 s for a mail row whose MessageProviderID is
            // '7', the UID the responder serves.
            for (int i = 0; i < 50 && sSubject == ""; i++)
            {
                Thread.Sleep(200);
                sSubject = DataMethods.gsGetDBValue(oClientInfo, "Subject", "tdMailInfos", "FolderID=" + lFolderID + " AND MessageProviderID='7'");
            }
            Assert.Equal("Order 4711", sSubject);
            // the worker released the account's lock when it was done
            for (int i = 0; i < 50 && FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "SyncFolderInProgress"); i++) Thread.Sleep(100);
            Assert.False(FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "SyncFolderInProgress"));
        }
        finally
        {
            // Stopping the listener in finally frees the port even when an assertion fails, and
            // makes a still blocked AcceptTcpClient throw so the server task ends.
            oListener.Stop();
        }
    }

    [Fact]
    public void ImapSyncOfALockedAccountStartsNothing()
    {
        var oClientInfo = goSession();
        int lFolderID = 97111;
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "MailFolderID=" + lFolderID);
        DataMethods2.glDBDelete(oClientInfo, "tdMailFolders", "MailFolderID=" + lFolderID);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdMailFolders (MailFolderID,MailFolderName,MailFolderType,Owner) VALUES (" + lFolderID + ",'IMAP','mfIMAP','ADM')");
        // The flag -1 and a start time of now mark the account as already syncing. No responder is
        // started in this test.
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "-1");
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderStartTime", DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());

        // The start still returns true, and after 500 ms the flag is expected to be unchanged.
        Assert.True(ImapTools.gbStartSyncFolderMails(oClientInfo, lFolderID, false, false, false));
        Thread.Sleep(500);
        // still locked by the running sync: no worker took the account and released it
        Assert.True(FolderFunctions.gbGetMailFolderProperty(oClientInfo, lFolderID, "SyncFolderInProgress"));
    }

    [Fact]
    public void ImapSettingsCheckWithoutAFolderStoresAnError()
    {
        var oClientInfo = goSession();
        // The check runs for folder 0. It is expected to return true and to leave two check rows
        // for ADM, with step 2 holding the errorCriteria result.
        Assert.True(dorrador.BusinessTasks.Base.MailProvider.Imap.ImapTestProperties.gbCheckFolderProperties(oClientInfo, 0));
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tsTempMailCheckFolder", "FolderID=0 AND UserInitials='ADM'"));
        Assert.Equal((int)dorrador.BusinessTasks.Base.MailProvider.Imap.WfMailTestPropertiesResult.errorCriteria,
            DataMethods.glGetDBValue(oClientInfo, "CheckResultType", "tsTempMailCheckFolder", "FolderID=0 AND UserInitials='ADM' AND CheckStep=2"));
    }

    // 063: a CSV file is imported as products through a saved template (data source: file, ";"
    // separated; columns 0 and 1 to ProductNumber and Name1; existing products found by number), as
    // the import dialogs run it.
    static dorrador.FrontendApp.ASPImport.ProductImport moImportCsv(ClientInfo oClientInfo, string sCsv)
    {
        // The CSV is written into a fixed temp folder, and ImportFilePath points there, because
        // the template names the source only as products.csv.
        string sDir = Path.Combine(Path.GetTempPath(), "import063");
        Directory.CreateDirectory(sDir);
        File.WriteAllText(Path.Combine(sDir, "products.csv"), sCsv);
        ClientValues.gbSetClientValue(oClientInfo, "ImportFilePath", sDir);
        // The template row is deleted by name and inserted again under the fixed ID 97063, so
        // every call loads the same definition.
        DataMethods2.glDBDelete(oClientInfo, "tdBaseImportTemplates", "TemplateName='CSV063'");
        string sTemplate = "<Products>" +
            "<Start><Call><Params><DlgParams><chkConverID>0</chkConverID><cboProductType>1</cboProductType><cboUpdateProducts>0</cboUpdateProducts><chkUpdateManufacturerNumber>0</chkUpdateManufacturerNumber>" +
            "<chkUseEANNumber>0</chkUseEANNumber><chkUseProductNumber>-1</chkUseProductNumber></DlgParams></Params></Call></Start>" +
            "<GetDataSource><Call><Params><DlgParams><txtSource>products.csv</txtSource><cboSeperator>59</cboSeperator><cboSeperatorField></cboSeperatorField>" +
            "<cboEncoding>UTF-8</cboEncoding><chkFirstLine>0</chkFirstLine></DlgParams></Params></Call></GetDataSource>" +
            "<BaseProduct><Call><Params><DlgParams><cbo_tdProducts.ProductNumber>0</cbo_tdProducts.ProductNumber><cbo_tdProducts.Name1>1</cbo_tdProducts.Name1>" +
            "</DlgParams></Params></Call></BaseProduct><BaseAttributes><Call><Params><DlgParams/></Params></Call></BaseAttributes>" +
            "<ProductStockInfo><Call><Params><DlgParams/></Params></Call></ProductStockInfo></Products>";
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBaseImportTemplates (TemplateID,ImportType,TemplateName,TemplateData) VALUES (97063,'Products','CSV063'," + DataTools.gsStr2Sql(sTemplate) + ")");

        var oImport = new dorrador.FrontendApp.ASPImport.ProductImport();
        // The template is loaded and imported, and then no error line may exist under the new
        // import's ID. The import object is returned so that callers can read mlImportID.
        Assert.True(oImport.gbLoadTemplate(oClientInfo, "CSV063", null));
        Assert.True(oImport.gbImport(oClientInfo));
        Assert.False(DataMethods.gbDBExists(oClientInfo, "1", "tdBaseImportErrorLines", "ImportID=" + oImport.mlImportID));
        return oImport;
    }

    [Fact]
    public void ProductCsvIsImportedThroughATemplate()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-063-%'");
        // Both lines are expected to become products, and FromImport of a new product is expected
        // to hold the import's ID.
        var oImport = moImportCsv(oClientInfo, "IMP-063-1;Imported one\r\nIMP-063-2;Imported two\r\n");
        Assert.Equal("Imported two", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductNumber='IMP-063-2'"));
        Assert.Equal(oImport.mlImportID, DataMethods.glGetDBValue(oClientInfo, "FromImport", "tdProducts", "ProductNumber='IMP-063-1'"));
    }

    [Fact]
    public void ProductImportUpdatesTheProductWithTheSameNumber()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdProducts", "ProductNumber LIKE 'IMP-063-%'");
        // The second import finds IMP-063-3 by its product number. So one row remains, holding the
        // second name, and FromImportUpdated holds the second import's ID.
        moImportCsv(oClientInfo, "IMP-063-3;First name\r\n");
        var oImport = moImportCsv(oClientInfo, "IMP-063-3;Second name\r\n");
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdProducts", "ProductNumber='IMP-063-3'"));
        Assert.Equal("Second name", DataMethods.gsGetDBValue(oClientInfo, "Name1", "tdProducts", "ProductNumber='IMP-063-3'"));
        Assert.Equal(oImport.mlImportID, DataMethods.glGetDBValue(oClientInfo, "FromImportUpdated", "tdProducts", "ProductNumber='IMP-063-3'"));
    }

    // The product dialogs' type "Product" is stored as "Products": its templates are listed and
    // loaded under that type, the dialog settings into the "Products..." client values.
    [Fact]
    public void ProductTemplateIsListedAndLoadedUnderTheTypeProduct()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBDelete(oClientInfo, "tdBaseImportTemplates", "TemplateName='TPL063P'");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdBaseImportTemplates (TemplateID,ImportType,TemplateName,TemplateData) VALUES (97064,'Products','TPL063P'," +
            DataTools.gsStr2Sql("<Products><ProductCatalog><Call><Params><DlgParams><cboCatalog>63</cboCatalog></DlgParams></Params></Call></ProductCatalog></Products>") + ")");
        try
        {
            // The list is searched for ";TPL063P;" with a ";" appended, so the name also matches
            // at the end of the list, and a longer name that contains TPL063P does not count.
            Assert.Contains(";TPL063P;", dorrador.FrontendApp.ASPImport.ImportTemplate.gsGetTemplateList(oClientInfo, "Product") + ";");
            Assert.True(dorrador.FrontendApp.ASPImport.ImportTemplate.gbLoadTemplate(oClientInfo, "Product", "TPL063P"));
            Assert.Contains("<cboCatalog>63</cboCatalog>", ClientValues.gsGetClientValue(oClientInfo, "ProductsProductCatalog", ""));
        }
        finally
        {
            // The template and the client value are removed even when an assertion fails, so later
            // runs start without them.
            DataMethods2.glDBDelete(oClientInfo, "tdBaseImportTemplates", "TemplateName='TPL063P'");
            ClientValues.gbClearClientValue(oClientInfo, "ProductsProductCatalog");
        }
    }
}
