/*
 * Copies an account template from the template tables (tsAccountTemplate*) into the live
 * accounting tables (tdImpersonalAccounts, tdBookingAccounts, tdBookingDefaultAccounts,
 * tdTaxAccounts, tdBalances), and also deletes or copies impersonal accounts between divisions.
 * The full import writes the impersonal accounts first and then runs the booking, default and tax
 * account imports. Those three find their AccountIDs by account number in tdImpersonalAccounts, so
 * they depend on that first step. Every method builds its SQL by string concatenation, and the
 * division comes either from the ClientInfo's current DivisionNr or from 0 when the caller asks
 * for all divisions. Account numbers from a template can be lengthened by appending zeros, so a
 * lookup only matches when every import in the run uses the same length.
 */
using System.Collections.Generic;
using dorrador.Sys.Data;
using static dorrador.Sys.Data.PublicEnums;
using dorrador.Sys.Tools;
using dorrador.Sys.Main;
using dorrador.BusinessTasks.Accounting.Balance;

namespace dorrador.BusinessTasks.Accounting.Tools
{
    /// <summary>
    /// Static helpers only. The class keeps no state of its own; everything lives in the database
    /// tables and in GeneralProperties values keyed by division.
    /// </summary>
    public class AccountTemplates
    {
        /// <summary>
        /// Delete unused ImpersonalAccounts
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="bAllDivisions">Use all divisions (or only the current one)</param>
        /// <returns></returns>
        public static bool gbDeleteUnusedAccounts(ClientInfo oClientInfo, bool bAllDivisions)
        {
            FastRecordset frsAccounts = new FastRecordset();
            string sWhere = "";
            string sMsg = "";

            // With bAllDivisions true the filter stays empty and accounts of every division are
            // visited. The import methods treat the same flag differently: there it means the rows
            // with DivisionNr 0.
            if (bAllDivisions == false)
                sWhere = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            // Only the AccountID column is loaded, so frsAccounts[0] in the loop is that ID.
            frsAccounts = DataMethods.gfrsGetFastRecordset(oClientInfo,
                "AccountID",
                "tdImpersonalAccounts",
                sWhere,
                "", "",
                wfEnumDataSources.wfDataSourceData);

            // The loop tries every account in scope. Whether a given account is really removed is
            // decided inside EntitiesT.gbDeleteEntity, not here.
            while (frsAccounts.EOF == false)
            {
                // sMsg is cleared before each call so a message from the previous account does not
                // carry over. It is not read after the call.
                sMsg = "";
                EntitiesT.gbDeleteEntity(oClientInfo,
                    "ImpersonalAccounts",
                    frsAccounts[0].lValue,
                    ref sMsg);

                frsAccounts.MoveNext();
            }

            // The result is true whether or not any account was deleted.
            return true;
        }

        /// <summary>
        /// Importiert einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Konten überschreiben?</param>
        /// <param name="bAllDivisions">Konten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <returns></returns>
        public static bool gbImportAccountTemplate(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions)
        {
            // Same as calling the full overload with lAccountLength 0 and lDatevAccountLength 0,
            // so no zeros are appended to account or Datev numbers.
            return gbImportAccountTemplate(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, 0, 0);
        }
        /// <summary>
        /// Importiert einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Konten überschreiben?</param>
        /// <param name="bAllDivisions">Konten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <param name="lAccountLength">Gewünschte Kontolänge. Wird diese angegeben werden die Kontonummern entsprechend ergaenzt (z.B. 4410 -> 441000)</param>
        /// <returns></returns>
        public static bool gbImportAccountTemplate(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions, int lAccountLength)
        {
            // Passes 0 for the Datev length, so Datev numbers stay as stored in the template while
            // account numbers are still padded.
            return gbImportAccountTemplate(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, lAccountLength, 0);
        }
        /// <summary>
        /// Importiert einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Konten überschreiben?</param>
        /// <param name="bAllDivisions">Konten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <param name="lAccountLength">Gewünschte Kontolänge. Wird diese angegeben werden die Kontonummern entsprechend ergaenzt (z.B. 4410 -> 441000)</param>
        /// <param name="lDatevAccountLength">Gewünschte Datevkontolänge. Sinnvoll sind hier 5,6 oder 7 also z.b 10010 => 100100</param>
        /// <returns></returns>
        public static bool gbImportAccountTemplate(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions, int lAccountLength, int lDatevAccountLength)
        {
            // Loads every template account row for the template. An empty result stops the whole
            // import before any table or property is touched.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateAccounts", "TemplateID=" + lTemplateID.ToString(),
                                                    "", "", wfEnumDataSources.wfDataSourceData);
            if (rs.EOF == true)
            {
                // The message goes through the translation dictionary before it is added to the
                // client's error list, and the caller receives false.
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Keine Konten für diesen Kontenrahmen gefunden."));
                return false;
            }


