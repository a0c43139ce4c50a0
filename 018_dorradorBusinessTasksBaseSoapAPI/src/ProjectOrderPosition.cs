/*
 * Describes an order position tied to a project. It carries the project, product and order IDs it
 * refers to, a quantity, two price values, a description and two calculation booleans, each stored
 * under its own key in the inherited oDyn store. Every property pairs with an XmlIgnore'd
 * Specified flag that XmlSerializer checks before writing the element. The flag getter returns
 * true when the flag was set or when the value's key exists, so callers only need to assign the
 * values they want sent.
 */
using System.Xml.Serialization;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ProjectOrderPosition : TypedObject
    {


        public int ProjectOrderPosID
        {
            get { return oDyn.get_lProp("ProjectOrderPosID", 0); }
            set { oDyn.set_Prop("ProjectOrderPosID", value); }
        }
        /// <summary>
        /// Setting this flag to false does not hide an assigned ID, because the key-existence test
        /// still makes the getter return true. Clearing a flag has an effect only while the value
        /// itself was never set.
        /// </summary>
        [XmlIgnore]
        public bool ProjectOrderPosIDSpecified
        {
            get { return oDyn.get_bProp("ProjectOrderPosIDSpecified", false) || oDyn.bPropExists("ProjectOrderPosID"); }
            set { oDyn.set_Prop("ProjectOrderPosIDSpecified", value); }
        }


        public int ProjectID
        {
            get { return oDyn.get_lProp("ProjectID", 0); }
            set { oDyn.set_Prop("ProjectID", value); }
        }
        [XmlIgnore]
        public bool ProjectIDSpecified
        {
            get { return oDyn.get_bProp("ProjectIDSpecified", false) || oDyn.bPropExists("ProjectID"); }
            set { oDyn.set_Prop("ProjectIDSpecified", value); }
        }


        public int ProductID
        {
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
        }
        [XmlIgnore]
        public bool ProductIDSpecified
        {
            get { return oDyn.get_bProp("ProductIDSpecified", false) || oDyn.bPropExists("ProductID"); }
            set { oDyn.set_Prop("ProductIDSpecified", value); }
        }


        public decimal Quantity
        {
            // Quantity and both prices are decimals read via get_cProp with decimal.Zero as the
            // fallback. An unset quantity reads 0, and its Specified flag is what separates it
            // from an explicit 0.
            get { return oDyn.get_cProp("Quantity", decimal.Zero); }
            set { oDyn.set_Prop("Quantity", value); }
        }
        [XmlIgnore]
        public bool QuantitySpecified
        {
            get { return oDyn.get_bProp("QuantitySpecified", false) || oDyn.bPropExists("Quantity"); }
            set { oDyn.set_Prop("QuantitySpecified", value); }
        }


        public decimal Price
        {
            get { return oDyn.get_cProp("Price", decimal.Zero); }
            set { oDyn.set_Prop("Price", value); }
        }
        [XmlIgnore]
        public bool PriceSpecified
        {
            get { return oDyn.get_bProp("PriceSpecified", false) || oDyn.bPropExists("Price"); }
            set { oDyn.set_Prop("PriceSpecified", value); }
        }


        public decimal ValuationPrice
        {
            get { return oDyn.get_cProp("ValuationPrice", decimal.Zero); }
            set { oDyn.set_Prop("ValuationPrice", value); }
        }
        [XmlIgnore]
        public bool ValuationPriceSpecified
        {
            get { return oDyn.get_bProp("ValuationPriceSpecified", false) || oDyn.bPropExists("ValuationPrice"); }
            set { oDyn.set_Prop("ValuationPriceSpecified", value); }
        }


        public string ProjectOrderPosDesc
        {
            get { return oDyn.get_sProp("ProjectOrderPosDesc", ""); }
            set { oDyn.set_Prop("ProjectOrderPosDesc", value); }
        }
        [XmlIgnore]
        public bool ProjectOrderPosDescSpecified
        {
            get { return oDyn.get_bProp("ProjectOrderPosDescSpecified", false) || oDyn.bPropExists("ProjectOrderPosDesc"); }
            set { oDyn.set_Prop("ProjectOrderPosDescSpecified", value); }
        }


        public bool UseInCalc
        {
            // The getter falls back to false, so an unset UseInCalc cannot be told from false by
            // its value alone. UseInCalcSpecified makes the difference visible, and
            // IsCalculatedSpecified does the same for IsCalculated.
            get { return oDyn.get_bProp("UseInCalc", false); }
            set { oDyn.set_Prop("UseInCalc", value); }
        }
        [XmlIgnore]
        public bool UseInCalcSpecified
        {
            get { return oDyn.get_bProp("UseInCalcSpecified", false) || oDyn.bPropExists("UseInCalc"); }
            set { oDyn.set_Prop("UseInCalcSpecified", value); }
        }


        public bool IsCalculated
        {
            get { return oDyn.get_bProp("IsCalculated", false); }
            set { oDyn.set_Prop("IsCalculated", value); }
        }
        [XmlIgnore]
        public bool IsCalculatedSpecified
        {
            get { return oDyn.get_bProp("IsCalculatedSpecified", false) || oDyn.bPropExists("IsCalculated"); }
            set { oDyn.set_Prop("IsCalculatedSpecified", value); }
        }


        public int OrderID
        {
            // OrderID falls back to 0 when unset. As with ProjectID and ProductID, check
            // OrderIDSpecified rather than testing for 0.
            get { return oDyn.get_lProp("OrderID", 0); }
            set { oDyn.set_Prop("OrderID", value); }
        }
        [XmlIgnore]
        public bool OrderIDSpecified
        {
            get { return oDyn.get_bProp("OrderIDSpecified", false) || oDyn.bPropExists("OrderID"); }
            set { oDyn.set_Prop("OrderIDSpecified", value); }
        }


    }
}
