/*
 * Retrieves messages from a POP3 mailbox into local mail storage, and guards each folder with a
 * lock flag and start time kept as folder properties in the database. gbGetMail checks and sets
 * that lock, then either runs the transfer inline with the caller's ClientInfo or queues it on the
 * thread pool with a second ClientInfo from ClientLogin. In both cases mbGetMail(object) unpacks
 * the argument array and releases the lock in its finally block. The transfer logs in through one
 * of three handler types and walks the server messages from the highest number down. It skips or
 * deletes messages already stored, saves new ones (headers only when too large), records counts
 * and timing as folder properties, and after a long run pushes the database's LastTimerTick
 * forward.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Email;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.BusinessTasks.Base.MailTools;
using dorrador.BusinessTasks.Base.MailProvider.Pop3Transfer;
using static dorrador.BusinessTasks.Base.MailProvider.Pop3.Pop3Functions;


namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{

  /// <summary>
  /// Abrufen von Mail über das Pop3-Protokoll
  /// Nachrichten werden dabei auf dem Server gelöscht und auf dem lokalen System abgelegt
  /// </summary>
  public class PopClient : IMailFolder
  {

    #region Allgemeine Schnittstellenmethoden

    /// <summary>Abrufen von Mails fuer ein Pop3-Postfach</summary>
    /// <param name="oClientInfo">Aktueller Benutzer-Context</param>
    /// <param name="oFolderInfo">DynamicObject mit Postfach-Informationen</param>
    public bool gbGetMail( ClientInfo  oClientInfo, DynamicObject  oFolderInfo, bool  bDelete, bool  bDeleteExistingMails)
    {
      // A missing FolderID yields 0, so the lock and unlock calls below then act on folder 0.
      int lFolderId = oFolderInfo.get_lProp("FolderID", 0);
      try
      {
        // A null client, or a folder whose lock has not yet expired, returns true without
        // fetching, so a skipped run looks like a success to the caller. mbFolderIsLocked may also
        // clear an expired lock as a side effect.
        if ( (oClientInfo == null) || mbFolderIsLocked(oClientInfo, lFolderId)) return true;
        //---------------------------------------------------------
        mLockFolder(oClientInfo, lFolderId);
        // Which path runs depends on this lookup: a non-null context sends the work to a
        // background thread, and null makes it run synchronously on the caller's context.
        ClientInfo oClientInfoMail = ClientLogin.goGetClientInfo (oClientInfo.sClientID, oClientInfo.sAppName);
        Object[] oParams;
        if (oClientInfoMail == null)
        {
          // In the synchronous path, mbGetMail's finally block releases the lock before gbGetMail
          // returns.
          oParams = new Object[] { oClientInfo, oFolderInfo, bDelete, bDeleteExistingMails };
          //---------------------------------------------------------
          mbGetMail(oParams);
        }
        else
        {
          // The separate context has its own session cache, so the AllowSystemUser flag is copied
          // over only when the caller's cache holds "-1".
          if (oClientInfo.oSessionCache.gsGetValue("EMail", "LoadInfo", "AllowSystemUser", "") == "-1")
          {
            oClientInfoMail.oSessionCache.gbSetValue("EMail", "LoadInfo", "AllowSystemUser",-1);
          }

          // The application and document paths come from the caller's context, so the background
          // run uses the same locations.
          oClientInfoMail.sAppPath = oClientInfo.sAppPath;
          oClientInfoMail.sDocPath = oClientInfo.sDocPath;
          // Queuing returns at once, so gbGetMail returns true before any mail is fetched. The
          // folder stays locked until the queued mGetMail finishes and unlocks it.
          oParams = new Object[] { oClientInfoMail, oFolderInfo, bDelete, bDeleteExistingMails };
          //---------------------------------------------------------
          ThreadPool.QueueUserWorkItem(mGetMail, oParams);
        }
      }
      catch ( Exception  oException)
      {
        //-------------------------------------
        oClientInfo.LogSysEvent(oException.Message, wfEnumEventLogEntryTypes.wfError);
        // The message is recorded both in the system log and in oErrors, so the caller can read it
        // after the false result.
        oClientInfo.oErrors.bAdd(oException.Message);
        // The lock is released here so a failed start does not block the folder until the
        // MailSynchronTime timeout expires.
        mUnlockFolder(oClientInfo, lFolderId);
        return false;
      }

      return true;
    }

    /// <summary>Abrufen von Mails fuer ein Pop3-Postfach</summary>
    /// <param name="oClientInfo">Aktueller Benutzer-Context</param>
    /// <param name="oFolderInfo">DynamicObject mit Postfach-Informationen</param>
    public bool gbGetMail( ClientInfo  oClientInfo, DynamicObject  oFolderInfo, bool  bDelete)
    {
      // Passing false for bDeleteExistingMails means messages already stored are deleted from the
      // server only under the bDelete and lifetime rule.
      return gbGetMail(oClientInfo, oFolderInfo, bDelete, false);
    }
    #endregion


    #region Methoden fuer das Sperren des Postfachs


    /// <summary>Pruefung, ob Mailfolder gesperrt ist</summary>
    /// <param name="oClientInfo">Informationen zu Benutzer/Mandant</param>
    /// <param name="lFolderId">Postfach, fuer das Mails abgerufen werden</param>
    private bool mbFolderIsLocked( ClientInfo  oClientInfo, int  lFolderId)
    {
      //query if folder is locked for synchronisation
      bool bIsLocked = DataTypeFunctions.gbCBool(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderId, "SyncFolderInProgress"));
      // When the flag is set, the lock counts as held only until it is older than MailSynchronTime
      // minutes (default "30"). For example, a lock set at 10:00 is cleared at 10:30 or later, and
      // false is returned.
      if (bIsLocked)
      {
        DateTime dtStartTime = DataTypeFunctions.gdtCDate(FolderFunctions.gsGetMailFolderProperty(oClientInfo, lFolderId, "SyncFolderStartTime"));
        // If gbDate rejects the stored start time, the lock stays in force no matter how long ago
        // it was set.
        if (DataTypeFunctions.gbDate(dtStartTime))
        {
          int lLockTime = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "MailSynchronTime", "30"));
          if (dtStartTime.AddMinutes(lLockTime) <= DateTime.Now)
          {
            //folder lock has timed out 
            //release lock
            mUnlockFolder(oClientInfo, lFolderId);
            return false;
          }
        }
      }
      return bIsLocked;
    }


    /// <summary>
    /// The lock writes the flag "-1" and a start time in the current culture's short date and time
    /// formats, so seconds are dropped. mbFolderIsLocked parses that text back to judge expiry.
    /// </summary>
    private void mLockFolder( ClientInfo  oClientInfo, int  lFolderID)
    {
      //set lock-flag
      dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "-1");
      dorrador.Sys.Email.FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderStartTime", DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());
    }


    /// <summary>
    /// Unlocking sets the flag to "0" instead of deleting it, leaves SyncFolderStartTime in place,
    /// and deletes this folder's AutoSynchronProcess and AutoSynchronStart property rows.
    /// </summary>
    private void mUnlockFolder( ClientInfo  oClientInfo, int  lFolderID)
    {
      //release lock
      FolderFunctionsImap.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "SyncFolderInProgress", "0");
      DataMethods2.glDBDelete(oClientInfo, "tdMailFolderProperties", "PropertyName IN ('AutoSynchronProcess','AutoSynchronStart') and MailFolderID = " + lFolderID.ToString());
    }


    #endregion


    #region Hilfsmethoden zum Übertragen der Mails

    /// <summary>
    /// This matches the WaitCallback signature that ThreadPool.QueueUserWorkItem requires, and
    /// discards the bool result of the transfer.
    /// </summary>
    private void mGetMail( object  args)
    {
      mbGetMail(args);
    }


    /// <summary>
    /// args must be an array holding, in order, a ClientInfo, a DynamicObject and two bools. The
    /// finally block unlocks the folder whether the transfer succeeds, fails or throws.
    /// </summary>
    private bool mbGetMail( object  args)
    {
      ClientInfo oClientInfo = null;
      int lFolderID = 0;

      try
      {
        Array arrArgs = (Array) args;
        oClientInfo = (ClientInfo) arrArgs.GetValue(0);
        DynamicObject oFolderInfo = (DynamicObject) arrArgs.GetValue(1);
        bool bDelete = (bool) arrArgs.GetValue(2);
        bool bDeleteExistingMails = (bool) arrArgs.GetValue(3);

        lFolderID = oFolderInfo.get_lProp("FolderID", 0);

        return mbGetMail(oClientInfo, oFolderInfo, bDelete, bDeleteExistingMails);
      }
      finally
      {
        mUnlockFolder(oClientInfo, lFolderID);
      }
    }


    /// <summary>
    /// Before connecting, gbCheckLoginErrorCount decides whether this folder may try to log in.
    /// Success clears the folder's mail error log. A failed login logs a translated message and
    /// increments the login error count, and a rejected attempt logs whatever error text oErrors
    /// currently holds.
    /// </summary>
    internal static bool gbLogin( ClientInfo  oClientInfo, DynamicObject  oFolderInfo, ref Handler  oHandler)
    {
      int lFolderId = oFolderInfo.get_lProp("FolderID", 0);

      if (dorrador.Sys.Email.FolderFunctions.gbCheckLoginErrorCount(oClientInfo, lFolderId))
      {
        if (mbLogin(oClientInfo, oFolderInfo, ref oHandler))
        {
          MailTools.MailTools.gbClearMailErrorLog(oClientInfo, lFolderId);
          return true;
        }
        else
        {
          // The text is translated with the literal "$1$" marker first, and the folder id is
          // substituted afterwards, so the translation keeps the placeholder.
          string sMessage = Dictionary.gsTranslate(oClientInfo, "gbLogin: Die Verbindung zum Mailserver konnte nicht hergestellt werden (FolderID:$1$).");
          sMessage = StringFunctions.Replace(sMessage, "$1$", lFolderId, true);
          MailTools.MailTools.gbAddMailErrorLog(oClientInfo, lFolderId, sMessage);
          dorrador.Sys.Email.FolderFunctions.glUpdateLoginErrorCount(oClientInfo, lFolderId);
        }
      }
      else
      {
        MailTools.MailTools.gbAddMailErrorLog(oClientInfo, lFolderId, oClientInfo.oErrors.sErrText());
      }
      return false;
    }
    
    
    /// <summary>
    /// Handler choice: RebexHandler when gbUseRebex is set for the folder, otherwise POP3Handler
    /// when the global property UseNewPOP3 (MailFolderID=0) is true, otherwise Pop3Client. A false
    /// result from gbLogin becomes a Pop3LoginException so the detailed message path handles it. A
    /// successful login resets FailureCount to "0".
    /// </summary>
    static bool mbLogin( ClientInfo  oClientInfo, DynamicObject  oFolderInfo, ref Handler  oHandler)
    {
      int lFolderId = oFolderInfo.get_lProp("FolderID", 0);

      try
      {
        //-----------------------------------
        string sDecryptedPassword = PasswordHandler.gsGetDecryptedPasswordEncryptTable(oClientInfo, lFolderId, true);
        //-----------------------------------
        if (FolderFunctions.gbUseRebex(oClientInfo, lFolderId))
        {
          oHandler = new RebexHandler(oClientInfo, oFolderInfo);
        }
        else if (DataMethods.gbGetDBValue (oClientInfo, "PropertyValue", "tdMailFolderProperties", "MailFolderID=0 AND PropertyName='UseNewPOP3'", true, wfEnumDataSources.wfDataSourceData))
        {
          oHandler = new POP3Handler(oClientInfo, oFolderInfo);
        }
        else
        {
			// Only Pop3Client receives the credentials and endpoint in its constructor; every
			// handler gets the user and password again through gbLogin.
			oHandler =  new Pop3Client(oFolderInfo.get_sProp("User", ""), 
			sDecryptedPassword, oFolderInfo.get_sProp("Server", ""), 
			oFolderInfo.get_lProp("Port", 0 ));
        }
        //-----------------------------------
        if (!oHandler.gbLogin(oFolderInfo.get_sProp("User", ""), sDecryptedPassword, oFolderInfo.get_sProp("Client", "")))
        {
          throw new Pop3LoginException();
        }
        FolderFunctionsImap.gbUpdateMailFolderProperties(oClientInfo, lFolderId, "FailureCount", "0");
        return true;
      }
      catch (Pop3LoginException)
      {
        // Earlier errors are cleared so oErrors holds only this login message afterwards.
        oClientInfo.oErrors.bClear();
        //--------------------------------------------
        string sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Anmeldung am Mailserver fehlgeschlagen.") + StringFunctions.vbCrLf() 
				+ "User:\t" + oFolderInfo.get_sProp("User", "") + StringFunctions.vbCrLf() + "Server:  " + 
				oFolderInfo.get_sProp("Server", "") + ":" + oFolderInfo.get_lProp("Port", 0).ToString() + " (" + oFolderInfo.get_bProp("UseSSL", false).ToString() + ") ";

        // The handler's LastMessage and ErrorMessage are appended only when non-empty, each on its
        // own line.
        if (!string.IsNullOrEmpty(oHandler.LastMessage))
        {
          //--------------------------------
          sErrorMessage = sErrorMessage + StringFunctions.vbCrLf() + "Message: " + oHandler.LastMessage;
        }

        if (!string.IsNullOrEmpty(oHandler.ErrorMessage))
        {
          //--------------------------------
          sErrorMessage = sErrorMessage + StringFunctions.vbCrLf() + "Error:   " + oHandler.ErrorMessage;
        }

        oClientInfo.oErrors.bAdd(sErrorMessage);
        if (oFolderInfo.get_bProp("LogInfo", false))  oClientInfo.LogSysEvent(sErrorMessage, wfEnumEventLogEntryTypes.wfError);
        return false;
      }
      catch (Exception  Ex)
      {
        // Other exceptions are not added to oErrors. They are logged only when the folder has
        // LogInfo set, together with the timer window and the process-wide
        // ServicePointManager.SecurityProtocol value.
        if (oFolderInfo.get_bProp("LogInfo", false)) 
        {
          DateTime  dtZeitStart = DataTypeFunctions.gdtCDate(oClientInfo.oSessionCache.gsGetValue("TimerService", "Time", "Start", ""));
          // The window length comes from the AddMinutes property for folder id 0, with a default
          // of 20, the same source mbGetMail uses for its timer range.
          int  lZeitraum = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", msGetMailFolderClause(0, "AddMinutes"), 20, wfEnumDataSources.wfDataSourceData);
          //-----------------------------------------------------
          oClientInfo.LogSysEvent("Postfach mit Zeitverzögerung: "
            + lFolderId.ToString() + StringFunctions.vbCrLf() 
				+ "User:  " + oFolderInfo.get_sProp("User", "") + StringFunctions.vbCrLf() + 
				"Server:    " + oFolderInfo.get_sProp("Server", "") + StringFunctions.vbCrLf() + 
				"Start: " + dtZeitStart.ToString() + StringFunctions.vbCrLf() + 
				"Zeitraum:  " + dtZeitStart.AddMinutes(lZeitraum).ToString() + StringFunctions.vbCrLf() + 
				"Jetzt: " + DateTime.Now.ToString() + StringFunctions.vbCrLf() + 
				"SecurityProtocol:  " + System.Net.ServicePointManager.SecurityProtocol.ToString() + StringFunctions.vbCrLf() + 
				"Error: " + Ex.Message);
        }
        return false;
      }
    }



    /// <summary>
    /// This is the core transfer: it logs in, walks message numbers from MessageCount down to 1,
    /// checks each message against stored mail, saves or deletes it, then logs out. Counts go to
    /// the session cache and folder properties, and the finally block records the duration.
    /// </summary>
    bool mbGetMail( ClientInfo  oClientInfo, DynamicObject  oFolderInfo, bool  bDelete, bool  bDeleteExistingMails)
    {
      DateTime dtStart = DateTime.Now;
      DateTime dtTimerStart = DateTime.MinValue;
      Handler oHandler = null;
      int lMailCountOK = 0;
      int lMailCountErrors = 0;
      int lMailCountLarge = 0;
      int lTimerRange = 0;
      int lMailNo = 0;
      int lMailCountChecked = 0;
      int lFolderID = 0;
      bool bShop = false;

      try
      {
        oClientInfo.oErrors.bClear();
        // The current user is compared with "Shop" ignoring case. For that user, a failed login
        // also sets the TimerService CancelThread reason.
        bShop = string.Equals(oClientInfo.oClientProperties.sCurrentUser, "Shop", StringComparison.InvariantCultureIgnoreCase);
        //---------------------------
        lFolderID = oFolderInfo.get_lProp("FolderID", 0);
        // MaxMailSize is multiplied by 1,000,000 bytes, and 0 means no limit. For example, with a
        // value of 5, a 4,000,000-byte message is downloaded in full, and a 6,000,000-byte one
        // gets headers only.
        int lMaxMailGroesse = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID='ALL' AND PropertyName = 'MaxMailSize'", 0, wfEnumDataSources.wfDataSourceData);
        lTimerRange = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", msGetMailFolderClause(0, "AddMinutes"), 20, wfEnumDataSources.wfDataSourceData);
        //---------------------------
        bool bLogMailInfos = oFolderInfo.get_bProp("LogInfo", false);
        // With GetMailsUnchecked true, the header pre-check is skipped and gbSaveMail does the
        // existence check instead.
        bool bLogMailUnchecked = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", msGetMailFolderClause(lFolderID, "GetMailsUnchecked"), false, wfEnumDataSources.wfDataSourceData);
        // A value of 0 makes mbServerLifetimeExpired return true for any date, so with bDelete
        // every message already stored becomes deletable.
        int lServerLifetimeDays = DataMethods.glGetDBValue(oClientInfo, "PropertyValue", "tdMailFolderProperties", msGetMailFolderClause(lFolderID, "ServerLifetimeDays"), 0, wfEnumDataSources.wfDataSourceData);//Serverspeicherdauer
        //----------------------------------------------------
        dtTimerStart = DataTypeFunctions.gdtCDate(oClientInfo.oSessionCache.gsGetValue("TimerService", "Time", "Start", ""));
        //------------------------------------------------
        string sMailOwner = DataMethods.gsGetDBValue(oClientInfo, "Owner", "tdMailFolders", "MailFolderID=" + lFolderID.ToString(), "", wfEnumDataSources.wfDataSourceData);
        //------------------------------------------------
        string sPermission = string.Empty;
        // The folder permission is returned through the ref argument and later passed to
        // gbSaveMail.
        DBFunctions.gsGetFolderPermission(oClientInfo, oFolderInfo, ref sPermission);

        // When login fails, oHandler may stay null, so nothing after this point runs and the catch
        // block uses a null-conditional operator to read its Status.
        if (gbLogin(oClientInfo, oFolderInfo, ref oHandler) == false)
        {
          if (bShop) oClientInfo.oSessionCache.gbSetValue("TimerService", "CancelThread", "Reason", 1);
          return false;
        }

        //----------------------------------------------------
        bool bMasterFolder = oFolderInfo.get_bProp("MasterFolder", false);
        // MessageCount is also stored as the CountMails property before any message is processed.
        int lMailCount = DataTypeFunctions.glCInt(oHandler.MessageCount);
        //----------------------------------------------------
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "CountMails", lMailCount.ToString());
        //----------------------------------------------------
        Dictionary<string, int> oPrefetchedLocalFolderMails = null;
        int lLocalFolderID = lFolderID;
        // With POP3MailPrefetch set, stored mails for this folder and folder 0 are loaded once
        // into a dictionary that each header parse reuses.
        bool bPop3MailPrefetch = DataTypeFunctions.gbCBool(Settings.gsGetSetting(oClientInfo, "POP3MailPrefetch", ""));
        if (bPop3MailPrefetch)
            oPrefetchedLocalFolderMails = moPrefetchedLocalFolderMails(oClientInfo, lFolderID);

        // Each pass handles message number lMailCount and decrements it at the end, so a server
        // with 3 messages is processed as 3, 2, 1.
        while (lMailCount > 0)
        {
          // With a timer start of 12:00 and a range of 20, the loop stops at the first message
          // after 12:20. Remaining messages wait for a later run, while Logout and the count
          // updates still run.
          if (dtTimerStart != DataTypeFunctions.dtNull)
          {
            if (dtTimerStart.AddMinutes(lTimerRange) < DateTime.Now)
            {
              if (bLogMailInfos)
              {
                oClientInfo.LogSysEvent("Zeitüberschreitung Postfach:" + lFolderID.ToString() + StringFunctions.vbCrLf()
                  + "Start:\t" + dtTimerStart.ToString() + StringFunctions.vbCrLf()
                  + "Zeitraum:\t" + dtTimerStart.AddMinutes(lTimerRange).ToString() + StringFunctions.vbCrLf()
                  + "Jetzt:\t" + DateTime.Now.ToString() );
              }
              //---------
              oClientInfo.oSessionCache.gbSetValue("TimerService", "CancelThread", "Reason", 1);
              break;
            }
          }
          //-----------------
          byte[] bytMaildata = null;
          //-----------------
		  KeyValuePair<string, long> oKeyValuePair = oHandler.gGetMessageInfo(lMailCount);
          // The handler supplies each message's ID and its size in bytes; messages with an empty
          // ID are neither counted, fetched nor deleted.
          string sMessageID = oKeyValuePair.Key;
          long lMessageSize = oKeyValuePair.Value;

          if (bLogMailInfos) oClientInfo.LogSysEvent("Abrufen Postfach:"+lFolderID.ToString() + StringFunctions.vbCrLf() +"MessageID:" + sMessageID);
          //--------------------------------------------------------
          if (sMessageID.bIsNotNullOrEmpty())
          {
            lMailCountChecked++;
            //---------
            EMail oMail = null;
			byte[] bytTempMailData = null;
			MessageMime oMessage = null;
			bool bJustHeaders = false;
            // An existing mail is searched first in this folder and then under folder id 0. When
            // one is found, its MailDate in tdMailInfos (MinValue if absent) decides server
            // deletion in the else branch.
            int lMailIDExisting = mlGetMailID(oClientInfo, sMessageID, lFolderID);
            if (lMailIDExisting == 0) lMailIDExisting = mlGetMailID(oClientInfo, sMessageID, 0);
            bool bMailExists = lMailIDExisting != 0;
            //---------------------------------
            if (!bMailExists)
            {
              // A message size of 0 with a nonzero limit fails this test and takes the
              // headers-only branch.
              if ((lMessageSize > 0 && lMessageSize <= lMaxMailGroesse * 1000000) ||  lMaxMailGroesse == 0)
              {
                if ( !bLogMailUnchecked)
                {
                  //---------
                  //hole den Header der Mail zum schnellen Laden aus
                  try
                  {
                    // Header fetch errors are swallowed; a null result just means no pre-check,
                    // and the full download below still runs.
                    bytTempMailData = oHandler.gGetMessageHeaders(lMailCount);
                  }
                  catch (Exception)
                  {
                    bytTempMailData = null;
                  }
                  //---------
                  if (bytTempMailData != null)
                  {
                    //---------
                    oMessage = new MessageMime();
                    // With bCheckExists set, goParseMail can mark the message as already stored by
                    // its header content, and the full download is then skipped.
                    oMessage.bCheckExists = true;
                    //---------
                    if (bPop3MailPrefetch)
                    {
                        oMessage.lPrefetchedFolderID = lLocalFolderID;
                        oMessage.oPrefetchedMails = oPrefetchedLocalFolderMails;
                    }
                    //---------
                    oMail = oMessage.goParseMail(oClientInfo, bytTempMailData, lFolderID, true);
                    if(oMail != null)
                    {
                      //---------
                      //aktualiesiere "unbearbeitete" Mails
                      if (oMessage.bExistingMail)
                      {
                        // A match found this way counts as existing: it is deleted from the server
                        // when bDeleteExistingMails is set, or when bDelete is set and the
                        // lifetime has expired.
                        bMailExists = true;
                        //---------
                        if (bDeleteExistingMails || (bDelete && mbServerLifetimeExpired(lServerLifetimeDays, oMail.dtDate)))
                          oHandler.gbDeleteMessage(lMailCount);
                      }
                    }
                  }
                }
              }
              else
              {
                //---------
                //Verhinden des Download:	bJustHeaders=True -> kommt die Mail oder der Header?
                bJustHeaders = true;
                // Oversized messages are counted in LargeMails and stored from headers alone.
                // Server deletion after a save requires !bJustHeaders, so they are not deleted
                // from the server in this pass.
                lMailCountLarge++;
                //---------
                //hole den Header der Mail zum schnellen Laden aus
                try
                {
                  bytMaildata = oHandler.gGetMessageHeaders(lMailCount);
                }
                catch (Exception)
                {
                  bytMaildata = null;
                }
              }
              //---------
              if (!bMailExists)
              {
                if (bLogMailInfos)
                {
                  // This increment happens only when LogInfo is set, so the logged Nummer shows a
                  // running number for the message.
                  lMailCountOK++;
                  oClientInfo.LogSysEvent("Abruf: " + StringFunctions.vbCrLf() 
                      + "Postfach:\t" + lFolderID.ToString() + StringFunctions.vbCrLf() 
                      + "Message:\t" + sMessageID + StringFunctions.vbCrLf() + "Size:\t\t" + lMessageSize.ToString() + StringFunctions.vbCrLf() 
                      + "Large:\t" + bJustHeaders.ToString() + StringFunctions.vbCrLf() + "Nummer:\t" + lMailCountOK.ToString() + StringFunctions.vbCrLf() 
                      + "TimerStart:\t" + dtTimerStart.ToString() + StringFunctions.vbCrLf()
                      + "TimerZeitraum: " + dtTimerStart.AddMinutes(lTimerRange).ToString() + StringFunctions.vbCrLf()
                      + "TimerJetzt:\t" + DateTime.Now.ToString() + StringFunctions.vbCrLf()
                      );
                }
                //---------
                if (bJustHeaders == false)
                {
                  // A failed download is counted in lMailCountErrors and the message is skipped,
                  // leaving it on the server.
                  try
                  {
                    //---------
                    //lade Mail herunter
                    bytMaildata = oHandler.gGetMessage(lMailCount);
                  }
                  catch (Exception)
                  {
                    lMailCountErrors++;
                    bytMaildata = null;
                  }
                }
                //---------
                if ( bytMaildata != null)
                {
                  //---------
                  lMailIDExisting = 0;
                  // lMailIDExisting is reset so that gbSaveMail fills it by ref with the MailID of
                  // the stored or matched mail.
                  MessageMime  oSaveMessage = new MessageMime();
                  // The existence check during saving is enabled exactly when the header pre-check
                  // was skipped or only headers are being saved.
                  oSaveMessage.bCheckExists = bLogMailUnchecked || bJustHeaders;
                  //---------
                  try
                  {
                    //---------
                    if (oSaveMessage.gbSaveMail(oClientInfo, null, lFolderID, sMessageID, ref lMailIDExisting, bMasterFolder, sPermission, bJustHeaders, bytMaildata) == false)
                    {
                      lMailCountErrors++;
                    }
                    else
                    {
                      if (oSaveMessage.bExistingMail == false)
                      {
                        // Deleting after a fresh save needs oMail from the header pre-check. With
                        // GetMailsUnchecked true, oMail stays null, so newly saved mails remain on
                        // the server in this pass.
                        lMailCountOK++;
                        //---------
                        if (oMail != null &&  bDelete && !bJustHeaders && mbServerLifetimeExpired(lServerLifetimeDays, oMail.dtDate))
                        {
                          //---------
                          oHandler.gbDeleteMessage(lMailCount);
                        }
                      }

                      // Mailing-list forwarding runs for newly stored mail, and for every
                      // successful save when no existence check was requested.
                      if (oSaveMessage.bExistingMail == false || !oSaveMessage.bCheckExists)
                      {
                        EMail  oMail2 = new EMail();
                        // The stored mail is reloaded by the MailID from gbSaveMail, with the
                        // folder owner read earlier from tdMailFolders.
                        oMail2.gbLoadInfo(oClientInfo, lMailIDExisting, false, sMailOwner);
                        
                        MailTools.MailTools.gbForwardMailingList(oClientInfo, oMail2);
                      }

                    }
                  }
                  catch (wfSysException ex)
                  {
                    // Save exceptions replace oErrors with a short marker and the loop continues;
                    // these cases do not raise lMailCountErrors.
                    oClientInfo.oErrors.bClear();
                    oClientInfo.oErrors.bAdd("SaveMail failed /01");
                  }
                  catch (Exception ex)
                  {
                    oClientInfo.oErrors.bClear();
                    //---------
                    oClientInfo.oErrors.bAdd("SaveMail failed /02");
                  }
                }
              }
            }
            else
            {
              //---------
              if (bDeleteExistingMails || (bDelete && mbServerLifetimeExpired(lServerLifetimeDays, DataMethods.gdtGetDBValue(oClientInfo, "MailDate", "tdMailInfos", "MailID=" + lMailIDExisting.ToString(), DateTime.MinValue, wfEnumDataSources.wfDataSourceData))))
                oHandler.gbDeleteMessage(lMailCount);
            }
          }
          //---------
          lMailCount = lMailCount - 1;
        }
        //---------
        oHandler.Logout();
        //---------
        oClientInfo.oSessionCache.gbSetValue("Mail", "Pop3", "Count", lMailCountOK);
        //---------
        oClientInfo.oSessionCache.gbSetValue("Mail", "Pop3", "ErrCount", lMailCountErrors);
        //---------
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "CheckedMails", lMailCountChecked.ToString());
        // CheckedMails counts only messages with a non-empty ID that were reached before any
        // timeout.
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "LargeMails", lMailCountLarge.ToString());
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "ErrMails", lMailCountErrors.ToString());
        //---------
        return true;
      }
      catch (Exception  ex)
      {
        //---------
        oClientInfo.LogSysEvent("Fehler Postfach abrufen, FolderID: " + lFolderID.ToString() 
            + StringFunctions.vbCrLf() + "Start:\t\t" + dtTimerStart.ToString() + StringFunctions.vbCrLf()
          + "Zeitraum:\t" + dtTimerStart.AddMinutes(lTimerRange).ToString() + StringFunctions.vbCrLf()
          + "Jetzt:\t\t" + DateTime.Now.ToString()
          + StringFunctions.vbCrLf() + StringFunctions.vbCrLf() 
          + "oHandler.Status:\t\t" + oHandler?.Status 
                                   + StringFunctions.vbCrLf() + "Exception.Message:\t" + ex.Message
                                   + StringFunctions.vbCrLf() + "Exception.StackTrace: " + StringFunctions.vbCrLf() + ex.StackTrace);
        // Any unexpected error also sets the TimerService CancelThread reason and adds a
        // translated entry to the folder's mail error log.
        oClientInfo.oSessionCache.gbSetValue("TimerService", "CancelThread", "Reason", 1);
        string sErrorMessage = Dictionary.gsTranslate(oClientInfo, "Fehler beim Übertragen der E-Mails (FolderID:$1$):");
        sErrorMessage = StringFunctions.Replace(sErrorMessage, "$1$", lFolderID, true);
        MailTools.MailTools.gbAddMailErrorLog(oClientInfo, lFolderID, sErrorMessage);
        return false;
      }
      finally
      {
        // span.Minutes and span.Seconds are components of the span, so a 75-second run is stored
        // as "1 min 15 sec", and GetMailDurationSeconds holds the full total.
        DateTime dtStop = DateTime.Now;
        TimeSpan span = dtStop - dtStart;

        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "GetMailDuration", DataTools.gsStr2Sql(span.Minutes.ToString() + " min " + span.Seconds.ToString() + " sec " + DateTime.Now.ToString()));
        FolderFunctions.gbUpdateMailFolderProperties(oClientInfo, lFolderID, "GetMailDurationSeconds", DataTools.gsStr2Sql(span.TotalSeconds.ToString()));
        //let the client go into long mail processing sleep mode
        if (span.TotalSeconds > 2)
        {
          // IMAPLongFolderSeconds defaults to 180 and IMAPLongFolderTimeFactor to 10. For example,
          // a 200-second run exceeds 180, so LastTimerTick is moved to now plus 2000 seconds. The
          // update applies only where the current tick is earlier, so it never moves the tick
          // backwards.
          int time = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "IMAPLongFolderSeconds", ""));
          if (time == 0) time = 180; //default for testing 
          if (span.TotalSeconds > time)
          {
            oClientInfo.LogSysEvent("LongMailFolder POP3: " + lFolderID.ToString() + " " + span.Minutes.ToString() + ":" + span.Seconds.ToString());
            //
            int factor = DataTypeFunctions.glCInt(Settings.gsGetSetting(oClientInfo, "IMAPLongFolderTimeFactor", ""));
            if (factor == 0) factor = 10; //default for testing 
            //
            double dAddSeconds = (span.TotalSeconds * factor);
            //
            DataMethods2.glDBUpdate(oClientInfo, "tsDatabases", "LastTimerTick=" + DataTools.gsDateTime2Sql(DateTime.Now.AddSeconds(dAddSeconds)), 
                "DatabaseName = " + DataTools.gsStr2Sql(oClientInfo.oClientProperties.get_sCurrentDatabase(false)) + 
                " AND LastTimerTick<" + DataTools.gsDateTime2Sql(DateTime.Now.AddSeconds(dAddSeconds)), 
                wfEnumDataSources.wfDataSourceData);
          }
        }
      }
    }

    /// <summary>Hilfsmethode für die Prüfung der Anzahl von Tagen, wie lange die Mail auf dem 
    /// Server verbleiben darf</summary>
    /// <param name="lServerLifetimeDays">Anzahl möglicher Tage</param>
    /// <param name="dtMailDate">Mail-Datum</param>
    bool mbServerLifetimeExpired( int lServerLifetimeDays, DateTime dtMailDate) 
    {
      // Expiry rule: when lServerLifetimeDays > 0, the mail has expired once its date plus that
      // many days is before now. For example, with 14 days, a mail from the 1st has expired on the
      // 16th. Zero or negative days always count as expired.
      try
      {
        if (DateTime.MinValue < dtMailDate  &&  dtMailDate < System.DateTime.MaxValue)
        {
        }
      }
      catch (Exception ex)
      {
        return false;
      }
      //---------
      if (lServerLifetimeDays > 0)
      {
        //---------
        if ( dtMailDate.AddDays(lServerLifetimeDays) < System.DateTime.Now)
          return true;
        return false;
      }
      //---------
      return true;
    }
    #endregion

    /// <summary>
    /// The query selects mails with a MessageID whose OrigFolderID is 0 or this folder. Each key
    /// joins the MessageID with MailDate formatted in the current culture, and the first MailID for
    /// a duplicate key is kept. On error, the failing ID is logged and the entries read so far are
    /// returned.
    /// </summary>
    private Dictionary<string, int> moPrefetchedLocalFolderMails(ClientInfo oClientInfo, int lFolderID)
    {
      Dictionary<string, int> mails = new Dictionary<string, int>();

      string messageID = "";

      try
      {
        Recordset record = DataMethods.grsGetDBRecordset(oClientInfo, "MailID,MessageID,MailDate", 
            "tdMailInfos", "MessageID IS NOT NULL AND (OrigFolderID=0 OR OrigFolderID=" + lFolderID.ToString() + ")", "", "", wfEnumDataSources.wfDataSourceData);
        while (record.EOF == false)
        {
          messageID = record["MessageID"].sValue + record["MailDate"].dtValue.ToString();
          if (mails.ContainsKey(messageID) == false)
            mails.Add(messageID, record["MailID"].lValue);
          //
          record.MoveNext();
        }
      }
      catch (Exception ex)
      {
        oClientInfo.LogSysEvent("moPrefetchedLocalFolderMails Fehler in FolderID: " + lFolderID.ToString() + " sMessageID:" + messageID 
            + " Meldung:" + ex.Message );
      }

      return mails;
    }
  }
}
