using static TestSession;
using System;
using dorrador.BusinessTasks.Accounting.Tools;
using dorrador.Sys.Data;
using Xunit;

// Issue 29: 058's periodic bookings: a monthly template is booked into a new session of the
// period once (its journal row keeps a second run from booking it again), a quarterly one only in
// its months, and a booking date outside the period is refused.
[Collection("Accounting")]
public class PeriodicBookingTests
{
    [Fact]
    public void MonthlyTemplateIsBookedOncePerPeriod()
    {
        ClientInfo oClientInfo = goSession();
        int lDivision = oClientInfo.oClientProperties.lDivisionNr;
        foreach (string sSql in new[] {
            "DELETE FROM tdBookingSessionPos WHERE PosID IN (SELECT SessionPosID FROM tdPeriodicBookingJournal WHERE PosID IN (2900101,2900102))",
            "DELETE FROM tdPeriodicBookingJournal WHERE PosID IN (2900101,2900102)", "DELETE FROM tdPeriodicBookingPos WHERE PosID IN (2900101,2900102)",
            "UPDATE tdPeriodicBookingPos SET InActive=-1",
            "DELETE FROM tdPeriods WHERE Period=2029004", "INSERT INTO tdPeriods (Period, StartDate, EndDate) VALUES (2029004, '2029-04-01', '2029-04-30')",
            "DELETE FROM tdTransferAccountingSettings WHERE Setting='BookingJournalIDPeriodicBooking' AND DivisionNr=" + lDivision,
            "INSERT INTO tdTransferAccountingSettings (DivisionNr, Setting, SettingValue) VALUES (" + lDivision + ", 'BookingJournalIDPeriodicBooking', '2900101')",
            "INSERT INTO tdPeriodicBookingPos (PosID, DivisionNr, StartPeriod, IntervalType, DocumentNumber, DebitAccountType, DebitAccount, CreditAccountType, CreditAccount, BookingAmount, BookingText, CurrUnit) VALUES " +
            "(2900101, " + lDivision + ", 2029001, 0, 'MIETE29', 1, 4210, 1, 1200, 1500, 'Miete', 'EUR'), (2900102, " + lDivision + ", 2029002, 2, 'VERS29', 1, 4360, 1, 1200, 300, 'Versicherung', 'EUR')" })
            DataMethods2.glDBExecute(oClientInfo, sSql);

        var oParams = new PeriodicBookingParams { lBookingPeriod = 2029004, dtBookingDate = new DateTime(2029, 4, 1), sBookingGroup = "" };
        Assert.True(PeriodicBooking.bProcess(oClientInfo, oParams), oClientInfo.oErrors.sErrText());
        int lSessionPosID = DataMethods.glGetDBValue(oClientInfo, "SessionPosID", "tdPeriodicBookingJournal", "PosID=2900101 AND Period=2029004");
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "SessionID,BookingAmount,DebitAccount,DocumentNumber", "tdBookingSessionPos", "PosID=" + lSessionPosID);
        Assert.Equal(1500m, rs["BookingAmount"].cValue);
        Assert.Equal(4210, rs["DebitAccount"].lValue);
        Assert.Equal("MIETE29.1", rs["DocumentNumber"].sValue);
        Assert.Equal(oParams.lSessionID, rs["SessionID"].lValue);
        // Quarterly from February: due in May, not in April.
        Assert.False(DataMethods.gbDBExists(oClientInfo, "PosID", "tdPeriodicBookingJournal", "PosID=2900102"));

        Assert.True(PeriodicBooking.bProcess(oClientInfo, new PeriodicBookingParams { lBookingPeriod = 2029004, dtBookingDate = new DateTime(2029, 4, 2), sBookingGroup = "" }));
        Assert.Equal(1, DataMethods.glGetDBCount(oClientInfo, "tdPeriodicBookingJournal", "PosID=2900101"));

        Assert.False(PeriodicBooking.bProcess(oClientInfo, new PeriodicBookingParams { lBookingPeriod = 2029004, dtBookingDate = new DateTime(2029, 5, 2), sBookingGroup = "" }));
        Assert.Contains("außerhalb der angegebenen Periode", oClientInfo.oErrors.sErrText());
    }
}
