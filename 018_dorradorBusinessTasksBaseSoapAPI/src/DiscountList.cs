/*
 * Header data of a discount list: id, description, integer list type, inactive flag and a validity
 * period, all read from and written to oDyn under keys named like the properties.
 */
using System;
using System.Xml.Serialization;

using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class DiscountList:TypedObject
	{
		public System.Int32 DiscountListID
		{
			get {return this.oDyn.get_lProp("DiscountListID",0);}
			set {this.oDyn.set_Prop("DiscountListID",value);} 
		}
		public string DiscountListDesc
		{
			get {return this.oDyn.get_sProp("DiscountListDesc","");}
			set {this.oDyn.set_Prop("DiscountListDesc",value);} 
		}
		public System.Int32 DiscountListType
		{
			get {return this.oDyn.get_lProp("DiscountListType",0);}
			set {this.oDyn.set_Prop("DiscountListType",value);} 
		}
		public bool InActive
		{
			get {return this.oDyn.get_bProp("InActive",false);}
			set {this.oDyn.set_Prop("InActive",value);} 
		}
		public System.DateTime ValidFrom
		{
			// Both validity dates pass 1 January of year 1, equal to DateTime.MinValue, as their
			// fallback when read.
			get {return this.oDyn.get_dtProp("ValidFrom",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("ValidFrom",value);} 
		}
		public System.DateTime ValidTo
		{
			get {return this.oDyn.get_dtProp("ValidTo",DateTime.Parse("0001-01-01"));}
			set {this.oDyn.set_Prop("ValidTo",value);} 
		}
    }
}
