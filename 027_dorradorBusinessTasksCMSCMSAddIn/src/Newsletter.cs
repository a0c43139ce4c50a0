/*
 * Handles a CMS form action for newsletter subscriptions. Called before the main action,
 * gbRunAction reads the form's add and delete buttons, the chosen newsletter and an e-mail
 * address. It then subscribes through mbAdd, unsubscribes through mbDelete, or raises a
 * "Newsletter" after-event when neither button was sent. Both helpers pick the address and contact
 * the same way: first from the logged-in account, otherwise by looking up the e-mail in tdContacts
 * and then in tdAddresses. Only mbAdd creates a new address when nothing matches, and only
 * mbDelete raises a "NewsletterDelete" event once it has deleted rows.
 */
using System;
using System.Web;
using dorrador.Sys;
using dorrador.Sys.Main;
using dorrador.Sys.Data;
using dorrador.Sys.Tools;
using dorrador.FrontendApp.CMS.ASPCMS;

namespace dorrador.BusinessTasks.CMS.CMSAddIn.CMSAddInNewsletter
{
    public class Newsletter : wfICMSAddin.ICMSAddin
    {
        const short wfMySiteTypeClassID = 12;
        public Newsletter() : base()
        {
        }
        /// <summary>
        /// Führt die Aktion aus.	 
        /// </summary>
        /// <param name="oCMSInfo">Zeiger auf die CMSInfo-Struktur</param>
        /// <param name="bAfter">Gibt an, ob die Funktion vor (False) oder nach (True) der eigentlichen Aktion aufgerufen wird.</param>
        /// <returns>Ergebnis der Aktion</returns>
        public Boolean gbRunAction(object oCMSInfo, Boolean bAfter)
        {
            Boolean bAdd = false;
            Boolean bDelete = false;
            Boolean bRetVal = false;
            Int32 lNewsletter = 0;
            ASPCMSInfo oInfo = ((ASPCMSInfo)(oCMSInfo));
            FastString oParameterList = new FastString();
            string sEMail = string.Empty;
            string sErrors = "";
            // When called after the main action, the method only reports success and reads no form
            // fields.
            if (bAfter == true)
            {
                bRetVal = true;
            }
            else
            {
                // If the form carries both buttons, the add branch below wins because it is tested
                // first.
                if(oInfo.colFormParameter.get_bItemExists("cmdAddNewsletter")==true)
                    bAdd = true;
                if(oInfo.colFormParameter.get_bItemExists("cmdDeleteNewsletter")==true)
                    bDelete = true;
                if(oInfo.colFormParameter.get_bItemExists("cboNewsletter") == true)
                    lNewsletter = DataTypeFunctions.glCInt(((ASPCMSParameter)(oInfo.colFormParameter["cboNewsletter"])).sFirstValue);
                if (oInfo.colFormParameter.get_bItemExists("txtNewsletterEMail") == true)
                    sEMail = ((ASPCMSParameter)(oInfo.colFormParameter["txtNewsletterEMail"])).sFirstValue;
                if (bAdd == true)
                {
                    bRetVal = mbAdd(ref oInfo, lNewsletter, sEMail);
                }
                else if (bDelete == true)
                {
                    bRetVal = mbDelete(ref oInfo, lNewsletter, sEMail);
                }
                else
                {
                    //Events aus DynamicObject mit CMSInfo(alles) feuern
                    dorrador.Sys.Tools.DynamicObject oObj = new dorrador.Sys.Tools.DynamicObject();
                    oObj.set_Prop("CMSInfo", oInfo);
                    // The CMSInfo is wrapped in a DynamicObject so event handlers can read it. If
                    // raising the event fails, the text collected in sErrors goes into the
                    // client's error list as an error entry and is also written to the system
                    // event log.
                    if (!(SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "Newsletter", "", oObj, ref sErrors)))
                    {
                        oInfo.oClientInfo.oErrors.bAdd(0, sErrors, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                        oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject wfCMSAddInNewsletter.gbRunAction:" + sErrors);
                    }
                    else
                    {
                        bRetVal = false;
                        return bRetVal;
                    }
                }
            }
            return bRetVal;
        }
       
