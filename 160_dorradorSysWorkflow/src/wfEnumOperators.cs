namespace dorrador.Sys.Workflow {
  /// <summary>
  /// Vergleichsoperatoren
  /// </summary>
  public enum wfEnumOperators {
    /// <summary>
    /// Operator: Gleichheit
    /// </summary>
    wfOperatorEQ,
    /// <summary>
    /// Operator: Kleiner als
    /// </summary>
    wfOperatorLT,
    /// <summary>
    /// Operator: Kleiner als oder gleich
    /// </summary>
    wfOperatorLE,
    /// <summary>
    /// Operator: Größer als
    /// </summary>
    wfOperatorGT,
    /// <summary>
    /// Operator: Größer als oder gleich
    /// </summary>
    wfOperatorGE,
    /// <summary>
    /// Operator: Ungleich
    /// </summary>
    wfOperatorNE
  }
}
