using static TestSession;
using System;
using dorrador.BusinessTasks.Accounting.Tools;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using Xunit;

// Issue 29: 058's periodic bookings, GDPdU export and Elster transfer on data of their own
// (records from 2900000 up, periods of 2029).
[Collection("Accounting")]
public class AccountingToolsJobsTests
{
    static void Exec(ClientInfo oClientInfo, string sSql)
    {
        DataMethods2.glDBExecute(oClientInfo, sSql);
    }

    // ---- periodic bookings ---------------------------------------------------------------------

    /// <summary>Group G29: rent monthly from 01/2029, insurance quarterly from 01/2029, a yearly fee from 02/2029.</summary>
    static void mSetPeriodicBookings(ClientInfo oClientInfo)
    {
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        Exec(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE SessionPosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003)");
        Exec(oClientInfo, "DELETE FROM tdBookingSessionPos WHERE PosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003)");
        Exec(oClientInfo, "DELETE FROM tdPeriodicBookingJournal WHERE PosID BETWEEN 2900001 AND 2900003");
        Exec(oClientInfo, "DELETE FROM tdPeriodicBookingPos WHERE PosID BETWEEN 2900001 AND 2900003");
        Exec(oClientInfo, "DELETE FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDPeriodicBooking' AND DivisionNr=" + lDivision);
        Exec(oClientInfo, "INSERT INTO tdTransferAccountingSettings(DivisionNr,Setting,SettingValue) VALUES (" + lDivision + ",'BookingJournalIDPeriodicBooking','29')");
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
        var oParams = new PeriodicBookingParams { lBookingPeriod = 2029004, sBookingGroup = "G29", dtBookingDate = new DateTime(2029, 4, 1) };
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams), oClientInfo.oErrors.sErrText());
        Assert.Equal("", oClientInfo.oErrors.sErrText());
        // April: the monthly and the quarterly template are due, the yearly one (February) is not.
        Assert.Equal("MI29.1;Miete 04 2029;800;1|VE29.1;Versicherung 04 2029;150;1", msPostings(oClientInfo));
        Assert.Equal(800m, DataMethods.gcGetDBValue(oClientInfo, "SUM(DebitAmountInternal)", "tdBookingJournalPos", "AccountID=4210 AND DocumentNumber='MI29.1'", 0m));
        // A second run of the same period posts nothing more; May takes the monthly one only.
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams));
        oParams = new PeriodicBookingParams { lBookingPeriod = 2029005, sBookingGroup = "G29", dtBookingDate = new DateTime(2029, 5, 2) };
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams), oClientInfo.oErrors.sErrText());
        Assert.Equal("MI29.1;Miete 04 2029;800;1|MI29.2;Miete 05 2029;800;1|VE29.1;Versicherung 04 2029;150;1", msPostings(oClientInfo));

        // A booking date outside the period is refused.
        oParams = new PeriodicBookingParams { lBookingPeriod = 2029006, sBookingGroup = "G29", dtBookingDate = new DateTime(2029, 7, 1) };
        Assert.False(PeriodicBooking.bProcess(oClientInfo, oParams));
        Assert.Contains("außerhalb der angegebenen Periode", oClientInfo.oErrors.sErrText());
        Assert.Equal(3, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdPeriodicBookingJournal", "PosID BETWEEN 2900001 AND 2900003"));
    }

    static string msPostings(ClientInfo oClientInfo)
    {
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "p.DocumentNumber,p.BookingText,p.BookingAmount,p.PosState",
            "tdBookingSessionPos p INNER JOIN tdPeriodicBookingJournal j ON j.SessionPosID=p.PosID", "j.PosID BETWEEN 2900001 AND 2900003", "", "p.DocumentNumber");
        var a = new System.Collections.Generic.List<string>();
        for (; !rs.EOF; rs.MoveNext())
            a.Add(rs["DocumentNumber"].sValue + ";" + rs["BookingText"].sValue + ";" + rs["BookingAmount"].sValue + ";" + rs["PosState"].sValue);
        return string.Join("|", a);
    }
}
