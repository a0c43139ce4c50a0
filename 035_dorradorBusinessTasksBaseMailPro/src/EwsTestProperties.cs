/*
 * Runs a step-by-step configuration check for one mail folder and records every outcome as a
 * numbered row in tsTempMailCheckFolder for the current user. gbCheckFolderProperties loads the
 * folder's stored properties, logs in through EwsHandler, selects the inbox, optionally sends a
 * test mail either over EWS or through an EmailClient, and then logs out. Each stage reports
 * through mbAddResultEntry, which shares one step counter with the caller by ref. Every return
 * statement yields true, so failures show up only as Error rows.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.Sys.Email;


namespace dorrador.BusinessTasks.Base.MailProvider.Ews
{
    /// <summary>
    /// Diese Repliz dient der Prüfung der Postfacheigenschaften auf korrekte Einstellungen
    /// </summary>
    public class EwsTestProperties
    {
        /// <summary>
        /// Diese Funktion prüft die Ordnereigenschaften aus der Datenbank auf korrekte Einstellungen
        /// </summary>
        /// <param name="oClientInfo"></param>
        /// <param name="lFolderID"></param>
        /// <returns></returns>
        public static bool gbCheckFolderProperties(ClientInfo oClientInfo, int lFolderID)
        {
            // The "T" format gives the time in the long time pattern of the current culture,
            // appended after the translated start text.
            string sRet = Dictionary.gsTranslate(oClientInfo, "Start der Konfigurationsprüfung:") + " " + DateTime.Now.ToString("T");
            // The counter must start at 0 so that this first entry clears the user's earlier rows
            // for the folder; afterwards it stays at 1 or more.
            int lCheckStep = 0;
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);
            
            // FolderID muss übergeben werden
            if (lFolderID == 0)
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Es wurde kein Postfach zur Prüfung übergeben.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
                // The check ends here; no EWS handler exists yet, so there is nothing to log out.
                return true;
            }
            
            // Zugangsdaten zum einbinden per EWS müssen im Ordner hinterlegt sein
            DynamicObject oFolderProps = EwsDBFunctions.goLoadFolderProperties(oClientInfo, lFolderID);
            // Fewer than two stored properties counts as no configuration, so a folder with only
            // one property also stops here.
            if (oFolderProps.lPropertyCount < 2)
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Es sind keine Konfigurationseinträge gespeichert. Tragen Sie diese in den Postfachdetails ein.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
                return true;
            }

            sRet = Dictionary.gsTranslate(oClientInfo, "Es sind Konfigurationseinträge vorhanden.");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);

            // EWS Login
            EwsHandler oEwsHandler = new EwsHandler(oClientInfo);
            if (!oEwsHandler.gbLogin(oFolderProps))
            {
                // The message is whatever error text the failed login left in oClientInfo.oErrors.
                sRet = oClientInfo.oErrors.sErrText();
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
                // Login failed, so the check returns without calling gbLogout.
                return true;
            }

            sRet = Dictionary.gsTranslate(oClientInfo, "Die Anmeldung am Postfach konnte erfolgreich durchgeführt werden.");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);
            
            // Postfach öffnen
            long lMailCount = oEwsHandler.lSelectFolder(Rebex.Net.EwsFolderId.Inbox);
            // The fixed Inbox folder ID is selected here; -1 marks a failed selection, while any
            // other value is taken as the item count.
            if (lMailCount == -1)
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Öffnen des Postfach-Ordners ist fehlgeschlagen.");
                sRet += Dictionary.gsTranslate(oClientInfo, "Name des Ews-Ordners:");
                // The stored MailFolderName is appended only to help identify the folder in the
                // message.
                sRet += " " + oFolderProps.get_sProp("MailFolderName", "");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
                return true;
            }

            sRet = Dictionary.gsTranslate(oClientInfo, "In dem Postfach befinden sich $1$ Items.");
            // The placeholder is replaced after translation so translated texts keep $1$; a count
            // of 42 yields "... 42 Items.".
            sRet = sRet.Replace("$1$", DataTypeFunctions.gsCStr(lMailCount));
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);

            // Test e-Mail versenden
            string email = oFolderProps.get_sProp("EMail", "");
            // The EMail property is the test recipient; when it is empty or missing, no mail is
            // sent and only a Hint row is written.
            if (string.IsNullOrEmpty(email) == false)
            {
                try
                {
                    // Looks for any active folder that has SendWithEWS set to -1 and whose User
                    // property equals this folder's User value; the parameter named EMail is bound
                    // to the User property, not to the recipient.
                    if (DataMethods.gbDBExistsPQ(oClientInfo, "1", "tdMailFolders f INNER JOIN tdMailFolderProperties p ON f.MailFolderID=p.MailFolderID AND p.PropertyName='SendWithEWS' AND p.PropertyValue='-1' INNER JOIN tdMailFolderProperties p2 ON f.MailFolderID = p2.MailFolderID AND p2.PropertyName='User' AND p2.PropertyValue=@EMail", "f.InActive=0", new QueryParams("EMail", oFolderProps.get_sProp("User", "")), dorrador.Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                    {
                        // The EWS send returns no result here, so the success row is written
                        // unless it throws, in which case the catch below reports the error.
                        oEwsHandler.mSendMessage(oFolderProps.get_sProp("User", ""), email,
                                                            Dictionary.gsTranslate(oClientInfo, "Test Postfachkonfiguration"),
                                                            Dictionary.gsTranslate(oClientInfo, "Dieses Postfach wurde richtig eingerichtet."));
                        sRet = Dictionary.gsTranslate(oClientInfo, "Die Testmail wurde erfolgreich versendet.");
                        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);
                    }
                    else
                    {
                        EmailClient oClient;
                        // Uses the Rebex-based client when the global default MailSendUseRebex
                        // (UserID 'ALL') reads true; a missing entry falls back to false and the
                        // plain client.
                        if (DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='MailSendUseRebex' AND UserID='ALL'", false)) oClient = new EmailClientRebex();
                        else oClient = new EmailClient();
                        // Configures the client for the folder's User account; the result of this
                        // setup is not checked before sending.
                        oClient.gbSetUpClient(oClientInfo, oFolderProps.get_sProp("User", ""));
                        oClient.bAllowAsyncTransfer = false; // Fehlermeldungen sollen sofort gezeigt werden
                        // Sends as oClient.sSender, the sender the setup determined, in plain text
                        // with normal importance; a false result becomes an Error row.
                        if (oClient.bSendDirect(oClientInfo, email, oClient.sSender,
                                                            Dictionary.gsTranslate(oClientInfo, "Test Postfachkonfiguration"),
                                                            Dictionary.gsTranslate(oClientInfo, "Dieses Postfach wurde richtig eingerichtet."),
                                                            wfEnumBodyFormat.Text,
                                                            true, true, wfEnumImportance.Normal))
                        {
                            sRet = Dictionary.gsTranslate(oClientInfo, "Die Testmail wurde erfolgreich versendet.");
                            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);
                        }
                        else
                        {
                            sRet = Dictionary.gsTranslate(oClientInfo, "Die Testmail konnte nicht versendet werden.");
                            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
                        }
                    }
                }
                catch
                {
                    // Any exception from either send path lands here; its details are dropped and
                    // only a generic error row is written.
                    sRet = Dictionary.gsTranslate(oClientInfo, "Fehler beim Versenden der Test-Email.");
                    mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
                }
            }
            else
            {
                sRet = Dictionary.gsTranslate(oClientInfo, "Es wurde keine E-Mail Adresse angegeben. Es kann daher keine Testmail versendet werden.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Hint);
            }

            // Verbindung beenden
            if (!oEwsHandler.gbLogout(true))
            {
                // A failed logout is only reported; the check still goes on to write the closing
                // entry.
                sRet = Dictionary.gsTranslate(oClientInfo, "Die Verbindung zum Postfach konnte nicht geschlossen werden.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Error);
            }

            sRet = Dictionary.gsTranslate(oClientInfo, "Ende der Konfigurationsprüfung");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sRet, (int)CheckResultType.Info);
            return true;
        }

        /// <summary>
        /// Diese Funktion fügt einen Eintrag in die Konfigurationsprüfung ein
        /// </summary>
        /// <param name="oClientinfo"></param>
        /// <param name="lCheckStep"></param>
        /// <param name="lFolderID"></param>
        /// <param name="sCheckResultText"></param>
        /// <param name="lCheckResultType"></param>
        /// <returns></returns>
        private static bool mbAddResultEntry(ClientInfo oClientinfo, ref int lCheckStep, int lFolderID, string sCheckResultText, int lCheckResultType)
        {
            // Writes one result row; an exception is logged through LogSysEvent and turned into
            // false, which the callers do not evaluate.
            try
            {
                // Rows are keyed by the current user's initials together with the folder ID, so
                // different users checking the same folder keep separate results.
                QueryParams qp = new QueryParams("User", oClientinfo.oClientProperties.sCurrentUser);
                qp.AddParamInt("FolderID", lFolderID);

                // Wenn am Anfang eines Folders eingefügt wird, dann alle eigenen Postfacheinträge löschen
                if (lCheckStep == 0) DataMethods2.glDBDeletePQ(oClientinfo, "tsTempMailCheckFolder", "UserInitials=@User AND FolderID=@FolderID", qp);
                
                // The step is incremented before the insert, so rows are numbered 1, 2, 3 and the
                // caller's counter advances through the ref parameter.
                lCheckStep = (lCheckStep + 1);
                qp.AddParamInt("CheckStep", lCheckStep);
                // The result type is written into the SQL as its integer value, while user, step
                // and folder are passed as parameters.
                DataMethods2.glDBExecutePQ(oClientinfo,
                                    "INSERT tsTempMailCheckFolder(UserInitials,CheckStep,FolderID,CheckResultType) VALUES(@User,@CheckStep,@FolderID," + lCheckResultType.ToString() + ")", qp);
                // The text is stored in a second statement that finds the just-inserted row by
                // user, folder and step, so the step number must be unique per check.
                DataMethods2.gbUpdateMemoPQ(oClientinfo, "tsTempMailCheckFolder", "CheckResultText", sCheckResultText, "UserInitials=@User AND FolderID=@FolderID AND CheckStep=@CheckStep", qp);
                return true;
            }
            catch (Exception exception)
            {
                oClientinfo.LogSysEvent(exception.ToString());
                return false;
            }
        }
    }
}
