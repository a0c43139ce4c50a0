/*
 * Extends Document with a position ID and two flags, Master and Detail, all stored in the oDyn
 * bag.
 */
namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class WebshopProductDocument : Document
    {
        public int PosID
        {
            get
            {
                return oDyn.get_lProp("PosID", 0);
            }
            set
            {
                oDyn.set_Prop("PosID", value);
            }
        }

        /// <summary>
        /// Master and Detail are stored independently, and nothing here stops both being true or
        /// both being false. Both read false when unset.
        /// </summary>
        public bool Master
        {
            get
            {
                return oDyn.get_bProp("Master", false);
            }
            set
            {
                oDyn.set_Prop("Master", value);
            }
        }

        public bool Detail
        {
            get
            {
                return oDyn.get_bProp("Detail", false);
            }
            set
            {
                oDyn.set_Prop("Detail", value);
            }
        }
    }
}
