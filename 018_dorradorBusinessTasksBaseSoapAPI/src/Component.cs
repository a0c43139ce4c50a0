/*
 * Describes a component of a product together with its positions, and keeps every property as a
 * keyed entry in the inherited oDyn store. Both constructors run InitVar first, so
 * AppendComponentPos is stored explicitly as false. The ProductID constructor then records the
 * owning product. ComponentPositions creates its list on first read, so callers can add
 * ComponentPos items without assigning a list first.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class Component : TypedObject
    {
        public Int32 ComponentID
        {
            get { return oDyn.get_lProp("ComponentID", 0); }
            set { oDyn.set_Prop("ComponentID", value); }
        }

        public Int32 ProductID
        {
            get { return oDyn.get_lProp("ProductID", 0); }
            set { oDyn.set_Prop("ProductID", value); }
        }

        public Int32 VersionID
        {
            get { return oDyn.get_lProp("VersionID", 0); }
            set { oDyn.set_Prop("VersionID", value); }
        }


        public String ComponentNumber
        {
            get { return oDyn.get_sProp("ComponentNumber", ""); }
            set { oDyn.set_Prop("ComponentNumber", value); }
        }


        public String DescriptionText
        {
            get { return oDyn.get_sProp("DescriptionText", ""); }
            set { oDyn.set_Prop("DescriptionText", value); }
        }


        /// <summary>
        /// The stored object is turned into an integer by glCInt and cast to the enum, while the
        /// setter stores the enum value itself.
        /// </summary>
        public wfEnumComponentState Status
        {
            get { return (wfEnumComponentState)DataTypeFunctions.glCInt(oDyn.get_oProp("Status", null)); }
            set { oDyn.set_Prop("Status", value); }
        }


        public String BaseUnit
        {
            get { return oDyn.get_sProp("BaseUnit", ""); }
            set { oDyn.set_Prop("BaseUnit", value); }
        }


        public String ComponentUnit
        {
            get { return oDyn.get_sProp("ComponentUnit", ""); }
            set { oDyn.set_Prop("ComponentUnit", value); }
        }


        public Boolean AppendComponentPos
        {
            get { return oDyn.get_bProp("AppendComponentPos", false); }
            set { oDyn.set_Prop("AppendComponentPos", value); }
        }


        public List<ComponentPos> ComponentPositions
        {
            get
            {
                // Stores a new empty list when none exists and then reads it back, so a caller's
                // Add goes into the list held by oDyn.
                if (oDyn.get_oProp("ComponentPositions", null) == null)
                    oDyn.set_Prop("ComponentPositions", new List<ComponentPos>());

                return (List<ComponentPos>)oDyn.get_oProp("ComponentPositions", null);
            }

            set { oDyn.set_Prop("ComponentPositions", value); }
        }


        private void InitVar()
        {
            AppendComponentPos = false;
        }
        /// <summary>
        /// The values are numbered explicitly because Status converts a stored integer to this
        /// enum, and renumbering would change how saved numbers map.
        /// </summary>
        public enum wfEnumComponentState 
        {
            Entwicklung		 = 0,
            Freigegeben		 = 1,
            Ausgelaufen		 = 2,
            Gesperrt		 = 3,
            Beistellliste	 = 4,
        }


        public Component()
        {
            InitVar();
        }


        public Component(int lProductID)
        {
            InitVar();
            ProductID = lProductID;
        }
    }
}
