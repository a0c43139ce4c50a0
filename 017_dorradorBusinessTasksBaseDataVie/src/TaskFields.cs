/*
 * Supplies the Tasks data view's field TaskDueDateDayMonth as the formatted text of the task's due
 * date. When that field is used, OnBefore adds the date columns Tasks_TaskDate and
 * Tasks_TaskDueDate to the query. OnAfter writes the short-date form of Tasks_TaskDueDate into
 * Tasks_TaskDueDateDayMonth for every row.
 */
using System.Data;

using dorrador.Sys;

using dorrador.Sys.Data;
using dorrador.Sys.DataViews;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;

using StringFunctions = dorrador.Sys.Tools.StringFunctions;

namespace dorrador.BusinessTasks.Base.DataView.DataViews
{
    using DataView = dorrador.Sys.DataViews.DataView;

    public class TaskFields : ISysEvents2
    {
        public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
        {
        }

        public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            bool bFound = false;
            foreach (DataViewTable oDataViewTable in oDataView.DataViewTables)
            {
                if (oDataViewTable.sDataViewName == "Tasks")
                    bFound = true;
            }
            // Without a Tasks table the method returns without setting bCancel or sMsg.
            if (!bFound)
            {
                return;
            }

            bool bDay = false;
                bool bDayDiff = false;
            // Both flags are set by the same field name, TaskDueDateDayMonth, so either both date
            // columns are added or neither is.
            foreach (DataViewField f in oDataView.DataViewFields)
            {
                if (f.sFieldName == "TaskDueDateDayMonth")
                    bDay = true;
                if (f.sFieldName == "TaskDueDateDayMonth")
                    bDayDiff = true;
            }

            if (bDay) oDataView.bAddDataFields(oClientInfo, "Tasks_TaskDate");
            if (bDayDiff) oDataView.bAddDataFields(oClientInfo, "Tasks_TaskDueDate");
        }

        public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
        {
            DataView oDataView = (DataView)oParam;

            if (oDataView.rsData == null)
            {
                sMsg = "wfBaseDataViews.TaskFields: Error rsData is nothing";
                oClientInfo.LogSysEvent(sMsg);
                bError = true;
                return;
            }

            bool bFound = false;

            foreach (Field f in oDataView.rsData.Fields)
            {
                if (f.Name == "Tasks_TaskDueDateDayMonth")
                    bFound = true;
            }

            // Recordsets without the target column are returned as they are.
            if (!bFound) return;

            while (!oDataView.rsData.EOF)
            {
                // This line needs Tasks_TaskDueDate in the recordset, and OnBefore adds it when
                // the view uses TaskDueDateDayMonth.
                oDataView.rsData.get_Item("Tasks_TaskDueDateDayMonth").Value = DataTypeFunctions.gsFormatDate(
                    oDataView.rsData.get_Item("Tasks_TaskDueDate").dtValue, DataTypeFunctions.wfEnumDateFormats.wfDateFormatShortDate);

                oDataView.rsData.MoveNext();
            }

            // Rewinds so that the next reader starts at the first row.
            oDataView.rsData.MoveFirst();

            bError = false;
            sMsg = "";

        }
    }
}
