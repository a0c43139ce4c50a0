/*
 * Holds the tax totals of a sales order per tax key, as rate, base and value, together with a
 * keyed collection of them. Each entry renders itself as one tdSalesOrderTaxes XML element.
 */
using System;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Sales.Orders {

	public class SalesOrderTax {
		public int lTaxKey;
		public decimal cTaxRate;
		public decimal cTaxBase;
		public decimal cTaxValue;
		
		/// <summary>
		/// The decimals are written with ToString(), so their format follows the current culture.
		/// </summary>
		public string sXml() {
			FastString fs = new FastString();
			fs.bAppend("<tdSalesOrderTaxes>" + StringFunctions.vbCrLf());  
			fs.bAppend("<TaxKey>" + lTaxKey.ToString() + "</TaxKey>" + StringFunctions.vbCrLf());
			fs.bAppend("<TaxRate>" + cTaxRate.ToString() + "</TaxRate>" + StringFunctions.vbCrLf());
			fs.bAppend("<TaxBase>" + cTaxBase.ToString() + "</TaxBase>" + StringFunctions.vbCrLf());
			fs.bAppend("<TaxValue>" + cTaxValue.ToString() + "</TaxValue>" + StringFunctions.vbCrLf());
			fs.bAppend("</tdSalesOrderTaxes>" + StringFunctions.vbCrLf());

			return fs.sString;
		}
	}

	public class SalesOrderTaxes:System.Collections.IEnumerable {
		private Collection mcolTaxes;

		/// <summary>
		/// Returns null for any index the underlying collection rejects, instead of throwing.
		/// </summary>
		[System.Runtime.CompilerServices.IndexerName("oItem")]
		public SalesOrderTax this[int lIndex]{
			get {
				try{
					return((SalesOrderTax)mcolTaxes[lIndex]);
				}
				catch{
					return null;
				}
			}
		}

		[System.Runtime.CompilerServices.IndexerName("oItem")]
		public SalesOrderTax this[string sIndex]{
			get {
				try{
					return((SalesOrderTax)mcolTaxes[sIndex]);
				}
				catch{
					return null;
				}
			}
		}

		public int lCount(){
			if (mcolTaxes==null) return 0;
			return mcolTaxes.Count();
		}

		public System.Collections.IEnumerator GetEnumerator(){
			if (mcolTaxes==null) mcolTaxes=new Collection();
			return(mcolTaxes.GetEnumerator());
		}

		/// <summary>
		/// Entries are keyed as KEY_ plus the tax key. An lPos outside 1..Count appends at the end:
		/// with 3 items, lPos 0 or 4 appends, while lPos 2 passes 2 as the position to Add.
		/// </summary>
		public bool bAdd(SalesOrderTax oTax,int lPos=-1){
			if (mcolTaxes==null) mcolTaxes=new Collection();
			if (lPos<1 || lPos>mcolTaxes.Count()){
				mcolTaxes.Add(oTax,"KEY_" + oTax.lTaxKey.ToString());
			}
			else{
				mcolTaxes.Add(oTax,"KEY_" + oTax.lTaxKey.ToString(),lPos);
			}
			return true;
		}

		/// <summary>
		/// Drops the whole collection. lCount then returns 0, and the next bAdd or enumeration
		/// starts a new one.
		/// </summary>
		public bool bClear(ClientInfo oClientInfo){
			mcolTaxes=null;
			return true;
		}
	}
}
