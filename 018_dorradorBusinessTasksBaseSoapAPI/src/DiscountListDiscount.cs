/*
 * One quantity-and-discount row of a discount list, tied to the list by DiscountListID. Quantity
 * and Discount are decimals with zero as the fallback argument; the three-argument constructor
 * sets id, quantity and discount in that order.
 */
using System;
using System.Xml.Serialization;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class DiscountListDiscount:TypedObject
	{
		public System.Int32 DiscountListID
		{
			get {return this.oDyn.get_lProp("DiscountListID",0);}
			set {this.oDyn.set_Prop("DiscountListID",value);} 
		}
		public Decimal Quantity
		{
			get {return this.oDyn.get_cProp("Quantity",Decimal.Zero);}
			set {this.oDyn.set_Prop("Quantity",value);} 
		}
		public Decimal Discount
		{
			get {return this.oDyn.get_cProp("Discount",Decimal.Zero);}
			set {this.oDyn.set_Prop("Discount",value);} 
		}
		public DiscountListDiscount() {}
		public DiscountListDiscount(System.Int32 lDiscountListID,Decimal cQuantity,Decimal cDiscount) {this.DiscountListID = lDiscountListID; this.Quantity = cQuantity; this.Discount = cDiscount;}
    }
}
