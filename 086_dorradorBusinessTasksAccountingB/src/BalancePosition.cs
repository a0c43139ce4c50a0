namespace dorrador.BusinessTasks.Accounting.Balance
{
  /// <summary>
  /// Item of BalancePositions (one position of a balance schema).
  /// </summary>
  public class BalancePosition
  {
  }
}
