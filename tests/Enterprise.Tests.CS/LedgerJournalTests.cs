/*
 * Exercises the ledger booking engine against a live database. Each test first calls goSession,
 * which touches the client's access time, logs in, clears journal rows for the two test accounts
 * and recreates a locked period. It then builds sessions and positions through goPosition. The
 * first test shows a default session journals only when fixed and that balances read those rows.
 * The second shows an immediate session journals on save, refuses deletion until processing is
 * undone, and that cancelling posts the reverse. The third shows a locked period refuses a
 * session.
 */
using System;
using System.Data;
using dorrador.BusinessTasks.Accounting.Main;
using dorrador.Sys.Data;
using dorrador.Sys.DataConnection;
using dorrador.Sys.Main;
using Xunit;

// The ledger booking engine (dorrador.BusinessTasks.Accounting.Main, built in 058's project) on the
// database that db/setup.sh prepares: a session's position journalled when the session is fixed,
// the balance read from the journal, and the rules on locked periods and journalled positions.
[Collection("OpenItems")]
public class LedgerJournalTests
{
    const string ClientID = "wf00000000-0000-0000-0000-000000000001";
    /// <summary>
    /// goSession inserts LockedPeriod as locked, spanning December 1999, so the third test can date
    /// a session inside it.
    /// </summary>
    const int BankAccount = 5801, RevenueAccount = 5802, LockedPeriod = 1999012;

    static ClientInfo goSession()
    {
        using (var cnn = DBConnection.GetConnection("Data Source=pgsql:127.0.0.1;Initial Catalog=enterprise;User ID=enterprise;Password=enterprise"))
        {
            cnn.Open();
            // This runs on a raw connection because no ClientInfo exists until the login below.
            var cmd = DBConnection.GetCommand("UPDATE tsClients SET LastAccess=GETDATE() WHERE ClientID=@ClientID", cnn);
            var oParam = DBConnection.GetParameter("@ClientID", SqlDbType.NVarChar, 40);
            oParam.Value = ClientID;
            cmd.Parameters.Add(oParam);
            cmd.ExecuteNonQuery();
        }
        ClientInfo oClientInfo = ClientLogin.goGetClientInfo(ClientID, "");
        // Earlier runs leave journal rows on these accounts, so they are removed to let each
        // balance assertion start from zero.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdBookingJournalPos WHERE AccountType=1 AND AccountID IN (" + BankAccount + "," + RevenueAccount + ")");
        // Deleting before inserting keeps the period row single however many times setup runs.
        DataMethods2.glDBExecute(oClientInfo, "DELETE FROM tdPeriods WHERE Period=" + LockedPeriod);
        DataMethods2.glDBExecute(oClientInfo, "INSERT INTO tdPeriods(Period,StartDate,EndDate,PeriodLocked) VALUES (" + LockedPeriod + ",'1999-12-01','1999-12-31',1)");
        return oClientInfo;
    }

    static SessionPos goPosition(ClientInfo oClientInfo, int lSessionID, decimal cAmount)
    {
        SessionPos oPos = new SessionPos();
        oPos.bInit();
        // Session values must load before any property is set, so a failure stops the test here.
        Assert.True(oPos.bInitSessionValues(oClientInfo, lSessionID));
        oPos.oMember.set_Prop("DocumentNumber", SessionMethods.gsGetNextDocumentNumber(oClientInfo, lSessionID));
        // Debiting the bank account and crediting the revenue account means an amount of 250 later
        // reads as +250 on the bank account and -250 on the revenue account.
        oPos.oMember.set_Prop("DebitAccountType", (int)wfEnumAccountTypes.wfAccountTypeImpersonal);
        oPos.oMember.set_Prop("DebitAccount", BankAccount);
        oPos.oMember.set_Prop("CreditAccountType", (int)wfEnumAccountTypes.wfAccountTypeImpersonal);
        oPos.oMember.set_Prop("CreditAccount", RevenueAccount);
        oPos.oMember.set_Prop("BookingAmount", cAmount);
        return oPos;
    }

