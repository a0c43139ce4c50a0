/*
 * Validates an impersonal account before it is saved and stops at the first failed check, adding a
 * translated error to oClientInfo.oErrors and returning false. The checks run in a fixed order:
 * first sub-account and main-account consistency, then the one-level limit on sub-accounts, then
 * matching currency. Next come the account type when the FMS1 edition check passes, the division
 * rules and existing bookings in other divisions. Last are a non-empty account number, its
 * configured length and its uniqueness. All input comes from the XML of new values in the update
 * info, and the method issues no insert or update itself.
 */
using System;
using System.Xml;

using Sys = dorrador.Sys;
using BusinessTasks = dorrador.BusinessTasks;

namespace dorrador.BusinessTasks.Base.Updates.Accounting
{
    /// <summary>
    /// Implements the BaseUpdate for Impersonal Accounts Update (Stammdaten - Sachkonten)
    /// </summary>
    public class ImpersonalAccountsUpdate : BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            string sNewAccountID = oUpdate.sNewRecordID;

            string sErrorText = "";
            // Each helper returns an empty string when its check passes, or untranslated German
            // message text, which is translated only when it is reported.
            sErrorText = this.msCheckAccSubAcc(oUpdate);
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sErrorText))
            {
                oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, sErrorText), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                return false;
            }

            sErrorText = "";
            sErrorText = this.msCheckSubSubAcc(oClientInfo, oUpdate);
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sErrorText))
            {
                oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, sErrorText), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                return false;
            }

            sErrorText = "";
            sErrorText = this.msCheckSubAccCurr(oClientInfo, oUpdate);
            if (Sys.Data.Extensions.bIsNotNullOrEmpty(sErrorText))
            {
                oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, sErrorText), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                return false;
            }

            sErrorText = "";
            // The account type is required only when gbCheckUserEditions passes for "FMS1"; a
            // txtAccountType value of 0 counts as missing.
            if (Sys.Permissions.Editions.gbCheckUserEditions(oClientInfo, "FMS1"))
            {
                sErrorText = Sys.Tools.BasicFunctions.IIf(Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "txtAccountType") == 0, "Die Kontoart muss angegeben werden.", "");
                if (Sys.Data.Extensions.bIsNotNullOrEmpty(sErrorText))
                {
                    oClientInfo.oErrors.bAdd(0, Sys.Main.Dictionary.gsTranslate(oClientInfo, sErrorText), "", Sys.Data.PublicEnums.wfEnumErrorTypes.wfErrorTypeError, 0);

                    return false;
                }
            }

            // lRecordID is 0 for a new account, which skips the booking check below and makes the
            // uniqueness condition AccountID<>0 compare against every stored account.
            int lRecordID = Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sRecordID);
            string sSql;

            int lDivisionNr = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "cboDivisionNr");
            // Accounting_AccountDivisions governs the division field: 0 forbids a division number,
            // 1 requires one, and any other value leaves the division unchecked.
            int lPropertyValue = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_AccountDivisions");
            if (lPropertyValue == 0 && lDivisionNr != 0)
            {
                sErrorText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "In den Basisdaten der FMS ist die einheitliche Verwendung des Kontenrahmens vorgeschrieben, Sie können daher keine Betriebsstätte vergeben.");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            else if (lPropertyValue == 1 && lDivisionNr == 0)
            {
                sErrorText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "In den Basisdaten der FMS ist die betriebsstättenabhängige Verwendung des Kontenrahmens vorgeschrieben, Sie müssen daher eine Betriebsstätte vergeben.");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // Only an existing account with a division is checked: any tdBookingJournalPos row
            // with AccountType=1 for this account under a different DivisionNr blocks the save.
            // For example, account 500 set to division 2 fails if it has bookings in division 1 or
            // 0.
            if (lRecordID != 0 && lDivisionNr != 0)
            {
                sSql = "DivisionNr<>" + lDivisionNr.ToString() + " AND AccountID=" + lRecordID.ToString() + " AND AccountType=1";

                if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "AccountID", "tdBookingJournalPos", sSql, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
                {
                    sErrorText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Dieses Konto wurde bereits von einer anderen Betriebsstätte bebucht und kann daher nicht auf Betriebsstätte $1 umgestellt werden.");
                    // The placeholder $1 in the translated text is replaced with the requested
                    // division number.
                    sErrorText = Sys.Tools.StringFunctions.Replace(sErrorText, "$1", lDivisionNr, true);
                    oClientInfo.oErrors.bAdd(sErrorText);
                    return false;
                }
            }

            string sAccountNumber = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "txtAccountNumber");
            if (Sys.Data.Extensions.bIsNullOrEmpty(sAccountNumber))
            {
                sErrorText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Bitte geben Sie eine Kontonummer an");
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }
            // The length setting is read per division, using the account's own division or, when
            // it has none, the client's current division.
            if (lDivisionNr == 0)
                lPropertyValue = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", 0, oClientInfo.oClientProperties.lDivisionNr);
            else
                lPropertyValue = Sys.Main.GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", 0, lDivisionNr);
            // A setting of 0 turns the length check off; otherwise the length must match exactly,
            // so a setting of 4 rejects "12345" and "123" alike.
            if (lPropertyValue != 0 && lPropertyValue != sAccountNumber.Length)
            {
                sErrorText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Die Länge der Sachkontennummer muss $1 Zeichen betragen.");
                sErrorText = Sys.Tools.StringFunctions.Replace(sErrorText, "$1", lPropertyValue, true);
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }

            // The record itself is excluded. When a division is set, only accounts in that
            // division or with DivisionNr 0 collide, so "1200" in division 3 clashes with "1200"
            // in division 0 or 3 but not with division 5. Without a division, any account with the
            // same number clashes.
            sSql = "AccountID<>" + lRecordID.ToString() + " AND AccountNumber=" + Sys.Data.DataTools.gsStr2Sql(sAccountNumber);
            if (lDivisionNr != 0)
                sSql += " AND (DivisionNr=0 OR DivisionNr=" + lDivisionNr.ToString() + ")";

            if (Sys.Data.DataMethods.gbDBExists(oClientInfo, "AccountID", "tdImpersonalAccounts", sSql, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData))
            {
                sErrorText = Sys.Main.Dictionary.gsTranslate(oClientInfo, "Das Konto '$1' existiert bereits, bitte geben Sie eine andere Nummer an oder wählen Síe die Betriebsstätte.");
                sErrorText = Sys.Tools.StringFunctions.Replace(sErrorText, "$1", sAccountNumber, true);
                oClientInfo.oErrors.bAdd(sErrorText);
                return false;
            }

            return true;
        }

        /// <summary>
        /// The sub-account flag and the main account ID must agree: flag off requires no main
        /// account, and flag on requires one. Both values are read as integers, so 0 means unset.
        /// </summary>
        private string msCheckAccSubAcc(dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            int lIsSubAccount = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "chkIsSubAccount");
            int lMainAccount = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "txtMainAccountID");

            if ((lIsSubAccount == 0) && (lMainAccount != 0))
            {
                return "Wenn das Konto kein Unterkonto ist, muss das Hauptkonto leer sein.";
            }
            else if ((lIsSubAccount != 0) && (lMainAccount == 0))
            {
                return "Für jedes Unterkonto muss ein Hauptkonto eingegeben werden.";
            }
            return "";
        }

        /// <summary>
        /// Looks up the chosen main account's own MainAccountID; a non-zero value means the main
        /// account is itself a sub-account, so a second level of nesting is refused.
        /// </summary>
        private string msCheckSubSubAcc(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            int lIsSubAccount = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "chkIsSubAccount");
            string sSql;
            int lMainAccount2;
            int lMainAccount = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "txtMainAccountID");

            if (lIsSubAccount != 0)
            {
                sSql = "AccountID=" + lMainAccount.ToString();
                lMainAccount2 = Sys.Data.DataMethods.glGetDBValue(oClientInfo, "MainAccountID", "tdImpersonalAccounts", sSql, 0, Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);
                if (lMainAccount2 != 0)
                {
                    return "Es ist nicht möglich, Unterkonten von Unterkonten zu definieren.";                  
                }
            }
            return "";
        }

        /// <summary>
        /// The main account's CurrUnit is fetched in every case but compared only for sub-accounts.
        /// The comparison is an exact, case-sensitive string match, so "EUR" against "eur" is
        /// refused.
        /// </summary>
        private string msCheckSubAccCurr(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            int lIsSubAccount = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "chkIsSubAccount");
            string sCurrUnit = Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "cboCurrUnit");
            int lMainAccount = Sys.Xml.XmlFunctions.glGetXMLTextValue(oUpdate.sXmlNewValues, "txtMainAccountID");
            string sSql;
            string sCurrMain;

            sSql = "AccountID=" + lMainAccount.ToString();
            sCurrMain = Sys.Data.DataMethods.gsGetDBValue(oClientInfo, "CurrUnit", "tdImpersonalAccounts", sSql, "", Sys.Data.PublicEnums.wfEnumDataSources.wfDataSourceData);           
            if (lIsSubAccount != 0)
            {               
                if (sCurrUnit != sCurrMain)
                {
                    return "Ein Unterkonto muss die selbe Währung wie das Hauptkonto haben.";
                }
            }

            return "";
        }
    }
}