            // The account number goes in as the @AccountNumber parameter via QueryParams below,
            // while the division is concatenated as a number.
            string sStartWhere = "AccountNumber=@AccountNumber";
            // Stays 0 when bAllDivisions is true. New accounts are then inserted with DivisionNr
            // 0, and FMSAccountTemplate is stored for division 0.
            int lCurrentDivisionNr = 0;
            // In the all-divisions case the lookup has no division filter, so an existing account
            // with the same number in any division counts as a match and may be overwritten.
            if (bAllDivisions == false)
            {
                lCurrentDivisionNr = oClientInfo.oClientProperties.lDivisionNr;
                sStartWhere += " AND DivisionNr=" + lCurrentDivisionNr.ToString();
            }

            //Standard-Kontonummernlänge belegen
            if (lAccountLength != 0)
                GeneralProperties.gbSetGeneralProperty(oClientInfo, "Accounting_CheckAccountNumberLength", lAccountLength, oClientInfo.oClientProperties.lDivisionNr);

            // Each template row either updates an existing account (only with bOverwriteExisting),
            // is skipped, or is inserted with a new AccountID.
            while (rs.EOF == false)
            {
                string sAcctNr = rs["AccountNumber"].sValue;
                string sDatevAcctNr = rs["DatevAccount"].sValue;

                // Pads with lAccountLength minus 4 zeros whatever the template number's own
                // length. Example: "4410" with length 6 gets two zeros and becomes "441000"; a
                // length of 4 or less leaves it unchanged.
                if (lAccountLength > 4)
                {
                    sAcctNr += new string('0', lAccountLength - 4);
                }

                // Datev numbers get a fixed number of zeros for lengths 5 to 8 (one to four
                // zeros). Any other value, including 0, leaves the number as stored.
                if (lDatevAccountLength == 5) sDatevAcctNr += '0';
                else if (lDatevAccountLength == 6) sDatevAcctNr += "00";
                else if (lDatevAccountLength == 7) sDatevAcctNr += "000";
                else if (lDatevAccountLength == 8) sDatevAcctNr += "0000";


                QueryParams oQP = new QueryParams("AccountNumber", sAcctNr);
                // A return of 0 means no account with this number exists in the searched scope;
                // that selects the insert branch below.
                int lAccountID = DataMethods.glGetDBValuePQ(oClientInfo, "AccountID", "tdImpersonalAccounts", sStartWhere, oQP, 0, wfEnumDataSources.wfDataSourceData);

                string sTaxCode;
                // An empty template tax code becomes the SQL literal NULL. Otherwise its integer
                // value is written unquoted.
                if (rs["TaxCode"].sValue.bIsNullOrEmpty()) sTaxCode = "NULL"; else sTaxCode = rs["TaxCode"].lValue.ToString();

                // An existing account is only changed when overwriting is requested. Otherwise the
                // template row is ignored and the account keeps its current values.
                if (lAccountID != 0)
                {
                    if (bOverwriteExisting == true)
                    {
                        // The update writes the padded numbers and the template's fields but
                        // leaves DivisionNr and AccountID as they are. Text goes through
                        // gs2Sql/gsStr2Sql, numeric flags are written as plain integers.
                        string sUpd = @" AccountNumber=" + sAcctNr.gs2Sql()
                                     + ",AccountDesc=" + rs["AccountDesc"].sValue.gsStr2Sql()
                                     + ",DatevAccount=" + sDatevAcctNr.gs2Sql()
                                     + ",DatevAutomatic=" + rs["DatevAutomatic"].lValue.ToString()
                                     + ",AccountType=" + rs["AccountType"].lValue.ToString()
                                     + ",TaxCode=" + sTaxCode
                                     + ",DirectPosting=" + rs["DirectPosting"].lValue.ToString()
                                     + ",VATDeclarationPos=" + rs["VATDeclarationPos"].sValue.gsStr2Sql()
                                     + ",CurrUnit=" + rs["CurrUnit"].sValue.gsStr2Sql();

                        DataMethods2.glDBUpdate(oClientInfo, "tdImpersonalAccounts", sUpd, "AccountID=" + lAccountID.ToString());

                    }
                }
                else
                {
                    // A new AccountID is drawn from RecordID for this table before the insert,
                    // because the INSERT supplies the key itself.
                    lAccountID = RecordID.glGetNextRecordID(oClientInfo, "tdImpersonalAccounts");

                    // Column order in the field list must match the VALUES list. DivisionNr is the
                    // current division, or 0 when importing for all divisions.
                    string sIns = "INSERT INTO tdImpersonalAccounts"
                                + "(AccountID, AccountNumber, AccountDesc, DatevAccount, "
                                + " DatevAutomatic, AccountType, TaxCode, DirectPosting, VATDeclarationPos, DivisionNr, CurrUnit) "
                                + " VALUES( " + lAccountID.ToString()
                                + "," + sAcctNr.gs2Sql()
                                + "," + rs["AccountDesc"].sValue.gsStr2Sql()
                                + "," + sDatevAcctNr.gs2Sql()
                                + "," + rs["DatevAutomatic"].lValue.ToString()
                                + "," + rs["AccountType"].lValue.ToString()
                                + "," + sTaxCode
                                + "," + rs["DirectPosting"].lValue.ToString()
                                + "," + rs["VATDeclarationPos"].sValue.gsStr2Sql()
                                + "," + lCurrentDivisionNr.ToString()
                                + "," + rs["CurrUnit"].sValue.gsStr2Sql()
                                + " )";
                    DataMethods2.glDBExecute(oClientInfo, sIns);
                }
                // Move to the next template row. Without this the loop would never reach EOF.
                rs.MoveNext();
            }

