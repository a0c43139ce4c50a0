/*
 * Whenever OnBefore is raised, runs one synchronization pass over the active Exchange connections
 * in TdExchangeConnections. Stale run flags are cleared first. Each connection not already running
 * is then locked through its TransferIsRunning flag, and its owner is checked against the database
 * named in sParams. An ExchangeService is built from the stored credentials and handed to the sync
 * class matching SyncDataType. The lock is released in a finally block whether the sync returns or
 * throws, and an error in one connection is logged without stopping the others.
 */
using System;
using System.Threading.Tasks;

using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;

using System.Security.Cryptography.X509Certificates;
using Microsoft.Exchange.WebServices.Data;


namespace dorrador.BusinessTasks.Base.ExchangeConnector
{
  public class ExchangeConnectorTimerService : ISysEvents
  {
    public void OnInfo(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref string sMsg)
    {
    }

    public void OnBefore(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bCancel, ref string sMsg)
    {
      try
      {

        oClientInfo.oErrors.bClear();
        DynamicObject oParams = new DynamicObject();
        // sParams is parsed as a DynamicObject, and only its DBName property is used, in the
        // per-user database check below.
        oParams.gbNew(sParams);
        string sDBname = oParams.get_sProp("DBName", "");
        
        // Connections whose flag has stayed at -1 for more than an hour since LastTransferStart
        // are reset to 0, so a pass that never released its lock does not block that connection
        // for good. For example, a start at 09:00 is released by any pass running after 10:00.
        DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "TransferIsRunning=0", "InActive=0 AND TransferIsRunning=-1 AND LastTransferStart<DATEADD(hour,-1,getdate())");
        // The EWS version is read once and shared by every connection in this pass.
        ExchangeVersion eEWSversion = ExchangeMethods.goGetEWSVersion(oClientInfo);

        Recordset rsExchangeConnection = DataMethods.grsGetDBRecordset(oClientInfo, "ExchangeConnectionID,ConnectionDesc,Mailaddress,Loginname,LoginPassword,ResourceID,OwnerUserInitial,SyncDirection,SyncDataType,CalendarExchangeFolderID,LogInfo",
                                                                                    "TdExchangeConnections", "Inactive=0 AND isNull(TransferIsRunning,0)=0", "", "");

        while (!rsExchangeConnection.EOF)
        {
          int lExchangeConnectionID = rsExchangeConnection["ExchangeConnectionID"].lValue;
          bool bLog = rsExchangeConnection["LogInfo"].bValue;
          bool bLockTaken = false;
          try
          {
            #region DAten abarbeiten
            //gegen zeitgleiches Starten verschiedener Verbindungstypen blockieren
            bool bTransferIsRunning = DataMethods.gbGetDBValue(oClientInfo, "TransferIsRunning", "TdExchangeConnections", "ExchangeConnectionID=" + lExchangeConnectionID, false);
            if (!bTransferIsRunning)
            {
              // -1 marks the connection as running, and bLockTaken records that this pass owns the
              // flag, so only this pass clears it in the finally block.
              DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "TransferIsRunning=-1,LastTransferStart=getdate()", "ExchangeConnectionID=" + lExchangeConnectionID);
              bLockTaken = true;

              string sOwnerUserInitial = rsExchangeConnection["OwnerUserInitial"].sValue;
              //sonst match der falsche Termin (egal von welchem) aus dem falschen Mandanten gefunden und der Termin unter falschem Namen angelegt
              //esetzt eine gemeinsame Appointmenttabelle- matcht sonst über Organizermail
              #region ... auf Verbindungen testen und überspringen falls inaktiv ist
              bool bOwnerUserInActive = DataMethods.gbGetDBValue(oClientInfo, "InActive", "tsUsers", "UserName=" + sOwnerUserInitial.gs2Sql(), false);
              // An owner counts as inactive when tsUsers flags it InActive, or when
              // tsUserDatabases has no row for that user and the DBName from sParams. Inactive
              // owners are skipped but still released in finally.
              if (!bOwnerUserInActive)
                bOwnerUserInActive = !DataMethods.gbDBExists(oClientInfo, "DatabaseName", "tsUserDatabases", "UserID=" + sOwnerUserInitial.gs2Sql() + " AND DatabaseName=" + sDBname.gs2Sql(), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData );
              #endregion
              if (!bOwnerUserInActive)
              {
                string sExchangeURL = ExchangeMethods.gsGetExchangeURL(oClientInfo);
                ExchangeUserData oExchangeUserData = new ExchangeUserData(eEWSversion);
                if (sExchangeURL.Length > 0)
                  oExchangeUserData.oExchangeURL = new Uri(sExchangeURL);
                oExchangeUserData.lExchangeConnectionID = lExchangeConnectionID;
                oExchangeUserData.sEmailAddress = rsExchangeConnection["Mailaddress"].sValue;
                oExchangeUserData.sLoginname = rsExchangeConnection["Loginname"].sValue;
                oExchangeUserData.sPassword = ExchangeMethods.gsDecryptPwd(rsExchangeConnection["LoginPassword"].sValue);
                oExchangeUserData.bLogInfo = bLog;

                ExchangeService oExchangeService = ExchangeMethods.goGetExchangeService(oClientInfo, ref oExchangeUserData);
                if (oExchangeService==null)
                {
                  // Without a service, the record is advanced here and the loop continues. The
                  // finally block still releases the lock, and the MoveNext at the loop end is
                  // skipped, so no row is passed over.
                  rsExchangeConnection.MoveNext();
                  continue;
                }
                // Prüfung auf development-URL
                if (oExchangeUserData.oExchangeURL != null && oExchangeUserData.oExchangeURL.OriginalString != sExchangeURL)
                  GeneralProperties.gbSetGeneralProperty(oClientInfo, "ExchangeURL", oExchangeUserData.oExchangeURL.OriginalString);


                #region Get Folder
                SyncMethods oSync = null;
                int lSyncDirection = rsExchangeConnection["SyncDirection"].lValue;
                string sSyncExchangeFolderID = rsExchangeConnection["CalendarExchangeFolderID"].sValue;

                // A SyncDataType other than Calendar, Task or Addresses leaves oSync null and
                // takes the same log branch as a missing folder.
                switch (rsExchangeConnection["SyncDataType"].sValue)
                {
                  case "Calendar":
                    oSync = new AppointmentMethods(oClientInfo, sOwnerUserInitial, bLog, oExchangeService, sSyncExchangeFolderID, lExchangeConnectionID, rsExchangeConnection["ResourceID"].lValue, eEWSversion);
                    // A missing Exchange folder leaves oSync null, so no sync runs; the Addresses
                    // case has no folder check.
                    if (oSync.oFolder == null)
                      oSync = null;
                    break;
                  case "Task":
                    oSync = new TaskMethods(oClientInfo, sOwnerUserInitial, bLog, oExchangeService, sSyncExchangeFolderID, lExchangeConnectionID, eEWSversion);
                    if (oSync.oFolder == null)
                      oSync = null;
                    break;
                  case "Addresses":
                    oSync = new AddressMethods(oClientInfo, sOwnerUserInitial, bLog, oExchangeService, lExchangeConnectionID, eEWSversion);
                    break;
                }
                #endregion
                if (oSync == null)
                {
                  // Kann nur im export passieren, wenn der Exchangeordner z.B. gelöscht wurde. 
                  if (bLog)
                    oClientInfo.LogSysEvent("Sync bei Verbindung " + rsExchangeConnection["ConnectionDesc"].sValue + " nicht durchgeführt: Order konnte nicht gefunden werden");
                }
                else
                  oSync.gSync(lSyncDirection);
                  
              }
            }

            #endregion
          }
          catch (Exception ex)
          {
            // Per-connection errors are logged only when that connection's LogInfo is set, while
            // errors outside the loop are always logged.
            if (bLog)
              oClientInfo.LogSysEvent("Fehler Schleife in ExchangeConnectorTimerService: ConnectionID:" + lExchangeConnectionID + " Ex:" + ex.Message);
          }
          finally
          {
            if (bLockTaken)
              DataMethods2.glDBUpdate(oClientInfo, "TdExchangeConnections", "TransferIsRunning=0", "ExchangeConnectionID=" + lExchangeConnectionID);
          }
          rsExchangeConnection.MoveNext();
        }
      }
      catch (Exception ex)
      {
        oClientInfo.LogSysEvent("Fehler in ExchangeConnectorTimerService: " + ex.Message);
      }
    }


    public void OnAfter(ClientInfo oClientInfo, string sPublisher, string sEventName, string sParams, ref bool bError, ref string sMsg)
    {
    }

  }

}
