/*
 * Inventory line result that adds error fields to InventoryPos. ResponseCode is derived rather
 * than stored: it yields "ERROR" when ErrMsg has any characters, and "OK" when ErrMsg is empty.
 */
using static dorrador.BusinessTasks.Base.SoapAPI.DataTypes.PublicEnums;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    public class InventoryPosResult : InventoryPos
    {
        public string ResponseCode
        {
            get
            {
                if (ErrMsg.Length > 0) return "ERROR";
                else return "OK";
            }
            // Assignments are discarded, so ResponseCode always follows ErrMsg.
            set { }
        }

        public string ErrCode
        {
            get { return oDyn.get_sProp("ErrCode"); }
            set { oDyn.set_Prop("ErrCode", value); }
        }

        public string ErrMsg
        {
            get { return oDyn.get_sProp("ErrMsg"); }
            set { oDyn.set_Prop("ErrMsg", value); }
        }

    }

}
