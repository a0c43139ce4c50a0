/*
 * After an address is saved and address connections exist, compares the address's favorite flag
 * before and after the save. It then marks or unmarks the contact for deleting for the current
 * user.
 */
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  public sealed class ContactsSave : ISysEvents2
  {
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref string sMsg)
    {
    }

    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bCancel, ref string sMsg)
    {


    }
    
    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, object oParam, ref bool bError, ref string sMsg)
    {
      // A null oParam gives no original and new XML values to compare, so nothing is marked or
      // unmarked.
      if (oParam == null)
        return;

      if (ExchangeMethods.gbHasAddressConnections(oClientInfo))
      {
        int lAddressID = sParams.glCInt();
        if (lAddressID > 0)
        {
          string sXMLOrgValues = ((DynamicObject)oParam).get_sProp("XMLOrgValues", "");
          string sXMLNewValues = ((DynamicObject)oParam).get_sProp("XMLNewValues", "");
          string sOldMyFavorit = XmlFunctions.gsGetXMLText(sXMLOrgValues, "MyFavorite", "");
          string sNewMyFavorit = XmlFunctions.gsGetXMLText(sXMLNewValues, "chkMyFavorite", "");
          // The old flag comes from the MyFavorite element and the new one from chkMyFavorite.
          // Marking happens only when the flag changed to empty, and any other outcome, including
          // an unchanged flag, unmarks; for example, old "1" with new "" marks, while old "" with
          // new "1" unmarks.
          if ((sNewMyFavorit != sOldMyFavorit) && sNewMyFavorit.bIsNullOrEmpty())
            FromLocalAddressMethods.gbMarkForDeletingContact(oClientInfo, lAddressID, oClientInfo.oClientProperties.sCurrentUser);
          else
            FromLocalAddressMethods.gbUnmarkForDeletingContact(oClientInfo, lAddressID, oClientInfo.oClientProperties.sCurrentUser);

        }
      }


    }
  }

}
