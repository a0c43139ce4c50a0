/*
 * Reacts to saving an appointment when calendar connections to Exchange exist. Before the save, if
 * the appointment is the task that its task series records, every other task of that series is
 * marked for deleting. After the save, the task's ChangeDate is set to the current time unless the
 * appointment's NoChangeDateUpdate property is set.
 */
using System;

using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.BusinessTasks.Base.General;


namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  public sealed class AppointmentSave : ISysEvents2
  {
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
    {
    }

    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
    {


      if (ExchangeMethods.gbHasCalendarConnections(oClientInfo))
      {
        // sParams carries the ID of the appointment being saved, and an ID of 0 or below skips the
        // series handling.
        int lID = sParams.glCInt();
        Appointment oAppointment = (Appointment)oParam;

        if (oAppointment.oMember.get_lProp("TaskSeriesID", 0) > 0 && lID > 0)
        {

          int lTaskSeriesID = oAppointment.oMember.get_lProp("TaskSeriesID", 0);
          if (lTaskSeriesID > 0)
          {
            // tsTaskSeries stores one TaskID per series, and the other tasks are handled only when
            // that TaskID equals lID. For example, in series 12 with TaskID 500, saving 500 marks
            // 501 and 502, but saving 501 marks nothing.
            int lTaskID = DataMethods.glGetDBValue(oClientInfo, "TaskID", "tsTaskSeries", "TaskSeriesID=" + lTaskSeriesID, 0);
            if (lTaskID == lID)
            {
              string sWhere = "TaskSeriesID=" + lTaskSeriesID + " AND TaskID<>" + lID;
              Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "TaskID", "tsTasks", sWhere, "", "");
              while (!rs.EOF)
              {
                //Direkt den nachfolgenden löschen, da er sonst beim nächsten Sync platt gemacht wird. Geht über den Outlookterminsynchronizer
                AppointmentMethods.gbMarkForDeleting(oClientInfo, rs["TaskID"].lValue);
                rs.MoveNext();
              }
            }
          }




        }
      }
    }


    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
    {
      if (ExchangeMethods.gbHasCalendarConnections(oClientInfo))
      {
        int lID = sParams.glCInt();
        Appointment oAppointment = (Appointment)oParam;
		if (oAppointment.oMember.get_bProp("NoChangeDateUpdate", false))
		{
			// Bei diesem Appointment soll das ChangeDate nicht geändert werden (z.B. bei Magic). Damit ClientChange nicht triggert
		}
		else
			DataMethods2.glDBUpdate(oClientInfo, "tsTasks", "ChangeDate=" + DataTools.gsDateTime2Sql(DateTime.Now), "TaskID=" + lID);
      }

    }
  }

}
