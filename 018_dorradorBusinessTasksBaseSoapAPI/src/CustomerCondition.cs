/*
 * Groups filter values for a customer query: a customer group, an address group, a customer number
 * and a nested AddressCondition, all kept as keyed entries in the inherited oDyn store.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class CustomerCondition : TypedObject
    {
        public string CustomerGroup
        {
            get { return oDyn.get_sProp("CustomerGroup", ""); }
            set { oDyn.set_Prop("CustomerGroup", value); }
        }

        public string AddressGroup
        {
            get { return oDyn.get_sProp("AddressGroup", ""); }
            set { oDyn.set_Prop("AddressGroup", value); }
    }

        public string CustomerNumber
        {
            get { return oDyn.get_sProp("CustomerNumber", ""); }
            set { oDyn.set_Prop("CustomerNumber", value); }
        }


        /// <summary>
        /// Unlike the list properties elsewhere, nothing is created on read. The getter passes null
        /// as its default and casts whatever comes back.
        /// </summary>
        public AddressCondition AddressCondition
        {
            get { return (AddressCondition)oDyn.get_oProp("AddressCondition", null); }
            set { oDyn.set_Prop("AddressCondition", value); }
        }
    }
}
