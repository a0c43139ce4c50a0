/*
 * One purchase order line, with each property kept in oDyn under its own name. OrderPosIDSpecified
 * and PosTypeSpecified always read true, so those two values are treated as specified on every
 * line, even when unset. TaxKeySpecified reads true once bPropExists reports a TaxKey, while the
 * completion and delivery date flags report only what was set on them. The three-argument
 * constructor fills product number, quantity and price when building a new line.
 */
using System;
using System.Xml.Serialization;
using static dorrador.BusinessTasks.Base.SoapAPI.DataTypes.PublicEnums;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class PurchaseOrderPosition : TypedObject
    {
        public Int32 OrderPosID
        {
            get { return oDyn.get_lProp("OrderPosID"); }
            set { oDyn.set_Prop("OrderPosID", value); }
        }

        [XmlIgnore]
        public bool OrderPosIDSpecified
        {
            // Returns true whatever was stored, so assigning OrderPosIDSpecified = false writes a
            // key that this getter never reads.
            get { return true; }
            set { oDyn.set_Prop("OrderPosIDSpecified", value); }
        }

        public Int32 PosType
        {
            get { return oDyn.get_lProp("PosType"); }
            set { oDyn.set_Prop("PosType", value); }
        }

        [XmlIgnore]
        public bool PosTypeSpecified
        {
            // Same constant true for PosType: it counts as specified on every line.
            get { return true; }
            set { oDyn.set_Prop("PosTypeSpecified", value); }
        }
        public Int32 ProductID
        {
            get { return oDyn.get_lProp("ProductID"); }
            set { oDyn.set_Prop("ProductID", value); }
        }

        public String ProductNumber
        {
            get { return oDyn.get_sProp("ProductNumber"); }
            set { oDyn.set_Prop("ProductNumber", value); }
        }

        public String Name1
        {
            get { return oDyn.get_sProp("Name1"); }
            set { oDyn.set_Prop("Name1", value); }
        }

        public String Name2
        {
            get { return oDyn.get_sProp("Name2"); }
            set { oDyn.set_Prop("Name2", value); }
        }

        public String PosText
        {
            get { return oDyn.get_sProp("PosText"); }
            set { oDyn.set_Prop("PosText", value); }
        }

        public Int32 VariantID
        {
            get { return oDyn.get_lProp("VariantID"); }
            set { oDyn.set_Prop("VariantID", value); }
        }

        public Decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity"); }
            set { oDyn.set_Prop("Quantity", value); }
        }

        public Decimal Price
        {
            get { return oDyn.get_cProp("Price"); }
            set { oDyn.set_Prop("Price", value); }
        }

        /// <summary>
        /// PriceS and DiscountS are keys separate from Price and Discount; nothing here derives one
        /// pair from the other.
        /// </summary>
        public Decimal PriceS
        {
            get { return oDyn.get_cProp("PriceS"); }
            set { oDyn.set_Prop("PriceS", value); }
        }

        public Decimal Discount
        {
            get { return oDyn.get_cProp("Discount"); }
            set { oDyn.set_Prop("Discount", value); }
        }

        public Decimal DiscountS
        {
            get { return oDyn.get_cProp("DiscountS"); }
            set { oDyn.set_Prop("DiscountS", value); }
        }

        public Int32 TaxKey
        {
            get { return oDyn.get_lProp("TaxKey"); }
            set { oDyn.set_Prop("TaxKey", value); }
        }

        [XmlIgnore]
        public bool TaxKeySpecified
        {
            // Because of the OR, assigning TaxKey raises the flag once bPropExists reports it, and
            // setting the flag false afterwards does not hide it.
            get { return oDyn.get_bProp("TaxKeySpecified") || oDyn.bPropExists("TaxKey"); }
            set { oDyn.set_Prop("TaxKeySpecified", value); }
        }

        public Int32 WarehouseID
        {
            get { return oDyn.get_lProp("WarehouseID"); }
            set { oDyn.set_Prop("WarehouseID", value); }
        }

        /// <summary>
        /// PosCompleted1 and PosCompleted are separate keys, each with a flag that must be set by
        /// hand before the value counts.
        /// </summary>
        public bool PosCompleted1
        {
            get { return oDyn.get_bProp("PosCompleted1"); }
            set { oDyn.set_Prop("PosCompleted1", value); }
        }

        [XmlIgnore]
        public bool PosCompleted1Specified
        {
            get { return oDyn.get_bProp("PosCompleted1Specified"); }
            set { oDyn.set_Prop("PosCompleted1Specified", value); }
        }

        public bool PosCompleted
        {
            get { return oDyn.get_bProp("PosCompleted"); }
            set { oDyn.set_Prop("PosCompleted", value); }
        }

        [XmlIgnore]
        public bool PosCompletedSpecified
        {
            get { return oDyn.get_bProp("PosCompletedSpecified"); }
            set { oDyn.set_Prop("PosCompletedSpecified", value); }
        }

        /// <summary>
        /// DeliveryDateSpecified reads only its own flag, so a delivery date set without it is not
        /// treated as specified.
        /// </summary>
        public DateTime DeliveryDate
        {
            get { return oDyn.get_dtProp("DeliveryDate", DateTime.Parse("0001-01-01")); }
            set { oDyn.set_Prop("DeliveryDate", value); }
        }

        [XmlIgnore]
        public bool DeliveryDateSpecified
        {
            get { return oDyn.get_bProp("DeliveryDateSpecified"); }
            set { oDyn.set_Prop("DeliveryDateSpecified", value); }
        }

        public PurchaseOrderPosition()
        {
        }

        /// <summary>
        /// Stores only product number, quantity and price; OrderPosID and PosType stay unset but
        /// still count as specified, because their flags read true.
        /// </summary>
        public PurchaseOrderPosition(string sProductNumber, Decimal cQuantity, Decimal cPrice)
        {
            ProductNumber = sProductNumber;
            Quantity = cQuantity;
            Price = cPrice;
        }
    }
}
