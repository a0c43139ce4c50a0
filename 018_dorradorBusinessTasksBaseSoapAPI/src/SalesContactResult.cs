/*
 * Lookup entry for a sales contact result: an ID, a description and an InActive flag. Each is
 * stored in the inherited oDyn bag under its property name, and none has a Specified companion.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SalesContactResult : TypedObject
    {


        #region --- Properties ---

        public int ResultID
        {
            get { return oDyn.get_lProp("ResultID"); }
            set { oDyn.set_Prop("ResultID", value); }
        }


        public string ResultDesc
        {
            get { return oDyn.get_sProp("ResultDesc"); }
            set { oDyn.set_Prop("ResultDesc", value); }
        }


        public bool InActive
        {
            get { return oDyn.get_bProp("InActive"); }
            set { oDyn.set_Prop("InActive", value); }
        }
        


        #endregion





    }


}
