using dorrador.Sys.Data;
namespace dorrador.BusinessTasks.Accounting.Main
{
    public class Session { }
    public class SessionPos {
        public DynamicObject oMember;
        public virtual bool bLoad(ClientInfo oClientInfo, int lPosID, bool bWithSub) { return false; }
        public virtual bool bSave(ClientInfo oClientInfo, bool bFinal, bool bWithSub) { return false; }
        public virtual bool bDeleteSplitPos(ClientInfo oClientInfo, int l) { return false; }
        public virtual bool bDeleteCostAccPos(ClientInfo oClientInfo, int l) { return false; }
    }
    public class SessionPosSplit { }
    public class SessionPosCostAcc { }
    public class SessionPosOpenItem { }
    public static class SessionMethods { }
    public static class Balance { }
}
