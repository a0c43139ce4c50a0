/*
 * Pairs a device state ID with its description, both stored in the inherited oDyn store.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class DeviceState : TypedObject
    {
        public int StateID
        {
            get { return oDyn.get_lProp("StateID", 0); }
            set { oDyn.set_Prop("StateID", value); }
        }

        public string StateDesc
        {
            get { return oDyn.get_sProp("StateDesc", ""); }
            set { oDyn.set_Prop("StateDesc", value); }
        }


        public DeviceState()
        {
        }
        
        /// <summary>
        /// Writes both arguments through the properties, so they end up in oDyn exactly as the
        /// setters store them.
        /// </summary>
        public DeviceState(int lStateID, string sProductTypeDesc)
        {
            StateID = lStateID;
            StateDesc = sProductTypeDesc;
        }
    }
}
