/*
 * Describes one position of a component by its ID, ComponentID and ParentID, a reference key and
 * version, quantity, units, decimal counts and flags. Every property is a keyed entry in the
 * inherited oDyn store, and each getter passes a default of 0, empty string or false. The integer
 * constructor sets ComponentID after InitVar, so a new position carries its component ID from the
 * start.
 */
using dorrador.Sys.Tools;
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class ComponentPos : TypedObject
    {
        /// <summary>
        /// Numbering starts at 1, so no member has the value 0. ComponentPosType casts whatever
        /// integer glCInt yields, and in C# a number outside 1 and 2 still casts without error.
        /// </summary>
        public enum wfEnumComponentPosType
        {
            Artikel	   = 1,
            Baugruppe  = 2   
        }


        public int ComponentPosID
        {
            get { return oDyn.get_lProp("ComponentPosID", 0); }
            set { oDyn.set_Prop("ComponentPosID", value); }
        }


        public int ComponentID
        {
            get { return oDyn.get_lProp("ComponentID", 0); }
            set { oDyn.set_Prop("ComponentID", value); }
        }


        public int ParentID
        {
            get { return oDyn.get_lProp("ParentID", 0); }
            set { oDyn.set_Prop("ParentID", value); }
        }


        public wfEnumComponentPosType ComponentPosType
        {
            // Uses the same conversion as Component.Status: the stored object goes through glCInt
            // to an int and is then cast to the enum type.
            get { return (wfEnumComponentPosType)DataTypeFunctions.glCInt(oDyn.get_oProp("ComponentPosType", null)); }
            set { oDyn.set_Prop("ComponentPosType", value); }
        }


        public int PosIndex
        {
            get { return oDyn.get_lProp("PosIndex", 0); }
            set { oDyn.set_Prop("PosIndex", value); }
        }


        public int ReferenceKeyID
        {
            get { return oDyn.get_lProp("ReferenceKeyID", 0); }
            set { oDyn.set_Prop("ReferenceKeyID", value); }
        }


        public int ReferenceKeyVersionID
        {
            get { return oDyn.get_lProp("ReferenceKeyVersionID", 0); }
            set { oDyn.set_Prop("ReferenceKeyVersionID", value); }
        }


        public bool ReferenceIsFixed
        {
            get { return oDyn.get_bProp("ReferenceIsFixed", false); }
            set { oDyn.set_Prop("ReferenceIsFixed", value); }
        }


        public string DescriptionText
        {
            get { return oDyn.get_sProp("DescriptionText", ""); }
            set { oDyn.set_Prop("DescriptionText", value); }
        }


        public string BaseUnit
        {
            get { return oDyn.get_sProp("BaseUnit", ""); }
            set { oDyn.set_Prop("BaseUnit", value); }
        }


        public string ComponentPosUnit
        {
            get { return oDyn.get_sProp("ComponentPosUnit", ""); }
            set { oDyn.set_Prop("ComponentPosUnit", value); }
        }


        public int ComponentPosDecimals
        {
            get { return oDyn.get_lProp("ComponentPosDecimals", 0); }
            set { oDyn.set_Prop("ComponentPosDecimals", value); }
        }


        /// <summary>
        /// Held as a decimal with a 0 fallback. ComponentPosDecimals and BaseDecimals are separate
        /// integers stored beside it and are not applied here.
        /// </summary>
        public decimal Quantity
        {
            get { return oDyn.get_cProp("Quantity", 0); }
            set { oDyn.set_Prop("Quantity", value); }
        }


        public int BaseDecimals
        {
            get { return oDyn.get_lProp("BaseDecimals", 0); }
            set { oDyn.set_Prop("BaseDecimals", value); }
        }


        /// <summary>
        /// This is an integer here, while ProductSupplierInformation keeps a property of the same
        /// name as a Boolean.
        /// </summary>
        public int ExternalProduction
        {
            get { return oDyn.get_lProp("ExternalProduction", 0); }
            set { oDyn.set_Prop("ExternalProduction", value); }
        }


        public bool IsPrintable
        {
            get { return oDyn.get_bProp("IsPrintable", false); }
            set { oDyn.set_Prop("IsPrintable", value); }
        }


        private void InitVar()
        {
        }


        public ComponentPos()
        {
            InitVar();
        }


        public ComponentPos(int lComponentID)
        {
            InitVar();
            ComponentID = lComponentID;
        }
    }
}
