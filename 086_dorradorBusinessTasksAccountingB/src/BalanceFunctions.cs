using System;
using System.Xml;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Accounting.Balance
{
  /// <summary>
  /// Balance definitions: a balance (tdBalances) with its positions (tdBalancePositions, a tree over
  /// PositionTree) and the ledger account number ranges of a position (tdBalancePosAccounts).
  /// </summary>
  public static class BalanceFunctions
  {
    /// <summary>
    /// Imports a definition of the form
    /// &lt;Balance BalanceDesc="" BalanceType=""&gt;&lt;Position PositionTree="" PosIndex="" PosDesc="" PosSign=""&gt;
    /// &lt;Accounts AccountFrom="" AccountTo=""/&gt;&lt;/Position&gt;&lt;/Balance&gt; and returns the new
    /// BalanceID, 0 when the text is no such definition.
    /// </summary>
    public static int mlImportBalance(ClientInfo oClientInfo, string sDefinition)
    {
      var oXml = new XmlDocument();
      try { oXml.LoadXml(sDefinition); }
      catch (XmlException) { return 0; }
      XmlElement oBalance = oXml.DocumentElement;
      if (oBalance.Name != "Balance") return 0;

      int lBalanceID = RecordID.glGetNextRecordID(oClientInfo, "tdBalances");
      var oParams = new QueryParams("BalanceID", lBalanceID);
      oParams.AddParam("BalanceDesc", oBalance.GetAttribute("BalanceDesc"));
      oParams.AddParam("BalanceType", DataTypeFunctions.glCInt(oBalance.GetAttribute("BalanceType")));
      DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBalances (BalanceID, BalanceDesc, BalanceType) VALUES (@BalanceID, @BalanceDesc, @BalanceType)", oParams);
      foreach (XmlElement oPos in oBalance.SelectNodes("Position"))
      {
        int lPosID = RecordID.glGetNextRecordID(oClientInfo, "tdBalancePositions");
        oParams = new QueryParams("BalancePosID", lPosID);
        oParams.AddParam("BalanceID", lBalanceID);
        oParams.AddParam("PositionTree", oPos.GetAttribute("PositionTree"));
        oParams.AddParam("PosIndex", DataTypeFunctions.glCInt(oPos.GetAttribute("PosIndex")));
        oParams.AddParam("PosDesc", oPos.GetAttribute("PosDesc"));
        oParams.AddParam("PosSign", oPos.GetAttribute("PosSign") == "-1" ? -1 : 1);
        DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBalancePositions (BalancePosID, BalanceID, PositionTree, PosIndex, PosDesc, PosSign)" +
                                   " VALUES (@BalancePosID, @BalanceID, @PositionTree, @PosIndex, @PosDesc, @PosSign)", oParams);
        foreach (XmlElement oAcc in oPos.SelectNodes("Accounts"))
        {
          oParams = new QueryParams("BalancePosID", lPosID);
          oParams.AddParam("AccountFrom", oAcc.GetAttribute("AccountFrom"));
          oParams.AddParam("AccountTo", oAcc.GetAttribute("AccountTo"));
          DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tdBalancePosAccounts (BalancePosID, AccountFrom, AccountTo) VALUES (@BalancePosID, @AccountFrom, @AccountTo)", oParams);
        }
      }
      return lBalanceID;
    }

    /// <summary>
    /// Calculates every position of the balance into tsTempBalanceResult under the current user:
    /// PosSign times the internal debit minus credit of the ledger accounts in the ranges of the
    /// position and of the positions below it, in the current division. oElement gives MainPeriodFrom,
    /// MainPeriodTo and BalanceValueType (turnover: the periods from-to; balance: up to MainPeriodTo;
    /// carry: before MainPeriodFrom).
    /// </summary>
    public static bool gbCalculationBalance(ClientInfo oClientInfo, int lBalanceID, DynamicObject oElement)
    {
      int lFrom = oElement.get_lProp("MainPeriodFrom", 0);
      int lTo = oElement.get_lProp("MainPeriodTo", 0);
      switch ((wfEnumBalanceValueType)oElement.get_lProp("BalanceValueType", 0))
      {
        case wfEnumBalanceValueType.wfEnumBalanceValueTypeBalance: lFrom = 0; break;
        case wfEnumBalanceValueType.wfEnumBalanceValueTypeCarry: lTo = lFrom - 1; lFrom = 0; break;
      }
      var oParams = new QueryParams("BalanceID", lBalanceID);
      oParams.AddParam("UserInitials", oClientInfo.oClientProperties.sCurrentUser);
      if (DataMethods.glGetDBCount(oClientInfo, "tdBalancePositions", "BalanceID=" + lBalanceID, "*", PublicEnums.wfEnumDataSources.wfDataSourceData) == 0) return false;
      DataMethods2.glDBExecutePQ(oClientInfo, "DELETE FROM tsTempBalanceResult WHERE BalanceID=@BalanceID AND UserInitials=@UserInitials", oParams);
      oParams.AddParam("PeriodFrom", lFrom);
      oParams.AddParam("PeriodTo", lTo);
      oParams.AddParam("DivisionNr", oClientInfo.oClientProperties.lDivisionNr);
      return DataMethods2.glDBExecutePQ(oClientInfo, "INSERT INTO tsTempBalanceResult (BalanceID, BalancePosID, MainValue, UserInitials)" +
        " SELECT p.BalanceID, p.BalancePosID, p.PosSign * COALESCE((SELECT SUM(j.DebitAmountInternal - j.CreditAmountInternal)" +
        " FROM tdBookingJournalPos j INNER JOIN tdImpersonalAccounts a ON a.AccountID=j.AccountID" +
        " WHERE j.AccountType=1 AND j.DivisionNr=@DivisionNr AND j.BookingPeriod>=@PeriodFrom AND j.BookingPeriod<=@PeriodTo" +
        " AND EXISTS (SELECT * FROM tdBalancePositions s INNER JOIN tdBalancePosAccounts r ON r.BalancePosID=s.BalancePosID" +
        " WHERE s.BalanceID=p.BalanceID AND s.PositionTree LIKE CONCAT(p.PositionTree, '%') AND a.AccountNumber BETWEEN r.AccountFrom AND r.AccountTo)), 0), @UserInitials" +
        " FROM tdBalancePositions p WHERE p.BalanceID=@BalanceID", oParams) > 0;
    }
  }
}
