/*
 * Implements the base-update hook without checks or writes. gbBaseUpdate always returns true, so
 * this step never blocks a save.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Xml;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.Updates.Sales
{
    public class ThresholdPriceLists : dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {

        public bool gbBaseUpdate(ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            return true;
        }

    }
}
