/*
 * A purchase order with header data, a supplier, a delivery address, line positions and
 * attributes, with each property kept in the inherited oDyn store under its own name. Supplier,
 * DeliveryAddress, PurchaseOrderPositions and Attributes are created on first read and stored
 * back, so callers can fill them in place without assigning first. ContactID, the sums and
 * PriceType pair with XxxSpecified flags that read true either when the flag was set or when
 * bPropExists reports the value. The delivery date and completion flags, by contrast, report only
 * what was set on them.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using static dorrador.BusinessTasks.Base.SoapAPI.DataTypes.PublicEnums;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class PurchaseOrder : TypedObject
    {
        public Int32 OrderID
        {
            get { return oDyn.get_lProp("OrderID"); }
            set { oDyn.set_Prop("OrderID", value); }
        }

        public String OrderNumber
        {
            get { return oDyn.get_sProp("OrderNumber"); }
            set { oDyn.set_Prop("OrderNumber", value); }
        }

        /// <summary>
        /// When no Supplier is held, the getter stores a new empty one and then reads it back. Two
        /// reads therefore return the same instance, and nested assignments made through this
        /// getter persist.
        /// </summary>
        public Supplier Supplier
        {
            get
            {
                // Any read, including one that only inspects the value, adds a Supplier entry to
                // oDyn. Assigning null is undone by the next read, which stores a fresh empty
                // instance.
                if (oDyn.get_oProp("Supplier") == null)
                    oDyn.set_Prop("Supplier", new Supplier());
                return (Supplier)oDyn.get_oProp("Supplier");
            }
            set { oDyn.set_Prop("Supplier", value); }
        }

        /// <summary>
        /// Same lazy pattern as Supplier: after any read, DeliveryAddress is never null.
        /// </summary>
        public Address DeliveryAddress
        {
            get
            {
                if (oDyn.get_oProp("DeliveryAddress") == null)
                    oDyn.set_Prop("DeliveryAddress", new Address());
                return (Address)oDyn.get_oProp("DeliveryAddress");
            }
            set { oDyn.set_Prop("DeliveryAddress", value); }
        }

        public String Matchcode
        {
            get { return oDyn.get_sProp("Matchcode"); }
            set { oDyn.set_Prop("Matchcode", value); }
        }

        public String Language
        {
            get { return oDyn.get_sProp("Language"); }
            set { oDyn.set_Prop("Language", value); }
        }

        public Int32 ContactID
        {
            get { return oDyn.get_lProp("ContactID"); }
            set { oDyn.set_Prop("ContactID", value); }
        }

        [XmlIgnore]
        public bool ContactIDSpecified
        {
            // Because of the OR, setting ContactIDSpecified = false cannot hide ContactID once
            // bPropExists reports it, and assigning ContactID is enough to raise the flag.
            get { return oDyn.get_bProp("ContactIDSpecified") || oDyn.bPropExists("ContactID"); }
            set { oDyn.set_Prop("ContactIDSpecified", value); }
        }

        public string CurrUnit
        {
            get { return oDyn.get_sProp("CurrUnit"); }
            set { oDyn.set_Prop("CurrUnit", value); }
        }

        /// <summary>
        /// PaymentConditionID has no Specified flag here, unlike in OpenItemDebtMainCondition, so
        /// the serializer always writes it, even when it was never set.
        /// </summary>
        public Int32 PaymentConditionID
        {
            get { return oDyn.get_lProp("PaymentConditionID"); }
            set { oDyn.set_Prop("PaymentConditionID", value); }
        }

        public string ShipmentCondition
        {
            get { return oDyn.get_sProp("ShipmentCondition"); }
            set { oDyn.set_Prop("ShipmentCondition", value); }
        }

        public string DeliveryCondition
        {
            get { return oDyn.get_sProp("DeliveryCondition"); }
            set { oDyn.set_Prop("DeliveryCondition", value); }
        }

        /// <summary>
        /// OrderDate has no flag, so it is always written; an unset read uses the 0001-01-01
        /// argument, which equals DateTime.MinValue.
        /// </summary>
        public DateTime OrderDate
        {
            get { return oDyn.get_dtProp("OrderDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("OrderDate", value); }
        }

        public Int32 OrderTypeID
        {
            get { return oDyn.get_lProp("OrderTypeID"); }
            set { oDyn.set_Prop("OrderTypeID", value); }
        }

        public string OrderTypeInitials
        {
            get { return oDyn.get_sProp("OrderTypeInitials"); }
            set { oDyn.set_Prop("OrderTypeInitials", value); }
        }

        public string OrderTypeDesc
        {
            get { return oDyn.get_sProp("OrderTypeDesc"); }
            set { oDyn.set_Prop("OrderTypeDesc", value); }
        }

        public Int32 DefaultWarehouse
        {
            get { return oDyn.get_lProp("DefaultWarehouse"); }
            set { oDyn.set_Prop("DefaultWarehouse", value); }
        }

        public Int32 ManualOrderStateID
        {
            get { return oDyn.get_lProp("ManualOrderStateID"); }
            set { oDyn.set_Prop("ManualOrderStateID", value); }
        }

        public string ManualOrderStateDesc
        {
            get { return oDyn.get_sProp("ManualOrderStateDesc"); }
            set { oDyn.set_Prop("ManualOrderStateDesc", value); }
        }

        public Int32 ReferenceOrderID
        {
            get { return oDyn.get_lProp("ReferenceOrderID"); }
            set { oDyn.set_Prop("ReferenceOrderID", value); }
        }

        public string ReferenceOrderNumber
        {
            get { return oDyn.get_sProp("ReferenceOrderNumber"); }
            set { oDyn.set_Prop("ReferenceOrderNumber", value); }
        }

        public string ReferenceSign
        {
            get { return oDyn.get_sProp("ReferenceSign"); }
            set { oDyn.set_Prop("ReferenceSign", value); }
        }

        public Int32 DivisionNr
        {
            get { return oDyn.get_lProp("DivisionNr"); }
            set { oDyn.set_Prop("DivisionNr", value); }
        }

        public String UserInitials
        {
            get { return oDyn.get_sProp("UserInitials"); }
            set { oDyn.set_Prop("UserInitials", value); }
        }

        public bool IsTest
        {
            get { return oDyn.get_bProp("IsTest"); }
            set { oDyn.set_Prop("IsTest", value); }
        }

        public bool RecalcPos
        {
            get { return oDyn.get_bProp("RecalcPos"); }
            set { oDyn.set_Prop("RecalcPos", value); }
        }

        /// <summary>
        /// The first read stores an empty list, so callers can Add PurchaseOrderPosition items
        /// directly. Assigning a list replaces the stored one, and assigning null is undone by the
        /// next read.
        /// </summary>
        public List<PurchaseOrderPosition> PurchaseOrderPositions
        {
            get
            {
                if (oDyn.get_oProp("PurchaseOrderPositions") == null)
                    oDyn.set_Prop("PurchaseOrderPositions", new List<PurchaseOrderPosition>());
                return (List<PurchaseOrderPosition>)oDyn.get_oProp("PurchaseOrderPositions");
            }
            set { oDyn.set_Prop("PurchaseOrderPositions", value); }
        }

        /// <summary>
        /// Same lazy pattern for the attribute list; after any read, Attributes is never null.
        /// </summary>
        public List<Attribute> Attributes
        {
            get
            {
                if (oDyn.get_oProp("Attributes") == null)
                    oDyn.set_Prop("Attributes", new List<Attribute>());
                return (List<Attribute>)oDyn.get_oProp("Attributes");
            }
            set { oDyn.set_Prop("Attributes", value); }
        }

        public DateTime DeliveryDate
        {
            get { return oDyn.get_dtProp("DeliveryDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("DeliveryDate", value); }
        }

        /// <summary>
        /// DeliveryDateSpecified reads only its own flag, so assigning DeliveryDate alone does not
        /// mark it as specified; set the flag as well.
        /// </summary>
        [XmlIgnore]
        public bool DeliveryDateSpecified
        {
            get { return oDyn.get_bProp("DeliveryDateSpecified"); }
            set { oDyn.set_Prop("DeliveryDateSpecified", value); }
        }

        public string ReferenceText
        {
            get { return oDyn.get_sProp("ReferenceText"); }
            set { oDyn.set_Prop("ReferenceText", value); }
        }

        public string MemoText
        {
            get { return oDyn.get_sProp("MemoText"); }
            set { oDyn.set_Prop("MemoText", value); }
        }

        /// <summary>
        /// OrderCompleted1 and OrderCompleted are separate keys, each with its own flag. Neither is
        /// derived from the other or from the positions' completion values.
        /// </summary>
        public bool OrderCompleted1
        {
            get { return oDyn.get_bProp("OrderCompleted1"); }
            set { oDyn.set_Prop("OrderCompleted1", value); }
        }

        [XmlIgnore]
        public bool OrderCompleted1Specified
        {
            get { return oDyn.get_bProp("OrderCompleted1Specified"); }
            set { oDyn.set_Prop("OrderCompleted1Specified", value); }
        }

        public bool OrderCompleted
        {
            get { return oDyn.get_bProp("OrderCompleted"); }
            set { oDyn.set_Prop("OrderCompleted", value); }
        }

        [XmlIgnore]
        public bool OrderCompletedSpecified
        {
            get { return oDyn.get_bProp("OrderCompletedSpecified"); }
            set { oDyn.set_Prop("OrderCompletedSpecified", value); }
        }

        public Decimal OrderSum
        {
            get { return oDyn.get_cProp("OrderSum"); }
            set { oDyn.set_Prop("OrderSum", value); }
        }

        [XmlIgnore]
        public bool OrderSumSpecified
        {
            // Like ContactIDSpecified, this flag and those for OrderSumGross, TaxSum, PriceType
            // and WeightSum read true once bPropExists reports the value. A sum assigned anywhere
            // is then treated as specified without touching its flag.
            get { return oDyn.get_bProp("OrderSumSpecified") || oDyn.bPropExists("OrderSum"); }
            set { oDyn.set_Prop("OrderSumSpecified", value); }
        }

        public Decimal OrderSumGross
        {
            get { return oDyn.get_cProp("OrderSumGross"); }
            set { oDyn.set_Prop("OrderSumGross", value); }
        }

        [XmlIgnore]
        public bool OrderSumGrossSpecified
        {
            get { return oDyn.get_bProp("OrderSumGrossSpecified") || oDyn.bPropExists("OrderSumGross"); }
            set { oDyn.set_Prop("OrderSumGrossSpecified", value); }
        }

        public Decimal TaxSum
        {
            get { return oDyn.get_cProp("TaxSum"); }
            set { oDyn.set_Prop("TaxSum", value); }
        }

        [XmlIgnore]
        public bool TaxSumSpecified
        {
            get { return oDyn.get_bProp("TaxSumSpecified") || oDyn.bPropExists("TaxSum"); }
            set { oDyn.set_Prop("TaxSumSpecified", value); }
        }

        public wfEnumPriceType PriceType
        {
            // The stored value is read as an integer and cast to wfEnumPriceType. A number with no
            // matching enum member still casts without error and yields an unnamed enum value.
            get { return (wfEnumPriceType)oDyn.get_lProp("PriceType"); }
            set { oDyn.set_Prop("PriceType", value); }
        }

        [XmlIgnore]
        public bool PriceTypeSpecified
        {
            get { return oDyn.get_bProp("PriceTypeSpecified") || oDyn.bPropExists("PriceType"); }
            set { oDyn.set_Prop("PriceTypeSpecified", value); }
        }

        public Decimal WeightSum
        {
            get { return oDyn.get_cProp("WeightSum"); }
            set { oDyn.set_Prop("WeightSum", value); }
        }

        [XmlIgnore]
        public bool WeightSumSpecified
        {
            get { return oDyn.get_bProp("WeightSumSpecified") || oDyn.bPropExists("WeightSum"); }
            set { oDyn.set_Prop("WeightSumSpecified", value); }
        }

    }

}
