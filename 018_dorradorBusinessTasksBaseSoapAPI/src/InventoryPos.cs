/*
 * Inventory line records whose properties keep no fields of their own: each one reads and writes a
 * value in the inherited oDyn store, under a key string equal to the property name. Integers are
 * read through get_lProp, strings through get_sProp and decimals through get_cProp, and every
 * write goes through set_Prop, so all state for an instance lives in oDyn. InventoryPos describes
 * one counted line at a warehouse and can be built from a product number, quantity and price.
 * StockSessionPos describes one stock movement with separate source and target warehouses. Neither
 * class checks values, and properties can be set in any order.
 */
using System;
using static dorrador.BusinessTasks.Base.SoapAPI.DataTypes.PublicEnums;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class InventoryPos : TypedObject
    {
        /// <summary>
        /// The key string in the getter and the setter must be the same; renaming only one of them
        /// would make reads miss what writes stored.
        /// </summary>
        public int WarehouseID
        {
            get { return oDyn.get_lProp("WarehouseID"); }
            set { oDyn.set_Prop("WarehouseID", value); }
        }

        public string WarehouseDesc
        {
            get { return oDyn.get_sProp("WarehouseDesc"); }
            set { oDyn.set_Prop("WarehouseDesc", value); }
        }

        public int ProductID
        {
            get { return oDyn.get_lProp("ProductID"); }
            set { oDyn.set_Prop("ProductID", value); }
        }

        public String ProductNumber
        {
            get { return oDyn.get_sProp("ProductNumber"); }
            set { oDyn.set_Prop("ProductNumber", value); }
        }

        public int VariantID
        {
            get { return oDyn.get_lProp("VariantID"); }
            set { oDyn.set_Prop("VariantID", value); }
        }

        public string VariantDesc
        {
            get { return oDyn.get_sProp("VariantDesc"); }
            set { oDyn.set_Prop("VariantDesc", value); }
        }

        public string SerialNumbers
        {
            get { return oDyn.get_sProp("SerialNumbers"); }
            set { oDyn.set_Prop("SerialNumbers", value); }
        }

        /// <summary>
        /// Quantity and Price use the decimal accessor get_cProp, while the IDs use the integer
        /// get_lProp; the accessor must match the property type it returns.
        /// </summary>
        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity"); }
            set { oDyn.set_Prop("Quantity", value); }
        }

        public decimal Price
        {
            get { return oDyn.get_cProp("Price"); }
            set { oDyn.set_Prop("Price", value); }
        }

        /// <summary>
        /// Declaring the three-argument constructor removes the implicit parameterless one, so this
        /// empty constructor keeps default construction available and leaves every key unset.
        /// </summary>
        public InventoryPos()
        {
        }

        /// <summary>
        /// Stores only product number, quantity and price; warehouse, product ID, variant and
        /// serial numbers stay unset until assigned.
        /// </summary>
        public InventoryPos(string sProductNumber, decimal cQuantity, decimal cPrice)
        {
            this.ProductNumber = sProductNumber;
            this.Quantity = cQuantity;
            this.Price = cPrice;
        }
    }

    /// <summary>
    /// One stock movement line. The source and target warehouse each have an ID and a description
    /// of their own, and nothing here ties a description to its ID.
    /// </summary>
    public class StockSessionPos : TypedObject
    {
        public int MovementType
        {
            get { return oDyn.get_lProp("MovementType"); }
            set { oDyn.set_Prop("MovementType", value); }
        }

        public int ProductID
        {
            get { return oDyn.get_lProp("ProductID"); }
            set { oDyn.set_Prop("ProductID", value); }
        }

        public String ProductNumber
        {
            get { return oDyn.get_sProp("ProductNumber"); }
            set { oDyn.set_Prop("ProductNumber", value); }
        }

        public int VariantID
        {
            get { return oDyn.get_lProp("VariantID"); }
            set { oDyn.set_Prop("VariantID", value); }
        }

        public string VariantDesc
        {
            get { return oDyn.get_sProp("VariantDesc"); }
            set { oDyn.set_Prop("VariantDesc", value); }
        }

        public string SerialNumbers
        {
            get { return oDyn.get_sProp("SerialNumbers"); }
            set { oDyn.set_Prop("SerialNumbers", value); }
        }

        public int SourceWarehouseID
        {
            get { return oDyn.get_lProp("SourceWarehouseID"); }
            set { oDyn.set_Prop("SourceWarehouseID", value); }
        }

        public string SourceWarehouseDesc
        {
            get { return oDyn.get_sProp("SourceWarehouseDesc"); }
            set { oDyn.set_Prop("SourceWarehouseDesc", value); }
        }

        public int TargetWarehouseID
        {
            get { return oDyn.get_lProp("TargetWarehouseID"); }
            set { oDyn.set_Prop("TargetWarehouseID", value); }
        }

        public string TargetWarehouseDesc
        {
            get { return oDyn.get_sProp("TargetWarehouseDesc"); }
            set { oDyn.set_Prop("TargetWarehouseDesc", value); }
        }

        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity"); }
            set { oDyn.set_Prop("Quantity", value); }
        }

        /// <summary>
        /// Unit and ReferenceInfo are free strings stored as given, with no link to Quantity.
        /// </summary>
        public string Unit
        {
            get { return oDyn.get_sProp("Unit"); }
            set { oDyn.set_Prop("Unit", value); }
        }

        public string ReferenceInfo
        {
            get { return oDyn.get_sProp("ReferenceInfo"); }
            set { oDyn.set_Prop("ReferenceInfo", value); }
        }
    }


}
