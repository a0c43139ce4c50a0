/*
 * Runs a step-by-step check of a stored IMAP mailbox configuration and records each outcome as a
 * numbered row for the current user and folder. gbCheckFolderProperties loads the folder
 * properties, logs in, selects the folder, sends a test mail when an address is configured, logs
 * out, and writes a result entry through mbAddResultEntry after each stage. The step counter is
 * passed by ref to every entry call, and the first call, made with the counter at zero, clears the
 * earlier rows of that user and folder. A further helper fills empty SMTP settings of an email
 * client from default properties stored for all users.
 */
namespace dorrador.BusinessTasks.Base.MailProvider.Imap
{
    using dorrador.Sys;
    using dorrador.Sys.Main;
    using System;
    using System.Collections.Generic;
    using dorrador.Sys.Data;
    using dorrador.Sys.Email;
    using dorrador.Sys.Tools;

    public class ImapTestProperties
    {
        /// <summary>
        /// Every return statement yields true, so the outcome is read from the result rows. A
        /// missing folder id, too few properties, a failed login or a failed folder selection each
        /// add an error row and return before the closing entry.
        /// </summary>
        public static bool gbCheckFolderProperties(ClientInfo oClientInfo, int lFolderID)
        {
            // Starting at 0 makes the first entry delete old rows; each entry then raises it, so
            // the entries of one run get steps 1, 2, 3 and so on.
            int lCheckStep = 0;
            string sCheckResultText;
            ImapHandler oIMAPHandler = null;
            DynamicObject oDyn = null;
            long lResult;
            string sMailAddress = string.Empty;

            // The "T" pattern formats the current time in the culture's long time form.
            sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Start der Konfigurationsprüfung:") + " " + DateTime.Now.ToString("T");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.genericInfoCriteria);

            // A folder id of 0 counts as no mailbox, and the error row is still stored under
            // folder 0.
            if (lFolderID == 0)
            {
                sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es wurde kein Postfach zur Prüfung übergeben.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
                return true;
            }

            oDyn = FolderFunctionsImap.goLoadFolderProperties(oClientInfo, lFolderID);
            // Fewer than two loaded properties is treated as no stored configuration.
            if (oDyn.lPropertyCount < 2)
            {
                sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es sind keine Konfigurationseinträge gespeichert. Tragen Sie diese in den Postfachdetails ein.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
                return true;
            }

            sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es sind Konfigurationseinträge vorhanden.");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.genericInfoCriteria);
            oIMAPHandler = new ImapHandler(oClientInfo);

            if (!oIMAPHandler.gbLogin(oDyn))
            {
                // The login failure text comes from the client's error collection rather than from
                // a translated message.
                sCheckResultText = oClientInfo.oErrors.sErrText();
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
                return true;
            }
            sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Anmeldung am Postfach konnte erfolgreich durchgeführt werden.");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.genericInfoCriteria);

            // A result of -1 means the folder could not be selected; any other value is reported
            // as the message count.
            lResult = oIMAPHandler.lSelectFolder(oDyn, true);
            if (lResult == -1)
            {
                sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Öffnen des Postfach-Ordners ist fehlgeschlagen.");
                // The two translated parts are joined without a separator; only the folder name
                // gets a leading space.
                sCheckResultText = sCheckResultText + Dictionary.gsTranslate(oClientInfo, "Name des Imap-Ordners:");
                sCheckResultText = sCheckResultText + " " + oDyn.get_sProp("ImapFolderName", "");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
                return true;
            }

            sCheckResultText = Dictionary.gsTranslate(oClientInfo, "In dem Postfach befinden sich $1$ Nachrichten.");
            // The placeholder $1$ is replaced with the count, so a result of 12 yields "In dem
            // Postfach befinden sich 12 Nachrichten."
            sCheckResultText = StringFunctions.Replace(sCheckResultText, "$1$", DataTypeFunctions.gsCStr(lResult), true);
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.genericInfoCriteria);

            // The EMail property is the recipient of the test mail; if it is empty, a warning row
            // is written and no mail is sent.
            sMailAddress = oDyn.get_sProp("EMail", "");

