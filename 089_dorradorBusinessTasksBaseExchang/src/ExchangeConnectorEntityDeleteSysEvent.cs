/*
 * After an entity is deleted, the ID parsed from sParams is passed to
 * AppointmentMethods.gbDeleteAllLocalAppointments, without the connection check used by the save
 * handlers. OnBefore and OnInfo do nothing.
 */
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;


namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  public sealed class ExchangeConnectorEntityDeleteSysEvent : ISysEvents
  {
    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
    {
      int lID = 0;
      lID = sParams.glCInt();
      AppointmentMethods.gbDeleteAllLocalAppointments(oClientInfo, lID);
    }

    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
    {
    }

    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
    {
    }


  }
}
