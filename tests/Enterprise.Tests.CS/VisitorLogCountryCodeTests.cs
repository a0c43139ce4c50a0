using static TestSession;
using dorrador.BusinessTasks.Reporting.WebPortal;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// 139's country codes of the visitor log (ToolFunctions.gbFillWPLogCountryCode, which the timer's
// TimerFillCountryCode calls with 30 rows and a pause of 4000 ms; here only the test's rows and a short
// pause): each IP is looked up at the IP-location service that the general property
// WebportalReportCountryCodeURL names (stubs/IpLocation), at most the given number of rows a run; an
// address the service places nowhere gets an empty code and is not asked again.
public class VisitorLogCountryCodeTests
{
    [Fact]
    public void VisitorLogRowsGetTheCountryOfTheirAddress()
    {
        var oClientInfo = goSession();
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPLog WHERE LogID BETWEEN 53001 AND 53009");
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdWPLog (LogID, FirstHit, RemoteIP) VALUES (53001, GETDATE(), '5.9.10.20'), " +
            "(53002, GETDATE(), '62.210.5.6'), (53003, GETDATE(), '10.0.0.7'), (53004, GETDATE(), '5.9.10.20')");
        using (var oService = new IpLocation.IpLocationServer())
        {
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "WebportalReportCountryCodeURL", oService.sURL);
            try
            {
                Assert.True(ToolFunctions.gbFillWPLogCountryCode(oClientInfo, "LogID BETWEEN 53001 AND 53009", 2, 10));
                Assert.Equal("DE", DataMethods.gsGetDBValue(oClientInfo, "CountryCode", "tdWPLog", "LogID=53001"));
                Assert.Equal("FR", DataMethods.gsGetDBValue(oClientInfo, "CountryCode", "tdWPLog", "LogID=53002"));
                Assert.Equal(2, DataMethods.glGetDBCount(oClientInfo, "tdWPLog", "LogID BETWEEN 53001 AND 53009 AND CountryCode IS NULL"));

                Assert.True(ToolFunctions.gbFillWPLogCountryCode(oClientInfo, "LogID BETWEEN 53001 AND 53009", 30, 10));
                Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdWPLog", "LogID=53003 AND CountryCode=''"));
                Assert.Equal("DE", DataMethods.gsGetDBValue(oClientInfo, "CountryCode", "tdWPLog", "LogID=53004"));
            }
            finally
            {
                GeneralProperties.gbClearGeneralProperty(oClientInfo, "WebportalReportCountryCodeURL");
                DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdWPLog WHERE LogID BETWEEN 53001 AND 53009");
            }
        }
    }
}
