using System.Collections;
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
  /// <summary>
  /// This class is an array/collection of reservation positions
  /// </summary>
  public class ReservationPositions : IEnumerable {
    /// <summary>
    /// Created lazily; null and empty are treated the same by every member.
    /// </summary>
    private Collection mcolPositions;
    /// <summary>
    /// indexer by id
    /// </summary>
    /// <param name="lIndex">key</param>
    /// <returns>ReservationPosition</returns>
    [System.Runtime.CompilerServices.IndexerName("oItem")]
    public ReservationPosition this[int lIndex] {get{
      if (mcolPositions==null)
        mcolPositions=new Collection();
      return(ReservationPosition)mcolPositions[lIndex];} }
    /// <summary>
    /// indexer by string
    /// </summary>
    /// <param name="sKey">Key</param>
    /// <returns>ReservationPosition</returns>
    [System.Runtime.CompilerServices.IndexerName("oItem")]
    public ReservationPosition this[string sKey] {get{
      // Returns null for an unknown key instead of failing, which bAdd relies on to detect
      // duplicates.
      if (mcolPositions==null)
        mcolPositions=new Collection();
      if  (mcolPositions.get_bItemExists(sKey))
        return(ReservationPosition)mcolPositions[sKey];
      return null;} }
    /// <summary>
    /// The number of elements
    /// </summary>
    /// <returns></returns>
    public int lCount(){
      if (mcolPositions==null)
        return 0;
      return mcolPositions.Count();
    }
    /// <summary>
    /// Adds a ,reservation to the collection
    /// </summary>
    /// <param name="oPos">ReservationPosition</param>
    /// <param name="lPos">Key</param>
    /// <returns>true on success, else false</returns>
    public bool bAdd(ReservationPosition oPos, int lPos=-1){
      if (mcolPositions==null)
        mcolPositions=new Collection();
      // The key is "ID" plus the position ID, so each position can be held only once; a second add
      // with the same ID is silently ignored but still returns true.
      string sKey="ID" +oPos.oMember.get_sProp("ReservationPosID",""); //must be unique for index
      if (this[sKey]==null) {
        // A negative or out-of-range position appends at the end.
        if (lPos<0 || lPos>mcolPositions.Count())
          mcolPositions.Add(oPos,sKey);
        else
          mcolPositions.Add(oPos,sKey,lPos);
      }
      return true;
    }
    /// <summary>
    /// Removes a reservation
    /// </summary>
    /// <param name="lIndex">index</param>
    /// <returns>true on success, else false</returns>
    public bool bRemove(int lIndex){
      if (mcolPositions==null)
        return false;
      // Only indexes above the count are rejected; lower bound checks are left to the collection.
      if (lIndex>mcolPositions.Count())
        return false;
      mcolPositions.Remove(lIndex);
      return true;
    }
    /// <summary>
    /// Needed for IEnumerable-Functionality (Foreach)
    /// </summary>
    /// <returns></returns>
    public IEnumerator GetEnumerator() {
      if (mcolPositions==null)
        mcolPositions=new Collection();
        return mcolPositions.GetEnumerator();
    }
    /// <summary>
    /// empties the collection
    /// </summary>
    /// <returns></returns>
    public bool bClear(){
      // Dropping the collection is enough, since every member recreates or treats null as empty.
      mcolPositions=null;
      return true;}

  }
}