            //BookingAccounts einrichten
            gbImportBookingAccounts(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, lAccountLength);
            // The booking, default and tax account imports run after all impersonal accounts
            // exist, because each looks up AccountIDs in tdImpersonalAccounts by padded number.
            // Run earlier, their lookups would return 0. Their return values are not checked.
            gbImportDefaultAccounts(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, lAccountLength);
            gbImportTaxAccounts(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, lAccountLength);

            // The event payload carries the template and the two flags but not the account
            // lengths.
            DynamicObject oDynObjEvent = new DynamicObject();
            oDynObjEvent.set_Prop("TemplateID", lTemplateID);
            oDynObjEvent.set_Prop("OverwriteExisting", bOverwriteExisting);
            oDynObjEvent.set_Prop("AllDivisions", bAllDivisions);
            // The after-event is raised once for the whole import, after all four tables have been
            // written.
            SysEvents.gbRaiseAfterEventObject(oClientInfo, "AccountTemplates", "ImportAccountTemplate", "", oDynObjEvent);

            // Records the imported template for division lCurrentDivisionNr (0 for all divisions).
            // glGetCurrentAccountTemplate reads it back with the same division rule.
            GeneralProperties.gbSetGeneralProperty(oClientInfo, "FMSAccountTemplate", lTemplateID, lCurrentDivisionNr);


            // True is returned once the template had rows, whatever the update, insert and
            // follow-up imports did.
            return true;
        }

        /// <summary>
        /// Gibt den aktuell verwendeten Kontenrahmen zurueck
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="bAllDivisions">Kontenrahmen für alle Divisionen (DivisionNr=0) ermitteln</param>
        /// <returns></returns>
        public static int glGetCurrentAccountTemplate(ClientInfo oClientInfo, bool bAllDivisions)
        {
            // Uses the same division choice as the import: 0 for all divisions, otherwise the
            // client's current division. The value written there is the one returned.
            int lDivNr = 0;
            if (bAllDivisions == false) lDivNr = oClientInfo.oClientProperties.lDivisionNr;

            // Returns the template ID stored under FMSAccountTemplate by gbImportAccountTemplate
            // for that division.
            return GeneralProperties.glGetGeneralProperty(oClientInfo, "FMSAccountTemplate", null, lDivNr);
        }

