/*
 * Enrols an address or contact in a mail sequence, removes such enrolments, and sends one sequence
 * step's mail to an enrolled recipient. glAddAddress turns a contact into its address, checks for
 * an existing assignment row and otherwise inserts one stamped with today's date. gbSendAddress
 * joins the assignment with the sequence entry and its mail template, builds the recipient,
 * renders the template and picks the sender. It then hands the mail to gbSaveMail and replaces the
 * send log row for that entry, address and contact. All three methods catch exceptions, put a
 * translated message on oclientinfo.oErrors and return 0 or false instead of throwing.
 */
using System;
using System.Collections.Generic;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using Email = dorrador.Sys.Email;

namespace dorrador.BusinessTasks.CRM.Marketing
{
    public class MailSequence
    {
        /// <summary>
        /// Trägt eine Adresse in eine Mailsequenz ein
        /// </summary>
        /// <param name="oclientinfo">der Client</param>
        /// <param name="lMailSequenceID">SequenzID</param>
        /// <param name="lAddressID">die AdresseID</param>
        /// <param name="lContactID">die KontaktID</param>
        /// <returns>
        /// die Id des neu eingefügten Datensatzes, im Fehlerfall 0
        /// </returns>
        public static int glAddAddress(ClientInfo oclientinfo, int lMailSequenceID, int lAddressID, int lContactID)
        {
            try
            {
                // When only a contact is given, the address is read from that contact's row. The
                // assignment and the duplicate check then carry both IDs. For example, contact 5
                // with address 0 becomes contact 5 with the AddressID stored on contact 5.
                if (lContactID != 0 && lAddressID == 0)
                    lAddressID = DataMethods.glGetDBValue(oclientinfo, "AddressID", "tdContacts",
                        "ContactID=" + lContactID.ToString());
                // The duplicate check matches AddressID, ContactID and MailSequenceID together, so
                // the same address can be enrolled again under a different contact. A result of 0
                // is taken to mean no assignment exists yet.
                int lMailSequenceAssignID = DataMethods.glGetDBValue(oclientinfo, "MailSequenceAssignID", "tdMailSequenceAddressAssignments",
                    "AddressID=" + lAddressID.ToString() + " AND ContactID=" + lContactID.ToString() + " AND MailSequenceID=" + lMailSequenceID.ToString());

                if (lMailSequenceAssignID == 0)
                {
                    // The key is taken before the insert so the same value can be written and
                    // returned.
                    lMailSequenceAssignID = RecordID.glGetNextRecordID(oclientinfo, "tdMailSequenceAddressAssignments");
                    String sSql = "INSERT tdMailSequenceAddressAssignments(MailSequenceAssignID,MailSequenceID,AddressID,ContactID,AssignDate) VALUES($1$,$2$,$3$,$4$,$5$)";
                    sSql = StringFunctions.Replace(sSql,"$1$",lMailSequenceAssignID,true);
                    sSql = StringFunctions.Replace(sSql,"$2$",lMailSequenceID,true);
                    sSql = StringFunctions.Replace(sSql,"$3$",lAddressID,true);
                    sSql = StringFunctions.Replace(sSql,"$4$",lContactID,true);
                    // AssignDate is today's date without a time part, formatted for SQL by
                    // gsDate2Sql.
                    sSql = StringFunctions.Replace(sSql,"$5$",DataTools.gsDate2Sql(System.DateTime.Today),true);
                    // The insert counts as successful only when at least one row is reported as
                    // affected. The new key is then returned.
                    if (DataMethods2.glDBExecute(oclientinfo, sSql) > 0)
                        return lMailSequenceAssignID;
                    else
                    {
                        oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Adresse konnte nicht eingefügt werden."));
                        return 0;
                    }
                }
                else
                {
                    // An existing assignment also returns 0, the same value as a failed insert.
                    // Only the message on oErrors tells the two cases apart.
                    oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Die Adresse ist schon vorhanden."));
                    return 0;
                }


            }

            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Beim Einfügen der Adresse ist ein unbekannter Fehler aufgetreten:") + ex.Message);
                return 0;
            }
        }

        /// <summary>
        /// Löscht einen Eintrag aus der Sendetabelle
        /// </summary>
        /// <param name="oclientinfo">der Client</param>
        /// <param name="lMailSequenceAssignID">Id des Datensatzes</param>
        /// <returns>true bei Erfolg, sonst false</returns>
        public static bool gbDeleteEntry(ClientInfo oclientinfo, int lMailSequenceAssignID)
        {
            try
            {
                // The row is deleted by its key. The result of glDBDelete is not checked, so true
                // only means no exception was thrown.
                DataMethods2.glDBDelete(oclientinfo, "tdMailSequenceAddressAssignments", "MailSequenceAssignID=" + lMailSequenceAssignID.ToString());
                return true;
            }
            catch (Exception ex)
            {
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Beim Einfügen der Adresse ist ein unbekannter Fehler aufgetreten:") + ex.Message);
                return false;
            }
        }


