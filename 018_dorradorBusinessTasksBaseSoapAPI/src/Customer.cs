/*
 * Extends Address with customer account data: numbers, group, currency, taxation, pricing and
 * discount references, credit limit, payment and shipment terms, EU tax data, and lists of
 * delivery addresses and bank data. Values live in oDyn under string keys; most keys match the
 * property name, but PaymentConditionID is stored under "PaymentConditions". Several fields are
 * paired with an XmlIgnore'd ...Specified flag, which XmlSerializer consults to decide whether to
 * write that element and sets when it reads one. The lists are created empty on first read, so
 * callers can add items without assigning a list first.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using dorrador.Sys.Tools;
using dorrador.Sys.Data;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
	public class Customer:Address
	{
		public System.Int32 CustomerID
		{
			get {return this.oDyn.get_lProp("CustomerID",0);}
			set {this.oDyn.set_Prop("CustomerID",value);} 
		}
		public string CustomerNumber
		{
			get {return this.oDyn.get_sProp("CustomerNumber","");}
			set {this.oDyn.set_Prop("CustomerNumber",value);} 
		}
		public string CustomerGroup
		{
			get {return this.oDyn.get_sProp("CustomerGroup","");}
			set {this.oDyn.set_Prop("CustomerGroup",value);} 
		}
		public string CurrencyUnit
		{
			get {return this.oDyn.get_sProp("CurrencyUnit","");}
			set {this.oDyn.set_Prop("CurrencyUnit",value);} 
		}
		public System.Int32 Taxation
		{
			get {return this.oDyn.get_lProp("Taxation",0);}
			set {this.oDyn.set_Prop("Taxation",value);} 
		}
		public List<Address> DeliveryAddresses
		{
			// First read stores a new empty List<Address>; the cast fails with
			// InvalidCastException if another type sits under the key.
			get {if (oDyn.get_oProp("DeliveryAddresses")==null) {oDyn.set_Prop("DeliveryAddresses",new System.Collections.Generic.List<Address>());} return (List<Address>)oDyn.get_oProp("DeliveryAddresses");}
			set {this.oDyn.set_Prop("DeliveryAddresses",value);} 
		}
		public Decimal Discount
		{
			get {return this.oDyn.get_cProp("Discount",Decimal.Zero);}
			set {this.oDyn.set_Prop("Discount",value);} 
		}
		[XmlIgnore]
		public bool DiscountSpecified
		{
			// True when the stored flag is true or when oDyn reports a Discount key, so once
			// Discount has a key the element is written even if this flag was set to false.
			get {return this.oDyn.get_bProp("DiscountSpecified",false)||this.oDyn.bPropExists("Discount");}
			set {this.oDyn.set_Prop("DiscountSpecified",value);} 
		}
		public System.Int32 PriceListID
		{
			get {return this.oDyn.get_lProp("PriceListID",0);}
			set {this.oDyn.set_Prop("PriceListID",value);} 
		}
		public System.Int32 DiscountListID
		{
			get {return this.oDyn.get_lProp("DiscountListID",0);}
			set {this.oDyn.set_Prop("DiscountListID",value);} 
		}
		[XmlIgnore]
		public bool DiscountListIDSpecified
		{
			get {return this.oDyn.get_bProp("DiscountListIDSpecified",false)||this.oDyn.bPropExists("DiscountListID");}
			set {this.oDyn.set_Prop("DiscountListIDSpecified",value);} 
		}
		public string PriceGroup
		{
			get {return this.oDyn.get_sProp("PriceGroup","");}
			set {this.oDyn.set_Prop("PriceGroup",value);} 
		}
		public System.Int32 InvoiceTo
		{
			get {return this.oDyn.get_lProp("InvoiceTo",0);}
			set {this.oDyn.set_Prop("InvoiceTo",value);} 
		}
		[XmlIgnore]
		public bool InvoiceToSpecified
		{
			get {return this.oDyn.get_bProp("InvoiceToSpecified",false)||this.oDyn.bPropExists("InvoiceTo");}
			set {this.oDyn.set_Prop("InvoiceToSpecified",value);} 
		}
		public Decimal CreditLimit
		{
			get {return this.oDyn.get_cProp("CreditLimit",Decimal.Zero);}
			set {this.oDyn.set_Prop("CreditLimit",value);} 
		}
		[XmlIgnore]
		public bool CreditLimitSpecified
		{
			get {return this.oDyn.get_bProp("CreditLimitSpecified",false)||this.oDyn.bPropExists("CreditLimit");}
			set {this.oDyn.set_Prop("CreditLimitSpecified",value);} 
		}
		public string ShipmentCondition
		{
			get {return this.oDyn.get_sProp("ShipmentCondition","");}
			set {this.oDyn.set_Prop("ShipmentCondition",value);} 
		}
		public System.Int32 PaymentConditionID
		{
			// Reads and writes the key "PaymentConditions", not "PaymentConditionID"; the matching
			// Specified check below tests that same key, so both must change together.
			get {return this.oDyn.get_lProp("PaymentConditions",0);}
			set {this.oDyn.set_Prop("PaymentConditions",value);} 
		}
		[XmlIgnore]
		public bool PaymentConditionIDSpecified
		{
			get {return this.oDyn.get_bProp("PaymentConditionIDSpecified",false)||this.oDyn.bPropExists("PaymentConditions");}
			set {this.oDyn.set_Prop("PaymentConditionIDSpecified",value);} 
		}
		public string GroupAccount
		{
			get {return this.oDyn.get_sProp("GroupAccount","");}
			set {this.oDyn.set_Prop("GroupAccount",value);} 
		}
		
		public PublicEnums.wfEnumPriceType PriceType
		{
			// The setter hands the enum value to set_Prop while the getter reads an integer and
			// casts it; the cast accepts any integer, including ones with no named member.
			get {return (PublicEnums.wfEnumPriceType)this.oDyn.get_lProp("PriceType",0);}
			set {this.oDyn.set_Prop("PriceType",value);} 
		}
		[XmlIgnore]
		public bool PriceTypeSpecified
		{
			get {return this.oDyn.get_bProp("PriceTypeSpecified",false)||this.oDyn.bPropExists("PriceType");}
			set {this.oDyn.set_Prop("PriceTypeSpecified",value);} 
		}
		public List<BankData> BankDatas
		{
			// Same lazy pattern as DeliveryAddresses: an empty List<BankData> is stored on first
			// read.
			get {if (oDyn.get_oProp("BankDatas")==null) {oDyn.set_Prop("BankDatas",new System.Collections.Generic.List<BankData>());} return (List<BankData>)oDyn.get_oProp("BankDatas");}
			set {this.oDyn.set_Prop("BankDatas",value);} 
		}
		public string TaxEUCountry
		{
			get {return this.oDyn.get_sProp("TaxEUCountry","");}
			set {this.oDyn.set_Prop("TaxEUCountry",value);} 
		}
		public string EUVATNumber
		{
			get {return this.oDyn.get_sProp("EUVATNumber","");}
			set {this.oDyn.set_Prop("EUVATNumber",value);} 
		}
		public System.Int32 Division
		{
			get {return this.oDyn.get_lProp("Division",0);}
			set {this.oDyn.set_Prop("Division",value);} 
		}
		[XmlIgnore]
		public bool DivisionSpecified
		{
			get {return this.oDyn.get_bProp("DivisionSpecified",false)||this.oDyn.bPropExists("Division");}
			set {this.oDyn.set_Prop("DivisionSpecified",value);} 
		}
	}
}
