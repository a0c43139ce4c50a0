/*
 * Defines the numeric option values shared by the balance code: comparison modes, when and on
 * which side accounts are shown, how null values are shown, position numbering styles, position
 * and balance types, and the kind of value evaluated.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

namespace dorrador.BusinessTasks.Accounting.Balance
{
  #region "Enumerationen"
  public enum wfCompareType
  {
    None = 0, 
    Period = 1,
    Account = 2,
    Schema = 3
  }

  public enum wfEnumBalancePosAccountShowOptions
  {
    wfEnumBalancePosAccountShowOptionsNo = 0,
    wfEnumBalancePosAccountShowOptionsZeroBalance = 1,
    wfEnumBalancePosAccountShowOptionsNever = 2
  }

  public enum wfEnumBalancePosAccountShowPosition
  {
    wfEnumBalancePosAccountShowPositionAll = 0,
    wfEnumBalancePosAccountShowPositionDebit = 1,
    wfEnumBalancePosAccountShowPositionCredit = 2,
    wfEnumBalancePosAccountShowPositionGroupDebit = 3,
    wfEnumBalancePosAccountShowPositionGroupCredit = 4
  }

  public enum wfEnumBalancePosNumberType
  { 
    wfEnumBalancePosNumberTypeNo = 0,
    wfEnumBalancePosNumberTypeAlphaLarge = 1,
    wfEnumBalancePosNumberTypeAlphaSmall = 2,
    wfEnumBalancePosNumberTypeLatin = 3,
    wfEnumBalancePosNumberTypeNumber = 4,
    wfEnumBalancePosNumberTypeEnumeration = 5
  }

  public enum wfEnumBalancePosShowNullValue
  {
    wfEnumBalancePosShowNullValueNo = 0,
    /// <summary>
    /// Yes is -1 rather than 1, while 1 is the separate YesNot0 option, so these values are not
    /// ordered by meaning.
    /// </summary>
    wfEnumBalancePosShowNullValueYes = -1,
    wfEnumBalancePosShowNullValueYesNot0 = 1,
    ShowIfPositive = 2,
    ShowIfNegative = 3
  }

  /// <summary>
  /// gbGetPosImages assigns tree images only for types 1 to 7; Base (-1) and All (0) get none
  /// there.
  /// </summary>
  public enum wfEnumBalancePosType
  { 
    wfEnumBalancePosTypeBase = -1,
    wfEnumBalancePosTypeAll = 0,
    wfEnumBalancePosTypeAccounts = 1,
    wfEnumBalancePosTypeGroup = 2,
    wfEnumBalancePosTypeText = 3,
    wfEnumBalancePosTypeSum = 4,
    wfEnumBalancePosTypePaL = 5,
    wfEnumBalancePosTypeAccountPart = 6,
    wfEnumBalancePosTypeCalc = 7

  }

  public enum wfEnumBalanceType
  {
    wfEnumBalanceTypeReport = 0,
    wfEnumBalanceTypeBalance = 1,
    wfEnumBalanceTypePaL = 2
  }

  /// <summary>
  /// TurnOver is 0, so it is the value a default or unset field of this enum holds.
  /// </summary>
  public enum wfEnumBalanceValueType
  {
    wfEnumBalanceValueTypeTurnOver = 0,
    wfEnumBalanceValueTypeBalance = 1,
    wfEnumBalanceValueTypeCarry = 2
  }
  #endregion
}