        /// <summary>
        /// Versendet eine Mail für eine Sendung
        /// Am Ende wird an der Sendung eingetragen, dass eine Mail versendet wurde
        /// </summary>
        /// <param name="oclientinfo">Der Client</param>
        /// <param name="lMailSequenceAssignID">Die zu versendende Sendung</param>
        /// <param name="lMailSequenceEntryID">Die Zustellung</param>
        public static bool gbSendAddress(ClientInfo oclientinfo, int lMailSequenceAssignID,
            int lMailSequenceEntryID)
        {
            // lMailID and lMailTo are filled by gbSaveMail through ref. lMailID is the value
            // written to the send log.
            int lMailID = 0; int lMailTo = 0; string sMailFrom; string sPlainText = "";
            Email.EMailAddress oEMailTo = new Email.EMailAddress();
            Email.EMail oMailBase = new Email.EMail();

            Recordset rs; int lMailTemplateID;
            string sMailText; string sSubject = "";
            bool bInsertContact; string sContactDesc; string sContactType;
            string sContactTopic; string sContactResult;

            string sErrText = "";

            try
            {
                // The join reaches the template through the sequence entry. Only the first row is
                // read. If no row matches, nothing is sent or logged and the method returns true,
                // because sErrText stays empty.
                rs = DataMethods.grsGetDBRecordset(oclientinfo, "tdMailSequenceEntries.MailTemplateID,tdMailSequenceAddressAssignments.Addressid,tdMailSequenceAddressAssignments.ContactID,CreateContact,ContactDesc,ContactType,ContactTopic,ContactResult,MailTemplateFrom,MailTemplateFromAlias,tdMailSequenceEntries.MailSequenceEntryID", "tdMailSequenceAddressAssignments inner join tdMailSequenceEntries on tdMailSequenceEntries.MailSequenceID = tdMailSequenceAddressAssignments.MailSequenceID inner join tdMailTemplates on tdMailTemplates.MailTemplateID = tdMailSequenceEntries.MailTemplateID", "MailSequenceAssignID=" + lMailSequenceAssignID.ToString()+" AND tdMailSequenceEntries.MailSequenceEntryID="+lMailSequenceEntryID.ToString());
                if (!rs.EOF)
                {
                    //Bevor wir die Mailvorlage laden, den Errorstack löschen. Sonst kommt die Sendung durcheinander
                    oclientinfo.oErrors.bClear();

                    lMailTemplateID = rs["MailTemplateID"].lValue;

                    oEMailTo.lAddressID = rs["Addressid"].lValue;
                    oEMailTo.lContactID = rs["ContactID"].lValue;
                    // The recipient's address and alias are resolved from the address and contact
                    // IDs before the template is rendered, because gsGetTemplateText receives
                    // oEMailTo.
                    oEMailTo.SetEMail(oclientinfo);
                    oEMailTo.SetEMailAlias(oclientinfo);
                    oMailBase.colTo.Add(oEMailTo);

                    //Die Mailvorlage holen
                    sMailText = dorrador.BusinessTasks.Base.MailTools.MailTools.gsGetTemplateText(oclientinfo, lMailTemplateID, oEMailTo, ref sSubject, ref sPlainText);

                    // The subject is returned through ref by the template call.
                    oMailBase.sSubject = sSubject;

                    //Die Informationen für den Kontakt holen
                    bInsertContact = (rs["CreateContact"].lValue == -1);
                    // The contact fields stay empty unless CreateContact equals -1. Empty values
                    // are passed to gbSaveMail in that case.
                    sContactDesc = ""; sContactResult = ""; sContactTopic = ""; sContactType = "";
                    if (bInsertContact)
                    {
                        sContactDesc = rs["ContactDesc"].sValue;
                        sContactType = rs["ContactType"].sValue;
                        sContactTopic = rs["ContactTopic"].sValue;
                        sContactResult = rs["ContactResult"].sValue;
                    }

                    //Und die Mail zusammenbauen und an den Versandverteiler senden
                    sMailFrom=rs["MailTemplateFrom"].sValue;
                    // Without a template sender, the global property MailSequenceDefaultFrom for
                    // UserID 'ALL' is used. A display alias is applied only to a sender taken from
                    // the template.
                    if(sMailFrom.bIsNullOrEmpty())
                    {
                        sMailFrom=DataMethods.gsGetDBValue(oclientinfo,"PropertyValue","tdMailDefaultProperties","UserID = 'ALL' AND PropertyName = 'MailSequenceDefaultFrom'");
                    }
                    else
                    {
                        //Wenn ein Anzeigename hinterlegt ist, so bauen wir die Mailadresse im outlook - Format 
                        string sNameFrom = rs["MailTemplateFromAlias"].sValue;
                        // The alias is combined only when it is set and the sender does not
                        // contain "$,$". The formatted sAddress of the new EMailAddress then
                        // replaces sMailFrom.
                        if (!String.IsNullOrEmpty(sNameFrom) && !sMailFrom.Contains("$,$"))
                        {
                            var emailFrom = new Email.EMailAddress(sMailFrom, sNameFrom);
                            sMailFrom = emailFrom.sAddress;
                        }
                    }

                    // MassMailDelay is passed to Thread.Sleep, so its unit is milliseconds. For
                    // example, 500 pauses half a second before each send. Zero or a negative value
                    // sends at once.
                    int MassMailDelay = DataMethods.glGetDBValue(oclientinfo, "PropertyValue", "tdMailDefaultProperties",
                        "UserID = 'ALL' AND PropertyName = 'MassMailDelay'", 0);
                    if (MassMailDelay > 0)
                        System.Threading.Thread.Sleep(MassMailDelay);
                       
                    // gbSaveMail receives the sender, the recipient address, the subject, the HTML
                    // and plain texts and the contact fields. On failure lMailID is reset to 0 and
                    // the error text is captured. Because the error stack was cleared earlier,
                    // that text holds only errors from this send.
                    bool bT = dorrador.BusinessTasks.Base.MailTools.MailTools.gbSaveMail(oclientinfo, ref lMailID,ref lMailTo, sMailFrom,oEMailTo.sAddress ,"","", sSubject,sMailText, 0,true,
                        sContactDesc, sContactType, sContactTopic, sContactResult, sPlainText, Email.wfEnumImportance.wfNormal);
                    if (!bT)
                    {
                        lMailID = 0;
                        sErrText = oclientinfo.oErrors.sErrText();
                    }
                    else
                        sErrText = "";

                    // einen Datensatz löschen, sonst treten Probleme auf, wenn der gleiche Kontakt mehrfach in der Tabelle steht
                    DataMethods2.glDBDelete(oclientinfo, "tdMailSequenceSendLog", "MailSequenceEntryID=" + rs["MailSequenceEntryID"].lValue.ToString() + " and AddressID=" + rs["AddressID"].lValue.ToString() + " and ContactID=" + rs["ContactID"].lValue.ToString());
                    // den Protokolleintrag schreiben
                    string sSqlLog = "INSERT tdMailSequenceSendLog(MailSequenceEntryID,AddressID,ContactID,MailTemplateID,MailID) VALUES($1$,$2$,$3$,$4$,$5$)";
                    // The log row is keyed by entry, address and contact, taken from the
                    // recordset. A MailID of 0 marks a send that failed.
                    sSqlLog = StringFunctions.Replace(sSqlLog, "$1$", rs["MailSequenceEntryID"].lValue, true);
                    sSqlLog = StringFunctions.Replace(sSqlLog, "$2$", rs["AddressID"].lValue, true);
                    sSqlLog = StringFunctions.Replace(sSqlLog, "$3$", rs["ContactID"].lValue, true);
                    sSqlLog = StringFunctions.Replace(sSqlLog, "$4$", rs["MailTemplateID"].lValue, true);
                    sSqlLog = StringFunctions.Replace(sSqlLog, "$5$", lMailID, true);
                    try
                    {
                        // The error text is written into the ErrText memo by a separate update
                        // after the insert, using the same key as the preceding delete. This
                        // happens only when sending produced an error.
                        DataMethods2.glDBExecute(oclientinfo, sSqlLog);
                        // ggf noch den MemoText eintragen
                        if (sErrText.bIsNotNullOrEmpty())
                           DataMethods2.gbUpdateMemo(oclientinfo, "tdMailSequenceSendLog", "ErrText", sErrText, "MailSequenceEntryID=" + rs["MailSequenceEntryID"].lValue.ToString() + " and AddressID=" + rs["AddressID"].lValue.ToString() + " and ContactID=" + rs["ContactID"].lValue.ToString());

                    }
                    catch (Exception ex2)
                    {
                        // A logging failure returns false even when the mail itself was saved.
                        oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Der Protokolleintrag konnte nicht geschrieben werden:") + ex2.Message);
                        return false;
                    }

                }

                // The result reflects only whether the send produced error text.
                return (sErrText.bIsNullOrEmpty());

            }
            catch (Exception ex)
            {
                // Exceptions from the query, the template or the send end here with false. The log
                // may not be written in that case.
                oclientinfo.oErrors.bAdd(Dictionary.gsTranslate(oclientinfo, "Beim Versenden des Mails ist ein Fehler aufgetreten:") + ex.Message);
                return false;
            }

        }
    }
}