        /// <summary>
        /// Returns false only when an exception escapes the outer try. Failures of single receiver
        /// inserts are caught inside and do not change the result.
        /// </summary>
        private Boolean mbAdd(ref ASPCMSInfo oInfo, Int32 lNewsletter, string sEMail)
        {
            Int32 lAddressID; Int32 lContactID = 0; Recordset oRs;
            string sSQL; string sNumberOld; string sNumber; string sLanguage;
            try
            {
                lAddressID = oInfo.oCMSInfos.get_lProp("AccountID", 0);
                // Account type 1050 is the one mbDelete marks as a contact. For it, AccountSubID
                // supplies the contact and AccountID the address.
                if (oInfo.oCMSInfos.get_lProp("AccountType", 0) == 1050)
                    lContactID = oInfo.oCMSInfos.get_lProp("AccountSubID", 0);
                // The e-mail lookup runs only when there is no account address and an e-mail was
                // entered.
                if (lAddressID == 0 & String.IsNullOrEmpty(sEMail) == false)
                {
                    // A matching contact wins, and its own AddressID is then used. Without one,
                    // the address is looked up by e-mail and ContactID stays 0.
                    lContactID = DataMethods.glGetDBValue(oInfo.oClientInfo, "ContactID", "tdContacts", "EMail=" + DataTools.gsStr2Sql(sEMail));
                    if (lContactID != 0)
                        lAddressID = DataMethods.glGetDBValue(oInfo.oClientInfo, "AddressID", "tdContacts", "ContactID=" + lContactID.ToString());
                    else
                    {
                        lAddressID = DataMethods.glGetDBValue(oInfo.oClientInfo, "AddressID", "tdAddresses", "EMail=" + DataTools.gsStr2Sql(sEMail));
                    }
                    // Neither a contact nor an address matched, so a new address record is created
                    // under the next record ID for tdAddresses.
                    if (lAddressID == 0 & lContactID == 0)
                    {
                        lAddressID = RecordID.glGetNextRecordID(oInfo.oClientInfo, "tdAddresses");
                        //Adressnummer: entweder von vorhandene Adresse kopieren oder neue nach Hausnummernkreis bilden
                        sNumberOld = GeneralProperties.gsGetGeneralProperty(oInfo.oClientInfo, "Template_WebshopAddressNumber", "*", 0);
                        // The template from the general property "Template_WebshopAddressNumber"
                        // is formatted into a fresh number for the "Addresses" number range.
                        sNumber = BaseNumberFormat.gsFormatBaseNumberNew(oInfo.oClientInfo, sNumberOld, "Addresses");
                        sLanguage = oInfo.sLanguage;
                        // An empty CMS language falls back to the internal language.
                        if(String.IsNullOrEmpty(sLanguage) == true)
                            sLanguage = oInfo.sLanguageInternal;
                        // Placeholders $01 to $09 are replaced one by one, and string values pass
                        // through gsStr2Sql. Name1 and Matchcode both get the first 50 characters
                        // of the e-mail, and PortalID gets the client ID.
                        sSQL = "INSERT tdAddresses(AddressID,AddressNumber,Name1,EMail,CreationDate,CreationUser,Language,PortalID,Matchcode)VALUES($01,$02,$03,$04,$05,$06,$07,$08,$09)";
                        sSQL = StringFunctions.Replace(sSQL, "$01", lAddressID);
                        sSQL = StringFunctions.Replace(sSQL, "$02", DataTools.gsStr2Sql(sNumber));
                        sSQL = StringFunctions.Replace(sSQL, "$03", DataTools.gsStr2Sql(StringFunctions.Left(sEMail, 50)));
                        sSQL = StringFunctions.Replace(sSQL, "$04", DataTools.gsStr2Sql(sEMail));
                        sSQL = StringFunctions.Replace(sSQL, "$05", DataTools.gsDateTime2Sql(System.DateTime.Now));
                        sSQL = StringFunctions.Replace(sSQL, "$06", DataTools.gsStr2Sql(oInfo.oClientInfo.oClientProperties.sCurrentUser));
                        sSQL = StringFunctions.Replace(sSQL, "$07", DataTools.gsStr2Sql(sLanguage));
                        sSQL = StringFunctions.Replace(sSQL, "$08", DataTools.gsStr2Sql(oInfo.oClientInfo.sClientID));
                        sSQL = StringFunctions.Replace(sSQL, "$09", DataTools.gsStr2Sql(StringFunctions.Left(sEMail, 50)));
                        DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL);
                    } 
                }
                if (lNewsletter > 0)
                {
                    // The numeric IDs are put into the statement directly, without gsStr2Sql.
                    sSQL = "INSERT tdNewsletterReceivers(NewsletterID,AddressID,ContactID)VALUES($1$,$2$,$3$)";
                    sSQL = StringFunctions.Replace(sSQL, "$1$", lNewsletter);
                    sSQL = StringFunctions.Replace(sSQL, "$2$", lAddressID);
                    sSQL = StringFunctions.Replace(sSQL, "$3$", lContactID);
                    // A failed insert is ignored, so the method still returns true.
                    try { DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL); }
                    catch { }
                }
                else //ohne Auswahl dann in alle Newsletter, die für CMS verwendet werden sollen eintragen
                {
                    // Only newsletters whose CMSEnabled column equals -1 are read. Each such
                    // record gets one receiver row, so three enabled newsletters give three
                    // inserts, each with its own ignored failure.
                    oRs = DataMethods.grsGetDBRecordset(oInfo.oClientInfo, "*", "tdNewsletter", "CMSEnabled = -1" );
                    while (!oRs.EOF)
                    {
                        sSQL = "INSERT tdNewsletterReceivers(NewsletterID,AddressID,ContactID)VALUES($1$,$2$,$3$)";
                        sSQL = StringFunctions.Replace(sSQL, "$1$", oRs["NewsletterID"].lValue);
                        sSQL = StringFunctions.Replace(sSQL, "$2$", lAddressID);
                        sSQL = StringFunctions.Replace(sSQL, "$3$", lContactID);
                        try { DataMethods2.glDBExecute(oInfo.oClientInfo, sSQL); }
                        catch { }
                        // Without MoveNext the loop would never reach EOF.
                        oRs.MoveNext();
                    }
                }
                return true;
            }
            catch { return false; }
        }
        /// <summary>
        /// Uses the same address and contact lookup as mbAdd but never creates an address. It
        /// deletes the matching receiver rows and then raises an event carrying the IDs. It returns
        /// false if that event fails or if an exception occurs.
        /// </summary>
        private Boolean mbDelete(ref ASPCMSInfo oInfo, Int32 lNewsletter, string sEMail)
        {
            Int32 lAddressID = 0; Int32 lContactID = 0;
            string sWhere = String.Empty;
            try
            {
                lAddressID = oInfo.oCMSInfos.get_lProp("AccountID", 0);
                if (oInfo.oCMSInfos.get_lProp("AccountType", 0) == 1050) //Kontakt
                    lContactID = oInfo.oCMSInfos.get_lProp("AccountSubID", 0);
                // When nothing matches the e-mail, both IDs can end up 0, and the delete then
                // targets rows whose AddressID and ContactID are both 0.
                if (lAddressID == 0 & String.IsNullOrEmpty(sEMail) == false)
                {
                    lContactID = DataMethods.glGetDBValue(oInfo.oClientInfo, "ContactID", "tdContacts", "EMail=" + DataTools.gsStr2Sql(sEMail));
                    if (lContactID != 0)
                        lAddressID = DataMethods.glGetDBValue(oInfo.oClientInfo, "AddressID", "tdContacts", "ContactID=" + lContactID.ToString());
                    else
                    {
                        lAddressID = DataMethods.glGetDBValue(oInfo.oClientInfo, "AddressID", "tdAddresses", "EMail=" + DataTools.gsStr2Sql(sEMail)); 
                    }
                }
                // With a newsletter, only that subscription is removed. Without one, every
                // subscription of the pair goes; for example, address 17 and contact 0 give
                // "AddressID=17 AND ContactID=0".
                if (lNewsletter > 0)
                {
                    sWhere = "NewsletterID=$1$ AND AddressID=$2$ AND ContactID=$3$";
                    sWhere = StringFunctions.Replace(sWhere, "$1$", lNewsletter);
                    sWhere = StringFunctions.Replace(sWhere, "$2$", lAddressID);
                    sWhere = StringFunctions.Replace(sWhere, "$3$", lContactID);
                }
                else
                {
                    sWhere = "AddressID=$2$ AND ContactID=$3$";
                    sWhere = StringFunctions.Replace(sWhere, "$2$", lAddressID);
                    sWhere = StringFunctions.Replace(sWhere, "$3$", lContactID);
                }
                // The delete is issued before the event is raised, so a failing event makes the
                // method return false after the rows are already gone.
                DataMethods2.glDBDelete(oInfo.oClientInfo, "tdNewsletterReceivers", sWhere);
                string sErrors = "";
                dorrador.Sys.Tools.DynamicObject oObj = new dorrador.Sys.Tools.DynamicObject();
                oObj.set_Prop("CMSInfo", oInfo);
                // Handlers receive the newsletter number and both resolved IDs next to the
                // CMSInfo.
                oObj.set_Prop("Newsletter", lNewsletter);
                oObj.set_Prop("AddressID", lAddressID);
                oObj.set_Prop("ContactID", lContactID);
                // An event failure is recorded in the client's error list and the system log, just
                // as in gbRunAction, before returning false.
                if (!(SysEvents.gbRaiseAfterEventObject(oInfo.oClientInfo, "CMSAddin", "NewsletterDelete", "", oObj, ref sErrors)))
                {
                    oInfo.oClientInfo.oErrors.bAdd(0, sErrors, "", dorrador.Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);
                    oInfo.oClientInfo.LogSysEvent("CMS Fehler gbRaiseAfterEventObject wfCMSAddInNewsletter.Delete:" + sErrors);
                    return false;
                }
                else
                    return true;
            }
            catch { return false; }
        }
    }
}
