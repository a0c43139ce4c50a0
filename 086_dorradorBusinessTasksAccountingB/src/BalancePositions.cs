using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Collections;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.Accounting.Balance
{
  /// <summary>
  /// Klasse für BalancePositions
  /// </summary>
  public class BalancePositions : IEnumerable
  {
    #region "Variablen"
    /// <summary>
    /// Stays null until the first bAdd; lCount treats null as empty.
    /// </summary>
    private Collection mcolPositions = null;
    #endregion


    #region "Eigenschaften"
    /// <summary>
    /// Liefert die Position des angegebenen Indexes.
    /// </summary>
    [System.Runtime.CompilerServices.IndexerName("oItem")]
    public BalancePosition this[int lIndex]
    {
      get
      {
        // Throws when no position has been added yet, because the collection is still null.
        return (BalancePosition) mcolPositions[lIndex];
      }
    }
    #endregion

    #region "Methoden"
    /// <summary>
    /// Liefert die Anzahl der Positionen in der Kollektion zurück.
    /// </summary>
    public int lCount()
    {
      if (mcolPositions == null) return 0;

      return mcolPositions.Count();
    }

    /// <summary>
    /// Fügt eine neue Position an der angegebenen Position hinzu.
    /// </summary>
    public bool bAdd(BalancePosition oBalancePos, int lPos = -1)
    {
      if (mcolPositions == null)
        mcolPositions = new Collection();

      // A position below zero or past the end appends; otherwise the item is inserted at lPos.
      if (lPos < 0 || lPos > mcolPositions.Count())
        mcolPositions.Add(oBalancePos, "", -1, -1);
      else
        mcolPositions.Add(oBalancePos, "", lPos, -1);

      return true;
    }

    /// <summary>
    /// Entfernt Position an angegebener Stelle/Indext aus Kollektion.
    /// </summary>
    public bool bRemove(int lIndex)
    {
      if (mcolPositions == null)
        return false;

      // Only an index above the count is rejected; other out-of-range values go straight to
      // Remove.
      if (lIndex > mcolPositions.Count())
        return false;

      mcolPositions.Remove(lIndex);

      return true;
    }

    /// <summary>
    /// Liefert den Enumerator für die Kollektion.
    /// </summary>
    public IEnumerator GetEnumerator()
    {
      // Creates an empty collection so that enumerating before any bAdd yields nothing instead of
      // failing.
      if (mcolPositions == null)
        mcolPositions = new Collection();

      return mcolPositions.GetEnumerator();
    }


    /// <summary>
    /// Setzt die Eigenschaften der Klasse zurück.
    /// </summary>
    public bool bClear()
    {
      // Drops the whole collection; the next bAdd starts a new one.
      mcolPositions = null;

      return true;
    }

    #endregion

  }
}
