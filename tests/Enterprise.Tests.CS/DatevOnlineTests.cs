/*
 * Tests DatevService against a local DatevOnlineServer whose base URL is written to the general
 * property DATEVOnline_URL. The first test covers the token exchange with a refused and an
 * accepted code, the client lookups, and two booking-data jobs that are each created, uploaded and
 * finalized, then checked on the server's Jobs. The service takes the division's Client,
 * ClientSecret, AdvisorNr and ClientNumber rows from tdTransferAccountingSettings, so each test
 * rewrites those rows and clears the DATEVOnline client values before building a service. The
 * second test runs first without settings and then with a client number the server does not hold.
 */
using static TestSession;
using System;
using System.Linq;
using System.Text;
using dorrador.BusinessTasks.Accounting.DatevOnline;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 106 DATEV online client: sign-in, client lookup and a booking-data transfer (dxso job) against
// the stand-in of the DATEV hosts (stubs/DatevOnline) that the general property DATEVOnline_URL names.
public class DatevOnlineTests
{
    [Fact]
    public void SignsInFindsTheClientAndUploadsABookingBatch()
    {
        var oClientInfo = goSession();
        string sDivision = oClientInfo.oClientProperties.lDivisionNr.ToString();
        // Clearing stored values such as a refresh token makes the service start unauthorized.
        // Emptying the technical log makes the counts at the end see only this run.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsClientValues WHERE ValueName LIKE 'DATEVOnline%'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdDATEVTechnicalLog");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting IN ('Client','ClientSecret','AdvisorNr','ClientNumber') AND DivisionNr=" + sDivision);
        // The secret is written through gsEncryptPwd. The advisor number and client number here
        // make up the client id checked below.
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTransferAccountingSettings (DivisionNr, Setting, SettingValue) VALUES (" + sDivision + ",'Client','app'),(" +
            sDivision + ",'ClientSecret','" + DatevService.gsEncryptPwd("secret") + "'),(" + sDivision + ",'AdvisorNr','455148'),(" + sDivision + ",'ClientNumber','1')");
        using (var oServer = new DatevOnlineServer.DatevOnlineServer())
        {
            // This is set before any request so every call reaches the local server. finally
            // clears it before the using block disposes the server.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", oServer.BaseUrl);
            try
            {
                var oService = new DatevService(oClientInfo);
                Assert.Equal("app", oService.ClientId);

                // A wrong code: no token, the server's description in the errors.
                Assert.False(oService.bGetToken("wrong", "verifier", "http://localhost"));
                Assert.Contains("The code or token is not valid.", oClientInfo.oErrors.sErrText());
                Assert.False(oService.bAuthorized());

                // A fresh verifier from MakeCodeVerifier goes with the accepted code. Success
                // stores the refresh token among the client values, which the next lines check.
                Assert.True(oService.bGetToken("code-1", DatevService.MakeCodeVerifier(), "http://localhost"));
                Assert.True(oService.bAuthorized());
                Assert.Equal("rt-1", ClientValues.gsGetClientValue(oClientInfo, "DATEVOnline_refresh_token"));

                Client oClient = oService.GetClientData();
                // The id joins the advisor number and client number with a hyphen, so 455148 and 1
                // give 455148-1.
                Assert.Equal("455148-1", oClient.Id);
                // The list asked for by both numbers holds that client alone.
                Assert.Equal("455148-2", Assert.Single(oService.GetClients(455148, 2)).Id);

                // CreateJobId takes the client, the import type and a date. The server records the
                // type by its name and the date's year and month as the accounting month, as oJob
                // shows below.
                string sJobId = oService.CreateJobId(oClient.Id, wfImportType.accountsPayableLedgerImport, new DateTime(2026, 3, 15));
                byte[] abXml = Encoding.UTF8.GetBytes("<archive><content><document guid=\"1\"/></content></archive>");
                Assert.True(oService.bDataTransfer(oClient.Id, sJobId, new FileParameter(abXml, "document.xml", "application/xml")));
                Assert.True(oService.bFinalizeDataTransfer(oClient.Id, sJobId));
                // Upload, finalize and status run in this order on one job id, and status 1 is
                // what the finalized job reports here.
                Assert.Equal(1, oService.lGetDataTransferStatus(oClient.Id, sJobId));

                var oJob = oServer.Jobs[sJobId];
                Assert.Equal("accountsPayableLedgerImport", oJob.ImportType);
                Assert.Equal("2026-03", oJob.AccountingMonth);
                Assert.Equal("<archive><content><document guid=\"1\"/></content></archive>", oJob.Files["document.xml"]);
                // A second posting batch of the month to the same client.
                string sJobId2 = oService.CreateJobId(oClient.Id, wfImportType.accountsReceivableLedgerImport, new DateTime(2026, 3, 20));
                Assert.True(oService.bDataTransfer(oClient.Id, sJobId2, new FileParameter(abXml, "document.xml", "application/xml")));
                Assert.True(oService.bFinalizeDataTransfer(oClient.Id, sJobId2));
                // Only finalized jobs of client 455148-1 count, so the first job and this one make
                // two.
                Assert.Equal(2, oServer.Jobs.Values.Count(j => j.ClientId == "455148-1" && j.Ready));
                // Requests and answers are logged, tokens not.
                Assert.True(DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdDATEVTechnicalLog", "Message LIKE '%dxso-jobs%'", 0) > 0);
                // COUNT(*) with default 0 counts log rows. The job path must appear in some row
                // and the refresh token's value in none.
                Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdDATEVTechnicalLog", "Message LIKE '%rt-1%'", 0));
            }
            finally
            {
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", "");
            }
        }
    }

    // Without the division's client and secret the app's credentials are the project's resources,
    // which are empty: the server refuses the token. A client number the server does not hold is
    // found by no lookup, and a batch for a client it does not hold is refused.
    [Fact]
    public void WithoutSettingsNoTokenAndAnUnknownClientIsRefused()
    {
        var oClientInfo = goSession();
        string sDivision = oClientInfo.oClientProperties.lDivisionNr.ToString();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsClientValues WHERE ValueName LIKE 'DATEVOnline%'");
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting IN ('Client','ClientSecret','AdvisorNr','ClientNumber') AND DivisionNr=" + sDivision);
        using (var oServer = new DatevOnlineServer.DatevOnlineServer())
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", oServer.BaseUrl);
            try
            {
                var oService = new DatevService(oClientInfo);
                Assert.Equal("", oService.ClientId);
                Assert.False(oService.bGetToken("code-1", DatevService.MakeCodeVerifier(), "http://localhost"));

                // Client number 9 is unknown to the server, so the token still succeeds but
                // lookups and job creation for 455148-9 fail.
                DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdTransferAccountingSettings (DivisionNr, Setting, SettingValue) VALUES (" + sDivision + ",'Client','app'),(" +
                    sDivision + ",'ClientSecret','" + DatevService.gsEncryptPwd("secret") + "'),(" + sDivision + ",'AdvisorNr','455148'),(" + sDivision + ",'ClientNumber','9')");
                // A new instance is built so the just-inserted settings take effect, since the
                // first one reported an empty ClientId.
                oService = new DatevService(oClientInfo);
                Assert.True(oService.bGetToken("code-1", DatevService.MakeCodeVerifier(), "http://localhost"));
                Assert.Null(oService.GetClientData());
                // CreateJobId returns null instead of an id and leaves the server's message in
                // oErrors. Nothing reaches the server's Jobs.
                Assert.Null(oService.CreateJobId("455148-9", wfImportType.accountsPayableLedgerImport, new DateTime(2026, 3, 15)));
                Assert.Contains("Client not found.", oClientInfo.oErrors.sErrText());
                Assert.Empty(oServer.Jobs);
            }
            finally
            {
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "DATEVOnline_URL", "");
                // This test also removes its settings and client values afterwards, including any
                // refresh token the accepted code stored.
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting IN ('Client','ClientSecret','AdvisorNr','ClientNumber') AND DivisionNr=" + sDivision);
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tsClientValues WHERE ValueName LIKE 'DATEVOnline%'");
            }
        }
    }
}