    [Fact]
    public void FixedSessionJournalsItsPositionsAndTheBalanceReadsThem()
    {
        ClientInfo oClientInfo = goSession();
        bool bLocked = false;
        // No process type is passed, and the count check below shows that saving in such a session
        // writes no journal rows yet.
        int lSessionID = SessionMethods.glCreateNewSession(oClientInfo, "Test 058", 1, 1, 0, new DateTime(2026, 3, 2), 2026003, "", ref bLocked);
        Assert.True(lSessionID != 0, oClientInfo.oErrors.sErrText());
        SessionPos oPos = goPosition(oClientInfo, lSessionID, 250m);
        Assert.True(oPos.bSave(oClientInfo, false, true), oClientInfo.oErrors.sErrText());
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdBookingJournalPos", "SessionPosID=" + oPos.oMember.get_lProp("PosID", 0)));

        Assert.True(SessionMethods.gbFixSession(oClientInfo, lSessionID), oClientInfo.oErrors.sErrText());
        // Ordering by AccountID puts the bank row (5801) first and the revenue row (5802) second,
        // which the MoveNext sequence relies on.
        Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "AccountID,ContraAccountID,DebitAmountInternal,CreditAmountInternal", "tdBookingJournalPos",
            "SessionPosID=" + oPos.oMember.get_lProp("PosID", 0), "", "AccountID");
        Assert.Equal(BankAccount, rs["AccountID"].lValue);
        Assert.Equal(RevenueAccount, rs["ContraAccountID"].lValue);
        Assert.Equal(250m, rs["DebitAmountInternal"].cValue);
        rs.MoveNext();
        Assert.Equal(RevenueAccount, rs["AccountID"].lValue);
        Assert.Equal(250m, rs["CreditAmountInternal"].cValue);
        Assert.Equal(1, DataMethods.glGetDBValue(oClientInfo, "IsFixed", "tdBookingSessions", "SessionID=" + lSessionID));

        string sCurrUnit = "";
        Assert.Equal(250m, Balance.gcGetAccountBalance(oClientInfo, BankAccount, wfEnumAccountTypes.wfAccountTypeImpersonal, 1, new DateTime(2026, 12, 31), ref sCurrUnit));
        Assert.Equal(-250m, Balance.gcGetAccountBalanceInternal(oClientInfo, RevenueAccount, wfEnumAccountTypes.wfAccountTypeImpersonal, 1, new DateTime(2026, 12, 31)));
        // A cut-off of 1 March falls before the 2 March posting date, so the bank balance there is
        // 0.
        Assert.Equal(0m, Balance.gcGetAccountBalanceInternal(oClientInfo, BankAccount, wfEnumAccountTypes.wfAccountTypeImpersonal, 1, new DateTime(2026, 3, 1)));
    }

    [Fact]
    public void JournalledPositionIsNotDeletedUntilUndoneAndCancelSwapsTheSides()
    {
        ClientInfo oClientInfo = goSession();
        bool bLocked = false;
        // With the immediate process type, saving journals at once: one row per side, hence the
        // count of 2.
        int lSessionID = SessionMethods.glCreateNewSession(oClientInfo, "Test 058", 1, 1, 0, new DateTime(2026, 3, 2), 2026003, "", ref bLocked, wfEnumProcessTypes.wfProcessTypeImmediate);
        SessionPos oPos = goPosition(oClientInfo, lSessionID, 40m);
        Assert.True(oPos.bSave(oClientInfo, false, true), oClientInfo.oErrors.sErrText());
        int lPosID = oPos.oMember.get_lProp("PosID", 0);
        Assert.Equal(2, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdBookingJournalPos", "SessionPosID=" + lPosID));
        // Deletion is refused while the position still has journal rows.
        Assert.False(SessionPos.bDelete(oClientInfo, lPosID));

        SessionPos oNewPos = null;
        // The cancel is dated 3 March and swaps the sides, so the revenue account is debited. The
        // bank balance nets +40 − 40 = 0.
        int lCancelID = SessionPos.lCancel(oClientInfo, lPosID, ref oNewPos, lSessionID, new DateTime(2026, 3, 3), 2026003);
        Assert.True(lCancelID != 0, oClientInfo.oErrors.sErrText());
        Assert.Equal(RevenueAccount, oNewPos.oMember.get_lProp("DebitAccount", 0));
        Assert.Equal(0m, Balance.gcGetAccountBalanceInternal(oClientInfo, BankAccount, wfEnumAccountTypes.wfAccountTypeImpersonal, 1, new DateTime(2026, 12, 31)));

        SessionPos oLoaded = new SessionPos();
        // Undoing the processing removes the original position's journal rows, and only then does
        // bDelete succeed.
        Assert.True(oLoaded.bLoad(oClientInfo, lPosID, true) && oLoaded.bUndoProcess(oClientInfo));
        Assert.Equal(0, DataMethods.glGetDBValue(oClientInfo, "COUNT(*)", "tdBookingJournalPos", "SessionPosID=" + lPosID));
        Assert.True(SessionPos.bDelete(oClientInfo, lPosID));
    }

    [Fact]
    public void LockedPeriodTakesNoSession()
    {
        ClientInfo oClientInfo = goSession();
        bool bLocked = false;
        // A date inside the locked period yields session ID 0 and sets bLocked through the ref
        // argument.
        Assert.Equal(0, SessionMethods.glCreateNewSession(oClientInfo, "Test 058", 1, 1, 0, new DateTime(1999, 12, 15), LockedPeriod, "", ref bLocked));
        Assert.True(bLocked);
    }
}
