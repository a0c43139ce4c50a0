namespace dorrador.Sys.Workflow
{
  /// <summary>
  /// Vergleichsoperatoren für Ausdrücke.
  /// </summary>
  public enum wfEnumOperators
  {

    /// <summary>
    /// Equals (ist gleich)
    /// </summary>
    wfOperatorEQ = 0,

    /// <summary>
    /// Lesser (Kleiner)
    /// </summary>
    wfOperatorLT,

    /// <summary>
    /// Lesser or equals
    /// </summary>
    wfOperatorLE,

    /// <summary>
    /// Greater (Grösser)
    /// </summary>
    wfOperatorGT,

    /// <summary>
    /// Greater or equals
    /// </summary>
    wfOperatorGE,

    /// <summary>
    /// Not equals
    /// </summary>
    wfOperatorNE
  }
}
