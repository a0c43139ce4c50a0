using System.Collections;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Stock.StockReservation
{
  /// <summary>
  /// The variants (main variants) of one reservation position, keyed "ID" plus the main variant ID
  /// </summary>
  public class ReservationPosVariants : IEnumerable {
    private Collection mcolVariants;

    [System.Runtime.CompilerServices.IndexerName("oItem")]
    public ReservationPosVariant this[int lIndex] {get{
      if (mcolVariants==null)
        mcolVariants=new Collection();
      return(ReservationPosVariant)mcolVariants[lIndex];} }

    /// <summary>
    /// Returns null for an unknown key
    /// </summary>
    [System.Runtime.CompilerServices.IndexerName("oItem")]
    public ReservationPosVariant this[string sKey] {get{
      if (mcolVariants==null)
        mcolVariants=new Collection();
      if (mcolVariants.get_bItemExists(sKey))
        return(ReservationPosVariant)mcolVariants[sKey];
      return null;} }

    public int lCount(){
      if (mcolVariants==null)
        return 0;
      return mcolVariants.Count();
    }

    /// <summary>
    /// Adds a variant once per main variant ID
    /// </summary>
    public bool bAdd(ReservationPosVariant oVariant){
      if (mcolVariants==null)
        mcolVariants=new Collection();
      string sKey="ID"+oVariant.oMember.get_lProp("MainVariantID",0).ToString();
      if (this[sKey]==null)
        mcolVariants.Add(oVariant,sKey);
      return true;
    }

    public IEnumerator GetEnumerator() {
      if (mcolVariants==null)
        mcolVariants=new Collection();
      return mcolVariants.GetEnumerator();
    }
  }
}
