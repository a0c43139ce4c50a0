using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// A server process named in tsServerProcesses (BusinessComponent, BusinessTask), run by
    /// ServerProcess in the stages start (open, item list), batches (open, items, close) and close.
    /// </summary>
    public interface IServerProcess
    {
        bool bOpenServerProcess(ClientInfo oClientInfo, string sParams);
        bool bGetItemList(ClientInfo oClientInfo, string sParams, ref string sItemList);
        bool bOpenBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams);
        bool bProcessItem(ClientInfo oClientInfo, string sParams, DynamicObject oParams, string sItemID);
        bool bCloseBatch(ClientInfo oClientInfo, string sParams, DynamicObject oParams);
        bool bCloseServerProcess(ClientInfo oClientInfo, string sParams, bool bCancel);
    }
}
