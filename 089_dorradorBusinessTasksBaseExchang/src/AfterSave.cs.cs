/*
 * Stamps a saved task's change date in the tsTasks table, acting as a handler for the three
 * ISysEvents2 callbacks. Of these, only OnAfter writes anything. It takes the saved Task from the
 * event's object parameter and sets ChangeDate to the current time on the row matching its TaskID,
 * unless the task's member has NoChangeDateUpdate set.
 */
using System;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks;
using dorrador.BusinessTasks.Base.General;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    public sealed class TaskSave : ISysEvents2
    {
        #region ISysEvents2 Members

        public void OnInfo(
            ClientInfo oClientInfo,
            string sPublisher,
            string sEventName,
            string sParams,
            object oParam,
            ref string sMsg)
        {
        }

        public void OnBefore(
            ClientInfo oClientInfo,
            string sPublisher,
            string sEventName,
            string sParams,
            object oParam,
            ref bool bCancel,
            ref string sMsg)
        {
            int iConstantID = DataTypeFunctions.glCInt(sParams);
        }

        public void OnAfter(
            ClientInfo oClientInfo,
            string sPublisher,
            string sEventName,
            string sParams,
            object oParam,
            ref bool bError,
            ref string sMsg)
        {
            // The object parameter must be a Task, or the cast throws before any database update
            // happens.
            Task oTask = (Task)oParam;
            // NoChangeDateUpdate is read with false as the default, so the date is written unless
            // the flag is true; TaskID is read with a default of 0.
            if (!oTask.oMember.get_bProp("NoChangeDateUpdate", false))
                DataMethods2.glDBUpdate(oClientInfo, "tsTasks", "ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now), "TaskID=" + oTask.oMember.get_lProp("TaskID", 0));
        }

        #endregion
    }
}