            if (sMailAddress.bIsNotNullOrEmpty())
            {
                try
                {
                    // The boolean value of MailSendUseRebex for all users decides between
                    // EmailClientRebex and EmailClient.
                    EmailClient oEmail = DataMethods.gbGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "PropertyName='MailSendUseRebex' AND UserID='ALL'") ? new EmailClientRebex() : new EmailClient();
                    // The client is set up with the folder's User property.
                    oEmail.gbSetUpClient(oClientInfo, oDyn.get_sProp("User", ""));
                    // Asynchronous transfer is switched off for this send, whose boolean result
                    // picks the success or the error entry.
                    oEmail.bAllowAsyncTransfer = false;
                    // Sends plain text at low importance from the client's sender address to the
                    // configured address.
                    if (oEmail.bSendDirect(oClientInfo, sMailAddress, oEmail.sSender, Dictionary.gsTranslate(oClientInfo, "Test Postfachkonfiguration"), Dictionary.gsTranslate(oClientInfo, "Dieses Postfach wurde richtig eingerichtet."), wfEnumBodyFormat.cwfPlainText, true, true, wfEnumImportance.cwfImportanceLow, "", "", 0))
                    {
                        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Testmail wurde erfolgreich versendet.");
                        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.genericInfoCriteria);
                    }
                    else
                    {
                        sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Testmail konnte nicht versendet werden.");
                        mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
                    }
                }
                catch
                {
                    // Any exception while choosing, setting up or sending the client ends up here;
                    // only a generic error row is written and the exception text is not recorded.
                    sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Fehler beim Versenden der Test-Email.");
                    mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
                }
            }
            else
            {
                sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Es wurde keine E-Mail Adresse angegeben. Es kann daher keine Testmail versendet werden.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.warningCriteria);
            }

            // Reached only after login and folder selection succeeded; a failed logout adds an
            // error row, but the closing entry is still written.
            if (!oIMAPHandler.gbLogout(true))
            {
                sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Die Verbindung zum Postfach konnte nicht geschlossen werden.");
                mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.errorCriteria);
            }
            sCheckResultText = Dictionary.gsTranslate(oClientInfo, "Ende der Konfigurationsprüfung");
            mbAddResultEntry(oClientInfo, ref lCheckStep, lFolderID, sCheckResultText, (int)WfMailTestPropertiesResult.genericInfoCriteria);
            return true;
        }

        /// <summary>
        /// Writes one result row and returns true, or logs the exception to the system event log
        /// and returns false.
        /// </summary>
        private static bool mbAddResultEntry(ClientInfo oClientinfo, ref int lCheckStep, int lFolderID, string sCheckResultText, int lCheckResultType)
        {
            try
            {
                // Rows are keyed by the current user, the folder id and the step number.
                QueryParams oQP = new QueryParams("User", oClientinfo.oClientProperties.sCurrentUser);
                oQP.AddParamInt("FolderID", lFolderID);

                // Old rows of this user and folder are removed only at the start of a run, when
                // the counter is still 0.
                if (lCheckStep == 0)
                    DataMethods2.glDBDeletePQ(oClientinfo, "tsTempMailCheckFolder", "UserInitials=@User AND FolderID=@FolderID", oQP);

                // The increment comes before the insert, so the first stored step is 1, and
                // through ref the caller's counter advances as well.
                lCheckStep++;
                oQP.AddParamInt("CheckStep", lCheckStep);

                // The row is inserted without its text, and the result type is placed in the
                // statement as an integer literal.
                DataMethods2.glDBExecutePQ(oClientinfo,
                    "INSERT tsTempMailCheckFolder(UserInitials,CheckStep,FolderID,CheckResultType) VALUES(@User,@CheckStep,@FolderID," + lCheckResultType.ToString() + ")", oQP);

                // The text is written by a separate memo update that finds the row just inserted
                // by user, folder and step, so it must follow the insert.
                DataMethods2.gbUpdateMemoPQ(oClientinfo, "tsTempMailCheckFolder", "CheckResultText", sCheckResultText,
                    "UserInitials=@User AND FolderID=@FolderID AND CheckStep=@CheckStep", oQP);

                return true;
            }
            catch (Exception exc)
            {
                oClientinfo.LogSysEvent(exc.ToString());
                return false;
            }
        }

        /// <summary>
        /// Changes the client only when its SMTP server is empty and a DefaultOutgoingServer value
        /// exists for all users; it returns true in every case.
        /// </summary>
        private static bool mbSetDefaultOutgoingFolder(ClientInfo oClientInfo, ref EmailClient oEMailClient)
        {
            Recordset rsData = null;

            if (oEMailClient.sSMTPServer.bIsNullOrEmpty())
            {
                if (DataMethods.gsGetDBValue(oClientInfo, "PropertyValue", "tdMailDefaultProperties", "UserID = 'ALL' AND PropertyName='DefaultOutgoingServer'").bIsNotNullOrEmpty())
                {
                    // Reads every name and value pair stored for all users and copies the known
                    // names into the client; other names are skipped.
                    rsData = DataMethods.grsGetDBRecordset(oClientInfo, "PropertyName,PropertyValue", "tdMailDefaultProperties",
                        "UserID=" + DataTools.gsStr2Sql("ALL"), "", "");

                    while (!rsData.EOF)
                    {
                        switch (rsData.get_Item("PropertyName").sValue)
                        {
                            case "DefaultOutgoingPort":
                                oEMailClient.lSMTPPort = rsData.get_Item("PropertyValue").lValue;
                                break;

                            case "DefaultOutgoingUser":
                                oEMailClient.sSMTPUser = rsData.get_Item("PropertyValue").sValue;
                                break;

                            case "DefaultOutgoingDefaultPWD":
                                // The password is not read from the recordset but decrypted by
                                // PasswordHandler from the same row, found by its property name.
                                oEMailClient.sSMTPPwd = PasswordHandler.gsGetDecryptedPasswordEncryptDBEntry(oClientInfo, "tdMailDefaultProperties", "PropertyValue", "UserID=" + DataTools.gsStr2Sql("ALL") + " AND PropertyName=" + DataTools.gsStr2Sql(rsData.get_Item("PropertyName").sValue));
                                break;

                            case "DefaultOutgoingDomaine":
                                oEMailClient.sSMTPDomain = rsData.get_Item("PropertyValue").sValue;
                                break;

                            case "DefaultOutgoingServer":
                                // Besides the known names, the server itself is taken from its row
                                // here, which is what fills the empty server checked above.
                                oEMailClient.sSMTPServer = rsData.get_Item("PropertyValue").sValue;
                                break;

                            case "DefaultOutgoingUseSSL":
                                oEMailClient.bSMTPUseSSL = rsData.get_Item("PropertyValue").bValue;
                                break;
                        }
                        rsData.MoveNext();
                    }
                }
            }
            return true;
        }
    }
}