        /// <summary>
        /// Importiert Bilanz und GuV
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <returns></returns>
        public static bool gbImportTemplateReports(ClientInfo oClientInfo, int lTemplateID)
        {

            // Reads the template header, whose BalanceDefinition, WinLossDefinition and
            // BWADefinition columns hold the report definitions passed to
            // BalanceFunctions.mlImportBalance.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplates", "TemplateID=" + lTemplateID.ToString(),
                                                        "", "", wfEnumDataSources.wfDataSourceData);
            // Unknown template: an error is recorded and nothing is imported.
            if (rs.EOF == true)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Dieser Kontenrahmen konnte nicht ermittelt werden."));
                return false;
            }

            //BS  ImportBalance aus BalanceFunktionen
            int lBalanceID = BalanceFunctions.mlImportBalance(oClientInfo, rs["BalanceDefinition"].sValue);

            // mlImportBalance reports failure as ID 0. The method stops at the first failed
            // definition, so reports already imported stay in place.
            if (lBalanceID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren der Bilanzdefinition."));
                return false;
            }

            // When the Accounting_AccountDivisions property is 1, each imported report's
            // description gets a "_BS" plus division suffix, so reports of different divisions can
            // be told apart.
            int lAccountDivisions = GeneralProperties.glGetGeneralProperty(oClientInfo, "Accounting_AccountDivisions", null);

            if (lAccountDivisions == 1)
            {
                // Appends the suffix in SQL. Example: division 3 turns "Bilanz" into "Bilanz_BS3".
                DataMethods2.glDBUpdate(oClientInfo, "tdBalances", "BalanceDesc=BalanceDesc+'_BS" + oClientInfo.oClientProperties.lDivisionNr.ToString() + "'", "BalanceID=" + lBalanceID.ToString());
            }

            //GuV 
            lBalanceID = BalanceFunctions.mlImportBalance(oClientInfo, rs["WinLossDefinition"].sValue);

            // The GuV definition is mandatory like the balance sheet; failing here leaves the
            // balance already imported.
            if (lBalanceID == 0)
            {
                oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren der GuV-Definition."));
                return false;
            }

            if (lAccountDivisions == 1)
            {
                // Same suffix as the balance sheet, "_BS" plus the division number.
                DataMethods2.glDBUpdate(oClientInfo, "tdBalances", "BalanceDesc=BalanceDesc+'_BS" + oClientInfo.oClientProperties.lDivisionNr.ToString() + "'", "BalanceID=" + lBalanceID.ToString());
            }

            //BWA importieren
            string sBWA = rs["BWADefinition"].sValue;
            // The BWA definition is optional; an empty value skips this part and the method still
            // returns true.
            if (sBWA.bIsNotNullOrEmpty())
            {
                lBalanceID = BalanceFunctions.mlImportBalance(oClientInfo, sBWA);

                if (lBalanceID == 0)
                {
                    oClientInfo.oErrors.bAdd(Dictionary.gsTranslate(oClientInfo, "Fehler beim Importieren der BWA-Definition."));
                    return false;
                }

                if (lAccountDivisions == 1)
                {
                    // The suffix is built once so its length can be subtracted from 60 below.
                    string sDivisonText = "_BS" + oClientInfo.oClientProperties.lDivisionNr.ToString();

                    // Keeps the description within 60 characters after the suffix. Example:
                    // division 12 gives "_BS12", 4... actually 5 characters, so LEFT keeps 55 and
                    // appends "_BS12".
                    int lLength = 60 - sDivisonText.Length;

                    // With a suffix of 60 characters or more no update is done and the description
                    // stays as imported.
                    if (lLength > 0)
                    {
                        DataMethods2.glDBUpdate(oClientInfo, "tdBalances", "BalanceDesc=LEFT(BalanceDesc," + lLength.ToString() + ") + " + sDivisonText.gs2Sql(), "BalanceID=" + lBalanceID.ToString());
                    }
                }
            }

            // Reached only when the balance and GuV imports succeeded, and the BWA import too if
            // it was present.
            return true;
        }

        /// <summary>
        /// Importiert die Buchungskonten
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Buchungskonten überschreiben?</param>
        /// <param name="bAllDivisions">Buchungskonten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <returns></returns>
        public static bool gbImportBookingAccounts(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions)
        {
            // Delegates with lAccountLength 0, so template account numbers are looked up unpadded.
            return gbImportBookingAccounts(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, 0);
        }

        /// <summary>
        /// Importiert die Buchungskonten
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Buchungskonten überschreiben?</param>
        /// <param name="bAllDivisions">Buchungskonten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <param name="lAccountLength">Gewünschte Kontolänge. Wird diese angegeben werden die Kontonummern entsprechend ergaenzt (z.B. 4410 -> 441000)</param>
        /// <returns></returns>
        public static bool gbImportBookingAccounts(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions, int lAccountLength)
        {
            // sWhere restricts which impersonal accounts can be found: DivisionNr 0 for all
            // divisions, else the current division.
            string sWhere;
            if (bAllDivisions) sWhere = "DivisionNr=0";
            else sWhere = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            // Every booking account row of the template is processed; an empty template simply
            // returns true.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateBookingAccounts", "TemplateID=" + lTemplateID.ToString(),
                                                        "", "", wfEnumDataSources.wfDataSourceData);


            while (rs.EOF == false)
            {
                string sAcctNr = rs["AccountNumber"].sValue;
                // Same padding rule as the account import: lAccountLength minus 4 zeros when the
                // length is above 4. This has to match the length used there or the lookups find
                // nothing.
                if (lAccountLength > 4)
                {
                    sAcctNr += new string('0', lAccountLength - 4);
                }

                // Booking accounts are matched by name in the client's current division, even when
                // bAllDivisions is true.
                string sWhere2 = "AccountName=" + rs["AccountName"].sValue.gsStr2Sql()
                                + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

                // The number must resolve to an impersonal account in the sWhere scope. If it does
                // not (ID 0), the template row is skipped with no error.
                int lAccountID = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts", 
                                    "AccountNumber=" + sAcctNr.gs2Sql() 
                                    + " AND "
                                    + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                if (lAccountID != 0)
                {
                    //UpdateMode ?
                    if (DataMethods.gbDBExists(oClientInfo, "AccountName", "tdBookingAccounts", sWhere2, wfEnumDataSources.wfDataSourceData) == true)
                    {
                        // An existing booking account is repointed to the new impersonal account
                        // only when overwriting is allowed.
                        if (bOverwriteExisting == true)
                        {
                            DataMethods2.glDBUpdate(oClientInfo, "tdBookingAccounts"
                                , "ImpersonalAccountID=" + lAccountID.ToString()
                            , sWhere2);
                        }
                    }
                    else
                    {
                        // The insert uses the current division and the resolved AccountID. No
                        // record ID is drawn here; the row is written with only these three
                        // columns.
                        string sInsert = "INSERT INTO tdBookingAccounts(AccountName,DivisionNr,ImpersonalAccountID)"
                            + " VALUES(" + rs["AccountName"].sValue.gsStr2Sql()
                            + ", " + oClientInfo.oClientProperties.lDivisionNr.ToString()
                            + ", " + lAccountID.ToString()
                            + ") ";
                        DataMethods2.glDBExecute(oClientInfo, sInsert);
                    }
                }
                // Advance to the next template row.
                rs.MoveNext();
            }
            // Always true. Unresolved accounts are skipped silently.
            return true;
        }


        /// <summary>
        /// Importiert die Standardkonten für einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Standardkonten überschreiben?</param>
        /// <param name="bAllDivisions">Standardkonten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <returns></returns>
        public static bool gbImportDefaultAccounts(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions)
        {
            // Delegates with lAccountLength 0; then none of the padding branches below applies.
            return gbImportDefaultAccounts(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, 0);
        }

        /// <summary>
        /// Importiert die Standardkonten für einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Standardkonten überschreiben?</param>
        /// <param name="bAllDivisions">Standardkonten für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <param name="lAccountLength">Gewünschte Kontolänge. Wird diese angegeben werden die Kontonummern entsprechend ergaenzt (z.B. 4410 -> 441000)</param>
        /// <returns></returns>
        public static bool gbImportDefaultAccounts(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions, int lAccountLength)
        {
            // Never reassigned, so default-account rows are matched and inserted with DivisionNr 0
            // whatever bAllDivisions says. sWhere only scopes the account lookups.
            int lDivisionNr = 0;
            string sWhere;
            if (bAllDivisions) sWhere = "DivisionNr=0";
            else sWhere = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            // Each template row holds account numbers for one tax key. They are converted to
            // AccountIDs and stored in tdBookingDefaultAccounts keyed by DivisionNr and TaxKey.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateDefaultAccounts", "TemplateID=" + lTemplateID.ToString(),
                                                        "", "", wfEnumDataSources.wfDataSourceData);
            while (rs.EOF == false)
            {
                // The columns are read as account number strings and turned into AccountIDs by the
                // lookups below.
                string sPurchaseRevenueAccount = rs["PurchaseRevenueAccount"].sValue;
                string sPurchaseCashDiscountAccount = rs["PurchaseRevenueAccount"].sValue;
                string sPurchaseVATAccount = rs["PurchaseVATAccount"].sValue;

                string sSalesRevenueAccount = rs["SalesRevenueAccount"].sValue;
                string sSalesCashDiscountAccount = rs["SalesCashDiscountAccount"].sValue;
                string sSalesVATAccount = rs["SalesVATAccount"].sValue;

                string sPurchaseOICompleteAccount = rs["PurchaseOICompleteAccount"].sValue;

                string sSalesVATAccountNotDue = rs["SalesVATAccountNotDue"].sValue;
                string sSalesOICompleteAccount = rs["SalesOICompleteAccount"].sValue;
                string sSalesReceivedPrePayments = rs["SalesReceivedPrePayments"].sValue;

                // TaxKey, together with DivisionNr, identifies the tdBookingDefaultAccounts row to
                // update or insert.
                int lTaxKey = rs["TaxKey"].lValue;


                // Unlike the account import, only lengths 5 to 8 pad, by appending one to four
                // zeros. Any other value leaves the numbers unchanged. Example: length 6 turns
                // "8400" into "840000".
                if (lAccountLength == 5)
                {
                    sPurchaseRevenueAccount += "0";
                    sPurchaseCashDiscountAccount += "0";
                    sPurchaseVATAccount += "0";
                    sSalesRevenueAccount += "0";
                    sSalesCashDiscountAccount += "0";
                    sSalesVATAccount += "0";

                    sPurchaseOICompleteAccount += "0";
                    sSalesVATAccountNotDue += "0";
                    sSalesOICompleteAccount += "0";
                    sSalesReceivedPrePayments += "0";
                }
                else if (lAccountLength == 6)
                {
                    sPurchaseRevenueAccount += "00";
                    sPurchaseCashDiscountAccount += "00";
                    sPurchaseVATAccount += "00";
                    sSalesRevenueAccount += "00";
                    sSalesCashDiscountAccount += "00";
                    sSalesVATAccount += "00";

                    sPurchaseOICompleteAccount += "00";
                    sSalesVATAccountNotDue += "00";
                    sSalesOICompleteAccount += "00";
                    sSalesReceivedPrePayments += "00";
                }
                else if (lAccountLength == 7)
                {
                    sPurchaseRevenueAccount += "000";
                    sPurchaseCashDiscountAccount += "000";
                    sPurchaseVATAccount += "000";
                    sSalesRevenueAccount += "000";
                    sSalesCashDiscountAccount += "000";
                    sSalesVATAccount += "000";
                    sPurchaseOICompleteAccount += "000";
                    sSalesVATAccountNotDue += "000";
                    sSalesOICompleteAccount += "000";
                    sSalesReceivedPrePayments += "000";
                }

                else if (lAccountLength == 8)
                {
                    sPurchaseRevenueAccount += "0000";
                    sPurchaseCashDiscountAccount += "0000";
                    sPurchaseVATAccount += "0000";
                    sSalesRevenueAccount += "0000";
                    sSalesCashDiscountAccount += "0000";
                    sSalesVATAccount += "0000";
                    sPurchaseOICompleteAccount += "0000";
                    sSalesVATAccountNotDue += "0000";
                    sSalesOICompleteAccount += "0000";
                    sSalesReceivedPrePayments += "0000";
                }



                // Each lookup returns 0 when no impersonal account has that number in scope. That
                // 0 is stored as is in the default-account row.
                int lPurchaseRevenueAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sPurchaseRevenueAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lPurchaseCashDiscountAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                        "AccountNumber=" + sPurchaseCashDiscountAccount.gs2Sql()
                        + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lPurchaseVATAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sPurchaseVATAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lSalesRevenueAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sSalesRevenueAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lSalesCashDiscountAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sSalesCashDiscountAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lSalesVATAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sSalesVATAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lPurchaseOICompleteAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sPurchaseOICompleteAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lSalesVATAccountNotDue = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sSalesVATAccountNotDue.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lSalesOICompleteAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sSalesOICompleteAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lSalesReceivedPrePayments = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sSalesReceivedPrePayments.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);


                // Key of the target row: the fixed division 0 and the template's tax key.
                string sWhere2 = "DivisionNr=" + lDivisionNr.ToString()
                    + " AND TaxKey=" + lTaxKey.ToString();

                // Existence check on the key. It decides between updating in place and inserting a
                // new row.
                if (DataMethods.gbDBExists(oClientInfo, "AccID", "tdBookingDefaultAccounts", sWhere2, wfEnumDataSources.wfDataSourceData) == true)
                {
                    // An existing row is left untouched unless overwriting is requested.
                    if (bOverwriteExisting == true)
                    {
                        //Update Mode
                        string sUpdate = "PurchaseRevenueAccount=" + lPurchaseRevenueAccount.ToString()
                                   + ",PurchaseCashDiscountAccount=" + lPurchaseCashDiscountAccount.ToString()
                                   + ",PurchaseVATAccount=" + lPurchaseVATAccount.ToString()
                                   + ",SalesRevenueAccount=" + lSalesRevenueAccount.ToString()
                                   + ",SalesCashDiscountAccount=" + lSalesCashDiscountAccount.ToString()
                                   + ",SalesVATAccount=" + lSalesVATAccount.ToString()
                                   + ",PurchaseOICompleteAccount=" + lPurchaseOICompleteAccount.ToString()
                                   + ",SalesVATAccountNotDue=" + lSalesVATAccountNotDue.ToString()
                                   + ",SalesOICompleteAccount=" + lSalesOICompleteAccount.ToString()
                                   + ",SalesReceivedPrePayments=" + lSalesReceivedPrePayments.ToString();

                        // Replaces all ten account IDs of the matched row; DivisionNr and TaxKey
                        // stay as they are.
                        DataMethods2.glDBUpdate(oClientInfo, "tdBookingDefaultAccounts", sUpdate, sWhere2);
                    }

                }
                else
                {

                    // The new AccID comes from RecordID inline. Value order must match the column
                    // list.
                    string sInsert = "INSERT INTO tdBookingDefaultAccounts "
                        + " (AccID, DivisionNr, TaxKey, "
                        + " PurchaseRevenueAccount, "
                        + " PurchaseCashDiscountAccount, "
                        + " PurchaseVATAccount, "
                        + " SalesRevenueAccount, "
                        + " SalesCashDiscountAccount, "
                        + " SalesVATAccount, "
                        + " PurchaseOICompleteAccount,"
                        + " SalesVATAccountNotDue,"
                        + " SalesOICompleteAccount,"
                        + " SalesReceivedPrePayments"
                        + ") VALUES ("
                        + RecordID.glGetNextRecordID(oClientInfo, "tdBookingDefaultAccounts").ToString() + ", "
                        + lDivisionNr.ToString() + ","
                        + lTaxKey.ToString() + ","
                        + lPurchaseRevenueAccount.ToString() + ","
                        + lPurchaseCashDiscountAccount.ToString() + ","
                        + lPurchaseVATAccount.ToString() + ","
                        + lSalesRevenueAccount.ToString() + ","
                        + lSalesCashDiscountAccount.ToString() + ","
                        + lSalesVATAccount.ToString() + ","
                        + lPurchaseOICompleteAccount.ToString() + ","
                        + lSalesVATAccountNotDue.ToString() + ","
                        + lSalesOICompleteAccount.ToString() + ","
                        + lSalesReceivedPrePayments.ToString()
                        + ")";
                    DataMethods2.glDBExecute(oClientInfo, sInsert);
                }
                // Advance to the next template row.
                rs.MoveNext();
            }
            // Always true, including when some account numbers could not be resolved.
            return true;
        }

        /// <summary>
        /// Importiert die Steuerschlüssel für einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Steuerschlüssel überschreiben?</param>
        /// <param name="bAllDivisions">Steuerschlüssel für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <returns></returns>
        public static bool gbImportTaxAccounts(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions)
        {
            // Delegates with lAccountLength 0, so no zeros are appended.
            return gbImportTaxAccounts(oClientInfo, lTemplateID, bOverwriteExisting, bAllDivisions, 0);
        }

        /// <summary>
        /// Importiert die Steuerschlüssel für einen Kontenrahmen
        /// </summary>
        /// <param name="oClientInfo">The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lTemplateID">Der Kontenrahmen</param>
        /// <param name="bOverwriteExisting">Vorhandene Steuerschlüssel überschreiben?</param>
        /// <param name="bAllDivisions">Steuerschlüssel für alle Divsionen hinzufügen (DivisionNr=0)</param>
        /// <param name="lAccountLength">Gewünschte Kontolänge. Wird diese angegeben werden die Kontonummern entsprechend ergaenzt (z.B. 4410 -> 441000)</param>
        /// <returns></returns>
        public static bool gbImportTaxAccounts(ClientInfo oClientInfo, int lTemplateID, bool bOverwriteExisting, bool bAllDivisions, int lAccountLength)
        {
            // Scope for the impersonal account lookups: DivisionNr 0 for all divisions, else the
            // current division.
            string sWhere;
            if (bAllDivisions) sWhere = "DivisionNr=0";
            else sWhere = "DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

            // Each template row maps one tax key and SalesTax value to four accounts given by
            // number.
            Recordset rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tsAccountTemplateTaxAccounts", "TemplateID=" + lTemplateID.ToString(),
                                                        "", "", wfEnumDataSources.wfDataSourceData);
            while (rs.EOF == false)
            {
                string sImpersonalAccount = rs["ImpersonalAccount"].sValue;
                string sClearingAccount = rs["ClearingAccount"].sValue;
                string sTaxAccount = rs["TaxAccount"].sValue;
                string sCashDiscountAccount = rs["CashDiscountAccount"].sValue;

                // TaxKey and SalesTax together with the current division form the key used to find
                // an existing tdTaxAccounts row.
                int lTaxKey = rs["TaxKey"].lValue;
                int lSalesTax = rs["SalesTax"].lValue;

                // Same fixed padding table as the default accounts: one to four zeros for lengths
                // 5 to 8, no change otherwise.
                if (lAccountLength == 5)
                {
                    sImpersonalAccount += "0";
                    sClearingAccount += "0";
                    sTaxAccount += "0";
                    sCashDiscountAccount += "0";
                }
                else if (lAccountLength == 6)
                {
                    sImpersonalAccount += "00";
                    sClearingAccount += "00";
                    sTaxAccount += "00";
                    sCashDiscountAccount += "00";
                }
                else if (lAccountLength == 7)
                {
                    sImpersonalAccount += "000";
                    sClearingAccount += "000";
                    sTaxAccount += "000";
                    sCashDiscountAccount += "000";
                }

                else if (lAccountLength == 8)
                {
                    sImpersonalAccount += "0000";
                    sClearingAccount += "0000";
                    sTaxAccount += "0000";
                    sCashDiscountAccount += "0000";
                }


                // Unresolved numbers give 0, which is written into the tax account row unchanged.
                int lImpersonalAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sImpersonalAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lClearingAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sClearingAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lTaxAccount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sTaxAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                int lCashDiscount = DataMethods.glGetDBValue(oClientInfo, "AccountID", "tdImpersonalAccounts",
                    "AccountNumber=" + sCashDiscountAccount.gs2Sql()
                    + " AND " + sWhere, 0, wfEnumDataSources.wfDataSourceData);

                // The AccountTemplate text is copied through as is and quoted with gsStr2Sql when
                // written.
                string sAcctTemplate = rs["AccountTemplate"].sValue;



                // Tax account rows are keyed by the client's current division even when
                // bAllDivisions is true.
                string sWhere2 = "SalesTax=" + lSalesTax.ToString()
                    + " AND TaxKey=" + lTaxKey.ToString()
                    + " AND DivisionNr=" + oClientInfo.oClientProperties.lDivisionNr.ToString();

                // Decides between update and insert. Duplicate keys in the template would make the
                // second row update, or skip, the first.
                if (DataMethods.gbDBExists(oClientInfo, "TaxKey", "tdTaxAccounts", sWhere2, wfEnumDataSources.wfDataSourceData) == true)
                {
                    if (bOverwriteExisting == true)
                    {
                        // Overwrites the four account IDs and the template text; the key columns
                        // stay as they are.
                        string sUpd = "ImpersonalAccount=" + lImpersonalAccount.ToString()
                                    + ",ClearingAccount=" + lClearingAccount.ToString()
                                    + ",TaxAccount=" + lTaxAccount.ToString()
                                    + ",CashDiscountAccount=" + lCashDiscount.ToString()
                                    + ",AccountTemplate=" + sAcctTemplate.gsStr2Sql();
                        DataMethods2.glDBUpdate(oClientInfo, "tdTaxAccounts", sUpd, sWhere2);
                    }
                }

                else
                {
                    //Insert mode:

                    string sIns = "INSERT INTO tdTaxAccounts"
                                + "(TaxKey,SalesTax,ImpersonalAccount,ClearingAccount,"
                                + " TaxAccount,CashDiscountAccount,AccountTemplate,"
                                + " DivisionNr)"
                                + "VALUES"
                                + "(" + lTaxKey.ToString() + ","
                                + lSalesTax.ToString() + ","
                                + lImpersonalAccount.ToString() + ","
                                + lClearingAccount.ToString() + ","
                                + lTaxAccount.ToString() + ","
                                + lCashDiscount.ToString() + ","
                                + sAcctTemplate.gsStr2Sql() + ","
                                + oClientInfo.oClientProperties.lDivisionNr.ToString()
                                + ") ";

                    // The insert supplies the key columns itself; no record ID is drawn for this
                    // table.
                    DataMethods2.glDBExecute(oClientInfo, sIns);
                }
                // Advance to the next template row.
                rs.MoveNext();
            }
            // Always true.
            return true;
        }

        /// <summary>
        /// Copies all ImpersonalAccounts from a division to another.
        /// </summary>
        /// <param name="oClientInfo"> The instance of the ClientInfo class contains valuable information for a lot of other functions (e.g. user id, language and so).</param>
        /// <param name="lSrcDivision"> Source division </param>
        /// <param name="lTargetDivision"> Target division </param>
        /// <returns></returns>
        public static bool gbCopyAccounts(ClientInfo oClientInfo, int lSrcDivision, int lTargetDivision)
        {
            // Copies each impersonal account of the source division to the target division unless
            // its number already exists there or in division 0.
            Recordset rs;
            string sWhere;
            DynamicObject doData;
            string sFld = "";
            string sVal = "";
            rs = DataMethods.grsGetDBRecordset(oClientInfo, "*", "tdImpersonalAccounts",
                "DivisionNr=" + lSrcDivision.ToString(), "", "", wfEnumDataSources.wfDataSourceData);

            // Source accounts are copied one by one. A failed insert does not stop the loop, and
            // nothing is rolled back.
            while (rs.EOF == false)
            {
                // An account shared through DivisionNr 0 also counts as present, so no
                // division-specific copy of it is made.
                sWhere = "AccountNumber=" + rs["AccountNumber"].sValue.gsStr2Sql()
                         + " AND (DivisionNr=0 OR DivisionNr=" + lTargetDivision.ToString() + ")";

                if (DataMethods.gbDBExists(oClientInfo, "AccountID", "tdImpersonalAccounts", sWhere, wfEnumDataSources.wfDataSourceData) == false)
                {
                    sFld = "";
                    sVal = "";
                    // A fresh DynamicObject per row, so no property from the previous account
                    // carries into this insert.
                    doData = new DynamicObject();
                    // Fills the object from the current source row, then overrides the two columns
                    // that must differ in the copy.
                    DynamicObjectTools.gbInit(doData, rs);
                    doData.set_Prop("DivisionNr", lTargetDivision);
                    // Each copy needs its own AccountID; reusing the source ID would clash with
                    // the source row.
                    doData.set_Prop("AccountID", RecordID.glGetNextRecordID(oClientInfo, "tdImpersonalAccounts"));
                    // Builds the matching column and value lists from the object and the
                    // recordset's fields into sFld and sVal, which are reset for each row above.
                    DynamicObjectTools.gbBuildInsertExpression(oClientInfo, doData, rs, "", ref sFld, ref sVal);

                    string sInsert = "INSERT INTO tdImpersonalAccounts(" + sFld + ") VALUES(" + sVal + ")";

                    // Runs the insert for this account before moving on.
                    DataMethods2.glDBExecute(oClientInfo, sInsert);
                }
                rs.MoveNext();
            }
            // Always true, however many accounts were copied or skipped.
            return true;
        }
    }
}
