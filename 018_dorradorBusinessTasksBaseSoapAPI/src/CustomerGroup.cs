/*
 * Holds one customer group name, stored under its key in the inherited oDyn store.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class CustomerGroup : TypedObject
    {
        public string CustomerGroupName
        {
            get { return oDyn.get_sProp("CustomerGroupName", ""); }
            set { oDyn.set_Prop("CustomerGroupName", value); }
        }
    }
}
