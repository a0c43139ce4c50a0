/*
 * Lookup entry for a sales contact topic: an ID, a description and an InActive flag. Each is kept
 * in the inherited oDyn bag, and none has a Specified flag.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class SalesContactTopic : TypedObject
    {


        #region --- Properties ---

        public int TopicID
        {
            get { return oDyn.get_lProp("TopicID"); }
            set { oDyn.set_Prop("TopicID", value); }
        }


        public string TopicDesc
        {
            get { return oDyn.get_sProp("TopicDesc"); }
            set { oDyn.set_Prop("TopicDesc", value); }
        }


        public bool InActive
        {
            get { return oDyn.get_bProp("InActive"); }
            set { oDyn.set_Prop("InActive", value); }
        }


        #endregion





    }
}
