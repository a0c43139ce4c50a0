/*
 * Defines the SOAP data types for emails, product settings, orders with their positions, payment
 * conditions and price lists. Each property keeps its value in the oDyn store inherited from
 * TypedObject, under a string key equal to the property name. Getters read through the typed
 * accessors get_sProp, get_lProp, get_bProp, get_cProp, get_dtProp and get_oProp, setters write
 * through set_Prop, and no class here declares a field of its own. Nested objects and lists are
 * created and stored on the first read that finds null under their key. Bool XxxSpecified
 * properties marked XmlIgnore follow the XmlSerializer rule that decides whether element Xxx is
 * written, and their getters use a stored flag, the key check bPropExists, or a fixed answer.
 */
using System.Xml;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    /// <summary>
    /// Carries an email's sender, recipients, subject, text and template name as strings, plus
    /// OrderID and SmartReportID as ints. It has no Specified companions, so XmlSerializer writes
    /// both int members on every pass. With no constructor declared, the compiler's parameterless
    /// one serves XmlSerializer.
    /// </summary>
    public class Email : TypedObject
    {
        public string EmailFrom
        {
            // The key string must match across getter and setter, here and in every property
            // below; a typo in one of them makes the property read a different stored value than
            // it writes.
            get { return this.oDyn.get_sProp("EmailFrom"); }
            set { this.oDyn.set_Prop("EmailFrom", value); }
        }
        public string EmailTo
        {
            get { return this.oDyn.get_sProp("EmailTo"); }
            set { this.oDyn.set_Prop("EmailTo", value); }
        }
        public string CC
        {
            get { return this.oDyn.get_sProp("CC"); }
            set { this.oDyn.set_Prop("CC", value); }
        }
        public string BCC
        {
            get { return this.oDyn.get_sProp("BCC"); }
            set { this.oDyn.set_Prop("BCC", value); }
        }
        public string EmailSubject
        {
            get { return this.oDyn.get_sProp("EmailSubject"); }
            set { this.oDyn.set_Prop("EmailSubject", value); }
        }
        public string EmailText
        {
            get { return this.oDyn.get_sProp("EmailText"); }
            set { this.oDyn.set_Prop("EmailText", value); }
        }
        public string EmailTemplateName
        {
            get { return this.oDyn.get_sProp("EmailTemplateName"); }
            set { this.oDyn.set_Prop("EmailTemplateName", value); }
        }
        public int OrderID
        {
            // Like every plain int property in this file except Order.ProjectID, it is read
            // through get_lProp and written with the int value.
            get { return this.oDyn.get_lProp("OrderID"); }
            set { this.oDyn.set_Prop("OrderID", value); }
        }
        public int SmartReportID
        {
            get { return this.oDyn.get_lProp("SmartReportID"); }
            set { this.oDyn.set_Prop("SmartReportID", value); }
        }
    }
    /// <summary>
    /// Holds the single flag GetDocuments. The parameterless constructor stays for XmlSerializer,
    /// which needs one to create instances when reading.
    /// </summary>
    public class GetProductSettings : TypedObject
    {
        public System.Boolean GetDocuments
        {
            get { return this.oDyn.get_bProp("GetDocuments"); }
            set { this.oDyn.set_Prop("GetDocuments", value); }
        }
        public GetProductSettings() { }
        public GetProductSettings(System.Boolean bStartValue)
        {
            // Goes through the property setter, so the start value lands in oDyn under
            // "GetDocuments" exactly as a later assignment would.
            this.GetDocuments = bStartValue;
        }
    }
    /// <summary>
    /// Order header with nested Customer and addresses, lists of positions, attributes and
    /// payments, and many scalar fields. Most optional elements have an XxxSpecified companion that
    /// XmlSerializer consults before writing Xxx and sets to true when it reads Xxx. Nested objects
    /// and lists are never handed out as null by their getters, because a read that finds null
    /// stores a new instance first.
    /// </summary>
    public class Order : TypedObject
    {
        public int OrderID
        {
            get { return this.oDyn.get_lProp("OrderID"); }
            set { this.oDyn.set_Prop("OrderID", value); }
        }
        public string OrderNumber
        {
            get { return this.oDyn.get_sProp("OrderNumber"); }
            set { this.oDyn.set_Prop("OrderNumber", value); }
        }
        public Customer Customer
        {
            get {
                // When get_oProp yields null for "Customer", a new Customer is stored before the
                // cast, so chained writes such as order.Customer.Something = x do not meet a null
                // reference.
                if (this.oDyn.get_oProp("Customer") == null)
                {
                    this.oDyn.set_Prop("Customer", new Customer());
                }
                return (Customer) this.oDyn.get_oProp("Customer");
            }
            // Assigning null stores null, and the next read replaces it with a fresh Customer, so
            // the getter never returns null.
            set { this.oDyn.set_Prop("Customer", value);}
        }
        public Address DeliveryAddress
        {
            get
            {
                // Same lazy rule as Customer. Note that this step writes the "DeliveryAddress" key
                // through set_Prop, which is the key DeliveryAddressSpecified checks.
                if (this.oDyn.get_oProp("DeliveryAddress") == null)
                {
                    this.oDyn.set_Prop("DeliveryAddress", new Address());
                }
                return (Address)this.oDyn.get_oProp("DeliveryAddress");
            }
            set { this.oDyn.set_Prop("DeliveryAddress", value); }
        }
        /// <summary>
        /// XmlSerializer writes DeliveryAddress only when this returns true; XmlIgnore keeps the
        /// flag itself out of the XML.
        /// </summary>
        [System.Xml.Serialization.XmlIgnore]
        public bool DeliveryAddressSpecified
        {
            // True when the stored flag is set or bPropExists reports a "DeliveryAddress" key.
            // Because the getter above writes that key whenever it finds null, even a plain read
            // of DeliveryAddress feeds into this check.
            get { return this.oDyn.get_bProp("DeliveryAddressSpecified") || this.oDyn.bPropExists("DeliveryAddress"); }
            set { this.oDyn.set_Prop("DeliveryAddressSpecified", value); }
        }
        public Address OrderAddress
        {
            get
            {
                if (this.oDyn.get_oProp("OrderAddress") == null)
                {
                    this.oDyn.set_Prop("OrderAddress", new Address());
                }
                return (Address)this.oDyn.get_oProp("OrderAddress");
            }
            set { this.oDyn.set_Prop("OrderAddress", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool OrderAddressSpecified
        {
            // Same rule as DeliveryAddressSpecified: the flag or the "OrderAddress" key, which the
            // lazy getter above also writes.
            get { return this.oDyn.get_bProp("OrderAddressSpecified") || this.oDyn.bPropExists("OrderAddress"); }
            set { this.oDyn.set_Prop("OrderAddressSpecified", value); }
        }
        public Address PaymentAddress
        {
            get
            {
                if (this.oDyn.get_oProp("PaymentAddress") == null)
                {
                    this.oDyn.set_Prop("PaymentAddress", new Address());
                }
                return (Address)this.oDyn.get_oProp("PaymentAddress");
            }
            set { this.oDyn.set_Prop("PaymentAddress", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PaymentAddressSpecified
        {
            // Same rule for PaymentAddress; a read of PaymentAddress that finds null stores a new
            // Address under the key checked here.
            get { return this.oDyn.get_bProp("PaymentAddressSpecified") || this.oDyn.bPropExists("PaymentAddress"); }
            set { this.oDyn.set_Prop("PaymentAddressSpecified", value); }
        }
        public int ContactID
        {
            get { return this.oDyn.get_lProp("ContactID"); }
            set { this.oDyn.set_Prop("ContactID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool ContactIDSpecified
        {
            // For an int the key check is what can tell an assigned ContactID of 0 from one never
            // touched. For example, order.ContactID = 0 writes the key through set_Prop, so
            // bPropExists may report it and the 0 is written; a new Order with no assignment
            // relies on the flag alone.
            get { return this.oDyn.get_bProp("ContactIDSpecified") || this.oDyn.bPropExists("ContactID"); }
            set { this.oDyn.set_Prop("ContactIDSpecified", value); }
        }
        public string CurrUnit
        {
            get { return this.oDyn.get_sProp("CurrUnit"); }
            set { this.oDyn.set_Prop("CurrUnit", value); }
        }
        /// <summary>
        /// Stored as a plain int, not as an instance of the PriceList class below.
        /// </summary>
        public int PriceList
        {
            get { return this.oDyn.get_lProp("PriceList"); }
            set { this.oDyn.set_Prop("PriceList", value); }
        }
        public int PaymentConditionID
        {
            get { return this.oDyn.get_lProp("PaymentConditionID"); }
            set { this.oDyn.set_Prop("PaymentConditionID", value); }
        }
        public string ShipmentCondition
        {
            get { return this.oDyn.get_sProp("ShipmentCondition"); }
            set { this.oDyn.set_Prop("ShipmentCondition", value); }
        }
        public string DeliveryCondition
        {
            get { return this.oDyn.get_sProp("DeliveryCondition"); }
            set { this.oDyn.set_Prop( "DeliveryCondition", value ); }
        }
        /// <summary>
        /// OrderDate has no Specified companion, so XmlSerializer writes it on every pass, whatever
        /// get_dtProp returns for a key that was never set.
        /// </summary>
        public DateTime OrderDate
        {
            get { return this.oDyn.get_dtProp("OrderDate"); }
            set { this.oDyn.set_Prop("OrderDate", value); }
        }
        public int OrderTypeID
        {
            get { return this.oDyn.get_lProp("OrderTypeID"); }
            set { this.oDyn.set_Prop("OrderTypeID", value); }
        }
        public string OrderTypeInitials
        {
            get { return this.oDyn.get_sProp("OrderTypeInitials"); }
            set { this.oDyn.set_Prop("OrderTypeInitials", value); }
        }
        public string OrderTypeDesc
        {
            get {return this.oDyn.get_sProp("OrderTypeDesc"); }
            set { this.oDyn.set_Prop("OrderTypeDesc", value); }
        }
        public int ManualOrderStateID
        {
            get { return this.oDyn.get_lProp("ManualOrderStateID"); }
            set { this.oDyn.set_Prop("ManualOrderStateID", value); }
        }
        public string ManualOrderStateDesc
        {
            get { return this.oDyn.get_sProp("ManualOrderStateDesc");}
            set { this.oDyn.set_Prop("ManualOrderStateDesc", value); }
        }
        public int ReferenceOrderID
        {
            get {return this.oDyn.get_lProp("ReferenceOrderID"); }
            set { this.oDyn.set_Prop("ReferenceOrderID", value); }
        }
        public string ReferenceOrderNumber
        {
            get {return this.oDyn.get_sProp("ReferenceOrderNumber"); }
            set { this.oDyn.set_Prop("ReferenceOrderNumber", value); }
        }
        public string ReferenceSign
        {
            get {return this.oDyn.get_sProp("ReferenceSign"); }
            set { this.oDyn.set_Prop("ReferenceSign", value); }
        }
        public int DivisionNr
        {
            get { return this.oDyn.get_lProp("DivisionNr"); }
            set { this.oDyn.set_Prop("DivisionNr", value); }
        }
        public string UserInitials
        {
            get {return this.oDyn.get_sProp("UserInitials"); }
            set {this.oDyn.set_Prop("UserInitials", value);}
        }
        public string OrderPdfUrl
        {
	        get{return this.oDyn.get_sProp("OrderPdfUrl");}
	        set{this.oDyn.set_Prop("OrderPdfUrl", value);} 
        }
        public System.Boolean IsTest
        {
            get { return this.oDyn.get_bProp("IsTest"); }
            set { this.oDyn.set_Prop("IsTest", value); }
        }
        public System.Boolean RecalcPos
        {
            get { return this.oDyn.get_bProp("RecalcPos"); }
            set { this.oDyn.set_Prop("RecalcPos", value); }
        }
        public List<OrderPosition> OrderPositions
        {
            get
            {
                // A new empty list is stored when the key yields null, so code that loops over
                // order.OrderPositions never meets null.
                if (this.oDyn.get_oProp("OrderPositions") == null)
                {
                    this.oDyn.set_Prop("OrderPositions", new List<OrderPosition>());
                }
                return (List<OrderPosition>) this.oDyn.get_oProp("OrderPositions");
            }
            set { this.oDyn.set_Prop("OrderPositions", value); }
        }
        public List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute> Attributes
        {
            get
            {
                // Same lazy creation as OrderPositions. The element type is the Attribute class of
                // this DataTypes namespace, named in full.
                if (this.oDyn.get_oProp("Attributes") == null)
                {
                    this.oDyn.set_Prop("Attributes", new List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute>());
                }
                return (List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute>)this.oDyn.get_oProp("Attributes");
            }
            set { this.oDyn.set_Prop("Attributes", value); }
        }
        public System.Boolean IsPaymentComplete
        {
            get { return this.oDyn.get_bProp("IsPaymentComplete"); }
            set { this.oDyn.set_Prop("IsPaymentComplete", value); }
        }
        public System.Boolean PartDelivery
        {
            get { return this.oDyn.get_bProp("PartDelivery"); }
            set { this.oDyn.set_Prop("PartDelivery", value); }
        }
        public DateTime DeliveryDate
        {
            get { return this.oDyn.get_dtProp("DeliveryDate"); }
            set { this.oDyn.set_Prop("DeliveryDate", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool DeliveryDateSpecified
        {
            // Only the stored flag counts here, not the key. Assigning DeliveryDate therefore does
            // not by itself make this true, and the date stays out of the XML until
            // DeliveryDateSpecified is set true.
            get { return this.oDyn.get_bProp("DeliveryDateSpecified"); }
            set { this.oDyn.set_Prop("DeliveryDateSpecified", value); }
        }
        public int CentralTransactorID
        {
            get { return this.oDyn.get_lProp("CentralTransactorID"); }
            set { this.oDyn.set_Prop("CentralTransactorID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool CentralTransactorIDSpecified
        {
            // Returns true whatever was stored under "CentralTransactorIDSpecified", so
            // XmlSerializer writes CentralTransactorID on every pass, 0 included. When reading,
            // the serializer's assignment only lands in oDyn.
            get { return true; }
            set { this.oDyn.set_Prop("CentralTransactorIDSpecified", value); }
        }
        public string ManualOpenItemNumber
        {
            get { return this.oDyn.get_sProp("ManualOpenItemNumber"); }
            set { this.oDyn.set_Prop("ManualOpenItemNumber", value); }
        }
        public int InvoiceTo
        {
            get { return this.oDyn.get_lProp("InvoiceTo"); }
            set { this.oDyn.set_Prop("InvoiceTo", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool InvoiceToSpecified
        {
            // Fixed true like CentralTransactorIDSpecified, so InvoiceTo is written on every pass
            // regardless of the stored flag.
            get { return true; }
            set { this.oDyn.set_Prop("InvoiceToSpecified", value); }
        }
        public string ReferenceText
        {
            get { return this.oDyn.get_sProp("ReferenceText"); }
            set { this.oDyn.set_Prop("ReferenceText", value); }
        }
        public string MemoText
        {
            get { return this.oDyn.get_sProp("MemoText"); }
            set { this.oDyn.set_Prop("MemoText", value); }
        }
        public int WarehouseID
        {
            get { return this.oDyn.get_lProp("WarehouseID"); }
            set { this.oDyn.set_Prop("WarehouseID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool WarehouseIDSpecified
        {
            // Fixed true, so WarehouseID is always written; assigning the flag changes the stored
            // key but not what this getter returns.
            get { return true; }
            set { this.oDyn.set_Prop("WarehouseIDSpecified", value); }
        }
        public int HeaderTextID
        {
            get { return this.oDyn.get_lProp("HeaderTextID"); }
            set { this.oDyn.set_Prop("HeaderTextID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool HeaderTextIDSpecified
        {
            // Returns false whatever was stored, so XmlSerializer never writes HeaderTextID.
            // HeaderText, a separate string property, is not affected by this.
            get { return false; }
            set { this.oDyn.set_Prop("HeaderTextIDSpecified", value); }
        }
        public int FooterTextID
        {
            get { return this.oDyn.get_lProp("FooterTextID"); }
            set { this.oDyn.set_Prop("FooterTextID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool FooterTextIDSpecified
        {
            // Fixed false like HeaderTextIDSpecified, so FooterTextID never reaches the XML, even
            // after FooterTextIDSpecified = true.
            get { return false; }
            set { this.oDyn.set_Prop("FooterTextIDSpecified", value); }
        }
        public string HeaderText
        {
            get { return this.oDyn.get_sProp("HeaderText"); }
            set { this.oDyn.set_Prop("HeaderText", value); }
        }
        public string FooterText
        {
            get { return this.oDyn.get_sProp("FooterText"); }
            set { this.oDyn.set_Prop("FooterText", value); }
        }
        public string Matchcode
        {
            get{return this.oDyn.get_sProp("Matchcode");}
	        set{this.oDyn.set_Prop("Matchcode", value);}
        }
        public System.Boolean OrderCompleted1
        { 
            get { return this.oDyn.get_bProp("OrderCompleted1"); }
            set { this.oDyn.set_Prop("OrderCompleted1", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool OrderCompleted1Specified
        {
            // Flag only, with no key check: OrderCompleted1 is written only after
            // OrderCompleted1Specified has been set true, or after XmlSerializer read the element.
            get { return this.oDyn.get_bProp("OrderCompleted1Specified"); }
            set { this.oDyn.set_Prop("OrderCompleted1Specified", value); }
        }
        public System.Boolean OrderCompleted
        { 
            get { return this.oDyn.get_bProp("OrderCompleted"); }
            set { this.oDyn.set_Prop("OrderCompleted", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool OrderCompletedSpecified
        {
            // Same flag-only rule as OrderCompleted1Specified. Setting OrderCompleted = true alone
            // does not make the value appear in the XML.
            get { return this.oDyn.get_bProp("OrderCompletedSpecified"); }
            set { this.oDyn.set_Prop("OrderCompletedSpecified", value); }
        }
        public string Language
        {
            get { return this.oDyn.get_sProp("Language"); }
            set { this.oDyn.set_Prop("Language", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool LanguageSpecified
        {
            // Either the stored flag or the key counts, so assigning Language, even to an empty
            // string, can mark it for writing when bPropExists reports the key.
            get { return this.oDyn.get_bProp("LanguageSpecified") || this.oDyn.bPropExists("Language"); }
            set { this.oDyn.set_Prop("LanguageSpecified", value); }
        }
        public int ProjectID
        {
            // Unlike the other int properties, this one reads the key as a string and converts it
            // with DataTypeFunctions.glCInt, while the setter stores an int. A value set as 42 is
            // therefore read back through get_sProp and that conversion, not through get_lProp.
            get { return DataTypeFunctions.glCInt(this.oDyn.get_sProp("ProjectID")); }
            set { this.oDyn.set_Prop("ProjectID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool ProjectIDSpecified
        {
            // Flag or key, as for ContactID, so an assigned ProjectID of 0 can still be written.
            get { return this.oDyn.get_bProp("ProjectIDSpecified") || this.oDyn.bPropExists("ProjectID"); }
            set { this.oDyn.set_Prop("ProjectIDSpecified", value); }
        }
        public Decimal OrderSum
        { 
            // Decimal sums are read through get_cProp and written with the decimal value.
            get { return this.oDyn.get_cProp("OrderSum"); }
            set { this.oDyn.set_Prop("OrderSum", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool OrderSumSpecified
        { 
            // Flag or key: setting OrderSum = 0m writes the key, so a zero sum can still be
            // serialized when bPropExists reports it, while an untouched sum depends on the flag.
            get { return this.oDyn.get_bProp("OrderSumSpecified") || this.oDyn.bPropExists("OrderSum"); }
            set { this.oDyn.set_Prop("OrderSumSpecified", value); }
        }
        public Decimal OrderSumGross
        {
            get { return this.oDyn.get_cProp("OrderSumGross"); }
            set { this.oDyn.set_Prop("OrderSumGross", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool OrderSumGrossSpecified
        { 
            get { return this.oDyn.get_bProp("OrderSumGrossSpecified") || this.oDyn.bPropExists("OrderSumGross"); }
            set { this.oDyn.set_Prop("OrderSumGrossSpecified", value); }
        }
        public Decimal TaxSum
        {
            get { return this.oDyn.get_cProp("TaxSum"); }
            set { this.oDyn.set_Prop("TaxSum", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool TaxSumSpecified
        { 
            get { return this.oDyn.get_bProp("TaxSumSpecified") || this.oDyn.bPropExists("TaxSum"); }
            set { this.oDyn.set_Prop("TaxSumSpecified", value); }
        }
        public PublicEnums.wfEnumPriceType PriceType
        { 
            // Casts the stored integer to wfEnumPriceType. C# does not check enum casts, so an
            // integer with no matching member comes back as that raw number.
            get { return (PublicEnums.wfEnumPriceType) this.oDyn.get_lProp("PriceType"); }
            set { this.oDyn.set_Prop("PriceType", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PriceTypeSpecified
        { 
            // Flag or key, like the other value-type companions, so an assigned PriceType counts
            // as specified.
            get { return this.oDyn.get_bProp("PriceTypeSpecified") || this.oDyn.bPropExists("PriceType"); }
            set { this.oDyn.set_Prop("PriceTypeSpecified", value); }
        }
        
        public List<OrderPayment> OrderPayments
        {
            get 
            {
                // Same lazy creation as OrderPositions, written without braces: a new empty
                // List<OrderPayment> is stored when the key yields null.
                if (this.oDyn.get_oProp("OrderPayments") == null)
                    this.oDyn.set_Prop("OrderPayments", new List<OrderPayment>());
                return (List<OrderPayment>)this.oDyn.get_oProp("OrderPayments"); 
            }
            set { this.oDyn.set_Prop("OrderPayments", value); }
        }
        public Decimal WeightSum
        {
            get { return this.oDyn.get_cProp("WeightSum"); }
            set { this.oDyn.set_Prop("WeightSum", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool WeightSumSpecified
        {
            // Flag or key, so an assigned WeightSum of 0 can still be written.
            get { return this.oDyn.get_bProp("WeightSumSpecified") || this.oDyn.bPropExists("WeightSum"); }
            set { this.oDyn.set_Prop("WeightSumSpecified", value); }
        }
        public string CollectiveInvoiceTypeOrder
        {
            get { return this.oDyn.get_sProp("CollectiveInvoiceTypeOrder"); }
            set { this.oDyn.set_Prop("CollectiveInvoiceTypeOrder", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool CollectiveInvoiceTypeOrderSpecified
        {
            // Flag or key for a string, so an assigned CollectiveInvoiceTypeOrder counts as
            // specified even without the flag.
            get { return this.oDyn.get_bProp("CollectiveInvoiceTypeOrderSpecified") || this.oDyn.bPropExists("CollectiveInvoiceTypeOrder"); }
            set { this.oDyn.set_Prop("CollectiveInvoiceTypeOrderSpecified", value); }
        }
        public System.DateTime ValutaDate
        {
            get { return this.oDyn.get_dtProp("ValutaDate"); }
            set { this.oDyn.set_Prop("ValutaDate", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool ValutaDateSpecified
        {
            // Flag or key, unlike DeliveryDateSpecified, so assigning ValutaDate alone is enough
            // to make this check consider the key.
            get { return this.oDyn.get_bProp("ValutaDateSpecified") || this.oDyn.bPropExists("ValutaDate"); }
            set { this.oDyn.set_Prop("ValutaDateSpecified", value); }
        }
    }
    /// <summary>
    /// One line of an order: product, texts, quantity, prices, discounts, tax key and completion
    /// state, plus its own attribute list. Its Specified companions use the same three patterns as
    /// Order: fixed true, flag only, and flag or key.
    /// </summary>
    public class OrderPosition : TypedObject
    {
        public int OrderPosID
        {
            get { return this.oDyn.get_lProp("OrderPosID"); }
            set { this.oDyn.set_Prop("OrderPosID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool OrderPosIDSpecified
        {
            // Fixed true, so OrderPosID is always serialized, even when it is 0 for a position
            // that was never assigned an ID.
            get { return true; }
            set { this.oDyn.set_Prop("OrderPosIDSpecified", value); }
        }
        public int PosType
        {
            get { return this.oDyn.get_lProp("PosType"); }
            set { this.oDyn.set_Prop("PosType", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PosTypeSpecified
        {
            // Fixed true, so PosType is always written whatever the stored flag says.
            get { return true; }
            set { this.oDyn.set_Prop("PosTypeSpecified", value); }
        }
        public int PosIndex
        {
            get { return this.oDyn.get_lProp("PosIndex"); }
            set { this.oDyn.set_Prop("PosIndex", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PosIndexSpecified
        {
            // Flag or key: assigning PosIndex, including 0, makes the key available to
            // bPropExists.
            get { return this.oDyn.get_bProp("PosIndexSpecified") || this.oDyn.bPropExists("PosIndex"); }
            set { this.oDyn.set_Prop("PosIndexSpecified", value); }
        }
        public string PosNumber
        {
            get { return this.oDyn.get_sProp("PosNumber"); }
            set { this.oDyn.set_Prop("PosNumber", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PosNumberSpecified
        {
            // Flag or key for the position number string.
            get { return this.oDyn.get_bProp("PosNumberSpecified") || this.oDyn.bPropExists("PosNumber"); }
            set { this.oDyn.set_Prop("PosNumberSpecified", value); }
        }
        public int ProductID
        {
            get { return this.oDyn.get_lProp("ProductID"); }
            set { this.oDyn.set_Prop("ProductID", value); }
        }
        public string ProductNumber
        {
            get { return this.oDyn.get_sProp("ProductNumber");}
            set { this.oDyn.set_Prop("ProductNumber", value);}
        }
        public string Name1
        {
            get { return this.oDyn.get_sProp("Name1");}
            set { this.oDyn.set_Prop("Name1", value);}
        }
        public string Name2
        {
            get { return this.oDyn.get_sProp("Name2");}
            set { this.oDyn.set_Prop("Name2", value);}
        }
        public string PosText
        {
            get { return this.oDyn.get_sProp("PosText"); }
            set { this.oDyn.set_Prop("PosText", value); }
        }
        public int VariantID
        {
            get { return this.oDyn.get_lProp("VariantID"); }
            set { this.oDyn.set_Prop("VariantID", value); }
        }
        public string SerialNumbers
        {
            get { return this.oDyn.get_sProp("SerialNumbers"); }
            set { this.oDyn.set_Prop("SerialNumbers", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool SerialNumbersSpecified
        {
            // Flag or key, so assigning SerialNumbers makes the key available to this check
            // without touching the flag.
            get { return this.oDyn.get_bProp("SerialNumbersSpecified") || this.oDyn.bPropExists("SerialNumbers"); }
            set { this.oDyn.set_Prop("SerialNumbersSpecified", value); }
        }
        /// <summary>
        /// Quantity, Price, PriceS, Discount and DiscountS have no Specified companions, so each is
        /// written on every pass, zeros included.
        /// </summary>
        public decimal Quantity
        {
            get { return this.oDyn.get_cProp("Quantity"); }
            set { this.oDyn.set_Prop("Quantity", value); }
        }
        public decimal Price
        {
            get { return this.oDyn.get_cProp("Price"); }
            set { this.oDyn.set_Prop("Price", value); }
        }
        public decimal PriceS
        {
            get { return this.oDyn.get_cProp("PriceS"); }
            set { this.oDyn.set_Prop("PriceS", value); }
        }
        public decimal Discount
        {
            get { return this.oDyn.get_cProp("Discount"); }
            set { this.oDyn.set_Prop("Discount", value); }
        }
        public decimal DiscountS
        {
            get { return this.oDyn.get_cProp("DiscountS"); }
            set { this.oDyn.set_Prop("DiscountS", value); }
        }
        public decimal ValuationPrice
        {
            get { return this.oDyn.get_cProp("ValuationPrice"); }
            set { this.oDyn.set_Prop("ValuationPrice", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool ValuationPriceSpecified
        {
            // Flag or key, so a ValuationPrice that was assigned can be written even when it is 0.
            get { return this.oDyn.get_bProp("ValuationPriceSpecified") || this.oDyn.bPropExists("ValuationPrice"); }
            set { this.oDyn.set_Prop("ValuationPriceSpecified", value); }
        }
        public int TaxKey
        {
            get { return this.oDyn.get_lProp("TaxKey"); }
            set { this.oDyn.set_Prop("TaxKey", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool TaxKeySpecified
        {
            // Flag or key; a TaxKey of 0 that was explicitly assigned can still be serialized.
            get { return this.oDyn.get_bProp("TaxKeySpecified") || this.oDyn.bPropExists("TaxKey"); }
            set { this.oDyn.set_Prop("TaxKeySpecified", value); }
        }
        public int CouponNumberID
        {
            get { return this.oDyn.get_lProp("CouponNumberID"); }
            set { this.oDyn.set_Prop("CouponNumberID", value); }
        }
        public int WarehouseID
        {
            get { return this.oDyn.get_lProp("WarehouseID"); }
            set { this.oDyn.set_Prop("WarehouseID", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool WarehouseIDSpecified
        {
            // Fixed true as in Order, so each position's WarehouseID is always written.
            get { return true; }
            set { this.oDyn.set_Prop("WarehouseIDSpecified", value); }
        }
        public System.Boolean PosCompleted1
        { 
            get { return this.oDyn.get_bProp("PosCompleted1"); }
            set { this.oDyn.set_Prop("PosCompleted1", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PosCompleted1Specified
        { 
            // Flag only: PosCompleted1 reaches the XML only when PosCompleted1Specified has been
            // set true or read from XML.
            get { return this.oDyn.get_bProp("PosCompleted1Specified");  }
            set { this.oDyn.set_Prop("PosCompleted1Specified", value); }
        }
        public System.Boolean PosCompleted
        { 
            get { return this.oDyn.get_bProp("PosCompleted"); }
            set { this.oDyn.set_Prop("PosCompleted", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool PosCompletedSpecified
        { 
            // Same flag-only rule for PosCompleted.
            get { return this.oDyn.get_bProp("PosCompletedSpecified");  }
            set { this.oDyn.set_Prop("PosCompletedSpecified", value); }
        }
        public DateTime DeliveryDate
        {
            get { return this.oDyn.get_dtProp("DeliveryDate"); }
            set { this.oDyn.set_Prop("DeliveryDate", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool DeliveryDateSpecified
        {
            // Flag only, as for Order.DeliveryDate: assigning the date alone does not make this
            // getter return true.
            get { return this.oDyn.get_bProp("DeliveryDateSpecified"); }
            set { this.oDyn.set_Prop("DeliveryDateSpecified", value); }
        }
        public System.Boolean IsInternalPos
        { 
            get { return this.oDyn.get_bProp("IsInternalPos"); }
            set { this.oDyn.set_Prop("IsInternalPos", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool IsInternalPosSpecified
        {
            // Flag or key, so assigning IsInternalPos = false can still be serialized.
            get { return this.oDyn.get_bProp("IsInternalPosSpecified") || this.oDyn.bPropExists("IsInternalPos"); }
            set { this.oDyn.set_Prop("IsInternalPosSpecified", value); }
        }
        public string Devices
        {
            get { return this.oDyn.get_sProp("Devices"); }
            set { this.oDyn.set_Prop("Devices", value); }
        }
        [System.Xml.Serialization.XmlIgnore]
        public bool DevicesSpecified
        {
            // Flag or key for the Devices string.
            get { return this.oDyn.get_bProp("DevicesSpecified") || this.oDyn.bPropExists("Devices"); }
            set { this.oDyn.set_Prop("DevicesSpecified", value); }
        }
        public List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute> Attributes
        {
            get
            {
                // Lazy creation as in Order.Attributes; each position keeps its own list under its
                // own oDyn store.
                if (this.oDyn.get_oProp("Attributes") == null)
                {
                    this.oDyn.set_Prop("Attributes", new List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute>());
                }
                return (List<dorrador.BusinessTasks.Base.SoapAPI.DataTypes.Attribute>)this.oDyn.get_oProp("Attributes");
            }
            set { this.oDyn.set_Prop("Attributes", value); }
        }
        /// <summary>
        /// Kept for XmlSerializer, which needs a parameterless constructor to build positions while
        /// reading.
        /// </summary>
        public OrderPosition() { }
        /// <summary>
        /// Sets only the product number, quantity and price through their setters. For example, new
        /// OrderPosition("A1", 2m, 9.50m) leaves every other key unwritten, so companions like
        /// TaxKeySpecified depend on their flags alone.
        /// </summary>
        public OrderPosition(string sProductNumber, decimal cQuantity, decimal cPrice)
        {
            this.ProductNumber = sProductNumber;
            this.Quantity = cQuantity;
            this.Price = cPrice;
        }
    }
    /// <summary>
    /// Describes one payment condition by ID and text, with WebshopDefault and InActive flags. It
    /// has no Specified companions, so all four values are written.
    /// </summary>
    public class PaymentCondition : TypedObject
    {
        public int ConditionID
        {
            get { return this.oDyn.get_lProp("ConditionID"); }
            set { this.oDyn.set_Prop("ConditionID", value); }
        }
        public string ConditionDesc
        {
            get { return this.oDyn.get_sProp("ConditionDesc"); }
            set { this.oDyn.set_Prop("ConditionDesc", value); }
        }
        public bool WebshopDefault
        {
            get { return this.oDyn.get_bProp("WebshopDefault"); }
            set { this.oDyn.set_Prop("WebshopDefault", value); }
        }
        public bool InActive
        {
            get { return this.oDyn.get_bProp("InActive"); }
            set { this.oDyn.set_Prop("InActive", value); }
        }
        /// <summary>
        /// Fills all four properties through their setters, storing each under its key in oDyn.
        /// </summary>
        public PaymentCondition(int lConditionID, string sConditionDesc, bool bWebshopDefault, bool bInActive)
        {
            this.ConditionID = lConditionID;
            this.ConditionDesc = sConditionDesc;
            this.WebshopDefault = bWebshopDefault;
            this.InActive = bInActive;
        }
        /// <summary>
        /// Parameterless constructor for XmlSerializer, leaving every key unwritten.
        /// </summary>
        public PaymentCondition() {}
    }
    /// <summary>
    /// Describes a price list by ID, text, currency and validity range. Here PriceType is a bool,
    /// not the wfEnumPriceType that Order.PriceType uses, so the two cannot be assigned to each
    /// other directly.
    /// </summary>
    public class PriceList : TypedObject
    {
        public int PriceListID
        {
            get { return this.oDyn.get_lProp("PriceListID"); }
            set { this.oDyn.set_Prop("PriceListID", value); }
        }
        public string PriceListDesc
        {
            get { return this.oDyn.get_sProp("PriceListDesc"); }
            set { this.oDyn.set_Prop("PriceListDesc", value); }
        }
        public bool PriceType
        {
            get { return this.oDyn.get_bProp("PriceType"); }
            set { this.oDyn.set_Prop("PriceType", value); }
        }
        public string CurrUnit
        {
            get { return this.oDyn.get_sProp("CurrUnit"); }
            set { this.oDyn.set_Prop("CurrUnit", value); }
        }
        public bool InActive
        {
            get { return this.oDyn.get_bProp("InActive"); }
            set { this.oDyn.set_Prop("InActive", value); }
        }
        public DateTime ValidFrom
        {
            // ValidFrom and ValidTo have no Specified companions, so both dates are written on
            // every pass, whatever get_dtProp returns for a key that was never set.
            get { return this.oDyn.get_dtProp("ValidFrom"); }
            set { this.oDyn.set_Prop("ValidFrom", value); }
        }
        public DateTime ValidTo
        {
            get { return this.oDyn.get_dtProp("ValidTo"); }
            set { this.oDyn.set_Prop("ValidTo", value); }
        }
    }
}
