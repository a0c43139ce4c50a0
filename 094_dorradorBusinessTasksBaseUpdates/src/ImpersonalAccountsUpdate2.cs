/*
 * Adjusts a newly created impersonal account after insert by clearing its DirectPosting column
 * when the form left chkDirectPosting unticked. The update is keyed by the new record ID, and
 * records that already had an ID are left alone. The private check methods repeat the sub-account,
 * nesting and currency checks of ImpersonalAccountsUpdate and read the same XML fields.
 */
using System.Xml;

using Sys = dorrador.Sys;
using BusinessTasks = dorrador.BusinessTasks;

namespace dorrador.BusinessTasks.Base.Updates.Accounting
{
    /// <summary>
    /// Implements the BaseUpdate for Impersonal Accounts Update (Stammdaten - Sachkonten)
    /// </summary>
    public class ImpersonalAccountsUpdate2 : BusinessTasks.Base.Updates.wfIBaseUpdate.IBaseUpdate
    {
        public bool gbBaseUpdate(dorrador.Sys.Data.ClientInfo oClientInfo, dorrador.BusinessTasks.Base.Updates.wfIBaseUpdate.BaseUpdateInfo oUpdate)
        {
            // newAccountID comes from sNewRecordID and selects the row that is updated below.
            int newAccountID = Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sNewRecordID);
            int lRecordID = Sys.Tools.DataTypeFunctions.glCInt(oUpdate.sRecordID);
            // A zero lRecordID marks a new account; for an edit, the method returns true without
            // any change.
            if (lRecordID == 0)
            {
                // Only an unticked box triggers the update, which sets DirectPosting to 0 on the
                // new row; a ticked box leaves the stored value as inserted.
                bool bDirectPosting = Sys.Tools.DataTypeFunctions.gbCBool(Sys.Xml.XmlFunctions.gsGetXMLText(oUpdate.sXmlNewValues, "chkDirectPosting"));
                if (!bDirectPosting)
                    Sys.Data.DataMethods2.glDBUpdate(oClientInfo, "tdImpersonalAccounts", "DirectPosting=0", "AccountID=" + newAccountID.ToString());
            }

            // The row count of the update is not checked, so the method reports success either
            // way.
            return true;
        }

        /// <summary>
        /// Returns German message text when the sub-account flag and main account ID disagree (flag
        /// set with no main account, or a main account without the flag), otherwise an empty
        /// string.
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
        /// Refuses a main account that has a non-zero MainAccountID of its own, which keeps
        /// sub-accounts to a single level below a main account.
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
        /// For sub-accounts, cboCurrUnit must equal the main account's stored CurrUnit character
        /// for character; for other accounts the fetched value is ignored.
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
