/*
 * Validates a saved Exchange connection and adjusts rows that depend on it. An Addresses
 * connection needs an address selection and a Calendar connection a resource ID, and only one
 * active Addresses or Task connection may exist per owner. A failed check adds an error to
 * oClientInfo.oErrors and returns false. For records with a positive sRecordID, changing the sync
 * direction, address selection or folder clears stored sync state, and a newly typed dialog
 * password is encrypted and written.
 */
using System.Threading.Tasks;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Xml;
using dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate;

namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  public sealed class ExchangeConnectorUpdate : IBaseUpdate
  {
    public bool gbBaseUpdate(ClientInfo oClientInfo, BaseUpdateInfo oUpdate)
    {
      //Zuerst prüfen, ob überhaupt synchronisiert werden kann
      int lOwnID = 0;
      // lOwnID prefers sNewRecordID and falls back to sRecordID when that does not give a positive
      // number. It is excluded from the duplicate checks, so a connection never conflicts with
      // itself.
      if (oUpdate.sNewRecordID.glCInt() > 0)
        lOwnID = oUpdate.sNewRecordID.glCInt();
      else
        lOwnID = oUpdate.sRecordID.glCInt();

      string sNewOwnerUserInitial = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboOwnerUserInitial", "");
      string sNewSyncDataType = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboSyncDataType", "");
      string sNewAdressSync = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboAddressSyncFromDorrador", "");
      int lNewIsActive = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "chkInActive", 0);
      int lNewSyncDirection = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "cboSyncDirection", 0).glCInt();
      if (sNewSyncDataType == "Addresses")
      {

        if (sNewAdressSync.bIsNullOrEmpty())
        {
          oClientInfo.oErrors.bAdd("Adressauswahl muss ausgewählt werden");
          return false;
        }

        // lNewIsActive holds the chkInActive value, so the uniqueness check runs only when that
        // value is 0. A connection saved with chkInActive set may share owner and type with an
        // active one.
        if (lNewIsActive == 0)
        {         
          if (DataMethods.gbDBExists(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "InActive=0 AND SyncDataType='Addresses'  AND OwnerUserInitial=" + sNewOwnerUserInitial.gs2Sql() + " AND ExchangeConnectionID<>" + lOwnID))
          {
            oClientInfo.oErrors.bAdd("Es darf nur eine aktive Verbindung für Adressen existieren.");
            return false;
          }
        }

      }

      //Prüfung Calendar
      if (sNewSyncDataType == "Calendar")
      {
        // A resource ID that converts to 0 rejects a Calendar connection.
        int lResourceID = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtResourceID","").glCInt();
        if (lResourceID == 0)
        {
          oClientInfo.oErrors.bAdd("Bei Datenart Kalender muss das Feld \"Ressource für Kalender\" ausgefüllt sein.");
          return false;
        }
      }

      //Prüfung Task
      if (sNewSyncDataType == "Task")
      {
        if (lNewIsActive == 0)
        {
          if (DataMethods.gbDBExists(oClientInfo, "ExchangeConnectionID", "TdExchangeConnections", "InActive=0 AND SyncDataType='Task' AND OwnerUserInitial=" + sNewOwnerUserInitial.gs2Sql() + " AND ExchangeConnectionID<>" + lOwnID))
          {
            oClientInfo.oErrors.bAdd("Es darf nur eine aktive Verbindung für Aufgaben existieren.");
            return false;
          }
        }
      }

      if (oUpdate.sRecordID.glCInt() > 0)
      {
        //Prüfung auf geändertes Synchronisationsziel
        int lOrigSyncDirection = XmlFunctions.glGetXMLTextValue(oUpdate.sXmlOrigValues, "cboSyncDirection", 0).glCInt();
        string sOrigAdressSync = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboAddressSyncFromDorrador", "");
        string sNewAdressSync2 = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboAddressSyncFromDorrador", "");

        string sOrigSyncExchangeFolderID = XmlFunctions.gsGetXMLText(oUpdate.sXmlOrigValues, "cboCalendarExchangeFolderID", "");
        string sNewSyncExchangeFolderID = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboCalendarExchangeFolderID", "");
        //  - LastSyncdate und Syncstate der Verbindung Löschen
        if (lOrigSyncDirection != lNewSyncDirection || sOrigAdressSync != sNewAdressSync2 || sOrigSyncExchangeFolderID!=sNewSyncExchangeFolderID)
        {
          DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "LastSyncDate=NULL,SyncState=NULL", "ExchangeConnectionID=" + lOwnID);
          //  - LastSyncdate der RecordItems löschen
          if (sNewSyncDataType == "Addresses")
          {
            DataMethods2.glDBUpdate(oClientInfo, "TdExchangeRecordItems", "LastSyncDate=NULL", "ExchangeConnectionID=" + lOwnID + " AND (EntityID=1000 OR EntityID=1050)");
          }
          else   // Task, Calendar
          {
            DataMethods2.glDBUpdate(oClientInfo, "TdExchangeRecordItems", "LastSyncDate=NULL", "ExchangeConnectionID=" + lOwnID + " AND EntityID=6600");
          }
        }
      }

      string sNewDlgPassword = XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtDlgLoginPassword", "");
      // An empty password field leaves the stored LoginPassword untouched. Otherwise the text is
      // encrypted with gsEncryptPwd, the counterpart of the gsDecryptPwd call in the timer
      // service, and written to the connection row.
      if (sNewDlgPassword.bIsNotNullOrEmpty())
      {
        sNewDlgPassword = ExchangeMethods.gsEncryptPwd(sNewDlgPassword);
        DataMethods2.glDBUpdate(oClientInfo, "tdExchangeConnections", "LoginPassword=" + sNewDlgPassword.gs2Sql(), "ExchangeConnectionID=" + lOwnID);
      }
      return true;
    }
  }

}
