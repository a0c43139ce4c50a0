/*
 * Runs a configuration check of a stored mailbox, logging each step as a row for the current user,
 * and looks up locally stored mails by provider ID. gbCheckFolderProperties logs a start entry,
 * loads the folder properties, logs in over POP3, reports the message count, sends a test mail to
 * the folder's address and logs out, calling mbAddResultEntry for each outcome. The first entry
 * clears earlier rows for the same user and folder, and a shared ref counter numbers the rest. The
 * lookup helpers search tdMailInfos in the given folder and in folder 0.
 */
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Email;
using dorrador.Sys.Main;
using dorrador.Sys.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace dorrador.BusinessTasks.Base.MailProvider.Pop3
{     
  public class Pop3Functions
  {
    /// <summary>
    /// Returns false only when PopClient.gbLogin reports failure. Every other outcome returns true,
    /// including a missing folder, missing settings, an exception during login or a failed test
    /// mail, and the result is found in the logged entries. Successful steps are logged as type 0
    /// and failures as 1 or 2.
    /// </summary>
    public static bool gbCheckFolderProperties(ClientInfo oClientInfo, Int32 lFolderID)
    {
      #region Es soll immer der erste Schritt angezeigt werden.
      // Must start at 0 so the first mbAddResultEntry call deletes the previous run's rows.
      Int32 lCheckStep = 0;
      String sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Start der Konfigurationsprüfung:") + " " + DateTime.Now.ToString();
      mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 0);
      #endregion
      if (lFolderID == 0)
      {
        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es wurde kein Postfach zur Prüfung übergeben.");
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 1);
        return true;
      }

      DynamicObject oFolderInfo = null;
      #region Öffnen der Ordnereigenschaften
      oFolderInfo = FolderFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
      // A folder with fewer than two properties counts as unconfigured.
      if (oFolderInfo.lPropertyCount < 2)
      {
        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es sind keine Konfigurationseinträge gespeichert. Tragen Sie diese in den Postfachdetails ein.");
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 1);
        return true;
      }
      else
      {
        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es sind Konfigurationseinträge vorhanden.");
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 0);
      }
      #endregion

      dorrador.BusinessTasks.Base.MailProvider.Pop3Transfer.Handler oPOPStreamHandler = null;
      #region versuche zu öffnen
      try
      {
        // PopClient.gbLogin fills oPOPStreamHandler through ref, and the message count below is
        // read from it.
        if (PopClient.gbLogin(oClientInfo, oFolderInfo, ref oPOPStreamHandler))
        {
          sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Das Postfach konnte erfolgreich geöffnet werden.");
          mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 0);
        }
        else
        {
          sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Öffnen des Postfachs.");
          mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 1);
          return false;
        }
        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "In dem Postfach befinden sich $1$ Nachrichten.");
        sCheckResultText = StringFunctions.Replace(sCheckResultText, "$1$", oPOPStreamHandler.MessageCount.ToString(), true);
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 0);
      }
      catch (Exception e)
      {
        // An exception from login or from reading the count logs two type 1 entries, a translated
        // text and the exception message, and returns true without logging out.
        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Anzahl der Nachrichten konnte nicht geprüft werden.");
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 1);
        sCheckResultText = e.Message;
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 1);
        return true;
      }
      #endregion

      #region versenden einer TestMail
      String sMailAddress = oFolderInfo.get_sProp("EMail");
      // Without an address no test mail can be sent, so the check logs out and stops with a type 2
      // entry.
      if (sMailAddress.bIsNotNullOrEmpty())
      {
        // EmailClientRebex is used when the MailSendUseRebex value for UserID 'ALL' in
        // tdMailDefaultProperties reads true, and the plain EmailClient otherwise. The client is
        // set up for the folder's User and made to send synchronously.
        EmailClient oEmailClient = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='MailSendUseRebex' AND UserID='ALL'", false, wfEnumDataSources.wfDataSourceData) ? new EmailClientRebex() : new EmailClient();
        oEmailClient.gbSetUpClient(oClientInfo, oFolderInfo.get_sProp("User"));
        oEmailClient.bAllowAsyncTransfer = false;
        String sMessage = String.Concat("<div>", Dictionary.gsTranslate(oClientInfo, "Dieses Postfach wurde eingerichtet."), "</div>");
        // For addresses containing "dorrador" the body also carries the database, application and
        // user, so the receiver can tell which installation sent it.
        if (StringFunctions.InStr(-1, sMailAddress, "dorrador") > 0)
        {
          sMessage = String.Concat(sMessage, "<div>", sMailAddress, "</div>", "<div>", oClientInfo.oClientProperties.get_sCurrentDatabase(), "</div>", "<div>", oClientInfo.sAppName, "</div>", "<div>", User.gsGetUserDesc(oClientInfo), "</div>");
        }
        // The test mail goes from the client's sender to the folder's own address as
        // low-importance HTML.
        if (!oEmailClient.bSendDirect(oClientInfo, sMailAddress, oEmailClient.sSender, Dictionary.gsTranslate(oClientInfo, "Test Postfachkonfiguration"), sMessage, wfEnumBodyFormat.wfeHTML, true, true, wfEnumImportance.wfeImportanceLow))
        {
          sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Testmail konnte nicht versendet werden.");
          // A failed test mail closes the POP3 session by QUIT before returning.
          mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 2);
          oPOPStreamHandler.Logout();
          return true;
        }
      }
      else
      {
        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es wurde keine E-Mail Adresse angegeben. Es kann daher keine Testmail versendet werden.");
        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 2);
        oPOPStreamHandler.Logout();
        return true;
      }
      sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Testmail wurde erfolgreich versendet.");
      mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 0);
      #endregion

      // QUIT is sent here once every step has passed.
      oPOPStreamHandler.Logout();
      sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Ende der Konfigurationsprüfung");
      mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, 0);
      return true;
    }

    /// <summary>
    /// Builds a WHERE clause for one property of a mail folder. The folder number is inlined and
    /// the name goes through gs2Sql, so (5, name) gives 'MailFolderID=5 AND PropertyName=' followed
    /// by gs2Sql's result.
    /// </summary>
    internal static string msGetMailFolderClause(Int32 lFolderID, string sPropertyName)
    {
      return "MailFolderID=" + lFolderID + " AND PropertyName=" + sPropertyName.gs2Sql();
    }

    #region Logmethode für die Ordnerprüfung
    /// <summary>
    /// Writes one check entry. On the first call (lCheckStep 0) it deletes the user's rows for this
    /// folder, then increments lCheckStep, inserts a row with that step and type, and writes the
    /// text with a separate memo update keyed by user, folder and step. The first entry gets step
    /// 1, the next step 2. An exception is logged through LogSysEvent and returns false, possibly
    /// after the counter has already moved on.
    /// </summary>
    private static bool mbAddResultEntry(ClientInfo oclientinfo, ref Int32 lCheckStep, Int32 lFolderID, string sCheckResultText, int lCheckResultType)
    {
      try
      {
        QueryParams oParams = new QueryParams("User", oclientinfo.oClientProperties.sCurrentUser);
        oParams.AddParamInt("FolderID", lFolderID);
        if (lCheckStep == 0)
        {
          DataMethods2.glDBDeletePQ(oclientinfo, "tsTempMailCheckFolder", "UserInitials=@User AND FolderID=@FolderID", oParams);
        }
        lCheckStep++;
        oParams.AddParamInt("CheckStep", lCheckStep);
        DataMethods2.glDBExecutePQ(oclientinfo, "INSERT tsTempMailCheckFolder(UserInitials,CheckStep,FolderID,CheckResultType) VALUES(@User,@CheckStep,@FolderID," + lCheckResultType + ")", oParams);
        DataMethods2.gbUpdateMemoPQ(oclientinfo, "tsTempMailCheckFolder", "CheckResultText", sCheckResultText, "UserInitials=@User AND FolderID=@FolderID AND CheckStep=@CheckStep", oParams);
        return true;
      }
      catch (Exception ex)
      {
        oclientinfo.LogSysEvent((ex).ToString());
        return false;
      }
    }
    #endregion

    #region Abgleich Datenmenge
    /// <summary>
    /// Loads the tdMailInfos rows for the folder and provider ID. Returns the MailID of the first
    /// row whose MessageProviderID equals sUniqueID by case-sensitive ordinal comparison, or 0 if
    /// none does.
    /// </summary>
    internal static Int32 mlGetMailID(ClientInfo oClientInfo, string sUniqueID, Int32 lFolderID)
    {
      QueryParams oParams = new QueryParams("ID", sUniqueID);
      oParams.AddParamInt("FolderID", lFolderID);
      FastRecordset oRS = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "MailID,MessageProviderID", "tdMailInfos", "OrigFolderID=@FolderID AND MessageProviderID=@ID ", oParams, "", "", wfEnumDataSources.wfDataSourceData);
      while (!oRS.EOF)
      {
        if (sUniqueID == oRS[1].sValue)
          return oRS[0].lValue;
        oRS.MoveNext();
      }
      return 0;
    }

    /// <summary>
    /// A mail counts as present if it is found in the given folder or, failing that, in folder 0.
    /// </summary>
    internal static bool mbMailExists(ClientInfo oClientInfo, string sUniqueID, Int32 lFolderID)
    {
      if (mlGetMailID(oClientInfo, sUniqueID, lFolderID) != 0)
      {
        return true;
      }
      return (mlGetMailID(oClientInfo, sUniqueID, 0) != 0);
    }

    /// <summary>
    /// Collects every non-null MessageProviderID from the folder and from folder 0 into one set, so
    /// an ID present in both appears only once.
    /// </summary>
    internal static HashSet<string> mGetLocalMailIds(ClientInfo oClientInfo, string sUniqueID, int lFolderID)
    {
      HashSet<string> oMessageProviderIDs = new HashSet<string>();
      FastRecordset oRS = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "MessageProviderID", "tdMailInfos", "OrigFolderID=@FolderID AND MessageProviderID IS NOT NULL", new QueryParams("FolderID", lFolderID), "", "", wfEnumDataSources.wfDataSourceData);
      while (!oRS.EOF)
      {
        oMessageProviderIDs.Add(oRS[0].sValue);
        oRS.MoveNext();
      }
      oRS = DataMethods.gfrsGetFastRecordsetPQ(oClientInfo, "MessageProviderID", "tdMailInfos", "OrigFolderID=@FolderID AND MessageProviderID IS NOT NULL", new QueryParams("FolderID", 0), "", "", wfEnumDataSources.wfDataSourceData);
      while (!oRS.EOF)
      {
        oMessageProviderIDs.Add(oRS[0].sValue);
        oRS.MoveNext();
      }
      return oMessageProviderIDs;
    }
    #endregion
  }
}
