/*
 * Holds a user's initials and name as strings in the inherited oDyn bag under matching keys. The
 * type is marked Serializable and has no Specified flags.
 */
using System;

namespace dorrador.BusinessTasks.Base.SoapAPI.DataTypes
{
    [Serializable()]
    public class User : TypedObject
    {



        #region --- Properties ---

        public string UserInitials
        {
            get { return oDyn.get_sProp("UserInitials"); }
            set { oDyn.set_Prop("UserInitials", value); }
        }

       
        public string UserName
        {
            get { return oDyn.get_sProp("UserName"); }
            set { oDyn.set_Prop("UserName", value); }
        }
      






        #endregion




    }

}
