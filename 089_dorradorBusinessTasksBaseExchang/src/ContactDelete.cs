/*
 * Only OnAfter does work. After a contact is deleted and address connections exist, the ID parsed
 * from sParams is passed to FromLocalAddressMethods.gbMarkForDeletingContact with an empty user
 * string, whereas ContactsSave passes the current user.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  public sealed class ContactDelete: ISysEvents2
  {
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
    {
    }

    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
    {


    }


    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
    {
      if (ExchangeMethods.gbHasAddressConnections(oClientInfo))
      {
        int lID = sParams.glCInt();
        FromLocalAddressMethods.gbMarkForDeletingContact(oClientInfo, lID, "");
      }

    }
  }

}
