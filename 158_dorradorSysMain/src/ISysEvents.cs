using dorrador.Sys.Data;

namespace dorrador.Sys.Main
{
    /// <summary>
    /// Handler of a system event row with ActionType wfSysEventActionTypeDLL: SysEvents creates it
    /// by name (BasicFunctions.CreateObject) and calls the method of the event type.
    /// </summary>
    public interface ISysEvents
    {
        void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg);
        void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg);
        void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg);
    }

    /// <summary>
    /// Handler of a system event row with ActionType wfSysEventActionTypeDLL2: as ISysEvents, with
    /// the object the publisher passes along.
    /// </summary>
    public interface ISysEvents2
    {
        void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg);
        void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg);
        void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg);
    }

    /// <summary>
    /// EventType column of tsSysEvents.
    /// </summary>
    public static class SysEventTypes
    {
        public const short wfSysEventTypeInfo = 0;
        public const short wfSysEventTypeBefore = 1;
        public const short wfSysEventTypeAfter = 2;
    }

    /// <summary>
    /// ActionType column of tsSysEvents: what ActionCommand holds.
    /// </summary>
    public static class SysEventActionTypes
    {
        /// <summary>SQL text; $1, $2 ... are replaced by the ";"-separated parameters.</summary>
        public const int wfSysEventActionTypeSqlScript = 1;
        /// <summary>Stored procedure name, called with sIndex, bResult (out), sMsg (out).</summary>
        public const int wfSysEventActionTypeStoredProc = 2;
        /// <summary>Assembly name; BusinessTaskFullName names an ISysEvents class.</summary>
        public const int wfSysEventActionTypeDLL = 3;
        /// <summary>Assembly name; BusinessTaskFullName names an ISysEvents2 class.</summary>
        public const int wfSysEventActionTypeDLL2 = 4;
    }
}
