/*
 * Lookup entry for a sales contact type: an ID, a description and an InActive flag. Each is kept
 * in the inherited oDyn bag, and none has a Specified flag.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SalesContactType : TypedObject
    {


        #region --- Properties ---

        public int TypeID
        {
            get { return oDyn.get_lProp("TypeID"); }
            set { oDyn.set_Prop("TypeID", value); }
        }


        public string TypeDesc
        {
            get { return oDyn.get_sProp("TypeDesc"); }
            set { oDyn.set_Prop("TypeDesc", value); }
        }
        

        public bool InActive
        {
            get { return oDyn.get_bProp("InActive"); }
            set { oDyn.set_Prop("InActive", value); }
        }
      

        #endregion




    }
}
