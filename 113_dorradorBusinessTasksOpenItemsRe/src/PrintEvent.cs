/*
 * Rewrites the form-of-address, prolog and epilog fields of the current recordset row through
 * helper functions before printing. OnBefore works on the "HeaderRS" recordset, using the
 * parameter string as the index. OnAfter acts only after SmartReports' LoadDataSource event with
 * parameters "3;wfReminder", working on "rsData" and indexing by the row's Reminder-ID. OnInfo
 * does nothing.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;


namespace dorrador.BusinessTasks.OpenItems.Reminders
{
    public class PrintEvent : ISysEvents2
    {
        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            // The whole parameter string is converted to an integer and passed as the index to
            // every helper call below.
            int _iDocIndex = DataTypeFunctions.glCInt(sParams);
            var _do = (DynamicObject)oParam;
            var _rsMain = (Recordset)_do.get_oProp("HeaderRS");
            // Stops when the recordset is missing or past its last row.
            if (_rsMain == null || _rsMain.EOF) return;

            _rsMain["GeneralFormOfAddress"].Value = Toolfunctions.gsHandleFormOfAddress(oClientInfo, _iDocIndex, _rsMain["GeneralFormOfAddress"].sValue);
            _rsMain["Prolog"].Value = Toolfunctions.gsReplacePlaceHolders(oClientInfo, _iDocIndex, _rsMain["Prolog"].sValue);
            _rsMain["Epilog"].Value = Toolfunctions.gsReplacePlaceHolders(oClientInfo, _iDocIndex, _rsMain["Epilog"].sValue);
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            if (sPublisher != "SmartReports" || sEventName != "LoadDataSource") return;
            // Both publisher/event and exact parameter text must match, or the data stays
            // unchanged.
            if (sParams != "3;wfReminder") return; 

            var _do = (DynamicObject)oParam;
            var _rsMain = (Recordset)_do.get_oProp("rsData"); // Daten zum Druck
            if (_rsMain.EOF) return;

            // Here the index comes from the row itself, not from sParams.
            int _iReminder = _rsMain["Reminder-ID"].lValue;
            _rsMain["GeneralFormOfAddress"].Value = Toolfunctions.gsHandleFormOfAddress(oClientInfo, _iReminder, _rsMain["GeneralFormOfAddress"].sValue);
            _rsMain["Prolog"].Value = Toolfunctions.gsReplacePlaceHolders(oClientInfo, _iReminder, _rsMain["Prolog"].sValue);
            _rsMain["Epilog"].Value = Toolfunctions.gsReplacePlaceHolders(oClientInfo, _iReminder, _rsMain["Epilog"].sValue);
        }

        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }
    }
}
