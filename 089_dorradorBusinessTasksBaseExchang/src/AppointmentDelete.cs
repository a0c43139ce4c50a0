/*
 * Before a task is deleted, marks its Exchange appointment for deletion. If the task is the first
 * task of a series, the other tasks of that series are marked as well. This runs in OnBefore,
 * while the task and series rows can still be read. Nothing happens when no calendar connection
 * exists.
 */
using System;
using System.Linq;
//
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
//
using dorrador.BusinessTasks.Base.ExchangeConnector;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
    #region ** AppointmentDelete
    public sealed class AppointmentDelete : ISysEvents2
    {
        #region - OnInfo

        public void OnInfo(ClientInfo oClientInfo, String sPublisher, String sEventName, String sParams, Object oParam, ref String sMsg)
        {
        }
        #endregion

        #region - OnBefore

        public void OnBefore(ClientInfo oClientInfo, String sPublisher, String sEventName, String sParams, Object oParam, ref Boolean bCancel, ref String sMsg)
        {
            // if no exchange-connections with appointments exist, exit functions
            if (!ExchangeMethods.gbHasCalendarConnections(oClientInfo))
                return;

            // sParams carries the task ID.
            int lTaskID = DataTypeFunctions.glCInt(sParams);

            // Mark for deleting appointment from Exchange
            AppointmentMethods.gbMarkForDeleting(oClientInfo, lTaskID);

            // Loop through series tasks
            int lTaskSeriesID = DataMethods.glGetDBValue(oClientInfo, "TaskSeriesID", "tsTasks", "TaskID=" + lTaskID, 0, wfEnumDataSources.wfDataSourceData);

            if (lTaskSeriesID > 0)
            {
                // tsTaskSeries stores the series' first TaskID.
                int lFirstTask = DataMethods.glGetDBValue(oClientInfo, "TaskID", "tsTaskSeries", "TaskSeriesID=" + lTaskSeriesID, 0, wfEnumDataSources.wfDataSourceData);

                // Only deleting the first task cascades. For example, in series 7 with first task
                // 100, deleting 100 marks 100 and every other task of series 7, but deleting 101
                // marks only 101.
                if (lFirstTask == lTaskID)
                {
                    // Loop through datatable with remaining Appointments
                    string sWhere = "TaskSeriesID=" + lTaskSeriesID + " AND TaskID<>" + lTaskID;

                    Recordset rsTasks = DataMethods.grsGetDBRecordset(oClientInfo, 
                                                                      "TaskID", "tsTasks", 
                                                                      sWhere, "", "", wfEnumDataSources.wfDataSourceData);

                    // Marks each remaining task of the series in turn. An empty recordset marks
                    // nothing more.
                    while (!rsTasks.EOF)
                    {
                        AppointmentMethods.gbMarkForDeleting(oClientInfo, rsTasks["TaskID"].lValue);
                        rsTasks.MoveNext();
                    }
                }
            }
        }
        #endregion

        #region - OnAfter
        public void OnAfter(ClientInfo oClientInfo, String sPublisher, String sEventName, String sParams, Object oParam, ref Boolean bError, ref String sMsg)
        {
        }
        #endregion
    }
    #endregion
}
